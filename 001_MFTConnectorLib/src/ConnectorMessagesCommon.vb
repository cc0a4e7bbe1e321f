' Defines serializable data contracts for listen connections, machine settings and per-connection
' job statistics, each with a multi-line ToString for logging. It also provides a generic helper
' that reads and writes typed custom message headers on the current WCF call. MFTMachineModel
' holds lists of listen and outbound connection models, and its ToString appends each nested
' model's own text. The header helper reads from incoming headers and writes to outgoing ones, and
' both directions use the same shared namespace, so a value written by one side is found by the
' other under the same header name.
Imports System.Runtime.Serialization
Imports System.ServiceModel.Channels
Imports System.ServiceModel

''' <summary>
''' The Order values fix the sequence of elements in the serialized form, so renumbering or
''' reordering members changes what peers must send and expect.
''' </summary>
<DataContract()>
Public Class MFTListenModel
    <DataMember(Order:=1)>
    Public Property ListenConnectionId As Guid      ' PK in SPIMFTListenConnections
    <DataMember(Order:=2)>
    Public Property ComputerId As Integer           ' owning computer
    <DataMember(Order:=3)>
    Public Property ComputerName As String          ' computer name
    <DataMember(Order:=4)>
    Public Property ListenPort As Integer
    <DataMember(Order:=5)>
    Public Property EncryptionType As MFTEnums.EncryptionTypes
    <DataMember(Order:=6)>
    Public Property Protocol As MFTEnums.BindingTypes
    <DataMember(Order:=7)>
    Public Property ForConfigurationExch As Boolean
    <DataMember(Order:=8)>
    Public Property OutboundRequired As Boolean
    <DataMember(Order:=9)>
    Public Property Announce As Boolean
    <DataMember(Order:=10)>
    Public Property DefaultAccessName As String

    ''' <summary>
    ''' Builds three lines for logging, with the second and third indented by four spaces. The n0
    ''' format groups digits using the current culture, so a port of 8443 prints as "8,443" under an
    ''' English culture.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim Output As New System.Text.StringBuilder(2048)
        Output.Append("MFTListenModel ")
        Output.AppendFormat("ComputerId={0:n0}", ComputerId)
        Output.AppendFormat(", ComputerName={0}", ComputerName)
        Output.AppendFormat(", ListenConnectionId={0}", ListenConnectionId)
        Output.Append(Environment.NewLine)
        Output.Append("    ")

        Output.AppendFormat("Protocol={0}", Protocol)
        Output.AppendFormat(", ListenPort={0:n0}", ListenPort)
        Output.AppendFormat(", EncryptionType={0}", EncryptionType)
        Output.Append(Environment.NewLine)
        Output.Append("    ")

        Output.AppendFormat("DefaultAccessName={0}", DefaultAccessName)
        Output.AppendFormat(", ForConfigurationExch={0}", ForConfigurationExch)
        Output.AppendFormat(", Announce={0}", Announce)
        Output.AppendFormat(", OutboundRequired={0}", OutboundRequired)

        Return Output.ToString
    End Function
End Class

