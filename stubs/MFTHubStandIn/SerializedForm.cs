// Part of the stand-in MFT hub: the form a message takes inside SPISerialized here, its class name
// and its DataContractSerializer bytes.
using System;
using System.IO;
using System.Runtime.Serialization;
using SPIFileIOShared;

namespace MFTHubStandIn
{
	public static class SerializedForm
	{
		public static SPISerialized Wrap(object Message)
		{
			using (var stream = new MemoryStream())
			{
				new DataContractSerializer(Message.GetType()).WriteObject(stream, Message);
				return new SPISerialized { ClassName = Message.GetType().FullName, Data = stream.ToArray() };
			}
		}

		/// <summary>Reads back a message of the connector library or of the base library.</summary>
		public static object Unwrap(SPISerialized Wrapped)
		{
			Type type = typeof(MFTConnectorLib.MFTHubRequest).Assembly.GetType(Wrapped.ClassName)
				?? typeof(SPICommonLib4.SPIExceptionData).Assembly.GetType(Wrapped.ClassName)
				?? throw new InvalidDataException("Unknown class " + Wrapped.ClassName);
			using (var stream = new MemoryStream(Wrapped.Data))
				return new DataContractSerializer(type).ReadObject(stream);
		}
	}
}
