// Stand-in for Telerik.Web.UI.GridTableView: the grid's table (columns, data keys, rows) and its rendering.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
	[ParseChildren(true), PersistChildren(false)]
	public partial class GridTableView : WebControl, INamingContainer
	{
		public GridTableView() : base(HtmlTextWriterTag.Table) { }

		public GridTableView(RadGrid OwnerGrid) : this() { this.OwnerGrid = OwnerGrid; }

		public RadGrid OwnerGrid { get; }

		[PersistenceMode(PersistenceMode.InnerProperty)]
		public GridColumnCollection Columns { get; } = new GridColumnCollection();

		/// <summary>Fields whose values each row keeps in DataKeyValues.</summary>
		[TypeConverter(typeof(StringArrayConverter))]
		public string[] DataKeyNames { get; set; } = new string[0];

		/// <summary>The data rows, in order.</summary>
		public GridDataItemCollection Items { get; } = new GridDataItemCollection();

		/// <summary>By row index: the row's DataKeyNames values by name.</summary>
		public List<Dictionary<string, object>> DataKeyValues { get; } = new List<Dictionary<string, object>>();

		public string NoMasterRecordsText { get; set; } = "No records to display.";

		/// <summary>The column of that UniqueName (or data field); throws when there is none.</summary>
		public GridColumn GetColumn(string ColumnUniqueName)
		{
			return Columns.FirstOrDefault(c => c.UniqueName == ColumnUniqueName)
				?? throw new ArgumentException("No column has the unique name " + ColumnUniqueName + ".", nameof(ColumnUniqueName));
		}

		/// <summary>
		/// Makes one row a record of the data, with its data keys and its columns' cells. The rows' data keys are kept in
		/// the view state, so that a postback finds the same rows (LoadViewState) with what their cells held.
		/// </summary>
		internal void DataBindRows(object DataSource)
		{
			Controls.Clear();
			Items.Clear();
			DataKeyValues.Clear();
			var keptKeys = new List<object[]>();
			if (DataSource is IEnumerable rows)
			{
				foreach (object row in rows)
				{
					object[] keys = DataKeyNames.Select(k => DataBinder.GetPropertyValue(row, k)).ToArray();
					GridDataItem item = AddRow(row, keys);
					keptKeys.Add(keys);
					item.DataBind();
				}
			}
			ViewState["RowKeys"] = keptKeys.ToArray();
		}

		private GridDataItem AddRow(object DataItem, object[] Keys)
		{
			var item = new GridDataItem(this, Items.Count, DataItem);
			var keyValues = new Dictionary<string, object>();
			for (int i = 0; i < DataKeyNames.Length; i++)
				keyValues[DataKeyNames[i]] = Keys[i];
			DataKeyValues.Add(keyValues);
			foreach (GridColumn column in Columns)
				item.Cells.Add(column.CreateCell(item));
			Items.Add(item);
			Controls.Add(item);
			item.AddCells();
			return item;
		}

		/// <summary>On a postback: the rows of the last binding again, without their data; their cells and the controls
		/// in them then take back their own view state (and posted values).</summary>
		protected override void LoadViewState(object savedState)
		{
			base.LoadViewState(savedState);
			if (Items.Count == 0 && ViewState["RowKeys"] is object[] keptKeys)
			{
				foreach (object[] keys in keptKeys)
					AddRow(null, keys);
			}
		}

		protected override void RenderContents(HtmlTextWriter writer)
		{
			GridColumn[] visible = Columns.Where(c => c.Visible).ToArray();
			writer.RenderBeginTag(HtmlTextWriterTag.Thead);
			writer.RenderBeginTag(HtmlTextWriterTag.Tr);
			foreach (GridColumn column in visible)
			{
				writer.RenderBeginTag(HtmlTextWriterTag.Th);
				writer.WriteEncodedText(column.HeaderText ?? "");
				writer.RenderEndTag();
			}
			writer.RenderEndTag();
			writer.RenderEndTag();
			writer.RenderBeginTag(HtmlTextWriterTag.Tbody);
			if (Items.Count == 0)
			{
				writer.RenderBeginTag(HtmlTextWriterTag.Tr);
				writer.AddAttribute(HtmlTextWriterAttribute.Colspan, Math.Max(1, visible.Length).ToString());
				writer.RenderBeginTag(HtmlTextWriterTag.Td);
				writer.WriteEncodedText(NoMasterRecordsText);
				writer.RenderEndTag();
				writer.RenderEndTag();
			}
			foreach (GridDataItem item in Items)
				item.RenderRow(writer, visible);
			writer.RenderEndTag();
		}
	}
}
