' A data contract describing one volume as seen through an agent and a server: its ids, path, two
' flag words, copy and disk-busy limits, and an optional nested MFTRootStats. ToString renders an
' indented summary of three or four lines and hands the nested statistics to
' MFTRootStats.ToString(4). It adds a serialized size only when MFTConnector.TraceSerializedSizes
' is set. ClassSize adds fixed amounts, the UTF-8 length of the three strings and the nested
' object's own ClassSize. Clone also clones the nested statistics, so the copy can be changed
' without touching the source.
Imports System.Text


<Runtime.Serialization.DataContractAttribute()> _
Public Class MFTVolStats


''' <summary>
''' The values are powers of two so they can be combined; for example, Online Or ServerEnabled is 3
''' and prints as "Online, ServerEnabled".
''' </summary>
<Flags()> _
Public Enum MFTVolStats_Flags
None = 0
Online = 1
ServerEnabled = 2
ServerBlockFileActions = 4
End Enum

Private _VolumeId As Integer
    <Runtime.Serialization.DataMember(Order:=1)> _
Public Property VolumeId() As Integer
Get
            Return _VolumeId
End Get
Set(ByVal value As Integer)
_VolumeId = value
End Set
End Property

Private _AgentName As String
    <Runtime.Serialization.DataMember(Order:=2)> _
Public Property AgentName() As String
Get
            Return _AgentName
End Get
Set(ByVal value As String)
            _AgentName = value
End Set
End Property

Private _ServerName As String
    <Runtime.Serialization.DataMember(Order:=3)> _
Public Property ServerName() As String
Get
            Return _ServerName
End Get
Set(ByVal value As String)
            _ServerName = value
End Set
End Property

Private _VolumePath As String
    <Runtime.Serialization.DataMember(Order:=4)> _
Public Property VolumePath() As String
Get
            Return _VolumePath
End Get
Set(ByVal value As String)
            _VolumePath = value
End Set
End Property

Private _PrimaryHubId As Short
    <Runtime.Serialization.DataMember(Order:=5)> _
Public Property PrimaryHubId() As Short
Get
            Return _PrimaryHubId
End Get
Set(ByVal value As Short)
            _PrimaryHubId = value
End Set
End Property

''' <summary>
''' Kept as a plain Integer, separate from Flags; ToString casts it to
''' SPIEnumLib.MFTEnums.Volume_Flags only for display.
''' </summary>
Private _VolumeFlags As Integer
    <Runtime.Serialization.DataMember(Order:=6)> _
Public Property VolumeFlags() As Integer
Get
            Return _VolumeFlags
End Get
Set(ByVal value As Integer)
            _VolumeFlags = value
End Set
End Property


Private _Flags As MFTVolStats_Flags
    <Runtime.Serialization.DataMember(Order:=7)> _
Public Property Flags() As MFTVolStats_Flags
Get
            Return _Flags
End Get
Set(ByVal value As MFTVolStats_Flags)
            _Flags = value
End Set
End Property

