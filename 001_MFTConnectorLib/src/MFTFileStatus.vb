' Carries the state of one tracked file as a data contract: volume, folder, file and instance
' identifiers, size, name, subfolder path, dates, attributes, queued actions and alert counts. All
' four Date properties strip their DateTimeKind on every assignment, so stored times carry no UTC
' or local marker. ToString renders a multi-line indented trace ending with each queued action.
' ClassSize gives a rough byte estimate, and Clone copies the record while giving a non-empty
' action list its own cloned entries.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Text
Imports SPIEnumLib.MFTEnums

<DataContract()>
Public Class MFTFileStatus
    <Flags()>
    Public Enum MFTFileStatus_Flags As Integer
        None = 0
        FolderIsRoot = 2 ^ 0
    End Enum
    <DataMember(order:=1)>
    Public Property VolumeId As Integer
    <DataMember(order:=2)>
    Public Property ParentFolderId As Long
    <DataMember(order:=3)>
    Public Property FileId As Long
    <DataMember(order:=4)>
    Public Property FileInstanceId As Long
    <DataMember(order:=5)>
    Public Property FileSize As Long
    <DataMember(order:=6)>
    Public Property FileName As String
    ''' <summary>
    ''' SpecifyKind only relabels the value as Unspecified without converting the clock time, so
    ''' 10:00 UTC is stored as 10:00 with no zone. FileCreationDate, ActionReqTime and EventDate
    ''' follow the same rule.
    ''' </summary>
    <DataMember(order:=7)>
    Public Property ModificationDate As Date
        Get
            Return _ModificationDate
        End Get
        Set(value As Date)
            _ModificationDate = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Private _ModificationDate As Date
    <DataMember(order:=8)>
    Public Property FileCreationDate As Date
        Get
            Return _FileCreationDate
        End Get
        Set(value As Date)
            _FileCreationDate = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Private _FileCreationDate As Date
    <DataMember(order:=9)>
    Public Property Attributes As FileAttributes
    <DataMember(order:=10)>
    Public Property ArchiveNumber As Integer
    <DataMember(order:=11)>
    Public Property ActionCode As Byte
    <DataMember(order:=12)>
    Public Property Priority As Byte
    <DataMember(order:=13)>
    Public Property IsBusy As Boolean
    <DataMember(order:=14)>
    Public Property IsSource As Boolean
    <DataMember(order:=15)>
    Public Property ActionReqTime As Date
        Get
            Return _ActionReqTime
        End Get
        Set(value As Date)
            _ActionReqTime = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Private _ActionReqTime As Date
    <DataMember(order:=16)>
    Public Property Flags As MFTFileStatus_Flags
    <DataMember(order:=17)>
    Public Property FileStateFlags As FileState_Flags
    <DataMember(order:=18)>
    Public Property RootPathId As System.Guid
    <DataMember(order:=19)>
    Public Property SubfolderPath As String
    <DataMember(order:=20)>
    Public Property RecordNumber As Integer
    ''' <summary>
    ''' Keyed by Byte. Clone rebuilds this dictionary using each action's own Priority as the key.
    ''' </summary>
    <DataMember(order:=21)>
    Public Property ActionsQueued As Dictionary(Of Byte, MFTActionsQueued)
    <DataMember(order:=22)>
    Public Property UnresolvedAlerts As Integer
    <DataMember(order:=23)>
    Public Property EventDate As Date
        Get
            Return _EventDate
        End Get
        Set(value As Date)
            _EventDate = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Private _EventDate As Date
    <DataMember(order:=24)>
    Public Property AlterUser As String
    ''' <summary>
    ''' Produces six lines, each continuation indented 14 spaces. Any queued actions follow after a
    ''' blank line, each rendered by aq.ToString(14) to match that indent.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(2048)
        sb.AppendFormat("MFTFileStatus VolumeId={0:n0}", VolumeId)
        sb.AppendFormat(", ParentFolderId={0:n0}", ParentFolderId)
        sb.AppendFormat(", FileId={0:n0}", FileId)
        sb.AppendFormat(", FileInstanceId={0:n0}", FileInstanceId)
        sb.AppendFormat(", RootPathId={0}", RootPathId)
        sb.AppendFormat(", ClassSize={0:n0}", ClassSize)
        ' Appended only while MFTConnector.TraceSerializedSizes is on.
        If MFTConnector.TraceSerializedSizes Then sb.AppendFormat(", SerializedSize={0:n0}", MFTConnector.SerializedSize(Of MFTFileStatus)(Me))
        sb.Append(Environment.NewLine)
        sb.Append("              ")
        sb.AppendFormat("FileName={0}", FileName)
        sb.AppendFormat(", FileSize={0:n0}", FileSize)
        sb.AppendFormat(", ModificationDate={0}", ModificationDate)
        sb.AppendFormat(", FileCreationDate={0}", FileCreationDate)
        sb.AppendFormat(", EventDate={0}", EventDate)
        sb.Append(Environment.NewLine)
        sb.Append("              ")
        sb.AppendFormat("SubfolderPath={0}", SubfolderPath)
        sb.Append(Environment.NewLine)
        sb.Append("              ")
        sb.AppendFormat("Attributes={0}", Attributes)
        sb.AppendFormat(", AlterUser={0}", AlterUser)
        sb.AppendFormat(", ArchiveNumber={0:n0}", ArchiveNumber)
        sb.AppendFormat(", RecordNumber={0:n0}", RecordNumber)
        sb.Append(Environment.NewLine)

        sb.Append("              ")
        sb.AppendFormat("ActionCode={0}", ActionCode)
        sb.AppendFormat(", Priority={0}", Priority)
        sb.AppendFormat(", IsBusy={0}", IsBusy)
        sb.AppendFormat(", IsSource={0}", IsSource)
        sb.AppendFormat(", UnresolvedAlerts={0:n0}", UnresolvedAlerts)
        sb.Append(Environment.NewLine)
        sb.Append("              ")
        sb.AppendFormat("ActionReqTime={0}", ActionReqTime)
        sb.AppendFormat(", FileStateFlags={0}", FileStateFlags)
        sb.AppendFormat(", Flags={0}", Flags)
        If ActionsQueued IsNot Nothing Then
            sb.Append(Environment.NewLine)
            For Each aq As MFTActionsQueued In ActionsQueued.Values
                sb.Append(Environment.NewLine)
                sb.Append(aq.ToString(14))
            Next
        End If
        Return sb.ToString
    End Function
    ''' <summary>
    ''' The estimate is 152 in fixed amounts, plus 4 and the UTF-8 byte count of FileName and
    ''' SubfolderPath joined, plus each queued action's ClassSize. Example: FileName "a.txt" and
    ''' SubfolderPath "docs" give 152 + 4 + 9 = 165 before actions.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            Dim sz As Integer = 32 'class overhead
            sz += 4 * 2 'integers
            sz += 8 * 5 'longs
            sz += 8 * 4
            sz += 8 * 3
            sz += 16
            Dim enc = New System.Text.UTF8Encoding
            ' Concatenating with & turns a Nothing name or path into an empty string, so an unset
            ' value adds 0 bytes instead of throwing.
            sz += 4 + enc.GetByteCount(FileName & SubfolderPath & "")

            If ActionsQueued IsNot Nothing Then
                For Each aq As MFTActionsQueued In ActionsQueued.Values
                    sz += aq.ClassSize
                Next
            End If
            Return sz
        End Get
    End Property
    ''' <summary>
    ''' MemberwiseClone copies every field, so strings and values match the original. Only a
    ''' non-empty ActionsQueued is replaced; an empty dictionary stays shared between the original
    ''' and the copy.
    ''' </summary>
    Public Function Clone() As MFTFileStatus
        Dim nFileStatus As MFTFileStatus = DirectCast(Me.MemberwiseClone(), MFTFileStatus)
        If Me.ActionsQueued IsNot Nothing Then
            If Me.ActionsQueued.Count > 0 Then
                With nFileStatus
                    .ActionsQueued = New Dictionary(Of Byte, MFTActionsQueued)
                    For Each act In Me.ActionsQueued.Values
                        ' Each entry is re-keyed by its own Priority and cloned, so editing the
                        ' copy's actions leaves the original's alone. Two actions with the same
                        ' Priority make Add throw.
                        .ActionsQueued.Add(act.Priority, act.Clone)

                    Next
                End With
            End If
        End If
        Return nFileStatus
    End Function
End Class
