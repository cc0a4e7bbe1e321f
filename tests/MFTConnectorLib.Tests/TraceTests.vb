''' <summary>
''' Checks the ToString trace text of the connector's message records. Records supplies one instance
''' of each record type, and the first theory expects each text to show ClassSize. It also expects
''' SerializedSize only while the shared MFTConnector.TraceSerializedSizes switch is on, matching
''' the byte count from DataContractSerializer formatted with n0. The Finally block turns the switch
''' off again for later tests. The second theory checks that labelled lines for Nothing or empty
''' strings are left out.
''' </summary>
Public Class TraceTests

    Public Shared ReadOnly Property Records As IEnumerable(Of Object())
        Get
            Dim Pkg As New MFTFileStatusPkg With {.RuleSets = New List(Of MFTRuleSetStatus) From {RuleSet("RS")},
                .ComputerGroups = New List(Of MFTComputerGroup) From {New MFTComputerGroup}, .SystemStatistics = Stats("sys")}
            Dim Items As Object() = {Pkg, RuleSet("RS"), New MFTServerStatus With {.ServerName = "S1"}, Stats("RS"),
                FileItem("a.txt"), New MFTVolStats With {.VolumePath = "D:\"}, New MFTRuleSetGroupStatus With {.GroupName = "G"},
                New MFTSubfolderStatus With {.Subfolder = "docs"}, New MFTAlert With {.Message = "m"}, New MFTCompletedAction With {.DestPath = "d"},
                New MFTDBUpdate, New TriggerModel With {.TriggerName = "T"}, New TriggerEventModel, New TriggerActionModel With {.ActionName = "Copy"},
                New TriggerEventGroupModel With {.GroupName = "Daily"}, New MFTActionsQueued With {.Priority = 4}, New MFTComputerGroup}
            ' MemberData needs each case as an object array of arguments, so each record is
            ' wrapped alone.
            Return Items.Select(Function(o) New Object() {o})
        End Get
    End Property

    <Theory>
    <MemberData(NameOf(Records))>
    Public Sub ToStringAddsSerializedSizeOnlyWhenTraced(Record As Object)
        ' Serializes the record separately so the expected byte count does not come from ToString
        ' itself.
        Dim Expected = New System.Runtime.Serialization.DataContractSerializer(Record.GetType)
        Dim Bytes As Long
        Using s As New IO.MemoryStream
            Expected.WriteObject(s, Record)
            Bytes = s.Length
        End Using
        Try
            MFTConnector.TraceSerializedSizes = False
            Assert.DoesNotContain("SerializedSize=", Record.ToString)
            ' Record is typed Object, so ClassSize and ToString are bound at run time.
            Assert.Contains(String.Format("ClassSize={0:n0}", Record.ClassSize), Record.ToString)
            MFTConnector.TraceSerializedSizes = True
            ' The regex takes digits plus group or decimal separators, so the comparison works
            ' with the current culture's n0 format.
            Assert.Equal(String.Format("{0:n0}", Bytes), Regex.Match(Record.ToString, "SerializedSize=([0-9.,]+)").Groups(1).Value)
        Finally
            MFTConnector.TraceSerializedSizes = False
        End Try
    End Sub

    <Theory>
    <InlineData(Nothing, False)>
    <InlineData("", False)>
    <InlineData("text", True)>
    Public Sub LinesForEmptyValuesAreLeftOut(Value As String, Shown As Boolean)
        Dim Texts = {
            New MFTFileStatusPkg With {.SystemMessage = Value}.ToString,
            New MFTServiceStatus With {.StatusMessage = Value}.ToString,
            New MFTFileStatusRequest With {.CommandText = Value}.ToString,
            New MFTHubRequest With {.CommandText = Value}.ToString,
            New MFTAlert With {.SourceServerName = Value}.ToString,
            New MFTCompletedAction With {.SourcePath = Value}.ToString,
            New TriggerActionModel With {.ActionText = Value}.ToString}
        ' Zip pairs each label with the text at the same position, so the labels must stay in the
        ' same order as Texts.
        For Each Label In {"SystemMessage=", "StatusMessage=", "CommandText=", "CommandText=", "SourceServerName=", "SourcePath=", "ActionText="}.Zip(Texts, Function(l, t) New With {l, t})
            Assert.Equal(Shown, Label.t.Contains(Label.l))
        Next
        ' The paths of a hub request are left out only when Nothing, as are empty sort fields and group names.
        Assert.Equal(Value IsNot Nothing, New MFTHubRequest With {.SourcePath = Value}.ToString.Contains("SourcePath="))
        Assert.DoesNotContain("SortFields=", New MFTFileStatusRequest With {.SortFields = New List(Of MFTFileStatusRequest.SortFieldValues)}.ToString)
        ' RequesterGroups shows only "(present)" or "(none)", never its value, and an empty string
        ' counts as none.
        Assert.Contains("RequesterGroups=" & If(Shown, "(present)", "(none)"), New MFTHubRequest With {.RequesterGroups = Value}.ToString)
    End Sub

End Class
