' Fills a document header from its newly chosen partner and returns whether the partner can be
' accepted. VPartnerAsk shows the partner's message and may block the document, checks
' multi-invoice and credit-limit rules, and picks a partner bank account and reference number.
' When pFill is positive it copies accounts, currency, delivery and payment terms, tax, worker,
' Intrastat and price-list data into the document. It can also move the partner onto the rows,
' then calls VPriceListAsk or VPriceCutAsk when pricing changed. Shared flags such as
' _needRefreshHeader, _isBrutoPrice and _lastPriceListID carry the outcome to the rest of DocFunc,
' and VPriceCut wraps VPriceCutAsk. Option Compare Text makes every string comparison here ignore
' case, including the document-type and user-option matches.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class DocFunc

#Region "Header"

    ''' <summary>
    ''' pFill controls copying of partner defaults: 0 skips the whole fill block, 1 overwrites the
    ''' document values, and any other positive value fills a field only when the matching GRCompany
    ''' field is zero. For example, with pFill = 2 and GRCompany.IDPurchaseAccount = 5, the purchase
    ''' account is left as it is.
    ''' </summary>
    Public Function VPartnerAsk(Optional ByVal pFill As Short = 1) As Boolean

        Dim Res As Boolean
        Dim PriceCatChanged As Boolean
        Dim Mess As String
        Dim SQLv As String
        Dim priceCatH As Mellaria.SAF.SAFTypeLibNET.ISAFObject
        Dim priceCatS As Mellaria.SAF.SAFTypeLibNET.ISAFObject = Nothing
        Dim IDPriceCat As Integer
        Dim PriceCut As Decimal

        ' FuncIn is paired with FuncOut under ZErr, which every exit path reaches, including the
        ' error path and the multi-invoice jump.
        FuncIn("VPartner")

        ' Any error jumps straight to FuncOut, so the steps after the failing one are skipped and
        ' the result is False.
        On Error GoTo ZErr

        ' The result starts as True and is set to False only by a blocking partner message, a
        ' failed credit-limit check or a raised error; the remaining steps still run after the
        ' first two.
        VPartnerAsk = True

        With DocData

            ' With no partner (IDPartner = 0), the only steps that run are the term-payment call
            ' and the company-info command at the end.
            If CInt(.Field("IDPartner")) <> 0 Then

                Mess = Trim(.Field("Partner.Message"))

                If Mess <> "" Then

                    If _checkCompanyMessage Then

                        ' A message starting with "@$$" blocks every document type, while one
                        ' starting with "@$" blocks every type except SDOrder; both checks apply
                        ' only when _checkCompanyMessage is set.
                        If (_docType <> "SDOrder" AndAlso Left(Mess, 2) = "@$") OrElse Left(Mess, 3) = "@$$" Then
                            VPartnerAsk = False
                        End If

                    End If

                    ' "@$$" must be tested before "@$", because "@$$Stop" also starts with "@$"
                    ' and would otherwise be cut to "$Stop" rather than "Stop". A bare prefix such
                    ' as "@$" fails the length test and is shown unchanged.
                    If Left(Mess, 3) = "@$$" AndAlso Len(Mess) > 3 Then

                        Mess = Mid(Mess, 4)

                    ElseIf Left(Mess, 2) = "@$" AndAlso Len(Mess) > 2 Then

                        Mess = Mid(Mess, 3)

                    End If

                    ' The message is shown only when IDGRCompany differs from IDPartner.
                    If CInt(.Field("IDGRCompany")) <> CInt(.Field("IDPartner")) Then
                        If _showCompanyMessage Then
                            Doc.MsgBox(Mess, SAFMsgBoxStyle.vbInformation, "", Nothing)
                        End If
                    End If

                End If

                ' When CheckMultiInvoice returns True, the partner is taken back from the parent
                ' record and the code jumps to ZErr. Err.Number is 0 at that point, so the result
                ' keeps its current value, and the fill steps, the term-payment call and the
                ' company-info command are all skipped.
                If CheckMultiInvoice() Then
                    .Field("IDPartner") = .Parent.Field("IDPartner")
                    .Requery(True, False, False)
                    _needRefreshHeader = True
                    GoTo ZErr
                End If

                If CInt(.Field("IDGRCompany")) <> CInt(.Field("IDPartner")) Then

                    If Not CheckCreditLimit(False) Then VPartnerAsk = False

                End If

                'old priceListID
                If _usePriceList Then
                    ' The old price list and price cut are saved before the partner's values
                    ' overwrite them, so the comparison near the end can tell whether pricing
                    ' changed.
                    IDPriceCat = .Field(_priceListField)
                    PriceCut = .Field("PriceCut")
                End If

                .Field("PartnerName") = .Field("Partner.Name")
                .Field("PartnerAddr") = .Field("Partner.LocationAddr")

                If _fillReferenceNo Then
                    ' Outgoing documents take ReferenceNoS and others take ReferenceNo. A blank
                    ' value leaves the existing reference untouched.
                    If If(_isOutGo, Trim(.Field("Partner.ReferenceNoS")), Trim(.Field("Partner.ReferenceNo"))) <> "" Then
                        .Field("ReferenceNo") = If(_isOutGo, Trim(.Field("Partner.ReferenceNoS")), Trim(.Field("Partner.ReferenceNo")))
                    End If
                End If

                ' The bank account is looked up in three steps: first the default account, then
                ' the first account returned with ShowInReport set, then the first account of any
                ' kind. IDPartnerBAcc is set to 0 when the partner has none.
                priceCatH = SAFServer.InitObject("SELECT ID, ReferenceNo FROM GRBankAccount WHERE IsDefault <> 0 AND IDGRCompany = " & CInt(.Field("IDPartner")), "", "", "", SAFRecordSetType.safSnapshot)
                If priceCatH.EOF Then
                    priceCatH = SAFServer.InitObject("SELECT TOP 1 ID, ReferenceNo FROM GRBankAccount WHERE ShowInReport <> 0 AND IDGRCompany = " & CInt(.Field("IDPartner")), "", "", "", SAFRecordSetType.safSnapshot)
                End If
                If priceCatH.EOF Then
                    priceCatH = SAFServer.InitObject("SELECT TOP 1 ID, ReferenceNo FROM GRBankAccount WHERE IDGRCompany = " & CInt(.Field("IDPartner")), "", "", "", SAFRecordSetType.safSnapshot)
                End If
                If Not priceCatH.EOF Then
                    .Field("IDPartnerBAcc") = priceCatH.Field("ID")
                    ' For incoming documents, a non-blank bank-account reference replaces the
                    ' partner reference set just above, so the order of these two steps decides
                    ' which reference wins.
                    If _fillReferenceNo AndAlso Not _isOutGo Then
                        If Trim(priceCatH.Field("ReferenceNo")) <> "" Then .Field("ReferenceNo") = Trim(priceCatH.Field("ReferenceNo"))
                    End If
                Else
                    .Field("IDPartnerBAcc") = 0
                End If

                If pFill > 0 Then

                    ' The FillBRAccount user option turns on copying of the partner's account. The
                    ' document type decides which source account is used and which header field
                    ' receives it.
                    If _SAFConnect.GetUserOption(_userID, _docType, "FillBRAccount", 0, False) Then
                        Select Case _docType
                            Case "PDOrder", "PDInvoice", "GDDPurchase"
                                If CInt(.Field("Partner.IDPurchaseAccount")) <> 0 Then
                                    If pFill = 1 OrElse CInt(.Field("GRCompany.IDPurchaseAccount")) = 0 Then
                                        .Field("IDBRAccount") = .Field("Partner.IDPurchaseAccount")
                                    End If
                                End If
                            Case "PDReceiptD"
                                If CInt(.Field("Partner.IDPurchaseAccount")) <> 0 Then
                                    If pFill = 1 OrElse CInt(.Field("GRCompany.IDPurchaseAccount")) = 0 Then
                                        .Field("IDPurchaseAccount") = .Field("Partner.IDPurchaseAccount")
                                    End If
                                End If
                            Case "SDOrder", "SDInvoice"
                                If CInt(.Field("Partner.IDDebtAccount")) <> 0 Then
                                    If pFill = 1 OrElse CInt(.Field("GRCompany.IDDebtAccount")) = 0 Then
                                        .Field("IDBRAccount") = .Field("Partner.IDDebtAccount")
                                    End If
                                End If
                            Case "SDConsignmD"
                                If CInt(.Field("Partner.IDDebtAccount")) <> 0 Then
                                    If pFill = 1 OrElse CInt(.Field("GRCompany.IDDebtAccount")) = 0 Then
                                        .Field("IDDebtAccount") = .Field("Partner.IDDebtAccount")
                                    End If
                                End If
                        End Select
                    End If

                    If CInt(.Field("Partner.IDGRCurrency")) <> 0 Then
                        If pFill = 1 OrElse CInt(.Field("GRCompany.IDGRCurrency")) = 0 Then
                            .Field("IDGRCurrency") = .Field("Partner.IDGRCurrency")
                            ' Both rates are reset to 0 whenever the currency is replaced, so no
                            ' rate from the previous currency stays on the document.
                            .Field("ExchangeRate") = 0
                            .Field("ExchangeRateRef") = 0
                        End If
                    End If

                    If _useTermDelivery Then
                        ' _priceListSuffix selects which set of partner fields is read. An empty
                        ' suffix reads the plain field names.
                        If CInt(.Field("Partner.IDGRTermDelivery" & _priceListSuffix)) <> 0 Then
                            If pFill = 1 OrElse CInt(.Field("GRCompany.IDGRTermDelivery" & _priceListSuffix)) = 0 Then
                                .Field("IDGRTermDelivery") = .Field("Partner.IDGRTermDelivery" & _priceListSuffix)
                                VTermDelivery()
                            End If
                        End If
                    End If

                    If _useTaxID AndAlso _useRowTaxID AndAlso CInt(.Field("Partner.IDGRTax")) <> 0 Then
                        If pFill = 1 OrElse CInt(.Field("GRCompany.IDGRTax")) = 0 Then
                            .Field("IDGRTax") = .Field("Partner.IDGRTax")
                            ' _ignoreTaxMessage is raised only for the duration of VTax, so the
                            ' tax change caused by the partner runs without its message, and it is
                            ' lowered again afterwards.
                            _ignoreTaxMessage = True
                            VTax()
                            _ignoreTaxMessage = False
                        End If
                    End If

                    ' Outgoing documents take the partner's sales manager and incoming ones its
                    ' purchasing agent. VWorker runs only when the worker actually changes.
                    If _isOutGo AndAlso CInt(.Field("Partner.IDSalesManager")) <> 0 Then
                        If pFill = 1 OrElse CInt(.Field("GRCompany.IDSalesManager")) = 0 Then
                            If CInt(.Field("IDWorker")) <> CInt(.Field("Partner.IDSalesManager")) Then
                                .Field("IDWorker") = .Field("Partner.IDSalesManager")
                                VWorker()
                            End If
                        End If
                    ElseIf Not _isOutGo AndAlso CInt(.Field("Partner.IDPurchasingAgent")) <> 0 Then
                        If pFill = 1 OrElse CInt(.Field("GRCompany.IDPurchasingAgent")) = 0 Then
                            If CInt(.Field("IDWorker")) <> CInt(.Field("Partner.IDPurchasingAgent")) Then
                                .Field("IDWorker") = .Field("Partner.IDPurchasingAgent")
                                VWorker()
                            End If
                        End If
                    End If

                    If _useIntrastat Then
                        .Field("IDDRIntrTermDelivery") = Trim(.Field("Partner.IDDRIntrTermDelivery"))
                        .Field("IDDRIntrTransport") = Trim(.Field("Partner.IDDRIntrTransport"))
                        .Field("IDDRIntrCustomsProc") = Trim(.Field("Partner.IDDRIntrCustomsProc"))
                        .Field("DeliveryLocation") = Trim(.Field("Partner.DeliveryLocation"))
                        ' The Intrastat country comes from the owner record for outgoing documents
                        ' and from the partner record for incoming ones.
                        If _isOutGo Then
                            .Field("Country") = Trim(.Field("Owner.Country"))
                        Else
                            .Field("Country") = Trim(.Field("Partner.Country"))
                        End If
                    End If

                    If _useInRegionFlow Then
                        .Field("InRegionFlow") = Trim(.Field("Partner.InRegionFlow"))
                    End If

                    If _usePriceList Then

                        'ask for changing from pricelist according partner's type
                        If CInt(.Field("Partner.IDGRCompanyPriceCat" & _priceListSuffix)) <> 0 Then
                            ' priceCatS stays Nothing unless the partner has a price category. The
                            ' fallbacks below test it before reading the category's price list,
                            ' price cut or payment term.
                            priceCatS = CType(.Field("Partner"), ISAFObject).Field("GRCompanyPriceCat" & _priceListSuffix)
                            ' The query reads the partner category stored with the saved document.
                            ' If it returns no row, or that category differs from the new
                            ' partner's category, PriceCatChanged forces the price-list question
                            ' at the end.
                            SQLv = "SELECT C.IDGRCompanyPriceCat" & _priceListSuffix & " AS IDPriceCat FROM GDocument D INNER JOIN GRCompany C ON D.IDPartner = C.ID WHERE D.ID = " & CInt(.Field("ID"))
                            priceCatH = SAFServer.InitObject(SQLv, "", "", "", SAFRecordSetType.safDynaset)
                            If priceCatH.EOF Then
                                PriceCatChanged = True
                            Else
                                If CInt(.Field("Partner.IDGRCompanyPriceCat" & _priceListSuffix)) <> CInt(priceCatH.Field("IDPriceCat")) Then
                                    PriceCatChanged = True
                                End If
                            End If
                        End If

                        ' The partner's own price list wins, and the category's list is used only
                        ' when the partner has none.
                        If pFill = 1 OrElse CInt(.Field("GRCompany.IDGRPriceList" & _priceListSuffix)) = 0 Then
                            If CInt(.Field("Partner.IDGRPriceList" & _priceListSuffix)) <> 0 Then
                                .Field(_priceListField) = .Field("Partner.IDGRPriceList" & _priceListSuffix)
                            ElseIf Not priceCatS Is Nothing Then
                                If CInt(priceCatS.Field("IDGRPriceList")) <> 0 Then
                                    .Field(_priceListField) = priceCatS.Field("IDGRPriceList")
                                End If
                            End If
                        End If

                        If pFill = 1 OrElse CDec(.Field("GRCompany.PriceCut" & _priceListSuffix)) = 0 Then
                            ' The partner's cut is copied even when it is zero, and a nonzero
                            ' category cut then replaces it. For example, a partner cut of 0 with
                            ' a category cut of 5 gives 5.
                            .Field("PriceCut") = .Field("Partner.PriceCut" & _priceListSuffix)
                            If CDec(.Field("Partner.PriceCut" & _priceListSuffix)) = 0 AndAlso Not (priceCatS Is Nothing) Then
                                If CDec(priceCatS.Field("PriceCut")) <> 0 Then
                                    .Field("PriceCut") = priceCatS.Field("PriceCut")
                                End If
                            End If
                        End If

                        If _useTermPayment Then
                            If pFill = 1 OrElse CInt(.Field("GRCompany.IDGRTermPayment" & _priceListSuffix)) = 0 Then
                                If CInt(.Field("Partner.IDGRTermPayment" & _priceListSuffix)) <> 0 Then
                                    .Field("IDGRTermPayment") = .Field("Partner.IDGRTermPayment" & _priceListSuffix)
                                ElseIf Not priceCatS Is Nothing Then
                                    If CInt(priceCatS.Field("IDGRTermPayment")) <> 0 Then
                                        .Field("IDGRTermPayment") = priceCatS.Field("IDGRTermPayment")
                                    End If
                                End If
                            End If
                        End If

                        ' These cached flags and _lastPriceListID follow the price list now on the
                        ' header, and are all reset when no list is set.
                        If CInt(.Field(_priceListField)) <> 0 Then
                            .Field("PriceList") = .Field("GRPriceList.Name")
                            _isBrutoPrice = CInt(.Field("GRPriceList.IsBruto")) <> 0
                            _withoutPriceCut = CInt(.Field("GRPriceList.WithoutPriceCut")) <> 0
                            _lastPriceListID = .Field(_priceListField)
                        Else
                            _isBrutoPrice = False
                            _withoutPriceCut = False
                            _lastPriceListID = 0
                        End If

                    End If

                End If
                'iif / pFill > 0

                With _rowOB
                    If .Count > 0 Then
                        ' Rows are offered the new partner only when rows exist and, where the
                        ' KMDInf field exists, it is not set.
                        If Not (_kmdInfExists AndAlso CBool(DocData.Field("KMDInf"))) Then
                            ' The AskCompany option "AlwaysYes" or "AlwaysNo" answers the question
                            ' without a prompt. Any other value, including the empty default,
                            ' shows the Yes/No question.
                            Select Case Trim(_SAFConnect.GetUserOption(_userID, _docType, "AskCompany", "", False))
                                Case "AlwaysYes"
                                    Res = True
                                Case "AlwaysNo"
                                    Res = False
                                Case Else
                                    Res = Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_ChangeInRows, UIStrings.SStr(UIStrings.safStrings.str_Companies)), SAFMsgBoxStyle.vbYesNo, "", Nothing) = SAFMsgBoxResult.vbYes
                            End Select
                            If Res Then
                                Dim partnerID As Integer
                                partnerID = DocData.Field("IDPartner")
                                .FirstRec()
                                Do While Not .EOF
                                    ' Only rows of component type C, D, A, R or P have cached
                                    ' "Next" rows to update. Each cached row gets the partner and
                                    ' is requeried, and an empty cache is freed.
                                    Select Case CStr(.Field(_compTypeName))
                                        Case "C", "D", "A", "R", "P"
                                            Dim obCachedRow As Mellaria.SAF.SAFTypeLibNET.ISAFObject
                                            obCachedRow = Doc.CachedRows(_rowName, "Next")

                                            obCachedRow.FirstRec()
                                            If obCachedRow.EOF Then
                                                Doc.FreeCachedRows(_rowName, "Next")
                                            Else
                                                Do While Not obCachedRow.EOF
                                                    obCachedRow.Field("IDGRCompany") = partnerID
                                                    obCachedRow.Requery(True, False, False)
                                                    obCachedRow.NextRec()
                                                Loop
                                            End If
                                            obCachedRow = Nothing
                                        Case Else
                                            'do nothing
                                    End Select
                                    ' Every row gets the new partner, whatever its component type.
                                    .Field("IDGRCompany") = partnerID
                                    .NextRec()
                                Loop

                            End If
                        End If
                    End If
                End With

                If _usePriceList Then
                    ' A new nonzero price list, a changed category, or an empty suffix with a
                    ' nonzero IDGRPriceListC leads to the price-list question. Otherwise a changed
                    ' cut leads to the price-cut question. For example, an old list 3 with a new
                    ' list 7 asks about the list, while a new list 0 only compares the cuts.
                    If (IDPriceCat <> CInt(.Field(_priceListField)) AndAlso CInt(.Field(_priceListField)) <> 0) OrElse PriceCatChanged OrElse (_priceListSuffix = "" AndAlso CInt(.Field("Partner.IDGRPriceListC")) <> 0) Then
                        VPriceListAsk(pFill = 1)
                    ElseIf PriceCut <> CDec(.Field("PriceCut")) Then
                        VPriceCutAsk(pFill = 1)
                    End If
                End If

                ' The flags ask for the rows, the browser and the header to be refreshed after a
                ' partner has been applied.
                _needRowRequery = True
                _needRefreshBrowser = True
                _needRefreshHeader = True

            End If
            'if / IDPartner

            If _useTermPayment AndAlso pFill = 1 Then VTermPayment()

            ' The company-info command is posted whenever IDGRCompany differs from IDPartner,
            ' including when no partner is set.
            If CInt(.Field("IDGRCompany")) <> CInt(.Field("IDPartner")) Then Doc.CmdPost("ShowGRCompanyInfo", False)

        End With
        ' Err is cleared so that the normal path reaches ZErr with Err.Number = 0 and keeps its
        ' result.
        Err.Clear()

ZErr:
        ' Any raised error turns the result into False.
        If Err.Number <> 0 Then VPartnerAsk = False
        FuncOut("VPartner")

    End Function

    ''' <summary>
    ''' VPriceCut calls VPriceCutAsk with True, the same argument VPartnerAsk passes when pFill = 1.
    ''' </summary>
    Public Function VPriceCut() As Boolean

        Return VPriceCutAsk(True)

    End Function

#End Region

End Class
