// Stand-in for the maker's status monitor client (SPIStatusMonLib.JobStatusItem): one job of a scheduler as the
// status monitor reports it. Filled from the stand-in's XML data (StandInData.cs).
using System;
using System.Collections.Generic;
using SPICommonLib4;
using SPIEnumLib;

namespace SPIStatusMonLib
{
	public class JobStatusItem
	{
		/// <summary>Unique over all schedulers: the scheduler's name (upper case) and the job id.</summary>
		public string EntKey => SchedulerName.ToUpperInvariant() + "/" + JobId.ToString();

		public string SchedulerName { get; set; } = "";
		public string ScheduleName { get; set; } = "";
		public string ErrorMessage { get; set; } = "";
		public SPICommon.ProductIds ProductId { get; set; }
		public Guid DBGuid { get; set; }
		public Guid JobId { get; set; }
		public int ScheduleId { get; set; }
		public int RelationId { get; set; }
		/// <summary>Set for MFT hub jobs (rule sets); empty for the others.</summary>
		public Guid RuleSetId { get; set; }
		public SPIEnums.SyncObjectTypes JobType { get; set; }
		public SPIEnums.JobObjectStatus JobStatus { get; set; }
		public bool IsBusy { get; set; }
		public bool IsSyncEndpoint { get; set; }
		public bool PromptForStopComment { get; set; }
		/// <summary>Permissions each directory group has on this job, by group name.</summary>
		public Dictionary<string, SPIEnums.PermissionGrantedFlags> GroupPermissions { get; set; }

		public JobStatusItem Clone() => (JobStatusItem)MemberwiseClone();

		public override string ToString() => string.Format("{0} on {1} ({2}, {3}{4})", ScheduleName, SchedulerName, JobType, JobStatus, IsBusy ? ", busy" : "");
	}
}
