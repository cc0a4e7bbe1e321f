// Stand-in for Telerik.Web.UI.ExportInfrastructure: the sheet a grid's Excel export builds before writing it,
// and the event args of RadGrid.BiffExporting that hand it to the page. Rows, columns and cells are 1-based.
// The sheet is written out as an Excel 2003 XML spreadsheet (SpreadsheetML).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Xml;
using Telerik.Web.UI.ExportInfrastructure;

namespace Telerik.Web.UI
{
	public class GridBiffExportingEventArgs : EventArgs
	{
		public GridBiffExportingEventArgs(ExportStructure ExportStructure) { this.ExportStructure = ExportStructure; }
		public ExportStructure ExportStructure { get; }
	}
}

namespace Telerik.Web.UI.ExportInfrastructure
{
	public class ExportStructure
	{
		/// <summary>0-based list of sheets.</summary>
		public List<Table> Tables { get; } = new List<Table>();

		/// <summary>
		/// The sheets as an Excel 2003 XML spreadsheet: column widths, bold rows, each cell's number format, and
		/// dates and numbers typed as such (other values as their text).
		/// </summary>
		public string ToSpreadsheetXml()
		{
			const string ss = "urn:schemas-microsoft-com:office:spreadsheet";
			// One style for each mix of bold row and number format the cells use.
			var styles = new List<(bool Bold, string Format)>();
			foreach (Table table in Tables)
				for (int row = 1; row <= table.RowCount; row++)
					for (int col = 1; col <= table.ColumnCount; col++)
					{
						var style = (RowBold(table, row), CellAt(table, col, row).Format);
						if ((style.Item1 || style.Item2.Length > 0) && !styles.Contains(style)) styles.Add(style);
					}

			var text = new System.IO.MemoryStream();
			var settings = new XmlWriterSettings { Indent = true, Encoding = new UTF8Encoding(false) };
			using (XmlWriter x = XmlWriter.Create(text, settings))
			{
				x.WriteStartDocument();
				x.WriteProcessingInstruction("mso-application", "progid=\"Excel.Sheet\"");
				x.WriteStartElement("", "Workbook", ss);
				x.WriteAttributeString("xmlns", "ss", null, ss);
				x.WriteStartElement("", "Styles", ss);
				for (int i = 0; i < styles.Count; i++)
				{
					x.WriteStartElement("", "Style", ss);
					x.WriteAttributeString("ss", "ID", ss, "s" + (i + 1));
					if (styles[i].Bold)
					{
						x.WriteStartElement("", "Font", ss);
						x.WriteAttributeString("ss", "Bold", ss, "1");
						x.WriteEndElement();
					}
					if (styles[i].Format.Length > 0)
					{
						x.WriteStartElement("", "NumberFormat", ss);
						x.WriteAttributeString("ss", "Format", ss, styles[i].Format);
						x.WriteEndElement();
					}
					x.WriteEndElement();
				}
				x.WriteEndElement();
				foreach (Table table in Tables)
				{
					x.WriteStartElement("", "Worksheet", ss);
					x.WriteAttributeString("ss", "Name", ss, table.Title ?? "Sheet");
					x.WriteStartElement("", "Table", ss);
					for (int col = 1; col <= table.ColumnCount; col++)
					{
						x.WriteStartElement("", "Column", ss);
						double width = table.ColumnMap.TryGetValue(col, out Column column) ? column.Width : new Column().Width;
						x.WriteAttributeString("ss", "Width", ss, width.ToString(CultureInfo.InvariantCulture));
						x.WriteEndElement();
					}
					for (int row = 1; row <= table.RowCount; row++)
					{
						x.WriteStartElement("", "Row", ss);
						for (int col = 1; col <= table.ColumnCount; col++)
						{
							Cell cell = CellAt(table, col, row);
							x.WriteStartElement("", "Cell", ss);
							int style = styles.IndexOf((RowBold(table, row), cell.Format));
							if (style >= 0) x.WriteAttributeString("ss", "StyleID", ss, "s" + (style + 1));
							x.WriteStartElement("", "Data", ss);
							object value = cell.Value;
							if (value is DateTime date)
							{
								x.WriteAttributeString("ss", "Type", ss, "DateTime");
								x.WriteString(date.ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture));
							}
							else if (value is int || value is long || value is short || value is double || value is float || value is decimal)
							{
								x.WriteAttributeString("ss", "Type", ss, "Number");
								x.WriteString(Convert.ToString(value, CultureInfo.InvariantCulture));
							}
							else
							{
								x.WriteAttributeString("ss", "Type", ss, "String");
								x.WriteString(cell.Text ?? "");
							}
							x.WriteEndElement();
							x.WriteEndElement();
						}
						x.WriteEndElement();
					}
					x.WriteEndElement();
					x.WriteEndElement();
				}
				x.WriteEndElement();
			}
			return Encoding.UTF8.GetString(text.ToArray());
		}

