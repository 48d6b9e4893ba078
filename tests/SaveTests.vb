''' <summary>J4: the checks of VDocument and Doc_Valid when the user saves.</summary>
Public Class SaveTests

    ''' <summary>
    ''' Wraps a count query so the result appears as "count=N" in the host output, where
    ''' Assert.Contains can find it.
    ''' </summary>
    Private Shared Function Count(host As HostRun, sql As String) As String
        Return host.Run("sql SELECT 'count=' || Count(*) FROM " & sql)
    End Function

    <Fact>
    Public Sub ADocumentThatPasses_IsSaved_AndEmptyRowsAreDropped()
        Dim host As New HostRun()
        ' The trailing newrow stays blank; count 2 is the existing row plus the paper row, so the
        ' blank one is dropped. Total: (25 + 3 × 4.2) × 1.2 = 37.6 × 1.2 = 45.12.
        Dim shown As String = host.Run("open SDInvoice 1", "newrow", "set Row.IDGRArticle 2", "call VArticle", "set Row.Quantity 3", "call VQuantity", "newrow", "save")
        Assert.Contains("saved SDInvoice 1", shown)
        Assert.Contains("count=2", Count(host, "SDInvoiceRow WHERE IDDoc = 1"))
        Assert.Contains("TotalAmount=45.12", host.Run("sql SELECT TotalAmount FROM SDInvoice WHERE ID = 1"))
    End Sub

    <Fact>
    Public Sub ATakenSourceNumber_IsRefused_OrAskedAbout()
        ' Invoice 5 of the same partner already uses source number 1001, and AskDocDisabled makes
        ' the check ask instead of refusing outright; the save still fails.
        Dim host As New HostRun("INSERT INTO SAFUserOption VALUES (1, 'SDInvoice', 'AskDocDisabled', 1)", "INSERT INTO SDInvoice (ID, SourceDocNo, DocDate, IDGRCompany) VALUES (5, '1001', '2026-03-01', 2)")
        Dim shown As String = host.Run("open SDInvoice 1", "save")
        Assert.Contains("message: Similar document already exists.", shown)
        Assert.Contains("not saved", shown)
    End Sub

    <Fact>
    Public Sub AForeignCurrency_IsRefusedWithoutALicence()
        ' A second currency on the invoice needs a multicurrency licence, which this host does not
        ' grant.
        Dim host As New HostRun("INSERT INTO GRCurrency VALUES (2, 'USD', 'Dollar')", "UPDATE SDInvoice SET IDGRCurrency = 2")
        Dim shown As String = host.Run("open SDInvoice 1", "save")
        Assert.Contains("No multicurrency license", shown)
        Assert.Contains("not saved", shown)
    End Sub

    <Fact>
    Public Sub APurchaseDocument_AsksForThePartnersReferenceNumber()
        Dim host As New HostRun("CREATE TABLE PDInvoice AS SELECT * FROM SDInvoice", "CREATE TABLE PDInvoiceRow AS SELECT * FROM SDInvoiceRow", "UPDATE GRCompany SET ReferenceNoReq = 1")
        ' ReferenceNoReq makes the save ask about the empty reference; answer 2 is Cancel in the
        ' MsgBox result codes, so nothing is saved until a reference is set.
        Dim shown As String = host.Run("open PDInvoice 1", "answer 2", "save")
        Assert.Contains("message: Reference no. is empty! Save document? -> 2", shown)
        Assert.Contains("not saved", shown)
        Assert.Contains("saved PDInvoice 1", host.Run("set ReferenceNo 123453", "save"))
    End Sub

    <Fact>
    Public Sub ABookedOrder_NeedsAStoreOnEveryRow()
        ' With booked orders on, row store 0 on a booked order must stop the save.
        Dim host As New HostRun("CREATE TABLE SDOrder AS SELECT * FROM SDInvoice", "CREATE TABLE SDOrderRow AS SELECT * FROM SDInvoiceRow",
                                "UPDATE SDOrder SET BookedOrder = 1", "UPDATE SDOrderRow SET IDDRStore = 0", "INSERT INTO SAFUserOption VALUES (0, 'SDOrder', 'UseBookedOrder', 1)")
        Dim shown As String = host.Run("open SDOrder 1", "save")
        Assert.Contains("status: Missing store on a booked order", shown)
        Assert.Contains("not saved", shown)
    End Sub

    <Fact>
    Public Sub SavingAfterTheCurrencyChangeover_Warns()
        ' ToOADate stores the changeover date as a number in the option; the message names the day
        ' before it as the last day for EUR documents.
        Dim host As New HostRun("INSERT INTO SAFUserOption VALUES (0, 'EURReady', 'ShowEEKFrom', " & #11/1/2026#.ToOADate() & ")")
        Dim shown As String = host.Run("open SDInvoice 1", "answer 2", "save")
        ' The Replace calls map two regional date formats to one, so the assertion holds whatever
        ' culture the test runs under.
        Assert.Contains("message: EUR documents can be entered up to 2026-10-31", shown.Replace("31.10.2026", "2026-10-31").Replace("10/31/2026", "2026-10-31"))
        Assert.Contains("not saved", shown)
    End Sub

    <Fact>
    Public Sub PreReservations_AreRefusedWhenNotAllowed()
        Dim host As New HostRun("UPDATE SDInvoice SET DealState = 'P'")
        Dim shown As String = host.Run("open SDInvoice 1", "save")
        Assert.Contains("message: Pre-reservations not allowed", shown)
        Assert.Contains("not saved", shown)
    End Sub

    <Fact>
    Public Sub OverTheCreditLimit_TheSaveIsAsked()
        Dim host As New HostRun("INSERT INTO SAFUserOption VALUES (0, 'SDInvoice', 'CheckCreditLimit', 1)", "UPDATE GRCompany SET CreditLimit = 10 WHERE ID = 2")
        ' Answer 7 is No to the credit-limit question, so the save stops; answer 6 is Yes, and the
        ' save goes ahead and writes a log entry.
        Dim shown As String = host.Run("open SDInvoice 1", "answer 7", "save")
        Assert.Contains("credit limit is exceeded", shown)
        Assert.Contains("not saved", shown)
        shown = host.Run("answer 6", "save")
        Assert.Contains("log SDInvoice 1", shown)
        Assert.Contains("saved SDInvoice 1", shown)
    End Sub

    <Fact>
    Public Sub MoreThanTheWarehouseHas_IsToldAndNotSaved()
        Dim host As New HostRun("INSERT INTO SAFUserOption VALUES (0, 'SDConsignmD', 'CheckStockReserve', 1)")
        ' Quantity and base quantity are set without VQuantity, so only the save check sees them;
        ' required 146 matches 150 less the row's saved 4, and 100 on hand is too little.
        Dim shown As String = host.Run("open SDConsignmD 2", "row 1", "set Row.Quantity 150", "set Row.BaseQuantity 150", "save")
        Assert.Contains("message: Warehouse 'MAIN' has not enough of item 'PEN'. Required quantity 146 on hand 100", shown)
        Assert.Contains("not saved", shown)
        ' DPInventoryB stays empty, so a refused save posts no stock movement.
        Assert.Contains("count=0", Count(host, "DPInventoryB"))
    End Sub

    <Fact>
    Public Sub ADeletedComponentOfASet_IsNotCheckedForStock()
        Dim host As New HostRun("INSERT INTO SAFUserOption VALUES (0, 'SDConsignmD', 'CheckStockReserve', 1)", "INSERT INTO SAFUserOption VALUES (0, 'SDOrder', 'UseBookedOrder', 1)",
                                "INSERT INTO GRPriceListRel (ID, IDGRPriceList, IDGRArticle, Price, BeginDate, IDGRUnit) VALUES (40, 1, 4, 30, '2020-01-01', 1)",
                                "INSERT INTO DCurBalanceStore (IDGRArticle, IDDRStore, Quantity) VALUES (4, 1, 10)")
        ' Adds the kit, opens its component form and goes to row 3, the cheese component, which is
        ' deleted before going back.
        host.Run("open SDConsignmD 2", "newrow", "set Row.IDGRArticle 4", "call VArticle", "set Row.Quantity 1", "call VQuantity", "sub Next", "row 3")
        Assert.Contains("row deleted", host.Run("delete", "back"))
        Dim shown As String = host.Run("save")
        ' The deleted component must not appear in any stock message, and the set still saves.
        Assert.DoesNotContain("CHEESE", shown)
        Assert.Contains("saved SDConsignmD 2", shown)
    End Sub

    <Fact>
    Public Sub ABlockingNote_RefusesTheSave()
        ' The partner note starts with the blocking prefix, which is left out of the text shown,
        ' and the save is refused.
        Dim host As New HostRun("UPDATE GRCompany SET Message = '@$$Stop deliveries' WHERE ID = 2")
        Dim shown As String = host.Run("open SDInvoice 1", "save")
        Assert.Contains("message: Stop deliveries", shown)
        Assert.Contains("not saved", shown)
    End Sub

End Class
