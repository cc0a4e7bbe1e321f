/*
 * Runs SessionData code inside the hosted application through PageHost.Run, using fake requests
 * and responses and the users, sessions and jobs from Make. Sessions are found again by their id
 * or by their browser cookie, and idle ones are released unless they hold a connection. A
 * session's permission on a job is the union of its groups' grants, narrowed by its saved job and
 * group filters. The tests show a grant, once read for a connection id, staying unchanged for that
 * id after the job changes.
 */
using System;
using System.Threading;
using System.Web;
using FenleTia.Models;
using SPIEnumLib;
using Xunit;
using P = SPIEnumLib.SPIEnums.PermissionGrantedFlags;

namespace FenleTia.Tests
{
	public class SessionDataTests
	{
		[Fact]
		public void BrowserCookieFindsItsSessionAgainAndANewBrowserGetsOneSentBack()
		{
			// The lambda captures no locals; where values are needed they go as arguments, as the
			// filter theory below does.
			PageHost.Run(() =>
			{
				var response = new FakeResponse();
				SessionData first = SessionData.FindOrCreateSessionData(new FakeRequest(), response, Make.User("carol").Identity);
				HttpCookie sent = response.Cookies[SessionData.SessionCookieName];
				Assert.Equal(first.SPISessionId.ToString(), sent.Value);

				var again = new FakeResponse();
				SessionData second = SessionData.FindOrCreateSessionData(new FakeRequest(new HttpCookie(SessionData.SessionCookieName, sent.Value)), again, Make.User("carol").Identity);
				Assert.Same(first, second);
				// A browser that already sends the session cookie gets none back.
				Assert.Null(again.Cookies.Get(SessionData.SessionCookieName));
				Assert.Same(first, SessionData.FindOrCreateSessionData(first.SPISessionId, Make.User("carol").Identity));
			});
		}

		[Fact]
		public void UnusedSessionIsReleasedButOneWithAConnectionIsKept()
		{
			PageHost.Run(() =>
			{
				SessionData idle = Make.Session("carol");
				SessionData connected = Make.Session("carol");
				// The connection id is what keeps this session when it is otherwise idle.
				connected.SignalRConnectionIds.Add("conn-1");
				uint keep = App_Code.Settings.JobPermissionsExpireIntervalInMinutes;
				try
				{
					// An expiry of 0 plus a 20 ms sleep makes both sessions outdated. The setting
					// is shared by the application, so it is restored in finally.
					App_Code.Settings.JobPermissionsExpireIntervalInMinutes = 0;
					Thread.Sleep(20);
					SessionData.ReleaseObsoleteSessions();
				}
				finally { App_Code.Settings.JobPermissionsExpireIntervalInMinutes = keep; }

				// NotSame shows the idle session was released and the lookup made a new one.
				Assert.NotSame(idle, SessionData.FindOrCreateSessionData(idle.SPISessionId, Make.User("carol").Identity));
				Assert.Same(connected, SessionData.FindOrCreateSessionData(connected.SPISessionId, Make.User("carol").Identity));
			});
		}

		[Fact]
		public void IdentityWithoutNameIsNobodyAndHasNoGroups()
		{
			PageHost.Run(() =>
			{
				SessionData session = Make.Session("");
				Assert.Equal("", session.IdentityName);
				Assert.Empty(session.GroupsForUser);
				// With no name there are no groups, so the Operators view grant still gives None.
				Assert.Equal(P.None, session.EffectivePermissions(Make.Job("Payroll", ("Operators", P.ViewPermission)), "c"));
			});
		}

		[Fact]
		public void PermissionsAreTheUnionOfTheUsersGroupsOnTheJob()
		{
			PageHost.Run(() =>
			{
				SessionData carol = Make.Session("carol");
				Assert.Equal(new[] { "Operators", "Auditors" }, carol.GroupsForUser);
				var job = Make.Job("Payroll", ("Operators", P.ViewPermission | P.StartPermission), ("Auditors", P.StopPermission), ("Viewers", P.ViewPermission));
				Assert.Equal(P.ViewPermission | P.StartPermission | P.StopPermission, carol.EffectivePermissions(job, "c"));
				// Dave's groups reach only the view grant, not Start or Stop.
				Assert.Equal(P.ViewPermission, Make.Session("dave").EffectivePermissions(job, "c"));
			});
		}

		/// <summary>
		/// The rows show that a session views the job only when each filter that is given matches.
		/// "Payroll" alone misses "Payroll Nightly", Oper* matches Operators, and a matching job
		/// filter with a non-matching group filter still hides the job.
		/// </summary>
		[Theory]
		[InlineData("Payroll*", "", true)]
		[InlineData("Sales*\r\nPayroll", "", false)]
		[InlineData("", "Oper*", true)]
		[InlineData("", "Viewers", false)]
		[InlineData("Payroll*", "Viewers", false)]
		public void SavedFiltersDecideWhetherTheSessionViewsAJob(string JobFilters, string GroupFilters, bool Views)
		{
			PageHost.Run((JobFilters, GroupFilters, Views) =>
			{
				SessionData carol = Make.Session("carol");
				var job = Make.Job("Payroll Nightly", ("Operators", P.ViewPermission));
				Assert.Equal(P.ViewPermission, carol.EffectivePermissions(job, "c"));

				carol.SaveFilters(new FakeRequest(), new FakeResponse(), JobFilters, GroupFilters);

				Assert.Equal(Views ? P.ViewPermission : P.None, carol.EffectivePermissions(job, "c"));
			}, JobFilters, GroupFilters, Views);
		}

		[Fact]
		public void SavedFiltersGoToTheBrowserAndANewSessionReadsThemBack()
		{
			PageHost.Run(() =>
			{
				var response = new FakeResponse();
				// Blank lines are dropped and each filter is trimmed, so " Sales? " is kept as
				// "Sales?".
				Make.Session("carol").SaveFilters(new FakeRequest(), response, "Payroll*\r\n\r\n Sales? \r\n", "Operators");

				// The new session reads its filters only from the two cookies the save sent.
				SessionData next = SessionData.FindOrCreateSessionData(
					new FakeRequest(response.Cookies[SessionData.JobFiltersCookieName], response.Cookies[SessionData.GroupFiltersCookieName]),
					new FakeResponse(), Make.User("carol").Identity);

				Assert.Equal(new[] { "Payroll*", "Sales?" }, next.JobFilters);
				Assert.Equal(new[] { "Operators" }, next.GroupFilters);
			});
		}

		[Fact]
		public void PermissionsAreKeptForTheirTimeToLive()
		{
			PageHost.Run(() =>
			{
				SessionData carol = Make.Session("carol");
				var job = Make.Job("Payroll", ("Operators", P.ViewPermission));
				Assert.Equal(P.ViewPermission, carol.EffectivePermissions(job, "c"));

				job.GroupPermissions["Operators"] = P.ViewPermission | P.StartPermission;
				// Connection "c" keeps the grant it read before the change.
				Assert.Equal(P.ViewPermission, carol.EffectivePermissions(job, "c"));
				// A connection id not seen before reads the job's current grants.
				Assert.Equal(P.ViewPermission | P.StartPermission, carol.EffectivePermissions(job, "other-connection"));
			});
		}
	}
}
