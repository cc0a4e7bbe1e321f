/*
 * Lets a logged-in user edit the session's job and group filter lists as multi-line text. The
 * first load fills each box with one stored filter per line; Save hands both boxes' text to
 * SessionData.SaveFilters and redirects to ReturnPage, Cancel redirects without saving, and Clear
 * only empties the boxes. ReturnPage lives in ViewState so button postbacks still know where to
 * go, and each handler reports unexpected exceptions both to SPI_AssertErrAttach and on the page.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using SPICommonLib4;

namespace FenleTia.Views.Status
{
	public partial class JobFilter : System.Web.UI.Page
	{
		private static string ModuleName = "JobFilter";
		/// <summary>
		/// Reads back as "Status" when nothing has been stored.
		/// </summary>
		protected string ReturnPage
		{
			get { return GetPropertyValue("ReturnPage", "Status"); }
			set { ViewState["ReturnPage"] = value; }
		}
		/// <summary>
		/// Returns nullValue when the key is missing; a stored value of another type makes the cast
		/// throw InvalidCastException.
		/// </summary>
		public V GetPropertyValue<V>(string propertyName, V nullValue)
		{
			// no need to worry about synchronizing ViewState property calls -- they all run on the same thread
			return ViewState[propertyName] == null ? nullValue : (V)ViewState[propertyName];
		}

		protected void Page_Load(object sender, EventArgs e)
		{
			int iProcId = 0;

			try
			{
				iProcId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".Page_Load", (int)(SPICommonLib4.SPICommonLib.SPI_Rtn_Action.SPI_Rtn_ACT_Asserts | SPICommonLib4.SPICommonLib.SPI_Rtn_Action.SPI_Rtn_ACT_Notifys));

				if (!IsPostBack)
				{
					Models.SessionData currSess = Models.SessionData.FindOrCreateSessionData(Request, Response, User.Identity);
					// The redirect ends the request, so an anonymous session never reaches the
					// filter boxes below.
					if (string.IsNullOrEmpty(currSess.IdentityName))
					{
						// need to login
						Response.Redirect(this.ResolveClientUrl("~/Account/Login"));
					}

					ReturnPage = Request.QueryString["ReturnPage"];
					// Any other value, including a missing query parameter, is forced to "Status",
					// so every redirect from this page goes to ~/Status.
					if(ReturnPage != "Status")
						ReturnPage = "Status";

					txtJobFilters.Text = "";
					// Puts Environment.NewLine only between items: filters ["A","B"] give "A", a
					// newline, then "B"; an empty list leaves the box empty.
					foreach (string jobFltr in currSess.JobFilters)
					{
						if (txtJobFilters.Text.Length > 0)
							txtJobFilters.Text += Environment.NewLine;
						txtJobFilters.Text += jobFltr;
					}
					txtGroupFilters.Text = "";
					foreach (string grpFltr in currSess.GroupFilters)
					{
						if (txtGroupFilters.Text.Length > 0)
							txtGroupFilters.Text += Environment.NewLine;
						txtGroupFilters.Text += grpFltr;
					}
				}
			}
			catch (System.Threading.ThreadAbortException) { /* this just occurs after the page redirect; no need to report an ex */}
			catch (Exception ex)
			{
				SPIMsgManager.SPI_AssertErrAttach(ex);
				WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(ex);
			}
			finally
			{
				SPIMsgManager.cSPI.SPI_RoutinePop(iProcId);
			}
		}
		protected void btnCancel_Click(object sender, EventArgs e)
		{
			int iProcId = 0;

			try
			{
				iProcId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".btnCancel_Click", (int)(SPICommonLib4.SPICommonLib.SPI_Rtn_Action.SPI_Rtn_ACT_Asserts | SPICommonLib4.SPICommonLib.SPI_Rtn_Action.SPI_Rtn_ACT_Notifys));

				Response.Redirect(this.ResolveClientUrl("~/" + ReturnPage));
			}
			catch (System.Threading.ThreadAbortException) { /* this just occurs after the page redirect; no need to report an ex */}
			catch (Exception ex)
			{
				SPIMsgManager.SPI_AssertErrAttach(ex);
				WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(ex);
			}
			finally
			{
				SPIMsgManager.cSPI.SPI_RoutinePop(iProcId);
			}
		}
		/// <summary>
		/// Session filters stay unchanged until Save is clicked; no redirect happens here.
		/// </summary>
		protected void btnClearFilter_Click(object sender, EventArgs e)
		{
			int iProcId = 0;

			try
			{
				iProcId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".btnClearFilter_Click", (int)(SPICommonLib4.SPICommonLib.SPI_Rtn_Action.SPI_Rtn_ACT_Asserts | SPICommonLib4.SPICommonLib.SPI_Rtn_Action.SPI_Rtn_ACT_Notifys));

				txtGroupFilters.Text = "";
				txtJobFilters.Text = "";
			}
			catch (Exception ex)
			{
				SPIMsgManager.SPI_AssertErrAttach(ex);
				WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(ex);
			}
			finally
			{
				SPIMsgManager.cSPI.SPI_RoutinePop(iProcId);
			}
		}
		protected void btnSave_Click(object sender, EventArgs e)
		{
			int iProcId = 0;

			try
			{
				iProcId = SPIMsgManager.cSPI.SPI_RoutinePush(ModuleName + ".btnSave_Click", (int)(SPICommonLib4.SPICommonLib.SPI_Rtn_Action.SPI_Rtn_ACT_Asserts | SPICommonLib4.SPICommonLib.SPI_Rtn_Action.SPI_Rtn_ACT_Notifys));

				Models.SessionData currSess = Models.SessionData.FindOrCreateSessionData(Request, Response, User.Identity);
				// Shows a message and stays on the page instead of saving.
				if(currSess == null)
				{
					WebErrorMessage.Text = "Browser session was not found.";
					return;
				}

				// Passes the boxes' text as typed, newlines included.
				currSess.SaveFilters(Request, Response, txtJobFilters.Text, txtGroupFilters.Text);

				// Reached only if SaveFilters returns normally; an exception there shows the error
				// on this page instead.
				Response.Redirect(this.ResolveClientUrl("~/" + ReturnPage));
			}
			catch (System.Threading.ThreadAbortException) { /* this just occurs after the page redirect; no need to report an ex */}
			catch (Exception ex)
			{
				SPIMsgManager.SPI_AssertErrAttach(ex);
				WebErrorMessage.Text = "An unexpected error occurred. " + SPIException.SPI_ExceptionMessage(ex);
			}
			finally
			{
				SPIMsgManager.cSPI.SPI_RoutinePop(iProcId);
			}
		}
	}
}
