// Stand-in for the maker's base library SPICommonLib4 (class SPICommon): the routine stack, the log,
// error attach, version and product helpers. Only the members this repo calls; not the maker's code.
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;

namespace SPICommonLib4
{
	public partial class SPICommon
	{
		public enum ProductIds { None = 0, SPISync, SPISyncWeb, MFTHub, CollectionExportTelerik }
		public enum SPIProgramIds { None = 0, SPISyncMon }
		public enum EventSeverity { None = 0, Info, Err, Error = Err }
		public enum EventCategory { None = 0, Debug }

		/// <summary>Lowest and highest dates a database column holds safely.</summary>
		public static readonly DateTime DBDateZero = new DateTime(1900, 1, 1);
		public static readonly DateTime DBDateSafeMax = new DateTime(9999, 12, 30);

		[ThreadStatic] private static Stack<KeyValuePair<int, string>> t_Routines;
		[ThreadStatic] private static SPIExceptionData t_ThreadException;
		private static int s_NextRoutineId;

		public SPICommon(string ProductName, ProductIds ProductId, string ProductVersion, string FileVersion, bool DebugMode, SPIProgramIds ProgramId)
		{
			SPI_ProductId = ProductId;
			this.ProductVersion = ProductVersion;
			this.FileVersion = FileVersion;
			this.DebugMode = DebugMode;
			cSPILog = new SPILog();
		}

		public Guid InstanceId { get; } = Guid.NewGuid();
		public ProductIds SPI_ProductId { get; }
		public string ProductVersion { get; }
		public string FileVersion { get; }
		public bool DebugMode { get; }
		public SPILog cSPILog { get; }

		/// <summary>The last error attached on this thread; an empty record when none was.</summary>
		public SPIExceptionData SPI_ThreadException => t_ThreadException ?? (t_ThreadException = new SPIExceptionData());

		/// <summary>Names the routine entered on this thread; the id returned is handed to SPI_RoutinePop.</summary>
		public int SPI_RoutinePush(string RoutineName, int Actions = 0)
		{
			if (t_Routines == null) t_Routines = new Stack<KeyValuePair<int, string>>();
			int id = Interlocked.Increment(ref s_NextRoutineId);
			t_Routines.Push(new KeyValuePair<int, string>(id, RoutineName));
			return id;
		}

		/// <summary>Leaves the routine with this id, and any pushed after it and not popped. Id 0 (a failed push) pops nothing.</summary>
		public void SPI_RoutinePop(int RoutineId)
		{
			if (RoutineId == 0 || t_Routines == null) return;
			while (t_Routines.Count > 0)
			{
				if (t_Routines.Pop().Key == RoutineId) break;
			}
		}

		/// <summary>The routine names pushed on this thread, innermost first.</summary>
		public string[] SPI_RoutineStack()
		{
			var names = new List<string>();
			if (t_Routines != null) foreach (var r in t_Routines) names.Add(r.Value);
			return names.ToArray();
		}

		/// <summary>Records the error as this thread's exception and writes it to the log.</summary>
		public void SPI_ErrAttach(int ErrNumber, string Desc, bool ErrNumberUsed = true, bool ASP = false, int Library = -1, bool AutoNext = false,
			EventSeverity EventSeverity = EventSeverity.None, EventCategory EventCategory = EventCategory.None, Exception Ex = null, string Suffix = "")
		{
			var data = new SPIExceptionData
			{
				ErrNumber = ErrNumber != 0 ? ErrNumber : (Ex != null ? (Ex.HResult != 0 ? Ex.HResult : -1) : 0),
				EventSeverity = EventSeverity != EventSeverity.None ? EventSeverity : (Ex != null ? EventSeverity.Err : EventSeverity.Info),
				EventCategory = EventCategory,
				Message = (string.IsNullOrEmpty(Desc) ? "" : Desc + " ") + (Ex == null ? "" : SPIException.SPI_ExceptionMessage(Ex)) + (Suffix ?? ""),
				Source = string.Join(" < ", SPI_RoutineStack()),
				StackTrace = Ex?.StackTrace ?? "",
			};
			t_ThreadException = data;
			cSPILog.InsertMsg("Error: " + data.ToString(0), true, true);
		}

		public static string StackTrace(bool NeedFileInfo, int SkipFrames)
		{
			return new System.Diagnostics.StackTrace(SkipFrames + 1, NeedFileInfo).ToString();
		}

		public string SPI_StringFromObj(object Obj)
		{
			return Obj == null || Obj is DBNull ? "" : Obj.ToString();
		}

		public void SPI_Sleep(int Milliseconds)
		{
			Thread.Sleep(Milliseconds);
		}

		/// <summary>The folder of the running program, with a separator at its end.</summary>
		public string SPI_GetAppPath(bool WithSeparator)
		{
			string path = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar);
			return WithSeparator ? path + Path.DirectorySeparatorChar : path;
		}

		/// <summary>Packs up to four bytes, most significant first: {8,1,25,0} gives 0x08011900.</summary>
		public int BytesToInt(byte[] Bytes)
		{
			int value = 0;
			for (int i = 0; i < 4; i++)
				value = (value << 8) | (Bytes != null && i < Bytes.Length ? Bytes[i] : 0);
			return value;
		}

		/// <summary>"8.1.25" gives {8,1,25,0}; a missing or unreadable part is 0.</summary>
		public byte[] ParseVersionString(string Version)
		{
			var bytes = new byte[4];
			string[] parts = (Version ?? "").Split('.');
			for (int i = 0; i < 4 && i < parts.Length; i++)
				byte.TryParse(parts[i].Trim(), out bytes[i]);
			return bytes;
		}
	}

	/// <summary>Formats exception messages, inner ones included.</summary>
	public static class SPIException
	{
		public static string SPI_ExceptionMessage(Exception Ex)
		{
			if (Ex == null) return "";
			string msg = Ex.Message;
			for (var inner = Ex.InnerException; inner != null; inner = inner.InnerException)
				msg += Environment.NewLine + inner.Message;
			return msg;
		}
	}

	/// <summary>The name of this computer.</summary>
	public class MachineName
	{
		public static MachineName LocalMachine { get; } = new MachineName(Environment.MachineName);
		public MachineName(string ComputerName) { this.ComputerName = ComputerName; }
		public string ComputerName { get; }
	}
}
