''' <summary>J15–J17: header fields pushed to the rows after the user's answer.</summary>
Public Class HeaderTests

    ''' <summary>
    ''' Reads a field by name through the form's Rows.
    ''' </summary>
    Private Shared Function Row(host As HostRun, field As String) As Object
        Return host.Form.Rows(field)
    End Function

    <Fact>
    Public Sub ANewDocumentWarehouse_GoesToTheRowsWithTheirCost_AfterYes()
        Dim host As New HostRun()
        ' Yes (6) moves store 2 into the row's sender store and takes its cost of 12.
        Dim shown As String = host.Run("open SDConsignmD 2", "set IDDRStore 2", "answer 6", "call VDRStore")
        Assert.Contains("message: Change warehouses in all rows? -> 6", shown)
        Assert.Equal(2, Row(host, "IDSenderStore"))
        Assert.Equal(12D, CDec(Row(host, "Cost")))
    End Sub

    <Fact>
    Public Sub NoOrStoreZero_LeaveTheRows()
        Dim host As New HostRun()
        ' No (7) keeps the row's store at 1, and store 0 neither asks nor changes it.
        host.Run("open SDConsignmD 2", "set IDDRStore 2", "answer 7", "call VDRStore")
        Assert.Equal(1, Row(host, "IDSenderStore"))
        Dim shown As String = host.Run("set IDDRStore 0", "call VDRStore")
        Assert.DoesNotContain("message:", shown)
        Assert.Equal(1, Row(host, "IDSenderStore"))
    End Sub

    <Fact>
    Public Sub AHeaderProject_FillsTheRows_AndZeroAsksToClearThem()
        Dim host As New HostRun()
        ' No answer is queued here, yet the row still gets project 7 after the question.
        Dim shown As String = host.Run("open SDConsignmD 2", "set IDGRProject 7", "call VGRProject")
        Assert.Contains("message: Fill projects in the rows?", shown)
        Assert.Equal(7, Row(host, "IDGRProject"))
        ' Setting 0 asks a different question, and Yes clears the row's project.
        shown = host.Run("set IDGRProject 0", "answer 6", "call VGRProject")
        Assert.Contains("message: Clear projects in the rows?", shown)
        Assert.Equal(0, Row(host, "IDGRProject"))
    End Sub

    <Fact>
    Public Sub TheAskRegisterOption_AnswersWithoutAsking()
        ' The AskRegister option AlwaysNo for user 1 answers the worker and register questions
        ' with No, so nothing is shown and the row fields stay Nothing.
        Dim host As New HostRun("INSERT INTO SAFUserOption VALUES (1, 'SDConsignmD', 'AskRegister', 'AlwaysNo')")
        Dim shown As String = host.Run("open SDConsignmD 2", "set IDWorker 3", "call VWorker", "set IDGARegister1 4", "cell Expr GARegister1.Code", "call VRegisters")
        Assert.DoesNotContain("message:", shown)
        Assert.Null(Row(host, "IDWorker"))
        Assert.Null(Row(host, "IDGARegister1"))
    End Sub

    <Fact>
    Public Sub AHeaderRegister_IsCopiedToTheRows()
        Dim host As New HostRun()
        Dim shown As String = host.Run("open SDConsignmD 2", "set IDGARegister1 4", "cell Expr GARegister1.Code", "call VRegisters")
        Assert.Contains("message: Do you want to copy the registers to the rows?", shown)
        Assert.Equal(4, Row(host, "IDGARegister1"))
    End Sub

    <Fact>
    Public Sub TheCountry_IsCopiedToAllRows()
        Dim host As New HostRun()
        ' No question is asked; the country goes straight to the row.
        host.Run("open SDConsignmD 2", "set Country EE", "call VCountry")
        Assert.Equal("EE", Row(host, "Country"))
    End Sub

    <Fact>
    Public Sub AHeaderTax_GoesToTheRows_AndTheTotalsFollow()
        Dim host As New HostRun()
        ' Tax 2 leaves the total at 25; tax 1 lifts the unit price from 10 to 12 and the total
        ' from 25 to 30, both by a factor of 1.2.
        host.Run("open SDInvoice 1", "row 1", "set Row.@UnitPrice 10", "set IDGRTax 2", "call VTax")
        Assert.Equal(2, Row(host, "IDGRTax"))
        Assert.Equal(25D, CDec(host.Form.DocData("TotalAmount")))
        host.Run("set IDGRTax 1", "call VTax")
        Assert.Equal(12D, CDec(Row(host, "@UnitPriceTax")))
        Assert.Equal(30D, CDec(host.Form.DocData("TotalAmount")))
    End Sub

    <Fact>
    Public Sub RemovingTheHeaderTax_AsksBeforeClearingTheRowTaxes()
        Dim host As New HostRun()
        ' No (7) keeps the row tax at 1; the same change answered Yes (6) clears it.
        Dim shown As String = host.Run("open SDInvoice 1", "row 1", "set IDGRTax 0", "answer 7", "call VTax")
        Assert.Contains("message: Delete tax on document rows? -> 7", shown)
        Assert.Equal(1, Row(host, "IDGRTax"))
        host.Run("set IDGRTax 0", "answer 6", "call VTax")
        Assert.Equal(0, Row(host, "IDGRTax"))
    End Sub

End Class
