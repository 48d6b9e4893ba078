' Decides, for the document row held in _rowOB, whether its serial, quantity, amount, cost and
' deal-state fields may be edited (the W functions), and reacts after such fields change (the V
' functions). With Option Compare Text every string test here, such as the "B", "S" and "C" codes,
' ignores case. The W functions also save the row's prior quantity and amount into shared fields
' (_oldQuantity, _oldAltQuantity, _oldAmount, _oldBrutoAmount) and into the @OrigQ and @AltOrigQ
' row fields, so they must run before an edit for later adjustments to see the pre-edit values.
' The V functions read the cached "Next" rows under a completion row, rewrite amounts, prices and
' costs, and raise flags such as _needRefreshRow, _needAdjustAmounts and _doCompletionFill for the
' caller to act on. Any runtime error jumps straight to FuncOut, leaving the result as assigned so
' far.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class DocFunc

    '***********************************************************************
    '*                      Object Reference                               *
    '***********************************************************************
    '***********************************************************************
    '*                      Rows Reference Variables                       *
    '***********************************************************************
    '***********************************************************************
    '*                      Rows Flags                                     *
    '***********************************************************************
    '***********************************************************************
    '*                      Interactive Functions                          *
    '***********************************************************************

    Public Function WSerialNo() As Boolean

        ' Gives True only for a row with a nonzero article, a quantity type other than "B" and an
        ' article type other than "S"; the reservation checks below can then only turn it back to
        ' False.
        FuncIn("WSerialNo")
        ' An error returns whatever WSerialNo holds at that moment, so a failure before the first
        ' check yields False.
        On Error GoTo Exit_Function

        With _rowOB
            If CInt(.Field(_articleIDName)) <> 0 Then
                If CStr(.Field("GRArticle.QuantityType")) <> "B" Then
                    If CStr(.Field("GRArticle.ArticleType")) <> "S" Then WSerialNo = True
                End If
            End If
        End With

        ' For "Next" rows, more than one linked DRStockReserveRel record means the serial cannot
        ' be edited on the row itself.
        If _rowName = "Next" Then
            If CInt(Doc.CachedRows(_rowName, "DRStockReserveRel").Execute("ActualRowCount")) > 1 Then WSerialNo = False
        Else
            'for a recdef rowgrid there is a control in the function WSerNo
            If _docType = "PDReceiptD" OrElse _docType = "DDProduction" Then
                ' The Rel rows are scanned only when there are no DRStockReserve rows but some
                ' DRStockReserveRel rows; the first non-deleted one with any quantity locks the
                ' serial, e.g. a Rel row with Quantity 0 and AltQuantity 2 is enough.
                If CInt(Doc.CachedRows(_rowName, "DRStockReserve").Execute("ActualRowCount")) = 0 AndAlso _
                    CInt(Doc.CachedRows(_rowName, "DRStockReserveRel").Execute("ActualRowCount")) <> 0 Then
                    With Doc.CachedRows(_rowName, "DRStockReserveRel")
                        .FirstRec()
                        Do While Not .EOF
                            ' Rows marked deleted are skipped, so they never lock the serial.
                            If Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) Then
                                If CDec(.Field("Quantity")) <> 0 OrElse CDec(.Field("AltQuantity")) <> 0 Then
                                    WSerialNo = False
                                    Exit Do
                                End If
                            End If
                            .NextRec()
                        Loop
                    End With
                End If
            End If

            ' Applies to every row not named "Next", whatever the document type, after the receipt
            ' and production check above.
            If CInt(Doc.CachedRows(_rowName, _DRStockResName).Execute("ActualRowCount")) > 1 Then WSerialNo = False

        End If

