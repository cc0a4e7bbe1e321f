// Stand-in for the schedulers the maker's status monitor talks to: reads them, their jobs and the jobs' group
// permissions from the XML data file named by the appSetting SchedulerStandInData (see SchedulerStandInData.xml).
// Also reads the alerts each job raised (ReadAlerts).
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;
using SPICommonLib4;
using SPIEnumLib;
using SPIFileIOShared;

namespace SPIStatusMonLib
{
	/// <summary>Everything the data file holds, as read at one moment.</summary>
	internal class StandInData
	{
		public string LicensedOrgName = "";
		public List<SchedulerData> Schedulers = new List<SchedulerData>();
		public List<XElement> ServiceConfigs = new List<XElement>();

		/// <summary>The file named by the appSetting; "~/" and relative paths start at the application's folder.</summary>
		public static string PathFromSettings()
		{
			string setting = ConfigurationManager.AppSettings["SchedulerStandInData"];
			if (string.IsNullOrEmpty(setting))
				throw new ConfigurationErrorsException("The appSetting SchedulerStandInData names no scheduler data file.");
			if (setting.StartsWith("~/")) setting = setting.Substring(2);
			return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, setting));
		}

		public static StandInData Load(string FilePath)
		{
			XElement root = XDocument.Load(FilePath).Root;
			var data = new StandInData { LicensedOrgName = (string)root.Attribute("LicensedOrgName") ?? "" };
			data.ServiceConfigs.AddRange(root.Elements("ServiceConfig"));
			foreach (XElement sched in root.Elements("Scheduler"))
			{
				var s = new SchedulerData
				{
					Name = (string)sched.Attribute("Name") ?? "",
					ProductId = ParseEnum((string)sched.Attribute("Product"), SPICommon.ProductIds.SPISync),
					DBGuid = ParseGuid((string)sched.Attribute("DBGuid")),
					Online = (bool?)sched.Attribute("Online") ?? true,
					PageSize = (int?)sched.Attribute("PageSize") ?? 1000,
					Data = sched,
				};
				foreach (XElement job in sched.Elements("Job"))
					s.Jobs.Add(ReadJob(s, job));
				data.Schedulers.Add(s);
			}
			return data;
		}

		private static JobStatusItem ReadJob(SchedulerData Sched, XElement Job)
		{
			string name = (string)Job.Attribute("Name") ?? "";
			var item = new JobStatusItem
			{
				SchedulerName = Sched.Name,
				ScheduleName = name,
				ErrorMessage = (string)Job.Attribute("ErrorMessage") ?? "",
				ProductId = Sched.ProductId,
				DBGuid = Sched.DBGuid,
				// A relation's job without a schedule id goes by the relation id negated, as the web part reads it.
				ScheduleId = (int?)Job.Attribute("ScheduleId") ?? -((int?)Job.Attribute("RelationId") ?? 0),
				RelationId = (int?)Job.Attribute("RelationId") ?? 0,
				RuleSetId = ParseGuid((string)Job.Attribute("RuleSetId")),
				JobType = ParseEnum((string)Job.Attribute("Type"), SPIEnums.SyncObjectTypes.Schedule),
				JobStatus = ParseEnum((string)Job.Attribute("Status"), SPIEnums.JobObjectStatus.Enabled),
				IsBusy = (bool?)Job.Attribute("Busy") ?? false,
				IsSyncEndpoint = (bool?)Job.Attribute("SyncEndpoint") ?? false,
				PromptForStopComment = (bool?)Job.Attribute("PromptForStopComment") ?? false,
				GroupPermissions = new Dictionary<string, SPIEnums.PermissionGrantedFlags>(StringComparer.OrdinalIgnoreCase),
			};
			// A job without an id keeps the same one on every read: it is made from its scheduler and name.
			item.JobId = ParseGuid((string)Job.Attribute("JobId"));
			if (item.JobId == Guid.Empty)
			{
				using (var md5 = MD5.Create())
					item.JobId = new Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(Sched.Name.ToUpperInvariant() + "/" + name)));
			}
			foreach (XElement grp in Job.Elements("Group"))
				item.GroupPermissions[(string)grp.Attribute("Name") ?? ""] = ParseEnum((string)grp.Attribute("Permissions"), SPIEnums.PermissionGrantedFlags.None);
			return item;
		}

		/// <summary>
		/// The alerts of all the jobs of a scheduler's element, as the file holds them (event times in UTC), each with
		/// the ids of the job it belongs to.
		/// </summary>
		internal static List<StatusAlert> ReadAlerts(XElement Scheduler)
		{
			var alerts = new List<StatusAlert>();
			if (Scheduler == null) return alerts;
			foreach (XElement job in Scheduler.Elements("Job"))
			{
				foreach (XElement alert in job.Elements("Alert"))
				{
					alerts.Add(new StatusAlert
					{
						AlertId = (int?)alert.Attribute("Id") ?? 0,
						MFTAlertId = ParseGuid((string)alert.Attribute("Guid")),
						AlertType = ParseEnum((string)alert.Attribute("Type"), MFTEnums.AlertFilter_FilterTypes.None),
						EventTime = DateTime.Parse((string)alert.Attribute("EventTime") ?? "", CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal | DateTimeStyles.AdjustToUniversal),
						IsResolved = (bool?)alert.Attribute("Resolved") ?? false,
						ResolvedByUser = (string)alert.Attribute("ResolvedBy") ?? "",
						Message = (string)alert.Attribute("Message") ?? "",
						ExecId = (long?)alert.Attribute("ExecId") ?? 0,
						ScheduleId = (int?)job.Attribute("ScheduleId") ?? 0,
						RelationId = (int?)job.Attribute("RelationId") ?? 0,
						RuleSetId = ParseGuid((string)job.Attribute("RuleSetId")),
					});
				}
			}
			return alerts;
		}

		internal static T ParseEnum<T>(string Text, T Default) where T : struct
		{
			return !string.IsNullOrWhiteSpace(Text) && Enum.TryParse(Text, true, out T value) ? value : Default;
		}

		internal static Guid ParseGuid(string Text)
		{
			return Guid.TryParse(Text, out Guid value) ? value : Guid.Empty;
		}

		/// <summary>The runs of a job (its Execution elements), oldest first, each with its log records.</summary>
		internal static List<ExecutionData> ReadExecutions(XElement Job)
		{
			var list = new List<ExecutionData>();
			foreach (XElement exec in Job.Elements("Execution"))
			{
				var e = new ExecutionData
				{
					ExecId = (long?)exec.Attribute("ExecId") ?? 0,
					SchedFlags = (int?)exec.Attribute("SchedFlags") ?? 0,
					EventTime = ParseUtc((string)exec.Attribute("Time")),
				};
				foreach (XElement log in exec.Elements("Log"))
					e.LogRecords.Add(new LogRecord
					{
						ExecId = e.ExecId,
						EventTime = ParseUtc((string)log.Attribute("Time")),
						EventType = ParseEnum((string)log.Attribute("Event"), LogRecord.LogEventTypes.Detail),
						Description = log.Value,
					});
				list.Add(e);
			}
			return list.OrderBy(e => e.EventTime).ToList();
		}

		/// <summary>A time of the data file, read as UTC when it names no zone.</summary>
		internal static DateTime ParseUtc(string Text)
		{
			return DateTime.TryParse(Text, System.Globalization.CultureInfo.InvariantCulture,
				System.Globalization.DateTimeStyles.AssumeUniversal | System.Globalization.DateTimeStyles.AdjustToUniversal, out DateTime value) ? value : DateTime.MinValue;
		}
	}

	/// <summary>One run of a job: when it ran and the records of its log (times in UTC).</summary>
	internal class ExecutionData
	{
		public long ExecId;
		public int SchedFlags;
		public DateTime EventTime;
		public List<LogRecord> LogRecords = new List<LogRecord>();
	}

	internal class SchedulerData
	{
		public string Name;
		public SPICommon.ProductIds ProductId;
		public Guid DBGuid;
		public bool Online;
		public int PageSize;
		public XElement Data;
		public List<JobStatusItem> Jobs = new List<JobStatusItem>();
	}
}
