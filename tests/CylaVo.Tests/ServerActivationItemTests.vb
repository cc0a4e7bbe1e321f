''' <summary>
''' Tests ServerActivationItem as a row of the activation grid: its product names, the
''' AllowActivate, AllowDeactivate and IsUnactivated rules, and the PropertyChanged notifications
''' its setters raise. Watch attaches a recorder after a row is built, so each test compares only
''' the names raised by the changes it makes afterwards. The theories list the rule cases one per
''' row of InlineData, so a change to a rule shows up as the failing row.
''' </summary>
Public Class ServerActivationItemTests

    ''' <summary>
    ''' Returns the live list that the handler fills. It is attached after the object initializer
    ''' has run, so the setup assignments are never recorded.
    ''' </summary>
    Private Shared Function Watch(item As ServerActivationItem) As List(Of String)
        Dim raised As New List(Of String)
        AddHandler item.PropertyChanged, Sub(sender, e) raised.Add(e.PropertyName)
        Return raised
    End Function

    ' The job: a grid row shows the product names, offers Activate, and after activation offers Deactivate,
    ' telling its bindings which columns and buttons to refresh.
    <Fact>
    Public Sub GridRowActivatesAndShowsProductNames()
        Dim item As New ServerActivationItem With {.ComputerName = "WS1", .Type = "Workstation", .Status = "Unactivated"}
        ' The expected full name is the short name plus the ProductVersion of the assembly that
        ' holds ServerActivationItem.
        Dim version As String = FileVersionInfo.GetVersionInfo(GetType(ServerActivationItem).Assembly.Location).ProductVersion
        ' No ProductId is set here, so these names come from the row's default product.
        Assert.Equal("Collection Export", item.ProductShortName)
        Assert.Equal("Collection Export " & version, item.ProductFullName)
        Assert.True(item.AllowActivate)
        Assert.False(item.AllowDeactivate)
        Assert.True(item.IsUnactivated)

        Dim raised = Watch(item)
        item.IsActivated = True
        item.Status = "Activated"
        ' Order is checked too: IsActivated raises itself, then AllowDeactivate, then
        ' AllowActivate, while Status raises only its own name.
        Assert.Equal({"IsActivated", "AllowDeactivate", "AllowActivate", "Status"}, raised)
        Assert.False(item.AllowActivate)
        Assert.True(item.AllowDeactivate)
        Assert.False(item.IsUnactivated)

        item.ProductId = SPICommon.ProductIds.MFTHub
        Assert.Equal("MFT Hub " & version, item.ProductFullName)
    End Sub

    ''' <summary>
    ''' These rows show the rules. An activated row never allows Activate. "Unknown Type" allows it
    ''' only when FromPrimaryLicense is set. ANAF_BlockActivate blocks a Server.
    ''' ANAF_BlockClientActivate leaves a Server allowed and blocks a Workstation, except for the
    ''' MFTHub product.
    ''' </summary>
    <Theory>
    <InlineData(False, "Server", False, SPILicense.Activations_Flags.None, SPICommon.ProductIds.CollectionExportTelerik, True)>
    <InlineData(True, "Server", False, SPILicense.Activations_Flags.None, SPICommon.ProductIds.CollectionExportTelerik, False)>
    <InlineData(False, "Unknown Type", False, SPILicense.Activations_Flags.None, SPICommon.ProductIds.CollectionExportTelerik, False)>
    <InlineData(False, "Unknown Type", True, SPILicense.Activations_Flags.None, SPICommon.ProductIds.CollectionExportTelerik, True)>
    <InlineData(False, "Server", False, SPILicense.Activations_Flags.ANAF_BlockActivate, SPICommon.ProductIds.CollectionExportTelerik, False)>
    <InlineData(False, "Server", False, SPILicense.Activations_Flags.ANAF_BlockClientActivate, SPICommon.ProductIds.CollectionExportTelerik, True)>
    <InlineData(False, "Workstation", False, SPILicense.Activations_Flags.ANAF_BlockClientActivate, SPICommon.ProductIds.CollectionExportTelerik, False)>
    <InlineData(False, "Workstation", False, SPILicense.Activations_Flags.ANAF_BlockClientActivate, SPICommon.ProductIds.MFTHub, True)>
    <InlineData(False, "Workstation", False, SPILicense.Activations_Flags.None, SPICommon.ProductIds.CollectionExportTelerik, True)>
    Public Sub AllowActivateFollowsStateTypeFlagsAndWorkstationRule(activated As Boolean, type As String, fromPrimary As Boolean,
            flags As SPILicense.Activations_Flags, product As SPICommon.ProductIds, expected As Boolean)
        Dim item As New ServerActivationItem With {.ProductId = product, .IsActivated = activated, .Type = type,
            .FromPrimaryLicense = fromPrimary, .ActivationFlags = flags}
        Assert.Equal(expected, item.AllowActivate)
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub AllowDeactivateIsTheActiveStateWhateverTheFlags(activated As Boolean)
        ' Both block flags and an unknown type are set, yet AllowDeactivate still equals
        ' IsActivated.
        Dim item As New ServerActivationItem With {.IsActivated = activated, .Type = "Unknown Type",
            .ActivationFlags = SPILicense.Activations_Flags.ANAF_BlockActivate Or SPILicense.Activations_Flags.ANAF_BlockClientActivate}
        Assert.Equal(activated, item.AllowDeactivate)
    End Sub

    ''' <summary>
    ''' The Status comparison is case-sensitive, so "deactivated" still counts as unactivated. An
    ''' activated row is never unactivated, whatever its Status.
    ''' </summary>
    <Theory>
    <InlineData(False, "deactivated", True)>
    <InlineData(False, "Deactivated", False)>
    <InlineData(True, "", False)>
    Public Sub IsUnactivatedExcludesOnlyActiveAndExactlyDeactivated(activated As Boolean, status As String, expected As Boolean)
        Dim item As New ServerActivationItem With {.IsActivated = activated, .Status = status}
        Assert.Equal(expected, item.IsUnactivated)
    End Sub

    <Theory>
    <InlineData("ProductId", SPICommon.ProductIds.MFTHub, "ProductId,ProductShortName,ProductFullName")>
    <InlineData("IsActivated", True, "IsActivated,AllowDeactivate,AllowActivate")>
    Public Sub SetterRaisesItsNames(propertyName As String, value As Object, expected As String)
        Dim item As New ServerActivationItem()
        Dim raised = Watch(item)
        ' CallByName assigns the property by its name, so one theory covers several setters. The
        ' boxed InlineData value is converted to the property's type on assignment.
        CallByName(item, propertyName, CallType.Let, value)
        Assert.Equal(expected, String.Join(",", raised))
    End Sub

    <Fact>
    Public Sub ExpirationStringRaisesOnlyOnAChange()
        Dim item As New ServerActivationItem()
        Dim raised = Watch(item)
        item.ExpirationString = ""
        item.ExpirationString = "2030-12-31"
        item.ExpirationString = "2030-12-31"
        item.ExpirationString = "2031-01-31"
        ' Only real changes are counted. Assigning the value the new row already holds raises
        ' nothing, and so does repeating a value. That leaves one notification for the first date
        ' and one for the second.
        Assert.Equal({"ExpirationString", "ExpirationString"}, raised)
    End Sub

End Class
