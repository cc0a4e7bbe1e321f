// Example: does SignalR's part for the job status hub and no more. It runs the web app's OWIN Startup with the
// stand-in app builder on a scheduler data file, connects two clients (alice: Operators, bob: Viewers), calls the
// hub as a browser would and prints what each client received after each step.
//   mono HubDriver.exe jobs.xml jobs-changed.xml
// The data file is copied to a working file; for the pushed changes the second file is copied over it and the
// Startup is run again, which asks the schedulers again.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Principal;
using System.Threading;
using FenleTia.App_Start;
using FenleTia.Hubs;
using FenleTia.Models;
using Microsoft.AspNet.SignalR;
using Microsoft.AspNet.SignalR.Hubs;
using Newtonsoft.Json.Linq;
using Owin;
using SPIComServiceSetLib;
using SPIStatusMonLib;

namespace HubDriver
{
	internal class Client
	{
		public string User;
		public HubCallerContext Context;
		/// <summary>The key of each job the client knows, by name: from Read and from each updateJob, as a browser keeps them.</summary>
		public Dictionary<string, string> JobKeys = new Dictionary<string, string>();

		public Client(string User)
		{
			this.User = User;
			var cookies = new RequestCookieCollection();
			cookies.Add(new Cookie("SPISessionId", Guid.NewGuid().ToString()));
			Context = new HubCallerContext(Guid.NewGuid().ToString(), new GenericPrincipal(new GenericIdentity(User, "Forms"), null), cookies);
		}

		/// <summary>A hub for one call, as SignalR makes it.</summary>
		public JobStatusHub Hub() => new JobStatusHub { Context = Context };

		public string JobKey(string ScheduleName) => JobKeys[ScheduleName];
	}

	internal static class Program
	{
		static readonly ConnectionManager Connections = GlobalHost.ConnectionManager;
		static readonly Dictionary<ComServiceItem, int> CommandsShown = new Dictionary<ComServiceItem, int>();

		static int Main(string[] args)
		{
			if (args.Length != 2)
			{
				Console.WriteLine("usage: HubDriver <data file> <changed data file>");
				return 2;
			}
			string work = Path.Combine(Path.GetTempPath(), "HubDriver-" + Guid.NewGuid().ToString("N") + ".xml");
			File.Copy(args[0], work);
			try
			{
				StatusMon.DataFilePath = work;
				Run(args[1], work);
				return 0;
			}
			finally { File.Delete(work); }
		}

		static void Run(string ChangedFile, string WorkFile)
		{
			Step("Startup.Configuration (MapSignalR, ConnectToAgents)");
			RunStartup();
			foreach (JobStatusItem job in AgentAccess.cStatusMon.JobStatusItems.OrderBy(j => j.ScheduleName))
				Console.WriteLine("  scheduler has: " + job);
			Console.WriteLine("  StatusErrorMessages: \"" + AgentAccess.cStatusMon.StatusErrorMessages + "\"");

			var alice = new Client("alice");
			var bob = new Client("bob");
			var clients = new[] { alice, bob };

			Step("OnConnected");
			foreach (Client c in clients)
			{
				Connections.Connect(c.Context.ConnectionId);
				c.Hub().OnConnected().Wait();
			}
			Show(clients);

			Step("Read");
			foreach (Client c in clients)
			{
				var jobs = c.Hub().Read().ToList();
				foreach (JobStatusItemModel j in jobs) c.JobKeys[j.ScheduleName] = j.JobKey;
				Console.WriteLine(string.Format("  {0}: Read returned {1} jobs: {2}", c.User, jobs.Count, string.Join(", ", jobs.Select(j => j.ScheduleName))));
			}
			Show(clients);

			Step("StartJob \"Nightly Backup\" by bob (view only: refused)");
			bob.Hub().StartJob("Nightly Backup", "localhost", bob.JobKey("Nightly Backup"), "");
			Show(clients);

			Step("StartJob \"Nightly Backup\" by alice, comment \"month \"end\"\"");
			alice.Hub().StartJob("Nightly Backup", "localhost", alice.JobKey("Nightly Backup"), "month \"end\"");
			Show(clients);

			Step("StopJob \"Nightly Backup\" by alice");
			alice.Hub().StopJob("Nightly Backup", "localhost", alice.JobKey("Nightly Backup"), "");
			Show(clients);

			Step("StopAllJobs by alice, comment \"end of shift\" (she may not stop \"Relation Archive\")");
			alice.Hub().StopAllJobs("end of shift");
			Show(clients);

			Step("Data file changed (\"Nightly Backup\" gone, \"Quarterly Report\" new, BRANCHHOST online), Startup.Configuration again");
			File.Copy(ChangedFile, WorkFile, true);
			RunStartup();
			Show(clients);

			Step("OnDisconnected bob, then alice starts \"Quarterly Report\" (bob may view it)");
			bob.Hub().OnDisconnected(true).Wait();
			alice.Hub().StartJob("Quarterly Report", "localhost", alice.JobKey("Quarterly Report"), "");
			Show(clients);
			Connections.Disconnect(bob.Context.ConnectionId);

			Step("OnDisconnected alice");
			alice.Hub().OnDisconnected(true).Wait();
			Connections.Disconnect(alice.Context.ConnectionId);
			Console.WriteLine("  connections left: " + Connections.ConnectionIds.Count);
		}

