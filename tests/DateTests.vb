''' <summary>J18: dates and terms; J21: the reference number and default names. On the sales invoice of 2026-12-01.</summary>
Public Class DateTests

    ''' <summary>
    ''' Reads a field from whichever object the form's Target gives for that name.
    ''' </summary>
    Private Shared Function Field(host As HostRun, name As String) As Object
        Dim ob = host.Form.Target(name)
        Return ob(name)
    End Function

    <Fact>
    Public Sub APaymentTerm_GivesTheDueDateAndPenalty_AndTheDocumentDateMovesThem()
        Dim host As New HostRun()
        ' Term 1 sets the due date 30 days after the document date: 2026-12-01 + 30 days =
        ' 2026-12-31.
        host.Run("open SDInvoice 1", "set IDGRTermPayment 1", "call VTermPayment")
        Assert.Equal(#12/31/2026#, CDate(Field(host, "PromptDate")))
        Assert.Equal(0.05D, CDec(Field(host, "PenaltyPercent")))
        ' Moving the document date to 2026-12-05 moves the deal date with it and the due date by
        ' the same 30 days, to 2027-01-04.
        host.Run("set DocDate 2026-12-05", "call VDocDate")
        Assert.Equal(#12/5/2026#, CDate(Field(host, "DealDate")))
        Assert.Equal(#1/4/2027#, CDate(Field(host, "PromptDate")))
    End Sub

    <Fact>
    Public Sub ADeliveryTerm_GivesTheDeliveryDate_ToTheRowsToo()
        Dim host As New HostRun()
        host.Run("open SDInvoice 1", "row 1", "set IDGRTermDelivery 1", "call VTermDelivery")
        ' Delivery term 1 gives 14 days after 2026-12-01, and the row's delivery date follows the
        ' header's.
        Assert.Equal(#12/15/2026#, CDate(Field(host, "DeliveryDate")))
        Assert.Equal(#12/15/2026#, CDate(Field(host, "Row.DeliveryDate")))
    End Sub

    <Fact>
    Public Sub AnEmptyDate_OrADueDateBeforeTheDocument_IsRefused()
        Dim host As New HostRun()
        ' 1899-12-30 is day zero of OLE Automation dates and counts as a missing date; the due
        ' date of 2026-11-01 is earlier than the invoice's 2026-12-01.
        Dim shown As String = host.Run("open SDInvoice 1", "set PromptDate 2026-11-01", "call VPromptDate", "set DocDate 1899-12-30", "call VDocDate")
        Assert.Contains("status: Document date is missing", shown)
        Assert.Contains("VDocDate = False", shown)
        Assert.Contains("status: Due date earlier than document date", shown)
        Assert.Contains("VPromptDate = False", shown)
    End Sub

    <Fact>
    Public Sub ADateInAClosedPeriod_IsRefused_AndOneOutsideTheWindowAsks()
        ' The DateFixed option stores 2026-12-01 as an OLE Automation number for SD, so 2026-11-30
        ' falls in the closed period; DocDateLimit sets a window of 3.
        Dim host As New HostRun("INSERT INTO SAFUserOption VALUES (0, 'DateFixed', 'SD', " & #12/1/2026#.ToOADate() & ")",
                                "INSERT INTO SAFUserOption VALUES (0, 'GDocument', 'DocDateLimit', 3)")
        Dim shown As String = host.Run("open SDInvoice 1", "set DocDate 2026-11-30", "call VDocDate")
        Assert.Contains("status: Document date is in a closed period", shown)
        Assert.Contains("VDocDate = False", shown)
        ' Dates are built from Today so the test holds on any run day; with the limit of 3, a date
        ' 10 days ahead asks and No (7) refuses it, while one 2 days ahead passes silently.
        shown = host.Run("set DocDate " & Today.AddDays(10).ToString("yyyy-MM-dd"), "answer 7", "call VDocDate")
        Assert.Contains("-> 7", shown)
        Assert.Contains("VDocDate = False", shown)
        Assert.DoesNotContain("message:", host.Run("set DocDate " & Today.AddDays(2).ToString("yyyy-MM-dd"), "call VDocDate"))
    End Sub

    <Fact>
    Public Sub AReferenceNumberEndingInR_GetsItsCheckDigit_AndAWrongOneIsRefused()
        Dim host As New HostRun()
        ' The trailing R is replaced by the check digit, which for 12345 is 3.
        host.Run("open SDInvoice 1", "set ReferenceNo 12345R", "call VReferenceNo")
        Assert.Equal("123453", Field(host, "ReferenceNo"))
        Dim shown As String = host.Run("set ReferenceNo 123451", "call VReferenceNo")
        Assert.Contains("status: Invoice no. is not correct, the last figure must be 3", shown)
        Assert.Contains("VReferenceNo = False", shown)
    End Sub

    <Fact>
    Public Sub ACopiedDocument_TakesABlankReferenceNumberFromThePartner()
        Dim host As New HostRun("UPDATE GRCompany SET ReferenceNoS = '77770' WHERE ID = 2")
        host.Run("open SDInvoice 1", "copy")
        Assert.Equal("77770", Field(host, "ReferenceNo"))
        ' A number already typed is kept when the bank account is validated.
        host.Run("open SDInvoice 1", "set ReferenceNo 123453", "call VGRBankAccount")
        Assert.Equal("123453", Field(host, "ReferenceNo"))
    End Sub

    <Fact>
    Public Sub BlankNames_TakeTheCompanysName()
        Dim host As New HostRun()
        ' An empty partner name is filled from the company name when the company name is
        ' validated.
        host.Run("open SDInvoice 1", "set PartnerName """"", "set CompanyName ""Acme Corp""", "call VCompanyName")
        Assert.Equal("Acme Corp", Field(host, "PartnerName"))
        ' A partner name that is already filled stays when the company name changes.
        host.Run("set PartnerName ""Other Ltd""", "set IDPartner 1", "set CompanyName ""Acme Two""", "call VCompanyName")
        Assert.Equal("Other Ltd", Field(host, "PartnerName"))
    End Sub

End Class
