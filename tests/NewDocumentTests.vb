''' <summary>J2: a new document's defaults and the totals of an opened or copied one; J3: deal state, series and number.</summary>
Public Class NewDocumentTests

    ''' <summary>
    ''' These are user 1's defaults for a new invoice. Type 1 with series 3 is the default pair, and
    ''' type 2 with series 4 is the P pair that the deal-state test expects.
    ''' </summary>
    Private Shared ReadOnly Defaults() As String = {
        "INSERT INTO SAFUserOption VALUES (1, 'SDInvoice', 'DRStore', 2), (1, 'SDInvoice', 'GRCompany', 2), (1, 'SDInvoice', 'GRTax', 1), " &
        "(1, 'SDInvoice', 'GRProject', 5), (1, 'SDInvoice', 'GRTermPayment', 1), (1, 'SDInvoice', 'GRTermDelivery', 1), (1, 'SDInvoice', 'GRDocType', 1), " &
        "(1, 'SDInvoice', 'GRDocSeries', 3), (1, 'SDInvoice', 'GRDocTypeP', 2), (1, 'SDInvoice', 'GRDocSeriesP', 4)"}

    Private Shared Function Header(host As HostRun, field As String) As Object
        Return host.Form.DocData(field)
    End Function

    <Fact>
    Public Sub ANewDocument_GetsTheUsersDefaults_AndItsDates()
        ' A new invoice takes store, company, project and series from the defaults. It gets the
        ' document date today, a prompt date 30 days later and a delivery date 14 days later.
        Dim host As New HostRun(Defaults)
        host.Run("open SDInvoice")
        Assert.Equal(2, Header(host, "IDDRStore"))
        Assert.Equal(2, Header(host, "IDGRCompany"))
        Assert.Equal(5, Header(host, "IDGRProject"))
        Assert.Equal(3, Header(host, "IDGRDocSeries"))
        Assert.Equal(Today, CDate(Header(host, "DocDate")))
        Assert.Equal(Today.AddDays(30), CDate(Header(host, "PromptDate")))
        Assert.Equal(Today.AddDays(14), CDate(Header(host, "DeliveryDate")))
        Assert.Equal(4, Header(host, "IDEREmployee"))
    End Sub

    <Fact>
    Public Sub ANewDocumentWithoutASeries_IsTold()
        Dim host As New HostRun()
        ' Without a series default the form reports the missing series in its status.
        Assert.Contains("status: Missing doc. series", host.Run("open SDInvoice"))
    End Sub

    <Fact>
    Public Sub AChangedCompany_FillsOnlyTheEmptyDefaults()
        Dim host As New HostRun(Defaults.Concat({"UPDATE SDInvoice SET IDGRProject = 9"}).ToArray())
        ' Changing the company fills the cleared store from the defaults. The invoice's own
        ' project 9 is not overwritten by default 5.
        host.Run("open SDInvoice 1", "set IDDRStore 0", "set IDGRCompany 2", "call VGRCompany")
        Assert.Equal(2, Header(host, "IDDRStore"))
        Assert.Equal(9, Header(host, "IDGRProject"))
    End Sub

    <Fact>
    Public Sub OpeningOrCopyingADocument_ComputesItsTotals()
        Dim host As New HostRun()
        ' Opening invoice 1 computes net 25 and tax 5 at 20%. The copy keeps the row, has ID 0
        ' until saved and still shows a total of 25 × 1.2 = 30.
        host.Run("open SDInvoice 1")
        Assert.Equal(25D, CDec(Header(host, "@NetAmount")))
        Assert.Equal(5D, CDec(Header(host, "@TaxAmount")))
        host.Run("copy")
        Assert.Equal(0, Header(host, "ID"))
        Assert.Equal(25D, CDec(host.Form.Rows("Amount")))
        Assert.Equal(25D, CDec(Header(host, "@NetAmount")))
        Assert.Equal(30D, CDec(Header(host, "TotalAmount")))
        ' Saving gives the copy ID 4. Reopening it recomputes the same tax from its single row.
        host.Run("save")
        Dim id As Integer = CInt(Header(host, "ID"))
        Assert.Equal(4, id)
        host.Run("open SDInvoice " & id)
        Assert.Equal(5D, CDec(Header(host, "@TaxAmount")))
        Assert.Equal(1, host.Form.Rows.Count)
    End Sub

    <Fact>
    Public Sub ANewReceipt_GetsThePartnerItsBankAccountsAndTerms_AndAChangedPartnerReachesTheRows()
        Dim host As New HostRun("INSERT INTO SAFUserOption VALUES (1, 'PDReceiptD', 'GRCompany', 2), (1, 'PDReceiptD', 'DRStore', 1), (0, 'Owner', 'GRCompany', 1)",
                                "INSERT INTO GRBankAccount VALUES (1, 1, 'OWN-1', '', 1, 1), (2, 2, 'ACME-2', '', 0, 1), (3, 2, 'ACME-1', '', 1, 1)",
                                "UPDATE GRCompany SET IDGRTermPaymentP = 1 WHERE ID = 2")
        ' A new receipt gets partner 2 and that partner's account 3 rather than account 2. It also
        ' gets owner account 1 and the partner's IDGRTermPaymentP as the payment term.
        Assert.Contains("WDealState = True", host.Run("open PDReceiptD", "call WDealState"))
        Assert.Equal(2, Header(host, "IDPartner"))
        Assert.Equal(3, Header(host, "IDPartnerBAcc"))
        Assert.Equal(1, Header(host, "IDOwnerBAcc"))
        Assert.Equal(1, Header(host, "IDGRTermPayment"))
        ' The changed partner is confirmed with vbYes and is expected on row 2 as well.
        host.Run("open PDReceiptD 3", "set IDPartner 2", "answer 6", "call VPartner", "row 2")
        Assert.Equal(2, host.Form.Rows("IDGRCompany"))
    End Sub

    <Fact>
    Public Sub TheDealState_ChoosesTypeAndSeries_OnlyOnANewDocument()
        Dim host As New HostRun(Defaults)
        ' On a new invoice, deal state P switches to doc type 2. Validating series 3 resets the
        ' number typed in to 0, and a saved invoice gets False from WDealState.
        Dim shown As String = host.Run("open SDInvoice", "call WDealState", "set DealState P", "call VDealState", "set IDGRDocSeries 3", "set DocNo 17", "call VGRDocSeries")
        Assert.Contains("WDealState = True", shown)
        Assert.Equal(2, Header(host, "IDGRDocType"))
        Assert.Equal(0, Header(host, "DocNo"))
        Assert.Contains("WDealState = False", host.Run("open SDInvoice 1", "call WDealState"))
    End Sub

    <Fact>
    Public Sub AUsedSourceNumber_IsRefused_OrAskedAbout()
        ' Invoice 5 already uses source number 1001 for company 2, so invoice 1's number is
        ' expected to be refused. Number 1002 passes.
        Dim host As New HostRun("INSERT INTO SAFUserOption VALUES (1, 'SDInvoice', 'AskDocDisabled', 1)", "INSERT INTO SDInvoice (ID, SourceDocNo, DocDate, IDGRCompany) VALUES (5, '1001', '2026-03-01', 2)")
        Dim shown As String = host.Run("open SDInvoice 1", "call VSourceDocNo")
        Assert.Contains("VSourceDocNo = False", shown)
        Assert.Contains("VSourceDocNo = True", host.Run("set SourceDocNo 1002", "call VSourceDocNo"))
    End Sub

End Class
