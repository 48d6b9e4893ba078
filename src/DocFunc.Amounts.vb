' Keeps a document's header totals in step with its rows: per-row gross amounts, header net, tax
' and total fields, and optional per-field row sums. The public functions either only set refresh
' flags or run the private chain of unit prices, then amounts, then discount flags. Each public
' function reports errors through Doc.RaiseError and still returns True. Shared state lives in
' class fields such as _rowOB, _headerOB, _oldAmount, _oldBrutoAmount and the _needRefresh flags.
' AdjustAmounts either re-sums every non-deleted row or, on an incremental change, adds the
' current row's difference from the stored old values.
Option Compare Text
#If SAF_SCRIPT_HOST Then
Imports SAFScriptHost
#Else
#End If
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF
Imports VB=Microsoft.VisualBasic
Imports System.Math

Partial Public Class DocFunc

    '================================================================
    ' DOCUMENT functions
    '================================================================
    Function DoHeaderRefresh() As Boolean

FuncIn("DoHeaderRefresh")
On Error GoTo [Catch]
        ' Only raises the flag; no header is redrawn here.
        _needRefreshHeader = True

[Finally]:
FuncOut("DoHeaderRefresh")
DoHeaderRefresh = True
Exit Function

[Catch]:
        Doc.RaiseError("DoHeaderRefresh", Err)
Resume [Finally]
    End Function
    '================================================================
    Function AdjustAllAmounts() As Boolean

FuncIn("AdjustAmounts")
On Error GoTo [Catch]
        ' Passing True forces the full re-sum over all rows instead of the difference path.
        AdjustAmounts(True)

[Finally]:
FuncOut("AdjustAmounts")
AdjustAllAmounts = True
Exit Function

[Catch]:
        Doc.RaiseError("AdjustAllAmounts", Err)
Resume [Finally]
    End Function
    '================================================================
    Function RecomputeDocAmounts() As Boolean

FuncIn("RecomputeDocAmounts")
On Error GoTo [Catch]
        ' Order matters: unit prices set each row's Amount and gross field, AdjustAmounts then
        ' sums those into the header, and AdjustDiscounts clears the per-row discount flags.
        AdjustUnitPrices(True)
        AdjustAmounts(True)
        AdjustDiscounts()
        _needRefreshHeader = True
        _needRefreshBrowser = True

[Finally]:
FuncOut("RecomputeDocAmounts")
RecomputeDocAmounts = True
Exit Function

[Catch]:
        Doc.RaiseError("RecomputeDocAmounts", Err)
