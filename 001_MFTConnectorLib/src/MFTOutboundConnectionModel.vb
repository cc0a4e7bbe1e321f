Option Explicit On
Option Strict On

Imports System.Runtime.Serialization
Imports System.Text


''' <summary>
''' Settings for outbound FTP/AS2 connection
''' </summary>
''' <remarks>
''' Database table mft_session_out is similar but I wanted to create
''' a PM friendly column structure and pass to mft_insert_outbound_connection
''' in one parameter using C# record valued array of type mft_connect_out_s.
''' </remarks>
<DataContract>
Public Class MFTOutboundConnectionModel

    ''' <summary>
    ''' Unique Id
    ''' </summary>
    <DataMember(Order:=1)> Public Property OutboundConnectionId As Guid

    ''' <summary>
    ''' Id of computer server where all connection resides.
    ''' </summary>
    ''' <remarks>Same as ComputerName</remarks>
    <DataMember(Order:=2)> Public Property ComputerId As Integer

    ''' <summary>
    ''' Name of computer server where all connection resides.
    ''' </summary>
    ''' <remarks>Same as ComputerId</remarks>
    <DataMember(Order:=3)> Public Property ComputerName As String

    ''' <summary>
    ''' Id of remote listener to connect to.
    ''' </summary>
    ''' <remarks>Use MFT_LISTEN_IN.ConnectionId for LISTEN_AS2 records.</remarks>
    <DataMember(Order:=4)> Public Property DestinationListenConnectionId As Guid
    ''' <summary>
    ''' Shares Order 4 with DestinationListenConnectionId. Members with equal Order serialize
    ''' alphabetically, so AccessName is written first. Changing any Order value changes the
    ''' sequence other services read.
    ''' </summary>
    <DataMember(Order:=4)> Public Property AccessName As String

    <DataMember(Order:=14)> Public Property MaxDataRate As Single
    <DataMember(Order:=15)> Public Property MaxPercentOfNet As Integer
    <DataMember(Order:=16)> Public Property TimeOut As Integer
    <DataMember(Order:=17)> Public Property PriorityAdjust As Short

    <DataMember(Order:=18)> Public Property UseCompression As Boolean


    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(2048)
        sb.Append("MFTOutboundConnectionModel ")
        ' n0 uses the current culture's group separator, so 12345 prints as "12,345" under en-US.
        ' Log text therefore varies with machine culture.
        sb.AppendFormat("ComputerId={0:n0}", Me.ComputerId)
        sb.AppendFormat(", ComputerName={0}", Me.ComputerName)
        sb.AppendFormat(", OutboundConnectionId={0}", Me.OutboundConnectionId)
        ' The summary spans three lines, with no trailing newline after the last.
        sb.Append(Environment.NewLine)
        sb.AppendFormat("DestinationListenConnectionId={0}", Me.DestinationListenConnectionId)
        sb.AppendFormat(", AccessName={0}", Me.AccessName)
        ' n1 rounds to one decimal, so 1234.56 prints as "1,234.6".
        sb.AppendFormat(", MaxDataRate={0:n1}", Me.MaxDataRate)
        sb.Append(Environment.NewLine)
        sb.AppendFormat("MaxPercentOfNet={0:n0}", Me.MaxPercentOfNet)
        sb.AppendFormat(", TimeOut={0:n0}", Me.TimeOut)
        sb.AppendFormat(", PriorityAdjust={0:n0}", Me.PriorityAdjust)
        sb.AppendFormat(", UseCompression={0}", Me.UseCompression)

        Return sb.ToString
    End Function

End Class
