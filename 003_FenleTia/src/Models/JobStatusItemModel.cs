using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using SPIEnumLib;
using SPIStatusMonLib;

namespace FenleTia.Models
{
	/// <summary>
	/// A job as the hub sends it to the browsers: the status item it wraps (BoundItem) and, per job, the
	/// connections that may view it, sorted into four channels by what they may also do (start, stop).
	/// </summary>
	public class JobStatusItemModel
	{
		private readonly object m_Lock = new object();
		private readonly List<string> m_ViewStartStop = new List<string>();
		private readonly List<string> m_ViewStart = new List<string>();
		private readonly List<string> m_ViewStop = new List<string>();
		private readonly List<string> m_OnlyView = new List<string>();

		public JobStatusItemModel(JobStatusItem Item)
		{
			BoundItem = Item;
		}

		[JsonIgnore]
		public JobStatusItem BoundItem { get; private set; }

		/// <summary>The key the browsers send back to start or stop the job.</summary>
		public string JobKey => BoundItem.EntKey;

		public string ScheduleName => BoundItem.ScheduleName;

		public string SchedulerName => BoundItem.SchedulerName;

		public SPIEnums.SyncObjectTypes JobType => BoundItem.JobType;

		/// <summary>Orders the list by kind of job: schedulers, then mirrors, then schedules.</summary>
		public int JobIconSort => JobType == SPIEnums.SyncObjectTypes.Scheduler ? 1 : JobType == SPIEnums.SyncObjectTypes.Mirror ? 2 : 3;

		public bool IsBusy => BoundItem.IsBusy;

		public SPIEnums.JobObjectStatus JobStatus => BoundItem.JobStatus;

		public string JobStatusText => JobStatus.ToString().Replace('_', ' ');

		public bool PromptForStopComment => BoundItem.PromptForStopComment;

		public Guid RuleSetId => BoundItem.RuleSetId;

		public int ScheduleId => BoundItem.ScheduleId;

		public int RelationId => BoundItem.RelationId;

		public Guid DBGuid => BoundItem.DBGuid;

		public string ErrorMessage => BoundItem.ErrorMessage;

		/// <summary>Takes the job's new state.</summary>
		public void Refresh(JobStatusItem Item)
		{
			BoundItem = Item;
		}

		/// <summary>
		/// Puts the connection in the one channel its session's permissions on this job give, or in none; true when
		/// it may view the job.
		/// </summary>
		public bool UpdateAccessForConnection(SignalRContext Connection)
		{
			var Permissions = Connection.SPISession.EffectivePermissions(BoundItem, Connection.ConnectionId);
			lock (m_Lock)
			{
				RemoveConnection(Connection.ConnectionId);
				if ((Permissions & SPIEnums.PermissionGrantedFlags.ViewPermission) == 0)
					return false;

				bool CanStart = (Permissions & SPIEnums.PermissionGrantedFlags.StartPermission) != 0;
				bool CanStop = (Permissions & SPIEnums.PermissionGrantedFlags.StopPermission) != 0;
				if (CanStart && CanStop)
					m_ViewStartStop.Add(Connection.ConnectionId);
				else if (CanStart)
					m_ViewStart.Add(Connection.ConnectionId);
				else if (CanStop)
					m_ViewStop.Add(Connection.ConnectionId);
				else
					m_OnlyView.Add(Connection.ConnectionId);
				return true;
			}
		}

		public void RemoveConnection(string ConnectionId)
		{
			lock (m_Lock)
			{
				m_ViewStartStop.Remove(ConnectionId);
				m_ViewStart.Remove(ConnectionId);
				m_ViewStop.Remove(ConnectionId);
				m_OnlyView.Remove(ConnectionId);
			}
		}

		public List<string> GetConnectionsViewStartStop() { lock (m_Lock) return new List<string>(m_ViewStartStop); }

		public List<string> GetConnectionsViewStart() { lock (m_Lock) return new List<string>(m_ViewStart); }

		public List<string> GetConnectionsViewStop() { lock (m_Lock) return new List<string>(m_ViewStop); }

		public List<string> GetConnectionsOnlyView() { lock (m_Lock) return new List<string>(m_OnlyView); }

		public override string ToString()
		{
			return string.Format("JobKey={0}, ScheduleName={1}, SchedulerName={2}, JobType={3}, JobStatus={4}, IsBusy={5}", JobKey, ScheduleName, SchedulerName, JobType, JobStatus, IsBusy);
		}
	}
}