Resume [Finally]
    End Function
    '================================================================
    Private Sub AdjustGrossAmount()
    ' Runs on the current row only, and only when rows carry their own tax ID. The tax part is the
    ' row's TaxAmount if non-zero. Otherwise it is Amount times the row tax percent, or the header
    ' percent when the row's is 0, rounded to 2. For example, Amount 200, row percent 0 and header
    ' percent 22 give 44.00, so gross becomes 244.00.
    Dim lGrossAmount As Decimal, lRowOB As SAFTypeLibNET.ISAFObject

        If Not _useRowTaxID Then Exit Sub
        lRowOB = _rowOB
        With lRowOB
            If CDec(.Field("TaxAmount")) = 0 Then
                If CDec(.Field("GRTax.TaxPercent")) = 0 Then
                    lGrossAmount = CRound(CDec(.Field("Amount")) * CDec(_headerOB.Field("GRTax.TaxPercent")) / 100, 2)
                Else
                    lGrossAmount = CRound(CDec(.Field("Amount"))* CDec(.Field("GRTax.TaxPercent")) / 100, 2)
                End If
            Else
                lGrossAmount = CDec(.Field("TaxAmount")) 
            End If
            ' The gross field is rewritten only when it is off by more than .01 from Amount plus
            ' tax, or when the tax part is 0, which makes gross equal Amount.
            If Abs(CDec(.Field("Amount")) + lGrossAmount - CDec(.Field(_grossAmountField))) > .01 OrElse lGrossAmount = 0 Then
                .Field(_grossAmountField) = CDec(.Field("Amount")) + lGrossAmount
            End If

        End With
        
    End Sub
    '================================================================
    Private Sub AdjustAmounts(Optional ByVal pReCompute As Boolean = False)
    ' Recomputes the header NetAmount, TaxAmount and TotalAmount from the rows, then the optional
    ' RowTotals sums, and finally refreshes the header.
    Dim lRowOB As SAFTypeLibNET.ISAFObject, lBookMark As Object, lNewBrutoAmount As Decimal, lNewAmount As Decimal
    Dim lNewTaxAmount As Decimal, lArrTotal() As String, lIndex As Integer
    Dim lDiffAmount As Decimal, lDiffBrutoAmount As Decimal, lAddNew As Boolean

        If Not _adjustAmounts Then Exit Sub
        ' A zero header net with a non-zero old row amount triggers WhenDocument; _addNew is saved
        ' and restored around that call so it cannot change.
        If CDec(DocData.Field("@NetAmount")) = 0 AndAlso _oldAmount <> 0 Then
            lAddNew = _addNew
            WhenDocument()
            _addNew = lAddNew
        ElseIf pReCompute AndAlso _adjustRowDiscounts Then
            'All discounts were canceled
            AdjustDiscounts()
            Doc.RefreshBrowser(_rowName & ".@")
        End If
        lRowOB = _rowOB
        ' The full row scan runs on an explicit recompute or the first time through, before row
        ' tax amounts have been checked; later calls take the incremental branch.
        If pReCompute OrElse Not _rowTaxAmountsChecked Then
            ' The current position is saved unless the set sits at BOF with records after it, and
            ' it is restored after the scan.
            If Not lRowOB.BOF OrElse lRowOB.EOF Then lBookMark = lRowOB.Bookmark
            lRowOB.FirstRec()
            While Not lRowOB.EOF
                If Not CBool(lRowOB.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrDeleted)) Then
                    'Recompute the gross amounts
                    AdjustGrossAmount()
                    'Recompute all amounts
                    lNewAmount = lNewAmount + CDec(lRowOB.Field("Amount"))
                    lNewBrutoAmount = lNewBrutoAmount + CDec(lRowOB.Field(_grossAmountField))
                    ' Tax is summed only for rows with a tax ID. Stored row TaxAmount values are
                    ' used once any row is known to carry one; otherwise the sum uses percent
                    ' times Amount / 100, unrounded.
                    If _useRowTaxID AndAlso CInt(lRowOB.Field("IDGRTax")) <> 0 Then
                        If _existRowTaxAmounts Then
                            lNewTaxAmount = lNewTaxAmount + CDec(lRowOB.Field("TaxAmount"))
                        Else
                            ' During the first check, a non-zero stored TaxAmount marks that rows
                            ' carry their own tax amounts, so stored amounts replace the percent
                            ' for the following rows.
                            If Not _rowTaxAmountsChecked AndAlso   CDec(lRowOB.Field("TaxAmount")) <> 0 Then
                                lNewTaxAmount = CDec(lRowOB.Field("TaxAmount"))
                                _existRowTaxAmounts = True
                            End If
                            If Not _existRowTaxAmounts Then lNewTaxAmount = lNewTaxAmount + CDec(lRowOB.Field("GRTax.TaxPercent")) * CDec(lRowOB.Field("Amount")) / 100
                        End If
                    End If
                End If
                lRowOB.NextRec()
            End While
            If Not lBookMark is Nothing Then lRowOB.Bookmark= lBookMark
            ' Once set, later calls without pReCompute use the difference path below.
            _rowTaxAmountsChecked = True
            Doc.RefreshBrowser(_rowName & "." & _grossAmountField)
        Else
            'Add the difference
            lDiffAmount = CDec(lRowOB.Field("Amount")) - _oldAmount
            lDiffBrutoAmount = CDec(lRowOB.Field(_grossAmountField)) - _oldBrutoAmount


            lNewAmount = CDec(DocData.Field("@NetAmount")) + lDiffAmount
            lNewBrutoAmount = CDec(DocData.Field("TotalAmount")) + lDiffBrutoAmount

            'Recompute all amounts
            lNewTaxAmount = CDec(DocData.Field("@TaxAmount"))
            If _useRowTaxID AndAlso CInt(lRowOB.Field("IDGRTax")) <> 0 Then lNewTaxAmount = lNewTaxAmount + CDec(lRowOB.Field("GRTax.TaxPercent")) * lDiffAmount / 100
        End If
        lRowOB = Nothing

        With DocData    
            ' Gross_Net 0 is net mode: a non-zero header TaxAmount overrides the computed tax, and
            ' the total is net + tax + ApproxDifference rounded to 2. Otherwise the gross sum is
            ' the total and tax is the remainder, for example gross 1281 minus net 1050 gives tax
            ' 231.
            If CDec(.Field("Gross_Net")) = 0 Then
                If CDec(.Field("TaxAmount")) = 0 Then
                    .Field("@TaxAmount") = lNewTaxAmount
                Else
                    .Field("@TaxAmount") = .Field("TaxAmount")
                End If
                .Field("@NetAmount") = lNewAmount
                .Field("TotalAmount") = CRound(lNewAmount + CDec(.Field("@TaxAmount")) + CDec(.Field("ApproxDifference")), 2)
            Else
                .Field("@NetAmount") = lNewAmount 
                .Field("@TaxAmount") = lNewBrutoAmount - lNewAmount 
                .Field("TotalAmount") = lNewBrutoAmount      
            End If
        End With

        ' RowTotals is a comma-separated list of row field names. For "Quantity, Weight", header
        ' fields @Total_Quantity and @Total_Weight are zeroed and then summed over non-deleted
        ' rows. An empty setting skips this part.
        lArrtotal = Split(CStr(Doc.Values("RowTotals")), ",")
        If CStr(Doc.Values("RowTotals")) <> "" Then
            For lIndex = 0 To UBound(lArrTotal)
                lArrTotal(lIndex) = Trim(lArrTotal(lIndex))
                DocData.Field("@Total_" & lArrTotal(lIndex)) = 0
            Next
            With _rowOB
                If Not .BOF OrElse .EOF Then lBookMark = .Bookmark
                .FirstRec()
                While Not .EOF
                    ' Deleted rows are left out, as in the amounts.
                    If Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) Then
                        For lIndex = 0 To UBound(lArrTotal)
                            DocData.Field("@Total_" & lArrTotal(lIndex)) = CDec(DocData.Field("@Total_" & lArrTotal(lIndex))) + CDec(.Field(lArrTotal(lIndex)))
                        Next lIndex
                    End If
                    .NextRec()
                End While
                If Not lBookMark is Nothing Then .Bookmark = lBookMark
            End With
        End If

        Doc.RefreshHeader("@")
        Doc.RefreshHeader("TotalAmount") 

    End Sub
    '================================================================
    Private Sub AdjustUnitPrices(ByVal pDoAdjustAmounts As Boolean)
    '================================================================
