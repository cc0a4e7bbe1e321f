// Stand-in for the Telerik.Web.UI grid rows: GridItem, GridDataItem (one record, its cells and the controls of
// its template cells) and their collection.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
	public abstract class GridItem : Control, INamingContainer
	{
		protected GridItem(GridTableView OwnerTableView, int ItemIndex)
		{
			this.OwnerTableView = OwnerTableView; this.ItemIndex = ItemIndex;
			// A fixed id, so the controls of a row have the same names again when the row is made anew on a postback.
			ID = "i" + ItemIndex.ToString();
		}

		public GridTableView OwnerTableView { get; }

		/// <summary>0-based position among the table's data rows.</summary>
		public int ItemIndex { get; }
	}

	public class GridDataItem : GridItem, IDataItemContainer
	{
		public GridDataItem(GridTableView OwnerTableView, int ItemIndex, object DataItem) : base(OwnerTableView, ItemIndex)
		{
			this.DataItem = DataItem;
		}

		public object DataItem { get; }
		// Asked by ASP.NET's data binding through the interface.
		int IDataItemContainer.DataItemIndex => ItemIndex;
		int IDataItemContainer.DisplayIndex => ItemIndex;

		/// <summary>One cell per column of the table, in column order.</summary>
		public List<TableCell> Cells { get; } = new List<TableCell>();

		protected override void CreateChildControls()
		{
			foreach (TableCell cell in Cells) Controls.Add(cell);
		}

		internal void AddCells()
		{
			EnsureChildControls();
		}

		public override void DataBind()
		{
			EnsureChildControls();
			base.DataBind();
		}

		internal void RenderRow(HtmlTextWriter writer, GridColumn[] VisibleColumns)
		{
			writer.RenderBeginTag(HtmlTextWriterTag.Tr);
			for (int i = 0; i < Cells.Count; i++)
				if (VisibleColumns.Contains(OwnerTableView.Columns[i])) Cells[i].RenderControl(writer);
			writer.RenderEndTag();
		}

		protected override void Render(HtmlTextWriter writer)
		{
			RenderRow(writer, OwnerTableView.Columns.Where(c => c.Visible).ToArray());
		}
	}

	public class GridDataItemCollection : IEnumerable<GridDataItem>
	{
		private readonly List<GridDataItem> m_Items = new List<GridDataItem>();
		internal void Add(GridDataItem item) { m_Items.Add(item); }
		internal void Clear() { m_Items.Clear(); }
		public int Count => m_Items.Count;
		public IEnumerator<GridDataItem> GetEnumerator() => m_Items.GetEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
	}
}
