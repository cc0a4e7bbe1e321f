/*
 * Verifies the OWIN startup: the SignalR path is "/signalr", the scheduler "sched1" is registered,
 * and the status monitor collects the two jobs and reports the offline scheduler.
 */
using System;
using System.Linq;
using System.Threading;
using FenleTia.Models;
using Microsoft.Owin.Host.SystemWeb;
using Owin;
using Xunit;

namespace FenleTia.Tests
{
	public class StartupTests
	{
		[Fact]
		public void OwinStartupMapsTheHubsAndReadsTheSchedulersJobs()
		{
			PageHost.Run(() =>
			{
				OwinHttpModule.EnsureStarted();

				Assert.Equal("/signalr", OwinHttpModule.App.Properties[OwinExtensions.SignalRPathKey]);
				Assert.NotNull(AgentAccess.SureSyncServiceSet.FindServiceByComputerName("sched1"));
				// Job items arrive asynchronously, so the test polls every 50 ms, up to 100 times
				// (about 5 seconds), until two appear.
				for (int i = 0; i < 100 && AgentAccess.cStatusMon.JobStatusItems.Count < 2; i++)
					Thread.Sleep(50);
				// Sorting makes the check independent of the order in which schedulers reported
				// their jobs.
				Assert.Equal(new[] { "Payroll Nightly", "Sales Mirror" }, AgentAccess.cStatusMon.JobStatusItems.Select(j => j.ScheduleName).OrderBy(n => n));
				Assert.Equal("Scheduler SCHED2 is offline.", AgentAccess.cStatusMon.StatusErrorMessages);
			});
		}
	}
}