''' <summary>
''' Optional: ToString, ClassSize and Clone all check for Nothing before using it.
''' </summary>
Private _VolumeStatistics As MFTRootStats
    <Runtime.Serialization.DataMember(Order:=8)> _
Public Property VolumeStatistics() As MFTRootStats
Get
            Return _VolumeStatistics
End Get
Set(ByVal value As MFTRootStats)
            _VolumeStatistics = value
End Set
End Property

Private _ServerId As Integer
    <Runtime.Serialization.DataMember(Order:=9)> _
Public Property ServerId() As Integer
Get
            Return _ServerId
End Get
Set(ByVal value As Integer)
            _ServerId = value
End Set
    End Property

    Private _AgentId As Integer
    <Runtime.Serialization.DataMember(Order:=10)> _
Public Property AgentId() As Integer
Get
            Return _AgentId
End Get
Set(ByVal value As Integer)
            _AgentId = value
End Set
End Property

Private _MaxFileCopies As Short
    <Runtime.Serialization.DataMember(Order:=11)> _
Public Property MaxFileCopies() As Short
Get
            Return _MaxFileCopies
End Get
Set(ByVal value As Short)
            _MaxFileCopies = value
End Set
End Property

Private _MaxDiskBusy As Integer
    <Runtime.Serialization.DataMember(Order:=12)> _
Public Property MaxDiskBusy() As Integer
Get
            Return _MaxDiskBusy
End Get
Set(ByVal value As Integer)
            _MaxDiskBusy = value
End Set
End Property



    Public Overrides Function ToString() As String
        Dim sb As New Text.StringBuilder(2048)

        sb.AppendFormat("MFTVolStats ServerName={0}", ServerName)
        sb.AppendFormat(", VolumePath={0}", VolumePath)
        sb.AppendFormat(", AgentName={0}", AgentName)
        ' ClassSize is recomputed, including its UTF-8 count, on every ToString call.
        sb.AppendFormat(", ClassSize={0:n0}", ClassSize)
        ' When the switch is off, the SerializedSize field is left out of the text entirely.
        If MFTConnector.TraceSerializedSizes Then
            sb.AppendFormat(", SerializedSize={0:n0}", MFTConnector.SerializedSize(Me))
        End If
        sb.Append(Environment.NewLine)

        sb.Append("    ")  'Indent
        sb.AppendFormat("VolumeId={0:n0}", VolumeId)
        sb.AppendFormat(", PrimaryHubId={0:n0}", PrimaryHubId)
        sb.AppendFormat(", ServerId={0:n0}", ServerId)
        sb.AppendFormat(", AgentId={0:n0}", AgentId)
        sb.Append(Environment.NewLine)

        sb.Append("    ")  'Indent
        sb.AppendFormat("VolumeFlags={0}", CType(VolumeFlags, SPIEnumLib.MFTEnums.Volume_Flags))
        sb.AppendFormat(", Flags={0}", Flags)
        sb.AppendFormat(", MaxDiskBusy={0:n0}", MaxDiskBusy)
        sb.AppendFormat(", MaxFileCopies={0:n0}", MaxFileCopies)

        ' With no statistics the output stops after the third line.
        If VolumeStatistics IsNot Nothing Then
            sb.Append(Environment.NewLine)
            sb.Append("    ")  'Indent
            sb.Append("VolumeStatistics: ")
            sb.Append(VolumeStatistics.ToString(4))   'Indent everything by 4, except the first line.
        End If

        Return sb.ToString
    End Function


    ''' <summary>
    ''' An estimate built from fixed amounts plus the string lengths. It is not a measured
    ''' allocation.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
Get
            'Total number of bytes consumed by this class
            Dim NumBytes As Integer = 16    'Class header

            NumBytes += 48

            NumBytes += 16
            Dim utf8 As New UTF8Encoding()
            ' VB concatenation treats Nothing as empty, so missing names add no bytes. For
            ' example, AgentName "A1", ServerName "S" and VolumePath "D:\" give 6 + 6 = 12, for a
            ' total of 92 before any VolumeStatistics.
            NumBytes += 6 + utf8.GetByteCount(AgentName & ServerName & VolumePath & "")
            If VolumeStatistics IsNot Nothing Then
                NumBytes += VolumeStatistics.ClassSize
            End If

            Return NumBytes
        End Get
    End Property


    Public Function Clone() As MFTVolStats
        ' MemberwiseClone would leave both objects pointing at the same MFTRootStats, so that
        ' reference is replaced below with its own clone.
        Dim result As MFTVolStats = CType(Me.MemberwiseClone, MFTVolStats)
        With result
            If VolumeStatistics IsNot Nothing Then
                .VolumeStatistics = VolumeStatistics.Clone()
            End If
        End With
        Return result
    End Function

End Class
