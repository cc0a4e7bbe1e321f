''' <summary>
''' Tests the pieces of the contracts that sit on WCF and the DataContractSerializer. MFTMsgHeader
''' places a named header on outgoing messages inside an OperationContextScope, and a service reads
''' that header back. ClientVersionInt is derived from ClientVersionString. Three message types
''' survive a serializer round trip. The round trip compares ToString output, so it checks only the
''' fields that ToString prints.
''' </summary>
Public Class ContractTests

    <ServiceContract>
    Public Interface IEcho
        <OperationContract> Function EchoHeader() As String
    End Interface

    Public Class EchoService
        Implements IEcho
        Public Function EchoHeader() As String Implements IEcho.EchoHeader
            ' On the service side, Current reads the named header from the incoming message of the
            ' call in progress. The test expects Nothing when the message carries no such header.
            Return MFTMsgHeader(Of String).Current("User")
        End Function
    End Class

    <Fact>
    Public Sub MessageHeaderSetInAScopeIsReadByTheService()
        Dim Address = "net.tcp://127.0.0.1:" & FreePort() & "/echo"
        Dim Host As New ServiceHost(GetType(EchoService))
        Host.AddServiceEndpoint(GetType(IEcho), New NetTcpBinding(SecurityMode.None), Address)
        Host.Open()
        Dim Factory As New ChannelFactory(Of IEcho)(New NetTcpBinding(SecurityMode.None), Address)
        Dim Channel = Factory.CreateChannel()
        Try
            ' Outside any OperationContextScope, no header is readable.
            Assert.Null(MFTMsgHeader(Of String).Current("User"))
            Using New OperationContextScope(CType(Channel, IContextChannel))
                MFTMsgHeader(Of String).Current("User") = "first"
                MFTMsgHeader(Of String).Current("User") = "second"
                ' The second assignment replaces the first rather than adding to it: only one
                ' "User" header is left, and the service reads "second".
                Assert.Equal(1, OperationContext.Current.OutgoingMessageHeaders.Where(Function(h) h.Name = "User").Count)
                Assert.Equal("second", Channel.EchoHeader())
            End Using
            ' Once the scope is disposed, the next call carries no header and the service returns
            ' Nothing.
            Assert.Null(Channel.EchoHeader())
        Finally
            ' The client, factory and host are aborted rather than closed when the test tears
            ' down.
            CType(Channel, IClientChannel).Abort()
            Factory.Abort()
            Host.Abort()
        End Try
    End Sub

    <Theory>
    <InlineData("8.1.25", &H8011900)>
    Public Sub ClientVersionIntPacksTheVersionString(Version As String, Expected As Integer)
        ' The expected integer is checked as written against the value derived from the version
        ' string.
        Dim Request As New MFTHubRequest With {.ClientVersionString = Version}
        Assert.Equal(Expected, Request.ClientVersionInt)
    End Sub

    <Fact>
    Public Sub ContractsRoundTripThroughTheSerializer()
        Dim Pkg As New MFTFileStatusPkg With {.RequestId = Guid.NewGuid, .SystemMessage = "hello", .TotalItemsAvailable = 7,
            .RuleSets = New List(Of MFTRuleSetStatus) From {RuleSet("RS")}, .FileItems = New List(Of MFTFileStatus) From {FileItem("a.txt")},
            .Alerts = New List(Of MFTAlert) From {New MFTAlert With {.Message = "m", .EventTime = #2024-05-01 10:00#}},
            .JobStatistics = New List(Of MFTJobStatistics) From {New MFTJobStatistics With {.ExecId = 4}}}
        ' Queued actions are filled in so that the round trip also covers the nested ActionsQueued
        ' dictionaries.
        Pkg.RuleSets(0).RuleSetStatistics.ActionsQueued = Queued(2)
        Pkg.FileItems(0).ActionsQueued = Queued(1)
        Dim Request As New MFTHubRequest With {.RequestId = Guid.NewGuid, .RequestType = MFTHubRequest.RequestTypes.EnableRuleSet,
            .ClientVersionString = "8.1.25", .RequesterMachine = "pc1", .GuidList = New List(Of Guid) From {Guid.NewGuid},
            .MachineModel = New MFTMachineModel With {.ComputerName = "pc1",
                .ListenConnections = New List(Of MFTListenModel) From {New MFTListenModel With {.ListenPort = 8080}},
                .OutboundConnections = New List(Of MFTOutboundConnectionModel) From {New MFTOutboundConnectionModel With {.AccessName = "a"}}}}
        Dim Updates As New MFTDBUpdates With {.DBUpdates = New List(Of MFTDBUpdate) From {New MFTDBUpdate With {.ChangeType = MFTDBUpdate.MFTDBUpdate_Types.RuleSet}},
            .TriggerModel = New TriggerModel With {.TriggerName = "T"}}

        Assert.Equal(Pkg.ToString, RoundTrip(Pkg).ToString)
        Assert.Equal(Request.ToString, RoundTrip(Request).ToString)
        ' ClientVersionInt still matches after deserializing. It is either carried in the data or
        ' derived again from ClientVersionString.
        Assert.Equal(&H8011900, RoundTrip(Request).ClientVersionInt)
        Assert.Equal(Updates.ToString, RoundTrip(Updates).ToString)
    End Sub

End Class
