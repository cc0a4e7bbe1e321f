''' <summary>
''' Checks Clone on the status records: which nested records and dictionaries become new instances,
''' which are dropped, and which are shared. Records are built with the Stats, Queued, FileItem and
''' RuleSet helpers. Assert.NotSame proves that a nested part was copied rather than shared, and
''' Assert.Equal then proves its values came across.
''' </summary>
Public Class CloneTests

    <Fact>
    Public Sub RootStatsCloneDropsFolderScansAndCopiesQueuedActions()
        Dim Original = Stats("RS")
        Original.ActiveFolderScans = New Dictionary(Of String, MFTEnums.QueuedFolderScan_Flags) From {{"D:\data", MFTEnums.QueuedFolderScan_Flags.Full}}
        Original.ActionsQueued = Queued(1, 5)

        Dim Copy = Original.Clone()

        ' The clone drops ActiveFolderScans entirely. ActionsQueued gets a new dictionary with the
        ' same keys and a new MFTActionsQueued for each entry.
        Assert.Null(Copy.ActiveFolderScans)
        Assert.NotSame(Original.ActionsQueued, Copy.ActionsQueued)
        Assert.Equal(Original.ActionsQueued.Keys, Copy.ActionsQueued.Keys)
        Assert.NotSame(Original.ActionsQueued(5), Copy.ActionsQueued(5))
        Assert.Equal(Original.ItemsAdded, Copy.ItemsAdded)
    End Sub

    <Fact>
    Public Sub EmptyQueuedActionsAreSharedNotCopied()
        Dim Root = Stats("RS")
        Root.ActionsQueued = Queued()
        Dim File = FileItem("a.txt")
        File.ActionsQueued = Queued()
        ' An empty ActionsQueued dictionary is handed to the clone as the same instance. A change
        ' to it through either record is seen by both.
        Assert.Same(Root.ActionsQueued, Root.Clone().ActionsQueued)
        Assert.Same(File.ActionsQueued, File.Clone().ActionsQueued)
    End Sub

    <Fact>
    Public Sub FileStatusCloneCopiesQueuedActionsKeyedByPriority()
        Dim Original = FileItem("a.txt")
        Original.ActionsQueued = New Dictionary(Of Byte, MFTActionsQueued) From {{9, New MFTActionsQueued With {.Priority = 2}}}
        Dim Copy = Original.Clone()
        Assert.Equal("a.txt", Copy.FileName)
        ' The copy is keyed by each entry's Priority, not by its old key. The entry stored under 9
        ' with Priority 2 ends up under key 2.
        Assert.Equal(New Byte() {2}, Copy.ActionsQueued.Keys)
        Assert.NotSame(Original.ActionsQueued(9), Copy.ActionsQueued(2))
    End Sub

    <Fact>
    Public Sub NestedRecordsAreClonedNotShared()
        Dim RuleSetItem = RuleSet("RS")
        Dim Server As New MFTServerStatus With {.ServerName = "S1", .ServerStatistics = Stats("S")}
        Dim Volume As New MFTVolStats With {.VolumePath = "D:\", .VolumeStatistics = Stats("V")}
        Dim Group As New MFTRuleSetGroupStatus With {.GroupName = "G", .GroupStatistics = Stats("G")}
        Dim Subfolder As New MFTSubfolderStatus With {.Subfolder = "docs", .ActionsQueued = New MFTActionsQueued With {.Priority = 3}}
        Dim Connection As New MFTConnectionStatus With {.ClientMachineName = "c", .exData = New SPICommonLib4.SPIExceptionData("down")}
        Dim JobStats As New MFTJobStatistics With {.ExecId = 7}

        ' Each record type's nested statistics are copied. Group statistics keep their
        ' RuleSetName, subfolder queued actions keep their Priority, exception data keeps its
        ' Message, and job statistics keep their ExecId.
        Assert.NotSame(RuleSetItem.RuleSetStatistics, RuleSetItem.Clone().RuleSetStatistics)
        Assert.NotSame(Server.ServerStatistics, Server.Clone().ServerStatistics)
        Assert.NotSame(Volume.VolumeStatistics, Volume.Clone().VolumeStatistics)
        Assert.NotSame(Group.GroupStatistics, Group.Clone().GroupStatistics)
        Assert.Equal("G", Group.Clone().GroupStatistics.RuleSetName)
        Assert.NotSame(Subfolder.ActionsQueued, Subfolder.Clone().ActionsQueued)
        Assert.Equal(3, Subfolder.Clone().ActionsQueued.Priority)
        Assert.NotSame(Connection.exData, Connection.Clone().exData)
        Assert.Equal("down", Connection.Clone().exData.Message)
        Assert.NotSame(JobStats, JobStats.Clone())
        Assert.Equal(7, JobStats.Clone().ExecId)
    End Sub

    <Fact>
    Public Sub TraceRequestCloneIsANewRequest()
        Dim Original As New MFTTraceRequest With {.JobDisplayId = "Job 1", .RequestType = MFTTraceRequest.RequestTypes.TraceStart}
        Dim Copy = Original.Clone()
        ' A cloned trace request gets a RequestId of its own but keeps JobDisplayId and
        ' RequestType.
        Assert.NotEqual(Original.RequestId, Copy.RequestId)
        Assert.Equal(Original.JobDisplayId, Copy.JobDisplayId)
        Assert.Equal(Original.RequestType, Copy.RequestType)
    End Sub

End Class
