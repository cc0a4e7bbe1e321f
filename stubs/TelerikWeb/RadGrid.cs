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
		public event GridCommandEventHandler ItemCommand;
		public event GridBiffExportingEventHandler BiffExporting;

		/// <summary>Asks for the data again (NeedDataSource) and makes the rows from it.</summary>
		public void Rebind()
		{
			BindGrid(GridRebindReason.ExplicitRebind);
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
				BindGrid(GridRebindReason.InitialLoad);
		}

		private void BindGrid(GridRebindReason Reason)
		{
			m_Bound = true;
			OnNeedDataSource(new GridNeedDataSourceEventArgs(Reason));
			MasterTableView.DataBindRows(DataSource);
		}

		protected virtual void OnNeedDataSource(GridNeedDataSourceEventArgs e) { NeedDataSource?.Invoke(this, e); }
		protected virtual void OnItemCommand(GridCommandEventArgs e) { ItemCommand?.Invoke(this, e); }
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

	public enum GridRebindReason { InitialLoad, ExplicitRebind, PostBackEvent }

	public class GridNeedDataSourceEventArgs : EventArgs
	{
		public GridNeedDataSourceEventArgs(GridRebindReason RebindReason) { this.RebindReason = RebindReason; }
		public GridRebindReason RebindReason { get; }
		public bool IsFromDetailTable => false;
	}

	public class GridCommandEventArgs : CommandEventArgs
	{
		public GridCommandEventArgs(GridItem Item, object CommandSource, CommandEventArgs Args) : base(Args)
		{
			this.Item = Item; this.CommandSource = CommandSource;
		}
		public GridItem Item { get; }
		public object CommandSource { get; }
		public bool Canceled { get; set; }
	}

	public delegate void GridNeedDataSourceEventHandler(object sender, GridNeedDataSourceEventArgs e);
	public delegate void GridCommandEventHandler(object sender, GridCommandEventArgs e);
	public delegate void GridBiffExportingEventHandler(object sender, GridBiffExportingEventArgs e);
}
