Imports System.Runtime.Serialization
Imports System.Text
Imports SPICommonLib4.SPICommon
Imports SPIEnumLib.MFTEnums

''' <summary>
''' Instances of this class represent alerts that the module has to deal with.
''' 
''' It merges the concepts of the original alerts, resource constraint locks, and notices about USN config
''' changes.
''' 
''' When a resource constraint prevents the module from doing its work, instances are created and these
''' instances are persisted in the AlertsData service.  They are removed when the constraint is relieved 
''' (ie, the volume comes online or whatever it was).
'''
''' </summary>
<DataContract>
Public Class MFTAlert

    'Item flags
    ''' <summary>
    ''' Supplied by MFTConnector when the alert is saved in the AlertsData service to identify it.
    ''' It's a key value for the AlertsDataservice.
    ''' </summary>
    <DataMember(Order:=1)> Public Property AlertId As Guid

    ''' <summary>
    ''' Supplied by MFTConector when the alert is created.  It is the SourceVolumeId that was
    ''' included in the initial work assignment.
    ''' </summary>
    <DataMember(Order:=2)> Public Property SourceVolumeId As Int32
    ''' <summary>
    ''' Supplied by MFTConector when the alert is created.  It is the FileId that was
    ''' included in the initial work assignment.
    ''' </summary>
    <DataMember(Order:=3)> Public Property SourceFileId As Int64
    ''' <summary>
    ''' Supplied by MFTConector when the alert is created.  It is the InstanceId that was
    ''' included in the initial work assignment.
    ''' </summary>
    <DataMember(Order:=4)> Public Property SourceInstanceId As Int64

    ''' <summary>
    ''' Supplied by MFTConector when the alert is created.  It is the DestVolumeId that was
    ''' included in the initial work assignment.
    ''' </summary>
    <DataMember(Order:=5)> Public Property DestVolumeId As Int32
    ''' <summary>
    ''' Supplied by MFTConector when the alert is created.  It is the FileId that was
    ''' included in the initial work assignment.
    ''' </summary>
    <DataMember(Order:=6)> Public Property DestFileId As Int64
    ''' <summary>
    ''' Supplied by MFTConector when the alert is created.  It is the InstanceId that was
    ''' included in the initial work assignment.
    ''' </summary>
    <DataMember(Order:=7)> Public Property DestInstanceId As Int64

    ''' <summary>
    ''' Order fixes the element sequence that DataContractSerializer writes and expects on read, so
    ''' renumbering an existing member breaks data already serialized. New members take higher
    ''' numbers.
    ''' </summary>
    <DataMember(Order:=8)> Public Property Flags As Alert_Flags
    <DataMember(Order:=9)> Public Property IsResolved As Boolean

    ''' <summary>
    ''' Supplied by MFTConnector when the alert is created
    ''' </summary>
    <DataMember(Order:=10)> Public Property EventTime As Date
        Set(value As Date)
            ' Only the Kind is reset. The ticks are kept as given, so a Local or Utc value is
            ' stored without conversion and serializes with no offset.
            _EventTime = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
        Get
            Return _EventTime
        End Get
    End Property
    Dim _EventTime As Date

    'Item inputs
    ''' <summary>
    ''' This is set by whoever "resolves" the alert
    ''' </summary>
    <DataMember(Order:=11)> Public Property ResolvedByUser As String
    <DataMember(Order:=12)> Public Property LastAction As Byte
    <DataMember(Order:=13)> Public Property EventSeverity As EventSeverity
    <DataMember(Order:=14)> Public Property EventCategory As EventCategory


    <DataMember(Order:=15)> Public Property AlertType As AlertFilter_FilterTypes
    <DataMember(Order:=16)> Public Property LastError As Int32

    <DataMember(Order:=17)> Public Property Message As String

    <DataMember(Order:=18)> Public Property RuleSetId As Guid

    'Pathname 
    '  NOTE RootServer Name not currently located in the RcRootPath.dat file.
    '  For local volumes it should be the same as the sever name below.
    <DataMember(Order:=19)> Public Property SourceServerName As String
    <DataMember(Order:=20)> Public Property DestServerName As String

    <DataMember(Order:=21)> Public Property SourceRoot As String
    <DataMember(Order:=22)> Public Property DestRoot As String

    <DataMember(Order:=23)> Public Property SubfolderPath As String

    ''' <summary>
    ''' Multi-line dump for tracing. The n0 format uses the current culture's group separator. 2048
    ''' is only the starting capacity, and the builder grows past it.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim msg As New StringBuilder(2048)
        msg.AppendFormat("MFTAlert AlertId={0}", AlertId)
        msg.AppendFormat(", SourceVolumeId={0:n0}", SourceVolumeId)
        msg.AppendFormat(", SourceFileId={0:n0}", SourceFileId)
        msg.AppendFormat(", SourceInstanceId={0:n0}", SourceInstanceId)

        msg.Append(Environment.NewLine) : msg.Append("    ")
        msg.AppendFormat("DestVolumeId={0:n0}", DestVolumeId)
        msg.AppendFormat(", DestFileId={0:n0}", DestFileId)
        msg.AppendFormat(", DestInstanceId={0:n0}", DestInstanceId)

        msg.Append(Environment.NewLine) : msg.Append("    ")
        msg.AppendFormat("RuleSetId={0}", RuleSetId)
        msg.AppendFormat(", LastAction={0}", LastAction)
        msg.AppendFormat(", ClassSize={0:n0}", ClassSize)
        ' The measured serialized size is added only when the trace switch is on. The ClassSize
        ' estimate is always shown.
        If MFTConnector.TraceSerializedSizes Then
            msg.AppendFormat(", SerializedSize={0:n0}", MFTConnector.SerializedSize(Me))
        End If

        ' Len gives 0 for Nothing, so a null or empty server name skips the whole line, SourceRoot
        ' included.
        If Len(SourceServerName) > 0 Then
            msg.Append(Environment.NewLine) : msg.Append("    ")
            msg.AppendFormat("SourceServerName={0}", SourceServerName)
            msg.AppendFormat(", SourceRoot={0}", SourceRoot)
        End If
        ' SubfolderPath is printed only here, so it is left out whenever DestServerName is empty.
        If Len(DestServerName) > 0 Then
            msg.Append(Environment.NewLine) : msg.Append("    ")
            msg.AppendFormat("DestServerName={0}", DestServerName)
            msg.AppendFormat(", DestRoot={0}", DestRoot)
            msg.AppendFormat(", SubfolderPath={0}", SubfolderPath)
        End If

        msg.Append(Environment.NewLine) : msg.Append("    ")
        msg.AppendFormat("IsResolved={0}", IsResolved)
        msg.AppendFormat(", Flags={0}", Flags)
        ' ToLocalTime treats an Unspecified value as UTC, so this shows the right local time only
        ' when EventTime was set from a UTC value.
        msg.AppendFormat(", EventTime.ToLocalTime={0}", EventTime.ToLocalTime)
        msg.AppendFormat(", ResolvedByUser={0}", ResolvedByUser)

        msg.Append(Environment.NewLine) : msg.Append("    ")
        msg.AppendFormat("EventSeverity={0}", EventSeverity)
        msg.AppendFormat(", EventCategory={0}", EventCategory)
        msg.AppendFormat(", AlertType={0}", AlertType)
        msg.AppendFormat(", LastError={0}", LastError)
        msg.Append(Environment.NewLine) : msg.Append("    ")
        msg.AppendFormat("Message={0}", Message)
        Return msg.ToString
    End Function

    ''' <summary>
    ''' Rough memory estimate, not a measurement. The constants are fixed and do not follow the
    ''' property list, so adding or removing a member needs a matching change here. With all strings
    ''' empty it is 48+24+4+48+8+32+14 = 178.
    ''' </summary>
    Public ReadOnly Property ClassSize As Int32
        Get
            Dim size As Int32 = 48 '....class header, reference and fixed length fields
            size += 6 * 4 '....six Int32 fields
            size += 1 * 4 '....Instance id reference.
            size += 3 * 16 '....GUIDs.
            size += 1 * 8 '....IsResolved and LastAction
            size += 8 * 4 '....8 properties

            Dim utf8enc As New System.Text.UTF8Encoding
            ' VB concatenation treats Nothing as an empty string, and the trailing "" keeps the
            ' result non-null, so GetByteCount never gets Nothing. Counts are UTF-8 bytes: a
            ' 12-character ASCII Message adds 12, while non-ASCII text takes 2 to 4 bytes per
            ' character.
            size += 14 + utf8enc.GetByteCount(ResolvedByUser + Message + SourceServerName + SourceRoot + DestServerName + DestRoot + SubfolderPath + "")
            Return size
        End Get
    End Property
End Class
