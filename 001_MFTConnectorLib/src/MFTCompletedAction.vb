' Records one finished file action: where it went from and to, how many bytes moved, when and how
' it completed, and its group and exec ids. DataMember orders fix the serialization sequence,
' running 1 to 23 and then 40 to 42. ToString builds an indented, multi-line trace text that
' includes the serialized size only when MFTConnector.TraceSerializedSizes is set. ClassSize gives
' a rough memory estimate from fixed counts plus the UTF-8 length of the string fields.
Imports SPICommonLib4.SPICommon
Imports SPIEnumLib.MFTEnums
Imports System.Text
Imports System.Runtime.Serialization

<DataContract>
Public Class MFTCompletedAction
    <DataMember(Order:=1)> Public Property SourceRootPathId As Guid '....1st unique key part 
    <DataMember(Order:=2)> Public Property DestRootPathId As Guid
    <DataMember(Order:=3)> Public Property SourceVolumeId As Int32
    <DataMember(Order:=4)> Public Property DestVolumeId As Int32
    <DataMember(Order:=5)> Public Property SourceFileId As Int64
    <DataMember(Order:=6)> Public Property DestFileId As Int64
    <DataMember(Order:=7)> Public Property DestPath As String
    'Actual Data Transmitted
    <DataMember(Order:=8)> Public Property CompletedActionFlags As CompletedActions_Flags
    <DataMember(Order:=9)> Public Property BytesTransmitted As Int64
    <DataMember(Order:=10)> Public Property LogicalBytesCopied As Int64
    <DataMember(Order:=11)> Public Property DataBytesCopied As Int64
    <DataMember(Order:=12)> Public Property CompletionTime As Date
        Set(value As Date)
            ' SpecifyKind only relabels the value as Unspecified and leaves the ticks unchanged,
            ' so a Utc or Local kind from the caller is dropped rather than converted.
            _CompletionTime = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
        Get
            Return _CompletionTime
        End Get
    End Property
    ''' <summary>
    ''' Backing field for CompletionTime; it is written only through the setter, so its kind is
    ''' always Unspecified.
    ''' </summary>
    Dim _CompletionTime As Date

    <DataMember(Order:=13)> Public Property LastAction As QueuedAction_ActionCodes
    <DataMember(Order:=14)> Public Property EventSeverity As EventSeverity
    <DataMember(Order:=15)> Public Property EventCategory As EventCategory

    ''' <summary>
    ''' Holds seconds, as ToString shows by passing it to TimeSpan.FromSeconds.
    ''' </summary>
    <DataMember(Order:=16)> Public Property Duration As Double
    <DataMember(Order:=17)> Public Property Message As String
    '....... UDC parameters
    <DataMember(Order:=18)> Public Property AlertId As Guid
    '.......... Unique entry
    <DataMember(Order:=19)> Public Property RecordNumber As Int32
    <DataMember(Order:=20)> Public Property RuleSetId As Guid
    <DataMember(Order:=21)> Public Property SourceParentFolderId As Int64
    <DataMember(Order:=22)> Public Property DestParentFolderId As Int64
    <DataMember(Order:=23)> Public Property SourcePath As String
    ''' <summary>
    ''' Recovery and replication group id
    ''' </summary>
    <DataMember(Order:=40)> Public Property GroupId As Guid

    ''' <summary>
    ''' ExecId of GroupId.
    ''' </summary>
    <DataMember(Order:=41)> Public Property ExecId As Int64

    <DataMember(Order:=42)> Public Property DeltaLocalBytes As Int64

    Public Overrides Function ToString() As String
        Dim msg As New StringBuilder(2048)

        msg.AppendFormat("MFTCompletedAction SourceRootPathId={0}", SourceRootPathId)
        msg.AppendFormat(", SourceVolumeId={0:n0}", SourceVolumeId)
        msg.AppendFormat(", SourceParentFolderId={0:n0}", SourceParentFolderId)
        msg.AppendFormat(", SourceFileId={0:n0}", SourceFileId)
        msg.AppendFormat(", RecordNumber={0:n0}", RecordNumber)
        msg.AppendFormat(", AlertId={0}", AlertId)

        msg.Append(Environment.NewLine) : msg.Append("    ")
        msg.AppendFormat("DestRootPathId={0}", DestRootPathId)
        msg.AppendFormat(", DestVolumeId={0:n0}", DestVolumeId)
        msg.AppendFormat(", DestParentFolderId={0:n0}", DestParentFolderId)
        msg.AppendFormat(", DestFileId={0:n0}", DestFileId)
        ' The x format writes the enum's numeric value in hexadecimal rather than its member
        ' names, so combined flags appear as one number after the 0x prefix.
        msg.AppendFormat(", CompletedActionFlags=0x{0:x}", CompletedActionFlags)

        msg.Append(Environment.NewLine) : msg.Append("    ")
        msg.AppendFormat("GroupId={0}", GroupId)
        msg.AppendFormat(", ExecId={0:n0}", ExecId)
        msg.AppendFormat(", DeltaLocalBytes={0:n0}", DeltaLocalBytes)


        msg.Append(Environment.NewLine) : msg.Append("    ")
        msg.AppendFormat("DestPath={0}", DestPath)
        msg.AppendFormat(", RuleSetId={0}", RuleSetId)
        msg.AppendFormat(", ClassSize={0:n0}", ClassSize)
        ' Serialized size is appended only while the connector's trace switch is on.
        If MFTConnector.TraceSerializedSizes Then
            msg.AppendFormat(", SerializedSize={0:n0}", MFTConnector.SerializedSize(Me))
        End If

        ' Len returns 0 for Nothing as well as for an empty string, so a missing SourcePath adds
        ' nothing to the DestPath line.
        If Len(SourcePath) > 0 Then
            msg.AppendFormat(", SourcePath={0}", SourcePath)
        End If

        msg.Append(Environment.NewLine) : msg.Append("    ")
        msg.AppendFormat("BytesTransmitted={0:n0}", BytesTransmitted)
        msg.AppendFormat(", LogicalBytesCopied={0:n0}", LogicalBytesCopied)
        msg.AppendFormat(", DataBytesCopied={0:n0}", DataBytesCopied)

        msg.Append(Environment.NewLine) : msg.Append("    ")
        msg.AppendFormat("LastAction={0}", LastAction)
        msg.AppendFormat(", EventSeverity={0}", EventSeverity)
        msg.AppendFormat(", EventCategory={0}", EventCategory)
        msg.AppendFormat(", Duration={0}", TimeSpan.FromSeconds(Duration))
        ' Since the stored kind is always Unspecified, ToLocalTime treats the value as UTC and
        ' shifts it into the machine's local zone.
        msg.AppendFormat(", CompletionTime.ToLocalTime={0}", CompletionTime.ToLocalTime)

        msg.Append(Environment.NewLine) : msg.Append("    ")
        msg.AppendFormat("Message={0}", Message)

        Return msg.ToString
    End Function

    Public ReadOnly Property ClassSize As Int32
        Get
            ' The fixed terms add up to 20 + 24 + 64 + 8 + 96 = 212 bytes before any string data
            ' is counted.
            Dim size As Int32 = 20 '....class header, reference and fixed length fields
            size += 6 * 4 '....six Int32 fields
            size += 8 * 8 '....Ttl Int64 fields
            size += 1 * 8 '....Duration
            size += 6 * 16 '....GUIDs.
            Dim utf8enc As New System.Text.UTF8Encoding
            ' The trailing "" keeps the concatenation a String even when all three fields are
            ' Nothing. For example, DestPath "C:\a" with the other two Nothing gives 212 + 6 + 4 =
            ' 222.
            size += 6 + utf8enc.GetByteCount(DestPath + SourcePath + Message + "")
            Return size
        End Get
    End Property
End Class
