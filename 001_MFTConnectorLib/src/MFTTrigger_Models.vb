' Defines data-contract models for trigger events and triggers that travel through the hub
' contract. Each has a multi-line ToString for tracing and a ClassSize estimate of its payload.
' The DataMember Order values fix the member sequence, which protobuf-net uses as field numbers,
' so they must stay stable on both client and service. Date properties store their value with an
' Unspecified kind, and string sizes are counted as UTF-8 bytes.
Option Explicit On
Option Strict On

Imports System.Runtime.Serialization
<DataContract()>
Public Class TriggerEventModel
    <DataMember(Order:=1)>
    Public Property TriggerEventId As Guid
    <DataMember(Order:=2)>
    Public Property TriggerEventGroupId As Guid
    <DataMember(Order:=3)>
    Public Property GuidId1 As Guid
    <DataMember(Order:=4)>
    Public Property GuidId2 As Guid
    <DataMember(Order:=5)>
    Public Property BigIntId1 As Long
    <DataMember(Order:=6)>
    Public Property BigIntId2 As Long

    ''' <summary>
    ''' The initializer gives an unset time this fixed value rather than Date.MinValue, and the
    ''' getter returns it unchanged.
    ''' </summary>
    Private _TriggerStartTime As Date = New Date(1900, 1, 1)
    <DataMember(Order:=7)>
    Public Property TriggerStartTime As Date
        Get
            Return _TriggerStartTime
        End Get
        Set(value As Date)
            ' SpecifyKind keeps the ticks but drops any Utc or Local tag, so a serializer sees a
            ' time with no zone to convert or offset.
            _TriggerStartTime = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    ''' <summary>
    ''' Follows the same Unspecified-kind rule and initial value as TriggerStartTime, as does
    ''' FilterDate below.
    ''' </summary>
    Private _TriggeredTime As Date = New Date(1900, 1, 1)
    <DataMember(Order:=8)>
    Public Property TriggeredTime As Date
        Get
            Return _TriggeredTime
        End Get
        Set(value As Date)
            _TriggeredTime = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    Private _FilterDate As Date = New Date(1900, 1, 1)
    <DataMember(Order:=9)>
    Public Property FilterDate As Date
        Get
            Return _FilterDate
        End Get
        Set(value As Date)
            _FilterDate = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    <DataMember(Order:=10)>
    Public Property IsSignaled As Boolean
    <DataMember(Order:=11)>
    Public Property TriggerEventType As TriggerEvent_Types
    <DataMember(Order:=12)>
    Public Property EventDescription As String
    <DataMember(Order:=13)>
    Public Property LogicalOR As Boolean
    ''' <summary>
    ''' Starts as True on a new instance, unlike LogicalOR and LogicalNOT, which start False.
    ''' OnlyOnSuccess below also starts True.
    ''' </summary>
    <DataMember(Order:=14)>
    Public Property LogicalAND As Boolean = True
    <DataMember(Order:=15)>
    Public Property LogicalNOT As Boolean
    <DataMember(Order:=16)>
    Public Property OnlyOnSuccess As Boolean = True

    ''' <summary>
    ''' Builds four lines of name=value pairs. Guids and dates use their default formatting, and the
    ''' Long ids use n0 grouping.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb = New System.Text.StringBuilder(2048)
        sb.AppendFormat("TriggerEvent TriggerEventId={0}", TriggerEventId)
        sb.AppendFormat(", TriggerEventGroupId={0}", TriggerEventGroupId)
        sb.AppendFormat(", EventDescription={0}", EventDescription)
        sb.AppendFormat(", ClassSize={0:n0}", ClassSize)
        ' The SerializedSize part is appended only while MFTConnector.TraceSerializedSizes is set.
        ' Otherwise ToString never calls SerializedSize.
        If MFTConnector.TraceSerializedSizes Then
            sb.AppendFormat(", SerializedSize={0:n0}", MFTConnector.SerializedSize(Of TriggerEventModel)(Me))
        End If
        sb.Append(Environment.NewLine)
        sb.AppendFormat("GuidId1={0}", GuidId1)
        sb.AppendFormat(", GuidId2={0}", GuidId2)
        sb.AppendFormat(", BigIntId1={0:n0}", BigIntId1)
        sb.AppendFormat(", BigIntId2={0:n0}", BigIntId2)
        sb.Append(Environment.NewLine)
        sb.AppendFormat("TriggerStartTime={0}", TriggerStartTime)
        sb.AppendFormat(", TriggeredTime={0}", TriggeredTime)
        sb.AppendFormat(", FilterDate={0}", FilterDate)
        sb.Append(Environment.NewLine)
        sb.AppendFormat("IsSignaled={0}", IsSignaled)
        sb.AppendFormat(", TriggerEventType={0}", TriggerEventType)
        sb.Append(Environment.NewLine)
        sb.AppendFormat("LogicalOR={0}", LogicalOR)
        sb.AppendFormat(", LogicalAND={0}", LogicalAND)
        sb.AppendFormat(", LogicalNOT={0}", LogicalNOT)
        sb.AppendFormat(", OnlyOnSuccess={0}", OnlyOnSuccess)
        Return sb.ToString()
    End Function

''' <summary>
''' The fixed parts sum to 136, so a Nothing description gives 138 and the description "abc" gives
''' 141.
''' </summary>
Public ReadOnly Property ClassSize As Integer
    Get
        Dim size = 24 '   Fixed fields 8 + 8 + 8
        size += 24
        size += 24
        size += 64
        Dim encoding = New System.Text.UTF8Encoding()
        ' If() turns a Nothing description into an empty string, so GetByteCount never receives
        ' Nothing. Each non-ASCII character can add more than one byte.
        size += 2 + encoding.GetByteCount(If(EventDescription, ""))
        Return size
    End Get
End Property

    ''' <summary>
    ''' Values are implicit, running 0 to 3 in declaration order, so inserting or reordering members
    ''' changes the numbers any numeric encoding carries.
    ''' </summary>
    Public Enum TriggerEvent_Types As Short
        ScheduleCompletion
        FileChanged
        RootSynchronized
        TimeElapsed
    End Enum
End Class
<DataContract()>
Public Class TriggerModel
    <DataMember(Order:=1)>
    Public Property TriggerId As Guid
    <DataMember(Order:=2)>
    Public Property TriggerEventGroupId As Guid
    <DataMember(Order:=3)>
    Public Property TriggerName As String
    <DataMember(Order:=4)>
    Public Property TriggerDescription As String
    <DataMember(Order:=5)>
    Public Property TriggerType As Trigger_Types
    <DataMember(Order:=6)>
    Public Property IsSignaled As Boolean
    ''' <summary>
    ''' Unlike TriggerEventModel.ToString, this output ends with a trailing NewLine.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb = New System.Text.StringBuilder(2048)
        sb.AppendFormat("Trigger TriggerName={0}", TriggerName)
        sb.AppendFormat(", TriggerId={0}", TriggerId)
        sb.AppendFormat(", TriggerEventGroupId={0}", TriggerEventGroupId)

        sb.AppendFormat(", ClassSize={0:n0}", ClassSize)
        If MFTConnector.TraceSerializedSizes Then
            sb.AppendFormat(", SerializedSize={0:n0}", MFTConnector.SerializedSize(Of TriggerModel)(Me))
        End If

        sb.Append(Environment.NewLine)
        sb.AppendFormat("IsSignaled={0}", IsSignaled)
        sb.AppendFormat(", TriggerType={0}", TriggerType)
        sb.AppendFormat(", TriggerDescription={0}", TriggerDescription)
        sb.Append(Environment.NewLine)
        Return sb.ToString()
    End Function

''' <summary>
''' The fixed parts sum to 56, plus 4 and the UTF-8 byte count of both strings. For example, the
''' name "Daily" with no description gives 56 + 4 + 5 = 65.
''' </summary>
Public ReadOnly Property ClassSize As Integer
    Get
        Dim size = 8 '   Fixed fields
        size += 16 '   2 * 8
        size += 32
        Dim encoding = New System.Text.UTF8Encoding()
        ' String concatenation treats a Nothing part as empty, so a missing name or description
        ' adds no bytes.
        size += 4 + encoding.GetByteCount(If(TriggerName + TriggerDescription, ""))
        Return size
    End Get
End Property

    ''' <summary>
    ''' Normal is 0 and ManualStart is 1, so a TriggerType that was never set reads as Normal.
    ''' </summary>
    Public Enum Trigger_Types As Short
        Normal
        ManualStart
    End Enum

End Class
