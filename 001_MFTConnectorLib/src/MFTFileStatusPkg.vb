' A serializable reply packet that carries status lists (rule set groups, rule sets, computer
' groups, servers, volumes, root paths, files, subfolders, alerts, completed actions, job
' statistics), two single objects and scalar counts and licence fields. ToString writes a
' multi-line trace of the scalars and then each non-empty list. ClassSize estimates the packet's
' size by adding fixed overhead, string bytes and each child's own ClassSize. MoveStatus uses that
' estimate to cut a large package into successive packets under a byte budget, taking items off
' the front of the source's lists. It is called repeatedly on the same source until a returned
' packet carries EndOfReply.
Imports System.Runtime.Serialization
Imports SPICommonLib4

''' <summary>
''' DataContract with explicit Order values fixes the member order on the wire. Renumbering a member
''' changes the serialized layout that the other side expects.
''' </summary>
<DataContract>
Public Class MFTFileStatusPkg

    <DataMember(Order:=1)> Public Property RequestId As Guid
    ''' <summary>
    ''' A bit set from the nested enum. MoveStatus rewrites the StartOfReply and EndOfReply bits on
    ''' both the source and each returned packet, and keeps the other bits.
    ''' </summary>
    <DataMember(Order:=2)> Public Property Flags As MFTFileStatusPkg_Flags

    <DataMember(Order:=3)> Public Property RuleSets As List(Of MFTRuleSetStatus)
    <DataMember(Order:=4)> Public Property ServerItems As List(Of MFTServerStatus)
    <DataMember(Order:=5)> Public Property VolumeItems As List(Of MFTVolStats)
    <DataMember(Order:=6)> Public Property RootPathItems As List(Of MFTRootStats)
    <DataMember(Order:=7)> Public Property FileItems As List(Of MFTFileStatus)
    <DataMember(Order:=8)> Public Property Alerts As List(Of MFTAlert)
    <DataMember(Order:=9)> Public Property CompletedActions As List(Of MFTCompletedAction)
    ''' <summary>
    ''' Has no ClassSize of its own. Its size is estimated from the length of its ToString, both in
    ''' ClassSize and in MoveStatus.
    ''' </summary>
    <DataMember(Order:=10)> Public Property SPIExData As SPIExceptionData
    <DataMember(Order:=11)> Public Property SubfolderItems As List(Of MFTSubfolderStatus)
    ''' <summary>
    ''' A single object, not a list, so MoveStatus moves it whole into one packet or leaves it for a
    ''' later one.
    ''' </summary>
    <DataMember(Order:=12)> Public Property SystemStatistics As MFTRootStats
    ''' <summary>
    ''' Scalar members like this are copied into every packet by the MemberwiseClone in MoveStatus,
    ''' not split across packets.
    ''' </summary>
    <DataMember(Order:=13)> Public Property NumOfflineMachines As Integer

    <DataMember(Order:=14)> Public Property FileStateRecordsAdded As Long

    <DataMember(Order:=16)> Public Property TotalResolvedAlerts As Integer
    <DataMember(Order:=17)> Public Property NumOfflineVolumes As Integer
    ''' <summary>
    ''' Included in ClassSize, so a long message raises the fixed overhead of every packet cut by
    ''' MoveStatus.
    ''' </summary>
    <DataMember(Order:=18)> Public Property SystemMessage As String
    <DataMember(Order:=19)> Public Property LicensedOrgName As String
    <DataMember(Order:=20)> Public Property LicensedOrgId As Integer
    ''' <summary>
    ''' Repeated unchanged in every packet, because MoveStatus splits only the lists and the two
    ''' single objects.
    ''' </summary>
    <DataMember(Order:=21)> Public Property TotalItemsAvailable As Integer
    <DataMember(Order:=22)> Public Property RequesterConnectorId As Guid
    <DataMember(Order:=23)> Public Property RuleSetGroups As List(Of MFTRuleSetGroupStatus)
    <DataMember(Order:=24)> Public Property JobStatistics As List(Of MFTJobStatistics)
    <DataMember(Order:=25)> Public Property NumSystemUnresolvedAlerts As Integer
    <DataMember(Order:=26)> Public Property ComputerGroups As List(Of MFTComputerGroup)

    ''' <summary>
    ''' Writes three header lines of scalars and an optional message line, then one section per list
    ''' that is non-null and non-empty. Each section has a count header, and each item sits between
    ''' line breaks. Sections come in a fixed order that differs from the declaration order.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' 2048 is only the initial capacity; the builder grows for large packets with many items.
        Dim sb As New System.Text.StringBuilder(2048)
        sb.AppendFormat("MFTFileStatusPkg RequestId={0}", RequestId)
        sb.AppendFormat(", TotalItemsAvailable={0:n0}", TotalItemsAvailable)
        sb.AppendFormat(", Flags={0}", Flags.ToString)
        sb.AppendFormat(", ClassSize={0:n0}", ClassSize)
        ' The serialized size is computed only when the shared trace switch is on. ClassSize, on
        ' the previous line, is always computed and walks every child.
        If MFTConnector.TraceSerializedSizes Then sb.AppendFormat(", SerializedSize={0:n0}", MFTConnector.SerializedSize(Of MFTFileStatusPkg)(Me))
        sb.Append(Environment.NewLine)
        sb.AppendFormat("NumOfflineMachines={0:n0}", NumOfflineMachines)
        sb.AppendFormat(", NumOfflineVolumes={0:n0}", NumOfflineVolumes)
        sb.AppendFormat(", NumSystemUnresolvedAlerts={0:n0}", NumSystemUnresolvedAlerts)
        sb.AppendFormat(", TotalResolvedAlerts={0:n0}", TotalResolvedAlerts)
        sb.Append(Environment.NewLine)
        sb.AppendFormat("FileStateRecordsAdded={0:n0}", FileStateRecordsAdded)
        sb.AppendFormat(", LicensedOrgId={0}", LicensedOrgId)
        sb.AppendFormat(", LicensedOrgName={0}", LicensedOrgName)
        sb.AppendFormat(", RequesterConnectorId={0}", RequesterConnectorId)
        sb.Append(Environment.NewLine)
        ' Len returns 0 for a Nothing string, so both a null and an empty message skip this line.
        If Len(SystemMessage) > 0 Then
            sb.AppendFormat("SystemMessage={0}", SystemMessage)
            sb.Append(Environment.NewLine)
        End If

        ' A null list and an empty list are treated the same and produce no section.
        If Me.RuleSetGroups IsNot Nothing AndAlso Me.RuleSetGroups.Count > 0 Then
            sb.Append(Environment.NewLine)
            sb.AppendFormat("{0:n0} RuleSetGroups:", Me.RuleSetGroups.Count)
            For Each gi As MFTRuleSetGroupStatus In Me.RuleSetGroups
                sb.Append(Environment.NewLine)
                sb.Append(gi.ToString)
                sb.Append(Environment.NewLine)
            Next
        End If
        If Me.RuleSets IsNot Nothing AndAlso Me.RuleSets.Count > 0 Then
            sb.Append(Environment.NewLine)
            sb.AppendFormat("{0:n0} RuleSets:", Me.RuleSets.Count)
            For Each rs As MFTRuleSetStatus In Me.RuleSets
                sb.Append(Environment.NewLine)
                sb.Append(rs.ToString)
                sb.Append(Environment.NewLine)
            Next
        End If
        If Me.ComputerGroups IsNot Nothing AndAlso Me.ComputerGroups.Count > 0 Then
            sb.Append(Environment.NewLine)
            sb.AppendFormat("{0:n0} ComputerGroups:", Me.ComputerGroups.Count)
            For Each cg As MFTComputerGroup In Me.ComputerGroups
                sb.Append(Environment.NewLine)
                sb.Append(cg.ToString)
                sb.Append(Environment.NewLine)
            Next
        End If
        If Me.ServerItems IsNot Nothing AndAlso Me.ServerItems.Count > 0 Then
            sb.Append(Environment.NewLine)
            sb.AppendFormat("{0:n0} ServerItems:", Me.ServerItems.Count)
            For Each sv As MFTServerStatus In Me.ServerItems
                sb.Append(Environment.NewLine)
                sb.Append(sv.ToString)
                sb.Append(Environment.NewLine)
            Next
        End If
        If Me.VolumeItems IsNot Nothing AndAlso Me.VolumeItems.Count > 0 Then
            sb.Append(Environment.NewLine)
            sb.AppendFormat("{0:n0} VolumeItems:", Me.VolumeItems.Count)
            For Each v As MFTVolStats In Me.VolumeItems
                sb.Append(Environment.NewLine)
                sb.Append(v.ToString)
                sb.Append(Environment.NewLine)
            Next
        End If
        If Me.RootPathItems IsNot Nothing AndAlso Me.RootPathItems.Count > 0 Then
            sb.Append(Environment.NewLine)
            sb.AppendFormat("{0:n0} RootPathItems:", Me.RootPathItems.Count)
            For Each rpi As MFTRootStats In Me.RootPathItems
                sb.Append(Environment.NewLine)
                sb.Append(rpi.ToString)
                sb.Append(Environment.NewLine)
            Next
        End If
        If Me.FileItems IsNot Nothing AndAlso Me.FileItems.Count > 0 Then
            sb.Append(Environment.NewLine)
            sb.AppendFormat("{0:n0} FileItems:", Me.FileItems.Count)
            For Each fi As MFTFileStatus In Me.FileItems
                sb.Append(Environment.NewLine)
                sb.Append(fi.ToString)
                sb.Append(Environment.NewLine)
            Next
        End If
        If Me.SubfolderItems IsNot Nothing AndAlso Me.SubfolderItems.Count > 0 Then
            sb.Append(Environment.NewLine)
            sb.AppendFormat("{0:n0} SubfolderItems:", Me.SubfolderItems.Count)
            For Each si As MFTSubfolderStatus In Me.SubfolderItems
                sb.Append(Environment.NewLine)
                sb.Append(si.ToString)
                sb.Append(Environment.NewLine)
            Next
        End If
        If Me.Alerts IsNot Nothing AndAlso Me.Alerts.Count > 0 Then
            sb.Append(Environment.NewLine)
            sb.AppendFormat("{0:n0} Alerts:", Me.Alerts.Count)
            For Each v As MFTAlert In Me.Alerts
                sb.Append(Environment.NewLine)
                sb.Append(v.ToString)
                sb.Append(Environment.NewLine)
            Next
        End If
        If Me.CompletedActions IsNot Nothing AndAlso Me.CompletedActions.Count > 0 Then
            sb.Append(Environment.NewLine)
            sb.AppendFormat("{0:n0} CompletedActions:", Me.CompletedActions.Count)
            For Each ca As MFTCompletedAction In Me.CompletedActions
                sb.Append(Environment.NewLine)
                sb.Append(ca.ToString)
                sb.Append(Environment.NewLine)
            Next
        End If

        ' SystemStatistics is a single object, so its section has a label but no count.
        If SystemStatistics IsNot Nothing Then
            sb.Append(Environment.NewLine)
            sb.Append("SystemStatistics: ")
            sb.Append(Me.SystemStatistics.ToString)
            sb.Append(Environment.NewLine)
        End If

        ' Unlike the list sections above, this header has no item count.
        If JobStatistics IsNot Nothing AndAlso JobStatistics.Count > 0 Then
            sb.Append(Environment.NewLine)
            sb.Append("JobStatistics: ")
            For Each js As MFTJobStatistics In JobStatistics
                sb.Append(Environment.NewLine)
                sb.Append(js.ToString)
                sb.Append(Environment.NewLine)
            Next
        End If

        ' Exception data is appended without a label, using whatever its own ToString produces.
        If SPIExData IsNot Nothing Then
            sb.Append(Environment.NewLine)
            sb.Append(Me.SPIExData.ToString)
            sb.Append(Environment.NewLine)
        End If

        Return sb.ToString
    End Function

    '''<summary>Estimated in-memory size of this class, including all the child structures</summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            ' The fixed constants here sum to 144 bytes, counted for every packet regardless of
            ' content.
            Dim wkint As Integer = 32
            wkint += 88
            wkint += 8
            wkint += 16
            'this does not seem to count a couple of overhead bytes for the flags field
            Dim utf8 As New System.Text.UTF8Encoding
            ' String concatenation with & treats Nothing as empty, so null strings add 0 bytes.
            ' For example, SystemMessage "abc" and a null LicensedOrgName add 4 + 3 = 7, giving
            ' 151 for a packet with no children.
            wkint += 4 + utf8.GetByteCount(Me.SystemMessage & Me.LicensedOrgName & "")

            ' Every list follows the same pattern: null adds nothing, otherwise each item adds its
            ' own ClassSize. The total is recomputed on every read, and MoveStatus reads it on
            ' both the source and the clone.
            If Me.RuleSetGroups IsNot Nothing Then
                For Each gi As MFTRuleSetGroupStatus In Me.RuleSetGroups
                    wkint += gi.ClassSize
                Next
            End If

            If Me.RuleSets IsNot Nothing Then
                For Each rs As MFTRuleSetStatus In Me.RuleSets
                    wkint += rs.ClassSize
                Next
            End If
            If Me.ComputerGroups IsNot Nothing Then
                For Each cg As MFTComputerGroup In Me.ComputerGroups
                    wkint += cg.ClassSize
                Next
            End If
            If Me.ServerItems IsNot Nothing Then
                For Each sr As MFTServerStatus In Me.ServerItems
                    wkint += sr.ClassSize
                Next
            End If
            If Me.VolumeItems IsNot Nothing Then
                For Each v As MFTVolStats In Me.VolumeItems
                    wkint += v.ClassSize
                Next
            End If
            If Me.RootPathItems IsNot Nothing Then
                For Each rtp As MFTRootStats In Me.RootPathItems
                    wkint += rtp.ClassSize
                Next
            End If
            If Me.FileItems IsNot Nothing Then
                For Each fi As MFTFileStatus In Me.FileItems
                    wkint += fi.ClassSize
                Next
            End If
            If Me.SubfolderItems IsNot Nothing Then
                For Each sf As MFTSubfolderStatus In Me.SubfolderItems
                    wkint += sf.ClassSize
                Next
            End If
            If Me.Alerts IsNot Nothing Then
                For Each v As MFTAlert In Me.Alerts
                    wkint += v.ClassSize
                Next
            End If
            If Me.CompletedActions IsNot Nothing Then
                For Each ca As MFTCompletedAction In Me.CompletedActions
                    wkint += ca.ClassSize
                Next
            End If
            If Me.JobStatistics IsNot Nothing Then
                For Each js As MFTJobStatistics In Me.JobStatistics
                    wkint += js.ClassSize
                Next
            End If
            If Me.SystemStatistics IsNot Nothing Then
                wkint += Me.SystemStatistics.ClassSize
            End If
            If Me.SPIExData IsNot Nothing Then
                ' Estimated as 256 plus 2 bytes per character of its ToString. MoveStatus uses the
                ' same formula, so the two must stay in step or its budget will drift.
                wkint += 256 + Len(Me.SPIExData.ToString) * 2
            End If
            Return wkint
        End Get
    End Property

    ''' <summary>
    ''' Splits off one reply packet that fits BytesAvail and removes what it took from Me; an item
    ''' larger than BytesAvail goes first in a packet of its own. Callers call it again on the same
    ''' instance until the returned packet carries EndOfReply. Items keep their order across packets.
    ''' </summary>
    Public Function MoveStatus(ByVal BytesAvail As Integer) As MFTFileStatusPkg
        ' MemberwiseClone is shallow, so the clone starts out pointing at the same list objects as
        ' Me. Each branch below therefore detaches one side's references before anything is moved.
        Dim wkret As MFTFileStatusPkg = CType(Me.MemberwiseClone, MFTFileStatusPkg)
        ' The clone is taken before this line, so only the packet returned by the first call keeps
        ' StartOfReply. Every later packet is cloned from Me after the bit is cleared.
        Me.Flags = Me.Flags And Not MFTFileStatusPkg_Flags.StartOfReply
        With wkret
            ' Me.ClassSize measures everything still left in Me, including overhead. If it fits,
            ' the clone keeps Me's original lists and objects unchanged and is the final packet.
            If Me.ClassSize <= BytesAvail Then 'we can fit the entire remainder in this packet
                'do not chop the source list. Caller is responsible for cleaning it up.
                Me.RuleSetGroups = Nothing
                Me.RuleSets = Nothing
                Me.ComputerGroups = Nothing
                Me.ServerItems = Nothing
                Me.VolumeItems = Nothing
                Me.RootPathItems = Nothing
                Me.FileItems = Nothing
                Me.SubfolderItems = Nothing
                Me.Alerts = Nothing
                Me.CompletedActions = Nothing
                Me.JobStatistics = Nothing
                Me.SystemStatistics = Nothing
                Me.SPIExData = Nothing
                ' Resetting Me to None means that a further call sees no lists. That call falls
                ' into this branch again and returns another overhead-only packet marked
                ' EndOfReply.
                Me.Flags = MFTFileStatusPkg_Flags.None
                .Flags = .Flags Or MFTFileStatusPkg_Flags.EndOfReply
            Else 'pull off what we can into the clone
                ' Cleared in case the source carried the bit, so an intermediate packet never
                ' looks final.
                .Flags = .Flags And Not MFTFileStatusPkg_Flags.EndOfReply
                .RuleSetGroups = Nothing
                .RuleSets = Nothing
                .ComputerGroups = Nothing
                .ServerItems = Nothing
                .VolumeItems = Nothing
                .RootPathItems = Nothing
                .FileItems = Nothing
                .SubfolderItems = Nothing
                .Alerts = Nothing
                .CompletedActions = Nothing
                .JobStatistics = Nothing
                .SystemStatistics = Nothing
                .SPIExData = Nothing
                ' With the lists and both single objects detached, .ClassSize is only the overhead
                ' plus strings. For example, with BytesAvail 1000 and overhead 151, BytesAvail
                ' becomes 849. If overhead alone exceeds BytesAvail, the value goes negative and
                ' still serves as itemBudget.
                BytesAvail -= .ClassSize 'class overhead, flags etc.
                ' While BytesAvail is still itemBudget, the packet holds no item yet. An item larger
                ' than the budget is then taken anyway, so every packet moves something and the reply
                ' ends.
                Dim itemBudget As Integer = BytesAvail

                'serialize any RuleSetGroups that will fit
                If Me.RuleSetGroups IsNot Nothing AndAlso Me.RuleSetGroups.Count > 0 Then
                    ' The clone gets a new list even when nothing ends up moving. A list that is
                    ' non-empty in Me therefore arrives in the packet as an empty list rather than
                    ' Nothing.
                    .RuleSetGroups = New List(Of MFTRuleSetGroupStatus)
                    Dim idx As Integer = -1
                    ' Items are taken from the front. The first one that does not fit in a packet
                    ' that already holds an item ends this list, and the remaining budget passes to
                    ' the next list, so a later list can still add smaller items to this packet.
                    For i As Integer = 0 To Me.RuleSetGroups.Count - 1
                        Dim gi As MFTRuleSetGroupStatus = Me.RuleSetGroups.Item(i)
                        Dim gs As Integer = gi.ClassSize
                        ' Worked trace with budget 849 and items sized 500, 400 and 300: 500 is
                        ' taken (349 left), then 400 > 349 with an item already taken, so the loop
                        ' exits. If the first item were 900, it would be taken anyway, leaving
                        ' -51. Every later item in every later list then fails this test, so an
                        ' oversized item travels alone.
                        If gs > BytesAvail AndAlso BytesAvail < itemBudget Then Exit For
                        .RuleSetGroups.Add(gi)
                        idx = i
                        BytesAvail -= gs
                    Next
                    If idx >= 0 Then
                        ' Removes exactly the moved prefix, so the next call resumes at the first
                        ' item not taken and order is kept.
                        Me.RuleSetGroups.RemoveRange(0, idx + 1)
                    End If
                End If
                'serialize any rulesets that will fit
                If Me.RuleSets IsNot Nothing AndAlso Me.RuleSets.Count > 0 Then
                    ' Runs after RuleSetGroups with the budget that loop left. Lists earlier in
                    ' this sequence therefore get first claim on each packet's space.
                    .RuleSets = New List(Of MFTRuleSetStatus)
                    Dim idx As Integer = -1
                    For i As Integer = 0 To Me.RuleSets.Count - 1
                        Dim rs As MFTRuleSetStatus = Me.RuleSets.Item(i)
                        Dim rss As Integer = rs.ClassSize
                        If rss > BytesAvail AndAlso BytesAvail < itemBudget Then Exit For
                        .RuleSets.Add(rs)
                        idx = i
                        BytesAvail -= rss
                    Next
                    If idx >= 0 Then
                        Me.RuleSets.RemoveRange(0, idx + 1)
                    End If
                End If
                ' Same front-taking rule as above. With a budget at or below zero, only the first
                ' item of the first non-empty list is taken, so each call moves exactly one item.
                If Me.ComputerGroups IsNot Nothing AndAlso Me.ComputerGroups.Count > 0 Then
                    .ComputerGroups = New List(Of MFTComputerGroup)
                    Dim idx As Integer = -1
                    For i As Integer = 0 To Me.ComputerGroups.Count - 1
                        Dim cg As MFTComputerGroup = Me.ComputerGroups.Item(i)
                        Dim cgs As Integer = cg.ClassSize
                        If cgs > BytesAvail AndAlso BytesAvail < itemBudget Then Exit For
                        .ComputerGroups.Add(cg)
                        idx = i
                        BytesAvail -= cgs
                    Next
                    If idx >= 0 Then
                        Me.ComputerGroups.RemoveRange(0, idx + 1)
                    End If
                End If
                'serialize any Servers that will fit
                If Me.ServerItems IsNot Nothing AndAlso Me.ServerItems.Count > 0 Then
                    ' If an earlier list used up the budget, this list still gets a new empty list
                    ' in the packet, and all of Me's items stay for the next call.
                    .ServerItems = New List(Of MFTServerStatus)
                    Dim idx As Integer = -1
                    For i As Integer = 0 To Me.ServerItems.Count - 1
                        Dim server As MFTServerStatus = Me.ServerItems.Item(i)
                        Dim serverlen As Integer = server.ClassSize
                        If serverlen > BytesAvail AndAlso BytesAvail < itemBudget Then Exit For
                        .ServerItems.Add(server)
                        idx = i
                        BytesAvail -= serverlen
                    Next
                    If idx >= 0 Then
                        Me.ServerItems.RemoveRange(0, idx + 1)
                    End If
                End If

                'serialize any volumes that will fit
                If Me.VolumeItems IsNot Nothing AndAlso Me.VolumeItems.Count > 0 Then
                    ' The index starts at -1, so when the first item does not fit, RemoveRange is
                    ' skipped and Me's volume list stays intact.
                    .VolumeItems = New List(Of MFTVolStats)
                    Dim vidx As Integer = -1
                    For i As Integer = 0 To Me.VolumeItems.Count - 1
                        Dim vol As MFTVolStats = Me.VolumeItems.Item(i)
                        Dim vollen As Integer = vol.ClassSize
                        If vollen > BytesAvail AndAlso BytesAvail < itemBudget Then Exit For
                        .VolumeItems.Add(vol)
                        vidx = i
                        BytesAvail -= vollen
                    Next
                    If vidx >= 0 Then
                        Me.VolumeItems.RemoveRange(0, vidx + 1)
                    End If
                End If
                'serialize any rootpaths that will fit
                If Me.RootPathItems IsNot Nothing AndAlso Me.RootPathItems.Count > 0 Then
                    ' The packet's lists hold the same item objects that are removed from Me;
                    ' items are moved by reference, not copied.
                    .RootPathItems = New List(Of MFTRootStats)
                    Dim idx As Integer = -1
                    For i As Integer = 0 To Me.RootPathItems.Count - 1
                        Dim rtp As MFTRootStats = Me.RootPathItems.Item(i)
                        Dim lenrtp As Integer = rtp.ClassSize
                        If lenrtp > BytesAvail AndAlso BytesAvail < itemBudget Then Exit For
                        .RootPathItems.Add(rtp)
                        idx = i
                        BytesAvail -= lenrtp
                    Next
                    If idx >= 0 Then
                        Me.RootPathItems.RemoveRange(0, idx + 1)
                    End If
                End If
                'serialize any files that will fit
                If Me.FileItems IsNot Nothing AndAlso Me.FileItems.Count > 0 Then
                    ' File items follow the same rule: take from the front until the first
                    ' non-fitting item once the packet holds something.
                    .FileItems = New List(Of MFTFileStatus)
                    Dim idx As Integer = -1
                    For i As Integer = 0 To Me.FileItems.Count - 1
                        Dim sts As MFTFileStatus = Me.FileItems.Item(i)
                        Dim leninfo As Integer = sts.ClassSize
                        If leninfo > BytesAvail AndAlso BytesAvail < itemBudget Then Exit For
                        .FileItems.Add(sts)
                        idx = i
                        BytesAvail -= leninfo
                    Next
                    If idx >= 0 Then
                        Me.FileItems.RemoveRange(0, idx + 1)
                    End If
                End If

                'serialize any subfolders that will fit
                If Me.SubfolderItems IsNot Nothing AndAlso Me.SubfolderItems.Count > 0 Then
                    ' The comparison is strict (greater than), so an item whose size exactly
                    ' equals the remaining budget is taken and leaves 0.
                    .SubfolderItems = New List(Of MFTSubfolderStatus)
                    Dim idx As Integer = -1
                    For i As Integer = 0 To Me.SubfolderItems.Count - 1
                        Dim fld As MFTSubfolderStatus = Me.SubfolderItems.Item(i)
                        Dim lenfld As Integer = fld.ClassSize
                        If lenfld > BytesAvail AndAlso BytesAvail < itemBudget Then Exit For
                        .SubfolderItems.Add(fld)
                        idx = i
                        BytesAvail -= lenfld
                    Next
                    If idx >= 0 Then
                        Me.SubfolderItems.RemoveRange(0, idx + 1)
                    End If
                End If

                'serialize any alerts that will fit
                If Me.Alerts IsNot Nothing AndAlso Me.Alerts.Count > 0 Then
                    ' Alerts come after the structural lists, so in a tight budget they are the
                    ' first to spill into later packets.
                    .Alerts = New List(Of MFTAlert)
                    Dim idx As Integer = -1
                    For i As Integer = 0 To Me.Alerts.Count - 1
                        Dim a As MFTAlert = Me.Alerts.Item(i)
                        Dim aln As Integer = a.ClassSize
                        If aln > BytesAvail AndAlso BytesAvail < itemBudget Then Exit For
                        .Alerts.Add(a)
                        idx = i
                        BytesAvail -= aln
                    Next
                    If idx >= 0 Then
                        Me.Alerts.RemoveRange(0, idx + 1)
                    End If
                End If

                'serialize any completed actions that will fit
                If Me.CompletedActions IsNot Nothing AndAlso Me.CompletedActions.Count > 0 Then
                    ' Same pattern. Any item left behind keeps its position at the front of Me's
                    ' list for the next packet.
                    .CompletedActions = New List(Of MFTCompletedAction)
                    Dim idx As Integer = -1
                    For i As Integer = 0 To Me.CompletedActions.Count - 1
                        Dim a As MFTCompletedAction = Me.CompletedActions.Item(i)
                        Dim aln As Integer = a.ClassSize
                        If aln > BytesAvail AndAlso BytesAvail < itemBudget Then Exit For
                        .CompletedActions.Add(a)
                        idx = i
                        BytesAvail -= aln
                    Next
                    If idx >= 0 Then
                        Me.CompletedActions.RemoveRange(0, idx + 1)
                    End If
                End If

                'serialize any job stats that will fit
                If Me.JobStatistics IsNot Nothing AndAlso Me.JobStatistics.Count > 0 Then
                    ' Job statistics are the last list considered, before the two single objects
                    ' below.
                    .JobStatistics = New List(Of MFTJobStatistics)
                    Dim jdx As Integer = -1
                    For i As Integer = 0 To Me.JobStatistics.Count - 1
                        Dim js As MFTJobStatistics = Me.JobStatistics.Item(i)
                        Dim jsn As Integer = js.ClassSize
                        If jsn > BytesAvail AndAlso BytesAvail < itemBudget Then Exit For
                        .JobStatistics.Add(js)
                        jdx = i
                        BytesAvail -= jsn
                    Next
                    If jdx >= 0 Then
                        Me.JobStatistics.RemoveRange(0, jdx + 1)
                    End If
                End If

                ' The single statistics object moves only when its size is strictly below the
                ' remaining budget or the packet holds no item yet. Otherwise it stays in Me for a
                ' later packet.
                If Me.SystemStatistics IsNot Nothing Then
                    Dim systemStatsLen As Integer = Me.SystemStatistics.ClassSize
                    ' Unlike the lists, this uses strict less-than. For example, with 200 bytes
                    ' left and statistics of exactly 200, they stay behind unless no item has
                    ' moved yet.
                    If systemStatsLen < BytesAvail OrElse BytesAvail = itemBudget Then
                        .SystemStatistics = Me.SystemStatistics
                        Me.SystemStatistics = Nothing
                        BytesAvail -= systemStatsLen
                    End If
                End If
                If Me.SPIExData IsNot Nothing Then
                    ' Recomputes the same estimate ClassSize uses for exception data. Because it
                    ' is evaluated before the move, the subtraction matches what ClassSize would
                    ' have added.
                    Dim spiExDataLen As Integer = 256 + Len(Me.SPIExData.ToString) * 2
                    If spiExDataLen < BytesAvail OrElse BytesAvail = itemBudget Then
                        .SPIExData = Me.SPIExData
                        Me.SPIExData = Nothing
                        BytesAvail -= spiExDataLen
                    End If
                End If
                ' Marks the final packet only when every list in Me is null or empty and both
                ' single objects have moved. Otherwise the returned packet is intermediate and the
                ' caller must call again.
                If (Me.RuleSets Is Nothing OrElse Me.RuleSets.Count = 0) AndAlso
                    (Me.RuleSetGroups Is Nothing OrElse Me.RuleSetGroups.Count = 0) AndAlso
                    (Me.ComputerGroups Is Nothing OrElse Me.ComputerGroups.Count = 0) AndAlso
                    (Me.ServerItems Is Nothing OrElse Me.ServerItems.Count = 0) AndAlso
                    (Me.VolumeItems Is Nothing OrElse Me.VolumeItems.Count = 0) AndAlso
                    (Me.RootPathItems Is Nothing OrElse Me.RootPathItems.Count = 0) AndAlso
                    (Me.FileItems Is Nothing OrElse Me.FileItems.Count = 0) AndAlso
                    (Me.SubfolderItems Is Nothing OrElse Me.SubfolderItems.Count = 0) AndAlso
                    (Me.Alerts Is Nothing OrElse Me.Alerts.Count = 0) AndAlso
                    (Me.CompletedActions Is Nothing OrElse Me.CompletedActions.Count = 0) AndAlso
                    (Me.JobStatistics Is Nothing OrElse Me.JobStatistics.Count = 0) AndAlso
                    Me.SystemStatistics Is Nothing AndAlso
                    Me.SPIExData Is Nothing Then
                    .Flags = .Flags Or MFTFileStatusPkg_Flags.EndOfReply
                    ' Me is cleared so that a stray further call returns an overhead-only packet,
                    ' as in the fit branch, with no StartOfReply.
                    Me.Flags = MFTFileStatusPkg_Flags.None
                End If
            End If
        End With
        ' The returned packet is a separate object, but it shares item objects with the caller's
        ' original lists.
        Return wkret
    End Function

    ''' <summary>
    ''' The Flags attribute makes combined values print as comma-separated names in ToString, and
    ''' requires the members to be distinct bits.
    ''' </summary>
    <Flags()>
    Public Enum MFTFileStatusPkg_Flags As Integer
        None = 0
        ''' <summary>
        ''' MoveStatus never sets this bit; it only clears it on the source after the first clone.
        ''' </summary>
        StartOfReply = &H1
        ''' <summary>
        ''' Set by MoveStatus on the packet that empties the source, and cleared on every
        ''' intermediate packet.
        ''' </summary>
        EndOfReply = &H2
        ''' <summary>
        ''' These remaining bits pass through MoveStatus untouched and are copied into every packet
        ''' of a reply.
        ''' </summary>
        SubscribedStatus = &H4
        FilteredByRuleSet = &H8
        FilteredByRootPath = &H10
        FilteredByServer = &H20
    End Enum
End Class
