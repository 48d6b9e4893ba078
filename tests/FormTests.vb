''' <summary>J1: opening a document form runs the script's Create, Doc_Initialize and Doc_Show.</summary>
Public Class FormTests

    <Fact>
    Public Sub OpeningASalesInvoice_AddsItsMenuItemsAndValueLists()
        Dim host As New HostRun()
        Dim shown As String = host.Run("open SDInvoice 1")
        ' ToArray keeps order, so the items must come in exactly this order.
        Assert.Equal({"@ComputePercentAmount", "@ComputePercentPricelist", "@ClientCard", "@InterestNoteInfo"}, host.Form.MenuItems.ToArray())
        Assert.Contains("menu: Client card -> @ClientCard", shown)
        ' DealState maps code P to its text; the completion type list is read the other way, from
        ' the text Particular to code D.
        Assert.Equal("Prepayment", host.Form.Proxy.ValueLists("DealState")("P").Text)
        Assert.Equal("D", host.Form.Proxy.ValueLists("SDInvoiceRow.CompletionType").Value("Particular"))
        Assert.Equal(0, host.Form.Proxy.Values("DBType"))
    End Sub

    <Fact>
    Public Sub AFormWithoutRows_GetsNoRowCommands_AndARegisterGetsItsCommands()
        Dim host As New HostRun()
        host.Run("open GRArticle 1")
        ' A register form gets only its own two commands and none of the invoice's.
        Assert.Equal({"@FilterUnused", "@ArchiveRecords"}, host.Form.MenuItems.ToArray())
    End Sub

    <Fact>
    Public Sub WithoutTheModifyRight_ProductionCostsAreNotOffered_AndAddingArticlesIsNotAllowed()
        ' The SAFAccess row gives level 1 on SDConsignmD, and ProductAddForm is set to 5 for
        ' articles.
        Dim host As New HostRun("INSERT INTO SAFAccess VALUES (1, 'DOCUMENT', 'SDConsignmD', 1)", "INSERT INTO SAFUserOption VALUES (0, 'GRArticle', 'ProductAddForm', 5)")
        Dim shown As String = host.Run("open SDConsignmD 2")
        Assert.DoesNotContain("@ComputeProductionCosts", shown)
        ' (NA) after the command marks a menu item that is listed but not allowed.
        Assert.Contains("-> @ShowAddArticles (NA)", shown)
    End Sub

End Class
