/*
 * Posts job and group filters to the filter page and checks what is kept. Save redirects to the
 * return page, drops blank lines and trims spaces, and the status page counts the filters. The
 * saved filters reach a new browser through the SPIJobFilters and SPIGroupFilters cookies. Clear
 * and Cancel leave the saved cookie as it was.
 */
using System;
using System.Text.RegularExpressions;
using Xunit;

namespace FenleTia.Tests
{
	/// <summary>The job filter page (Views/Status/JobFilter.aspx) asked as a browser does.</summary>
	[Collection("Pages")]
	public class FilterTests
	{
		/// <summary>
		/// ReturnPage=Status is why the Save and Cancel redirects end in /Status.
		/// </summary>
		const string FilterPage = "/JobFilter/Status?ReturnPage=Status";

		/// <summary>A browser that has saved these filters.</summary>
		static Browser Saved(string JobFilters, string GroupFilters)
		{
			var browser = new Browser();
			// The form is loaded before posting, as a browser must.
			browser.Get(FilterPage);
			PageHost.Answer saved = browser.Post("txtJobFilters", JobFilters, "txtGroupFilters", GroupFilters, "btnSave", "Save");
			Assert.Equal(302, saved.Status);
			Assert.EndsWith("/Status", saved.Location);
			return browser;
		}

		[Fact]
		public void Save_keeps_the_filters_one_per_line_and_the_status_page_counts_them()
		{
			// The blank line and the spaces around "Mirror ?ales" are dropped, leaving two job
			// filters; together with the one group filter they make the three counted.
			Browser browser = Saved("Payroll*\r\n\r\n  Mirror ?ales \r\n", "Operators");
			browser.Get(FilterPage);
			Assert.Equal("Payroll*" + Environment.NewLine + "Mirror ?ales", browser.Last.TextArea("txtJobFilters"));
			Assert.Equal("Operators", browser.Last.TextArea("txtGroupFilters"));

			browser.Get("/Status");
			Assert.Contains("3 Filters Active", browser.Last.Body);

			// Another visit of that browser (a new session) reads them back from its cookies.
			var later = new Browser();
			// Only the two filter cookies are copied, so the new browser starts without the first
			// browser's session.
			later.SetCookie("SPIJobFilters", browser.Cookie("SPIJobFilters"));
			later.SetCookie("SPIGroupFilters", browser.Cookie("SPIGroupFilters"));
			later.Get(FilterPage);
			Assert.Equal("Payroll*" + Environment.NewLine + "Mirror ?ales", later.Last.TextArea("txtJobFilters"));
		}

		[Theory]
		[InlineData("btnClearFilter", "Clear", 200)]
		[InlineData("btnCancel", "Cancel", 302)]
		public void Clear_empties_the_boxes_and_Cancel_returns_both_without_saving(string Button, string Text, int Status)
		{
			// The group filters are saved empty, which the last assertion checks.
			Browser browser = Saved("Payroll*", "");
			string cookie = browser.Cookie("SPIJobFilters");
			browser.Get(FilterPage);
			PageHost.Answer answer = browser.Post("txtJobFilters", "Other*", "txtGroupFilters", "Viewers", Button, Text);
			Assert.Equal(Status, answer.Status);
			// Clear answers with the page itself (200) and empty boxes; Cancel redirects (302) to
			// the return page.
			if (Status == 200)
				Assert.Equal(new[] { "", "" }, new[] { browser.Last.TextArea("txtJobFilters"), browser.Last.TextArea("txtGroupFilters") });
			else
				Assert.EndsWith("/Status", answer.Location);

			// Neither button saves, so the cookie and a fresh load still show the filters first
			// saved.
			Assert.Equal(cookie, browser.Cookie("SPIJobFilters"));
			browser.Get(FilterPage);
			Assert.Equal("Payroll*", browser.Last.TextArea("txtJobFilters"));
			Assert.Equal("", browser.Last.TextArea("txtGroupFilters"));
		}
	}
}
