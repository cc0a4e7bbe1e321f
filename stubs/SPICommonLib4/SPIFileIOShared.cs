// Stand-in for the maker's message library SPIFileIOShared: the message classes this repo passes around.
using System.Runtime.Serialization;

namespace SPIFileIOShared
{
	/// <summary>A message carried as its class name and its serialized bytes.</summary>
	[DataContract]
	public class SPISerialized
	{
		[DataMember(Order = 1)] public string ClassName { get; set; }
		[DataMember(Order = 2)] public byte[] Data { get; set; }
	}
}
