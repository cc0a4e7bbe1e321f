''' <summary>
''' A group of computers in a status reply (MFTFileStatusPkg.ComputerGroups).
''' </summary>
<DataContract()>
Public Class MFTComputerGroup

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(256)
        sb.Append("MFTComputerGroup")
        sb.AppendFormat(" ClassSize={0:n0}", ClassSize)
        If MFTConnector.TraceSerializedSizes Then sb.AppendFormat(", SerializedSize={0:n0}", MFTConnector.SerializedSize(Me))
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Size estimate: the class overhead.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            Return 12
        End Get
    End Property

End Class
