/*
 * Runs the sign-in form. The GET shows the form and keeps the return address in ViewData. The POST
 * wraps its work in an SPI routine push and pop, checks the name and password, then either sets
 * the auth cookie and redirects, or falls through to show the form again with an error.
 */
using System;
using System.Web.Mvc;
using System.Web.Security;

namespace FenleTia.Controllers
{
    /// <summary>
    /// The sign-in every page sends an anonymous user to: the user and password are checked against the
    /// credentials of Web.config (forms authentication).
    /// </summary>
    public class AccountController : Controller
    {
        String ModuleName = "AccountController";

        [HttpGet]
        public ActionResult Login(string ReturnUrl)
        {
            ViewData["ReturnUrl"] = ReturnUrl;
            return View();
        }

        [HttpPost]
        public ActionResult Login(string UserName, string Password, string ReturnUrl)
        {
            int Iret = 0;
            try
            {
                // The id from the push is popped in the finally block, so every path pops it,
                // including the redirects. If the push throws, Iret is still 0 when the pop runs.
                Iret = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".Login", -2);

                // An empty name or password fails before Authenticate is called and gets the same
                // message as a wrong password.
                if (!string.IsNullOrEmpty(UserName) && !string.IsNullOrEmpty(Password) && FormsAuthentication.Authenticate(UserName, Password))
                {
                    // Passing false makes the cookie non-persistent, so the sign-in lasts only for
                    // the browser session.
                    FormsAuthentication.SetAuthCookie(UserName, false);

                    if (SPIMsgManager.cSPI.cSPILog.LogIsActive)
                        SPIMsgManager.cSPI.cSPILog.InsertMsg(string.Format("Signed in UserName={0}", UserName), true, true);

                    // Only a return address on this site is followed.
                    if (!string.IsNullOrEmpty(ReturnUrl) && Url.IsLocalUrl(ReturnUrl))
                        return Redirect(ReturnUrl);
                    return Redirect("~/Status");
                }

                ViewData["Error"] = "The user name or password is incorrect.";
            }
            catch (Exception ex1)
            {
                SPIMsgManager.SPI_AssertNotify(ex1, "", "");
                // A failure shows the form again instead of failing the request, and the
                // exception's text is added to the message.
                ViewData["Error"] = "An unexpected error occurred. " + SPICommonLib4.SPIException.SPI_ExceptionMessage(ex1);
            }
            finally
            {
                SPIMsgManager.cSPI.SPI_RoutinePop(Iret);
            }

            // Both failure paths end here and show the form again with the return address and the
            // typed name. The password is not sent back.
            ViewData["ReturnUrl"] = ReturnUrl;
            ViewData["UserName"] = UserName;
            return View();
        }
    }
}
