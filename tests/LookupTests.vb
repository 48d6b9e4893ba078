''' <summary>J30: lookup criteria; J31: formulas on a row.</summary>
Public Class LookupTests

    <Fact>
    Public Sub ACriterion_FiltersTheLookup_ToTheRecordsThatFit()
        ' Contact person 2 is hidden from reports before the session starts. The company filter
        ' therefore shows an ShowInReport condition and leaves record 1 only.
        Dim host As New HostRun("UPDATE GRCompContPerson SET ShowInReport = 0 WHERE ID = 2")
        Dim shown As String = host.Run("open SDInvoice 1", "lookup IDGRDocSeries CrDocSeries", "lookup IDGRCompContPerson CrGRCompany")
        Assert.Contains("filter: DocType = 'SDInvoice'" & Environment.NewLine & "records: 3, 4", shown)
        Assert.Contains("filter: IDGRCompany = 2 AND ShowInReport <> 0" & Environment.NewLine & "records: 1", shown)
    End Sub

    <Fact>
    Public Sub PriceLists_AreThoseValidOnTheDocumentDate()
        ' List 2 ended before the document date, and list 3 has EndDate 1899-12-30. Only 1 and 3
        ' are expected, so that end date leaves list 3 open.
        Dim host As New HostRun("INSERT INTO GRPriceList (ID, Code, BeginDate, EndDate) VALUES (2, 'OLD', '2020-01-01', '2025-12-31'), (3, 'OPEN', '2026-01-01', '1899-12-30')")
        Assert.Contains("records: 1, 3", host.Run("open SDInvoice 1", "lookup IDGRPriceList CrPriceList"))
    End Sub

    <Fact>
    Public Sub Units_AreThoseRelatedToTheArticlesUnit()
        Dim host As New HostRun()
        ' The unit filter for row 1 takes the unit itself and the units whose IDFirst points to
        ' it.
        Assert.Contains("filter: ID=1 Or IDFirst=1" & Environment.NewLine & "records: 1, 2", host.Run("open SDInvoice 1", "row 1", "lookup Row.IDGRUnit CrUnits"))
    End Sub

    <Fact>
    Public Sub Addresses_AreTheCompanysAddresses()
        Dim host As New HostRun()
        Assert.Contains("list: Dock 7, Harbour Rd 5 | Harbour Rd 5", host.Run("open SDInvoice 1", "lookup CompanyAddr CrAddress"))
    End Sub

    <Fact>
    Public Sub NoCompanyOrDate_ClearsTheFilter()
        Dim host As New HostRun()
        ' Company 0 and DocDate 1899-12-30 remove the company and date conditions. The filter line
        ' is then printed empty but still present.
        Dim shown As String = host.Run("open SDInvoice 1", "set IDGRCompany 0", "lookup IDGRCompContPerson CrGRCompany", "set DocDate 1899-12-30", "lookup IDGRPriceList CrPriceList")
        Assert.DoesNotContain("filter: IDGRCompany", shown)
        Assert.DoesNotContain("filter: BeginDate", shown)
        Assert.Contains("filter: " & Environment.NewLine & "records: 1", shown)
    End Sub

    <Fact>
    Public Sub AFormula_TurnsGrossIntoNet_AndWritesTheGross()
        ' With 19% tax and quantity 2, B(119) gives 119 / 1.19 = 100 and BU(119) gives 100 × 2 =
        ' 200. The form's row GrossAmount is set to 119.
        Dim host As New HostRun("UPDATE GRTax SET TaxPercent = 19 WHERE ID = 1", "UPDATE SDInvoiceRow SET Quantity = 2")
        Dim shown As String = host.Run("open SDInvoice 1", "row 1", "call EvaluateExpr B(119)", "call EvaluateExpr BU(119)", "call EvaluateExpr S(4)+I(8)")
        Assert.Contains("EvaluateExpr = 100" & Environment.NewLine, shown)
        Assert.Contains("EvaluateExpr = 200" & Environment.NewLine, shown)
        Assert.Contains("EvaluateExpr = -4" & Environment.NewLine, shown)
        Assert.Equal(119D, CDec(host.Form.Rows("GrossAmount")))
    End Sub

    <Fact>
    Public Sub AFormulaThatDoesNotParse_GivesNothing_AndTheSyntaxCheckGivesZero()
        Dim host As New HostRun()
        ' The incomplete formula "1+" gives no value. EvaluateExprEx on a formula gives 0.
        Dim shown As String = host.Run("open SDInvoice 1", "row 1", "call EvaluateExpr ""1+""", "call EvaluateExprEx B(119)+U(2)")
        Assert.Contains("EvaluateExpr = (nothing)", shown)
        Assert.Contains("EvaluateExprEx = 0", shown)
    End Sub

    <Fact>
    Public Sub WithoutARowTax_TheDocumentsTaxIsUsed()
        ' The row has no tax, so the document's 25% is used: 125 / 1.25 = 100.
        Dim host As New HostRun("UPDATE SDInvoiceRow SET IDGRTax = 0", "UPDATE GRTax SET TaxPercent = 25 WHERE ID = 1")
        Assert.Contains("EvaluateExpr = 100" & Environment.NewLine, host.Run("open SDInvoice 1", "row 1", "call EvaluateExpr B(125)"))
    End Sub

End Class
