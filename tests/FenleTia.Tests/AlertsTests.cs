/*
 * Asks the alerts page through a Browser and checks what it shows: the job and reporting
 * scheduler, the grid's messages, and the default range start. It also checks how posted options
 * and ranges change the list, the range errors, the time shift taken from the ZoneOffsetMinutes
 * cookie, and Perform actions on checked rows. It ends with direct checks of
 * AlertModel.AlertTypeText and EventTimeLocal. The Pages collection groups these tests with the
 * other page tests.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using FenleTia.Models;
using SPIEnumLib;
using SPIFileIOShared;
using Xunit;

namespace FenleTia.Tests
{
	/// <summary>The alerts page (Views/Alerts/ViewAlerts.aspx) asked as a browser does, and the AlertModel it shows.</summary>
	[Collection("Pages")]
	public class AlertsTests
	{
		const string SyncDB = PageHost.SyncDB;
		const string HubDB = PageHost.HubDB;
		const string RuleSet = PageHost.RuleSet;
		/// <summary>
		/// The alerts page most tests open; the page names its job Payroll Copy and shows two
		/// unresolved alerts by default.
		/// </summary>
		const string Payroll = "/Alerts/" + SyncDB + "/5/sched1";
		/// <summary>
		/// The format in which the page shows its range boxes and in which the tests post them.
		/// </summary>
		const string DateFormat = "yyyy-MM-dd HH:mm:ss";
		static readonly DateTime Now = PageHost.Now;

		/// <summary>
		/// Cookies are set before the first request so the page sees them at once; any status other
		/// than 200 fails the test.
		/// </summary>
		static Browser Open(string Url, params KeyValuePair<string, string>[] Cookies)
		{
			var browser = new Browser();
			foreach (var c in Cookies) browser.SetCookie(c.Key, c.Value);
			Assert.Equal(200, browser.Get(Url).Status);
			return browser;
		}

		/// <summary>The grid's messages, in the order shown.</summary>
		static string[] Rows(Browser Page) =>
			Regex.Matches(Page.Last.Body, @"<tr>\s*<td>[^<]*</td><td>[^<]*</td><td>([^<]*)</td>").Cast<Match>().Select(m => m.Groups[1].Value).ToArray();

		[Fact]
		public void Alerts_page_names_the_job_and_lists_the_unresolved_alerts_of_the_last_three_months()
		{
			Browser page = Open(Payroll);
			Assert.Contains("Payroll Copy", page.Last.Body);
			Assert.Contains("Reported from sched1", page.Last.Body);
			// %26 in the query is an ampersand, so the scheduler name R&D is echoed HTML-encoded
			// as R&amp;D.
			Assert.Contains("Reported from R&amp;D", Open(Payroll + "?Scheduler=R%26D").Last.Body);
			Assert.Equal(new[] { "Aborted in exec 3", "Scan failed in exec 2" }, Rows(page));
			// The default low bound is the first of the month three months back; on 2026-03-15,
			// for example, it shows as 2025-12-01 00:00:00.
			Assert.Contains("value=\"" + new DateTime(Now.Year, Now.Month, 1).AddMonths(-3).ToString(DateFormat) + "\"", page.Last.Body);
		}

		[Theory]
		[InlineData(false, false, -30, "Aborted in exec 3|Scan failed in exec 2")]
		[InlineData(true, false, -30, "Aborted in exec 3|Scan failed in exec 2|Resolved errors")]
		[InlineData(false, true, -30, "Aborted in exec 3")]
		public void Refresh_lists_again_with_the_options_and_range_posted(bool IncludeResolved, bool OnlyLastExec, double LowDays, string Expected)
		{
			Browser page = Open(Payroll);
			// A checked box posts "on"; an unchecked one posts null.
			page.Post("chkIncludeResolved", IncludeResolved ? "on" : null, "chkOnlyLastExec", OnlyLastExec ? "on" : null,
				"timeLow", Now.AddDays(LowDays).ToString(DateFormat), "timeHigh", "9999-12-30 00:00:00", "btnRefresh", "Refresh");
			// An empty message means the posted range was accepted.
			Assert.Equal("", page.Last.Message);
			Assert.Equal(Expected.Split('|'), Rows(page));
		}

		[Theory]
		[InlineData("", "9999-12-30 00:00:00", null, "The Low Date/Time value must be set to a valid value. ")]
		[InlineData("1899-12-31 00:00:00", "9999-12-30 00:00:00", null, "The Low Date/Time value must be set to a valid value. ")]
		[InlineData("2020-01-01 00:00:00", "", null, "The High Date/Time value must be set to a valid value. ")]
		[InlineData("2020-01-01 00:00:00", "9999-12-31 00:00:00", null, "The High Date/Time value must be set to a valid value. ")]
		[InlineData("2020-01-02 00:00:00", "2020-01-01 00:00:00", null, "The High Date/Time value must be greater than the Low Date/Time value. ")]
		[InlineData("", "", "on", "")]
		public void A_missing_or_reversed_range_shows_its_error_instead_of_a_list_unless_only_the_last_execution_is_asked(string Low, string High, string OnlyLastExec, string Error)
		{
			Browser page = Open(Payroll);
			page.Post("chkOnlyLastExec", OnlyLastExec, "timeLow", Low, "timeHigh", High, "btnRefresh", "Refresh");
			// The page's message lacks the trailing space of the expected text, so that text is
			// trimmed before comparing.
			Assert.Equal(Error.Trim(), page.Last.Message);
			// An error empties the grid; without one, only the last execution's single alert is
			// listed.
			Assert.Equal(Error == "" ? 1 : 0, Rows(page).Length);
		}

		[Fact]
		public void Event_times_show_in_the_zone_of_the_ZoneOffsetMinutes_cookie_and_the_range_is_read_in_it()
		{
			// Alert 12's time is read from the scheduler data as UTC, so its expected local time
			// is that value plus the cookie's offset.
			DateTime scan = DateTime.Parse(Regex.Match(PageHost.SchedulerData, "Id='12'[^/]*EventTime='([^']*)'").Groups[1].Value, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal);
			// An offset of -300 minutes puts local time five hours behind UTC: 15:00 UTC shows as
			// 10:00.
			Browser page = Open(Payroll, new KeyValuePair<string, string>("ZoneOffsetMinutes", "-300"));
			Assert.Contains(string.Format("<td>{0:d}\n{0:T}</td><td>Scan failed in exec 2</td>", scan.AddMinutes(-300)), page.Last.Body);

			// A range of a minute either side of the alert's local time finds it only when read in that zone.
			page.Post("timeLow", scan.AddMinutes(-300 - 1).ToString(DateFormat), "timeHigh", scan.AddMinutes(-300 + 1).ToString(DateFormat), "btnRefresh", "Refresh");
			// The two-minute window around the shifted time holds only this alert, so the posted
			// range must have been read in the cookie's zone too.
			Assert.Equal(new[] { "Scan failed in exec 2" }, Rows(page));
		}

		[Theory]
		[InlineData("/Alerts/" + SyncDB + "/6/SCHED1", "21", "22")]
		[InlineData("/Alerts/" + HubDB + "/" + RuleSet + "/SCHED1", "5d2a8f10-3333-4e2f-8c00-00000000c001", "5d2a8f10-3333-4e2f-8c00-00000000c002")]
		public void Perform_actions_sends_the_checked_rows_guid_or_else_number_and_shows_the_schedulers_answer(string Url, string FirstKey, string SecondKey)
		{
			Browser page = Open(Url);
			Assert.Equal(new[] { "first", "second" }, Rows(page));
			// The box names carry the row index: i0 is the first row, which is marked for retry,
			// and i1 is the second, marked resolved.
			page.Post("timeLow", "2000-01-01 00:00:00", "timeHigh", "9999-12-30 00:00:00",
				"gridAlerts$ctl00$i0$chkRetry", "on", "gridAlerts$ctl00$i1$chkResolved", "on", "btnPerformActions", "Perform actions");
			// The sync job identifies its alerts by number and the hub job by guid, and each
			// action reports its own line.
			Assert.Equal("Retry requested for 1 alert(s) at Scheduler=SCHED1: " + FirstKey + ".\n" +
				"Resolved 1 alert(s) at Scheduler=SCHED1: " + SecondKey + ".", page.Last.Message);
			// Both rows leave the default list once acted on.
			Assert.Empty(Rows(page));

			page.Post("chkIncludeResolved", "on", "timeLow", "2000-01-01 00:00:00", "timeHigh", "9999-12-30 00:00:00", "btnRefresh", "Refresh");
			// With resolved alerts included, both rows come back with the Resolved box checked,
			// the retried one too.
			Assert.Equal(2, Regex.Matches(page.Last.Body, "title=\"Checked indicates no action is needed by the system. \"><input [^>]*chkResolved[^>]*checked=\"checked\"").Count);
		}

		[Fact]
		public void Perform_actions_with_nothing_checked_says_so()
		{
			Browser page = Open(Payroll);
			page.Post("timeLow", "2000-01-01 00:00:00", "timeHigh", "9999-12-30 00:00:00", "btnPerformActions", "Perform actions");
			// The expected message matches the page's text word for word.
			Assert.Equal("No items have been marks with actions.", page.Last.Message);
			Assert.Equal(2, Rows(page).Length);
		}

		[Theory]
		[InlineData(MFTEnums.AlertFilter_FilterTypes.LoginFailure, "Login")]
		[InlineData(MFTEnums.AlertFilter_FilterTypes.ScheduleAltered, "Job Altered")]
		[InlineData(MFTEnums.AlertFilter_FilterTypes.SureSyncWarning, "Warning")]
		[InlineData(MFTEnums.AlertFilter_FilterTypes.Job_Aborted, "")]
		public void AlertTypeText_names_listed_types_and_leaves_others_empty(MFTEnums.AlertFilter_FilterTypes Type, string Text)
		{
			Assert.Equal(Text, new AlertModel { StatusAlert = new StatusAlert { AlertType = Type } }.AlertTypeText);
		}

		[Theory]
		[InlineData(-300)]
		[InlineData(int.MinValue)]
		public void EventTimeLocal_adds_the_offset_or_takes_the_servers_zone_without_one(int Offset)
		{
			var utc = new DateTime(2026, 3, 4, 15, 0, 0, DateTimeKind.Utc);
			// For example, 15:00 UTC with -300 is expected as 10:00.
			DateTime local = Offset == int.MinValue ? utc.ToLocalTime() : utc.AddMinutes(Offset);
			var alert = new AlertModel { StatusAlert = new StatusAlert { EventTime = utc }, TimeZoneOffsetInMinutes = Offset };
			Assert.Equal(string.Format("{0:d}\n{0:T}", local), alert.EventTimeLocal);
		}
	}
}
