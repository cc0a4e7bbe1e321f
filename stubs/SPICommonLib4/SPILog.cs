// Stand-in for the maker's log (SPICommon.cSPILog): appends time-stamped lines to a file once started.
using System;
using System.IO;

namespace SPICommonLib4
{
	public class SPILog
	{
		private readonly object m_Lock = new object();
		private StreamWriter m_Writer;

		public string LogFolder { get; set; } = Path.Combine(Path.GetTempPath(), "SPILogs");
		public string LogFileNamePrefix { get; set; } = "SPI";
		public bool StartFileNameWithDate { get; set; } = true;

		/// <summary>True while the log is started; lines are written only then.</summary>
		public bool LogIsActive => m_Writer != null;

		public bool LogIsOpen() => m_Writer != null;

		/// <summary>Opens (appends to) the log file in LogFolder. MaxFileSizeKB is kept for the caller's sake.</summary>
		public void LogStart(bool Append, bool AutoFlush, int MaxFileSizeKB)
		{
			lock (m_Lock)
			{
				if (m_Writer != null) return;
				Directory.CreateDirectory(LogFolder);
				string name = (StartFileNameWithDate ? DateTime.Now.ToString("yyyyMMdd") + "_" : "") + LogFileNamePrefix + ".log";
				string path = Path.Combine(LogFolder, name);
				// Shared, so that another application (domain) of the same program can append to the same log.
				m_Writer = new StreamWriter(new FileStream(path, Append ? FileMode.Append : FileMode.Create, FileAccess.Write, FileShare.ReadWrite)) { AutoFlush = AutoFlush };
			}
		}

		public void InsertMsg(string Msg, bool Flush = false, bool WithTime = true)
		{
			lock (m_Lock)
			{
				if (m_Writer == null) return;
				m_Writer.WriteLine((WithTime ? DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff ") : "") + Msg);
				if (Flush) m_Writer.Flush();
			}
		}

		public void FlushBufferedLinesAllThreads()
		{
			lock (m_Lock) m_Writer?.Flush();
		}
	}
}
