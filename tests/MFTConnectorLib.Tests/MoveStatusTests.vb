''' <summary>
''' Checks how MFTFileStatusPkg.MoveStatus splits one reply into packets whose ClassSize stays
''' within a budget. Sample builds a reply with two rule sets and three files. Split from Samples
''' calls MoveStatus on it until a packet carries EndOfReply, and Layout turns the packets into a
''' pattern such as "RF|RF|F". The assertions require items to keep their order across packets and
''' only the first packet to carry StartOfReply. They also require EndOfReply on exactly one packet,
''' with the source package left with no flags and no FileItems once drained.
''' </summary>
Public Class MoveStatusTests

    Private Shared Function Sample() As MFTFileStatusPkg
        Return New MFTFileStatusPkg With {
            .RequestId = Guid.NewGuid, .Flags = Flags.StartOfReply Or Flags.SubscribedStatus, .LicensedOrgName = "Org",
            .RuleSets = New List(Of MFTRuleSetStatus) From {RuleSet("RS1"), RuleSet("RS2")},
            .FileItems = New List(Of MFTFileStatus) From {FileItem("f1.txt"), FileItem("f2.txt"), FileItem("f3.txt")}}
    End Function

    Private Shared Function Layout(Packets As List(Of MFTFileStatusPkg)) As String
        ' Writes one R per rule set and one F per file, with "|" between packets. A single packet
        ' holding two rule sets and three files gives "RRFFF", and a null list counts as zero.
        Return String.Join("|", Packets.Select(Function(p) New String("R"c, If(p.RuleSets?.Count, 0)) & New String("F"c, If(p.FileItems?.Count, 0))))
    End Function

    <Fact>
    Public Sub SplitsReplyIntoPacketsWithinBudget()
        Dim Pkg = Sample()
        Dim AllRuleSets = Pkg.RuleSets.ToList, AllFiles = Pkg.FileItems.ToList
        ' Measures the fixed part of a packet with the same org name as the source, so the budget
        ' below leaves room for exactly one rule set and one file.
        Dim Header = New MFTFileStatusPkg With {.LicensedOrgName = "Org"}.ClassSize
        ' Room for one rule set and one file: the second rule set waits while a file still rides along.
        Dim Budget = Header + AllRuleSets(0).ClassSize + AllFiles(0).ClassSize + 10

        Dim Packets = Split(Pkg, Budget)

        Assert.Equal("RF|RF|F", Layout(Packets))
        Assert.All(Packets, Sub(p) Assert.True(p.ClassSize <= Budget))
        Assert.Equal(AllRuleSets, Packets.SelectMany(Function(p) If(p.RuleSets, New List(Of MFTRuleSetStatus))))
        Assert.Equal(AllFiles, Packets.SelectMany(Function(p) If(p.FileItems, New List(Of MFTFileStatus))))
        ' Packets after the first keep SubscribedStatus without StartOfReply, and only the last
        ' packet adds EndOfReply.
        Assert.Equal(New Flags() {Flags.StartOfReply Or Flags.SubscribedStatus, Flags.SubscribedStatus, Flags.SubscribedStatus Or Flags.EndOfReply},
                     Packets.Select(Function(p) p.Flags).ToArray)
        ' Draining the reply leaves the source package with its flags cleared and FileItems set to
        ' Nothing.
        Assert.Equal(Flags.None, Pkg.Flags)
        Assert.Null(Pkg.FileItems)
    End Sub

    <Theory>
    <InlineData(0, "RRFFF")>
    <InlineData(-1, "RRFF|F")>
    Public Sub WholeRemainderGoesInOnePacketOnlyWhenItFits(Slack As Integer, Expected As String)
        Dim Pkg = Sample()
        ' With Slack 0 the budget equals the whole reply, so it goes out as one packet. With -1
        ' the reply is one byte short, so the last file moves to a second packet.
        Dim Packets = Split(Pkg, Pkg.ClassSize + Slack)
        Assert.Equal(Expected, Layout(Packets))
        ' EndOfReply is masked out because with Slack 0 the single first packet also ends the
        ' reply.
        Assert.Equal(Flags.StartOfReply Or Flags.SubscribedStatus, Packets.First.Flags And Not Flags.EndOfReply)
        Assert.Equal(1, Packets.Where(Function(p) p.Flags.HasFlag(Flags.EndOfReply)).Count)
    End Sub

    <Theory>
    <InlineData(0, False)>
    <InlineData(1, True)>
    Public Sub SystemStatisticsMoveOnlyWhenSmallerThanWhatIsLeft(Extra As Integer, Moves As Boolean)
        ' The rule set goes first, so the packet is no longer empty and the large file waits.
        Dim SysStats = Stats("system"), First = RuleSet("RS1")
        Dim Pkg As New MFTFileStatusPkg With {.SystemStatistics = SysStats, .RuleSets = New List(Of MFTRuleSetStatus) From {First},
            .FileItems = New List(Of MFTFileStatus) From {FileItem(New String("x"c, 400))}}
        Dim Header = New MFTFileStatusPkg().ClassSize

        ' With Extra 0 the room left equals the statistics' size and they stay behind. With Extra
        ' 1 they are strictly smaller than the room left and move.
        Dim Packet = Pkg.MoveStatus(Header + First.ClassSize + SysStats.ClassSize + Extra)

        Assert.Empty(Packet.FileItems)
        Assert.Equal(Moves, Packet.SystemStatistics Is SysStats)
        Assert.Equal(Moves, Pkg.SystemStatistics Is Nothing)
        ' The file that could not fit is still pending, so this packet does not end the reply.
        Assert.False(Packet.Flags.HasFlag(Flags.EndOfReply))
    End Sub

    <Fact>
    Public Sub ItemLargerThanTheBudgetGoesAloneAndTheReplyEnds()
        Dim Big = FileItem(New String("x"c, 400))
        Dim Pkg As New MFTFileStatusPkg With {.FileItems = New List(Of MFTFileStatus) From {FileItem("f1.txt"), Big, FileItem("f3.txt")}}

        ' The budget is one byte too small even for Big alone, yet Big still gets a packet of its
        ' own between its neighbours.
        Dim Packets = Split(Pkg, New MFTFileStatusPkg().ClassSize + Big.ClassSize - 1)

        Assert.Equal("F|F|F", Layout(Packets))
        Assert.Same(Big, Packets(1).FileItems.Single)
        Assert.True(Packets.Last.Flags.HasFlag(Flags.EndOfReply))
    End Sub

End Class
