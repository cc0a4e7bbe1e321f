/*
 * Serves the status page. EntStatus sends users without a session identity to the login page.
 * Otherwise it fills ViewData with the product version and an active-filter message, then renders
 * the default view.
 */
using System;
using System.Data.SqlClient;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using static SPIMsgManager;
using FenleTia.Models;
namespace FenleTia.Controllers
{
    public class StatusController : Controller
    {
        String ModuleName = "StatusController";
        public ActionResult EntStatus()
        {
            int Iret = 0;
            try
            {
                // The returned handle is popped in finally, so every exit path unwinds it,
                // including the redirect.
                Iret = SPIMsgManager.cSPI.SPI_RoutinePush((ModuleName + ".EntStatus"), -2);
                var sessionData = SessionData.FindOrCreateSessionData(this.Request, this.Response, this.User.Identity);
                if (string.IsNullOrEmpty(sessionData.IdentityName))
                {
                    return RedirectToAction("Login", "Account");
                }

                // populate status line
                ViewData["ProgVersion"] = SPIMsgManager.cSPI.ProductVersion;
                ViewData["FilterMsg"] = "";
                // For example, 2 job filters and 1 group filter give "3 Filters Active"; with no
                // filters the message stays empty.
                if (sessionData.JobFilters.Count > 0 || sessionData.GroupFilters.Count > 0)
                    ViewData["FilterMsg"] = string.Format("{0:n0} Filters Active", sessionData.JobFilters.Count + sessionData.GroupFilters.Count);
            }
            catch (Exception ex1)
            {
                // Exceptions are reported, not rethrown, so the view still renders with any
                // ViewData already set.
                SPIMsgManager.SPI_AssertNotify(ex1, "", "");
            }
            finally
            {
                cSPI.SPI_RoutinePop(Iret);
            }

            return View();
        }

        public ActionResult EntStatusN()
        {
            return View();
        }
    }
}
