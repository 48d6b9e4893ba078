' Validation handlers on DocFunc for a document's company-related header fields, each reading and
' writing DocData fields and setting _needRefreshHeader when it changes the header. Every handler
' brackets its work with FuncIn and FuncOut, and its On Error GoTo jumps to the exit label, so a
' runtime error skips the remaining steps but still returns. VGRCompany is the main path: on a
' company change it handles the company message, partner, contact person, names, reference number
' and accounts, then optionally recomputes currency, delivery terms, tax, worker and price list by
' calling the other validators in turn. Option Compare Text makes string comparisons and Select
' Case on strings case-insensitive, so "alwaysyes" matches "AlwaysYes".
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFWages
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParser
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFAccount

Partial Public Class DocFunc

#Region "Event functions"

    ''' <summary>
    ''' When reference-number filling is on and the record is being added from an old one, fills an
    ''' empty ReferenceNo from the first non-blank source: outgoing documents try Partner then
    ''' GRCompany ReferenceNoS, incoming ones try PartnerBAcc, Partner, then GRCompany ReferenceNo.
    ''' Always returns True.
    ''' </summary>
    Public Function VGRBankAccount() As Boolean
        FuncIn("VGRBankAccount")
        ' An error here jumps past the refresh flag, so the header is not marked for refresh but
        ' the result is still True.
        On Error GoTo EndFunc

        With DocData
            If _fillReferenceNo Then
                If _isOutGo Then 'vydejka
                    If _addNewByOld AndAlso Trim(CStr(.Field("ReferenceNo"))) = "" Then
                        If Trim(CStr(.Field("Partner.ReferenceNoS"))) <> "" Then
                            .Field("ReferenceNo") = Trim(CStr(.Field("Partner.ReferenceNoS")))
                        ElseIf Trim(CStr(.Field("GRCompany.ReferenceNoS"))) <> "" Then
                            .Field("ReferenceNo") = Trim(CStr(.Field("GRCompany.ReferenceNoS")))
                        End If
                    End If
                Else 'prijemka
                    If _addNewByOld AndAlso Trim(CStr(.Field("ReferenceNo"))) = "" Then
                        If Trim(CStr(.Field("PartnerBAcc.ReferenceNo"))) <> "" Then
                            .Field("ReferenceNo") = Trim(CStr(.Field("PartnerBAcc.ReferenceNo")))
                        ElseIf Trim(CStr(.Field("Partner.ReferenceNo"))) <> "" Then
                            .Field("ReferenceNo") = Trim(CStr(.Field("Partner.ReferenceNo")))
                        ElseIf Trim(CStr(.Field("GRCompany.ReferenceNo"))) <> "" Then
                            .Field("ReferenceNo") = Trim(CStr(.Field("GRCompany.ReferenceNo")))
                        End If
                    End If
                End If
            End If
        End With
        _needRefreshHeader = True