<DataContract()>
Public Class MFTMachineModel
    <DataMember(Order:=1)>
    Public Property ComputerId As Integer
    <DataMember(Order:=2)>
    Public Property ComputerName As String
    <DataMember(Order:=3)>
    Public Property EnabledState As MFTEnums.EnabledState
    <DataMember(Order:=4)>
    Public Property PriorityAdjust As Short
    <DataMember(Order:=5)>
    Public Property AgentLoginName As String            ' login name of user scheduling other jobs
    <DataMember(Order:=6)>
    Public Property AgentLoginPassword As String        ' login password of user scheduling other jobs

    <DataMember(Order:=12)>
    Public Property MaxFileCopies As Short              ' maximum number of concurrent file copies
    <DataMember(Order:=13)>
    Public Property MaxDiskBusy As Integer              ' percent threshold for disk busy when starting a job
    <DataMember(Order:=14)>
    Public Property MaxDataRate As Single               ' maximum throughput rate in megabits/second
    <DataMember(Order:=15)>
    Public Property MaxPercentOfNet As Integer          ' maximum percent of total physical net capacity to use

    <DataMember(Order:=21)>
    Public Property SendIPAddress As String      ' specific IP address to send transmissions from
    <DataMember(Order:=23)>
    Public Property HistoryRetention As Short           ' maximum number of days to keep execution history (0=unlimited)
    <DataMember(Order:=24)>
    Public Property UseAgent As Boolean                 ' true means use agent, false means don't rely on agent
    <DataMember(Order:=25)>
    Public Property DiscoverOtherServices As Boolean    ' true to discover other services automatically
    <DataMember(Order:=26)>
    Public Property CompressTransmissions As Boolean    ' true to compress transmissions

    <DataMember(Order:=27)>
    Public Property ListenConnections As List(Of MFTListenModel)      ' collection of listen connections for the machine
    <DataMember(Order:=27)>
    Public Property OutboundConnections As List(Of MFTOutboundConnectionModel)      ' collection of outbound connections for the machine

    ''' <summary>
    ''' Output is laid out as header, limits and flags lines, with no indentation, followed by any
    ''' nested connection blocks.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim Output As New System.Text.StringBuilder(2048)
        Output.Append("MFTMachineModel ")
        Output.AppendFormat("ComputerId={0:n0}", ComputerId)
        Output.AppendFormat(", ComputerName={0}", ComputerName)
        Output.Append(Environment.NewLine)
        Output.AppendFormat("EnabledState={0}", EnabledState)
        Output.AppendFormat(", PriorityAdjust={0:n0}", PriorityAdjust)
        ' Only whether each credential string is non-empty is logged, never its text. Len returns
        ' 0 for Nothing, so an unset name or password prints False.
        Output.AppendFormat(", AgentLoginName={0}", Len(AgentLoginName) > 0)
        Output.AppendFormat(", AgentLoginPassword={0}", Len(AgentLoginPassword) > 0)
        Output.Append(Environment.NewLine)
        Output.AppendFormat("MaxFileCopies={0:n0}", MaxFileCopies)
        Output.AppendFormat(", MaxDiskBusy={0:n0}", MaxDiskBusy)
        ' The n1 format keeps one decimal place, so a rate of 12.345 prints as "12.3".
        Output.AppendFormat(", MaxDataRate={0:n1}", MaxDataRate)
        Output.AppendFormat(", MaxPercentOfNet={0:n0}", MaxPercentOfNet)
        Output.Append(Environment.NewLine)
        Output.AppendFormat("SendIPAddress={0}", SendIPAddress)
        Output.AppendFormat(", HistoryRetention={0:n0}", HistoryRetention)
        Output.Append(Environment.NewLine)
        Output.AppendFormat("UseAgent={0}", UseAgent)
        Output.AppendFormat(", DiscoverOtherServices={0}", DiscoverOtherServices)
        Output.AppendFormat(", CompressTransmissions={0}", CompressTransmissions)
        ' A list that is Nothing adds nothing. An empty list adds a single newline. Each
        ' connection in a list goes on its own line after a blank separator line.
        If ListenConnections IsNot Nothing Then
            Output.Append(Environment.NewLine)
            For Each Con As MFTListenModel In ListenConnections
                Output.Append(Environment.NewLine)
                Output.Append(Con.ToString)
            Next
        End If
        If OutboundConnections IsNot Nothing Then
            Output.Append(Environment.NewLine)
            For Each Con As MFTOutboundConnectionModel In OutboundConnections
                Output.Append(Environment.NewLine)
                Output.Append(Con.ToString)
            Next
        End If

        Return Output.ToString
    End Function
End Class

<DataContract()>
Public Class MFTJobStatistics
    '  Each end of an MFT connection reports statistics on the work done by the job.
    '  Fields are cumulative over the run of each connection, so the sum of all
    '  of the records represents the net status for the job.

    '  Standard ordering:   Keys, required fields with defaults

    Private _JobEnd As Date
    ''' <summary>
    ''' These backing fields let the date setters normalize Kind before storing.
    ''' </summary>
    Private _JobStart As Date

    ' main public properties
    <DataMember(Order:=1)>
    Public Property ExecId As Long
    <DataMember(Order:=2)>
    Public Property GroupId As Guid
    <DataMember(Order:=3)>
    Public Property RuleSetId As Guid                  ' ID of MFTGroup item that controlled the transmission
    <DataMember(Order:=4)>
    Public Property NumExceptions As Integer
    <DataMember(Order:=5)>
    Public Property NumErrors As Integer
    <DataMember(Order:=6)>
    Public Property FoldersScanned As Long
    <DataMember(Order:=7)>
    Public Property FileStateCompares As Long
    <DataMember(Order:=8)>
    Public Property ItemsScanned As Long
    <DataMember(Order:=9)>
    Public Property BytesTransmitted As Long
    <DataMember(Order:=10)>
    Public Property DeltaLocalBytes As Long
    <DataMember(Order:=11)>
    Public Property LogicalBytesCopied As Long
    <DataMember(Order:=12)>
    Public Property DataBytesCopied As Long
    <DataMember(Order:=13)>
    Public Property Flags As Integer
    <DataMember(Order:=14)>
    Public Property ItemsAltered As Long
    <DataMember(Order:=15)>
    Public Property ItemsReplaced As Long
    <DataMember(Order:=16)>
    Public Property ItemsAdded As Long
    <DataMember(Order:=17)>
    Public Property JobEnd As Date
        Get
            Return _JobEnd
        End Get
        Set(value As Date)
            ' SpecifyKind keeps the ticks but drops any Utc or Local marker, so no time-zone
            ' conversion is applied. For example, 10:00 UTC is stored as 10:00 with Kind
            ' Unspecified, and statistics from both ends compare as plain wall-clock values.
            _JobEnd = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    <DataMember(Order:=18)>
    Public Property JobStart As Date
        Get
            Return _JobStart
        End Get
        Set(value As Date)
            _JobStart = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    <DataMember(Order:=19)>
    Public Property ItemsDeleted As Long
    <DataMember(Order:=20)>
    Public Property ExecIdDeleted As Boolean

    ''' <summary>
    ''' Prints identifiers first, then times, item counts, scan and error counts, and byte counts.
    ''' Each group after the first is on its own indented line.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim Output As New System.Text.StringBuilder(2048)
        Output.AppendFormat("MFTJobStatistics ExecId={0:n0}", ExecId)
        Output.AppendFormat(", GroupId={0}", GroupId)
        Output.AppendFormat(", RuleSetId={0}", RuleSetId)
        Output.AppendFormat(", ExecIdDeleted={0}", ExecIdDeleted)
        Output.Append(Environment.NewLine)
        Output.Append("    ")

        ' The custom format gives a sortable 24-hour timestamp to the second, for example
        ' "2020-03-04 17:05:09". Fractions of a second are dropped.
        Output.AppendFormat("JobStart={0:yyyy-MM-dd HH:mm:ss}", JobStart)
        Output.AppendFormat(", JobEnd={0:yyyy-MM-dd HH:mm:ss}", JobEnd)
        Output.Append(Environment.NewLine)
        Output.Append("    ")

        Output.AppendFormat("ItemsAdded={0:n0}", ItemsAdded)
        Output.AppendFormat(", ItemsReplaced={0:n0}", ItemsReplaced)
        Output.AppendFormat(", ItemsDeleted={0:n0}", ItemsDeleted)
        Output.AppendFormat(", ItemsAltered={0:n0}", ItemsAltered)
        Output.Append(Environment.NewLine)
        Output.Append("    ")

        Output.AppendFormat("ItemsScanned={0:n0}", ItemsScanned)
        Output.AppendFormat(", FoldersScanned={0:n0}", FoldersScanned)
        Output.AppendFormat(", FileStateCompares={0:n0}", FileStateCompares)
        Output.AppendFormat(", NumErrors={0:n0}", NumErrors)
        Output.AppendFormat(", NumExceptions={0:n0}", NumExceptions)
        Output.Append(Environment.NewLine)
        Output.Append("    ")

        Output.AppendFormat("BytesTransmitted={0:n0}", BytesTransmitted)
        Output.AppendFormat(", LogicalBytesCopied={0:n0}", LogicalBytesCopied)
        Output.AppendFormat(", DataBytesCopied={0:n0}", DataBytesCopied)
        Output.AppendFormat(", DeltaLocalBytes={0:n0}", DeltaLocalBytes)
        Output.AppendFormat(", Flags={0}", Flags)

        Return Output.ToString
    End Function

    ''' <summary>
    ''' Size approx. of this object type
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            ' The result comes only from constants, 12 + 4 + 96 + 16 + 32 = 160, so every instance
            ' reports 160 whatever its contents.
            Dim s As Integer = 12
            s += 4
            s += (3 * 16 * 2)
            s += (1 * 16)
            s += (2 * 16)
            Return s
        End Get
    End Property

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy. Every field here is a value type (Long, Integer, Guid,
    ''' Date, Boolean), so changing the clone's counters never affects the original.
    ''' </summary>
    Public Function Clone() As MFTJobStatistics
        Return CType(Me.MemberwiseClone(), MFTJobStatistics)
    End Function
End Class

''' <summary>
''' T is the header payload type. It must be serializable by MessageHeader(Of T) for the setter, and
''' by GetHeader(Of T) for the getter.
''' </summary>
Public Class MFTMsgHeader(Of T)

    ''' <summary>
    ''' A header is identified by the pair of its name and this namespace, and both the getter and
    ''' the setter pass it.
    ''' </summary>
    Private Shared HeaderNamespace As String = "MELRADEX"

    Public Shared Property Current(ByVal HeaderName As String) As T
        Get
            ' OperationContext.Current is Nothing when code runs outside a WCF operation. In that
            ' case the getter returns T's default, which is Nothing for reference types and
            ' zero-like for value types.
            Dim O As OperationContext = OperationContext.Current
            If O Is Nothing Then Return Nothing
            Return MFTMsgHeader(Of T).ValueFromHeaders(O.IncomingMessageHeaders, HeaderName)
        End Get

        Set(value As T)
            ' The setter requires an active operation context, because it goes straight to the
            ' outgoing header collection.
            Dim O As OperationContext = OperationContext.Current
            ' Removing any existing header with the same name and namespace first means a repeated
            ' assignment replaces the earlier value instead of adding a second copy.
            O.OutgoingMessageHeaders.RemoveAll(HeaderName, HeaderNamespace)
            Dim Header As New MessageHeader(Of T)(value)
            ' GetUntypedHeader wraps the typed value under the given name and the shared
            ' namespace, so the getter on the receiving side can locate it.
            O.OutgoingMessageHeaders.Add(Header.GetUntypedHeader(HeaderName, HeaderNamespace))
        End Set
    End Property

    ''' <summary>
    ''' This can be called directly with any MessageHeaders collection, not only the incoming
    ''' headers of the current call.
    ''' </summary>
    Public Shared ReadOnly Property ValueFromHeaders(ByVal Headers As MessageHeaders, ByVal HeaderName As String) As T
        Get
            ' FindHeader returns a negative index when no header matches, which leads to the
            ' default-value branch.
            Dim Index As Integer = Headers.FindHeader(HeaderName, HeaderNamespace)
            If Index >= 0 Then
                ' GetHeader(Of T) deserializes the header body at the found index into T.
                Return Headers.GetHeader(Of T)(Index)
            Else
                Return Nothing
            End If
        End Get
    End Property

End Class
