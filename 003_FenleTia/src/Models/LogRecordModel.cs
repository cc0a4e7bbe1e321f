using System;
using System.Web;
using SPIFileIOShared;

namespace FenleTia.Models
{
	/// <summary>One log record as the log grids show and export it.</summary>
	public class LogRecordModel
	{
		public LogRecord LogRecord { get; set; }

		/// <summary>int.MinValue means no offset is known and the server's local time is used instead.</summary>
		public int TimeZoneOffsetInMinutes { get; set; }

		/// <summary>The record's time in the browser's zone.</summary>
		public DateTime EventTime
		{
			get
			{
				if (TimeZoneOffsetInMinutes == int.MinValue)
					return LogRecord.EventTime.ToLocalTime();
				return LogRecord.EventTime.AddMinutes(TimeZoneOffsetInMinutes);
			}
		}

		/// <summary>Date and time on two lines, for the screen (HTML).</summary>
		public string EventTimeMultiLine => string.Format("{0:d}<br />{0:T}", EventTime);

		/// <summary>The icon of the record's kind of event (Views/JobLog/Images).</summary>
		public string EventIconPath => "~/Views/JobLog/Images/log" + LogRecord.EventType.ToString().ToLowerInvariant() + ".svg";

		public string EventTypeText => LogRecord.EventType.ToString();

		/// <summary>The description for the screen (HTML, one line per line of text).</summary>
		public string EventDesc => HttpUtility.HtmlEncode(LogRecord.Description ?? "").Replace("\n", "<br />");

		/// <summary>The description as plain text, with its kind of event, for CSV and Excel.</summary>
		public string EventDescForExport => EventTypeText + ": " + (LogRecord.Description ?? "");

		public override string ToString()
		{
			return string.Format("{0:u} {1}: {2}", LogRecord.EventTime, EventTypeText, LogRecord.Description);
		}
	}
}