EndFunc:
        FuncOut("VGRBankAccount")
        Return True
    End Function

    ''' <summary>
    ''' Clears the status line first so an earlier message does not linger after a valid choice.
    ''' </summary>
    Public Function VGRCurrency() As Boolean
        FuncIn("VGRCurrency")
        On Error GoTo EndFunc

        Dim ret As Boolean = True
        Doc.StatusMsg("")

        With DocData
            ' Zero means no currency is chosen, so the licence check is skipped. Example: with
            ' NoCuLicense set, base currency 1 and reference currency 2, choosing 3 shows the
            ' message and returns False, while choosing 1 passes.
            If CInt(.Field("IDGRCurrency")) <> 0 Then
                If (SAFServer.Attributes(SAFServerAttributeEnum.SAFServerAttribute_NoMCuLicense) = True _
                    Or SAFServer.Attributes(SAFServerAttributeEnum.SAFServerAttribute_NoCuLicense) = True) _
                    AndAlso Not CInt(.Field("IDGRCurrency")) = CInt(_SAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0)) _
                    AndAlso Not CInt(.Field("IDGRCurrency")) = CInt(_SAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0)) Then
                    Doc.StatusMsg(UIStrings.SStr(UIStrings.safStrings.str_NoMultiCurrencyLicense))
                    ret = False
                End If
            End If

            ' Both rates are zeroed even when the currency was rejected.
            .Field("ExchangeRate") = 0
            .Field("ExchangeRateRef") = 0
            _needRefreshHeader = True
        End With

EndFunc:
        FuncOut("VGRCurrency")
        Return ret
    End Function

    ''' <summary>
    ''' Copies Code into Name only when Name is blank, so a name the user typed is never
    ''' overwritten.
    ''' </summary>
    Public Function VCode() As Boolean
        FuncIn("VCode")
        On Error GoTo EndFunc

        With DocData
            If Trim(CStr(.Field("Name"))) = "" Then
                .Field("Name") = .Field("Code")
                _needRefreshHeader = True
            End If
        End With

EndFunc:
        FuncOut("VCode")
        Return True
    End Function

    ''' <summary>
    ''' Keeps PartnerName in step with CompanyName when the partner name is blank or the partner is
    ''' the same record as the company; a different partner with its own name is left alone, and a
    ''' blank company name changes nothing.
    ''' </summary>
    Public Function VCompanyName() As Boolean
        FuncIn("VCompanyName")
        On Error GoTo EndFunc

        With DocData
            If Trim(CStr(.Field("CompanyName"))) <> "" Then
                If Trim(CStr(.Field("PartnerName"))) = "" OrElse CInt(.Field("IDGRCompany")) = CInt(.Field("IDPartner")) Then
                    .Field("PartnerName") = Trim(CStr(.Field("CompanyName")))
                    _needRefreshHeader = True
                End If
            End If
        End With