		private static bool RowBold(Table Table, int Row) => Table.RowMap.TryGetValue(Row, out Row r) && r.Style.Font.Bold;

		private static Cell CellAt(Table Table, int Column, int Row) => Table.CellMap.TryGetValue((Column, Row), out Cell cell) ? cell : new Cell();
	}

	public class Table
	{
		public Table(string Title) { this.Title = Title; Rows = new RowCollection(this); Columns = new ColumnCollection(this); Cells = new CellCollection(this); }

		public string Title { get; set; }
		public RowCollection Rows { get; }
		public ColumnCollection Columns { get; }
		public CellCollection Cells { get; }

		internal readonly Dictionary<int, Row> RowMap = new Dictionary<int, Row>();
		internal readonly Dictionary<int, Column> ColumnMap = new Dictionary<int, Column>();
		internal readonly Dictionary<(int, int), Cell> CellMap = new Dictionary<(int, int), Cell>();
		internal int RowCount;
		internal int ColumnCount;
	}

	public class ExportStyle
	{
		public ExportFont Font { get; } = new ExportFont();
	}

	public class ExportFont
	{
		public bool Bold { get; set; }
	}

	public class Row
	{
		public ExportStyle Style { get; } = new ExportStyle();
	}

	public class Column
	{
		/// <summary>Width in points.</summary>
		public double Width { get; set; } = 64;
	}

	public class Cell
	{
		public string Text { get; set; } = "";
		public object Value { get; set; }
		/// <summary>Excel number format; empty for the default.</summary>
		public string Format { get; set; } = "";
	}

	/// <summary>Row n (1-based) of the table; asking for a row past the last one extends the table.</summary>
	public class RowCollection
	{
		private readonly Table m_Table;
		internal RowCollection(Table Table) { m_Table = Table; }
		public int Count => m_Table.RowCount;
		public Row this[int index]
		{
			get
			{
				if (index < 1) throw new ArgumentOutOfRangeException(nameof(index), "Rows are numbered from 1.");
				if (!m_Table.RowMap.TryGetValue(index, out Row row)) m_Table.RowMap[index] = row = new Row();
				m_Table.RowCount = Math.Max(m_Table.RowCount, index);
				return row;
			}
		}
	}

	/// <summary>Column n (1-based) of the table; asking for a column past the last one extends the table.</summary>
	public class ColumnCollection
	{
		private readonly Table m_Table;
		internal ColumnCollection(Table Table) { m_Table = Table; }
		public int Count => m_Table.ColumnCount;
		public Column this[int index]
		{
			get
			{
				if (index < 1) throw new ArgumentOutOfRangeException(nameof(index), "Columns are numbered from 1.");
				if (!m_Table.ColumnMap.TryGetValue(index, out Column column)) m_Table.ColumnMap[index] = column = new Column();
				m_Table.ColumnCount = Math.Max(m_Table.ColumnCount, index);
				return column;
			}
		}
	}

	/// <summary>Cell [column, row], both 1-based; a cell past the table's edge extends it.</summary>
	public class CellCollection
	{
		private readonly Table m_Table;
		internal CellCollection(Table Table) { m_Table = Table; }
		public Cell this[int column, int row]
		{
			get
			{
				if (column < 1 || row < 1) throw new ArgumentOutOfRangeException(column < 1 ? nameof(column) : nameof(row), "Cells are numbered from 1.");
				if (!m_Table.CellMap.TryGetValue((column, row), out Cell cell)) m_Table.CellMap[(column, row)] = cell = new Cell();
				m_Table.RowCount = Math.Max(m_Table.RowCount, row);
				m_Table.ColumnCount = Math.Max(m_Table.ColumnCount, column);
				return cell;
			}
		}
	}
}
