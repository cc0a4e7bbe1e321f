' Holds one root path's identity, scan, journal, transfer and database counters as a serializable
' data contract, with each stored value exposed through a plain get/set property. Clone makes a
' copy for handing out: it shallow-copies every field, leaves the active folder scans off the copy
' and rebuilds the queued-actions dictionary from a clone of each entry. ToString and ClassSize
' both walk the same two collections and call each queued entry's own ToString and ClassSize, so
' those entries must provide both. MFTRuleSetGroupStatus embeds one instance as its statistics and
' uses Clone, ToString and ClassSize from here.
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.Text
Imports SPIEnumLib
''' <summary>
''' Only members marked DataMember are serialized, so JournalItemsSkippedDisplay and ClassSize never
''' travel. The Order values fix element order in the serialized output, and renumbering them
''' changes the layout that a peer using the same contract reads.
''' </summary>
<DataContract()> _
Public Class MFTRootStats
    ''' <summary>
    ''' Leaves both dictionaries as Nothing, so a caller must assign ActiveFolderScans or
    ''' ActionsQueued before adding entries to them.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Each value is a separate bit so states combine. For example, IsActive Or OnSchedule gives 6,
    ''' so test a state with And rather than equality. None (0) means no bit is set.
    ''' </summary>
    <Flags()> _
    Public Enum MFTRootStats_Flags As Integer
        None = 0
        IsDisabled = 1
        IsActive = 2
        OnSchedule = 4
        RootBlockFileActions = 8
        RuleSetBlockFileActions = 16
        RuleSetDisabled = 32
        IsArchiveRoot = 64
        IsBackupRoot = 128
    End Enum

    '1
    Private _VolumeId As Integer
    <DataMember(Order:=1)> _
    Public Property VolumeId() As Integer
        Get
            Return _VolumeId
        End Get
        Set(value As Integer)
            _VolumeId = value
        End Set
    End Property

    '2
    Private _RootPathId As Guid
    <DataMember(Order:=2)> _
    Public Property RootPathId() As Guid
        Get
            Return _RootPathId
        End Get
        Set
            _RootPathId = Value
        End Set
    End Property

    '3
    Private _RuleSetId As Guid
    <DataMember(Order:=3)> _
    Public Property RuleSetId() As Guid
        Get
            Return _RuleSetId
        End Get
        Set
            _RuleSetId = Value
        End Set
    End Property

    '4
    Private _RootPathFileId As Long
    <DataMember(Order:=4)> _
    Public Property RootPathFileId() As Long
        Get
            Return _RootPathFileId
        End Get
        Set
            _RootPathFileId = Value
        End Set
    End Property

    '5
    Private _AgentName As String
    <DataMember(Order:=5)> _
    Public Property AgentName() As String
        Get
            Return _AgentName
        End Get
        Set
            _AgentName = Value
        End Set
    End Property

    '6
    Private _ServerName As String
    <DataMember(Order:=6)> _
    Public Property ServerName() As String
        Get
            Return _ServerName
        End Get
        Set
            _ServerName = Value
        End Set
    End Property

    '7
    Private _RootPath As String
    <DataMember(Order:=7)> _
    Public Property RootPath() As String
        Get
            Return _RootPath
        End Get
        Set
            _RootPath = Value
        End Set
    End Property

    '8
    Private _RuleSetName As String
    <DataMember(Order:=8)>
    Public Property RuleSetName() As String
        Get
            Return _RuleSetName
        End Get
        Set
            _RuleSetName = Value
        End Set
    End Property

    '9
    Private _ItemsScanned As Long
    <DataMember(Order:=9)>
    Public Property ItemsScanned() As Long
        Get
            Return _ItemsScanned
        End Get
        Set
            _ItemsScanned = Value
        End Set
    End Property

    '10
    Private _ItemsAdded As Long
    <DataMember(Order:=10)>
    Public Property ItemsAdded() As Long
        Get
            Return _ItemsAdded
        End Get
        Set
            _ItemsAdded = Value
        End Set
    End Property

    '11
    Private _ItemsReplaced As Long
    <DataMember(Order:=11)>
    Public Property ItemsReplaced() As Long
        Get
            Return _ItemsReplaced
        End Get
        Set
            _ItemsReplaced = Value
        End Set
    End Property

    '12
    Private _ItemsDeleted As Long
    <DataMember(Order:=12)> _
    Public Property ItemsDeleted() As Long
        Get
            Return _ItemsDeleted
        End Get
        Set
            _ItemsDeleted = Value
        End Set
    End Property

    '13
    Private _ItemsAltered As Long
    <DataMember(Order:=13)> _
    Public Property ItemsAltered() As Long
        Get
            Return _ItemsAltered
        End Get
        Set
            _ItemsAltered = Value
        End Set
    End Property

    '14
    Private _NumStateCompares As Long
    <DataMember(Order:=14)> _
    Public Property NumStateCompares() As Long
        Get
            Return _NumStateCompares
        End Get
        Set
            _NumStateCompares = Value
        End Set
    End Property

    '15
    Private _NumFileStateFolderScans As Long
    <DataMember(Order:=15)>
    Public Property NumFileStateFolderScans() As Long
        Get
            Return _NumFileStateFolderScans
        End Get
        Set
            _NumFileStateFolderScans = Value
        End Set
    End Property

    '16
    Private _NumFolderScans As Long
    <DataMember(Order:=16)>
    Public Property NumFolderScans() As Long
        Get
            Return _NumFolderScans
        End Get
        Set
            _NumFolderScans = Value
        End Set
    End Property

    '17
    Private _QueuedFolderScans As Integer
    <DataMember(Order:=17)> _
    Public Property QueuedFolderScans() As Integer
        Get
            Return _QueuedFolderScans
        End Get
        Set
            _QueuedFolderScans = Value
        End Set
    End Property


    '18
    Private _NumActiveActions As Integer
    <DataMember(Order:=18)>
    Public Property NumActiveActions() As Integer
        Get
            Return _NumActiveActions
        End Get
        Set
            _NumActiveActions = Value
        End Set
    End Property

    '19
    Private _CompletedSourceBytes As Long
    <DataMember(Order:=19)>
    Public Property CompletedSourceBytes() As Long
        Get
            Return _CompletedSourceBytes
        End Get
        Set
            _CompletedSourceBytes = Value
        End Set
    End Property

    '20
    Private _CompletedDestBytes As Long
    <DataMember(Order:=20)>
    Public Property CompletedDestBytes() As Long
        Get
            Return _CompletedDestBytes
        End Get
        Set
            _CompletedDestBytes = Value
        End Set
    End Property


    '21
    Private _BytesTransmitted As Long
    <DataMember(Order:=21)>
    Public Property BytesTransmitted() As Long
        Get
            Return _BytesTransmitted
        End Get
        Set
            _BytesTransmitted = Value
        End Set
    End Property

    '22 When the agent is running the Active file scans may have several folders active at once.  Each scan can transition from queued,to running, to complete

    Private _ActiveFolderScans As Dictionary(Of String, MFTEnums.QueuedFolderScan_Flags)
    ''' <summary>
    ''' Stays Nothing until assigned. Clone always sets it to Nothing in the copy, and ToString and
    ''' ClassSize skip it while it is Nothing.
    ''' </summary>
    <DataMember(Order:=22)>
    Public Property ActiveFolderScans() As Dictionary(Of String, MFTEnums.QueuedFolderScan_Flags)
        Get
            Return _ActiveFolderScans
        End Get
        Set(value As Dictionary(Of String, MFTEnums.QueuedFolderScan_Flags))
            _ActiveFolderScans = value
        End Set
    End Property


    '23

    Private _Flags As MFTRootStats_Flags
    ''' <summary>
    ''' Holds any combination of MFTRootStats_Flags bits. Because the enum is marked Flags, ToString
    ''' prints a combined value by its names, so 6 shows as "IsActive, OnSchedule".
    ''' </summary>
    <DataMember(Order:=23)>
    Public Property Flags() As MFTRootStats_Flags
        Get
            Return _Flags
        End Get
        Set
            _Flags = Value
        End Set
    End Property

    '24
    Private _NextScheduleTime As Date
    <DataMember(Order:=24)>
    Public Property NextScheduleTime() As Date
        Get
            Return _NextScheduleTime
        End Get
        Set
            ' SpecifyKind keeps the same ticks but clears any Utc or Local marker. The stored time
            ' is therefore read as neither, whatever kind the caller passed in.
            _NextScheduleTime = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    '25
    Private _JournalItemsProcessed As Long
    <DataMember(Order:=25)>
    Public Property JournalItemsProcessed() As Long
        Get
            Return _JournalItemsProcessed
        End Get
        Set
            _JournalItemsProcessed = Value
        End Set
    End Property

    '26
    Private _JournalItemsSkipped As Long
    <DataMember(Order:=26)>
    Public Property JournalItemsSkipped() As Long
        Get
            Return _JournalItemsSkipped
        End Get
        Set
            _JournalItemsSkipped = Value
        End Set
    End Property

    ''' <summary>
    ''' This value is computed for display and is not a data member. With a comma group separator,
    ''' 12345 skipped items read "12,345 Journal Items Skipped".
    ''' </summary>
    Public ReadOnly Property JournalItemsSkippedDisplay As String
        Get
            Return String.Format("{0:n0} Journal Items Skipped", JournalItemsSkipped)
        End Get
    End Property

    '27
    Private _ActionsQueued As Dictionary(Of Byte, MFTActionsQueued)
    ''' <summary>
    ''' Keyed by a Byte. Clone rebuilds the copy using each entry's Priority as the key, so the
    ''' copy's keys match the original's only where each key equals that entry's Priority.
    ''' </summary>
    <DataMember(Order:=27)>
    Public Property ActionsQueued() As Dictionary(Of Byte, MFTActionsQueued)
        Get
            Return _ActionsQueued
        End Get
        Set
            _ActionsQueued = Value
        End Set
    End Property


    '28
    Private _serverId As Integer
    <DataMember(Order:=28)>
    Public Property ServerId() As Integer
        Get
            Return _serverId
        End Get
        Set
            _serverId = Value
        End Set
    End Property

    '29
    Private _PermissionsGranted As SPIEnums.PermissionGrantedFlags
    <DataMember(Order:=29)>
    Public Property PermissionsGranted As SPIEnums.PermissionGrantedFlags
        Get
            Return _PermissionsGranted
        End Get
        Set(value As SPIEnums.PermissionGrantedFlags)
            _PermissionsGranted = value
        End Set
    End Property

    '30
    Private _UnresolvedAlerts As Integer
    <DataMember(Order:=30)> _
    Public Property UnresolvedAlerts As Integer
        Get
            Return _UnresolvedAlerts
        End Get
        Set(value As Integer)
            _UnresolvedAlerts = value
        End Set
    End Property

    '31
    Private _TotalFilesInDB As Long
    <DataMember(Order:=31)>
    Public Property TotalFilesInDB() As Long
        Get
            Return _TotalFilesInDB
        End Get
        Set
            _TotalFilesInDB = Value
        End Set
    End Property

    '32
    Private _TotalFoldersInDB As Long
    <DataMember(Order:=32)>
    Public Property TotalFoldersInDB() As Long
        Get
            Return _TotalFoldersInDB
        End Get
        Set
            _TotalFoldersInDB = Value
        End Set
    End Property

    '33
    Private _TotalItemInstancesInDB As Long
    <DataMember(Order:=33)>
    Public Property TotalItemInstancesInDB() As Long
        Get
            Return _TotalItemInstancesInDB
        End Get
        Set
            _TotalItemInstancesInDB = Value
        End Set
    End Property

    '34
    Private _RootPathStatus As SPIEnums.JobObjectStatus
    <DataMember(Order:=34)>
    Public Property RootPathStatus() As SPIEnums.JobObjectStatus
        Get
            Return _RootPathStatus
        End Get
        Set
            _RootPathStatus = Value
        End Set
    End Property

    '35
    Private _DataBytesCopied As Long
    <DataMember(Order:=35)>
    Public Property DataBytesCopied() As Long
        Get
            Return _DataBytesCopied
        End Get
        Set
            _DataBytesCopied = Value
        End Set
    End Property

    '36
    Private _DeltaLocalBytes As Long
    <DataMember(Order:=36)>
    Public Property DeltaLocalBytes() As Long
        Get
            Return _DeltaLocalBytes
        End Get
        Set
            _DeltaLocalBytes = Value
        End Set
    End Property


    ''' <summary>
    ''' Returns a copy whose counters, strings and IDs match this instance. In the copy,
    ''' ActiveFolderScans is always Nothing, and ActionsQueued holds cloned entries when the source
    ''' has any.
    ''' </summary>
    Public Function Clone() As MFTRootStats
        ' MemberwiseClone copies every field, which includes both dictionary references. Until
        ' those references are replaced below, the copy and the original share the same
        ' dictionaries.
        Dim rvalue As MFTRootStats = MemberwiseClone()
        With rvalue
            .ActiveFolderScans = Nothing
            ' If the source dictionary is Nothing or empty, this block is skipped. The copy then
            ' keeps the very reference that MemberwiseClone gave it.
            If Me.ActionsQueued IsNot Nothing AndAlso Me.ActionsQueued.Count > 0 Then
                .ActionsQueued = New Dictionary(Of Byte, MFTActionsQueued)
                For Each entry In Me.ActionsQueued.Values
                    ' Dictionary.Add throws if two entries report the same Priority. For example,
                    ' two entries with Priority 3 would make Clone fail instead of keeping both.
                    .ActionsQueued.Add(entry.Priority, entry.Clone)
                Next
            End If

        End With
        Return rvalue
    End Function

    Public Overrides Function ToString() As String
        ' Delegates with no indent, so the first line has no leading spaces and each continuation
        ' line starts with four spaces.
        Return ToString(0)
    End Function

    ''' <summary>
    ''' Builds a multi-line dump that groups related counters on each line. Indent pads the first
    ''' line, and continuation lines get four more spaces. With Indent 2, the first line starts with
    ''' 2 spaces and the others with 6. A zero or negative Indent gives no padding.
    ''' </summary>
    Public Overloads Function ToString(Indent As Integer) As String
        Dim prefix As String = ""
        If Indent > 0 Then
            prefix = New String(" "c, Indent)
        End If
        Dim sb As New StringBuilder(2048)
        sb.Append(prefix)
        sb.AppendFormat("MFTRootStats RuleSetName={0}", RuleSetName)
        sb.AppendFormat(", AgentName={0}", Me.AgentName)
        sb.AppendFormat(", ServerName={0}", Me.ServerName)
        sb.AppendFormat(", RootPath={0}", Me.RootPath)
        sb.AppendFormat(", RootPathStatus={0}", Me.RootPathStatus)
        sb.Append(Environment.NewLine)
        sb.Append(prefix & "    ")
        sb.AppendFormat("VolumeId={0:n0}", Me.VolumeId)
        sb.AppendFormat(", RootPathId={0}", Me.RootPathId)
        sb.AppendFormat(", ServerId={0:n0}", Me.ServerId)
        sb.AppendFormat(", RootPathFileId={0:n0}", Me.RootPathFileId)
        sb.AppendFormat(", RuleSetId={0}", Me.RuleSetId)
        sb.Append(Environment.NewLine)
        sb.Append(prefix & "    ")
        sb.AppendFormat("ItemsScanned={0:n0}", Me.ItemsScanned)
        sb.AppendFormat(", ItemsAdded={0:n0}", Me.ItemsAdded)
        sb.AppendFormat(", ItemsReplaced={0:n0}", Me.ItemsReplaced)
        sb.AppendFormat(", ItemsDeleted={0:n0}", Me.ItemsDeleted)
        sb.AppendFormat(", ItemsAltered={0:n0}", Me.ItemsAltered)
        sb.Append(Environment.NewLine)
        sb.Append(prefix & "    ")
        sb.AppendFormat("QueuedFolderScans={0:n0}", QueuedFolderScans)
        sb.AppendFormat(", NextScheduleTime={0:g}", NextScheduleTime)
        sb.AppendFormat(", UnresolvedAlerts={0:n0}", UnresolvedAlerts)
        sb.Append(Environment.NewLine)
        sb.Append(prefix & "    ")
        sb.AppendFormat("NumActiveActions={0:n0}", Me.NumActiveActions)
        sb.AppendFormat(", Flags={0}", Me.Flags)
        sb.AppendFormat(", JournalItemsProcessed={0:n0}", Me.JournalItemsProcessed)
        sb.AppendFormat(", JournalItemsSkipped={0:n0}", Me.JournalItemsSkipped)
        sb.Append(Environment.NewLine)
        sb.Append(prefix & "    ")
        sb.AppendFormat("CompletedDestBytes={0:n0}", Me.CompletedDestBytes)
        sb.AppendFormat(", CompletedSourceBytes={0:n0}", Me.CompletedSourceBytes)
        sb.AppendFormat(", BytesTransmitted={0:n0}", Me.BytesTransmitted)
        sb.AppendFormat(", DataBytesCopied={0:n0}", Me.DataBytesCopied)
        sb.AppendFormat(", DeltaLocalBytes={0:n0}", Me.DeltaLocalBytes)
        sb.Append(Environment.NewLine)
        sb.Append(prefix & "    ")
        sb.AppendFormat("TotalFilesInDB={0:n0}", Me.TotalFilesInDB)
        sb.AppendFormat(", TotalFoldersInDB={0:n0}", Me.TotalFoldersInDB)
        sb.AppendFormat(", TotalItemInstancesInDB={0:n0}", Me.TotalItemInstancesInDB)
        sb.Append(Environment.NewLine)
        sb.Append(prefix & "    ")
        sb.AppendFormat("NumStateCompares={0:n0}", Me.NumStateCompares)
        sb.AppendFormat(", NumFileStateFolderScans={0:n0}", Me.NumFileStateFolderScans)
        sb.AppendFormat(", NumFolderScans={0:n0}", Me.NumFolderScans)
        sb.AppendFormat(", ClassSize={0:n0}", Me.ClassSize)
        ' SerializedSize is added only when the connector's TraceSerializedSizes switch is on, so
        ' the output is cheaper when tracing is off.
        If MFTConnector.TraceSerializedSizes Then
            sb.AppendFormat(", SerializedSize={0:n0}", MFTConnector.SerializedSize(Me))
        End If
        ' The extra NewLine before the loop leaves a blank line between the counters and the
        ' folder scan list, and each scan then gets its own line.
        If Me.ActiveFolderScans IsNot Nothing Then
            sb.Append(Environment.NewLine)
            For Each entry In Me.ActiveFolderScans
                sb.Append(Environment.NewLine)
                sb.Append(prefix & "    ")
                sb.AppendFormat("ActiveFolderScan={0}, Reason={1}", entry.Key, entry.Value)
            Next
        End If
        If Me.ActionsQueued IsNot Nothing Then
            sb.Append(Environment.NewLine)
            For Each entry In Me.ActionsQueued.Values
                sb.Append(Environment.NewLine)
                ' Each queued entry prints itself four spaces deeper than this object. At Indent
                ' 0, an entry receives 4 and sits level with these continuation lines.
                sb.Append(entry.ToString(4 + Indent))
            Next
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Gives a rough in-memory size in bytes, built from a fixed base of 20 + 160 + 56 + 8 + 32 =
    ''' 276, plus string bytes and per-entry costs. ToString reports it next to the optional
    ''' serialized size.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            Dim rvalue As Integer = 20    'this class
            rvalue += 160

            rvalue += 56

            rvalue += 8  'object reference to Dictionary

            rvalue += 32
            Dim enc As New System.Text.UTF8Encoding
            ' Concatenating with & turns Nothing into an empty string, so unset names add no
            ' bytes. For example, AgentName "A1", ServerName "S", RootPath "C:\x" and RuleSetName
            ' Nothing give 7 UTF-8 bytes, so this adds 15 and the running total is 291.
            rvalue += 8 + enc.GetByteCount(Me.AgentName & Me.ServerName & Me.RootPath & Me.RuleSetName & "")


            If Me.ActiveFolderScans IsNot Nothing Then
                For Each entry In Me.ActiveFolderScans
                    rvalue += 12
                    ' Each folder scan adds 12 + 2 plus the UTF-8 length of its key. A key of
                    ' "D:\data" therefore adds 21.
                    rvalue += 2 + enc.GetByteCount(entry.Key & "")
                Next
            End If
            If Me.ActionsQueued IsNot Nothing Then
                For Each entry In Me.ActionsQueued.Values
                    ' Each queued entry reports its own size, so the total grows with the entry
                    ' count and whatever each entry holds.
                    rvalue += entry.ClassSize
                Next
            End If
            Return rvalue
        End Get
    End Property
End Class
