' Defines the data-contract messages that describe database changes: MFTDBUpdate names one changed
' record by its ChangeType plus up to two Guid keys and a Long key, and MFTDBUpdates wraps a list
' of them with the requester's identity, batch flags, an alert count and optional trigger model
' objects. Both classes serialize their members in the fixed DataMember order shown. Each ToString
' builds multi-line trace text, and the batch version nests the text of every contained update and
' model. Each ClassSize gives a rough byte estimate, and the batch version sums its parts.
Imports System.Text
Imports System.Runtime.Serialization

<DataContract()>
Public Class MFTDBUpdate
    Public Sub New()
        ' Every instance built through this constructor gets a fresh ChangeId.
        ' DataContractSerializer does not run constructors when deserializing, so a received
        ' update keeps the ChangeId that was sent.
        ChangeId = Guid.NewGuid
    End Sub
    ''' <summary>
    ''' Stored as Integer, so each member's value is its position, with None as 0. Inserting a
    ''' member anywhere but at the end would shift the number of every member after it.
    ''' </summary>
    Public Enum MFTDBUpdate_Types As Integer
        None
        AgentConfig
        AgentConnection
        AlertDefn
        ArchiveRuleInterval
        ArchiveRule
        DesktopFolder
        FTPProfile
        Interval
        IntervalSet
        IntervalSizeFilters
        RootPath
        RulePath
        Rule
        RuleSet
        Schedule
        Security
        ServerFolder
        Server
        ServerInFolder
        SMTPProfile
        Volume
        Options
        Trigger
        TriggerAction
        TriggerEventGroup
        TriggerEvent
    End Enum
    <Flags()>
    Public Enum MFTDBUpdate_Flags As Integer
        None = 0
        ''' <summary>
        ''' 2 ^ 0 evaluates to 1. Any further flag must take a higher power of two so that flags can
        ''' be combined with Or and tested with And.
        ''' </summary>
        Delete = 2 ^ 0
    End Enum
    Private _ChangeId As Guid
    ''' <summary>
    ''' The order values fix the element sequence the serializer writes for this contract; the
    ''' following members continue at 2 through 6.
    ''' </summary>
    <DataMember(order:=1)>
    Public Property ChangeId As Guid
        Get
            Return _ChangeId
        End Get
        Set(value As Guid)
            _ChangeId = value
        End Set
    End Property
    Private _ChangeType As MFTDBUpdate_Types
    <DataMember(order:=2)>
    Public Property ChangeType As MFTDBUpdate_Types
        Get
            Return _ChangeType
        End Get
        Set(value As MFTDBUpdate_Types)
            _ChangeType = value
        End Set
    End Property
    Private _KeyGUID As Guid
    <DataMember(order:=3)>
    Public Property KeyGUID As Guid
        Get
            Return _KeyGUID
        End Get
        Set(value As Guid)
            _KeyGUID = value
        End Set
    End Property
    Private _KeyGUID2 As Guid
    <DataMember(order:=4)>
    Public Property KeyGUID2 As Guid
        Get
            Return _KeyGUID2
        End Get
        Set(value As Guid)
            _KeyGUID2 = value
        End Set
    End Property
    Private _KeyLong As Long
    <DataMember(order:=5)>
    Public Property KeyLong As Long
        Get
            Return _KeyLong
        End Get
        Set(value As Long)
            _KeyLong = value
        End Set
    End Property
    Private _Flags As MFTDBUpdate_Flags
    <DataMember(order:=6)>
    Public Property Flags As MFTDBUpdate_Flags
        Get
            Return _Flags
        End Get
        Set(value As MFTDBUpdate_Flags)
            _Flags = value
        End Set
    End Property
    ''' <summary>
    ''' Produces a two-line trace. The first line holds the change type and the three keys; the
    ''' second, indented four spaces, holds ChangeId, Flags and the ClassSize estimate.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(2048)
        sb.AppendFormat("MFTDBUpdate ChangeType={0}", ChangeType.ToString)
        sb.AppendFormat(", KeyGUID={0}", KeyGUID)
        ' The n0 format groups digits and shows no decimals, so a KeyLong of 1234567 prints as
        ' 1,234,567 under an English culture.
        sb.AppendFormat(", KeyLong={0:n0}", KeyLong)
        sb.AppendFormat(", KeyGUID2={0}", KeyGUID2)
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("ChangeId={0}", ChangeId)
        sb.AppendFormat(", Flags={0}", Flags.ToString)
        sb.AppendFormat(", ClassSize={0:n0}", ClassSize)
        ' The MFTConnector.SerializedSize call is made only while
        ' MFTConnector.TraceSerializedSizes is on.
        If MFTConnector.TraceSerializedSizes Then sb.AppendFormat(", SerializedSize={0:n0}", MFTConnector.SerializedSize(Of MFTDBUpdate)(Me))
        Return sb.ToString
    End Function
    ''' <summary>
    ''' A fixed estimate that ignores field values: 8 for the enum, 8 for the Long and 48 for three
    ''' Guids, so every MFTDBUpdate reports 64. The batch ClassSize adds this once per contained
    ''' update.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            Dim sz As Integer = 8 '1 integer (enums are just integers)
            sz += 8 'long
            sz += 3 * 16 'each guid seems to take up 16 bytes
            Return sz
        End Get

    End Property
End Class

<DataContract()>
Public Class MFTDBUpdates
    Public Sub New()
    End Sub
    <Flags()>
    Public Enum MFTDBUpdates_Flags As Integer
        None = 0
        ''' <summary>
        ''' These batch-wide flags are separate from the per-update Delete flag. LicensesUpdated is
        ''' 1 and SecurityTableChanged is 2, so setting both gives 3.
        ''' </summary>
        LicensesUpdated = 2 ^ 0
        SecurityTableChanged = 2 ^ 1
    End Enum
    Private _RequestId As Guid
    <DataMember(order:=1)>
    Public Property RequestId As Guid
        Get
            Return _RequestId
        End Get
        Set(value As Guid)
            _RequestId = value
        End Set
    End Property
    Private _Flags As MFTDBUpdates_Flags
    <DataMember(order:=2)>
    Public Property Flags As MFTDBUpdates_Flags
        Get
            Return _Flags
        End Get
        Set(value As MFTDBUpdates_Flags)
            _Flags = value
        End Set
    End Property
    Private _DBUpdates As List(Of MFTDBUpdate)

    <DataMember(order:=3)>
    Public Property DBUpdates As List(Of MFTDBUpdate)
        Get
            Return _DBUpdates
        End Get
        Set(value As List(Of MFTDBUpdate))
            _DBUpdates = value
        End Set
    End Property
    Private _RequesterProgramType As SPICommonLib4.SPICommon.SPIProgramIds
    <DataMember(order:=4)>
    Public Property RequesterProgramType As SPICommonLib4.SPICommon.SPIProgramIds
        Get
            Return _RequesterProgramType
        End Get
        Set(value As SPICommonLib4.SPICommon.SPIProgramIds)
            _RequesterProgramType = value
        End Set
    End Property
    Private _RequesterUserId As String
    <DataMember(order:=5)>
    Public Property RequesterUserId As String
        Get
            Return _RequesterUserId
        End Get
        Set(value As String)
            _RequesterUserId = value
        End Set
    End Property
    Private _RequesterMachine As String
    <DataMember(order:=6)>
    Public Property RequesterMachine As String
        Get
            Return _RequesterMachine
        End Get
        Set(value As String)
            _RequesterMachine = value
        End Set
    End Property
    ''' <summary>
    ''' ToString writes only whether this value is present, never its content. ClassSize counts it
    ''' at two bytes per character.
    ''' </summary>
    Private _RequesterGroups As String
    <DataMember(order:=7)>
    Public Property RequesterGroups As String
        Get
            Return _RequesterGroups
        End Get
        Set(value As String)
            _RequesterGroups = value
        End Set
    End Property
    Private _RequesterConnectorId As Guid
    <DataMember(order:=8)>
    Public Property RequesterConnectorId As Guid
        Get
            Return _RequesterConnectorId
        End Get
        Set(value As Guid)
            _RequesterConnectorId = value
        End Set
    End Property
    ''' <summary>
    ''' The four trigger model properties are independent and optional. Each one that is set adds
    ''' its own ToString block and its own ClassSize to this batch's totals.
    ''' </summary>
    Private _TriggerModel As TriggerModel
    <DataMember(order:=9)>
    Public Property TriggerModel As TriggerModel
        Get
            Return _TriggerModel
        End Get
        Set(value As TriggerModel)
            _TriggerModel = value
        End Set
    End Property

    Private _TriggerActionModel As TriggerActionModel
    <DataMember(order:=10)>
    Public Property TriggerActionModel As TriggerActionModel
        Get
            Return _TriggerActionModel
        End Get
        Set(value As TriggerActionModel)
            _TriggerActionModel = value
        End Set
    End Property
    Private _TriggerEventGroupModel As TriggerEventGroupModel
    <DataMember(order:=11)>
    Public Property TriggerEventGroupModel As TriggerEventGroupModel
        Get
            Return _TriggerEventGroupModel
        End Get
        Set(value As TriggerEventGroupModel)
            _TriggerEventGroupModel = value
        End Set
    End Property
    Private _TriggerEventModel As TriggerEventModel
    <DataMember(order:=12)>
    Public Property TriggerEventModel As TriggerEventModel
        Get
            Return _TriggerEventModel
        End Get
        Set(value As TriggerEventModel)
            _TriggerEventModel = value
        End Set
    End Property
    Private _NumSystemAlerts As Integer
    <DataMember(Order:=13)> Public Property NumSystemAlerts As Integer
        Get
            Return _NumSystemAlerts
        End Get
        Set(value As Integer)
            _NumSystemAlerts = value
        End Set
    End Property
    ''' <summary>
    ''' The output starts with a line of request fields and a line of requester identity. One line
    ''' pair follows for each contained update, then each non-null trigger model after a blank line.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(2048)
        sb.Append("MFTDBUpdates ")
        sb.AppendFormat("RequestId={0}", RequestId)
        sb.AppendFormat(", Flags={0}", Flags)
        sb.AppendFormat(", RequesterProgramType={0}", RequesterProgramType)
        sb.AppendFormat(", NumSystemAlerts={0}", NumSystemAlerts)
        sb.AppendFormat(", RequesterConnectorId={0}", RequesterConnectorId)
        sb.Append(Environment.NewLine)
        sb.AppendFormat("RequesterUserId={0}", RequesterUserId)
        sb.AppendFormat(", RequesterMachine={0}", RequesterMachine)
        ' Len returns 0 for Nothing as well as for an empty string, so both cases print (none).
        If Len(RequesterGroups) = 0 Then
            sb.Append(", RequesterGroups=(none)")
        Else
            sb.Append(", RequesterGroups=(present)")
        End If
        If DBUpdates IsNot Nothing Then
            For Each db As MFTDBUpdate In DBUpdates
                sb.Append(Environment.NewLine)
                sb.Append(db.ToString)
            Next
        End If
        If Me.TriggerModel IsNot Nothing Then
            sb.Append(Environment.NewLine)
            sb.Append(Environment.NewLine)
            sb.Append(TriggerModel.ToString)
        End If
        If Me.TriggerActionModel IsNot Nothing Then
            sb.Append(Environment.NewLine)
            sb.Append(Environment.NewLine)
            sb.Append(TriggerActionModel.ToString)
        End If
        If Me.TriggerEventGroupModel IsNot Nothing Then
            sb.Append(Environment.NewLine)
            sb.Append(Environment.NewLine)
            sb.Append(TriggerEventGroupModel.ToString)
        End If
        If Me.TriggerEventModel IsNot Nothing Then
            sb.Append(Environment.NewLine)
            sb.Append(Environment.NewLine)
            sb.Append(TriggerEventModel.ToString)
        End If

        Return sb.ToString
    End Function
    ''' <summary>
    ''' The estimate is 12 for the object plus fixed amounts of 64 and 32, two bytes per character
    ''' of the three requester strings, and each update's and each present model's ClassSize.
    ''' Example: user "abc", machine "PC1", no groups and two updates gives 108 + 12 + 2 × 64 = 248.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            Dim sz As Integer = 12 'overhead of class
            sz += 4 * 16
            sz += 2 * 16 '2 GUID
            ' Len treats Nothing as 0, so unset strings add nothing rather than throwing.
            sz += 2 * (Len(RequesterUserId) + Len(RequesterMachine) + Len(RequesterGroups)) 'strings
            If DBUpdates IsNot Nothing Then
                For Each db As MFTDBUpdate In DBUpdates
                    sz += db.ClassSize
                Next
            End If
            If Me.TriggerModel IsNot Nothing Then sz += TriggerModel.ClassSize
            If Me.TriggerActionModel IsNot Nothing Then sz += TriggerActionModel.ClassSize
            If Me.TriggerEventGroupModel IsNot Nothing Then sz += TriggerEventGroupModel.ClassSize
            If Me.TriggerEventModel IsNot Nothing Then sz += TriggerEventModel.ClassSize
            Return sz
        End Get
    End Property
End Class
