// Stand-in for Telerik.Web.UI.RadGrid: a data grid bound through its NeedDataSource event (on the first load and
// on Rebind), showing its MasterTableView's columns; on other postbacks its rows come back from the view state. Rows: GridItems.cs; columns: GridColumns.cs; export:
// RadGrid.Export.cs.
using System;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
	[ParseChildren(true), PersistChildren(false)]
	public partial class RadGrid : WebControl, INamingContainer
	{
		private bool m_Bound;

		public RadGrid() : base(HtmlTextWriterTag.Div)
		{
			MasterTableView = new GridTableView(this);
		}

		[PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public GridTableView MasterTableView { get; }

		/// <summary>Set by the NeedDataSource handler; the rows are made from it.</summary>
		public object DataSource { get; set; }

		public bool AutoGenerateColumns { get; set; }

		public event GridNeedDataSourceEventHandler NeedDataSource;
		/// <summary>Wired by the pages; the stand-in shows no command items, so nothing raises it.</summary>
		public event GridCommandEventHandler ItemCommand;
		public event GridBiffExportingEventHandler BiffExporting;

		/// <summary>Asks for the data again (NeedDataSource) and makes the rows from it.</summary>
		public void Rebind()
		{
			BindGrid();
		}

		/// <summary>The table is in the control tree from the start, so its rows come back with the view state.</summary>
		protected override void OnInit(EventArgs e)
		{
			base.OnInit(e);
			EnsureChildControls();
		}

		protected override void OnPreRender(EventArgs e)
		{
			base.OnPreRender(e);
			if (!m_Bound && Page != null && !Page.IsPostBack)
				BindGrid();
		}

		private void BindGrid()
		{
			m_Bound = true;
			OnNeedDataSource(new GridNeedDataSourceEventArgs());
			MasterTableView.DataBindRows(DataSource);
		}

		protected virtual void OnNeedDataSource(GridNeedDataSourceEventArgs e) { NeedDataSource?.Invoke(this, e); }
		protected virtual void OnBiffExporting(GridBiffExportingEventArgs e) { BiffExporting?.Invoke(this, e); }

		protected override void CreateChildControls()
		{
			Controls.Clear();
			Controls.Add(MasterTableView);
		}

		protected override void RenderContents(HtmlTextWriter writer)
		{
			EnsureChildControls();
			MasterTableView.RenderControl(writer);
		}
	}

	public class GridNeedDataSourceEventArgs : EventArgs
	{
	}

	public class GridCommandEventArgs : CommandEventArgs
	{
		public GridCommandEventArgs(CommandEventArgs Args) : base(Args) { }
	}

	public delegate void GridNeedDataSourceEventHandler(object sender, GridNeedDataSourceEventArgs e);
	public delegate void GridCommandEventHandler(object sender, GridCommandEventArgs e);
	public delegate void GridBiffExportingEventHandler(object sender, GridBiffExportingEventArgs e);
}
