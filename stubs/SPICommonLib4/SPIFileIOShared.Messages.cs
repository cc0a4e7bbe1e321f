// Stand-in for the maker's message library SPIFileIOShared: the command request a status client sends to a
// scheduler, and the alert and log record messages that come back. Only the members this repo uses.
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using SPICommonLib4;
using SPIEnumLib;

namespace SPIFileIOShared
{
	/// <summary>A command for a scheduler; the answer comes back in the same object.</summary>
	[DataContract]
	public class CommandRequest
	{
		public enum CommandTypes
		{
			None = 0, StartJob, StopJob, StopJobItem, AlertsGet, AlertRetryIdList, AlertResolveIdList,
			SPILAgtOpGetLkComputerJobLkRelnExecutions, SPILAgtOpGetLkSchedLogRecs, MFTListSelect, MFTLogSelect
		}

		/// <summary>Log filter bits: ShowMatches asks for detail records, the No... bits leave a kind out.</summary>
		[Flags]
		public enum CommandFlags { None = 0, ShowMatches = 1, NoAdds = 2, NoReplaces = 4, NoDeletes = 8, NoAlters = 16 }

		[DataMember(Order = 1)] public CommandTypes CommandType { get; set; }
		/// <summary>Command arguments going out; the scheduler's text answer coming back.</summary>
		[DataMember(Order = 2)] public string CommandText { get; set; } = "";
		[DataMember(Order = 3)] public CommandFlags Flags { get; set; }
		[DataMember(Order = 4)] public Guid DBGuid { get; set; }
		[DataMember(Order = 5)] public int FolderId { get; set; }
		[DataMember(Order = 6)] public Guid JobId { get; set; }
		[DataMember(Order = 7)] public Guid JobKey { get; set; }
		[DataMember(Order = 8)] public int ScheduleId { get; set; }
		[DataMember(Order = 9)] public int RelationId { get; set; }
		[DataMember(Order = 10)] public int NodeId { get; set; }
		[DataMember(Order = 11)] public long ExecId { get; set; }
		[DataMember(Order = 12)] public int RangeStart { get; set; }
		/// <summary>Records asked for going out (0: the scheduler's page size); total matching records coming back.</summary>
		[DataMember(Order = 13)] public int RangeCount { get; set; }
		[DataMember(Order = 14)] public SPIEnums.PermissionGrantedFlags PermissionsGranted { get; set; }
		[DataMember(Order = 15)] public string RequestorUserId { get; set; } = "";
		[DataMember(Order = 16)] public string RequestorMachine { get; set; } = "";
		/// <summary>The requesting user's groups, comma-separated.</summary>
		[DataMember(Order = 17)] public string RequestorGroups { get; set; } = "";
		[DataMember(Order = 18)] public StatusAlertQuery StatusAlertQuery { get; set; }
		[DataMember(Order = 19)] public List<StatusAlert> StatusAlerts { get; set; }
		[DataMember(Order = 20)] public List<LogRecord> LogRecords { get; set; }
		/// <summary>Set by the scheduler when the command failed; null when it did not.</summary>
		[DataMember(Order = 21)] public SPIExceptionData ExData { get; set; }
	}

	/// <summary>What alerts an AlertsGet asks for.</summary>
	[DataContract]
	public class StatusAlertQuery
	{
		[Flags]
		public enum StatusAlertQuery_Flags
		{
			None = 0, SAQflags_IncludeResolved = 1, SAQflags_ActiveOnly = 2, SAQflags_IncludeTargetUris = 4, SAQflags_GetFromLive = 8
		}

		[DataMember(Order = 1)] public DateTime LowEventTime { get; set; }
		[DataMember(Order = 2)] public DateTime HighEventTime { get; set; }
		[DataMember(Order = 3)] public StatusAlertQuery_Flags Flags { get; set; }
		[DataMember(Order = 4)] public List<MFTEnums.AlertFilter_FilterTypes> AlertTypes { get; set; } = new List<MFTEnums.AlertFilter_FilterTypes>();
	}

	/// <summary>One alert a scheduler raised for a job.</summary>
	[DataContract]
	public class StatusAlert
	{
		[DataMember(Order = 1)] public int AlertId { get; set; }
		[DataMember(Order = 2)] public Guid MFTAlertId { get; set; }
		[DataMember(Order = 3)] public MFTEnums.AlertFilter_FilterTypes AlertType { get; set; }
		/// <summary>UTC.</summary>
		[DataMember(Order = 4)] public DateTime EventTime { get; set; }
		[DataMember(Order = 5)] public bool IsResolved { get; set; }
		[DataMember(Order = 6)] public string ResolvedByUser { get; set; } = "";
		[DataMember(Order = 7)] public string Message { get; set; } = "";
		[DataMember(Order = 8)] public int ScheduleId { get; set; }
		[DataMember(Order = 9)] public int RelationId { get; set; }
		[DataMember(Order = 10)] public Guid RuleSetId { get; set; }
		[DataMember(Order = 11)] public long ExecId { get; set; }
	}

	/// <summary>One line of a job execution's log.</summary>
	[DataContract]
	public class LogRecord
	{
		public enum LogEventTypes { Detail = 0, Add, Replace, Delete, Alter }

		[DataMember(Order = 1)] public long ExecId { get; set; }
		/// <summary>UTC.</summary>
		[DataMember(Order = 2)] public DateTime EventTime { get; set; }
		[DataMember(Order = 3)] public LogEventTypes EventType { get; set; }
		[DataMember(Order = 4)] public string Description { get; set; } = "";

		public override string ToString() => string.Format("{0:u} {1} {2}", EventTime, EventType, Description);
	}
}
