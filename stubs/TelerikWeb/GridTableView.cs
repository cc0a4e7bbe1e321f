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

		/// <summary>Makes one row a record of the data, with its data keys and its columns' cells.</summary>
		internal void DataBindRows(object DataSource)
		{
			Controls.Clear();
			Items.Clear();
			DataKeyValues.Clear();
			if (!(DataSource is IEnumerable rows)) return;
			int index = 0;
			foreach (object row in rows)
			{
				var item = new GridDataItem(this, index++, row);
				DataKeyValues.Add(DataKeyNames.ToDictionary(k => k, k => DataBinder.GetPropertyValue(row, k)));
				foreach (GridColumn column in Columns)
					item.Cells.Add(column.CreateCell(item));
				Items.Add(item);
				Controls.Add(item);
				item.DataBind();
			}
		}

		protected override void RenderContents(HtmlTextWriter writer)
		{
			GridColumn[] visible = Columns.Where(c => c.Visible && c.Display).ToArray();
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
