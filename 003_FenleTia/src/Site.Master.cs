using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace FenleTia
{
    public partial class Site : System.Web.UI.MasterPage
    {
			private static string ModuleName = "Site.MasterPage";

			protected void Page_Load(object sender, EventArgs e)
			{
				int iProcId = 0;

				try
				{
					iProcId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".Page_Load", (int)(SPICommonLib4.SPICommonLib.SPI_Rtn_Action.SPI_Rtn_ACT_Asserts | SPICommonLib4.SPICommonLib.SPI_Rtn_Action.SPI_Rtn_ACT_Notifys));

					if (!IsPostBack)
					{
						// populate the copyright labels
						lblOrgName.Text = Models.AgentAccess.cStatusMon.LicensedOrgName;
						// The end year follows the server's current date.
						lblCopyYears.Text = string.Format("2016-{0}", DateTime.Today.Year);
					}
				}
				catch (Exception ex)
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
