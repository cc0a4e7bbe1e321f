// Stand-in for Telerik.Web.UI.ExportInfrastructure: the sheet a grid's Excel export builds before writing it,
// and the event args of RadGrid.BiffExporting that hand it to the page. Rows, columns and cells are 1-based.
using System;
using System.Collections.Generic;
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
