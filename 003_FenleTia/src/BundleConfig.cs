using System;
using System.Web;
using System.Web.Optimization;

namespace FenleTia
{
	public class BundleConfig
	{
		private static string ModuleName = "BundleConfig";

		// For more information on bundling, visit http://go.microsoft.com/fwlink/?LinkId=301862
		public static void RegisterBundles(BundleCollection bundles)
		{
			// Stays 0 if the push throws, so the finally block still pops with a defined id.
			int iProcId = 0;

			try
			{
				// Every routine pushes its name here and pops it in finally; the push and pop must
				// stay paired or the routine stack drifts.
				iProcId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".RegisterBundles", (int)(SPICommonLib4.SPICommonLib.SPI_Rtn_Action.SPI_Rtn_ACT_Asserts | SPICommonLib4.SPICommonLib.SPI_Rtn_Action.SPI_Rtn_ACT_Notifys));
				// {version} picks the jQuery file by version number, so upgrading the script needs
				// no change here.
				bundles.Add(new ScriptBundle("~/bundles/jquery").Include("~/Scripts/jquery-{version}.js"));

				bundles.Add(new ScriptBundle("~/bundles/modernizr").Include("~/Scripts/modernizr-*"));

				bundles.Add(new ScriptBundle("~/bundles/bootstrap").Include(
					  "~/Scripts/bootstrap.js",
					  "~/Scripts/respond.js"));

				// Note that each Kendo release can have its own KendoVersion version number.
				bundles.Add(new ScriptBundle("~/Scripts/kendo").IncludeDirectory(
					"~/Scripts/kendo/2022.1.119", "*.js", true));

				bundles.Add(new StyleBundle("~/Content/css").Include(
					  "~/Content/bootstrap.css",
					  "~/Content/site.css"));

				// Note that each Kendo release can have its own KendoVersion version number.
				bundles.Add(new StyleBundle("~/Content/css/kendo").IncludeDirectory(
					"~/Content/kendo/2022.1.119", "*.css", true));

			}
			catch (Exception ex)
			{
				// A failure only reports; bundles added before the throw stay registered and later
				// ones are skipped.
				SPIMsgManager.SPI_AssertNotify(ex);
			}
			finally
			{
				SPIMsgManager.cSPI.SPI_RoutinePop(iProcId);
			}
		}
	}
}