On Error GoTo [Finally]
        ' Any error jumps to [Finally] and ends the method without a report. No bookmark is
        ' restored, so _rowOB is left where the loop stopped.
        If _rowOB is Nothing Then Exit Sub

        Dim lCompRowOB As SAFTypeLibNET.ISAFObject
        With _rowOB
            .FirstRec()
            While Not .EOF
                ' Rows whose comp type is "D" are packets. Their component rows come from
                ' Doc.CachedRows and are repriced with the caller's flag, while the packet row
                ' itself is repriced without amount adjustment. An empty component set is freed.
                If CStr(.Field(_compTypeName)) = "D" Then
                    'It is a packet
                    lCompRowOB = Doc.CachedRows(_rowName, "Next")
                    lCompRowOB.FirstRec()
                    If lCompRowOB.EOF Then
                        Doc.FreeCachedRows(_rowName, "Next")
                    Else
                        Do While Not lCompRowOB.EOF
                            AdjustRowUnitPrice(Doc.CachedRows(_rowName, "Next"), pDoAdjustAmounts)
                            lCompRowOB.NextRec()
                        Loop
                    End If
                    lCompRowOB = Nothing
                    AdjustRowUnitPrice(_rowOB, False)
                Else
                    AdjustRowUnitPrice(_rowOB, pDoAdjustAmounts)
                End If
                ' Completion rows are refilled for every row with _oldQuantity reset to 0.
                If _useCompletionFill Then
                    _doCompletionFill = True
                    _oldQuantity = 0
                    FillCompletionRows()
                End If
                .NextRec()
            End While
        End With

