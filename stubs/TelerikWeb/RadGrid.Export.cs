// Stand-in for Telerik.Web.UI grid export (GridTableView.ExportToCSV/ExportToExcel/ExportToWord/ExportToPdf).
// CSV and Excel export the grid's rows (asking for them through NeedDataSource when the grid has none yet) in its
// visible columns and send them as a download in place of the page. Excel raises RadGrid.BiffExporting with the
// sheet (ExportStructure.cs) first and sends it as an Excel 2003 XML spreadsheet. Word and PDF are not exported.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.UI;
using Telerik.Web.UI.ExportInfrastructure;

namespace Telerik.Web.UI
{
	public partial class GridTableView
	{
		/// <summary>The visible columns as CSV: a header line, then one line per row, every value quoted.</summary>
		public void ExportToCSV()
		{
			OwnerGrid.BindForExport();
			GridColumn[] columns = ExportColumns();
			var csv = new StringBuilder();
			csv.Append(string.Join(",", columns.Select(c => CsvQuote(c.HeaderText)))).Append("\r\n");
			foreach (GridDataItem item in Items)
				csv.Append(string.Join(",", columns.Select(c => CsvQuote(ExportText(c, item))))).Append("\r\n");
			OwnerGrid.SendExport(".csv", "text/csv", csv.ToString());
		}

		/// <summary>
		/// The visible columns as a sheet (row 1 the headers, then one row per record), handed to BiffExporting to
		/// format, then sent as an Excel 2003 XML spreadsheet.
		/// </summary>
		public void ExportToExcel()
		{
			OwnerGrid.BindForExport();
			GridColumn[] columns = ExportColumns();
			var structure = new ExportStructure();
			var table = new Table(OwnerGrid.ID ?? "Sheet1");
			structure.Tables.Add(table);
			for (int col = 1; col <= columns.Length; col++)
			{
				Column column = table.Columns[col];
				Cell header = table.Cells[col, 1];
				header.Text = columns[col - 1].HeaderText ?? "";
				header.Value = header.Text;
				int row = 2;
				foreach (GridDataItem item in Items)
				{
					Cell cell = table.Cells[col, row++];
					cell.Value = ExportValue(columns[col - 1], item);
					cell.Text = ExportText(columns[col - 1], item);
				}
			}
			OwnerGrid.RaiseBiffExporting(new GridBiffExportingEventArgs(structure));
			OwnerGrid.SendExport(".xls", "application/vnd.ms-excel", structure.ToSpreadsheetXml());
		}

		public void ExportToWord() { throw new NotSupportedException("The grid stand-in does not export to Word."); }
		public void ExportToPdf() { throw new NotSupportedException("The grid stand-in does not export to PDF."); }

		private GridColumn[] ExportColumns() => Columns.Where(c => c.Visible).ToArray();

		/// <summary>The row's value of the column's data field; null for a column without one.</summary>
		private static object ExportValue(GridColumn Column, GridDataItem Item)
		{
			string field = (Column as GridBoundColumn)?.DataField ?? (Column as GridTemplateColumn)?.DataField;
			return string.IsNullOrEmpty(field) ? null : DataBinder.GetPropertyValue(Item.DataItem, field);
		}

		private static string ExportText(GridColumn Column, GridDataItem Item) => Convert.ToString(ExportValue(Column, Item));

		private static string CsvQuote(string Text) => "\"" + (Text ?? "").Replace("\"", "\"\"") + "\"";
	}

	public partial class RadGrid
	{
		/// <summary>Asks for the rows (NeedDataSource) when this request has not bound the grid yet.</summary>
		internal void BindForExport()
		{
			if (!m_Bound)
				BindGrid();
		}

		internal void RaiseBiffExporting(GridBiffExportingEventArgs e) { OnBiffExporting(e); }

		/// <summary>Sends the text as the response, a download named after the grid, in place of the page.</summary>
		internal void SendExport(string Extension, string ContentType, string Content)
		{
			HttpResponse response = Page.Response;
			response.ClearContent();
			response.ContentType = ContentType;
			response.ContentEncoding = Encoding.UTF8;
			response.AddHeader("Content-Disposition", "attachment; filename=\"" + (ID ?? "RadGridExport") + Extension + "\"");
			response.Write(Content);
			response.Flush();
			// What the page renders after this is dropped.
			response.SuppressContent = true;
		}
	}
}