Exit_Function:
        FuncOut("WSerialNo")

    End Function

    ''' <summary>
    ''' Deal state is editable only while the document is being added.
    ''' </summary>
    Public Function WDealState() As Boolean

        FuncIn("WDealState")
        On Error GoTo Exit_Function

        If _addNew Then WDealState = True

Exit_Function:
        FuncOut("WDealState")

    End Function

    Public Function WAltQuantity() As Boolean

        FuncIn("WAltQuantity")
        On Error GoTo Exit_Function

        WAltQuantity = WQuantity()

        If Doc.OnNewRow Then
            _oldAltQuantity = 0
        Else
            _oldAltQuantity = CDec(_rowOB.Field("AltQuantity"))
        End If

        If _storeRows Then
            ' A row with quantity type "S" on a document using DRStockReserveRel is always locked;
            ' otherwise the reservation checks run only when the base quantity is nonzero or FIFO
            ' filling of reserves is off.
            If _useDRStockReserveRel AndAlso CStr(_rowOB.Field("GRArticle.QuantityType")) = "S" Then
                WAltQuantity = False
            ElseIf CDec(_rowOB.Field("BaseQuantity")) <> 0 OrElse Not _fillDRStockReserveFIFO Then
                If CInt(_rowOB.Field(_articleIDName)) <> 0 Then
                    If CStr(_rowOB.Field("GRArticle.QuantityType")) <> "B" Then
                        If _rowName = "Next" Then
                            'za next,ako ima razreduvanje ne mora da ima serija 
                            If _useDRStockReserve OrElse _useDRStockReserveRel Then
                                ' The empty-string test comes first, so OrElse never reaches CInt
                                ' on an empty value.
                                If CStr(_rowOB.Field("@IDDRStockReserve")) = "" OrElse CInt(_rowOB.Field("@IDDRStockReserve")) = 0 Then WAltQuantity = False
                            End If
                        Else
                            If _useDRStockReserve AndAlso Trim(CStr(_rowOB.Field("@SerialNo"))) = "" Then
                                WAltQuantity = False
                            ElseIf _useDRStockReserveRel AndAlso (CStr(_rowOB.Field("@IDDRStockReserve")) = "" OrElse CInt(_rowOB.Field("@IDDRStockReserve")) = 0) Then
                                WAltQuantity = False
                            End If
                        End If
                    End If
                End If
            End If

            ' Written only while still Nothing, so the first value seen is kept across later
            ' calls.
            If _rowOB.Field("@AltOrigQ") Is Nothing Then _rowOB.Field("@AltOrigQ") = _oldAltQuantity
        End If

Exit_Function:
        FuncOut("WAltQuantity")

    End Function

    Public Function WQuantity() As Boolean

        FuncIn("WQuantity")
        On Error GoTo Exit_Function

        WQuantity = True

        If Doc.OnNewRow Then
            _oldQuantity = 0
        Else
            ' Captures the base quantity before the edit so later adjustments can work from the
            ' difference; a new row starts from 0.
            _oldQuantity = _rowOB.Field("BaseQuantity")
        End If

        If _storeRows Then
            If _useDRStockReserveRel AndAlso CStr(_rowOB.Field("GRArticle.QuantityType")) = "S" Then
                WQuantity = False
            ElseIf CDec(_rowOB.Field("BaseQuantity")) <> 0 OrElse Not _fillDRStockReserveFIFO Then
                If CInt(_rowOB.Field(_articleIDName)) <> 0 Then
                    If CStr(_rowOB.Field("GRArticle.QuantityType")) <> "B" Then
                        If _rowName = "Next" Then
                            'za next,ako ima razreduvanje ne mora da ima serija 
                            If _useDRStockReserve OrElse _useDRStockReserveRel Then
                                If CStr(_rowOB.Field("@IDDRStockReserve")) = "" OrElse CInt(_rowOB.Field("@IDDRStockReserve")) = 0 Then WQuantity = False
                            End If
                        Else
                            If _useDRStockReserve AndAlso Trim(CStr(_rowOB.Field("@SerialNo"))) = "" Then
                                WQuantity = False
                            ElseIf _useDRStockReserveRel AndAlso (CStr(_rowOB.Field("@IDDRStockReserve")) = "" OrElse CInt(_rowOB.Field("@IDDRStockReserve")) = 0) Then
                                WQuantity = False
                            End If
                        End If
                    End If
                End If
            End If

            ' @OrigQ and @AltOrigQ are set only while Nothing, so they hold the quantities from
            ' the first edit, not from later changes.
            If _rowOB.Field("@OrigQ") Is Nothing Then _rowOB.Field("@OrigQ") = _oldQuantity
            If _rowOB.Field("@AltOrigQ") Is Nothing Then _rowOB.Field("@AltOrigQ") = If(Doc.OnNewRow, 0D, CDec(_rowOB.Field("AltQuantity")))
        End If

Exit_Function:
        FuncOut("WQuantity")

    End Function

    Public Function WSeries() As Boolean

        FuncIn("WSeries")
        On Error GoTo Exit_Function

        WAltQuantity()

        If CStr(_rowOB.Field("GRArticle.ArticleType")) <> "S" Then WSeries = CrSeries()

Exit_Function:
        FuncOut("WSeries")

    End Function

    ''' <summary>
    ''' Records the amount and gross amount before editing (0 on a new row) and locks the amount on
    ''' completion rows of type "D".
    ''' </summary>
    Public Function WAmount() As Boolean

        FuncIn("WAmount")
        On Error GoTo Exit_Function

        If Doc.OnNewRow Then
            _oldAmount = 0
            _oldBrutoAmount = 0
        Else
            _oldAmount = _rowOB.Field("Amount")
            _oldBrutoAmount = _rowOB.Field(_grossAmountField)
        End If

        WAmount = True

        If _useCompletionFill Then
            If CStr(_rowOB.Field(_compTypeName)) = "D" Then WAmount = False
        End If

Exit_Function:
        FuncOut("WAmount")

    End Function

    ''' <summary>
    ''' With completion filling, cost is editable for completion types "" and "R", for "A" and "P"
    ''' only when ArticleType is "P", and locked for every other type.
    ''' </summary>
    Public Function WCost() As Boolean

        FuncIn("WCost")
        On Error GoTo Exit_Function

        WCost = True

        If _useCompletionFill Then
            With _rowOB
                Select Case CStr(.Field(_compTypeName))
                    Case "", "R"
                    Case "A", "P"
                        If CStr(.Field("ArticleType")) = "P" Then
                        Else
                            WCost = False
                        End If
                    Case Else
                        WCost = False
                End Select

            End With

        End If

Exit_Function:
        FuncOut("WCost")

    End Function

    ''' <summary>
    ''' Clears the status line first so a message from an earlier check does not linger; the
    ''' duplicate-document check then decides the result.
    ''' </summary>
    Public Function VSourceDocNo() As Boolean

        FuncIn("VSourceDocNo")
        On Error GoTo Exit_Function

        Doc.StatusMsg("")

        VSourceDocNo = CheckDuplicateDoc(True)

Exit_Function:
        FuncOut("VSourceDocNo")

    End Function

    ''' <summary>
    ''' Looks up document type and series from user options keyed by the trimmed deal state, e.g.
    ''' deal state "2" reads "GRDocType2" and "GRDocSeries2", with 0 as fallback, then flags the
    ''' header for refresh.
    ''' </summary>
    Public Function VDealState() As Boolean

        FuncIn("VDealState")
        On Error GoTo Exit_Function

        With DocData
            .Field("IDGRDocType") = _SAFConnect.GetUserOption(_userID, _docType, "GRDocType" & Trim(.Field("DealState")), 0, False)
            .Field("IDGRDocSeries") = _SAFConnect.GetUserOption(_userID, _docType, "GRDocSeries" & Trim(.Field("DealState")), 0, False)

            _needRefreshHeader = True
        End With

