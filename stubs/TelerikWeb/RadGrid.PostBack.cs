// Stand-in for Telerik.Web.UI.RadGrid on a postback: its table is in the page from Load on, so rows bound by an
// event handler (Rebind, an export) are bound inside the page and their templates find their data items. A grid
// with its ViewState turned off (EnableViewState="false") keeps no rows between requests, so on a postback it asks
// for its data again (NeedDataSource) once the postback's events have run, unless a handler already bound it.
using System;

namespace Telerik.Web.UI
{
	public partial class RadGrid
	{
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			EnsureChildControls();
			if (Page != null && Page.IsPostBack && !EnableViewState)
				Page.PreRenderComplete += BindOnPostBack;
		}

		private void BindOnPostBack(object sender, EventArgs e)
		{
			if (!m_Bound)
				BindGrid();
		}
	}
}
