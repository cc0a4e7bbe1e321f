/*
 * Builds the URL route table; routes are tried in the order they are added, so the specific page
 * and controller routes come before the catch-all Default route.
 */
using System;
using System.Web;
using System.Web.Mvc;
using System.Web.Routing;

namespace FenleTia
{
	public class RouteConfig
	{
		public static void RegisterRoutes(RouteCollection routes)
    {
			routes.IgnoreRoute("{resource}.axd/{*pathInfo}");

			// For example, JobLog/g1/5/9/s serves ViewJobLog.aspx with DBGuid=g1, JobId=5,
			// ExecId=9 and Scheduler=s; all four segments are required.
			routes.MapPageRoute("JobLog", "JobLog/{DBGuid}/{JobId}/{ExecId}/{Scheduler}", "~/Views/JobLog/ViewJobLog.aspx");
			routes.MapPageRoute("MFTLog", "MFTLog/{DBGuid}/{JobId}/{Scheduler}", "~/Views/JobLog/ViewMFTLog.aspx");
			routes.MapPageRoute("Alerts", "Alerts/{DBGuid}/{JobId}/{Scheduler}", "~/Views/Alerts/ViewAlerts.aspx");
			routes.MapPageRoute("JobFilter", "JobFilter/{ReturnPage}", "~/Views/Status/JobFilter.aspx");

			// A bare Account URL runs the Login action.
			routes.MapRoute(
				"Account",
				"Account/{action}",
				new { controller = "Account", action = "Login" }
		);

			routes.MapRoute(
				"Status",
				"Status/{action}/{id}",
				new { controller = "Status", action = "EntStatus", id = UrlParameter.Optional }
				);


			routes.MapRoute(
				"Default",
				"{controller}/{action}",
				new { controller = "Home", action = "Index" }
			);
		}
	}
}
