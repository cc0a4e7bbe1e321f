' Serializable record of one connection's state between a client and destination machine,
' optionally through a via machine, tagged with a request id, flag-based status and optional
' exception data; ToString formats it over two or three lines and Clone copies it with its own
' exception data.
Imports System.Runtime.Serialization

<DataContract> Public Class MFTConnectionStatus


    <DataMember(Order:=1)> Public Property ClientMachineName As String

    <DataMember(Order:=2)> Public Property DestMachineName As String

    <DataMember(Order:=3)> Public Property ConnectionStatus As ConnectionStatuses

    <DataMember(Order:=4)> Public Property exData As SPICommonLib4.SPIExceptionData

    ''' <summary>
    ''' Defaults to an empty string instead of Nothing.
    ''' </summary>
    <DataMember(Order:=5)> Property ViaMachineName As String = ""

    <DataMember(Order:=6)> Property RequestId As Guid


    Public Overrides Function ToString() As String
        Dim sb As New Text.StringBuilder(1024)
        sb.AppendFormat("MFTConnectionStatus ClientMachineName={0}", ClientMachineName)
        sb.AppendFormat(", DestMachineName={0}", DestMachineName)
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("ViaMachineName={0}", ViaMachineName)
        sb.AppendFormat(", MFTConnectionStatus={0}", ConnectionStatus.ToString)
        sb.AppendFormat(", RequestId={0}", RequestId)
        If exData IsNot Nothing Then
            sb.Append(Environment.NewLine)
            sb.Append(exData.ToString(4))
        End If
        Return sb.ToString
    End Function

    Public Function Clone() As MFTConnectionStatus
        ' MemberwiseClone shares the strings, which are immutable, and copies the enum and Guid by
        ' value; exData is the only mutable reference and gets its own copy below.
        Dim x = DirectCast(Me.MemberwiseClone, MFTConnectionStatus)
        With x
            If Me.exData IsNot Nothing Then .exData = Me.exData.Clone
        End With

        Return x
    End Function

    ''' <summary>
    ''' Flags combine bitwise, e.g. Connected Or SourceIsService = 5, which ToString renders as
    ''' "Connected, SourceIsService".
    ''' </summary>
    <Flags> Public Enum ConnectionStatuses As Integer
        ''' <summary>
        ''' Zero means no flag is set.
        ''' </summary>
        NotConnected = 0
        Connected = 1
        RecoveredConnection = 2
        SourceIsService = 4
        SendingToSource = 8
        DelayFileCopies = 16
        TestConnectionResponse = 32
    End Enum

End Class
