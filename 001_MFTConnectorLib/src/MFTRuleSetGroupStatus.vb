' Describes one rule-set group: its ID, parent ID, name, flags, permissions, status and last
' start, stop and next run times, as a serializable data contract. It optionally carries an
' MFTRootStats instance as the group's statistics. ClassSize, ToString and Clone all branch on
' whether those statistics are present, and they delegate to MFTRootStats for that part.
Imports System.Runtime.Serialization
Imports System.Text

''' <summary>
''' Data member orders run 1 to 7 and then jump to 20 to 22. A member added between them must take
''' an unused number to avoid clashing with the existing order.
''' </summary>
<DataContract()>
    Public Class MFTRuleSetGroupStatus

    Public Sub New()

    End Sub

    '1
    Private _GroupId As Guid
    <DataMember(Order:=1)> _
    Public Property GroupId() As Guid
        Get
            Return _GroupId
        End Get
        Set(value As Guid)
            _GroupId = value
        End Set
    End Property

    '2
    Private _ParentGroupId As Guid
    <DataMember(Order:=2)> _
    Public Property ParentGroupId() As Guid
        Get
            Return _ParentGroupId
        End Get
        Set(value As Guid)
            _ParentGroupId = value
        End Set
    End Property

    '3
    Private _GroupName As String
    <DataMember(Order:=3)> _
    Public Property GroupName() As String
        Get
            Return _GroupName
        End Get
        Set(value As String)
            _GroupName = value
        End Set
    End Property

    '4
    Private _GroupFlags As SPIEnumLib.MFTEnums.DesktopFolders_Flags
    <DataMember(Order:=4)> _
    Public Property GroupFlags() As SPIEnumLib.MFTEnums.DesktopFolders_Flags
        Get
            Return _GroupFlags
        End Get
        Set(value As SPIEnumLib.MFTEnums.DesktopFolders_Flags)
            _GroupFlags = value
        End Set
    End Property

    '5
    Private _GroupStatistics As MFTRootStats
    ''' <summary>
    ''' May be Nothing, and every method here checks for that before using it.
    ''' </summary>
    <DataMember(Order:=5)> _
    Public Property GroupStatistics() As MFTRootStats
        Get
            Return _GroupStatistics
        End Get
        Set(value As MFTRootStats)
            _GroupStatistics = value
        End Set
    End Property

    '6
    Private _PermissionsGranted As SPIEnumLib.SPIEnums.PermissionGrantedFlags
    <DataMember(Order:=6)> _
    Public Property PermissionsGranted As SPIEnumLib.SPIEnums.PermissionGrantedFlags
        Get
            Return _PermissionsGranted
        End Get
        Set(value As SPIEnumLib.SPIEnums.PermissionGrantedFlags)
            _PermissionsGranted = value
        End Set
    End Property

    '7
    Private _GroupStatus As SPIEnumLib.SPIEnums.JobObjectStatus
    <DataMember(Order:=7)> _
    Public Property GroupStatus() As SPIEnumLib.SPIEnums.JobObjectStatus
        Get
            Return _GroupStatus
        End Get
        Set(value As SPIEnumLib.SPIEnums.JobObjectStatus)
            _GroupStatus = value
        End Set
    End Property

#Region "Statistics"
    '20
    Private _LastStartTime As Date
    <DataMember(Order:=20)> _
    Public Property LastStartTime As Date
        Get
            Return _LastStartTime
        End Get
        Set(value As Date)
            ' Clears the date's kind while keeping its ticks. The same applies to LastStopTime and
            ' NextScheduledRunTime.
            _LastStartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    '21
    Private _LastStopTime As Date
    <DataMember(Order:=21)> _
    Public Property LastStopTime As Date
        Get
            Return _LastStopTime
        End Get
        Set(value As Date)
            _LastStopTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    '22
    Private _NextScheduledRunTime As Date
    <DataMember(Order:=22)> _
    Public Property NextScheduledRunTime As Date
        Get
            Return _NextScheduledRunTime
        End Get
        Set(value As Date)
            _NextScheduledRunTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    ''' <summary>
    ''' Starts from a fixed 12 + 16 + 24 + 32 = 84 and adds 4 plus the UTF-8 byte count of
    ''' GroupName. A GroupName of "Finance" makes 95 before the statistics' own ClassSize is added.
    ''' A GroupName of Nothing adds just 4.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            Dim rvalue As Integer = 12 'this class
            rvalue += 16
            rvalue += 24
            rvalue += 32
            Dim enc As New System.Text.UTF8Encoding
            rvalue += 4 + enc.GetByteCount(Me.GroupName & "")
            If Me.GroupStatistics IsNot Nothing Then
                rvalue += Me.GroupStatistics.ClassSize
            End If

            Return rvalue
        End Get
    End Property
#End Region
    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(2048)


        sb.AppendFormat("MFTRuleSetGroupStatus GroupName={0}", Me.GroupName)
        sb.AppendFormat(", GroupId={0}", Me.GroupId)
        sb.AppendFormat(", ParentGroupId={0}", Me.ParentGroupId)
        sb.Append(Environment.NewLine)
        sb.AppendFormat("GroupStatus={0}", Me.GroupStatus)
        sb.AppendFormat(", GroupFlags={0}", Me.GroupFlags)
        sb.AppendFormat(", PermissionsGranted={0}", Me.PermissionsGranted)
        sb.AppendFormat(", ClassSize={0:n0}", Me.ClassSize)
        If MFTConnector.TraceSerializedSizes Then
            sb.AppendFormat(", SerializedSize={0:n0}", MFTConnector.SerializedSize(Me))
        End If
        sb.Append(Environment.NewLine)
        ' ToLocalTime treats an Unspecified date as UTC. Because the setters clear the kind, each
        ' printed time is the stored value shifted by the machine's local offset.
        sb.AppendFormat("LastStartTime.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", LastStartTime.ToLocalTime)
        sb.AppendFormat(", LastStopTime.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", LastStopTime.ToLocalTime)
        sb.AppendFormat(", NextScheduledRunTime.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", NextScheduledRunTime.ToLocalTime)
        If Me.GroupStatistics IsNot Nothing Then
            sb.Append(Environment.NewLine)
            sb.Append("RuleSetStatistics: ")
            ' The statistics print through their parameterless ToString, so their continuation
            ' lines use four spaces of indent regardless of this group's layout.
            sb.Append(Me.GroupStatistics.ToString)
        End If

        Return sb.ToString
    End Function

    Public Function Clone() As MFTRuleSetGroupStatus
        ' MemberwiseClone shares the GroupStatistics reference. It is replaced below with a copy
        ' made by MFTRootStats.Clone, which leaves that copy's ActiveFolderScans as Nothing.
        Dim rvalue As MFTRuleSetGroupStatus = MemberwiseClone()
        With rvalue
            If Me.GroupStatistics IsNot Nothing Then
                .GroupStatistics = Me.GroupStatistics.Clone
            End If
        End With
        Return rvalue
    End Function
End Class
