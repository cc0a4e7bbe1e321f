' Defines four data-contract status records (rule set, server, service and subfolder) whose
' members serialize in the order given by their DataMember Order values. The rule set, server and
' subfolder records estimate their own size in ClassSize. The estimate is a fixed byte constant
' plus the UTF-8 byte count of their strings plus the ClassSize of one nested statistics or queue
' object. ToString on those three builds a multi-line trace that shows that estimate, and the
' measured serialized size from MFTConnector only when its TraceSerializedSizes switch is on.
' Clone shallow-copies the record, then gives the copy its own clone of the nested object so the
' two records do not share it.
Imports SPIEnumLib
Imports SPICommonLib4
Imports System.Runtime.Serialization
Imports System.Text

''' <summary>
''' Status of one rule set. The Order numbers have gaps (7 and 14 to 19 are unused), which data
''' contract serialization allows because it only sorts members by them.
''' </summary>
<DataContract()> Public Class MFTRuleSetStatus
    <DataMember(Order:=1)> Public Property RuleSetId As Guid
    <DataMember(Order:=2)> Public Property RuleSetName As String
    <DataMember(Order:=3)> Public Property RuleSetFlags As MFTEnums.RuleSet_Flags

    <DataMember(Order:=4)> Public Property RuleSetStatistics As MFTRootStats

    <DataMember(Order:=5)> Public Property IsEnabled As Boolean
    <DataMember(Order:=6)> Public Property PermissionsGranted As SPIEnums.PermissionGrantedFlags

    <DataMember(Order:=8)> Public Property ResolvedAlerts As Integer

    <DataMember(Order:=9)> Public Property NumQueuedStateScans As Integer
    <DataMember(Order:=10)> Public Property NumDelayedStateScans As Integer

    <DataMember(Order:=11)> Public Property RuleSetStatus As SPIEnums.JobObjectStatus
    <DataMember(Order:=12)> Public Property DesktopFolderName As String
    <DataMember(Order:=13)> Public Property DesktopFolderId As Guid

    <DataMember(Order:=20)> Public Property LastStartTime As DateTime
        Get
            Return _LastStartTime
        End Get
        Set(value As DateTime)
            ' SpecifyKind keeps the ticks and only resets Kind, so a Utc or Local value is stored
            ' unconverted and loses its zone marker.
            _LastStartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Private _LastStartTime As DateTime

    <DataMember(Order:=21)> Public Property LastStopTime As DateTime
        Get
            Return _LastStopTime
        End Get
        Set(value As DateTime)
            _LastStopTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Private _LastStopTime As DateTime

    <DataMember(Order:=22)> Public Property NextScheduledRunTime As DateTime
        Get
            Return _NextScheduledRunTime
        End Get
        Set(value As DateTime)
            _NextScheduledRunTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Private _NextScheduledRunTime As DateTime

    <DataMember(Order:=23)> Public Property JobType As SPIEnums.SyncObjectTypes

    ''' <summary>
    ''' Fixed part is 24 + 4 + 32 + 24 + 32 = 116 bytes, then 4 plus the UTF-8 bytes of both names.
    ''' For example, RuleSetName "Docs" with no DesktopFolderName gives 116 + 4 + 4 = 124, plus the
    ''' statistics' own ClassSize when present. This is an estimate, not the measured serialized
    ''' length.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            Dim cBaseSize As Integer
            ' 3 Guids, 3 dates
            cBaseSize = 24
            ' 4 longs, 2 bools  32 bytes
            cBaseSize += 4
            cBaseSize += 32

            cBaseSize += 24

            ' End of fixed size fields
            cBaseSize += 32

            Dim cutf8 As New System.Text.UTF8Encoding()

            ' Now for the variable length fields
            cBaseSize += 4 + cutf8.GetByteCount(Me.RuleSetName & Me.DesktopFolderName & "")

            If Me.RuleSetStatistics IsNot Nothing Then
                cBaseSize += Me.RuleSetStatistics.ClassSize
            End If

            Return cBaseSize
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim SB As New StringBuilder(2048)

        SB.AppendFormat("MFTRuleSetStatus RuleSetName={0}", RuleSetName)
        SB.AppendFormat(", JobType={0}", JobType)
        SB.AppendFormat(", RuleSetStatus={0}", Me.RuleSetStatus)
        SB.AppendFormat(", RuleSetId={0}", Me.RuleSetId)

        SB.Append(Environment.NewLine & "    ")
        SB.AppendFormat("DesktopFolderName={0}", Me.DesktopFolderName)
        SB.AppendFormat(", DesktopFolderId={0}", Me.DesktopFolderId)
        SB.AppendFormat(", ClassSize={0:n0}", Me.ClassSize)
        ' The serialized size is measured only when the trace switch is on, so normal traces skip
        ' that work.
        If MFTConnector.TraceSerializedSizes Then SB.AppendFormat(", SerializedSize={0:n0}", MFTConnector.SerializedSize(Me))

        SB.Append(Environment.NewLine & "    ")
        SB.AppendFormat("IsEnabled={0}", Me.IsEnabled)
        SB.AppendFormat(", RuleSetFlags={0}", Me.RuleSetFlags)
        SB.AppendFormat(", ResolvedAlerts={0:n0}", Me.ResolvedAlerts)
        SB.AppendFormat(", PermissionsGranted={0}", Me.PermissionsGranted)

        SB.Append(Environment.NewLine & "    ")
        ' ToLocalTime treats a value of Kind Unspecified as UTC, so the stored times are shown
        ' shifted by the local offset.
        SB.AppendFormat("LastStartTime.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", Me.LastStartTime.ToLocalTime)
        SB.AppendFormat(", LastStopTime.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", Me.LastStopTime.ToLocalTime)
        SB.AppendFormat(", NextScheduledRunTime.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", Me.NextScheduledRunTime.ToLocalTime)

        SB.Append(Environment.NewLine & "    ")
        SB.AppendFormat("NumQueuedStateScans={0:n0}", Me.NumQueuedStateScans)
        SB.AppendFormat(", NumDelayedStateScans={0:n0}", Me.NumDelayedStateScans)

        ' The statistics block is optional; without it the trace ends after the scan counts.
        If Me.RuleSetStatistics IsNot Nothing Then
            SB.Append(Environment.NewLine & "    ")
            SB.Append("RuleSetStatistics: ")
            SB.Append(Me.RuleSetStatistics.ToString(4))
        End If

        Return SB.ToString()
    End Function

    Public Function Clone() As MFTRuleSetStatus
        ' MemberwiseClone copies every field, including the date backing fields and string
        ' references. Strings cannot be changed in place, so only RuleSetStatistics needs its own
        ' copy.
        Dim cClone As MFTRuleSetStatus = CType(MemberwiseClone(), MFTRuleSetStatus)
        With cClone
            If Me.RuleSetStatistics IsNot Nothing Then .RuleSetStatistics = Me.RuleSetStatistics.Clone()
        End With
        Return cClone
    End Function
End Class


''' <summary>
''' Status of one server, with optional statistics and two separate flag values.
''' </summary>
<DataContract()> Public Class MFTServerStatus

    ''' <summary>
    ''' Bit flags that combine with Or, such as Online Or ServerEnabled = &amp;H3.
    ''' </summary>
    <Flags()> Public Enum MFTServerStatus_Flags
        None                = &H0
        Online              = &H1
        ServerEnabled       = &H2
        ServerBlockFileActions = &H4
        HasRootPaths        = &H8
    End Enum

    <DataMember(Order:=1)> Public Property AgentName As String
    <DataMember(Order:=2)> Public Property ServerName As String
    ''' <summary>
    ''' Kept as a plain Integer on the wire and cast to MFTEnums.Server_Flags only when ToString
    ''' formats it. This is independent of Flags below.
    ''' </summary>
    <DataMember(Order:=3)> Public Property ServerFlags As Integer
    <DataMember(Order:=4)> Public Property Flags As MFTServerStatus_Flags
    <DataMember(Order:=5)> Public Property ServerId As Integer
    <DataMember(Order:=6)> Public Property ServerStatistics As MFTRootStats
    <DataMember(Order:=7)> Public Property ServerFolderId As Guid
    Public Overrides Function ToString() As String
        Dim SB As New StringBuilder(2048)

        SB.AppendFormat("MFTServerStatus ServerName={0}", Me.ServerName)
        SB.AppendFormat(", ServerId={0:n0}", Me.ServerId)
        SB.AppendFormat(", AgentName={0}", Me.AgentName)

        SB.Append(Environment.NewLine & "    ")
        SB.AppendFormat("ServerFolderId={0}", Me.ServerFolderId)
        SB.AppendFormat(", ClassSize={0:n0}", Me.ClassSize)
        If MFTConnector.TraceSerializedSizes Then SB.AppendFormat(", SerializedSize={0:n0}", MFTConnector.SerializedSize(Me))

        SB.Append(Environment.NewLine & "    ")
        SB.AppendFormat("ServerFlags={0}", CType(Me.ServerFlags, MFTEnums.Server_Flags))
        SB.AppendFormat(", Flags={0}", Me.Flags)

        If Me.ServerStatistics IsNot Nothing Then
            SB.Append(Environment.NewLine & "    ")
            SB.Append("ServerStatistics: ")
            SB.Append(Me.ServerStatistics.ToString(4))
        End If

        Return SB.ToString()
    End Function
    ''' <summary>
    ''' Fixed part is 12 + 32 + 8 + 16 = 68 bytes, then 4 plus the UTF-8 bytes of AgentName and
    ''' ServerName together. For example, "A1" and "SRV" give 68 + 4 + 5 = 77, plus
    ''' ServerStatistics.ClassSize when set.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            Dim cSize As Integer

            ' 1 Guid 4 longs and pointer
            cSize = 12

            ' 2 int64, 1 Guid = 32
            cSize += 32

            ' 1 integer 8 date = 8 bytes
            cSize += 8
            cSize += 16

            Dim cutf8 As New System.Text.UTF8Encoding()
            cSize += 4 + cutf8.GetByteCount(Me.AgentName & Me.ServerName & "")

            If Me.ServerStatistics IsNot Nothing Then
                cSize += Me.ServerStatistics.ClassSize
            End If

            Return cSize
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as MFTRuleSetStatus.Clone: a shallow copy with ServerStatistics replaced by its
    ''' own clone.
    ''' </summary>
    Public Function Clone() As MFTServerStatus
        Dim cClone As MFTServerStatus = CType(MemberwiseClone(), MFTServerStatus)
        With cClone
            If Me.ServerStatistics IsNot Nothing Then .ServerStatistics = Me.ServerStatistics.Clone()
        End With
        Return cClone
    End Function
End Class

''' <summary>
''' Status of the service itself: version, clock values, a message and flags. It has no ClassSize or
''' Clone.
''' </summary>
<DataContract()> Public Class MFTServiceStatus
    <Flags()> Public Enum MergeConfig_Options
        None = &H0
        PartialConfig = &H1
        StartConfig = &H2
    End Enum
    <Flags()> Public Enum Status_Flags
        None                    = &H0
        ClientMustUpgrade       = &H1
        ClientUpgradeRecommended = &H2
        NeedLicenseExchange     = &H4
    End Enum


    <DataMember(Order:=1)> Public Property ServiceVersionString As String
    <DataMember(Order:=2)> Public Property ServiceVersion As Integer
    <DataMember(Order:=3)> Public Property ServiceRelease As Integer

    ''' <summary>
    ''' Despite the name, the setter forces Kind to Unspecified like the other dates. ToString
    ''' prints it both raw and through ToLocalTime, which reads Unspecified as UTC.
    ''' </summary>
    <DataMember(Order:=4)> Public Property CurrentUTCTime As Date
        Get
            Return _CurrentUTCTime
        End Get
        Set(value As Date)
            _CurrentUTCTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Private _CurrentUTCTime As Date

    <DataMember(Order:=5)> Public Property DBDateZero As Date
        Get
            Return _DBDateZero
        End Get
        Set(value As Date)
            _DBDateZero = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Private _DBDateZero As Date

    ''' <summary>
    ''' Carried as given. Nothing in this class applies it to the dates.
    ''' </summary>
    <DataMember(Order:=6)> Public Property TimeZoneUtcOffset As Integer

    <DataMember(Order:=7)> Public Property ServiceStartTime As Date
        Get
            Return _ServiceStartTime
        End Get
        Set(value As Date)
            _ServiceStartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Private _ServiceStartTime As Date

    <DataMember(Order:=8)> Public Property StatusMessage As String
    <DataMember(Order:=9)> Public Property Flags As Status_Flags
    <DataMember(Order:=10)> Public Property JobRequestDelay As Integer

    Public Overrides Function ToString() As String
        Dim SB As New StringBuilder(1024)

        ' These dates use default formatting rather than the fixed yyyy-MM-dd HH:mm:ss pattern
        ' used in the other records.
        SB.AppendFormat("MFTServiceStatus ServiceVersionString={0}, ServiceVersion={1}, ServiceRelease={2}, ServiceStartTime.ToLocalTime={3}", _
                    Me.ServiceVersionString, Me.ServiceVersion, Me.ServiceRelease, Me.ServiceStartTime.ToLocalTime)

        SB.Append(Environment.NewLine)
        SB.AppendFormat("CurrentUTCTime={0}, .ToLocalTime={1}, DBDateZero={2}, TimeZoneUtcOffset={3}", _
                        Me.CurrentUTCTime, Me.CurrentUTCTime.ToLocalTime, Me.DBDateZero, Me.TimeZoneUtcOffset)


        SB.Append(Environment.NewLine)
        SB.AppendFormat("JobRequestDelay={0:n0}, Flags={1}", Me.JobRequestDelay, Me.Flags.ToString())

        ' Len returns 0 for Nothing as well as for "", so the message line is left out in both
        ' cases.
        If Len(Me.StatusMessage) > 0 Then
            SB.Append(Environment.NewLine)
            SB.Append("StatusMessage=")
            SB.Append(Me.StatusMessage)
        End If

        Return SB.ToString()
    End Function

    Public Sub New()
        ' All three dates go through their setters, so they start from the database's zero date with
        ' Kind Unspecified rather than DateTime.MinValue.
        CurrentUTCTime = SPICommon.DBDateZero
        DBDateZero = SPICommon.DBDateZero
        ServiceStartTime = SPICommon.DBDateZero
    End Sub
