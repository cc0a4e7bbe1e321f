/*
 * Drives the job log and MFT log pages of the hosted site on the log test data, and checks their
 * run lists, segments, record filters, errors and exports. Each page test builds a Browser on
 * PageHost.LogData, gets a path made by LogPath, posts that page back with fields made by With,
 * and reads the answer's options, rows, message or headers. The last test builds a JobListModel
 * directly, and it sets the thread culture for its own run only.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Xml.Linq;
using FenleTia.Models;
using Xunit;

namespace FenleTia.Tests
{
	/// <summary>The job log and MFT log pages, run by the site's host on LogTestData.xml (page size 3).</summary>
	public class JobLogTests
	{
		const string Guid = "6f1d3c2a-0b7e-4d55-9a61-2c3e8f0a1b99";
		/// <summary>
		/// Flattened name/value pairs that check all four record-kind boxes. A post that leaves a
		/// pair out sends that box unchecked.
		/// </summary>
		static readonly string[] AllKinds = { "chkShowAdds", "on", "chkShowReplaces", "on", "chkShowDeletes", "on", "chkShowAlters", "on" };

		/// <summary>
		/// JobLog paths carry a "0" segment between the job id and the scheduler that MFTLog paths
		/// lack. For example, ("JobLog", 1) gives "JobLog/&lt;Guid&gt;/1/0/SCHED".
		/// </summary>
		static string LogPath(string Page, int JobId, string Scheduler = "SCHED") =>
			Page == "JobLog" ? $"JobLog/{Guid}/{JobId}/0/{Scheduler}" : $"MFTLog/{Guid}/{JobId}/{Scheduler}";

		/// <summary>The fields of a post back with every kind of record shown.</summary>
		static string[] With(params string[] Fields) => AllKinds.Concat(Fields).ToArray();

		/// <summary>
		/// Job 1 has runs 11 and 12, with 12 selected, and its 8 records fill three pages of 3.
		/// </summary>
		[Theory]
		[InlineData("JobLog")]
		[InlineData("MFTLog")]
		public void LogPageListsRunsShowsSegmentsFiltersAndResetsOnAnotherRun(string Page)
		{
			var browser = new Browser(PageHost.LogData);
			PageHost.Answer page = browser.Get(LogPath(Page, 1));

			// Cutting at the first space plus six keeps the value and "Daily" and drops the time
			// after it. For "*12 Daily …", IndexOf(' ') is 3, so the first 9 characters are kept.
			Assert.Equal(new[] { "11 Daily", "*12 Daily" }, page.Options("comboJobs").Select(o => o.Substring(0, o.IndexOf(' ') + 6)));
			Assert.Contains("There are 8 records in this log.", page.Body);
			// With 8 records at 3 a page, ceil(8/3) gives 3 segments, labelled "n of 3", with the
			// first selected.
			Assert.Equal(new[] { "*1 1 of 3", "2 2 of 3", "3 3 of 3" }, page.Options("comboSegments"));
			// Each row is its cells joined by "|": the record kind comes first and the record text
			// last.
			Assert.Equal(new[] { "Add", "Add", "Replace" }, page.Rows().Select(r => r.Split('|')[0]));
			Assert.EndsWith("|r2", page.Rows()[0]);

			// __EVENTTARGET naming comboSegments makes the post a change of that combo. Segment 3
			// holds the last 8 − 6 = 2 records.
			PageHost.Answer last = browser.PostBack(page, With("__EVENTTARGET", "$comboSegments", "comboJobs", "12", "comboSegments", "3"));
			Assert.Equal(new[] { "r8", "r9" }, last.Rows().Select(r => r.Split('|').Last()));

			// chkShowAdds is left out here, so only the non-Add records count. That is 4 of the 8,
			// and segment 1 shows the first three of them.
			PageHost.Answer noAdds = browser.PostBack(page, "btnRefresh", "Refresh", "comboJobs", "12", "comboSegments", "1",
				"chkShowReplaces", "on", "chkShowDeletes", "on", "chkShowAlters", "on");
			Assert.Contains("There are 4 records in this log.", noAdds.Body);
			Assert.Equal(new[] { "r4", "r5", "r7" }, noAdds.Rows().Select(r => r.Split('|').Last()));

			// This post starts from the segment-3 page and still sends comboSegments 3. Run 11
			// shows no count and no segments, so the segment choice does not carry over to the
			// other run.
			PageHost.Answer other = browser.PostBack(last, With("__EVENTTARGET", "$comboJobs", "comboJobs", "11", "comboSegments", "3"));
			Assert.Equal("*11", other.Options("comboJobs")[0].Split(' ')[0]);
			Assert.DoesNotContain("records in this log", other.Body);
			Assert.Empty(other.Options("comboSegments"));
			Assert.Equal(new[] { "a1" }, other.Rows().Select(r => r.Split('|').Last()));
		}

		/// <summary>
		/// Job 2's log gets no segment combo. Job 3's log gets two segments, and the second one
		/// starts at r4.
		/// </summary>
		[Theory]
		[InlineData(2, 0, null)]
		[InlineData(3, 2, "r4")]
		public void LogLongerThanAPageGetsOneSegmentPerPageAndTheLastStartsAtItsRange(int JobId, int Segments, string LastStartsWith)
		{
			var browser = new Browser(PageHost.LogData);
			PageHost.Answer page = browser.Get(LogPath("JobLog", JobId));
			Assert.Equal(Segments, page.Options("comboSegments").Count);
			if (Segments == 0) return;

			// In this data a job's run value is 100 plus its job id; job 3 gives "103".
			PageHost.Answer last = browser.PostBack(page, With("__EVENTTARGET", "$comboSegments", "comboJobs", (100 + JobId).ToString(), "comboSegments", Segments.ToString()));
			Assert.EndsWith("|" + LastStartsWith, last.Rows()[0]);
		}

		[Fact]
		public void RunListLineWithFewerThanSixFieldsIsSkipped()
		{
			// The job's name holds a line break, so its run comes back as a one-field line and a six-field one.
			PageHost.Answer page = new Browser(PageHost.LogData).Get(LogPath("JobLog", 6));
			// An empty message shows the one-field line is skipped without raising an error.
			Assert.Equal("", page.Message);
			// "*106 Name" is 9 characters long; it proves run 106 is the only run and is selected.
			Assert.Equal("*106 Name", page.Options("comboJobs").Single().Substring(0, 9));
			Assert.EndsWith("|b1", page.Rows().Single());
		}

		[Fact]
		public void MFTLogShowsARunWhoseIdIsPastTheIntRange()
		{
			PageHost.Answer page = new Browser(PageHost.LogData).Get(LogPath("MFTLog", 7));
			Assert.Equal("", page.Message);
			Assert.EndsWith("|big1", page.Rows().Single());
		}

		[Theory]
		[InlineData("JobLog")]
		[InlineData("MFTLog")]
		public void UnknownSchedulerShowsTheErrorInsteadOfAList(string Page)
		{
			// The error replaces the list, so comboJobs renders with no options.
			PageHost.Answer page = new Browser(PageHost.LogData).Get(LogPath(Page, 1, "NOSUCHHOST"));
			Assert.Equal("An unexpected error occurred. Scheduler=NOSUCHHOST was not found.", page.Message);
			Assert.Empty(page.Options("comboJobs"));
		}

		[Theory]
		[InlineData("JobLog")]
		[InlineData("MFTLog")]
		public void ExportCsvSendsTheGridsRecordsInTheExportColumns(string Page)
		{
			var browser = new Browser(PageHost.LogData);
			// The browser's zone offset in minutes, read by the page for the Local Time column.
			browser.SetCookie("ZoneOffsetMinutes", "60");
			PageHost.Answer page = browser.Get(LogPath(Page, 1));
			PageHost.Answer csv = browser.PostBack(page, With("btnExportCSV", "Export CSV", "comboJobs", "12", "comboSegments", "1"));

			Assert.Equal("attachment; filename=\"gridLog.csv\"", csv.Header("Content-Disposition"));
			// Each CSV line quotes both of its fields. The expected times use the current
			// culture's default DateTime format, and Event is "Kind: text".
			Assert.Equal(new[] { "\"Local Time\",\"Event\"", $"\"{new DateTime(2025, 6, 2, 3, 0, 2)}\",\"Add: r2\"", $"\"{new DateTime(2025, 6, 2, 3, 0, 3)}\",\"Add: r3\"", $"\"{new DateTime(2025, 6, 2, 3, 0, 4)}\",\"Replace: r4\"" },
				csv.Body.Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries));
		}

		[Theory]
		[InlineData("JobLog")]
		[InlineData("MFTLog")]
		public void ExportExcelSendsTheSheetAsBiffExportingFormattedIt(string Page)
		{
			var browser = new Browser(PageHost.LogData);
			PageHost.Answer page = browser.Get(LogPath(Page, 1));
			PageHost.Answer xls = browser.PostBack(page, With("btnExportExcel", "Export Excel", "comboJobs", "12", "comboSegments", "3"));

			Assert.Equal("attachment; filename=\"gridLog.xls\"", xls.Header("Content-Disposition"));
			XNamespace ss = "urn:schemas-microsoft-com:office:spreadsheet";
			XElement book = XElement.Parse(xls.Body);
			// Finds the Style element whose ID equals the cell's StyleID. It gives null for an
			// unstyled cell.
			XElement Style(XElement Cell) => book.Descendants(ss + "Style").SingleOrDefault(s => (string)s.Attribute(ss + "ID") == (string)Cell.Attribute(ss + "StyleID"));
			var rows = book.Descendants(ss + "Row").Select(r => r.Elements(ss + "Cell").ToList()).ToList();

			Assert.Equal(new[] { "128", "128" }, book.Descendants(ss + "Column").Select(c => (string)c.Attribute(ss + "Width")));
			Assert.Equal(new[] { "Local Time", "Event" }, rows[0].Select(c => c.Value));
			Assert.All(rows[0], c => Assert.Equal("1", (string)Style(c).Element(ss + "Font").Attribute(ss + "Bold")));
			// With no offset cookie, the time cells hold ISO values with milliseconds.
			Assert.Equal(new[] { "2025-06-02T02:00:08.000|Replace: r8", "2025-06-02T02:00:09.000|Add: r9" }, rows.Skip(1).Select(r => r[0].Value + "|" + r[1].Value));
			// Every time cell carries the date format, including the header cell.
			Assert.All(rows, r => Assert.Equal("M/d/yyyy h:mm:ss AM/PM", (string)Style(r[0]).Element(ss + "NumberFormat").Attribute(ss + "Format")));
			Assert.All(rows.Skip(1), r => Assert.Null(Style(r[1])));
		}

		[Theory]
		[InlineData(120, "2025-06-02 04:00:00")]
		[InlineData(int.MinValue, null)]
		public void RunIsNamedWithItsTimeInTheBrowsersZone(int Offset, string Local)
		{
			CultureInfo keep = Thread.CurrentThread.CurrentCulture;
			// Makes the model's own formatting independent of the machine's culture. The finally
			// block restores the culture.
			Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
			try
			{
				var run = new JobListModel { JobName = "Daily", EventTime = new DateTime(2025, 6, 2, 2, 0, 0), TimeZoneOffsetInMinutes = Offset };
				// An offset of int.MinValue falls back to the machine's local time for the UTC
				// event. An offset of 120 turns 02:00 into 04:00.
				DateTime expected = Local == null ? new DateTime(2025, 6, 2, 2, 0, 0, DateTimeKind.Utc).ToLocalTime() : DateTime.Parse(Local, CultureInfo.InvariantCulture);
				Assert.Equal(expected, run.EventTimeLocal);
				// The display name is the job name, a space, then the local time. For example:
				// "Daily 06/02/2025 04:00:00".
				Assert.Equal("Daily " + expected.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture), run.DisplayName);
			}
			finally { Thread.CurrentThread.CurrentCulture = keep; }
		}
	}
}
