// Stand-in for the maker's service set library (SPIComServiceSetLib.ComServiceItem): the scheduler's handling of
// execution lists and log records, on the stand-in's data (the Execution and Log elements of a job).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using SPIFileIOShared;
using SPIStatusMonLib;

namespace SPIComServiceSetLib
{
	public partial class ComServiceItem
	{
		/// <summary>
		/// The runs of the asked job (ScheduleId or RelationId; all jobs when neither is set) in CommandText, oldest
		/// first, one per line: name, schedule flags, event time (UTC), exec id, relation id, schedule id, tab-separated.
		/// </summary>
		private void ExecutionListCommand(CommandRequest Command)
		{
			var text = new StringBuilder();
			var runs = from job in JobsAsked(Command)
					   from exec in StandInData.ReadExecutions(job)
					   orderby exec.EventTime
					   select new { job, exec };
			foreach (var run in runs)
			{
				text.Append(string.Join("\t",
					(string)run.job.Attribute("Name") ?? "",
					run.exec.SchedFlags.ToString(CultureInfo.InvariantCulture),
					run.exec.EventTime.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
					run.exec.ExecId.ToString(CultureInfo.InvariantCulture),
					((int?)run.job.Attribute("RelationId") ?? 0).ToString(CultureInfo.InvariantCulture),
					((int?)run.job.Attribute("ScheduleId") ?? 0).ToString(CultureInfo.InvariantCulture)));
				text.Append(Environment.NewLine);
			}
			Command.CommandText = text.ToString();
		}

		/// <summary>
		/// The log records of run ExecId of the asked job that the flags let through, from RangeStart, at most
		/// RangeCount of them (the page size when RangeCount is 0); RangeCount comes back as the number that match.
		/// </summary>
		private void LogRecordsCommand(CommandRequest Command)
		{
			ExecutionData exec = JobsAsked(Command).SelectMany(StandInData.ReadExecutions).FirstOrDefault(e => e.ExecId == Command.ExecId);
			List<LogRecord> matching = exec == null ? new List<LogRecord>() : exec.LogRecords.Where(r => Shown(r, Command.Flags)).ToList();
			int most = Command.RangeCount > 0 ? Command.RangeCount : PageSize;
			Command.LogRecords = matching.Skip(Math.Max(0, Command.RangeStart)).Take(most).ToList();
			Command.RangeCount = matching.Count;
		}

		private IEnumerable<XElement> JobsAsked(CommandRequest Command)
		{
			if (Data == null) return Enumerable.Empty<XElement>();
			return Data.Elements("Job").Where(j =>
				(Command.ScheduleId == 0 || ((int?)j.Attribute("ScheduleId") ?? 0) == Command.ScheduleId) &&
				(Command.RelationId == 0 || ((int?)j.Attribute("RelationId") ?? 0) == Command.RelationId));
		}

		/// <summary>Detail records only with ShowMatches; each other kind unless its No... flag is set.</summary>
		private static bool Shown(LogRecord Record, CommandRequest.CommandFlags Flags)
		{
			switch (Record.EventType)
			{
				case LogRecord.LogEventTypes.Detail: return Flags.HasFlag(CommandRequest.CommandFlags.ShowMatches);
				case LogRecord.LogEventTypes.Add: return !Flags.HasFlag(CommandRequest.CommandFlags.NoAdds);
				case LogRecord.LogEventTypes.Replace: return !Flags.HasFlag(CommandRequest.CommandFlags.NoReplaces);
				case LogRecord.LogEventTypes.Delete: return !Flags.HasFlag(CommandRequest.CommandFlags.NoDeletes);
				case LogRecord.LogEventTypes.Alter: return !Flags.HasFlag(CommandRequest.CommandFlags.NoAlters);
				default: return true;
			}
		}
	}
}
