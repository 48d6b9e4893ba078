''' <summary>J22–J25, J29: the menu commands client card, prepayment invoice, archive, unused records, interest note.</summary>
Public Class MenuTests

    ''' <summary>
    ''' Reads a header field of the document currently open in the host form.
    ''' </summary>
    Private Shared Function Header(host As HostRun, field As String) As Object
        Return host.Form.DocData(field)
    End Function

    <Fact>
    Public Sub AClientCard_SetsTheCustomerAndContact()
        Dim host As New HostRun("UPDATE SDInvoice SET IDGRCompany = 1, IDPartner = 1")
        ' The card text C100=3012 is queued for the Client card prompt. The card is expected to
        ' set company 2, contact person 1 and the company name.
        host.Run("open SDInvoice 1", "input Client card=C100=3012", "call ClientCard")
        Assert.Equal(2, Header(host, "IDGRCompany"))
        Assert.Equal(1, Header(host, "IDGRCompContPerson"))
        Assert.Equal("Acme Corp", Header(host, "CompanyName"))
    End Sub

    <Fact>
    Public Sub AnUnknownCard_ChangesNothing_AndAnExpiredOneIsTold()
        Dim host As New HostRun("UPDATE SDInvoice SET IDGRCompany = 1, IDPartner = 1")
        ' An unknown card gives a message and leaves the company at its earlier value 1. The card
        ' C200=2001 is reported as expired instead.
        Dim shown As String = host.Run("open SDInvoice 1", "input Client card=NOPE", "call ClientCard")
        Assert.Contains("message: Client card does not exist", shown)
        Assert.Equal(1, Header(host, "IDGRCompany"))
        Assert.Contains("message: Client card has expired", host.Run("input Client card=C200=2001", "call ClientCard"))
    End Sub

    <Fact>
    Public Sub APrepaymentInvoice_PrintsWithTheChosenReport()
        ' Invoice 9 is marked as a prepayment invoice and linked through GDocRel to consignment 2.
        ' The report form PREPAY is expected to print report 2 with invoice 9 as the selection.
        Dim host As New HostRun("INSERT INTO SDInvoice (ID, SourceDocNo, DocDate, TotalAmountBase, APInvoice) VALUES (9, 'AP-9', '2026-11-20', 12, 1)",
                                "INSERT INTO GDocRel VALUES (1, 'SDConsignmD', 2, 'SDInvoice', 9)")
        Dim shown As String = host.Run("open SDConsignmD 2", "input Report form=PREPAY", "call PrintAPInvoice")
        Assert.Contains("Prepayment invoice=AP-9", shown)
        Assert.Contains("print report 2 selection 9", shown)
        Assert.Contains("PrintAPInvoice = True", shown)
    End Sub

    <Fact>
    Public Sub WithoutALinkedPrepaymentInvoice_ItIsTold()
        Dim host As New HostRun()
        ' Without a GDocRel link the command only shows a message and prints nothing.
        Dim shown As String = host.Run("open SDConsignmD 2", "call PrintAPInvoice")
        Assert.Contains("message: No prepayment invoices", shown)
        Assert.DoesNotContain("print report", shown)
    End Sub

    <Fact>
    Public Sub ArchivingRecords_MarksAndLogsThemAfterYes_AndOnlyThen()
        Dim host As New HostRun()
        ' No answer is queued on the first call, so nothing is archived and the count of 'A'
        ' records stays 0.
        host.Run("open GRArticle 1", "call ArchiveRecords")
        Assert.Contains("count=0", host.Run("sql SELECT 'count=' || Count(*) FROM GRArticle WHERE Record_State = 'A'"))
        ' Answer 6 is vbYes. After it, article 1 has Record_State 'A' and one SAFLog row describes
        ' the archiving.
        host.Run("answer 6", "call ArchiveRecords")
        Assert.Contains("Record_State=A", host.Run("sql SELECT Record_State FROM GRArticle WHERE ID = 1"))
        Assert.Contains("Description=archive record, SAFType=GRArticle, RecID=1, Name=PEN", host.Run("sql SELECT * FROM SAFLog"))
    End Sub

    <Fact>
    Public Sub UnusedRecords_AreTheOnesWithoutStockOrDocuments()
        ' Article 2's stock is zeroed, and its only other use is a row on invoice 7 dated
        ' 2025-05-01.
        Dim host As New HostRun("UPDATE DCurBalanceStore SET Quantity = 0, AmountBase = 0 WHERE IDGRArticle = 2",
                                "INSERT INTO SDInvoice (ID, DocDate) VALUES (7, '2025-05-01')", "INSERT INTO SDInvoiceRow (ID, IDDoc, IDGRArticle) VALUES (7, 7, 2)")
        ' With Date 2026-01-01 the older invoice does not count, so article 2 joins 3 and 4 as
        ' unused.
        Assert.Contains("list: 2, 3, 4", host.Run("open GRArticle 1", "input Date=2026-01-01", "call FilterUnused"))
        ' Without a date the invoice keeps article 2 in use. The trailing newline makes sure 4 is
        ' the last entry.
        Assert.Contains("list: 3, 4" & Environment.NewLine, host.Run("open GRArticle 1", "call FilterUnused"))
        ' Answer 2 is vbCancel, and cancelling prints no list at all.
        Assert.DoesNotContain("list:", host.Run("open GRArticle 1", "answer 2", "call FilterUnused"))
    End Sub

    <Fact>
    Public Sub TheInterestNote_ListsThePenaltyRowsOfTheInvoice()
        Dim host As New HostRun("INSERT INTO SDInvoiceRowPenalty VALUES (1, 1, 0, '2026-12-20', 1.5), (2, 0, 1, '2026-12-21', 2.5), (3, 0, 7, '2026-12-22', 9)")
        ' The interest note opens its read form. Of the three penalty rows inserted, only the ones
        ' with amounts 1.5 and 2.5 are expected to be listed.
        Dim shown As String = host.Run("open SDInvoice 1", "call InterestNoteInfo")
        Assert.Contains("show form SAFViivisArveRead", shown)
        Assert.Contains("Amount=1.5", shown)
        Assert.Contains("Amount=2.5", shown)
        Assert.DoesNotContain("Amount=9", shown)
    End Sub

