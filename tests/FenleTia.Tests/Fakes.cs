/*
 * Fakes for HttpContextBase, the request and the response that carry only cookies, a user and a
 * fixed address. Make helpers build principals, job status items with group permissions, and new
 * sessions. The assembly attribute turns off parallel runs for every test in this assembly, so
 * tests that change shared global state never overlap.
 */
using System;
using System.Collections.Generic;
using System.Security.Principal;
using System.Web;
using FenleTia.Models;
using SPIEnumLib;
using SPIStatusMonLib;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace FenleTia.Tests
{
	/// <summary>A browser request: its cookies and the address asked for.</summary>
	class FakeRequest : HttpRequestBase
	{
		readonly HttpCookieCollection m_Cookies = new HttpCookieCollection();
		/// <summary>
		/// The given cookies are added in order, so a later cookie with the same name goes through
		/// HttpCookieCollection.Add alongside the earlier one.
		/// </summary>
		public FakeRequest(params HttpCookie[] Cookies) { foreach (var c in Cookies) m_Cookies.Add(c); }
		public override HttpCookieCollection Cookies => m_Cookies;
		public override string ApplicationPath => "/";
		/// <summary>
		/// Every fake request claims the login address, whatever the test does with it.
		/// </summary>
		public override Uri Url => new Uri("http://localhost/Account/Login");
	}

	class FakeResponse : HttpResponseBase
	{
		readonly HttpCookieCollection m_Cookies = new HttpCookieCollection();
		public override HttpCookieCollection Cookies => m_Cookies;
	}

	class FakeHttpContext : HttpContextBase
	{
		public FakeHttpContext(FakeRequest Request, IPrincipal User) { m_Request = Request; this.m_User = User; }
		readonly FakeRequest m_Request;
		readonly FakeResponse m_Response = new FakeResponse();
		IPrincipal m_User;
		public override HttpRequestBase Request => m_Request;
		public override HttpResponseBase Response => m_Response;
		public override IPrincipal User { get => m_User; set => m_User = value; }
	}

	static class Make
	{
		/// <summary>A signed-in user (name given) or an anonymous one (empty name).</summary>
		public static IPrincipal User(string Name) => new GenericPrincipal(new GenericIdentity(Name, Name.Length > 0 ? "Forms" : ""), new string[0]);

		/// <summary>
		/// Builds a job on SCHED1 with a fresh JobId on each call; a group named twice keeps its
		/// last permissions.
		/// </summary>
		public static JobStatusItem Job(string Name, params (string Group, SPIEnums.PermissionGrantedFlags Permissions)[] Groups)
		{
			// GroupPermissions starts as an empty dictionary, not null, so a job built without
			// groups still has one.
			var job = new JobStatusItem { SchedulerName = "SCHED1", ScheduleName = Name, JobId = Guid.NewGuid(), GroupPermissions = new Dictionary<string, SPIEnums.PermissionGrantedFlags>() };
			foreach (var g in Groups) job.GroupPermissions[g.Group] = g.Permissions;
			return job;
		}

		/// <summary>A new browser session (no cookie sent) of that user.</summary>
		public static SessionData Session(string UserName) => SessionData.FindOrCreateSessionData(new FakeRequest(), new FakeResponse(), User(UserName).Identity);
	}
}
