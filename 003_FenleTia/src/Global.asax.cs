/*
 * Starts the web application: Application_Start first builds the shared SPIMsgManager.cSPI object
 * and sets its log file naming, then, inside a routine push/pop bracket, registers MVC areas,
 * global filters, routes and script/style bundles. Exceptions raised during registration go to
 * SPI_AssertNotify rather than stopping startup, and the finally block pops whatever id the push
 * returned.
 */
using System;
using System.Web;
using System.Web.Mvc;
using System.Web.Optimization;
using System.Web.Routing;
using System.Web.UI;
using SPICommonLib4;
using FenleTia.Models;

namespace FenleTia
{
	// Note: For instructions on enabling IIS6 or IIS7 classic mode, 
	// visit http://go.microsoft.com/?LinkId=9394801

	public class MvcApplication : System.Web.HttpApplication
	{
		private static string ModuleName = "Global.asax";

		/// <summary>
		/// The message manager must be created before any routine push, since every later push and
		/// pop uses cSPI.
		/// </summary>
		protected void Application_Start()
		{
			// initialize the SPIMsgManager instance
			SPIMsgManager.cSPI = new SPICommon("MELRADEXSyncWeb", SPICommon.ProductIds.SPISyncWeb, "8.1.25",
				System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(), false, SPICommon.SPIProgramIds.SPISyncMon);
			SPIMsgManager.cSPI.cSPILog.LogFileNamePrefix = "SWeb";
			SPIMsgManager.cSPI.cSPILog.StartFileNameWithDate = false;
			SPIMsgManager.cSPI.cSPILog.LogStart(true, true, 1000);

			// Starts at 0 so the finally block still has an id to pop if the push itself throws.
			int iProcId = 0;

			try
			{
				iProcId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".Application_Start", (int)(SPICommonLib4.SPICommonLib.SPI_Rtn_Action.SPI_Rtn_ACT_Asserts | SPICommonLib4.SPICommonLib.SPI_Rtn_Action.SPI_Rtn_ACT_Notifys));

				AreaRegistration.RegisterAllAreas();
				FilterConfig.RegisterGlobalFilters(GlobalFilters.Filters);
				RouteConfig.RegisterRoutes(RouteTable.Routes);
				// BundleConfig does its own push and pop on cSPI, so this call must stay after the
				// manager is created above.
				BundleConfig.RegisterBundles(BundleTable.Bundles);
			}
			catch (System.Exception ex)
			{
				SPIMsgManager.SPI_AssertNotify(ex);
			}
			finally
			{
				SPIMsgManager.cSPI.SPI_RoutinePop(iProcId);
			}
		}


		protected void Application_End(object sender, EventArgs e)
		{
			// Application_End does no work beyond the push/pop bracket.
			int iProcId = 0;
			try
			{
				iProcId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".Application_End", (int)(SPICommonLib4.SPICommonLib.SPI_Rtn_Action.SPI_Rtn_ACT_Asserts | SPICommonLib4.SPICommonLib.SPI_Rtn_Action.SPI_Rtn_ACT_Notifys));

			}
			catch (System.Exception ex)
			{
				SPIMsgManager.SPI_AssertNotify(ex);
			}
			finally
			{
				SPIMsgManager.cSPI.SPI_RoutinePop(iProcId);
			}
		}
	}
}