End Class

''' <summary>J26–J28: percent discounts, production costs, adding articles from the article form.</summary>
Public Class RowMenuTests

    ''' <summary>
    ''' Reads a field of the current document row as a Decimal.
    ''' </summary>
    Private Shared Function Row(host As HostRun, field As String) As Decimal
        Return CDec(host.Form.Rows(field))
    End Function

    <Fact>
    Public Sub APercent_ChangesTheRowsAmountsAndPrices_AndTheTotalsFollow()
        Dim host As New HostRun()
        ' Row 1 has amount 25 and price 2.5. A -10% change gives 22.5 and 2.25, and the total with
        ' 20% tax becomes 22.5 × 1.2 = 27.
        host.Run("open SDInvoice 1", "row 1", "input Percent=-10", "call ComputePercentAmount")
        Assert.Equal(22.5D, Row(host, "Amount"))
        Assert.Equal(2.25D, Row(host, "Price"))
        Assert.Equal(27D, CDec(host.Form.DocData("TotalAmount")))
    End Sub

    <Fact>
    Public Sub ThePriceListVariant_RepricesFromTheListPrice()
        Dim host As New HostRun()
        ' The price list variant starts again from list price 2.5, not from the discounted 2.25.
        ' That gives 2.5 × 1.1 = 2.75, an amount of 2.75 × 10 = 27.5 and DiscountPercent 10.
        host.Run("open SDInvoice 1", "row 1", "input Percent=-10", "call ComputePercentAmount", "input Percent=10", "call ComputePercentPricelist")
        Assert.Equal(2.75D, Row(host, "Price"))
        Assert.Equal(27.5D, Row(host, "Amount"))
        Assert.Equal(10D, Row(host, "DiscountPercent"))
    End Sub

    <Fact>
    Public Sub CancelOrNoCurrentRow_ChangesNothing()
        Dim host As New HostRun()
        ' Answer 2 (vbCancel) returns False and leaves the amount at 25. The document has a single
        ' row, so row 2 is not a current row and the price list variant returns False.
        Assert.Contains("ComputePercentAmount = False", host.Run("open SDInvoice 1", "row 1", "answer 2", "call ComputePercentAmount"))
        Assert.Equal(25D, Row(host, "Amount"))
        Assert.Contains("ComputePercentPricelist = False", host.Run("row 2", "call ComputePercentPricelist"))
    End Sub

    <Fact>
    Public Sub ProductionCosts_RefuseACertifiedDocument()
        Dim host As New HostRun("UPDATE SDConsignmD SET IsCertified = 1")
        ' The certified check comes before any locking, so neither lock nor unlock is printed.
        Dim shown As String = host.Run("open SDConsignmD 2", "call ComputeProductionCosts")
        Assert.Contains("message: A certified document cannot be changed", shown)
        Assert.DoesNotContain("lock", shown)
    End Sub

    ''' <summary>A cost list (pen at 1.5) on the main store, and the store rows as production rows.</summary>
    Private Shared ReadOnly CostList() As String = {
        "INSERT INTO GRPriceList (ID, Code, IDFirst, IsBruto, WithoutPriceCut, IDGRCurrency, BeginDate, EndDate) VALUES (3, 'COST', 0, 0, 0, 1, '2020-01-01', '1899-12-30')",
        "INSERT INTO GRPriceListRel (ID, IDGRPriceList, IDGRArticle, Price, BeginDate, IDGRUnit) VALUES (30, 3, 1, 1.5, '2020-01-01', 1)",
        "UPDATE DRStore SET IDGRPriceList = 3 WHERE ID = 1", "UPDATE DDStoreDRow SET ArticleType = 'P'"}

    <Fact>
    Public Sub ProductionCosts_ComeFromTheStoresPriceList_AndAReceiptsAmountsFromItsOwn()
        Dim host As New HostRun(CostList.Concat({"UPDATE PDReceiptD SET IDGRPriceList = 3"}).ToArray())
        ' Both runs are confirmed with vbYes. The consignment uses the store's list and the
        ' receipt uses its own, both list 3 at 1.5.
        host.Run("open SDConsignmD 2", "answer 6", "call ComputeProductionCosts", "open PDReceiptD 3", "answer 6", "call ComputeProductionCosts")
        Dim shown As String = host.Run("sql SELECT ID, Cost, Amount FROM DDStoreDRow ORDER BY ID")
        ' Row 1's cost is 4 pieces × 1.5 = 6, and its amount of 100 is left unchanged.
        Assert.Contains("1: ID=1, Cost=6, Amount=100", shown)
        Assert.Contains("2: ID=20, Cost=0, Amount=4.5", shown)
        ' After both runs no SAFLock row and no table whose name starts with tmp may remain.
        Assert.Contains("count=0", host.Run("sql SELECT 'count=' || ((SELECT Count(*) FROM SAFLock) + (SELECT Count(*) FROM sqlite_master WHERE name LIKE 'tmp%'))"))
    End Sub

    <Fact>
    Public Sub ProductionCosts_OfADocumentWithoutADate_TakeEveryList()
        ' A document without a date still finds list 3, so row 1 gets the same cost of 6.
        Dim host As New HostRun(CostList.Concat({"UPDATE SDConsignmD SET DocDate = NULL"}).ToArray())
        host.Run("open SDConsignmD 2", "answer 6", "call ComputeProductionCosts")
        Assert.Contains("ID=1, Cost=6", host.Run("sql SELECT ID, Cost FROM DDStoreDRow WHERE ID = 1"))
    End Sub

    <Fact>
    Public Sub AMissingCurrencyRate_StopsTheRun_AndUnlocks()
        ' Currency conversion is on and the list is priced in USD, but no USD rate exists. The run
        ' must stop with a message and still release its lock.
        Dim host As New HostRun("INSERT INTO SAFUserOption VALUES (0, 'GDocument', 'ConvertPriceListCurrency', 1)", "INSERT INTO GRCurrency VALUES (2, 'USD', 'Dollar')",
                                "INSERT INTO GRPriceList (ID, Code, IDFirst, IsBruto, WithoutPriceCut, IDGRCurrency, BeginDate, EndDate) VALUES (3, 'USD', 0, 0, 0, 2, '2020-01-01', '2099-12-31')",
                                "INSERT INTO GRPriceListRel (ID, IDGRPriceList, IDGRArticle, Price, BeginDate, IDGRUnit) VALUES (30, 3, 1, 2, '2020-01-01', 1)",
                                "UPDATE DDStoreDRow SET ArticleType = 'P'")
        Dim shown As String = host.Run("open SDConsignmD 2", "answer 6", "call ComputeProductionCosts")
        Assert.Contains("message: Currency rate is missing (USD)", shown)
        Assert.Contains("unlock", shown)
        Assert.Contains("count=0", host.Run("sql SELECT 'count=' || Count(*) FROM SAFLock"))
    End Sub

    <Fact>
    Public Sub ADocumentLockedByAnotherUser_IsNotCosted()
        ' The document is already locked by user 2, so the message names the document number and
        ' that user.
        Dim host As New HostRun("INSERT INTO SAFLock VALUES ('SDConsignmD', 2, 2)")
        Dim shown As String = host.Run("open SDConsignmD 2", "answer 6", "call ComputeProductionCosts")
        Assert.Contains("message: Production costs cannot be found: document S-1 is locked by user Other User", shown)
    End Sub

    <Fact>
    Public Sub ArticlesChosenInTheArticleForm_BecomeRowsOfTheDocument()
        Dim host As New HostRun("INSERT INTO SAFUserOption VALUES (0, 'GRArticle', 'ProductAddForm', 5)")
        ' ShowAddArticles opens the article form. The answer confirms adding, and "back" returns
        ' to the invoice, which now has a second row for article 2 at 2.5.
        Dim shown As String = host.Run("open SDInvoice 1", "call ShowAddArticles", "answer 6", "call AddArtToDocument", "back")
        Assert.Contains("opened GRArticle 1 (GRArticle (INV, Acme Corp, ", shown)
        Assert.Equal(2, host.Form.Rows.Count)
        Assert.Equal("Ball pen", host.Form.Rows("Name"))
        Assert.Equal(2.5D, Row(host, "Amount"))
    End Sub

    <Theory>
    <InlineData("INSERT INTO SAFLock VALUES ('SDInvoice', 1, 2)")>
    <InlineData("INSERT INTO SAFAccess VALUES (1, 'DOCUMENT', 'SDInvoice', 1)")>
    Public Sub ALockedDocument_OrOneWithoutTheModifyRight_GetsNoArticles(refusal As String)
        ' Both a lock by another user and a SAFAccess row refuse the add. Either way the same
        ' message is shown and the invoice keeps its one row.
        Dim host As New HostRun("INSERT INTO SAFUserOption VALUES (0, 'GRArticle', 'ProductAddForm', 5)", refusal)
        Dim shown As String = host.Run("open SDInvoice 1", "call ShowAddArticles", "answer 6", "call AddArtToDocument", "back")
        Assert.Contains("message: Can't add articles - destination document is locked!", shown)
        Assert.Equal(1, host.Form.Rows.Count)
    End Sub

End Class