[Finally]:
    End Sub
    '================================================================
    Private Sub AdjustRowUnitPrice(ByVal pRowOB As SAFTypeLibNET.ISAFObject, ByVal pDoAdjustAmounts As Boolean)
    ' FillPrice always runs. Amounts are recomputed only when pDoAdjustAmounts is True. With
    ' discounts and a price list active, and no campaign price, the unit and bruto prices are
    ' scaled by the document PriceCut and then by a category price cut. For example, unit 10 with
    ' PriceCut -10 gives 9, and a category cut of -5 gives 8.55.
    Dim lQuantityDiscount As Decimal, lBrutoPriceCut As Decimal, lQuantityPriceCut As Decimal
    Dim lBrutoUnitPrice As Decimal
    Dim lOB As SAFTypeLibNET.ISAFObject, lRowOB As SAFTypeLibNET.ISAFObject

        lRowOB = pRowOB

        FillPrice(pRowOB)

        If Not pDoAdjustAmounts Then GoTo Label1

        If _useDiscounts AndAlso _usePriceList Then
            'Check for a possible discount for the quantity
            If Not _withoutPriceCut OrElse Not _quantityDiscount Then
                If Not _isCampaignPrice AndAlso Not _isCampaign Then
                    lQuantityDiscount = CDec(lRowOB.Field(_unitPriceField)) * (1 + CDec(DocData.Field("PriceCut")) / 100)
                    lBrutoUnitPrice = CDec(lRowOB.Field("@BrutoUnitPrice")) * (1 + CDec(DocData.Field("PriceCut")) / 100)
                    lBrutoPriceCut = CDec(DocData.Field("PriceCut"))
                    ' The category lookup needs a non-zero article price category, a company or
                    ' partner price category, and a positioned price list relation.
                    If Not (CInt(lRowOB.Field("GRArticle.IDGRArticlePriceCat")) = 0 OrElse (CInt(DocData.Field("GRCompany.IDGRCompanyPriceCat" &  _priceListSuffix)) = 0 AndAlso CInt(DocData.Field("Partner.IDGRCompanyPriceCat" &  _priceListSuffix)) = 0)) And _GRPriceListRel IsNot Nothing AndAlso Not _GRPriceListRel.EOF Then
                        lOB = SAFServer.InitObject("SELECT A.PriceCut AS PriceCut FROM GRPriceCatRel A WHERE A.IDGRArticlePriceCat = " & CInt(lRowOB.Field("GRArticle.IDGRArticlePriceCat")) & _
                            " AND A.IDGRCompanyPriceCat = " & CInt(DocData.Field("GRCompany.IDGRCompanyPriceCat" & _priceListSuffix)) & " AND A.IDGRPriceList = " & _
                            CInt(_GRPriceListRel.Field("IDGRPriceList")), "", "", "", SAFTypeLibNET.SAFRecordSetType.safSnapshot)
                        ' When the company's category has no match, the partner's category is
                        ' tried if the partner differs from the company and has one.
                        If lOB.EOF AndAlso CInt(DocData.Field("IDPartner")) <> CInt(DocData.Field("IDGRCompany")) AndAlso (CInt(DocData.Field("Partner.IDGRCompanyPriceCat" &  _priceListSuffix))) <> 0 Then
                            lOB = SAFServer.InitObject("SELECT A.PriceCut AS PriceCut FROM GRPriceCatRel A WHERE A.IDGRArticlePriceCat = " & CInt(lRowOB.Field("GRArticle.IDGRArticlePriceCat")) & _
                            " AND A.IDGRCompanyPriceCat = " & CInt(DocData.Field("Partner.IDGRCompanyPriceCat" &  _priceListSuffix)) & " AND A.IDGRPriceList = " & _
                            CInt(_GRPriceListRel.Field("IDGRPriceList")), "", "", "", SAFTypeLibNET.SAFRecordSetType.safSnapshot)
                        End If
                        If Not lOB.EOF Then
                            lQuantityDiscount = lQuantityDiscount * (1 + CDec(lOB.Field("PriceCut")) / 100)
                            lBrutoUnitPrice = lBrutoUnitPrice * (1 + CDec(lOB.Field("PriceCut")) / 100)
                            lQuantityPriceCut = CDec(lOB.Field("PriceCut"))
                        End If
                    End If
                    GoTo Label2
                End If
            End If
        End If
        ' No-discount path: raw prices are used and both price cuts stay 0.
        lQuantityDiscount = CDec(lRowOB.Field(_unitPriceField))
        lBrutoUnitPrice = CDec(lRowOB.Field("@BrutoUnitPrice"))

