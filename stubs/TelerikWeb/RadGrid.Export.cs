// Stand-in for Telerik.Web.UI grid export (GridTableView.ExportToCSV/ExportToExcel/ExportToWord/ExportToPdf).
// The stand-in does not export yet: each export says so instead of sending a file.
using System;

namespace Telerik.Web.UI
{
	public partial class GridTableView
	{
		public void ExportToCSV() { throw new NotSupportedException("The grid stand-in does not export to CSV yet."); }
		public void ExportToExcel() { throw new NotSupportedException("The grid stand-in does not export to Excel yet."); }
		public void ExportToWord() { throw new NotSupportedException("The grid stand-in does not export to Word."); }
		public void ExportToPdf() { throw new NotSupportedException("The grid stand-in does not export to PDF."); }
	}
}
