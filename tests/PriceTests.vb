''' <summary>J9: the row price from the price lists; J10: discount, amount, cost, computed columns and totals.</summary>
Public Class PriceTests

    ''' <summary>
    ''' Reads a field of the current row as a Decimal.
    ''' </summary>
    Private Shared Function Row(host As HostRun, field As String) As Decimal
        Return CDec(host.Form.Rows(field))
    End Function

    ''' <summary>A new invoice row of article 1 or 2 with a quantity, priced as the user enters it.</summary>
    Private Shared Function EnterRow(host As HostRun, article As Integer, quantity As String) As HostRun
        ' Every value is followed by its validation call, in the order the form would make them,
        ' so the price is computed from article, unit and quantity.
        host.Run("open SDInvoice 1", "newrow", "set Row.IDGRArticle " & article, "call VArticle", "set Row.Quantity " & quantity, "call VQuantity")
        Return host
    End Function

    ''' <summary>
    ''' List price 10 for article 1, a document cut of -10% and a price category cut of -5% for
    ''' company 2 and article 1.
    ''' </summary>
    Private Shared ReadOnly Cuts() As String = {
        "UPDATE GRPriceListRel SET Price = 10 WHERE IDGRArticle = 1", "UPDATE SDInvoice SET PriceCut = -10",
        "UPDATE GRCompany SET IDGRCompanyPriceCat = 1 WHERE ID = 2", "UPDATE GRArticle SET IDGRArticlePriceCat = 1 WHERE ID = 1",
        "INSERT INTO GRPriceCatRel VALUES (1, 1, 1, 1, -5, 0)"}

    <Fact>
    Public Sub TheListPrice_TakesTheDocumentAndCategoryCuts()
        Dim host As New HostRun(Cuts)
        ' Unit 2 with quantity 3 gives 36 base units. The price is 10 × 0.9 × 0.95 = 8.55, the
        ' amount 36 × 8.55 = 307.8 and the discount 1 − 0.855 = 14.5%.
        host.Run("open SDInvoice 1", "newrow", "set Row.IDGRArticle 1", "call VArticle", "set Row.IDGRUnit 2", "call VUnit", "set Row.Quantity 3", "call VQuantity")
        Assert.Equal(36D, Row(host, "BaseQuantity"))
        Assert.Equal(8.55D, Row(host, "Price"))
        Assert.Equal(307.8D, Row(host, "Amount"))
        Assert.Equal(-14.5D, Row(host, "DiscountPercent"))
    End Sub

    <Fact>
    Public Sub UnitPriceDecimals_RoundThePrice_AndTheAmountFollows()
        Dim host As New HostRun(Cuts.Concat({"INSERT INTO SAFUserOption VALUES (0, 'GDocument', 'UnitPriceDecimals', 1)"}).ToArray())
        ' One decimal rounds 8.55 to 8.6, and the amount follows as 36 × 8.6 = 309.6.
        EnterRow(host, 1, "36")
        Assert.Equal(8.6D, Row(host, "Price"))
        Assert.Equal(309.6D, Row(host, "Amount"))
    End Sub

    <Fact>
    Public Sub AListWithoutAValidPrice_FallsBackAlongIDFirst()
        ' List 2's only price for article 2 starts in 2027, so list 1 (its IDFirst) supplies 4.2,
        ' giving 4.2 × 2 = 8.4.
        Dim host As New HostRun("INSERT INTO GRPriceList (ID, Code, IDFirst, IsBruto, WithoutPriceCut, IDGRCurrency) VALUES (2, 'SHOP', 1, 0, 0, 1)",
                                "INSERT INTO GRPriceListRel (ID, IDGRPriceList, IDGRArticle, Price, BeginDate) VALUES (10, 2, 2, 9.9, '2027-01-01')",
                                "UPDATE SDInvoice SET IDGRPriceList = 2")
        EnterRow(host, 2, "2")
        Assert.Equal(4.2D, Row(host, "UnitPrice"))
        Assert.Equal(8.4D, Row(host, "Amount"))
    End Sub

    <Fact>
    Public Sub ListsThatFallBackToEachOther_WithNoneValid_GiveNoPrice()
        ' Lists 1 and 2 point at each other and neither is valid yet. The lookup must end with
        ' price 0 instead of looping.
        Dim host As New HostRun("INSERT INTO GRPriceList (ID, Code, IDFirst, IsBruto, WithoutPriceCut, IDGRCurrency, BeginDate) VALUES (2, 'SHOP', 1, 0, 0, 1, '2030-01-01')",
                                "UPDATE GRPriceList SET IDFirst = 2, BeginDate = '2030-01-01' WHERE ID = 1", "UPDATE SDInvoice SET IDGRPriceList = 2")
        EnterRow(host, 2, "2")
        Assert.Equal(0D, Row(host, "UnitPrice"))
    End Sub

    <Fact>
    Public Sub NoPriceAnywhere_LeavesThePriceFieldsZero()
        Dim host As New HostRun("DELETE FROM GRPriceListRel WHERE IDGRArticle = 2")
        EnterRow(host, 2, "2")
        Assert.Equal(0D, Row(host, "UnitPrice"))
        Assert.Equal(0D, Row(host, "Amount"))
    End Sub

    <Fact>
    Public Sub ACampaignPrice_WinsWithoutTheCuts()
        ' The campaign price 7 is used as it is. With the cuts it would have been 7 × 0.855, so
        ' the amount is 7 × 2 = 14.
        Dim host As New HostRun(Cuts.Concat({"INSERT INTO GRCPriceList VALUES (1, 1, 1, 1, 0, 0, 1, '2020-01-01', '1900-01-01')",
                                             "INSERT INTO GRCPriceListRel VALUES (1, 1, 1, 7, 0, 1, 0, 0)"}).ToArray())
        EnterRow(host, 1, "2")
        Assert.Equal(7D, Row(host, "Price"))
        Assert.Equal(14D, Row(host, "Amount"))
    End Sub

    <Fact>
    Public Sub AQuantityStep_GivesItsPriceFromItsQuantityOn()
        ' From quantity 10 on, article 2 costs 3.9. Quantity 12 gets that price, and quantity 5
        ' goes back to 4.2.
        Dim host As New HostRun("INSERT INTO GRPriceLQuantity VALUES (1, 2, 10, 3.9, 0)")
        EnterRow(host, 2, "12")
        Assert.Equal(3.9D, Row(host, "UnitPrice"))
        host.Run("set Row.Quantity 5", "call VQuantity")
        Assert.Equal(4.2D, Row(host, "UnitPrice"))
    End Sub

    <Fact>
    Public Sub APriceInTheBaseCurrency_IsConvertedToTheDocumentCurrency()
        ' The base price 4.2 at rate 2 gives 2.1 in the document currency.
        Dim host As New HostRun("INSERT INTO GRCurrency VALUES (2, 'USD', 'Dollar')", "UPDATE SDInvoice SET IDGRCurrency = 2, ExchangeRate = 2", "INSERT INTO SAFUserOption VALUES (0, 'GDocument', 'ConvertPriceListCurrency', 1)")
        EnterRow(host, 2, "1")
        Assert.Equal(2.1D, Row(host, "UnitPrice"))
    End Sub

    <Fact>
    Public Sub ChangingTheDiscount_RescalesTheAmount_AndTheTotalsFollow()
        Dim host As New HostRun()
        ' Going from a -10% to a -20% discount rescales amount 90 to 90 / 0.9 × 0.8 = 80. The
        ' gross and the total become 80 × 1.2 = 96.
        host.Run("open SDInvoice 1", "row 1", "set Row.Amount 90", "set Row.@Discount -10", "call WDiscountPercent", "set Row.@Discount -20", "call VDiscountPercent")
        Assert.Equal(80D, Row(host, "Amount"))
        Assert.Equal(96D, Row(host, "GrossAmount"))
        Assert.Equal(96D, CDec(host.Form.DocData("TotalAmount")))
    End Sub

    <Fact>
    Public Sub AnOldDiscountOfMinus100_RebuildsTheAmountFromTheUnitPrice()
        Dim host As New HostRun()
        ' With -100% the amount cannot be rescaled, so it is rebuilt from the unit price: 2.5 × 10
        ' × 0.8 = 20.
        host.Run("open SDInvoice 1", "row 1", "set Row.@Discount -100", "call WDiscountPercent", "set Row.@Discount -20", "call VDiscountPercent")
        Assert.Equal(20D, Row(host, "Amount"))
    End Sub

    ''' <summary>The shipment's row of 4 pieces for 100, at cost 150, and a reference currency at 2.5.</summary>
    Private Shared Function StoreRow() As HostRun
        Return New HostRun("UPDATE DDStoreDRow SET Cost = 150 WHERE ID = 1", "INSERT INTO GRCurrency VALUES (2, 'USD', 'Dollar')",
                           "INSERT INTO GRCurRate VALUES (2, '2000-01-01', 2.5)", "INSERT INTO SAFUserOption VALUES (0, 'GRCurrency', 'RefCurrency', 2)")
    End Function

    <Fact>
    Public Sub AnAmountOverItsCost_GivesCoverAndMarkup()
        Dim host As HostRun = StoreRow()
        ' Amount 200 at cost 150 gives cover 50 and cover percent 50 / 200 = 25. The markup is 50
        ' / 150 = 33.33 and the unit price 200 / 4 = 50.
        host.Run("open SDConsignmD 2", "row 1", "call WAmount", "set Row.Amount 200", "call VAmount")
        Assert.Equal(25D, Row(host, "@CoverPercent"))
        Assert.Equal(50D, Row(host, "@CoverAmount"))
        Assert.Equal(33.33D, Row(host, "@RetailPercent"))
        Assert.Equal(50D, Row(host, "@UnitPrice"))
    End Sub

    <Fact>
    Public Sub QuantityZero_ClearsTheUnitPriceAndMargins()
        Dim host As HostRun = StoreRow()
        ' With quantity 0 the unit price and cover percent come out 0 instead of dividing by zero.
        host.Run("open SDConsignmD 2", "row 1", "set Row.Quantity 0", "call WAmount", "set Row.Amount 200", "call VAmount")
        Assert.Equal(0D, Row(host, "@UnitPrice"))
        Assert.Equal(0D, Row(host, "@CoverPercent"))
    End Sub

    <Fact>
    Public Sub AReferenceCost_GivesTheCostAtTheReferenceRate()
        Dim host As HostRun = StoreRow()
        ' A reference cost of 5 at rate 2.5 gives a cost of 12.5. Going the other way, a cost of
        ' 30 gives 30 / 2.5 = 12.
        host.Run("open SDConsignmD 2", "row 1", "call WCost", "set Row.CostRef 5", "cell CostMode REF", "cell CellType 18", "call VCost")
        Assert.Equal(12.5D, Row(host, "Cost"))
        host.Run("call WCost", "set Row.Cost 30", "call VCost")
        Assert.Equal(12D, Row(host, "CostRef"))
    End Sub

    <Fact>
    Public Sub WithoutAReferenceRate_TheReferenceCostIsZero()
        Dim host As New HostRun()
        ' Without a reference currency option no rate is found, so CostRef is 0.
        host.Run("open SDConsignmD 2", "row 1", "call WCost", "set Row.Cost 30", "call VCost")
        Assert.Equal(0D, Row(host, "CostRef"))
    End Sub

    <Fact>
    Public Sub TheComputedColumns_ShowTheMarkupOverCost()
        Dim host As HostRun = StoreRow()
        ' The markup over cost is (120 − 100) / 100 = 20%.
        Dim shown As String = host.Run("open SDConsignmD 2", "row 1", "set Row.Amount 120", "set Row.Cost 100", "cell Expr @RetailPercent", "call DRowDiscount")
        Assert.Contains("DRowDiscount = 20", shown)
    End Sub

    <Fact>
    Public Sub RowTotals_LeaveOutDeletedRows()
        Dim host As New HostRun()
        ' RowTotals sums Quantity. Row 1 is deleted, so the total is only the new row's 4.
        host.Run("open SDInvoice 1", "let Doc.Values RowTotals Quantity", "newrow", "set Row.IDGRArticle 2", "call VArticle", "set Row.Quantity 3", "call VQuantity",
                 "row 1", "delete", "row 2", "set Row.Quantity 4", "call VQuantity")
        Assert.Equal(4D, CDec(host.Form.DocData("@Total_Quantity")))
    End Sub

    <Fact>
    Public Sub InAGrossDocument_TheTotalIsTheSumOfTheGrossAmounts()
        ' In a gross document the new row's 42 is taken as net, giving 42 × 1.2 = 50.4 gross, plus
        ' 30 gross for row 1, for a total of 80.4. The net is 25 + 42 = 67.
        Dim host As New HostRun("UPDATE SDInvoice SET Gross_Net = 1", "DELETE FROM GDTax")
        EnterRow(host, 2, "10")
        Assert.Equal(80.4D, CDec(host.Form.DocData("TotalAmount")))
        Assert.Equal(67D, CDec(host.Form.DocData("@NetAmount")))
    End Sub

End Class
