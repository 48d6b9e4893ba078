''' <summary>J6–J8: entering an article, a barcode, a quantity or a unit on a row.</summary>
Public Class RowTests

    ''' <summary>
    ''' Reads a field of the form's current row untyped, so tests can assert Nothing for untouched
    ''' fields and apply CDec only where a decimal is expected.
    ''' </summary>
    Private Shared Function Row(host As HostRun, field As String) As Object
        Return host.Form.Rows(field)
    End Function

    <Fact>
    Public Sub EnteringAnArticle_FillsTheNewRowAndTheTotals()
        Dim host As New HostRun()
        ' Row 1 of invoice 1 already holds 25 net, so one paper at 4.2 gives 29.2 net, and at a 20
        ' % tax 29.2 × 1.2 = 35.04 total.
        host.Run("open SDInvoice 1", "newrow", "set Row.IDGRArticle 2", "call VArticle")
        Assert.Equal("Paper A4", Row(host, "Name"))
        Assert.Equal(1, Row(host, "IDGRUnit"))
        Assert.Equal(1, Row(host, "IDGRTax"))
        Assert.Equal(1, Row(host, "IDDRStore"))
        Assert.Equal(1D, CDec(Row(host, "Quantity")))
        Assert.Equal(4.2D, CDec(Row(host, "UnitPrice")))
        Assert.Equal(4.2D, CDec(Row(host, "Amount")))
        Assert.Equal(35.04D, CDec(host.Form.DocData("TotalAmount")))
    End Sub

    <Fact>
    Public Sub AClearedArticle_FillsNothing()
        Dim host As New HostRun()
        ' Article 0 counts as cleared: the new row keeps Name and Quantity as Nothing rather than
        ' getting zeros.
        host.Run("open SDInvoice 1", "newrow", "set Row.IDGRArticle 0", "call VArticle")
        Assert.Null(Row(host, "Name"))
        Assert.Null(Row(host, "Quantity"))
    End Sub

    <Fact>
    Public Sub ChoosingACategory_ClearsTheRow_AndCategoryZeroChangesNothing()
        Dim host As New HostRun()
        ' Category 0 must leave row 1 untouched (article 1, amount 25); only a real category, set
        ' next, resets article, quantity and amount to zero.
        host.Run("open SDInvoice 1", "row 1", "set Row.IDGRArticleCat 0", "call VArticleCat")
        Assert.Equal(1, Row(host, "IDGRArticle"))
        Assert.Equal(25D, CDec(Row(host, "Amount")))
        host.Run("set Row.IDGRArticleCat 1", "call VArticleCat")
        Assert.Equal(0, Row(host, "IDGRArticle"))
        Assert.Equal(0D, CDec(Row(host, "Quantity")))
        Assert.Equal(0D, CDec(Row(host, "Amount")))
    End Sub

    <Fact>
    Public Sub TheArticleType_SetsThePurchaseAccount()
        ' The purchase tables are cloned from the sales ones, FillBRAccount turns the account fill
        ' on, every article gets expense account 55, and 77 is the default goods-in-transit
        ' account.
        Dim host As New HostRun("CREATE TABLE PDInvoice AS SELECT * FROM SDInvoice", "CREATE TABLE PDInvoiceRow AS SELECT * FROM SDInvoiceRow",
                                "INSERT INTO SAFUserOption VALUES (0, 'PDInvoice', 'FillBRAccount', 1), (0, 'Default_BRAccount', 'GoodsInTransit', 77)",
                                "UPDATE GRArticle SET IDExpenseAccount = 55")
        ' Type S takes the article's expense account; switching the same row to G takes the
        ' default 77 instead.
        host.Run("open PDInvoice 1", "row 1", "set Row.ArticleType S", "call VArticleType")
        Assert.Equal(55, Row(host, "IDBRAccount"))
        host.Run("set Row.ArticleType G", "call VArticleType")
        Assert.Equal(77, Row(host, "IDBRAccount"))
    End Sub

    <Fact>
    Public Sub ScanningABarcode_FillsArticleUnitAndQuantity()
        Dim host As New HostRun()
        ' Barcode 1 gives article 1 in unit 2, a box of 12 base units, so base quantity is 12 and
        ' amount 30 is 12 × 2.5.
        host.Run("open SDInvoice 1", "newrow", "set Row.IDGRBarCode 1", "call VBarCode")
        Assert.Equal(1, Row(host, "IDGRArticle"))
        Assert.Equal(2, Row(host, "IDGRUnit"))
        Assert.Equal(12D, CDec(Row(host, "BaseQuantity")))
        Assert.Equal(30D, CDec(Row(host, "Amount")))
    End Sub

    <Fact>
    Public Sub AWeightBarcode_GivesTheWeightAsQuantity_AndItsAmount()
        Dim host As New HostRun()
        ' The test expects quantity 2.5 of article 3 from this code, and amount 20 follows from
        ' 2.5 at 8 per unit.
        host.Run("open SDInvoice 1", "newrow", "set Row.AltBarCode 2312345012507", "call VAltBarCode")
        Assert.Equal(3, Row(host, "IDGRArticle"))
        Assert.Equal(2.5D, CDec(Row(host, "Quantity")))
        Assert.Equal(20D, CDec(Row(host, "Amount")))
    End Sub

    <Fact>
    Public Sub AnInStoreCodeWithoutAWeight_GivesItsContentQuantity()
        ' Adds a barcode for article 2 whose row ends in 6, and the test expects that 6 as the row
        ' quantity when the code carries no weight.
        Dim host As New HostRun("INSERT INTO GRBarCode VALUES (3, '2012345678905', 2, 1, 6)")
        host.Run("open SDInvoice 1", "newrow", "set Row.AltBarCode 2012345678905", "call VAltBarCode")
        Assert.Equal(2, Row(host, "IDGRArticle"))
        Assert.Equal(6D, CDec(Row(host, "Quantity")))
    End Sub

    <Fact>
    Public Sub BarcodeZero_OrACodeThatIsNoWeightCode_DoesNothing()
        Dim host As New HostRun()
        ' Both steps run on one new row: barcode 0 and then a code that is not a weight code must
        ' each leave article and quantity Nothing.
        host.Run("open SDInvoice 1", "newrow", "set Row.IDGRBarCode 0", "call VBarCode", "set Row.AltBarCode 4740000000017", "call VAltBarCode")
        Assert.Null(Row(host, "IDGRArticle"))
        Assert.Null(Row(host, "Quantity"))
    End Sub

    <Fact>
    Public Sub ThreeBoxesOfTwelve_GiveBaseQuantity36_AndTheAmountAtTheListPrice()
        ' List price 10 for article 1 makes the amount easy to trace: 3 boxes × 12 = 36 base
        ' units, 36 × 10 = 360.
        Dim host As New HostRun("UPDATE GRPriceListRel SET Price = 10 WHERE IDGRArticle = 1")
        host.Run("open SDInvoice 1", "newrow", "set Row.IDGRArticle 1", "call VArticle", "set Row.IDGRUnit 2", "call VUnit", "set Row.Quantity 3", "call VQuantity")
        Assert.Equal(36D, CDec(Row(host, "BaseQuantity")))
        Assert.Equal(360D, CDec(Row(host, "Amount")))
    End Sub

    <Fact>
    Public Sub TheQuantity_IsRoundedAsTheUserOptionSays()
        ' The option asks for 2 decimal places on quantities, so 1.23456 is kept as 1.23.
        Dim host As New HostRun("INSERT INTO SAFUserOption VALUES (1, 'GDocument', 'RoundingQuantity', 2)")
        host.Run("open SDInvoice 1", "newrow", "set Row.IDGRArticle 3", "call VArticle", "set Row.Quantity 1.23456", "call VQuantity")
        Assert.Equal(1.23D, CDec(Row(host, "Quantity")))
    End Sub

    <Fact>
    Public Sub AFractionInAWholeNumberUnit_ShowsTheMessage_AndKeepsTheValue()
        Dim host As New HostRun()
        ' Article 1's unit 'pcs' demands whole numbers; 2.5 triggers the message, but the row
        ' keeps 2.5 rather than being rounded or reverted.
        Dim shown As String = host.Run("open SDInvoice 1", "newrow", "set Row.IDGRArticle 1", "call VArticle", "set Row.Quantity 2.5", "call VQuantity")
        Assert.Contains("message: Whole number is required for 'pcs'", shown)
        Assert.Equal(2.5D, CDec(Row(host, "Quantity")))
    End Sub

    <Fact>
    Public Sub AnOrdersBookedStock_LeavesOutAllItsSavedLines_AndCountsTheOthersOnScreen()
        ' Clones the order tables, adds a second saved line of 4 pens, sets the pen's booked stock
        ' in store 1 to 14 and turns booked orders on.
        Dim host As New HostRun("CREATE TABLE SDOrder AS SELECT * FROM SDInvoice", "CREATE TABLE SDOrderRow AS SELECT * FROM SDInvoiceRow",
                                "INSERT INTO SDOrderRow (ID, IDDoc, IDGRArticle, Name, IDGRUnit, Quantity, BaseQuantity, IDGRTax, IDDRStore) VALUES (2, 1, 1, 'Ball pen', 1, 4, 4, 1, 1)",
                                "UPDATE DCurBalanceStore SET BQuantity = 14 WHERE IDGRArticle = 1 AND IDDRStore = 1", "INSERT INTO SAFUserOption VALUES (0, 'SDOrder', 'UseBookedOrder', 1)")
        host.Run("open SDOrder 1", "row 1", "set Row.Quantity 6", "call VQuantity")
        Assert.Equal(4D, CDec(Row(host, "@BQuantity")))
    End Sub

    <Fact>
    Public Sub AQuantityBelowTheMinimumStock_IsWarned()
        ' MnQuantity 45 with the option on makes VQuantity warn, yet 8 paper at 4.2 still gives
        ' amount 33.6, so the warning does not block the edit.
        Dim host As New HostRun("INSERT INTO SAFUserOption VALUES (0, 'GRArticle', 'MinQuantityMessage', 1)", "UPDATE GRArticle SET MnQuantity = 45 WHERE ID = 2")
        Dim shown As String = host.Run("open SDConsignmD 2", "newrow", "set Row.IDGRArticle 2", "call VArticle", "set Row.Quantity 8", "call VQuantity")
        Assert.Contains("message: On hand after this movement 42 is below the minimum quantity 45", shown)
        Assert.Equal(33.6D, CDec(Row(host, "Amount")))
    End Sub

    <Fact>
    Public Sub ALotArticleWithoutALot_LocksTheQuantity()
        Dim host As New HostRun()
        ' With no lot chosen for article 2, WAltQuantity answers False so the field is not
        ' editable, and @OrigQ stays 0.
        Dim shown As String = host.Run("open SDConsignmD 2", "newrow", "set Row.IDGRArticle 2", "call VArticle", "set Row.AltQuantity 4", "call WAltQuantity")
        Assert.Contains("WAltQuantity = False", shown)
        Assert.Equal(0D, CDec(Row(host, "@OrigQ")))
    End Sub

End Class

''' <summary>J13: the row store, leaving a row and deleting it; J14: the row tax. On the shipment's row of 100 net at 20 %.</summary>
Public Class RowCheckTests

    ''' <summary>
    ''' Converts with CDec so every assertion in this class compares decimals.
    ''' </summary>
    Private Shared Function Row(host As HostRun, field As String) As Decimal
        Return CDec(host.Form.Rows(field))
    End Function

    ''' <summary>
    ''' Same conversion for header fields, including the computed ones prefixed with @.
    ''' </summary>
    Private Shared Function Header(host As HostRun, field As String) As Decimal
        Return CDec(host.Form.DocData(field))
    End Function

    <Fact>
    Public Sub ANewSenderStore_RecostsTheRowFromThatStore_AndReadsItsStock()
        Dim host As New HostRun()
        ' Store 2 costs the pen at 12 and holds 10, so both Cost and @StockRes follow the new
        ' sender store.
        host.Run("open SDConsignmD 2", "row 1", "set Row.IDSenderStore 2", "call VDRStoreRow")
        Assert.Equal(12D, Row(host, "Cost"))
        Assert.Equal(10D, Row(host, "@StockRes"))
    End Sub

    <Fact>
    Public Sub ARowWithoutAWarehouse_IsRefused()
        Dim host As New HostRun()
        ' Store 0 counts as no warehouse: VDocRow sets the status text and returns False, which
        ' keeps the user on the row.
        Dim shown As String = host.Run("open SDConsignmD 2", "row 1", "set Row.IDSenderStore 0", "call VDocRow")
        Assert.Contains("status: Warehouse required", shown)
        Assert.Contains("VDocRow = False", shown)
    End Sub

    <Fact>
    Public Sub MoreThanTheStock_IsToldAndTheRowRefused()
        ' QuantityType 'B' on all articles plus CheckStockReserve makes the row check compare
        ' against store stock.
        Dim host As New HostRun("INSERT INTO SAFUserOption VALUES (0, 'SDConsignmD', 'CheckStockReserve', 1)", "UPDATE GRArticle SET QuantityType = 'B'")
        ' Store 2 ('SHOP') has 14 pens; 15 is one over, so the status names the stock and VDocRow
        ' returns False.
        Dim shown As String = host.Run("open SDConsignmD 2", "row 1", "set Row.IDSenderStore 2", "call VDRStoreRow", "call WQuantity", "set Row.Quantity 15", "call VQuantity", "call VDocRow")
        Assert.Contains("status: Warehouse 'SHOP' has item 'PEN' on hand 14 pcs", shown)
        Assert.Contains("VDocRow = False", shown)
        ' Exactly the stock, 14, passes, so the limit is inclusive.
        Assert.Contains("VDocRow = True", host.Run("set Row.Quantity 14", "call VQuantity", "call VDocRow"))
    End Sub

    <Fact>
    Public Sub DeletingARow_TakesItOffTheTotals_AndUndeletingPutsItBack()
        Dim host As New HostRun()
        ' Each delete toggles the row's deleted mark; the first takes the 100 net and 20 tax off
        ' all three header totals.
        host.Run("open SDConsignmD 2", "row 1", "delete")
        Assert.Equal(0D, Header(host, "@NetAmount"))
        Assert.Equal(0D, Header(host, "@TaxAmount"))
        Assert.Equal(0D, Header(host, "TotalAmount"))
        ' The second delete undeletes, restoring 100 net, 20 tax and 120 total.
        host.Run("delete")
        Assert.Equal(100D, Header(host, "@NetAmount"))
        Assert.Equal(20D, Header(host, "@TaxAmount"))
        Assert.Equal(120D, Header(host, "TotalAmount"))
        ' A third delete marks it again, and saving removes it from DDStoreDRow, the shipment's
        ' row table.
        host.Run("delete", "save")
        Assert.Contains("SDConsignmD=0", host.Run("sql SELECT 'SDConsignmD=' || Count(*) FROM DDStoreDRow WHERE IDDoc = 2"))
    End Sub

    <Fact>
    Public Sub AnotherRowTax_RecomputesTheHeaderTax()
        Dim host As New HostRun()
        ' Tax 2 yields no tax on the row, so the header tax drops to 0 and the total equals the
        ' 100 net.
        host.Run("open SDConsignmD 2", "row 1", "set Row.IDGRTax 2", "call VRowTax")
        Assert.Equal(0D, Header(host, "@TaxAmount"))
        Assert.Equal(100D, Header(host, "TotalAmount"))
    End Sub

    <Fact>
    Public Sub TheRowTax_IsEditableOnlyWithoutAHeaderTax()
        Dim host As New HostRun()
        ' While the shipment header has a tax, WRowTax returns False; after the header tax is set
        ' to 0 and the document reopened, it returns True.
        Assert.Contains("WRowTax = False", host.Run("open SDConsignmD 2", "row 1", "call WRowTax"))
        Assert.Contains("WRowTax = True", host.Run("sql UPDATE SDConsignmD SET IDGRTax = 0", "open SDConsignmD 2", "row 1", "call WRowTax"))
    End Sub

End Class
