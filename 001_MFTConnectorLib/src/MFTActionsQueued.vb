''' <summary>
''' The actions queued at one priority. Status records hold these in a dictionary keyed by
''' Priority.
''' </summary>
<DataContract()>
Public Class MFTActionsQueued

    <DataMember(Order:=1)> Public Property Priority As Byte

    Public Overrides Function ToString() As String
        Return ToString(0)
    End Function

    ''' <summary>
    ''' One line, prefixed by Indent spaces.
    ''' </summary>
    Public Overloads Function ToString(ByVal Indent As Integer) As String
        Dim sb As New StringBuilder(256)
        If Indent > 0 Then sb.Append(New String(" "c, Indent))
        sb.AppendFormat("MFTActionsQueued Priority={0}", Priority)
        sb.AppendFormat(", ClassSize={0:n0}", ClassSize)
        If MFTConnector.TraceSerializedSizes Then sb.AppendFormat(", SerializedSize={0:n0}", MFTConnector.SerializedSize(Me))
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Size estimate: class overhead 12 plus the priority byte padded to 4.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            Return 12 + 4
        End Get
    End Property

    ''' <summary>
    ''' Holds value fields only, so a shallow copy is a full copy.
    ''' </summary>
    Public Function Clone() As MFTActionsQueued
        Return CType(MemberwiseClone(), MFTActionsQueued)
    End Function

End Class