End Class

''' <summary>
''' Status of one subfolder within a rule set, with optional queued-action counts.
''' </summary>
<DataContract()> Public Class MFTSubfolderStatus
    <Flags()> Public Enum MFTSubfolderStatus_Flags
        None = &H0
        IsFolder = &H1
        InArchiveRoot = &H2
        InBackupRoot = &H4
        FileExists = &H8
    End Enum

    <DataMember(Order:=1)> Public Property RuleSetId As Guid
    <DataMember(Order:=2)> Public Property Subfolder As String
    ''' <summary>
    ''' Upper-cased copy of Subfolder, computed on first read and cached. It reflects Subfolder as
    ''' it was at that first read, so a later change to Subfolder is not picked up. Reading it while
    ''' Subfolder is Nothing throws. The cache is not a data member, so a deserialized record starts
    ''' with an empty cache and computes it when first read.
    ''' </summary>
    Public ReadOnly Property SubfolderUpper As String
        Get
            If _SubfolderUpper Is Nothing Then _SubfolderUpper = Me.Subfolder.ToUpperInvariant
            Return _SubfolderUpper
        End Get
    End Property
    Private _SubfolderUpper As String

    <DataMember(Order:=3)> Public Property Flags As MFTSubfolderStatus_Flags
    <DataMember(Order:=4)> Public Property RecordNumber As Integer
    <DataMember(Order:=5)> Public Property ActionsQueued As MFTActionsQueued
    <DataMember(Order:=6)> Public Property UnresolvedAlerts As Integer
    Public Overrides Function ToString() As String
        Dim SB As New StringBuilder(2048)

        SB.AppendFormat("MFTSubfolderStatus RuleSetId={0}", Me.RuleSetId)
        SB.AppendFormat(", Flags={0}", Me.Flags)
        SB.AppendFormat(", UnresolvedAlerts={0:n0}", Me.UnresolvedAlerts)

        SB.AppendFormat(", RecordNumber={0:n0}", Me.RecordNumber)
        SB.AppendFormat(", ClassSize={0:n0}", Me.ClassSize)
        If MFTConnector.TraceSerializedSizes Then SB.AppendFormat(", SerializedSize={0:n0}", MFTConnector.SerializedSize(Me))
        SB.Append(Environment.NewLine & "    ")
        SB.AppendFormat("Subfolder={0}", Me.Subfolder)

        If Me.ActionsQueued IsNot Nothing Then
            SB.Append(Environment.NewLine)
            SB.Append(Me.ActionsQueued.ToString(4))
        End If

        Return SB.ToString()
    End Function

    ''' <summary>
    ''' Fixed part is 12 + 16 + 16 = 44 bytes, then 2 plus the UTF-8 bytes of Subfolder. For
    ''' example, "C:\Data" (7 bytes) gives 44 + 2 + 7 = 53. Non-ASCII characters count more than one
    ''' byte each, so "é" adds 2.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            ' 1 integer, 2 bytes, 2 int64
            Dim cSize As Integer = 12

            cSize += 16
            cSize += 16

            Dim cutf8 As New System.Text.UTF8Encoding()
            cSize += 2 + cutf8.GetByteCount(Me.Subfolder & "")

            ' The queued-action counts add their own estimate only when present.
            If Me.ActionsQueued IsNot Nothing Then cSize += Me.ActionsQueued.ClassSize

            Return cSize
        End Get
    End Property
    ''' <summary>
    ''' The shallow copy also carries over the cached upper-case string, so the clone does not
    ''' recompute it.
    ''' </summary>
    Public Function Clone() As MFTSubfolderStatus
        Dim cClone As MFTSubfolderStatus = CType(MemberwiseClone(), MFTSubfolderStatus)
        With cClone
            ' ActionsQueued is the only member replaced, so changes to the clone's counts do not
            ' reach the original.
            If Me.ActionsQueued IsNot Nothing Then .ActionsQueued = Me.ActionsQueued.Clone()
        End With
        Return cClone
    End Function
End Class
