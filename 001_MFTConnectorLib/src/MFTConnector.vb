''' <summary>
''' Settings shared by the connector's message classes.
''' </summary>
Public Class MFTConnector

    ''' <summary>
    ''' When True, the messages' ToString adds the size of their serialized form to the ClassSize
    ''' estimate. Serializing costs time, so it is off unless a trace asks for it.
    ''' </summary>
    Public Shared Property TraceSerializedSizes As Boolean

    ''' <summary>
    ''' The number of bytes the DataContractSerializer writes for Item.
    ''' </summary>
    Public Shared Function SerializedSize(Of T)(ByVal Item As T) As Integer
        Dim Serializer As New DataContractSerializer(GetType(T))
        Using Stream As New MemoryStream()
            Serializer.WriteObject(Stream, Item)
            Return CInt(Stream.Length)
        End Using
    End Function

End Class
