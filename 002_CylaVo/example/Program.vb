''' <summary>
''' Builds one ServerActivationItem row for each argument "Computer:Type:State:Flags[:Product]" (State is
''' Activated, Deactivated or Unactivated; Flags and Product are names or numbers), then changes each row
''' the way the activation grid does and prints its rules and the change notifications it raised.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("usage: CylaVoExample.exe Computer:Type:State:Flags[:Product] ...")
            Console.WriteLine("e.g.   CylaVoExample.exe ""SRV1:Server:Unactivated:None"" ""WS1:Workstation:Unactivated:ANAF_BlockClientActivate""")
            Return 1
        End If
        For Each arg As String In args
            Dim parts As String() = arg.Split(":"c)
            Dim item As New CylaVo.ServerActivationItem()
            item.ComputerName = parts(0)
            item.Type = parts(1)
            item.Status = parts(2)
            item.IsActivated = (parts(2) = "Activated")
            item.ActivationFlags = CType([Enum].Parse(GetType(SPILicenseLib4.SPILicense.Activations_Flags), parts(3)), SPILicenseLib4.SPILicense.Activations_Flags)
            Print("row", item)

            Dim raised As New List(Of String)
            AddHandler item.PropertyChanged, Sub(sender, e) raised.Add(e.PropertyName)
            If parts.Length > 4 Then
                item.ProductId = CType([Enum].Parse(GetType(SPICommonLib4.SPICommon.ProductIds), parts(4)), SPICommonLib4.SPICommon.ProductIds)
            End If
            ' Flip the activation, as the Activate/Deactivate buttons do, then set the expiration twice.
            item.IsActivated = Not item.IsActivated
            item.Status = If(item.IsActivated, "Activated", "Deactivated")
            item.ExpirationString = "2030-12-31"
            item.ExpirationString = "2030-12-31"
            Print("changed", item)
            Console.WriteLine("  notified: " & String.Join(", ", raised))
        Next
        Return 0
    End Function

    Private Sub Print(caption As String, item As CylaVo.ServerActivationItem)
        Console.WriteLine("{0} {1} [{2}, {3}, {4}] {5}: AllowActivate={6} AllowDeactivate={7} IsUnactivated={8}",
                          caption, item.ComputerName, item.Type, item.Status, item.ActivationFlags, item.ProductFullName,
                          item.AllowActivate, item.AllowDeactivate, item.IsUnactivated)
    End Sub

End Module
