// Stand-in for the Telerik.Web.UI grid columns: bound columns (a data field or a path like "A.B") and
// template columns.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
	public class GridColumnCollection : Collection<GridColumn>
	{
	}

	public abstract class GridColumn
	{
		private string m_UniqueName;

		public string HeaderText { get; set; } = "";
		public bool Visible { get; set; } = true;

		/// <summary>The name GetColumn finds the column by; its data field when not set.</summary>
		public string UniqueName
		{
			get { return m_UniqueName ?? DefaultUniqueName; }
			set { m_UniqueName = value; }
		}

		protected virtual string DefaultUniqueName => "";

		/// <summary>The cell of this column in a row; its content is filled when the row is data-bound.</summary>
		internal abstract TableCell CreateCell(GridDataItem Item);
	}

	public class GridBoundColumn : GridColumn
	{
		public string DataField { get; set; } = "";
		public bool HtmlEncode { get; set; } = true;

		protected override string DefaultUniqueName => DataField;

		internal override TableCell CreateCell(GridDataItem Item)
		{
			var cell = new TableCell();
			cell.DataBinding += (sender, e) =>
			{
				object value = DataBinder.Eval(Item.DataItem, DataField);
				string text = Convert.ToString(value);
				cell.Text = HtmlEncode ? HttpUtility.HtmlEncode(text) : text;
			};
			return cell;
		}
	}

	public class GridTemplateColumn : GridColumn
	{
		public string DataField { get; set; } = "";

		[PersistenceMode(PersistenceMode.InnerProperty), TemplateContainer(typeof(GridDataItem)), Browsable(false)]
		public ITemplate ItemTemplate { get; set; }

		protected override string DefaultUniqueName => DataField;

		internal override TableCell CreateCell(GridDataItem Item)
		{
			var cell = new TableCell();
			ItemTemplate?.InstantiateIn(cell);
			return cell;
		}
	}
}
