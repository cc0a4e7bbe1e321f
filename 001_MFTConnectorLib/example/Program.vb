' Example for MFTConnectorLib: builds a status reply from a few records and splits it into packets
' with MFTFileStatusPkg.MoveStatus under a byte budget, printing each packet.
'
'   MFTConnectorExample.exe split [budget] [RuleSet=name | File=folder/name | Alert=message] ...
'
' With no records given, a small sample reply is used. The hub mode (HubMode.vb) talks to the
' stand-in MFT hub:
'
'   MFTConnectorExample.exe hub [port] [RuleSet=name | Machine=name] ...
Module Program

    Function Main(args As String()) As Integer
        ' The mode is lower-cased, so "HUB" works. With no arguments the mode is split, and each
        ' mode gets the arguments after the mode word.
        Dim Mode = If(args.Length > 0, args(0).ToLowerInvariant, "split")
        Select Case Mode
            Case "split"
                Return SplitReply(args.Skip(1).ToArray)
            Case "hub"
                Return HubMode.Run(args.Skip(1).ToArray)
            Case Else
                Console.Error.WriteLine("usage: MFTConnectorExample.exe split [budget] [RuleSet=name | File=folder/name | Alert=message] ..." &
                                        Environment.NewLine & "       MFTConnectorExample.exe hub [port] [RuleSet=name | Machine=name] ...")
                ' Exit code 2 marks wrong usage, both here and for an unknown record in
                ' SplitReply.
                Return 2
        End Select
    End Function

    Private Function SplitReply(args As String()) As Integer
        Dim Budget As Integer = 1000
        ' As in hub mode, a numeric first argument is the budget and is removed. Otherwise the
        ' budget stays at 1000.
        If args.Length > 0 AndAlso Integer.TryParse(args(0), Budget) Then args = args.Skip(1).ToArray
        If args.Length = 0 Then args = {"RuleSet=Payroll", "RuleSet=Archive", "File=docs/report.pdf", "File=docs/plan.xlsx", "File=img/logo.png", "Alert=Volume D: is offline"}

        ' The first packet carries StartOfReply. The lists are created here so that the record
        ' loop can Add to them.
        Dim Pkg As New MFTFileStatusPkg With {.RequestId = Guid.NewGuid, .Flags = MFTFileStatusPkg.MFTFileStatusPkg_Flags.StartOfReply,
            .RuleSets = New List(Of MFTRuleSetStatus), .FileItems = New List(Of MFTFileStatus), .Alerts = New List(Of MFTAlert)}
        For Each Arg In args
            ' Splitting into at most 2 parts keeps any further "=" in the value, so "Alert=a=b"
            ' gives the message "a=b". An argument with no "=" gets an empty value.
            Dim Parts = Arg.Split({"="c}, 2)
            Dim Value = If(Parts.Length = 2, Parts(1), "")
            Select Case Parts(0).ToLowerInvariant
                Case "ruleset"
                    Pkg.RuleSets.Add(New MFTRuleSetStatus With {.RuleSetId = Guid.NewGuid, .RuleSetName = Value, .IsEnabled = True})
                Case "file"
                    ' For "docs/report.pdf", Slash is 4, giving FileName "report.pdf" and
                    ' SubfolderPath "docs". With no slash, Slash is -1, the whole value is the
                    ' name, and Max makes the path length 0.
                    Dim Slash = Value.LastIndexOf("/"c)
                    Pkg.FileItems.Add(New MFTFileStatus With {.FileName = Value.Substring(Slash + 1), .SubfolderPath = Value.Substring(0, Math.Max(Slash, 0)),
                        .ModificationDate = Date.UtcNow})
                Case "alert"
                    Pkg.Alerts.Add(New MFTAlert With {.AlertId = Guid.NewGuid, .Message = Value, .EventTime = Date.UtcNow})
                Case Else
                    Console.Error.WriteLine("unknown record: " & Arg)
                    Return 2
            End Select
        Next

        Console.WriteLine("Reply of {0} rule sets, {1} files, {2} alerts, ClassSize={3:n0}; budget {4:n0} bytes a packet",
                          Pkg.RuleSets.Count, Pkg.FileItems.Count, Pkg.Alerts.Count, Pkg.ClassSize, Budget)
        Dim Number As Integer = 0
        Do
            ' Each call returns the next packet for the budget. The loop has no exit but a packet
            ' flagged EndOfReply, so it relies on MoveStatus eventually setting that flag.
            Dim Packet = Pkg.MoveStatus(Budget)
            Number += 1
            Console.WriteLine()
            Console.WriteLine("--- packet {0} ---", Number)
            Console.WriteLine(Packet.ToString)
            If (Packet.Flags And MFTFileStatusPkg.MFTFileStatusPkg_Flags.EndOfReply) <> 0 Then Exit Do
        Loop
        Return 0
    End Function

End Module
