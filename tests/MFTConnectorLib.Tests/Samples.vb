' Small sample records and helpers shared by the tests.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)> ' MFTConnector.TraceSerializedSizes is shared

Module Samples

    Function Stats(Name As String) As MFTRootStats
        Return New MFTRootStats With {.RuleSetName = Name, .AgentName = "A1", .ServerName = "S1", .RootPath = "C:\x", .ItemsAdded = 3}
    End Function

    Function RuleSet(Name As String) As MFTRuleSetStatus
        Return New MFTRuleSetStatus With {.RuleSetId = Guid.NewGuid, .RuleSetName = Name, .RuleSetStatistics = Stats(Name)}
    End Function

    Function FileItem(Name As String) As MFTFileStatus
        Return New MFTFileStatus With {.FileName = Name, .FileSize = 1234, .SubfolderPath = "docs"}
    End Function

    ''' <summary>
    ''' Builds a queue map keyed by priority. A repeated priority makes Dictionary.Add throw.
    ''' </summary>
    Function Queued(ParamArray Priorities As Byte()) As Dictionary(Of Byte, MFTActionsQueued)
        Dim d As New Dictionary(Of Byte, MFTActionsQueued)
        For Each p In Priorities
            d.Add(p, New MFTActionsQueued With {.Priority = p})
        Next
        Return d
    End Function

    ''' <summary>Calls MoveStatus until a packet carries EndOfReply (at most 50 packets).</summary>
    Function Split(Pkg As MFTFileStatusPkg, Budget As Integer) As List(Of MFTFileStatusPkg)
        Dim Packets As New List(Of MFTFileStatusPkg)
        Do
            Packets.Add(Pkg.MoveStatus(Budget))
        Loop Until (Packets.Last.Flags And MFTFileStatusPkg.MFTFileStatusPkg_Flags.EndOfReply) <> 0 OrElse Packets.Count = 50
        Return Packets
    End Function

    Function FreePort() As Integer
        ' Port 0 lets the OS choose a free port. The listener is stopped before returning, so the
        ' port is only likely to stay free.
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
    End Function

    Function RoundTrip(Of T)(Item As T) As T
        Dim Serializer As New DataContractSerializer(GetType(T))
        Using Stream As New MemoryStream()
            Serializer.WriteObject(Stream, Item)
            ' The stream is rewound so that ReadObject reads what WriteObject just wrote.
            Stream.Position = 0
            Return CType(Serializer.ReadObject(Stream), T)
        End Using
    End Function

End Module
