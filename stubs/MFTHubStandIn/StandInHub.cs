// Stand-in for the maker's MFT hub server, the service behind the ISPIHub contract of MFTConnectorLib.
// Not the maker's code: a plain hub run in-process on 127.0.0.1 that holds the rule sets and machines
// given to it and answers each call from what it holds and what the call carries.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using System.Threading.Tasks;
using MFTConnectorLib;
using SPICommonLib4;
using SPIEnumLib;
using SPIFileIOShared;
using RequestTypes = MFTConnectorLib.MFTHubRequest.RequestTypes;
using PkgFlags = MFTConnectorLib.MFTFileStatusPkg.MFTFileStatusPkg_Flags;

namespace MFTHubStandIn
{
	[ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
	public class StandInHub : ISPIHub, IDisposable
	{
		private readonly object m_Lock = new object();
		private readonly List<MFTRuleSetStatus> m_RuleSets = new List<MFTRuleSetStatus>();
		private readonly List<MFTMachineModel> m_Machines = new List<MFTMachineModel>();
		private readonly List<MFTDBUpdate> m_DBUpdates = new List<MFTDBUpdate>();
		private MFTTraceRequest m_Trace;
		private ServiceHost m_Host;

		/// <summary>A hub holding one enabled rule set for each name and one machine for each machine name.</summary>
		public StandInHub(IEnumerable<string> RuleSetNames, IEnumerable<string> MachineNames)
		{
			foreach (string name in RuleSetNames)
			{
				var id = Guid.NewGuid();
				m_RuleSets.Add(new MFTRuleSetStatus
				{
					RuleSetId = id, RuleSetName = name, IsEnabled = true, RuleSetFlags = MFTEnums.RuleSet_Flags.Enabled,
					RuleSetStatus = SPIEnums.JobObjectStatus.Enabled, JobType = SPIEnums.SyncObjectTypes.Mirror,
					RuleSetStatistics = new MFTRootStats { RuleSetId = id, RuleSetName = name },
				});
			}
			foreach (string name in MachineNames)
				m_Machines.Add(new MFTMachineModel { ComputerId = m_Machines.Count + 1, ComputerName = name, EnabledState = MFTEnums.EnabledState.Enabled });
		}

		public string VersionString { get; } = typeof(StandInHub).Assembly.GetName().Version.ToString();
		public DateTime StartTime { get; private set; }
		/// <summary>Bytes a status packet may take (MFTFileStatusPkg.MoveStatus budget).</summary>
		public int PacketBudget { get; set; } = 1000;
		/// <summary>net.tcp address the hub listens on once opened.</summary>
		public string Address { get; private set; }

		/// <summary>Listens on net.tcp://127.0.0.1:Port/SPIHub; port 0 takes a free one.</summary>
		public void Open(int Port)
		{
			if (Port == 0)
			{
				var probe = new TcpListener(IPAddress.Loopback, 0);
				probe.Start();
				Port = ((IPEndPoint)probe.LocalEndpoint).Port;
				probe.Stop();
			}
			Address = "net.tcp://127.0.0.1:" + Port + "/SPIHub";
			m_Host = new ServiceHost(this);
			m_Host.AddServiceEndpoint(typeof(ISPIHub), new NetTcpBinding(SecurityMode.None), Address);
			m_Host.Open();
			StartTime = DateTime.UtcNow;
		}

		/// <summary>Closes the host, aborting it when it does not close within two seconds.</summary>
		public void Dispose()
		{
			var host = m_Host;
			m_Host = null;
			if (host == null) return;
			try
			{
				if (Task.Run(() => host.Close(TimeSpan.FromSeconds(2))).Wait(TimeSpan.FromSeconds(3))) return;
			}
			catch (AggregateException) { }
			host.Abort();
		}

		public MFTServiceStatus GetServiceStatus(Guid JobId, int RequesterProgramType, string RequesterMachine, string ClientVersionString, int ClientFlags)
		{
			var version = Version.Parse(VersionString);
			return new MFTServiceStatus
			{
				ServiceVersionString = VersionString, ServiceVersion = version.Major, ServiceRelease = version.Minor,
				ServiceStartTime = StartTime, CurrentUTCTime = DateTime.UtcNow, DBDateZero = SPICommon.DBDateZero,
				TimeZoneUtcOffset = (int)TimeZoneInfo.Local.GetUtcOffset(DateTime.Now).TotalMinutes,
			};
		}

		/// <summary>Answers through CallbackHubResponse; a request with a zero RequestId gets no reply.</summary>
		public SPIExceptionData HubRequest(MFTHubRequest Request)
		{
			MFTHubResponse reply = Answer(Request);
			if (Request.RequestId == Guid.Empty) return null;
			try
			{
				OperationContext.Current.GetCallbackChannel<ISPIHubCallback>().CallbackHubResponse(reply);
				return null;
			}
			catch (Exception ex)
			{
				return new SPIExceptionData("The reply could not be sent: " + SPIException.SPI_ExceptionMessage(ex));
			}
		}

		/// <summary>QueryRuleSets is answered through CallbackStatuses in packets of at most PacketBudget bytes (a larger rule set goes alone).</summary>
		public SPIExceptionData FileStatusRequest(MFTFileStatusRequest Request)
		{
			if (Request.CommandType != MFTFileStatusRequest.CommandTypes.QueryRuleSets)
				return new SPIExceptionData("Command " + Request.CommandType + " is not handled by this hub.");
			MFTFileStatusPkg reply = RuleSetReply(Request);
			try
			{
				var callback = OperationContext.Current.GetCallbackChannel<ISPIHubCallback>();
				while (true)
				{
					MFTFileStatusPkg packet = reply.MoveStatus(PacketBudget);
					bool last = (packet.Flags & PkgFlags.EndOfReply) != 0;
					callback.CallbackStatuses(packet);
					if (last) return null;
				}
			}
			catch (Exception ex)
			{
				return new SPIExceptionData("The status could not be sent: " + SPIException.SPI_ExceptionMessage(ex));
			}
		}

		/// <summary>Keeps the changes sent; an update without changes is refused.</summary>
		public SPIExceptionData UIUpdates(MFTDBUpdates MFTDBUpdates)
		{
			if (MFTDBUpdates?.DBUpdates == null || MFTDBUpdates.DBUpdates.Count == 0)
				return new SPIExceptionData("The update holds no changes.");
			lock (m_Lock) m_DBUpdates.AddRange(MFTDBUpdates.DBUpdates);
			return null;
		}

		/// <summary>Starts, splits, dumps or stops the hub's trace; all but a start need a running trace.</summary>
		public SPIExceptionData TraceRequest(MFTTraceRequest Request)
		{
			lock (m_Lock)
			{
				switch (Request.RequestType)
				{
					case MFTTraceRequest.RequestTypes.TraceStart:
					case MFTTraceRequest.RequestTypes.TraceStartWrap:
						m_Trace = Request;
						return null;
					case MFTTraceRequest.RequestTypes.None:
						return new SPIExceptionData("The trace request names no action.");
				}
				if (m_Trace == null) return new SPIExceptionData("No trace is running: " + Request.RequestType + " refused.");
				if (Request.RequestType == MFTTraceRequest.RequestTypes.TraceStop || Request.RequestType == MFTTraceRequest.RequestTypes.TraceDumpWrap)
					m_Trace = null;
				return null;
			}
		}

		/// <summary>One-way: the answer goes back through CallbackSPISerialized.</summary>
		public void SendSPISerialized(SPISerialized SPISerialized)
		{
			SPISerialized answer = AnswerSerialized(SPISerialized);
			OperationContext.Current.GetCallbackChannel<ISPIHubCallback>().CallbackSPISerialized(answer);
		}

		public SPISerialized SendSPISerializedWithReply(SPISerialized SPISerialized)
		{
			return AnswerSerialized(SPISerialized);
		}

		/// <summary>A wrapped MFTHubRequest gets a wrapped MFTHubResponse, a wrapped MFTFileStatusRequest the whole
		/// MFTFileStatusPkg; anything else a wrapped SPIExceptionData.</summary>
		private SPISerialized AnswerSerialized(SPISerialized Wrapped)
		{
			object request;
			try
			{
				request = SerializedForm.Unwrap(Wrapped);
			}
			catch (Exception ex)
			{
				return SerializedForm.Wrap(new SPIExceptionData("The message could not be read: " + SPIException.SPI_ExceptionMessage(ex)));
			}
			if (request is MFTHubRequest hubRequest) return SerializedForm.Wrap(Answer(hubRequest));
			if (request is MFTFileStatusRequest statusRequest && statusRequest.CommandType == MFTFileStatusRequest.CommandTypes.QueryRuleSets)
			{
				MFTFileStatusPkg reply = RuleSetReply(statusRequest);
				reply.Flags |= PkgFlags.EndOfReply;
				return SerializedForm.Wrap(reply);
			}
			return SerializedForm.Wrap(new SPIExceptionData(Wrapped?.ClassName + " is not handled by this hub."));
		}

		private MFTFileStatusPkg RuleSetReply(MFTFileStatusRequest Request)
		{
			var reply = new MFTFileStatusPkg { RequestId = Request.RequestId, RequesterConnectorId = Request.RequesterConnectorId, Flags = PkgFlags.StartOfReply };
			lock (m_Lock)
			{
				IEnumerable<MFTRuleSetStatus> chosen = m_RuleSets;
				if (Request.RuleSetId != Guid.Empty)
				{
					chosen = chosen.Where(r => r.RuleSetId == Request.RuleSetId);
					reply.Flags |= PkgFlags.FilteredByRuleSet;
				}
				reply.RuleSets = chosen.Select(r => r.Clone()).ToList();
			}
			reply.TotalItemsAvailable = reply.RuleSets.Count;
			return reply;
		}

		private MFTHubResponse Answer(MFTHubRequest Request)
		{
			var reply = new MFTHubResponse
			{
				RequestId = Request.RequestId, RequestType = Request.RequestType, RequesterConnectorId = Request.RequesterConnectorId,
				HubVersionString = VersionString,
			};
			lock (m_Lock)
			{
				switch (Request.RequestType)
				{
					case RequestTypes.MachineQuery:
						MFTMachineModel machine = m_Machines.FirstOrDefault(m => m.ComputerId == Request.ServerId
							|| string.Equals(m.ComputerName, Request.RequesterMachine, StringComparison.OrdinalIgnoreCase));
						if (machine == null) return Warn(reply, "Machine " + Request.ServerId + " is not known to this hub.");
						reply.MachineModel = machine;
						reply.Message = "Machine " + machine.ComputerName + ".";
						break;
					case RequestTypes.MachineAddOrUpdate:
						if (Request.MachineModel == null) return Warn(reply, "The request carries no machine.");
						int index = m_Machines.FindIndex(m => m.ComputerId == Request.MachineModel.ComputerId);
						if (index >= 0) m_Machines[index] = Request.MachineModel;
						else m_Machines.Add(Request.MachineModel);
						reply.MachineModel = Request.MachineModel;
						reply.Message = "Machine " + Request.MachineModel.ComputerName + (index >= 0 ? " updated." : " added.");
						break;
					case RequestTypes.EnableRuleSet:
					case RequestTypes.EnableRuleSetNoActions:
					case RequestTypes.DisableRuleSet:
					case RequestTypes.ScheduleStart:
					case RequestTypes.ScheduleHold:
						MFTRuleSetStatus ruleSet = m_RuleSets.FirstOrDefault(r => r.RuleSetId == Request.RuleSetId);
						if (ruleSet == null) return Warn(reply, "Rule set " + Request.RuleSetId + " is not known to this hub.");
						ChangeState(ruleSet, Request.RequestType);
						reply.ReplyGuid1 = ruleSet.RuleSetId;
						reply.Message = "Rule set '" + ruleSet.RuleSetName + "' is now " + ruleSet.RuleSetStatus + ".";
						break;
					case RequestTypes.EnbleAllRuleSets:
					case RequestTypes.DisableAllRuleSets:
						RequestTypes each = Request.RequestType == RequestTypes.EnbleAllRuleSets ? RequestTypes.EnableRuleSet : RequestTypes.DisableRuleSet;
						foreach (MFTRuleSetStatus r in m_RuleSets) ChangeState(r, each);
						reply.GuidList = m_RuleSets.Select(r => r.RuleSetId).ToList();
						reply.Message = m_RuleSets.Count + " rule sets are now " + (each == RequestTypes.EnableRuleSet ? "enabled." : "disabled.");
						break;
					default:
						return Warn(reply, "Request " + Request.RequestType + " is not handled by this hub.");
				}
			}
			return reply;
		}

		private static MFTHubResponse Warn(MFTHubResponse Reply, string Message)
		{
			Reply.IsWarning = true;
			Reply.Message = Message;
			return Reply;
		}

		private static void ChangeState(MFTRuleSetStatus RuleSet, RequestTypes Change)
		{
			switch (Change)
			{
				case RequestTypes.EnableRuleSet:
				case RequestTypes.EnableRuleSetNoActions:
					bool hold = Change == RequestTypes.EnableRuleSetNoActions;
					RuleSet.IsEnabled = true;
					RuleSet.RuleSetFlags = MFTEnums.RuleSet_Flags.Enabled | (hold ? MFTEnums.RuleSet_Flags.HoldActions : MFTEnums.RuleSet_Flags.None);
					RuleSet.RuleSetStatus = hold ? SPIEnums.JobObjectStatus.HoldActions : SPIEnums.JobObjectStatus.Enabled;
					break;
				case RequestTypes.DisableRuleSet:
					RuleSet.IsEnabled = false;
					RuleSet.RuleSetFlags = MFTEnums.RuleSet_Flags.None;
					RuleSet.RuleSetStatus = SPIEnums.JobObjectStatus.Disabled;
					RuleSet.LastStopTime = DateTime.UtcNow;
					break;
				case RequestTypes.ScheduleStart:
					RuleSet.RuleSetStatus = SPIEnums.JobObjectStatus.ScheduleStarted;
					RuleSet.LastStartTime = DateTime.UtcNow;
					break;
				case RequestTypes.ScheduleHold:
					RuleSet.RuleSetStatus = SPIEnums.JobObjectStatus.ScheduleHold;
					break;
			}
		}
	}
}
