''' <summary>J19: price list and price cut; J20: company and partner, currency, credit limit, notes.</summary>
Public Class CompanyTests

    ''' <summary>
    ''' Seeds a second price list, 2, whose one price row gives article 1 the price 3 in unit 1;
    ''' tests that set IDGRPriceList to 2 read their new prices from it.
    ''' </summary>
    Private Shared ReadOnly ShopList() As String = {
        "INSERT INTO GRPriceList (ID, Code, Name, IDFirst, IsBruto, WithoutPriceCut, IDGRCurrency) VALUES (2, 'SHOP', 'Shop prices', 0, 0, 0, 1)",
        "INSERT INTO GRPriceListRel (ID, IDGRPriceList, IDGRArticle, Price, BeginDate, IDGRUnit) VALUES (10, 2, 1, 3, '2020-01-01', 1)"}

    ''' <summary>
    ''' Asks the form which object holds the named field, then reads that field from it by the same
    ''' name, so a dotted name such as Row.Price goes whole to both calls.
    ''' </summary>
    Private Shared Function Field(host As HostRun, name As String) As Object
        Dim ob = host.Form.Target(name)
        Return ob(name)
    End Function

    <Fact>
    Public Sub AnotherPriceList_RepricesTheRowsWithTheCut_AfterYes()
        Dim host As New HostRun(ShopList)
        ' Each answer is queued before the call that asks; 6 is the VB message box result for Yes,
        ' so the row is repriced with the cut.
        Dim shown As String = host.Run("open SDInvoice 1", "row 1", "set PriceCut -10", "set IDGRPriceList 2", "answer 6", "call VPriceList")
        Assert.Contains("message: Recompute row amounts? -> 6", shown)
        Assert.Equal("Shop prices", Field(host, "PriceList"))
        ' The list price of 3 with a cut of -10 gives 3 × 0.9 = 2.7; the row amount of 27 is ten
        ' times that, and the total of 32.4 is 1.2 times 27.
        Assert.Equal(2.7D, CDec(Field(host, "Row.Price")))
        Assert.Equal(27D, CDec(Field(host, "Row.Amount")))
        Assert.Equal(32.4D, CDec(Field(host, "TotalAmount")))
    End Sub

    <Fact>
    Public Sub No_RefreshesTheUnitPricesOnly()
        Dim host As New HostRun(ShopList)
        host.Run("open SDInvoice 1", "row 1", "set IDGRPriceList 2", "answer 7", "call VPriceList")
        ' With No (7) only the unit price is taken from the new list, 3, while the row amount
        ' stays at 25.
        Assert.Equal(3D, CDec(Field(host, "Row.UnitPrice")))
        Assert.Equal(25D, CDec(Field(host, "Row.Amount")))
    End Sub

    <Fact>
    Public Sub PriceListZero_ClearsItsNameAndCut()
        Dim host As New HostRun()
        ' The cut and the name are set first, so the asserts show both being cleared when the list
        ' goes to 0.
        host.Run("open SDInvoice 1", "set PriceCut -10", "set PriceList Base", "set IDGRPriceList 0", "call VPriceList")
        Assert.Equal("", Field(host, "PriceList"))
        Assert.Equal(0D, CDec(Field(host, "PriceCut")))
    End Sub

    <Fact>
    Public Sub ChoosingACompany_FillsTheHeader()
        ' Contact person 7 belongs to company 1, and the company gets payment term 1 and sales
        ' manager 3, so choosing it has values to copy.
        Dim host As New HostRun("INSERT INTO GRCompContPerson VALUES (7, 1, 'Anna', '', 1, 0)", "UPDATE GRCompany SET IDGRTermPayment = 1, IDSalesManager = 3 WHERE ID = 1")
        host.Run("open SDInvoice 1", "set IDGRCompany 1", "call VGRCompany")
        Assert.Equal("Demo Ltd", Field(host, "CompanyName"))
        Assert.Equal("Main St 1", Field(host, "CompanyAddr"))
        Assert.Equal(1, Field(host, "IDPartner"))
        Assert.Equal(7, Field(host, "IDGRCompContPerson"))
        Assert.Equal(1, Field(host, "IDGRTermPayment"))
        ' The company's sales manager, 3, goes into the header's worker field.
        Assert.Equal(3, Field(host, "IDWorker"))
        ' Payment term 1 puts the due date 30 days after the invoice date of 2026-12-01.
        Assert.Equal(#12/31/2026#, CDate(Field(host, "PromptDate")))
    End Sub

    <Fact>
    Public Sub AChangedPartner_BringsItsSettings()
        Dim host As New HostRun("UPDATE GRCompany SET IDGRTermPayment = 1 WHERE ID = 1")
        host.Run("open SDInvoice 1", "set IDPartner 1", "answer 6", "call VPartner")
        Assert.Equal(1, Field(host, "IDGRTermPayment"))
    End Sub

    <Fact>
    Public Sub ABatchInvoice_KeepsItsCompanyAndPartner_AndWhatTheUserTyped()
        ' Linking two SDConsignmD documents, 2 and 7, to invoice 1 makes it a batch invoice.
        Dim host As New HostRun("INSERT INTO GDocRel VALUES (1, 'SDConsignmD', 2, 'SDInvoice', 1), (2, 'SDConsignmD', 7, 'SDInvoice', 1)")
        Dim shown As String = host.Run("open SDInvoice 1", "set Memo ""Deliver Friday""", "set PriceCut -10", "set IDGRCompany 1", "call VGRCompany", "set IDPartner 1", "call VPartner")
        Assert.Contains("message: Company cannot be changed on batch invoice", shown)
        ' Company and partner stay at 2 although 1 was set and validated, and the memo and cut
        ' typed beforehand survive.
        Assert.Equal(2, Field(host, "IDGRCompany"))
        Assert.Equal(2, Field(host, "IDPartner"))
        Assert.Equal("Deliver Friday", Field(host, "Memo"))
        Assert.Equal(-10D, CDec(Field(host, "PriceCut")))
    End Sub

    <Fact>
    Public Sub UnpaidInvoicesOverTheCreditLimit_AreWarned()
        Dim host As New HostRun("INSERT INTO SAFUserOption VALUES (0, 'SDInvoice', 'CheckCreditLimit', 1)", "UPDATE GRCompany SET CreditLimit = 10 WHERE ID = 2")
        Dim shown As String = host.Run("open SDInvoice 1", "set IDGRCompany 2", "call VGRCompany")
        ' The CheckCreditLimit option turns the check on; the message shows both sums with two
        ' decimals, unpaid 30.00 against the limit of 10 set on company 2.
        Assert.Contains("message: Company 'ACME' credit limit is exceeded: unpaid invoices 30.00 - credit limit 10.00", shown)
    End Sub

    <Fact>
    Public Sub ABlockingNote_RefusesTheCompany_AndAPlainNoteIsShown()
        ' A note starting with @$$ refuses the company and is shown without that prefix; a note
        ' without it is only shown.
        Dim host As New HostRun("UPDATE GRCompany SET Message = '@$$Stop deliveries' WHERE ID = 1", "UPDATE GRCompany SET Message = 'Call first' WHERE ID = 2")
        Dim shown As String = host.Run("open SDInvoice 1", "set IDGRCompany 1", "call VGRCompany")
        Assert.Contains("message: Stop deliveries", shown)
        Assert.Contains("VGRCompany = False", shown)
        shown = host.Run("set IDGRCompany 2", "call VGRCompany")
        Assert.Contains("message: Call first", shown)
        Assert.Contains("VGRCompany = True", shown)
    End Sub

    <Fact>
    Public Sub AForeignCurrency_IsRefusedWithoutALicence()
        Dim host As New HostRun("INSERT INTO GRCurrency VALUES (2, 'USD', 'Dollar')")
        Dim shown As String = host.Run("open SDInvoice 1", "set IDGRCurrency 2", "call VGRCurrency")
        Assert.Contains("status: No multicurrency license", shown)
        ' The refused currency is put back to 1.
        Assert.Equal(1, Field(host, "IDGRCurrency"))
    End Sub

End Class