EndFunc:
        FuncOut("VCompanyName")
        Return True
    End Function

    ''' <summary>
    ''' Same rule as VCompanyName, applied to the address pair.
    ''' </summary>
    Public Function VCompanyAddr() As Boolean
        FuncIn("VCompanyAddr")
        On Error GoTo EndFunc

        With DocData
            If Trim(CStr(.Field("CompanyAddr"))) <> "" Then
                If Trim(CStr(.Field("PartnerAddr"))) = "" OrElse CInt(.Field("IDGRCompany")) = CInt(.Field("IDPartner")) Then
                    .Field("PartnerAddr") = Trim(CStr(.Field("CompanyAddr")))
                    _needRefreshHeader = True
                End If
            End If
        End With

EndFunc:
        FuncOut("VCompanyAddr")
        Return True
    End Function

#End Region

#Region "Other functions"

    ''' <summary>
    ''' The result becomes False when the company message blocks the document or the credit limit
    ''' fails, but filling still continues in both cases.
    ''' </summary>
    Public Function VGRCompany() As Boolean
        FuncIn("VGRCompany")
        On Error GoTo EndFunc

        Dim ret As Boolean = True
        Doc.StatusMsg("")

        With DocData
            If Not CInt(.Field("IDGRCompany")) = 0 Then
                Dim companyMessage As String = Trim(CStr(.Field("GRCompany.Message")))
                If Not companyMessage = "" Then
                    If _checkCompanyMessage Then
                        ' A message starting with "@$$" blocks every document type, and one
                        ' starting with "@$" blocks all but SDOrder. Example: "@$Stop" on
                        ' SDInvoice returns False, while on SDOrder it passes.
                        If (_docType <> "SDOrder" AndAlso Left(companyMessage, 2) = "@$") _
                           OrElse Left(companyMessage, 3) = "@$$" Then
                            ret = False
                        End If
                    End If

                    ' "@$$" is tested first because "@$" is its prefix. Example: "@$$Hold" is
                    ' shown as "Hold"; a message consisting only of the marker is shown unchanged.
                    If Left(companyMessage, 3) = "@$$" AndAlso Len(companyMessage) > 3 Then
                        companyMessage = Mid(companyMessage, 4)
                    ElseIf Left(companyMessage, 2) = "@$" AndAlso Len(companyMessage) > 2 Then
                        companyMessage = Mid(companyMessage, 3)
                    End If

                    If _showCompanyMessage Then
                        Doc.MsgBox(companyMessage, MsgBoxStyle.Information)
                    End If
                End If

                ' Copying from an old document stops after the message, skipping all refills, but
                ' still posts ShowGRCompanyInfo through ExitFunc.
                If _addNewByOld Then GoTo ExitFunc

                ' When CheckMultiInvoice holds, the company is reset to the parent record's
                ' company and the data is requeried instead of being refilled.
                If CheckMultiInvoice() Then
                    .Field("IDGRCompany") = .Parent.Field("IDGRCompany")
                    .Requery()
                    _needRefreshHeader = True
                    GoTo ExitFunc
                End If

                Dim reqRec As Boolean = True

                ' Unless NoPartnerFill is set, the partner becomes the company's settlement
                ' company, or the company itself when that ID is 0.
                If Doc.Values("NoPartnerFill") Is Nothing Then
                    'vyplnime partnera podle pneuenstvi firmy
                    If CInt(.Field("GRCompany.IDSettlCompany")) = 0 Then
                        .Field("IDPartner") = .Field("IDGRCompany")
                    Else
                        .Field("IDPartner") = .Field("GRCompany.IDSettlCompany")
                    End If
                End If

                If CheckCreditLimit(False) = False Then
                    ret = False
                End If

                'ptame se, zda chce prepocitat hlavicku
                If _rowOB.Count > 0 Then
                    ' Only when rows exist does the AskCompany user option decide on recomputing
                    ' the header: AlwaysYes, AlwaysNo, or otherwise a Yes/No prompt. With no rows
                    ' reqRec stays True without asking.
                    Select Case Trim(CStr(_SAFConnect.GetUserOption(_userID, _docType, "AskCompany", "")))
                        Case "AlwaysYes"
                            reqRec = True
                        Case "AlwaysNo"
                            reqRec = False
                        Case Else
                            If Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_RecomputeHeader), MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                                reqRec = False
                            End If
                    End Select
                End If

                'jako kontaktni osobu nastavime defaultni osobu, pokd ni neexistuje, tak tu ktera je k uptvzujiá taxi
                Dim contactPersonRS As ISAFObject = SAFServer.InitObject("SELECT ID FROM GRCompContPerson WHERE IsDefault <> 0 AND IDGRCompany = " & CStr(CInt(.Field("IDGRCompany"))), "", "", "")
                ' If the company has no default contact person, falls back to one flagged
                ' ShowInReport; if neither exists the field is cleared to 0. The company ID is
                ' built into the SQL through CInt, so it is always numeric.
                If contactPersonRS.EOF Then
                    contactPersonRS = SAFServer.InitObject("SELECT ID FROM GRCompContPerson WHERE ShowInReport <> 0 AND IDGRCompany = " & CStr(CInt(.Field("IDGRCompany"))), "", "", "")
                End If
                If Not contactPersonRS.EOF Then
                    .Field("IDGRCompContPerson") = contactPersonRS.Field("ID")
                Else
                    .Field("IDGRCompContPerson") = 0
                End If

                ' Name and address are always overwritten from the company record, whatever was
                ' entered before.
                .Field("CompanyName") = .Field("GRCompany.Name")
                .Field("CompanyAddr") = .Field("GRCompany.LocationAddr")

                ' The company's reference number is used only when no ReferenceNo option is
                ' configured for this document type; outgoing documents take ReferenceNoS,
                ' incoming ones ReferenceNo.
                If _fillReferenceNo AndAlso CStr(_SAFConnect.GetOption(0, "ReferenceNo", _docType, "")) = "" Then
                    .Field("ReferenceNo") = CStr(If(_isOutGo, Trim(CStr(.Field("GRCompany.ReferenceNoS"))), Trim(CStr(.Field("GRCompany.ReferenceNo")))))
                End If

                ' Purchase document types take the company's purchase account and sales types its
                ' debt account; PDReceiptD and SDConsignmD write to their own account field, and
                ' any other type is left untouched.
                If CBool(_SAFConnect.GetUserOption(_userID, _docType, "FillBRAccount", 0)) Then
                    Select Case _docType
                        Case "PDOrder", "PDInvoice", "GDDPurchase"
                            .Field("IDBRAccount") = .Field("GRCompany.IDPurchaseAccount")
                        Case "PDReceiptD"
                            .Field("IDPurchaseAccount") = .Field("GRCompany.IDPurchaseAccount")
                        Case "SDOrder", "SDInvoice"
                            .Field("IDBRAccount") = .Field("GRCompany.IDDebtAccount")
                        Case "SDConsignmD"
                            .Field("IDDebtAccount") = .Field("GRCompany.IDDebtAccount")
                    End Select
                End If

                If reqRec Then

                    Dim oCompPrCat As ISAFObject = Nothing
                    Dim iCurPriceList As Integer
                    Dim dCurPriceCut As Decimal
                    Dim changedPriceCat As Boolean

                    ' The current price list and price cut are saved before being overwritten so
                    ' the later comparison can detect a change.
                    If _usePriceList Then
                        iCurPriceList = CInt(.Field(_priceListField))
                        dCurPriceCut = CDec(.Field("PriceCut"))
                    End If

                    ' Only ExchangeRate is zeroed here, unlike VGRCurrency, which also zeroes
                    ' ExchangeRateRef.
                    .Field("IDGRCurrency") = .Field("GRCompany.IDGRCurrency")
                    .Field("ExchangeRate") = 0

                    If _useTermDelivery Then
                        .Field("IDGRTermDelivery") = .Field("GRCompany." & "IDGRTermDelivery" & _priceListSuffix)
                        VTermDelivery()
                    End If


                    ' VTax runs with _ignoreTaxMessage set so its messages are suppressed during
                    ' this refill, and the flag is reset afterwards.
                    If _useTaxID And _useRowTaxID Then
                        .Field("IDGRTax") = .Field("GRCompany.IDGRTax")
                        _ignoreTaxMessage = True
                        VTax()
                        _ignoreTaxMessage = False
                    End If

                    ' Outgoing documents take the sales manager and incoming ones the purchasing
                    ' agent; the worker is changed and VWorker run only when that ID is non-zero
                    ' and differs.
                    If _isOutGo Then
                        If Not CInt(.Field("GRCompany.IDSalesManager")) = 0 Then
                            If Not CInt(.Field("IDWorker")) = CInt(.Field("GRCompany.IDSalesManager")) Then
                                .Field("IDWorker") = .Field("GRCompany.IDSalesManager")
                                VWorker()
                            End If
                        End If

                    Else
                        If Not CInt(.Field("GRCompany.IDPurchasingAgent")) = 0 Then
                            If Not CInt(.Field("IDWorker")) = CInt(.Field("GRCompany.IDPurchasingAgent")) Then
                                .Field("IDWorker") = .Field("GRCompany.IDPurchasingAgent")
                                VWorker()
                            End If
                        End If
                    End If

                    If _usePriceList Then

                        ' Compares the new company's price category with the category of the
                        ' company stored on the saved document. No saved row, as for a new
                        ' document, counts as changed. Example: saved category 5, new category 7
                        ' sets changedPriceCat.
                        If Not CInt(.Field("GRCompany.IDGRCompanyPriceCat" & _priceListSuffix)) = 0 Then

                            oCompPrCat = CType(.Field("GRCompany"), ISAFObject).Field("GRCompanyPriceCat" & _priceListSuffix)

                            Dim oPCRecSet As ISAFObject = SAFServer.InitObject("SELECT C.IDGRCompanyPriceCat" & _priceListSuffix & " AS IDPriceCat FROM GDocument D INNER JOIN GRCompany C ON D.IDGRCompany = C.ID WHERE D.ID = " & CStr(CInt(.Field("ID"))), "", "", "", SAFRecordSetType.safSingleRec)

                            If oPCRecSet.EOF Then
                                changedPriceCat = True
                            Else
                                If Not CInt(.Field("GRCompany.IDGRCompanyPriceCat" & _priceListSuffix)) = CInt(oPCRecSet.Field("IDPriceCat")) Then
                                    changedPriceCat = True
                                End If
                            End If
                        End If


                        ' The price list, price cut and payment term each take the company's value
                        ' and fall back to the company's price category when that value is 0.
                        .Field(_priceListField) = .Field("GRCompany.IDGRPriceList" & _priceListSuffix)

                        If Not oCompPrCat Is Nothing AndAlso CInt(.Field(_priceListField)) = 0 Then
                            If Not CInt(oCompPrCat.Field("IDGRPriceList")) = 0 Then
                                .Field(_priceListField) = oCompPrCat.Field("IDGRPriceList")
                            End If
                        End If

                        .Field("PriceCut") = .Field("GRCompany.PriceCut" & _priceListSuffix)

                        If CDec(.Field("PriceCut")) = 0 AndAlso Not oCompPrCat Is Nothing Then
                            If Not CDec(oCompPrCat.Field("PriceCut")) = 0 Then
                                .Field("PriceCut") = oCompPrCat.Field("PriceCut")
                            End If
                        End If

                        If _useTermPayment Then
                            .Field("IDGRTermPayment") = .Field("GRCompany." & "IDGRTermPayment" & _priceListSuffix)

                            If CInt(.Field("IDGRTermPayment")) = 0 AndAlso Not oCompPrCat Is Nothing Then
                                If Not CInt(oCompPrCat.Field("IDGRTermPayment")) = 0 Then
                                    .Field("IDGRTermPayment") = oCompPrCat.Field("IDGRTermPayment")
                                End If
                            End If
                        End If

                        ' VPriceList runs when the list changed to a non-zero one, the category
                        ' changed, or, with an empty suffix, the company has a non-zero
                        ' IDGRPriceListC. Otherwise only a changed cut asks VPriceCutAsk. Example:
                        ' list 4 to 4 with cut 0 to 5 calls VPriceCutAsk(True).
                        If (iCurPriceList <> CInt(.Field(_priceListField)) _
                            AndAlso CInt(.Field(_priceListField)) <> 0) _
                            OrElse changedPriceCat OrElse (_priceListSuffix = "" AndAlso Not CInt(.Field("GRCompany.IDGRPriceListC")) = 0) Then
                            VPriceList()
                        Else
                            If dCurPriceCut <> CDec(.Field("PriceCut")) Then
                                VPriceCutAsk(True)
                            End If
                        End If

                    End If
                End If

                If _useFactoring Then
                    .Field("Factoring") = .Field("GRCompany.Factoring")
                End If

                ' Passes 2 when recomputation was accepted and 0 otherwise; VPartner passes 1.
                VPartnerAsk(If(reqRec, 2, 0))
                FillDefaults(True)

                ' Runs whenever payment terms are in use, even when the user declined
                ' recomputation.
                If _useTermPayment Then
                    VTermPayment()
                End If

                _needRefreshHeader = True
            End If

        End With

ExitFunc:
        ' Reached on normal completion, on the early exits and when no company is set, but an
        ' error jumping to EndFunc skips this post.
        Doc.CmdPost("ShowGRCompanyInfo", False)
EndFunc:
        FuncOut("VGRCompany")
        Return ret
    End Function

    ''' <summary>
    ''' Delegates to VPartnerAsk with 1, a value distinct from the 0 and 2 that VGRCompany passes.
    ''' </summary>
    Public Function VPartner() As Boolean
        Return VPartnerAsk(1)
    End Function


#End Region

End Class
