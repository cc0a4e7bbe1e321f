/*
 * Tests StatusController.EntStatus. An anonymous user is redirected to Account/Login. A signed-in
 * user gets a view that carries the product version and a summary of the filters saved for the
 * session. Each controller runs against a fake HTTP context built from a request and a user.
 */
using System.Web;
using System.Web.Mvc;
using System.Web.Routing;
using FenleTia.Controllers;
using FenleTia.Models;
using Xunit;

namespace FenleTia.Tests
{
	public class StatusControllerTests
	{
		/// <summary>
		/// Gives the controller a context with the given request and user, so EntStatus sees them
		/// as the current request.
		/// </summary>
		static StatusController Controller(FakeRequest Request, string UserName)
		{
			var controller = new StatusController();
			controller.ControllerContext = new ControllerContext(new FakeHttpContext(Request, Make.User(UserName)), new RouteData(), controller);
			return controller;
		}

		[Fact]
		public void AnonymousUserIsSentToTheLogin()
		{
			PageHost.Run(() =>
			{
				// With an empty user name, EntStatus returns a redirect instead of a view.
				var result = Assert.IsType<RedirectToRouteResult>(Controller(new FakeRequest(), "").EntStatus());
				Assert.Equal("Login", result.RouteValues["action"]);
				Assert.Equal("Account", result.RouteValues["controller"]);
			});
		}

		/// <summary>
		/// No filters give an empty message. Two job patterns on separate lines plus one group give
		/// "3 Filters Active", one per line and group.
		/// </summary>
		[Theory]
		[InlineData("", "", "")]
		[InlineData("Payroll*\r\nSales?", "Operators", "3 Filters Active")]
		public void StatusLineShowsTheVersionAndTheFiltersSavedForTheSession(string JobFilters, string GroupFilters, string FilterMsg)
		{
			PageHost.Run((JobFilters, GroupFilters, FilterMsg) =>
			{
				SessionData session = Make.Session("carol");
				// The filters are saved through throwaway request and response objects. The
				// browser below presents only the session cookie, so EntStatus must find the
				// filters by session id.
				session.SaveFilters(new FakeRequest(), new FakeResponse(), JobFilters, GroupFilters);
				var browser = new FakeRequest(new HttpCookie(SessionData.SessionCookieName, session.SPISessionId.ToString()));

				var view = Assert.IsType<ViewResult>(Controller(browser, "carol").EntStatus());

				Assert.Equal(SPIMsgManager.cSPI.ProductVersion, view.ViewData["ProgVersion"]);
				// This rules out both values being empty, which would let the equality above pass
				// trivially.
				Assert.NotEmpty(SPIMsgManager.cSPI.ProductVersion);
				Assert.Equal(FilterMsg, view.ViewData["FilterMsg"]);
			}, JobFilters, GroupFilters, FilterMsg);
		}
	}
}
