// Stand-in for the maker's service set library (SPIComServiceSetLib.ComServiceItem): the scheduler's handling of
// alert queries, retry and resolve, on the stand-in's data. The alerts are read from the scheduler's element in the
// data file (StandInData.ReadAlerts); what retry and resolve mark is kept by this scheduler while the application
// runs, on top of what the file says.
using System;
using System.Collections.Generic;
using System.Linq;
using SPICommonLib4;
using SPIFileIOShared;
using SPIStatusMonLib;

namespace SPIComServiceSetLib
{
	public partial class ComServiceItem
	{
		/// <summary>Alerts marked by retry or resolve: by alert key (its guid, else its id), who marked it.</summary>
		private readonly Dictionary<string, string> m_AlertsResolvedBy = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

		private static string AlertKey(StatusAlert Alert) => Alert.MFTAlertId != Guid.Empty ? Alert.MFTAlertId.ToString() : Alert.AlertId.ToString();

		/// <summary>The scheduler's alerts now: those of the file, with the marks made since.</summary>
		private List<StatusAlert> CurrentAlerts()
		{
			List<StatusAlert> alerts = StandInData.ReadAlerts(Data);
			lock (m_AlertsResolvedBy)
			{
				foreach (StatusAlert alert in alerts)
				{
					if (m_AlertsResolvedBy.TryGetValue(AlertKey(alert), out string user))
					{
						alert.IsResolved = true;
						alert.ResolvedByUser = user;
					}
				}
			}
			return alerts;
		}

		/// <summary>
		/// AlertsGet: the alerts of the job (JobId as rule set id, else ScheduleId, else RelationId) of the asked types
		/// within LowEventTime..HighEventTime; resolved ones only with SAQflags_IncludeResolved; with
		/// SAQflags_ActiveOnly only those of the job's last execution (the highest ExecId among its alerts). Newest
		/// first.
		/// </summary>
		private void AlertsGetCommand(CommandRequest Command)
		{
			StatusAlertQuery query = Command.StatusAlertQuery ?? new StatusAlertQuery { HighEventTime = DateTime.MaxValue };
			IEnumerable<StatusAlert> alerts = CurrentAlerts();
			if (Command.JobId != Guid.Empty)
				alerts = alerts.Where(a => a.RuleSetId == Command.JobId);
			else if (Command.ScheduleId != 0)
				alerts = alerts.Where(a => a.ScheduleId == Command.ScheduleId);
			else
				alerts = alerts.Where(a => a.RelationId == Command.RelationId && a.RelationId != 0);
			List<StatusAlert> jobAlerts = alerts.ToList();

			alerts = jobAlerts.Where(a => a.EventTime >= query.LowEventTime && a.EventTime <= query.HighEventTime);
			if ((query.Flags & StatusAlertQuery.StatusAlertQuery_Flags.SAQflags_IncludeResolved) == 0)
				alerts = alerts.Where(a => !a.IsResolved);
			if ((query.Flags & StatusAlertQuery.StatusAlertQuery_Flags.SAQflags_ActiveOnly) != 0)
			{
				long lastExecId = jobAlerts.Count == 0 ? 0 : jobAlerts.Max(a => a.ExecId);
				alerts = alerts.Where(a => a.ExecId == lastExecId);
			}
			if (query.AlertTypes != null && query.AlertTypes.Count > 0)
				alerts = alerts.Where(a => query.AlertTypes.Contains(a.AlertType));

			Command.StatusAlerts = alerts.OrderByDescending(a => a.EventTime).ToList();
		}

		/// <summary>
		/// AlertRetryIdList / AlertResolveIdList: CommandText holds comma-separated alert guids or ids. Each alert found
		/// is marked resolved by the requesting user (RequestorUserId) unless it is resolved already; CommandText comes back saying what was done,
		/// and ids not found at this scheduler come back in ExData.
		/// </summary>
		private void AlertActionCommand(CommandRequest Command)
		{
			bool retry = Command.CommandType == CommandRequest.CommandTypes.AlertRetryIdList;
			List<StatusAlert> alerts = CurrentAlerts();
			var done = new List<string>();
			var unknown = new List<string>();
			foreach (string text in (Command.CommandText ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(t => t.Trim()).Where(t => t.Length > 0))
			{
				StatusAlert alert = null;
				if (Guid.TryParse(text, out Guid guid))
					alert = alerts.FirstOrDefault(a => a.MFTAlertId == guid);
				else if (int.TryParse(text, out int id))
					alert = alerts.FirstOrDefault(a => a.MFTAlertId == Guid.Empty && a.AlertId == id);
				if (alert == null)
				{
					unknown.Add(text);
					continue;
				}
				// An alert resolved already stays resolved by whoever did it.
				if (!alert.IsResolved)
				{
					lock (m_AlertsResolvedBy)
						m_AlertsResolvedBy[AlertKey(alert)] = Command.RequestorUserId ?? "";
				}
				done.Add(text);
			}

			Command.CommandText = done.Count == 0 ? "" :
				string.Format("{0} {1} alert(s) at Scheduler={2}: {3}. ", retry ? "Retry requested for" : "Resolved", done.Count, ComputerName, string.Join(", ", done));
			if (unknown.Count > 0)
				Command.ExData = new SPIExceptionData(string.Format("No alert {0} at Scheduler={1}. ", string.Join(", ", unknown), ComputerName));
		}
	}
}
