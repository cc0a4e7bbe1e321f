/*
 * HubFixture writes scheduler data to a temp file, points StatusMon at it, and runs the OWIN
 * Startup until the status monitor hands on a new answer. Client plays one browser connection: it
 * registers a connection id, runs OnConnected, and drains the client calls queued for that id. The
 * tests call JobStatusHub methods, then check the updateJob, destroy and updateOfflineMsgs calls
 * each client got and the commands the scheduler service received. The fixture is shared by the
 * class, so tests that swap the data put it back in finally.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Principal;
using System.Text.RegularExpressions;
using System.Threading;
using FenleTia.App_Start;
using FenleTia.Hubs;
using FenleTia.Models;
using Microsoft.AspNet.SignalR;
using Microsoft.AspNet.SignalR.Hubs;
using Newtonsoft.Json.Linq;
using Owin;
using SPIFileIOShared;
using SPIStatusMonLib;
using Xunit;

namespace FenleTia.Tests
{
	/// <summary>Runs the OWIN Startup on the hub tests' scheduler data, as the host does.</summary>
	public sealed class HubFixture : IDisposable
	{
		// Users (App.config): alice Operators, bob Viewers, carol NightShift, erin Readers, frank Auditors.
		public const string Data = @"<SchedulerStandInData LicensedOrgName='Test Org'>
  <Scheduler Name='localhost' Product='SPISync' DBGuid='11111111-0000-0000-0000-000000000001'>
    <Job Name='Read VSS' Type='Mirror' ScheduleId='1'><Group Name='Readers' Permissions='ViewPermission, StartPermission, StopPermission'/><Group Name='Auditors' Permissions='ViewPermission'/></Job>
    <Job Name='Read Start' Type='Scheduler' ScheduleId='2'><Group Name='Readers' Permissions='ViewPermission, StartPermission'/><Group Name='Auditors' Permissions='ViewPermission, StopPermission'/></Job>
    <Job Name='Read Schedule' Type='Schedule' ScheduleId='3'><Group Name='Readers' Permissions='ViewPermission, StartPermission, StopPermission'/></Job>
    <Job Name='Read NoView' Type='Mirror' ScheduleId='4'><Group Name='Readers' Permissions='ViewPermission'/><Group Name='Auditors' Permissions='StartPermission, StopPermission'/></Job>
    <Job Name='Start Me' Type='Mirror' ScheduleId='10'><Group Name='Operators' Permissions='ViewPermission, StartPermission, StopPermission'/><Group Name='Viewers' Permissions='ViewPermission'/></Job>
    <Job Name='Busy Job' Type='Mirror' ScheduleId='11' Busy='true'><Group Name='Operators' Permissions='ViewPermission, StartPermission, StopPermission'/></Job>
    <Job Name='Idle Job' Type='Mirror' ScheduleId='12'><Group Name='Viewers' Permissions='ViewPermission'/></Job>
    <Job Name='Stop Me' Type='Mirror' ScheduleId='13' Busy='true'><Group Name='Operators' Permissions='ViewPermission, StartPermission, StopPermission'/></Job>
    <Job Name='Stop Idle' Type='Mirror' ScheduleId='14'><Group Name='Operators' Permissions='ViewPermission, StartPermission, StopPermission'/></Job>
    <Job Name='Stop NoRight' Type='Mirror' ScheduleId='15' Busy='true'><Group Name='Viewers' Permissions='ViewPermission, StartPermission'/></Job>
    <Job Name='Stop Endpoint' Type='Mirror' ScheduleId='16' Busy='true' SyncEndpoint='true'><Group Name='Operators' Permissions='ViewPermission, StopPermission'/></Job>
    <Job Name='Cmd &quot;Q&quot; Mirror' Type='Mirror' ScheduleId='20'><Group Name='Operators' Permissions='ViewPermission, StartPermission, StopPermission'/></Job>
    <Job Name='Cmd Scheduler' Type='Scheduler' ScheduleId='21'><Group Name='Operators' Permissions='ViewPermission, StartPermission'/></Job>
    <Job Name='Cmd Schedule' Type='Schedule' ScheduleId='22'><Group Name='Operators' Permissions='ViewPermission, StartPermission, StopPermission'/></Job>
    <Job Name='Night Stop' Type='Mirror' ScheduleId='30' Busy='true'><Group Name='NightShift' Permissions='ViewPermission, StartPermission, StopPermission'/></Job>
    <Job Name='Night NoStop' Type='Scheduler' ScheduleId='31' Busy='true'><Group Name='NightShift' Permissions='ViewPermission, StartPermission'/></Job>
    <Job Name='Night Idle' Type='Mirror' ScheduleId='32'><Group Name='NightShift' Permissions='ViewPermission, StartPermission, StopPermission'/></Job>
    <Job Name='Temp Job' Type='Mirror' ScheduleId='40' PromptForStopComment='true'><Group Name='Operators' Permissions='ViewPermission'/><Group Name='Viewers' Permissions='ViewPermission'/></Job>
    <Job Name='Disc Job' Type='Mirror' ScheduleId='50'><Group Name='Operators' Permissions='ViewPermission, StartPermission, StopPermission'/></Job>
    <Job Name='Rel Job' Type='Scheduler' RelationId='7'><Group Name='Operators' Permissions='ViewPermission'/></Job>
  </Scheduler>
  <Scheduler Name='OFFHOST' Product='SPISync' Online='false'/>
  <Scheduler Name='mfthost' Product='MFTHub' DBGuid='11111111-0000-0000-0000-000000000002'>
    <Job Name='Hub Job' Type='Mirror' RuleSetId='22222222-0000-0000-0000-000000000001'><Group Name='Operators' Permissions='ViewPermission'/></Job>
  </Scheduler>
</SchedulerStandInData>";

		/// <summary>The data changed: "Temp Job" gone, "New Job" added, OFFHOST online.</summary>
		public static readonly string Changed = Regex.Replace(Data, "<Job Name='Temp Job'.*?</Job>",
			"<Job Name='New Job' Type='Mirror' ScheduleId='41'><Group Name='Operators' Permissions='ViewPermission, StartPermission, StopPermission'/><Group Name='Viewers' Permissions='ViewPermission'/></Job>")
			.Replace(" Online='false'", "");

		/// <summary>
		/// A new file name per fixture, so separate runs never share a data file.
		/// </summary>
		public readonly string DataFile = Path.Combine(Path.GetTempPath(), "HubTests-" + Guid.NewGuid().ToString("N") + ".xml");

		public HubFixture()
		{
			// Line endings are turned into \n before writing.
			File.WriteAllText(DataFile, Data.Replace("\r\n", "\n"));
			// StatusMon must know the file before Startup asks the schedulers.
			StatusMon.DataFilePath = DataFile;
			RunStartup();
		}

		/// <summary>Writes the data file and runs the Startup again, which asks the schedulers again.</summary>
		public void UseData(string Xml)
		{
			File.WriteAllText(DataFile, Xml.Replace("\r\n", "\n"));
			RunStartup();
		}

		static void RunStartup()
		{
			// The count before the run, or 0 when no monitor exists yet, so only a new answer ends
			// the wait.
			int asked = AgentAccess.cStatusMon?.AnswersHandedOn ?? 0;
			new Startup().Configuration(new AppBuilder());
			// Construction or UseData fails if no new answer arrives within the default five
			// seconds.
			Assert.True(HubTests.WaitUntil(() => AgentAccess.cStatusMon.AnswersHandedOn > asked));
		}

		public void Dispose() { File.Delete(DataFile); }
	}

	/// <summary>A browser page of the status hub: one connection of one signed-in user.</summary>
	sealed class Client : IDisposable
	{
		public readonly HubCallerContext Context;
		public readonly List<ClientCall> Calls = new List<ClientCall>();

		public Client(string User)
		{
			var cookies = new RequestCookieCollection();
			// Each client gets its own random session cookie, so two clients of one user stay
			// apart.
			cookies.Add(new Cookie("SPISessionId", Guid.NewGuid().ToString()));
			// A non-empty authentication type makes GenericIdentity report itself authenticated.
			Context = new HubCallerContext(Guid.NewGuid().ToString(), new GenericPrincipal(new GenericIdentity(User, "Forms"), null), cookies);
			// The connection is registered before OnConnected runs, so calls sent while connecting
			// are queued for it.
			GlobalHost.ConnectionManager.Connect(Context.ConnectionId);
			Hub().OnConnected().Wait();
		}

		/// <summary>
		/// A new hub object on each call, sharing this connection's context.
		/// </summary>
		public JobStatusHub Hub() => new JobStatusHub { Context = Context };

		/// <summary>The calls received so far, once Done holds for them (or after the wait ran out).</summary>
		public List<ClientCall> Received(Func<List<ClientCall>, bool> Done)
		{
			HubTests.WaitUntil(() =>
			{
				// TakeCalls empties the queue, so calls are gathered into Calls and kept across
				// checks.
				Calls.AddRange(GlobalHost.ConnectionManager.TakeCalls(Context.ConnectionId));
				return Done(Calls);
			});
			return Calls;
		}

		/// <summary>The updateJob calls for that job: (IsBusy, CanStart, CanStop).</summary>
		public List<Tuple<bool, bool, bool>> Updates(string Job) => Calls.Where(c => c.Method == "updateJob" && (string)JObject.Parse(c.Json[0])["ScheduleName"] == Job)
			.Select(c => Tuple.Create((bool)JObject.Parse(c.Json[0])["IsBusy"], bool.Parse(c.Json[1]), bool.Parse(c.Json[2]))).ToList();

		/// <summary>Drops what was received so far.</summary>
		public void Forget() { Calls.Clear(); GlobalHost.ConnectionManager.TakeCalls(Context.ConnectionId); }

		public void Disconnected() { Hub().OnDisconnected(true).Wait(); }

		public void Dispose()
		{
			// The hub sees the disconnection before the host forgets the connection id.
			Disconnected();
			GlobalHost.ConnectionManager.Disconnect(Context.ConnectionId);
		}
	}

	public class HubTests : IClassFixture<HubFixture>
	{
		readonly HubFixture Fixture;

		public HubTests(HubFixture Fixture) { this.Fixture = Fixture; }

		/// <summary>
		/// Polls every 50 ms and gives up once the limit has passed: with 5000 ms, Done is tried at
		/// most 101 times, with 100 sleeps between.
		/// </summary>
		internal static bool WaitUntil(Func<bool> Done, int Milliseconds = 5000)
		{
			for (int waited = 0; !Done(); waited += 50)
			{
				if (waited >= Milliseconds) return false;
				Thread.Sleep(50);
			}
			return true;
		}

		/// <summary>
		/// Single throws unless exactly one job has that name.
		/// </summary>
		static string Key(string Job) => AgentAccess.cStatusMon.JobStatusItems.Single(j => j.ScheduleName == Job).EntKey;

		static JobStatusItem Job(string Job) => AgentAccess.cStatusMon.JobStatusItems.Single(j => j.ScheduleName == Job);

		/// <summary>
		/// The commands the named scheduler's service has received; the local scheduler by default.
		/// </summary>
		static List<CommandRequest> Commands(string Scheduler = "LOCALHOST") => AgentAccess.SureSyncServiceSet.FindServiceByComputerName(Scheduler).JobCommandsReceived;

		[Fact]
		public void ConnectAndRead_GivesTheViewableJobsWithTheRightsOfTheirChannel()
		{
			using (var erin = new Client("erin"))
			using (var frank = new Client("frank"))
			{
				// Read: only jobs with the View bit, schedulers first, then mirrors, then schedules.
				Assert.Equal(new[] { "Read Start", "Read NoView", "Read VSS", "Read Schedule" }, erin.Hub().Read().Select(j => j.ScheduleName));
				// The Auditors user sees Read Start and Read VSS; Read NoView gives Auditors start
				// and stop but no view, so it is left out.
				Assert.Equal(new[] { "Read Start", "Read VSS" }, frank.Hub().Read().Select(j => j.ScheduleName));

				// Each visible job gives one updateJob call: four for the Readers user, two for
				// the Auditors user.
				erin.Received(c => c.Count(x => x.Method == "updateJob") == 4);
				frank.Received(c => c.Count(x => x.Method == "updateJob") == 2);
				// Each tuple is (IsBusy, CanStart, CanStop); Read VSS grants Readers start and
				// stop, while Read Start grants start only.
				Assert.Equal(Tuple.Create(false, true, true), erin.Updates("Read VSS").Single());
				Assert.Equal(Tuple.Create(false, true, false), erin.Updates("Read Start").Single());
				Assert.Equal(Tuple.Create(false, false, false), erin.Updates("Read NoView").Single());
				// Read Schedule gets neither right, even though Readers hold both there.
				Assert.Equal(Tuple.Create(false, false, false), erin.Updates("Read Schedule").Single());
				// On Read Start, Auditors hold stop but not start.
				Assert.Equal(Tuple.Create(false, false, true), frank.Updates("Read Start").Single());
				Assert.Equal(Tuple.Create(false, false, false), frank.Updates("Read VSS").Single());
				// OFFHOST is offline in the data, so the offline message is the first call
				// received.
				Assert.Equal("updateOfflineMsgs(\"Scheduler OFFHOST is offline.\")", erin.Calls.First().ToString());
			}
		}

		[Fact]
		public void StartJob_StartsTheJobAndEverySubscriberGetsIt()
		{
			using (var alice = new Client("alice"))
			using (var bob = new Client("bob"))
			{
				alice.Hub().StartJob("Start Me", "localhost", Key("Start Me"), "");

				alice.Received(c => alice.Updates("Start Me").Count > 0);
				bob.Received(c => bob.Updates("Start Me").Count > 0);
				// The Operators user sees the job busy with both rights; the Viewers user, holding
				// only view, sees it busy with none.
				Assert.Equal(Tuple.Create(true, true, true), alice.Updates("Start Me").Single());
				Assert.Equal(Tuple.Create(true, false, false), bob.Updates("Start Me").Single());
			}
		}

		[Theory]
		[InlineData("alice", "Busy Job")] // busy
		[InlineData("bob", "Idle Job")]   // no start right
		public void StartJob_IsRefused(string User, string JobName)
		{
			using (var user = new Client(User))
			{
				user.Hub().StartJob(JobName, "localhost", Key(JobName), "");
				// A refusal sends nothing to wait for, so a fixed pause comes before checking that
				// no command arrived.
				Thread.Sleep(300);
				Assert.DoesNotContain(Commands(), c => c.CommandText.Contains(JobName));
			}
		}

		[Theory]
		[InlineData("Cmd \"Q\" Mirror", "say \"hi\"", " /M\"Cmd \"\"Q\"\" Mirror\"  /C\"{0}\"  /U\"alice\"  /N\"say \"\"hi\"\"\" ")]
		[InlineData("Cmd Scheduler", "", " /S\"Cmd Scheduler\"  /C\"{0}\"  /U\"alice\" ")]
		[InlineData("Cmd Schedule", null, " /R\"Cmd Schedule\"  /C\"{0}\"  /U\"alice\" ")]
		public void StartJob_CommandText(string JobName, string Comment, string Expected)
		{
			using (var alice = new Client("alice"))
			{
				alice.Hub().StartJob(JobName, "localhost", Key(JobName), Comment);
				string expected = string.Format(Expected, SPICommonLib4.MachineName.LocalMachine.ComputerName);
				Assert.True(WaitUntil(() => Commands().Any(c => c.CommandText == expected)), expected);
			}
		}

		[Theory]
		[InlineData("alice", "Stop Me", CommandRequest.CommandTypes.StopJob)]
		[InlineData("alice", "Stop Endpoint", CommandRequest.CommandTypes.StopJobItem)]
		[InlineData("alice", "Stop Idle", CommandRequest.CommandTypes.None)]   // not busy
		[InlineData("bob", "Stop NoRight", CommandRequest.CommandTypes.None)]  // no stop right
		public void StopJob_OnlyBusyJobsTheCallerMayStop(string User, string JobName, CommandRequest.CommandTypes Expected)
		{
			using (var user = new Client(User))
			{
				Guid id = Job(JobName).JobId;
				user.Hub().StopJob(JobName, "localhost", Key(JobName), "why");
				// None means no command may reach the job at all.
				if (Expected == CommandRequest.CommandTypes.None)
				{
					Thread.Sleep(300);
					Assert.DoesNotContain(Commands(), c => c.JobId == id);
					return;
				}
				// The stop comment travels as the command text.
				Assert.True(WaitUntil(() => Commands().Any(c => c.JobId == id && c.CommandType == Expected && c.CommandText == "why")));
				user.Received(c => user.Updates(JobName).Count > 0);
				// After the stop, the update shows the job as no longer busy.
				Assert.False(user.Updates(JobName).Single().Item1);
			}
		}

		[Fact]
		public void StopAllJobs_StopsOnlyTheBusyJobsTheCallerMayStop()
		{
			using (var carol = new Client("carol"))
			{
				// Of the NightShift jobs, Night Stop is busy and stoppable, Night NoStop is busy
				// without the stop right, and Night Idle is not busy.
				carol.Hub().StopAllJobs("end of shift");

				carol.Received(c => carol.Updates("Night Stop").Count > 0);
				// Once stopped, Night Stop is reported idle with both rights.
				Assert.Equal(Tuple.Create(false, true, true), carol.Updates("Night Stop").Single());
				Thread.Sleep(300);
				var night = new[] { "Night Stop", "Night NoStop", "Night Idle" }.Select(n => Job(n).JobId).ToList();
				// Only Night Stop received a command.
				Assert.Equal(new[] { night[0] }, Commands().Where(c => night.Contains(c.JobId)).Select(c => c.JobId));
				Assert.Equal("end of shift", Commands().Single(c => c.JobId == night[0]).CommandText);
			}
		}

		[Fact]
		public void PushedChanges_ReachTheClients()
		{
			using (var alice = new Client("alice"))
			using (var bob = new Client("bob"))
			{
				try
				{
					// The calls from connecting are dropped, so only those caused by the data
					// change are checked.
					alice.Forget();
					bob.Forget();
					Fixture.UseData(HubFixture.Changed);

					foreach (var c in new[] { alice, bob })
					{
						// Each client waits until all three kinds of call have arrived.
						c.Received(calls => calls.Any(x => x.Method == "updateJob") && calls.Any(x => x.Method == "destroy") && calls.Any(x => x.Method == "updateOfflineMsgs"));
						Assert.Equal("Temp Job", (string)JObject.Parse(c.Calls.Single(x => x.Method == "destroy").Json[0])["ScheduleName"]);
						// With OFFHOST online there is no offline message, sent as a JSON empty
						// string.
						Assert.Equal("\"\"", c.Calls.Single(x => x.Method == "updateOfflineMsgs").Json[0]);
					}
					// Operators get start and stop on New Job; Viewers hold only view there.
					Assert.Equal(Tuple.Create(false, true, true), alice.Updates("New Job").Single());
					Assert.Equal(Tuple.Create(false, false, false), bob.Updates("New Job").Single());
				}
				finally { Fixture.UseData(HubFixture.Data); }
			}
		}

		[Fact]
		public void Disconnect_DropsTheConnectionFromEveryJob()
		{
			using (var alice = new Client("alice"))
			using (var gone = new Client("alice"))
			{
				gone.Forget();
				gone.Disconnected(); // the host still records its calls until Dispose

				// Both connections belong to the same user, yet only the one still connected
				// should hear about this job.
				alice.Hub().StartJob("Disc Job", "localhost", Key("Disc Job"), "");

				alice.Received(c => alice.Updates("Disc Job").Count > 0);
				// Done never holds, so this waits the full five seconds and returns whatever
				// arrived in that time.
				Assert.Empty(gone.Received(c => false));
			}
		}

		[Fact]
		public void NeedStopComments_WhileAJobPromptsForOne()
		{
			// Temp Job prompts for a stop comment; the changed data removes it, so no job prompts
			// any more.
			Assert.True(JobStatusHub.NeedStopComments());
			try
			{
				Fixture.UseData(HubFixture.Changed);
				Assert.False(JobStatusHub.NeedStopComments());
			}
			finally { Fixture.UseData(HubFixture.Data); }
		}

		[Theory]
		[InlineData(10, 0, "", "LOCALHOST", "Start Me")]
		[InlineData(0, 7, "", "LOCALHOST", "Rel Job")]
		[InlineData(0, 0, "22222222-0000-0000-0000-000000000001", "MFTHOST", "Hub Job")]
		[InlineData(99, 99, "", "LOCALHOST", "")]
		public void FindJobName_ByScheduleRelationOrRuleSet(int ScheduleId, int RelationId, string RuleSetId, string Scheduler, string Expected)
		{
			// An empty rule set string is passed as Guid.Empty.
			Assert.Equal(Expected, JobStatusHub.FindJobName(ScheduleId, RelationId, RuleSetId == "" ? Guid.Empty : Guid.Parse(RuleSetId), Scheduler));
		}
	}
}
