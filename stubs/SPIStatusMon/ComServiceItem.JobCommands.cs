// Stand-in for the maker's service set library (SPIComServiceSetLib.ComServiceItem): the scheduler's handling of
// start and stop of jobs, on the stand-in's data.
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using SPICommonLib4;
using SPIEnumLib;
using SPIFileIOShared;
using SPIStatusMonLib;

namespace SPIComServiceSetLib
{
	public partial class ComServiceItem
	{
		/// <summary>A switch of a start command: /X"value", a quote in the value doubled.</summary>
		private static readonly Regex s_Switch = new Regex("/([A-Za-z])\"((?:[^\"]|\"\")*)\"");

		private readonly List<CommandRequest> m_JobCommands = new List<CommandRequest>();

		/// <summary>The start and stop commands this scheduler was sent, oldest first (for the host to read).</summary>
		public List<CommandRequest> JobCommandsReceived
		{
			get { lock (m_JobCommands) return new List<CommandRequest>(m_JobCommands); }
		}

		/// <summary>
		/// Starts the job named by /M (mirror), /S (scheduler) or /R (any other kind): the job becomes busy and
		/// executing.
		/// </summary>
		private void StartJobCommand(CommandRequest Command)
		{
			lock (m_JobCommands) m_JobCommands.Add(Command);
			string name = null;
			SPIEnums.SyncObjectTypes? type = null;
			foreach (Match m in s_Switch.Matches(Command.CommandText ?? ""))
			{
				string value = m.Groups[2].Value.Replace("\"\"", "\"");
				switch (char.ToUpperInvariant(m.Groups[1].Value[0]))
				{
					case 'M': name = value; type = SPIEnums.SyncObjectTypes.Mirror; break;
					case 'S': name = value; type = SPIEnums.SyncObjectTypes.Scheduler; break;
					case 'R': name = value; type = null; break;
				}
			}

			JobStatusItem job = name == null ? null : m_Owner.FindJob(ComputerName, j => j.ProductId == ProductId
				&& string.Equals(j.ScheduleName, name, StringComparison.OrdinalIgnoreCase)
				&& (type.HasValue ? j.JobType == type.Value : j.JobType != SPIEnums.SyncObjectTypes.Mirror && j.JobType != SPIEnums.SyncObjectTypes.Scheduler));
			if (job == null)
			{
				Command.ExData = new SPIExceptionData(string.Format("No job named by \"{0}\" on Scheduler={1}. ", Command.CommandText, ComputerName));
				return;
			}
			m_Owner.ChangeJob(job, j =>
			{
				j.IsBusy = true;
				j.JobStatus = SPIEnums.JobObjectStatus.Executing;
			});
		}

		/// <summary>Stops the job of Command.JobId (StopJob and StopJobItem alike): it is no longer busy.</summary>
		private void StopJobCommand(CommandRequest Command)
		{
			lock (m_JobCommands) m_JobCommands.Add(Command);
			JobStatusItem job = m_Owner.FindJob(ComputerName, j => j.ProductId == ProductId && j.JobId == Command.JobId);
			if (job == null)
			{
				Command.ExData = new SPIExceptionData(string.Format("No job of JobId={0} on Scheduler={1}. ", Command.JobId, ComputerName));
				return;
			}
			m_Owner.ChangeJob(job, j =>
			{
				j.IsBusy = false;
				if (j.JobStatus == SPIEnums.JobObjectStatus.Executing || j.JobStatus == SPIEnums.JobObjectStatus.Executing_Late)
					j.JobStatus = SPIEnums.JobObjectStatus.Enabled;
			});
		}
	}
}