Exit_Function:
        FuncOut("VDealState")

        ' Set after the exit label, so the result is True even when the lookup raised an error.
        VDealState = True
    End Function

    ''' <summary>
    ''' For a completion row it totals the non-deleted "Next" rows, then either scales those rows to
    ''' this row's amount (type "C") or copies the totals into this row. Without a completion type
    ''' it only recomputes cost. The result is always True.
    ''' </summary>
    Public Function VCompletionRows() As Boolean
        Dim factor As Decimal, sum As Decimal, sumBrutto As Decimal, sumRound As Decimal, sumBruttoRound As Decimal
        Dim sumCost As Decimal, sumCostRef As Decimal, target As Decimal, targetBrutto As Decimal

        FuncIn("VCompletionRows")
        On Error GoTo Exit_Function

        With _rowOB
            If CStr(.Field(_compTypeName)) <> "" Then
                target = .Field("Amount")
                targetBrutto = .Field(_grossAmountField)
                ' Called on its own, the header totals move by this row's change from here.
                If _nestingLevel <= 1 Then
                    _oldAmount = target
                    _oldBrutoAmount = targetBrutto
                End If

                'first make a total of the specs of completion on doclevel
                With Doc.CachedRows(_rowName, "Next")
                    ' The totals cover amount and gross amount and, with cost filling, cost and
                    ' its Ref counterpart.
                    .FirstRec()
                    Do While Not .EOF
                        If Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) Then
                            sum += CDec(.Field("Amount"))
                            sumBrutto += CDec(.Field(_grossAmountField))

                            If _fillCost Then
                                sumCost += CDec(.Field(_costFieldName))
                                sumCostRef += CDec(.Field(_costFieldName & "Ref"))
                            End If
                        End If
                        .NextRec()
                    Loop
                End With

                ' Type "C" spreads this row's amount over the child rows in proportion: a target
                ' of 100 over rows of 30 and 20 gives factor 2, so 60 and 40.
                If CStr(.Field(_compTypeName)) = "C" Then
                    If target <> sum Then
                        factor = target / sum
                        With Doc.CachedRows(_rowName, "Next")
                            .FirstRec()

                            Do While Not .EOF
                                If Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) Then
                                    ' Each scaled amount is rounded to 2 places and the unit price
                                    ' is recomputed from it, or set equal to the amount when base
                                    ' quantity is 0.
                                    .Field("Amount") = CRound(CDec(.Field("Amount")) * factor, 2)
                                    .Field(_grossAmountField) = CRound(CDec(.Field(_grossAmountField)) * factor, 2)

                                    If CDec(.Field("BaseQuantity")) = 0 Then
                                        .Field(_priceField) = .Field("Amount")
                                    Else
                                        .Field(_priceField) = CRound(CDec(.Field("Amount")) / CDec(.Field("BaseQuantity")), GetUnitPriceAccuracy())
                                    End If

                                    If _useIntrastat Then .Field("StatAmount") = .Field("Amount")

                                    sumRound += CDec(.Field("Amount"))
                                    sumBruttoRound += CDec(.Field(_grossAmountField))
                                End If

                                .NextRec()
                            Loop

                            'promena donese do razlikata za da bide sumata jednkva
                            If sumRound <> target Then
                                ' Rounding can leave a remainder: 100 over three rows of 1 gives
                                ' 33.33 each and a sum of 99.99. The scan ended at EOF, so
                                ' stepping back finds the last non-deleted row, which gets the
                                ' extra 0.01 and becomes 33.34. Gross gets its own difference in
                                ' that same row.
                                Do Until .BOF
                                    .PrevRec()
                                    If Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) Then Exit Do
                                Loop

                                .Field("Amount") = CRound(CDec(.Field("Amount")) + target - sumRound, 2)
                                .Field(_grossAmountField) = CRound(CDec(.Field(_grossAmountField)) + targetBrutto - sumBruttoRound, 2)
                                If _useIntrastat Then .Field("StatAmount") = .Field("Amount")
                            End If

                        End With
                    End If
                Else
                    ' Any other completion type takes the children's totals as this row's amount
                    ' and gross amount, with the price derived as above.
                    .Field("Amount") = sum
                    .Field(_grossAmountField) = sumBrutto

                    If CDec(.Field("BaseQuantity")) = 0 Then
                        .Field(_priceField) = .Field("Amount")
                    Else
                        .Field(_priceField) = CRound(CDec(.Field("Amount")) / CDec(.Field("BaseQuantity")), GetUnitPriceAccuracy())
                    End If

                    If _useIntrastat Then .Field("StatAmount") = .Field("Amount")

                End If

                If _fillCost Then
                    ' A produced article on a production document keeps a cost already entered.
                    ' Only a zero cost is replaced from GetProductionCost, and the Ref cost is
                    ' converted through _refRate, or set to 0 when the rate is 0.
                    If CStr(.Field("ArticleType")) = "P" AndAlso _docName = "DDProduction" Then
                        'ako ima cost popolnet za proizvedeniot artikal
                        If CDec(.Field(_costFieldName)) = 0 Then
                            .Field(_costFieldName) = GetProductionCost(_rowOB, CInt(.Field(_storeIDName)))
                            If _refRate = 0 Then
                                .Field(_costFieldName & "Ref") = 0
                            Else
                                .Field(_costFieldName & "Ref") = CRound(CDec(.Field(_costFieldName)) / _refRate, 2)
                            End If
                        End If
                    Else
                        ' Other completion rows take the summed child costs.
                        .Field(_costFieldName) = sumCost
                        .Field(_costFieldName & "Ref") = sumCostRef
                    End If
                End If

                _needRefreshRow = True

                ' Cleared so the discount is worked out again for the new amount.
                .Field("@DiscountOK") = False

            Else
                'vo slucaj da nema completion,korigiraj go trosokot/prodazbata ako ima kredit 
                If _fillCost Then
                    ' Rows flagged @IsCreditByOld skip cost recomputation.
                    If CInt(_rowOB.Field("@IsCreditByOld")) = 0 Then
                        ' When cost is kept in Amount, the cost write below changes the amount, so
                        ' the amounts before that change are captured first.
                        If _costFieldName = "Amount" Then
                            _oldAmount = .Field("Amount")
                            _oldBrutoAmount = .Field(_grossAmountField)
                        End If

                        If CStr(.Field("ArticleType")) = "P" AndAlso _docName = "DDProduction" Then
                            If CDec(.Field(_costFieldName)) = 0 Then
                                .Field(_costFieldName) = GetProductionCost(_rowOB, CInt(.Field(_storeIDName)))
                                If _refRate = 0 Then
                                    .Field(_costFieldName & "Ref") = 0
                                Else
                                    .Field(_costFieldName & "Ref") = CRound(CDec(.Field(_costFieldName)) / _refRate, 2)
                                End If
                            End If
                        Else
                            ' Movement documents other than production take cost from the sender
                            ' store. sumCostRef, zero in this branch, is passed to GetCost and
                            ' then written to the Ref field.
                            .Field(_costFieldName) = GetCost(_rowOB, CInt(.Field(If(_isDDMovement AndAlso _docName <> "DDProduction", "IDSenderStore", _storeIDName))), False, sumCostRef)
                            .Field(_costFieldName & "Ref") = sumCostRef
                        End If
                    End If
                End If
            End If
        End With

        ' Set on every path that completes, telling the caller to refill completions and adjust
        ' amounts.
        _doCompletionFill = True
        _needAdjustAmounts = True

Exit_Function:
        FuncOut("VCompletionRows")

        VCompletionRows = True

    End Function

    ''' <summary>
    ''' Makes sure the row has a store before quantities are revalidated. Completion type "R" uses
    ''' the sender store on both row and header; other types use the row's store field and the
    ''' header's IDDRStore. The result is always True.
    ''' </summary>
    Public Function VCompletionType() As Boolean
        Dim articleRS As ISAFObject, sStoreName As String, sDRStoreName As String

        FuncIn("VCompletionType")
        On Error GoTo Exit_Function

        With _rowOB
            If CStr(.Field(_compTypeName)) = "R" Then
                sStoreName = "IDSenderStore"
                sDRStoreName = "IDSenderStore"
            Else
                sStoreName = _storeIDName
                sDRStoreName = "IDDRStore"
            End If
            'pravi mi gi ovie raboti za da zema sepak IDDRStore od drstoreread&drstorereadrel,ako e razlicno od prazno
            If CInt(.Field(sStoreName)) = 0 Then
                ' When the row store is 0, the fallback order is the header store, then the
                ' article's completion record, then the article's default store.
                .Field(sStoreName) = DocData.Field(sDRStoreName)

                If CInt(.Field(sStoreName)) = 0 Then
                    articleRS = SAFServer.InitObject("SELECT IDDRStore FROM GRArtCompletion WHERE IDGRArticle = " & CInt(.Field(_articleIDName)), "", "", "", SAFRecordSetType.safForwardOnly)
                    ' Only the first row counts; with no completion record the article
                    ' default is used.
                    If Not articleRS.EOF Then .Field(sStoreName) = articleRS.Field("IDDRStore")
                    If CInt(.Field(sStoreName)) = 0 Then .Field(sStoreName) = .Field("GRArticle.IDDRStore")
                End If
            End If
        End With

        'ova go vrakja vaka za da napravi 2ta skripti: ovde istoto sto pravi i FillCompletionRow!
        VQuantity()

Exit_Function:
        FuncOut("VCompletionType")

        VCompletionType = True

    End Function

End Class