Label2:
        ' Cuts compound: PriceCut -10, category -5 and quantity 0 give 0.9 × 0.95 × 1 × 100 − 100
        ' = −14.5.
        lRowOB.Field(_discountPercentField) = (1 + lBrutoPriceCut / 100) * (1 + lQuantityPriceCut / 100) * (1 + CShort(_quantityDiscountPercent) / 100) * 100 - 100

        lRowOB.Field(_priceField) = CRound(lQuantityDiscount, GetUnitPriceAccuracy())
        ' With rounded prices, Amount uses the rounded unit price, so 8.55 × BaseQuantity 3 gives
        ' 25.65.
        If _isRoundedPrice Then
            lQuantityDiscount = lRowOB.Field(_priceField)
            lBrutoUnitPrice = CRound(lBrutoUnitPrice, GetUnitPriceAccuracy())
        End If
        lRowOB.Field("Amount") = CRound(lQuantityDiscount * CDec(lRowOB.Field("BaseQuantity")), 2)
        lRowOB.Field(_grossAmountField) = CRound(lBrutoUnitPrice * CDec(lRowOB.Field("BaseQuantity")), 2)
        If _useIntrastat Then lRowOB.Field("StatAmount") = lRowOB.Field("Amount")

Label1:
    lRowOB = Nothing

    End Sub
    '================================================================
    Private Sub AdjustDiscounts()
    ' Marks every row, deleted ones included, as not discount-checked so discounts are
    ' recalculated later.
    Dim lBookmark
        'Removes all discounts, so just set a 'NOT CALCULATED' flag 
        If _rowOB Is Nothing Then Exit Sub

        With _rowOB
            If Not .BOF OrElse .EOF Then lBookmark = .Bookmark
            .FirstRec()
            While Not .EOF 
                .Field("@DiscountOK") = False
                .NextRec()
            End While
            If Not lBookmark is Nothing Then .Bookmark = lBookmark
        End With

    End Sub
    '================================================================
    Private Function CheckMultiInvoice() As Boolean
    ' Returns True, after a message, when the invoice, or the invoice reached from a delivery,
    ' links to more than one delivery in GDocRel. Only the sales and purchase delivery–invoice
    ' pairs are checked; other types return False.
    Dim lID As Integer, lOB As SAFTypeLibNET.ISAFObject
    Dim lPrevDocType As String, lNextDocType As String

Select Case _docType
    Case "SDConsignmD", "SDInvoice"
        lPrevDocType = "SDConsignmD"
        lNextDocType = "SDInvoice"

    Case "PDReceiptD", "PDInvoice"
        lPrevDocType = "PDReceiptD"
        lNextDocType = "PDInvoice"

    Case Else
        Return False
End Select
        With DocData
            ' New or deleted documents have no stored links and are skipped.
            If Not CBool(.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrNew Or SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrDeleted)) Then
                lID = CInt(.Field("ID"))
                ' For a delivery, its linked invoice is found first; no invoice means False.
                If Not _docType Like "*Invoice" Then
                    lOB = SAFServer.InitObject("SELECT TOP 1 X.IDNextDoc FROM GDocRel X WHERE X.PrevDocName = '" & lPrevDocType & "' AND X.NextDocName = '" & lNextDocType & _
                        "' AND X.IDPrevDoc = " & lID, "", "", "", SAFTypeLibNET.SAFRecordSetType.safDynaset)
                    If lOB.EOF Then
                        Return False
                    Else
                        lID = CInt(lOB.Field("IDNextDoc"))
                    End If
                End If
                ' TOP 2 is enough to tell one link from several. An invoice linked to three
                ' deliveries returns a Count of 2, so the message shows and True is returned.
                lOB = SAFServer.InitObject("SELECT TOP 2 X.ID FROM GDocRel X WHERE X.PrevDocName = '" & lPrevDocType & "' AND X.NextDocName = '" & lNextDocType & _
                          "' AND X.IDNextDoc = " & lID, "", "", "", SAFTypeLibNET.SAFRecordSetType.safDynaset)
                If lOB.Count > 1 Then
                    If _docType Like "*Invoice" Then
                        Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_BatchInvoiceCompany), SAFTypeLibNET.SAFMsgBoxStyle.vbOKOnly, "", Nothing)
                    Else
                        Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_BatchInvoiceDoc), SAFTypeLibNET.SAFMsgBoxStyle.vbOKOnly, "", Nothing)
                    End If
                    Return True 
                End If
            End If
        End With
        Return False
    End Function

End Class
