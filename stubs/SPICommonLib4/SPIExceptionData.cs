// Stand-in for the maker's SPIExceptionData: an error as it travels in messages.
using System;
using System.Runtime.Serialization;
using System.Text;

namespace SPICommonLib4
{
	[DataContract]
	public class SPIExceptionData
	{
		[DataMember(Order = 1)] public int ErrNumber { get; set; }
		[DataMember(Order = 2)] public string Message { get; set; } = "";
		[DataMember(Order = 3)] public SPICommon.EventSeverity EventSeverity { get; set; }
		[DataMember(Order = 4)] public SPICommon.EventCategory EventCategory { get; set; }
		[DataMember(Order = 5)] public string Source { get; set; } = "";
		[DataMember(Order = 6)] public string StackTrace { get; set; } = "";

		public SPIExceptionData() { }
		public SPIExceptionData(string Message) { this.Message = Message; ErrNumber = -1; EventSeverity = SPICommon.EventSeverity.Err; }

		public override string ToString() => ToString(0);

		/// <summary>One line a field that has a value, each indented by Indent spaces.</summary>
		public string ToString(int Indent)
		{
			string pad = new string(' ', Indent);
			var sb = new StringBuilder();
			sb.Append(pad).AppendFormat("ErrNumber={0}, Severity={1}, Category={2}", ErrNumber, EventSeverity, EventCategory).AppendLine();
			if (!string.IsNullOrEmpty(Message)) sb.Append(pad).Append("Message=").AppendLine(Message);
			if (!string.IsNullOrEmpty(Source)) sb.Append(pad).Append("Source=").AppendLine(Source);
			if (!string.IsNullOrEmpty(StackTrace)) sb.Append(pad).Append("StackTrace=").AppendLine(StackTrace);
			return sb.ToString();
		}

		public SPIExceptionData Clone() => (SPIExceptionData)MemberwiseClone();
	}
}
