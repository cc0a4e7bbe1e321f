/*
 * Checks AccountController.Login run inside PageHost.Run. A listed user with the right password is
 * redirected and given the forms-authentication cookie. A wrong or empty name or password gets the
 * login view back with an error and the same return address, and no cookie. Each case builds a
 * fresh request and a controller bound to it.
 */
using System.Linq;
using System.Web;
using System.Web.Mvc;
using System.Web.Routing;
using System.Web.Security;
using FenleTia.Controllers;
using Xunit;

namespace FenleTia.Tests
{
	public class AccountControllerTests
	{
		static AccountController Controller(HttpContext Context)
		{
			var controller = new AccountController();
			// The controller works on the real HttpContext through a wrapper, so the assertions
			// can read the cookies Login set on context.Response.
			controller.ControllerContext = new ControllerContext(new HttpContextWrapper(Context), new RouteData(), controller);
			// The controller is not run through the MVC pipeline here, so its Url helper is built
			// by hand on the same request context.
			controller.Url = new UrlHelper(controller.ControllerContext.RequestContext);
			return controller;
		}

		[Theory]
		[InlineData("", "~/Status")]
		[InlineData("/Status/EntStatusN", "/Status/EntStatusN")]
		[InlineData("http://example.com/Status", "~/Status")]
		public void ListedUserIsSignedInAndSentOn(string ReturnUrl, string SentTo)
		{
			PageHost.Run((ReturnUrl, SentTo) =>
			{
				HttpContext context = PageHost.NewRequest();

				var result = Assert.IsType<RedirectResult>(Controller(context).Login("carol", "carol-pass", ReturnUrl));

				Assert.Equal(SentTo, result.Url);
				Assert.Contains(FormsAuthentication.FormsCookieName, context.Response.Cookies.AllKeys);
			}, ReturnUrl, SentTo);
		}

		[Theory]
		[InlineData("carol", "wrong")]
		[InlineData("carol", "")]
		[InlineData("", "carol-pass")]
		public void WrongOrEmptyNameOrPasswordShowsAnErrorAndDoesNotSignIn(string UserName, string Password)
		{
			PageHost.Run((UserName, Password) =>
			{
				HttpContext context = PageHost.NewRequest();

				var view = Assert.IsType<ViewResult>(Controller(context).Login(UserName, Password, "/Status"));

				Assert.Equal("The user name or password is incorrect.", view.ViewData["Error"]);
				Assert.Equal("/Status", view.ViewData["ReturnUrl"]);
				Assert.DoesNotContain(FormsAuthentication.FormsCookieName, context.Response.Cookies.AllKeys);
			}, UserName, Password);
		}
	}
}
