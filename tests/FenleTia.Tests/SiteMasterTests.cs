using System;
using System.Reflection;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.Owin.Host.SystemWeb;
using Xunit;

namespace FenleTia.Tests
{
	public class SiteMasterTests
	{
		[Fact]
		public void EveryPageShowsTheLicensedOrgAndTheCopyrightYears()
		{
			PageHost.Run(() =>
			{
				OwinHttpModule.EnsureStarted();
				var master = new Site { Page = new Page() };
				var org = new Literal();
				var years = new Literal();
				const BindingFlags Flags = BindingFlags.Instance | BindingFlags.NonPublic;
				// Page_Load writes into these private fields, so they must hold controls before
				// the handler is invoked.
				typeof(Site).GetField("lblOrgName", Flags).SetValue(master, org);
				typeof(Site).GetField("lblCopyYears", Flags).SetValue(master, years);

				typeof(Site).GetMethod("Page_Load", Flags).Invoke(master, new object[] { master, EventArgs.Empty });

				Assert.Equal("Test Org", org.Text);
				// The range starts at 2016 and ends at today's year, so the expected text changes
				// every year.
				Assert.Equal("2016-" + DateTime.Today.Year, years.Text);
			});
		}
	}
}
