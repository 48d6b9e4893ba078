''' <summary>J11: set articles and their component rows; J12: lots and series.</summary>
Public Class SetAndLotTests

    ''' <summary>
    ''' Runs raw SQL through the host and returns its text, where rows appear as "n: Field=value"
    ''' for substring asserts.
    ''' </summary>
    Private Shared Function Rows(host As HostRun, sql As String) As String
        Return host.Run("sql " & sql)
    End Function

    ''' <summary>The kit (pen, paper, cheese at 10 each in its definition) priced 30 as a set.</summary>
    Private Shared Function Kit(ParamArray more() As String) As HostRun
        ' Always adds list price 30 for set article 4 first, then any extra setup statements the
        ' caller passes.
        Return New HostRun({"INSERT INTO GRPriceListRel (ID, IDGRPriceList, IDGRArticle, Price, BeginDate, IDGRUnit) VALUES (40, 1, 4, 30, '2020-01-01', 1)"}.Concat(more).ToArray())
    End Function

    <Fact>
    Public Sub ASetArticle_AddsItsComponents_AndANewSetAmountIsSharedOutOverThem()
        Dim host As HostRun = Kit()
        ' The set amount 100 is shared over three components: 33.33 each for the first two, and
        ' the last takes the rest, 100 − 66.66 = 33.34, so the parts still add to 100.
        host.Run("open SDInvoice 1", "newrow", "set Row.IDGRArticle 4", "call VArticle", "call WAmount", "set Row.Amount 100", "call VAmount", "call VCompletionRows", "save")
        ' IDFirst links each component row to its set row, row 2 of the invoice.
        Dim shown As String = Rows(host, "SELECT IDFirst, IDGRArticle, Amount FROM SDInvoiceRow WHERE IDFirst IS NOT NULL ORDER BY ID")
        Assert.Contains("1: IDFirst=2, IDGRArticle=1, Amount=33.33", shown)
        Assert.Contains("2: IDFirst=2, IDGRArticle=2, Amount=33.33", shown)
        Assert.Contains("3: IDFirst=2, IDGRArticle=3, Amount=33.34", shown)
    End Sub

    <Fact>
    Public Sub ASetsQuantity_ScalesItsComponents_AndAPartsSetTakesTheirSum()
        ' CompletionTypeOut 'D' prices the set from its parts, and pen component quantity 2
        ' doubles the pen's share.
        Dim host As New HostRun("UPDATE GRArticle SET CompletionTypeOut = 'D' WHERE ID = 4", "UPDATE GRArtCompletionRow SET Quantity = 2 WHERE ID = 1")
        host.Run("open SDInvoice 1", "newrow", "set Row.IDGRArticle 4", "call VArticle")
        ' 17.2 = 2 pens at 2.5 + paper 4.2 + cheese 8, the prices that appear in RowTests.
        Assert.Equal(17.2D, CDec(host.Form.Rows("Amount")))
        host.Run("set Row.Quantity 2", "call VQuantity", "save")
        ' Quantity 2 doubles every component: the pen component becomes 4 at 10, the set amount
        ' 34.4, and the unit price stays 17.2.
        Assert.Equal(34.4D, CDec(host.Form.Rows("Amount")))
        Assert.Equal(17.2D, CDec(host.Form.Rows("UnitPrice")))
        Assert.Contains("Quantity=4, Amount=10", Rows(host, "SELECT Quantity, Amount FROM SDInvoiceRow WHERE IDFirst = 2 AND IDGRArticle = 1"))
    End Sub

    <Fact>
    Public Sub ASetsNewQuantity_RescalesItsComponents_AndTheHeaderTotalsFollow()
        Dim host As HostRun = Kit()
        ' The set row at 3 × 30 = 90 plus row 1's 25 gives 115 net and 115 × 1.2 = 138 total.
        host.Run("open SDInvoice 1", "newrow", "set Row.IDGRArticle 4", "call VArticle", "set Row.Quantity 3", "call VQuantity")
        Assert.Equal(115D, CDec(host.Form.DocData("@NetAmount")))
        Assert.Equal(138D, CDec(host.Form.DocData("TotalAmount")))
        host.Run("save")
        ' The three saved components share the 90 exactly, and the saved total matches the screen.
        Assert.Contains("count=3, sum=90", Rows(host, "SELECT 'count=' || Count(*) || ', sum=' || Sum(Amount) FROM SDInvoiceRow WHERE IDFirst IS NOT NULL"))
        Assert.Contains("TotalAmount=138", Rows(host, "SELECT TotalAmount FROM SDInvoice WHERE ID = 1"))
    End Sub

    <Fact>
    Public Sub ASetRowsOwnCheck_LeavesTheHeaderTotals_WhenNothingChanged()
        Dim host As HostRun = Kit()
        ' Running VCompletionRows twice with nothing changed must leave 25 + 30 = 55 net and 66
        ' total, not count the set twice.
        host.Run("open SDInvoice 1", "newrow", "set Row.IDGRArticle 4", "call VArticle", "call VCompletionRows", "call VCompletionRows")
        Assert.Equal(55D, CDec(host.Form.DocData("@NetAmount")))
        Assert.Equal(66D, CDec(host.Form.DocData("TotalAmount")))
    End Sub

    <Fact>
    Public Sub ASetRowsComponentForm_ShowsItsComponents_AndRepricesANewQuantity()
        Dim host As HostRun = Kit()
        ' "sub Next" opens the set row's component form, typed SDInvoiceRow, with one data row per
        ' component.
        host.Run("open SDInvoice 1", "newrow", "set Row.IDGRArticle 4", "call VArticle", "sub Next")
        Assert.Equal("SDInvoiceRow", host.Form.SAFType)
        Assert.Equal(3, host.Form.DocData.Count)
        ' On the first component, the pen, quantity 2 reprices to 5, matching 2 at the pen's 2.5.
        host.Run("set Quantity 2", "call VQuantity")
        Assert.Equal(5D, CDec(host.Form.DocData("Amount")))
    End Sub

    <Fact>
    Public Sub AParticularSetsCampaignComponent_TakesItsOwnUnitPrice()
        ' The campaign price list rows give article 2 its own price, so row 2 of the component
        ' form, the paper, must show 7 rather than its list price.
        Dim host As HostRun = Kit("UPDATE GRArticle SET CompletionTypeOut = 'D' WHERE ID = 4", "INSERT INTO GRCPriceList VALUES (1, 1, 1, 1, 0, 0, 1, '2020-01-01', '1900-01-01')",
                                  "INSERT INTO GRCPriceListRel VALUES (1, 1, 2, 7, 0, 1, 0, 0)")
        host.Run("open SDConsignmD 2", "newrow", "set Row.IDGRArticle 4", "call VArticle", "set Row.Quantity 1", "call VQuantity", "sub Next", "row 2")
        Assert.Equal(7D, CDec(host.Form.DocData("Price")))
    End Sub

    <Fact>
    Public Sub AnEmptyCompletionType_RemovesTheComponents()
        Dim host As HostRun = Kit()
        ' An empty CompletionType drops the set's components, so none of them are saved.
        host.Run("open SDInvoice 1", "newrow", "set Row.IDGRArticle 4", "call VArticle", "set Row.CompletionType """"", "call VCompletionType", "save")
        Assert.Contains("count=0", Rows(host, "SELECT 'count=' || Count(*) FROM SDInvoiceRow WHERE IDFirst IS NOT NULL"))
    End Sub

    <Fact>
    Public Sub ASerialNumberOnAReceiptRow_MakesItsLot()
        Dim host As New HostRun()
        ' On a receipt the serial number creates a lot for the row, named after the serial and
        ' holding the row quantity.
        host.Run("open PDReceiptD 3", "newrow", "set Row.IDGRArticle 2", "call VArticle", "set Row.@SerialNo A123", "call VSerialNo", "set Row.Quantity 10", "call VQuantity", "save")
        Assert.Contains("IDGRArticle=2, SerialNo=A123, Name=A123, Quantity=10", Rows(host, "SELECT * FROM DRStockReserve WHERE SerialNo = 'A123'"))
    End Sub

    <Fact>
    Public Sub AReceiptLotWithoutASerial_IsRefused()
        Dim host As New HostRun()
        ' A lot row is added straight to the row's cached DRStockReserve list with quantity 5 but
        ' no serial, and VSeries refuses it.
        Dim shown As String = host.Run("open PDReceiptD 3", "newrow", "set Row.IDGRArticle 2", "call VArticle", "new L Doc.CachedRows DDStoreDRow DRStockReserve",
                                       "call L.AddNew", "let L.Field Quantity 5", "call VSeries")
        Assert.Contains("status: Serial no needed", shown)
        Assert.Contains("VSeries = False", shown)
    End Sub

    <Fact>
    Public Sub TheLotLookup_ListsLotsWithFreeQuantity_AndTheRowShowsIt()
        ' Lot 11 is emptied, so only lot 12 has free quantity.
        Dim host As New HostRun("UPDATE DCurDRStockReserve SET Quantity = 0 WHERE IDDRStockReserve = 11")
        ' The lookup filter must list only lot 12, and choosing it shows its free 5 as @StockRes.
        Dim shown As String = host.Run("open SDConsignmD 2", "row 1", "lookup Row.@IDDRStockReserve CrDRStockReserve", "set Row.@IDDRStockReserve 12", "call VSerialNo")
        Assert.Contains("filter: ID In (12)", shown)
        Assert.Equal(5D, CDec(host.Form.Rows("@StockRes")))
    End Sub

    <Fact>
    Public Sub MoreThanTheLotHas_IsRefused()
        Dim host As New HostRun()
        ' Lot 12 holds 5, so 7 is refused and the row keeps its earlier 4.
        Dim shown As String = host.Run("open SDConsignmD 2", "row 1", "set Row.@IDDRStockReserve 12", "call VSerialNo", "set Row.Quantity 7", "call VQuantity")
        Assert.Contains("status: Quantity must be smaller than lot quantity", shown)
        Assert.Equal(4D, CDec(host.Form.Rows("Quantity")))
    End Sub

    <Fact>
    Public Sub ARowsLotForm_IsFilledWithTheLotsThatHaveFreeQuantity_AndTheUserPicksOne()
        ' FillDRStockReserveRows fills the lot form with one unsaved row (ID 0) per lot with free
        ' quantity: lot 11 with 3, lot 12 with 5.
        Dim host As New HostRun("INSERT INTO SAFUserOption VALUES (0, 'DRStore', 'FillDRStockReserveRows', 1)")
        host.Run("open SDConsignmD 2", "row 1", "sub DRStockReserveRel")
        Dim shown As String = host.Run("show")
        Assert.Contains("1: ID=0, IDDDStoreDRow=1, IDDRStockReserve=11, @StockReserveQ=3", shown)
        Assert.Contains("2: ID=0, IDDDStoreDRow=1, IDDRStockReserve=12, @StockReserveQ=5", shown)
        ' Moving to row 2 picks lot 12.
        host.Run("row 2")
        Assert.Equal(12, host.Form.DocData("IDDRStockReserve"))
    End Sub

    <Fact>
    Public Sub ASerialLotChosenAgain_KeepsTheQuantityTheRowHad()
        ' Serial type, every lot holding 1, and an existing link of row 1 to lot 12.
        Dim host As New HostRun("UPDATE GRArticle SET QuantityType = 'S' WHERE ID = 1", "UPDATE DRStockReserve SET Quantity = 1",
                                "INSERT INTO DRStockReserveRel (ID, IDDDStoreDRow, IDDRStockReserve, Quantity) VALUES (1, 1, 12, 1)")
        ' @OrigQ is the row's quantity before the edit, as the host keeps it.
        host.Run("open SDConsignmD 2", "row 1", "sub DRStockReserveRel", "row 1", "set @OrigQ 1", "lookup IDDRStockReserve CrDRStockReserve", "set IDDRStockReserve 12", "call VDRStockReserve")
        ' Picking lot 12 again must keep the quantity at the @OrigQ value 1 instead of resetting
        ' it.
        Assert.Equal(1D, CDec(host.Form.DocData("Quantity")))
    End Sub

    <Fact>
    Public Sub AQuantity_IsSplitOverTheLotsOldestFirst()
        ' The FIFO fill with QuantityType 'P' spreads a quantity over the lots, oldest first.
        Dim host As New HostRun("INSERT INTO SAFUserOption VALUES (0, 'DRStore', 'FillDRStockReserveFifo', 1)", "UPDATE GRArticle SET QuantityType = 'P' WHERE ID = 1")
        ' 6 takes all 3 from lot 11, the older one, and the remaining 3 from lot 12.
        host.Run("open SDConsignmD 2", "row 1", "set Row.Quantity 6", "call VQuantity", "save")
        Dim shown As String = Rows(host, "SELECT IDDRStockReserve, Quantity FROM DRStockReserveRel WHERE IDDDStoreDRow = 1 ORDER BY IDDRStockReserve")
        Assert.Contains("1: IDDRStockReserve=11, Quantity=3", shown)
        Assert.Contains("2: IDDRStockReserve=12, Quantity=3", shown)
    End Sub

    <Fact>
    Public Sub AddLots_AssignsLotsToTheRowsOfTheShipment()
        ' Row 1 orders 4 with nothing yet delivered.
        Dim host As New HostRun("UPDATE DDStoreDRow SET OrderedQuantity = 4, Quantity = 0, BaseQuantity = 0 WHERE ID = 1")
        ' Save_DRStockReserve returns True, sets the row to the ordered 4 and takes 3 from lot 11
        ' and 1 from lot 12.
        Assert.Contains("Save_DRStockReserve = True", host.Run("open SDConsignmD 2", "call Save_DRStockReserve"))
        Assert.Contains("Quantity=4", Rows(host, "SELECT Quantity FROM DDStoreDRow WHERE ID = 1"))
        Dim shown As String = Rows(host, "SELECT IDDRStockReserve, Quantity FROM DRStockReserveRel WHERE IDDDStoreDRow = 1 ORDER BY IDDRStockReserve")
        Assert.Contains("1: IDDRStockReserve=11, Quantity=3", shown)
        Assert.Contains("2: IDDRStockReserve=12, Quantity=1", shown)
    End Sub

    <Fact>
    Public Sub AddLots_GivesLotsToEveryRowOfAnArticle_WhateverRowsStandBetween()
        ' Adds a paper row between two pen rows; pen row 1 orders 4 and pen row 3 orders 3.
        Dim host As New HostRun("UPDATE DDStoreDRow SET OrderedQuantity = 4 WHERE ID = 1",
                                "INSERT INTO DDStoreDRow (ID, IDDoc, IDGRArticle, Name, IDGRUnit, Quantity, BaseQuantity, OrderedQuantity, IDGRTax, IDSenderStore) VALUES (2, 2, 2, 'Paper A4', 1, 2, 2, 2, 1, 1), (3, 2, 1, 'Ball pen', 1, 3, 3, 3, 1, 1)")
        host.Run("open SDConsignmD 2", "call Save_DRStockReserve")
        Dim shown As String = Rows(host, "SELECT IDDDStoreDRow, IDDRStockReserve, Quantity FROM DRStockReserveRel ORDER BY IDDDStoreDRow")
        ' Both pen rows get lots though the paper row stands between them: row 1 takes 4 of lot
        ' 12's 5, and row 3 takes the 3 of lot 11.
        Assert.Contains("1: IDDDStoreDRow=1, IDDRStockReserve=12, Quantity=4", shown)
        Assert.Contains("2: IDDDStoreDRow=3, IDDRStockReserve=11, Quantity=3", shown)
    End Sub

    <Fact>
    Public Sub AddLots_LeavesTheNextArticlesLotsToItsRows_WhenAStoreHasNone()
        ' Pen row 1 moves to store 2, while paper row 2 and new lot 13 holding 6 stay in store 1.
        Dim host As New HostRun("UPDATE DDStoreDRow SET OrderedQuantity = 4, IDSenderStore = 2 WHERE ID = 1",
                                "INSERT INTO DDStoreDRow (ID, IDDoc, IDGRArticle, Name, IDGRUnit, Quantity, BaseQuantity, OrderedQuantity, IDGRTax, IDSenderStore) VALUES (2, 2, 2, 'Paper A4', 1, 2, 2, 2, 1, 1)",
                                "INSERT INTO DRStockReserve (ID, IDDDStoreDRow, IDGRArticle, SerialNo, Name, IDDRStore) VALUES (13, 20, 2, 'L3', 'L3', 1)",
                                "INSERT INTO DCurDRStockReserve (IDGRArticle, IDDRStore, IDDRStockReserve, Quantity) VALUES (2, 1, 13, 6)")
        host.Run("open SDConsignmD 2", "call Save_DRStockReserve")
        ' The paper row still gets 2 from lot 13, so the pen row's store without lots does not
        ' stop the next article.
        Assert.Contains("IDDDStoreDRow=2, IDDRStockReserve=13, Quantity=2", Rows(host, "SELECT IDDDStoreDRow, IDDRStockReserve, Quantity FROM DRStockReserveRel"))
    End Sub

End Class
