''' <summary>
''' Runs MELRADEXHubClient end to end against StandInHub over net.tcp. RecordingCallback queues
''' every callback object in the order it arrives, and NextReceived takes the next one or fails
''' after 10 s. The tests show that FileStatusRequest and HubRequest return Nothing and that their
''' answers come back as callbacks. Wrapped SPISerialized messages travel in both directions. A call
''' with no listener ends in a communication error within 30 s instead of blocking.
''' </summary>
Public Class HubClientTests

    ' The client's callback contract is SPIHubProxy.ISPIHubCallback; a plain ISPIHubCallback here would
    ' name the service's own copy in the root namespace.
    <CallbackBehavior(UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
    Public Class RecordingCallback
        Implements SPIHubProxy.ISPIHubCallback
        ''' <summary>
        ''' Callbacks run on WCF threads, which ConcurrencyMode.Multiple allows to overlap, while
        ''' the test thread takes from the collection. BlockingCollection handles both sides and
        ''' keeps the order in which items were added.
        ''' </summary>
        Public ReadOnly Received As New BlockingCollection(Of Object)

        Public Sub CallbackStatuses(FileStatusPkg As MFTFileStatusPkg) Implements SPIHubProxy.ISPIHubCallback.CallbackStatuses
            Received.Add(FileStatusPkg)
        End Sub
        Public Function CallbackStatusesWithReply(FileStatusPkg As MFTFileStatusPkg) As String Implements SPIHubProxy.ISPIHubCallback.CallbackStatusesWithReply
            Received.Add(FileStatusPkg)
            Return "ok"
        End Function
        Public Function CallbackDBUpdates(MFTDBUpdates As MFTDBUpdates) As String Implements SPIHubProxy.ISPIHubCallback.CallbackDBUpdates
            Received.Add(MFTDBUpdates)
            Return "ok"
        End Function
        Public Function CallbackHubResponse(Response As MFTHubResponse) As String Implements SPIHubProxy.ISPIHubCallback.CallbackHubResponse
            Received.Add(Response)
            Return "ok"
        End Function
        Public Sub CallbackSPISerialized(SPISerialized As SPISerialized) Implements SPIHubProxy.ISPIHubCallback.CallbackSPISerialized
            Received.Add(SPISerialized)
        End Sub
        Public Function CallbackSPISerializedWithReply(SPISerialized As SPISerialized) As SPISerialized Implements SPIHubProxy.ISPIHubCallback.CallbackSPISerializedWithReply
            Received.Add(SPISerialized)
            Return SPISerialized
        End Function

        Public Function NextReceived() As Object
            Dim Item As Object = Nothing
            ' TryTake waits up to 10000 ms, so a missing callback fails the test instead of
            ' hanging it.
            Assert.True(Received.TryTake(Item, 10000), "no callback within 10 s")
            Return Item
        End Function
    End Class

    ''' <summary>
    ''' Wrapping the callback in an InstanceContext makes the client duplex. The hub's callbacks
    ''' reach RecordingCallback over the same connection.
    ''' </summary>
    Private Shared Function Connect(Address As String, Callback As RecordingCallback) As MELRADEXHubClient
        Dim Client As New MELRADEXHubClient(New InstanceContext(Callback), New NetTcpBinding(SecurityMode.None), New EndpointAddress(Address))
        Client.Open()
        Return Client
    End Function

    <Fact>
    Public Sub HubAnswersRequestsThroughTheCallback()
        Using Hub As New StandInHub({"Payroll", "Archive", "Backups"}, {"FILESRV1"}) With {.PacketBudget = 1000}
            Hub.Open(0)
            Dim Callback As New RecordingCallback
            Dim Client = Connect(Hub.Address, Callback)
            Try
                Dim StatusRequest As New MFTFileStatusRequest With {.RequestId = Guid.NewGuid, .CommandType = MFTFileStatusRequest.CommandTypes.QueryRuleSets}
                ' The direct reply is Nothing. The status arrives as CallbackStatuses packets.
                Assert.Null(Client.FileStatusRequest(StatusRequest))
                Dim Packets As New List(Of MFTFileStatusPkg)
                Do
                    Packets.Add(CType(Callback.NextReceived(), MFTFileStatusPkg))
                Loop Until Packets.Last.Flags.HasFlag(MFTFileStatusPkg.MFTFileStatusPkg_Flags.EndOfReply)
                Assert.Equal(2, Packets.Count)
                Assert.All(Packets, Sub(p) Assert.Equal(StatusRequest.RequestId, p.RequestId))
                Dim Names = Packets.SelectMany(Function(p) p.RuleSets).Select(Function(r) r.RuleSetName)
                ' Names keep their configured order across the packet boundary.
                Assert.Equal({"Payroll", "Archive", "Backups"}, Names)

                Dim Archive = Packets.SelectMany(Function(p) p.RuleSets).First(Function(r) r.RuleSetName = "Archive")
                Dim Request As New MFTHubRequest With {.RequestId = Guid.NewGuid, .RequestType = MFTHubRequest.RequestTypes.DisableRuleSet, .RuleSetId = Archive.RuleSetId}
                ' The disable request also returns Nothing, and its answer comes through
                ' CallbackHubResponse.
                Assert.Null(Client.HubRequest(Request))
                ' The response echoes RequestId and RequestType and names the rule set in its
                ' Message.
                Dim Reply = CType(Callback.NextReceived(), MFTHubResponse)
                Assert.Equal(Request.RequestId, Reply.RequestId)
                Assert.Equal(MFTHubRequest.RequestTypes.DisableRuleSet, Reply.RequestType)
                Assert.Equal("Rule set 'Archive' is now Disabled.", Reply.Message)
                Assert.False(Reply.IsWarning)
            Finally
                Client.Abort()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub WrappedMessagesReachTheHubBothWays()
        ' No PacketBudget is set here, so the reply's size depends on the hub's default.
        Using Hub As New StandInHub({"Payroll"}, {"FILESRV1"})
            Hub.Open(0)
            Dim Callback As New RecordingCallback
            Dim Client = Connect(Hub.Address, Callback)
            Try
                Dim Query As New MFTHubRequest With {.RequestId = Guid.NewGuid, .RequestType = MFTHubRequest.RequestTypes.MachineQuery, .ServerId = 1}
                ' The wrapped call is answered synchronously: the reply comes back as an
                ' SPISerialized, which unwraps to an MFTHubResponse describing the hub's machine.
                Dim Reply = CType(SerializedForm.Unwrap(Client.SendSPISerializedWithReply(SerializedForm.Wrap(Query))), MFTHubResponse)
                Assert.Equal("FILESRV1", Reply.MachineModel.ComputerName)

                Client.SendSPISerialized(SerializedForm.Wrap(New MFTFileStatusRequest With {.CommandType = MFTFileStatusRequest.CommandTypes.QueryRuleSets}))
                ' The one-way SendSPISerialized is answered by CallbackSPISerialized with a
                ' wrapped MFTFileStatusPkg. Only one rule set is configured, so Single succeeds.
                Dim Status = CType(SerializedForm.Unwrap(CType(Callback.NextReceived(), SPISerialized)), MFTFileStatusPkg)
                Assert.Equal("Payroll", Status.RuleSets.Single.RuleSetName)
            Finally
                Client.Abort()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub CallWithoutAListeningHubFailsInsteadOfHanging()
        Dim Address = "net.tcp://127.0.0.1:" & FreePort() & "/SPIHub"
        ' The connect and call run in a task so that a hang can be timed. WaitAny returns 0 once
        ' the task completes, faulted or not, and -1 on timeout.
        Dim Attempt = Task.Run(Function() Connect(Address, New RecordingCallback).GetServiceStatus(Guid.Empty, 0, "pc1", "8.1.25", 0))
        Assert.True(Task.WaitAny({Attempt}, 30000) = 0, "the call hangs")
        ' GetBaseException unwraps the AggregateException to the underlying fault. If the call
        ' somehow succeeded, Fault is Nothing, both TypeOf checks are false, and the assert fails.
        Dim Fault = Attempt.Exception?.GetBaseException
        ' Mono reports the refused connection as the SocketException itself, .NET as EndpointNotFoundException.
        Assert.True(TypeOf Fault Is CommunicationException OrElse TypeOf Fault Is Net.Sockets.SocketException, "not a communication error: " & Fault?.ToString)
    End Sub

End Class