		/// <summary>Runs the OWIN startup as the host does and waits until the schedulers' answers are handed on.</summary>
		static void RunStartup()
		{
			int asked = AgentAccess.cStatusMon?.AnswersHandedOn ?? 0;
			new Startup().Configuration(new AppBuilder());
			for (int i = 0; i < 200 && AgentAccess.cStatusMon.AnswersHandedOn == asked; i++)
				Thread.Sleep(50);
		}

		static void Step(string Title)
		{
			Console.WriteLine();
			Console.WriteLine("== " + Title);
		}

		/// <summary>Waits for the hub's background sends, then prints the scheduler commands and each client's calls.</summary>
		static void Show(IEnumerable<Client> Clients)
		{
			Thread.Sleep(1000);
			foreach (ComServiceSet set in new[] { AgentAccess.SureSyncServiceSet, AgentAccess.MFTHubServiceSet })
				foreach (ComServiceItem sched in set.Services)
				{
					var commands = sched.JobCommandsReceived;
					CommandsShown.TryGetValue(sched, out int shown);
					foreach (var cmd in commands.Skip(shown))
						Console.WriteLine(string.Format("  scheduler {0} ({1}) got {2}: CommandText=[{3}]{4}{5}", sched.ComputerName, set.ProductId, cmd.CommandType, cmd.CommandText,
							cmd.JobId == Guid.Empty ? "" : " JobId of \"" + AgentAccess.cStatusMon.JobStatusItems.FirstOrDefault(j => j.JobId == cmd.JobId)?.ScheduleName + "\"", cmd.ExData == null ? "" : " ExData=" + cmd.ExData.Message));
					CommandsShown[sched] = commands.Count;
				}
			foreach (Client c in Clients)
			{
				var calls = Connections.TakeCalls(c.Context.ConnectionId);
				if (calls.Count == 0) Console.WriteLine("  " + c.User + ": (nothing)");
				foreach (ClientCall call in calls)
				{
					if (call.Method == "updateJob")
					{
						JObject job = JObject.Parse(call.Json[0]);
						c.JobKeys[(string)job["ScheduleName"]] = (string)job["JobKey"];
					}
					Console.WriteLine("  " + c.User + ": " + Describe(call));
				}
			}
		}

		static string Describe(ClientCall Call)
		{
			JToken[] a = Call.Json.Select(JToken.Parse).ToArray();
			switch (Call.Method)
			{
				case "updateJob":
					return string.Format("updateJob \"{0}\" on {1} IsBusy={2} JobStatus={3} CanStart={4} CanStop={5}",
						a[0]["ScheduleName"], a[0]["SchedulerName"], a[0]["IsBusy"], a[0]["JobStatusText"], a[1], a[2]);
				case "destroy":
					return string.Format("destroy \"{0}\" on {1}", a[0]["ScheduleName"], a[0]["SchedulerName"]);
				default:
					return Call.ToString();
			}
		}
	}
}
