' The example's hub mode: starts the stand-in MFT hub on 127.0.0.1, opens MELRADEXHubClient with a
' callback object, makes each call of the hub contract and prints every reply and callback.
Module HubMode

    ''' <summary>Receives the hub's callbacks and prints them.</summary>
    <CallbackBehavior(UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
    Public Class PrintingCallback
        Implements ISPIHubCallback

        ''' <summary>
        ''' Set by CallbackStatuses only for a packet flagged EndOfReply. Run waits on it before
        ''' reading RuleSetsReceived. As an AutoResetEvent, a single WaitOne consumes the signal.
        ''' </summary>
        Public ReadOnly EndOfStatuses As New AutoResetEvent(False)
        ''' <summary>
        ''' Set on each CallbackSPISerialized. Run waits on it at the end for the answer to the
        ''' one-way SendSPISerialized.
        ''' </summary>
        Public ReadOnly SerializedArrived As New AutoResetEvent(False)
        ''' <summary>
        ''' Collects the rule sets from every status packet received. The lock is needed because
        ''' ConcurrencyMode.Multiple lets callbacks run on several threads at once.
        ''' </summary>
        Public ReadOnly RuleSetsReceived As New List(Of MFTRuleSetStatus)

        ''' <summary>
        ''' A reply split over several packets adds the rule sets of each packet but signals only
        ''' once, on the packet that carries EndOfReply. A packet whose RuleSets is Nothing adds
        ''' nothing.
        ''' </summary>
        Public Sub CallbackStatuses(FileStatusPkg As MFTFileStatusPkg) Implements ISPIHubCallback.CallbackStatuses
            Show("<< CallbackStatuses", FileStatusPkg)
            SyncLock RuleSetsReceived
                If FileStatusPkg.RuleSets IsNot Nothing Then RuleSetsReceived.AddRange(FileStatusPkg.RuleSets)
            End SyncLock
            If (FileStatusPkg.Flags And MFTFileStatusPkg.MFTFileStatusPkg_Flags.EndOfReply) <> 0 Then EndOfStatuses.Set()
        End Sub

        ''' <summary>
        ''' The returned string goes back to the hub as the answer to this callback. The other
        ''' callbacks with a reply return the same text.
        ''' </summary>
        Public Function CallbackStatusesWithReply(FileStatusPkg As MFTFileStatusPkg) As String Implements ISPIHubCallback.CallbackStatusesWithReply
            Show("<< CallbackStatusesWithReply", FileStatusPkg)
            Return "received"
        End Function

        Public Function CallbackDBUpdates(MFTDBUpdates As MFTDBUpdates) As String Implements ISPIHubCallback.CallbackDBUpdates
            Show("<< CallbackDBUpdates", MFTDBUpdates)
            Return "received"
        End Function

        Public Function CallbackHubResponse(Response As MFTHubResponse) As String Implements ISPIHubCallback.CallbackHubResponse
            Show("<< CallbackHubResponse", Response)
            Return "received"
        End Function

        Public Sub CallbackSPISerialized(SPISerialized As SPISerialized) Implements ISPIHubCallback.CallbackSPISerialized
            ' Unwrap turns the SPISerialized back into the object it carries, so that object's own
            ' ToString is printed.
            Show("<< CallbackSPISerialized " & SPISerialized.ClassName, SerializedForm.Unwrap(SPISerialized))
            SerializedArrived.Set()
        End Sub

        Public Function CallbackSPISerializedWithReply(SPISerialized As SPISerialized) As SPISerialized Implements ISPIHubCallback.CallbackSPISerializedWithReply
            Show("<< CallbackSPISerializedWithReply " & SPISerialized.ClassName, SerializedForm.Unwrap(SPISerialized))
            ' Sends the same wrapped message back as the reply.
            Return SPISerialized
        End Function
    End Class

    ''' <summary>
    ''' Show is called from Run's thread and from callback threads. The lock keeps each blank line,
    ''' title and body together in the output.
    ''' </summary>
    Private ReadOnly PrintLock As New Object

    Private Sub Show(Title As String, Item As Object)
        SyncLock PrintLock
            Console.WriteLine()
            Console.WriteLine(Title)
            ' The tests show that FileStatusRequest and HubRequest return Nothing, with the answer
            ' arriving by callback; such replies print as acknowledged. TrimEnd drops trailing
            ' line breaks from a multi-line ToString.
            Console.WriteLine(If(Item Is Nothing, "(Nothing: acknowledged)", Item.ToString.TrimEnd))
        End SyncLock
    End Sub

    ''' <summary>hub [port] [RuleSet=name | Machine=name] ...; port 0 (the default) takes a free one.</summary>
    Function Run(args As String()) As Integer
        Dim Port As Integer = 0
        ' A numeric first argument is taken as the port and removed. For "hub 9000 RuleSet=A",
        ' Port is 9000 and args becomes {"RuleSet=A"}. For "hub RuleSet=A", TryParse fails, sets
        ' Port to 0, and every argument stays.
        If args.Length > 0 AndAlso Integer.TryParse(args(0), Port) Then args = args.Skip(1).ToArray
        ' The prefix matches in any case, and Substring(8) drops its 8 characters, so
        ' "ruleset=Payroll" gives "Payroll". Arguments that match neither prefix are ignored.
        Dim RuleSets = args.Where(Function(a) a.StartsWith("RuleSet=", StringComparison.OrdinalIgnoreCase)).Select(Function(a) a.Substring(8)).ToList
        Dim Machines = args.Where(Function(a) a.StartsWith("Machine=", StringComparison.OrdinalIgnoreCase)).Select(Function(a) a.Substring(8)).ToList
        ' Defaults apply to each list separately, when no argument of that kind was given.
        If RuleSets.Count = 0 Then RuleSets.AddRange({"Payroll", "Archive", "Backups"})
        If Machines.Count = 0 Then Machines.AddRange({"FILESRV1", "FILESRV2"})

        ' The tests show that a budget of 1000 splits the reply for the three default rule sets
        ' into two packets, so EndOfReply comes on the second.
        Using Hub As New StandInHub(RuleSets, Machines) With {.PacketBudget = 1000}
            Hub.Open(Port)
            ' Address is read after Open, so it holds the port actually taken, including one
            ' picked for port 0.
            Console.WriteLine("Stand-in hub listening on {0}", Hub.Address)
            Dim Callback As New PrintingCallback
            ' The InstanceContext wraps Callback, so the hub's callbacks arrive over the same
            ' net.tcp connection. Security is off, matching the hub's own binding in the tests.
            Dim Client As New MELRADEXHubClient(New InstanceContext(Callback), New NetTcpBinding(SecurityMode.None), New EndpointAddress(Hub.Address))
            Client.Open()
            Try
                Show(">> GetServiceStatus (reply)", Client.GetServiceStatus(Guid.NewGuid, 0, Environment.MachineName, "8.1.25", 0))

                Show(">> FileStatusRequest QueryRuleSets (reply)", Client.FileStatusRequest(New MFTFileStatusRequest With {
                    .RequestId = Guid.NewGuid, .CommandType = MFTFileStatusRequest.CommandTypes.QueryRuleSets}))
                ' The rule set ids used below come from the packets just received.
                If Not Callback.EndOfStatuses.WaitOne(10000) Then Console.WriteLine("no EndOfReply within 10 s")
                ' First is Nothing when no packet arrived in time or no packet carried rule sets.
                ' The requests below then send Guid.Empty.
                Dim First = Callback.RuleSetsReceived.FirstOrDefault
                Show(">> HubRequest MachineQuery (reply)", Client.HubRequest(New MFTHubRequest With {
                    .RequestId = Guid.NewGuid, .RequestType = MFTHubRequest.RequestTypes.MachineQuery, .ServerId = 1}))
                Show(">> HubRequest DisableRuleSet (reply)", Client.HubRequest(New MFTHubRequest With {
                    .RequestId = Guid.NewGuid, .RequestType = MFTHubRequest.RequestTypes.DisableRuleSet, .RuleSetId = If(First?.RuleSetId, Guid.Empty)}))
                ' A fresh Guid matches no rule set, so this shows the hub's answer to an unknown
                ' id.
                Show(">> HubRequest EnableRuleSet of an unknown id (reply)", Client.HubRequest(New MFTHubRequest With {
                    .RequestId = Guid.NewGuid, .RequestType = MFTHubRequest.RequestTypes.EnableRuleSet, .RuleSetId = Guid.NewGuid}))

                Show(">> UIUpdates (reply)", Client.UIUpdates(New MFTDBUpdates With {.RequestId = Guid.NewGuid,
                    .DBUpdates = New List(Of MFTDBUpdate) From {New MFTDBUpdate With {.ChangeType = MFTDBUpdate.MFTDBUpdate_Types.RuleSet}}}))
                ' DBUpdates is left Nothing here to show the answer when there are no changes.
                Show(">> UIUpdates without changes (reply)", Client.UIUpdates(New MFTDBUpdates With {.RequestId = Guid.NewGuid}))
                Show(">> TraceRequest TraceStart (reply)", Client.TraceRequest(New MFTTraceRequest With {.RequestType = MFTTraceRequest.RequestTypes.TraceStart}))
                Show(">> TraceRequest TraceStop (reply)", Client.TraceRequest(New MFTTraceRequest With {.RequestType = MFTTraceRequest.RequestTypes.TraceStop}))
                ' A second TraceStop, after the first, shows the answer when no trace is running.
                Show(">> TraceRequest TraceStop again (reply)", Client.TraceRequest(New MFTTraceRequest With {.RequestType = MFTTraceRequest.RequestTypes.TraceStop}))

                ' Wrap packs the typed request into an SPISerialized. The reply comes back wrapped
                ' and is unwrapped for printing.
                Dim Wrapped = SerializedForm.Wrap(New MFTHubRequest With {.RequestId = Guid.NewGuid, .RequestType = MFTHubRequest.RequestTypes.MachineQuery, .ServerId = 2})
                Show(">> SendSPISerializedWithReply MFTHubRequest (reply)", SerializedForm.Unwrap(Client.SendSPISerializedWithReply(Wrapped)))
                Client.SendSPISerialized(SerializedForm.Wrap(New MFTFileStatusRequest With {.RequestId = Guid.NewGuid,
                    .CommandType = MFTFileStatusRequest.CommandTypes.QueryRuleSets, .RuleSetId = If(First?.RuleSetId, Guid.Empty)}))
                ' A timeout is only reported, and Run still returns 0.
                If Not Callback.SerializedArrived.WaitOne(10000) Then Console.WriteLine("no CallbackSPISerialized within 10 s")
                Return 0
            Finally
                ' Closing a client can hang under Mono: the example aborts it.
                Client.Abort()
            End Try
        End Using
    End Function

End Module
