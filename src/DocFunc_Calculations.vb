' Builds the completion (child) rows under the current document row and keeps them in step,
' splitting the parent row's quantity, amount and cost across the components of its article. The
' parent row is _rowOB. The component list comes from GetArtCompletionRow, and the children live
' in Doc.CachedRows(_rowName, "Next"). The completion type read from _compTypeName ("C", "D", "A",
' "P" or "R") chooses the store, pricing and cost rules. A first fill creates one child per
' component; a later fill rescales the existing children by quantity, amount and cost ratios and
' then moves the rounding remainders onto one child. Class fields such as _doCompletionFill,
' _deleteCompletionRows, _oldQuantity and _keepOldQuantity carry state between calls, and
' _needRowRequery and _needRefreshRow are raised for the caller.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Partial Public Class DocFunc

    ''' <summary>
    ''' Returns False only when the completion type is empty: either the children were cleared and
    ''' default stores were set, or completion filling is off. Every other path returns True, early
    ''' exits included.
    ''' </summary>
    Public Function FillCompletionRows() As Boolean

        Dim j As Integer, DRStoreID As Integer

        ' exchangeRate scales existing child costs, and amountCoef is the current quantity over
        ' the previous one. coCount scales existing child amounts. amount starts as the parent's
        ' net Amount and is later turned into a factor or an even share.
        Dim exchangeRate As Decimal, amountCoef As Decimal, amount As Decimal, quantity As Decimal, coCount As Decimal
        ' costPriceRef ends up as the sum of the component Amounts and is the divisor for the
        ' amount split. costPrice and refCostCount first total the children's old costs, then are
        ' reset and reused for the new totals.
        Dim costPrice As Decimal, refCostCount As Decimal, costPriceRef As Decimal, costCount As Decimal, costCountRef As Decimal

        Dim costName As String, rowName As String
        Dim rowStoreIDName As String = ""
        Dim oPrice As Decimal, oBrutoPrice As Decimal, defUnit As Decimal
        Dim totPriceList As Decimal, totSalesPrice As Decimal
        ' Running net, gross and unit-price sums over the children, compared with the parent after
        ' the loops.
        Dim totalAmountS As Decimal, totalQuantityPrice As Decimal, totalCostCount As Decimal
        ' totalCostS and catPriceCut hold the header cut and the category cut percentages for the
        ' current child; both feed the discount percent.
        Dim totalCostS As Decimal, catPriceCut As Decimal
        Dim ArticleCompletionRows As ISAFObject, ArtRowsCount As ISAFObject, pArtRowsCount As ISAFObject
        Dim pRowsCount As ISAFObject, pSalesPriceCat As ISAFObject
        ' Saved copies used to put the stock reserve settings back after the temporary switch
        ' below.
        Dim aStockResName As String, useDRStockReserve As Boolean, useDRStockReserveRel As Boolean
        Dim fillDRStockReserveFifo As Boolean
        ' Set from _isBrutoPrice only for type D. When True, component Amounts are read as gross
        ' and divided by (1 + tax%) to get net.
        Dim hasAmountInAlternative As Boolean

        FuncIn("FillCompletionRows")

        ' Any runtime error jumps to Finish, so the function then returns the value set so far,
        ' normally True.
        On Error GoTo Finish

        FillCompletionRows = True

        ' The request flag is cleared at once, so later calls take the lighter refresh branch
        ' until it is raised again.
        If _useCompletionFill AndAlso _doCompletionFill Then

            _doCompletionFill = False

            With _rowOB

                costName = .Field(_compTypeName)

                ' An empty type or a pending delete request clears the existing children first.
                If Len(costName) = 0 OrElse _deleteCompletionRows Then

                    If Doc.CheckCachedRows(_rowName, "Next") OrElse Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrEmpty)) Then

                        ' With no parent record loaded, a requery empties the set. Otherwise the
                        ' children are deleted one by one; the loop has no NextRec, so it ends
                        ' only once the deletions bring the cursor to EOF.
                        If Doc.CachedRows(_rowName, "Next").Parent.Count = 0 Then
                            Doc.CachedRows(_rowName, "Next").Requery(False, False, True)
                        Else
                            With Doc.CachedRows(_rowName, "Next")
                                .FirstRec()
                                While Not .EOF
                                    .Delete()
                                End While
                            End With
                        End If

                    End If

                    _deleteCompletionRows = False

                    ' With no completion type, the row only gets default stores and asks for a
                    ' requery, and the function stops without building children.
                    If Len(costName) = 0 Then

                        ' Movement and order rows take both the receiving and the sending store
                        ' from the header when they are zero. Other rows take the header store,
                        ' then the article's default store.
                        If _docType = "DDMovement" OrElse _docType = "DDOrder" Then

                            If CInt(.Field(_storeIDName)) = 0 Then .Field(_storeIDName) = DocData.Field("IDDRStore")
                            If CInt(.Field("IDSenderStore")) = 0 Then .Field("IDSenderStore") = DocData.Field("IDSenderStore")

                        Else

                            If CInt(.Field(_storeIDName)) = 0 Then

                                .Field(_storeIDName) = DocData.Field("IDDRStore")
                                If CInt(.Field(_storeIDName)) = 0 Then .Field(_storeIDName) = .Field("GRArticle.IDDRStore")

                            End If

                        End If

                        _needRowRequery = True
                        _needRefreshRow = True

                        FillCompletionRows = False

                        GoTo Finish

                    End If

                End If

                ' The type decides which store the children use. C and D clear the parent's store
                ' field and use the header store. On a movement, A and P use the sending store and
                ' R uses the receiving store. For A, P or R outside a movement, DRStoreID stays 0
                ' and rowStoreIDName stays empty; a DRStoreID of 0 later means each component's
                ' own store.
                Select Case costName

                    Case "C", "D"

                        ' On a movement the header stores are kept in row parameters before the
                        ' row's store fields are zeroed.
                        If _isDDMovement Then

                            .Field("@IDReceiverStore") = DocData.Field("IDDRStore")
                            .Field("@IDSenderStore") = DocData.Field("IDSenderStore")
                            .Field(_storeIDName) = 0
                            .Field("IDSenderStore") = 0

                        Else

                            .Field(_storeIDName) = 0

                        End If

                        DRStoreID = DocData.Field("IDDRStore")
                        rowStoreIDName = _storeIDName

                    Case "A", "P"

                        If _isDDMovement Then

                            .Field("IDSenderStore") = 0

                            DRStoreID = DocData.Field("IDSenderStore")
                            rowStoreIDName = "IDSenderStore"

                        End If

                    Case "R"

                        If _isDDMovement Then

                            .Field(_storeIDName) = 0

                            DRStoreID = DocData.Field("IDDRStore")
                            rowStoreIDName = _storeIDName

                        End If

                End Select

                ' These four parameters carry the chosen store, its field name, the price list and
                ' the document type on the parent row. The refresh branch near the end sets the
                ' same four.
                .Field("@IDDRStore") = DRStoreID
                .Field("@IDDRStoreName") = rowStoreIDName

                .Field("@IDGRPriceList") = DocData.Field(_priceListField)
                .Field("@DocType") = _docType

                ' Existing children mean this is an update rather than a first fill.
                If CInt(Doc.CachedRows(_rowName, "Next").Execute("ActualRowCount")) > 0 Then

                    ' For D with an unchanged quantity nothing is recalculated. _oldQuantity still
                    ' holds the quantity from the previous fill here, because it is overwritten
                    ' only further down.
                    If costName = "D" AndAlso _oldQuantity = CDec(.Field("BaseQuantity")) Then
                        GoTo Finish
                    End If

                    ' ArtRowsCount is kept to look up each child's per-unit component quantity;
                    ' the children themselves become the rows to rescale.
                    ArtRowsCount = GetArtCompletionRow(.Field("IDGRArticle"))

                    ArticleCompletionRows = Doc.CachedRows(_rowName, "Next")

                Else

                    ' First fill for P, A and R: the components are wrapped in a fresh cache, and
                    ' each Amount is replaced by the unit cost from CountCost. That cost is taken
                    ' at DRStoreID, or at the component's own store when DRStoreID is 0. A P
                    ' component under an R parent is costed with type "PC".
                    If costName = "P" OrElse costName = "A" OrElse costName = "R" Then

                        pArtRowsCount = GetArtCompletionRow(.Field("IDGRArticle"))

                        ArticleCompletionRows = SAFServer.NewObject("SAFObjCache")

                        ArticleCompletionRows.Parent = pArtRowsCount

                        With ArticleCompletionRows

                            .FirstRec()

                            While Not .EOF

                                rowName = .Field("ArticleType")

                                If rowName = "P" AndAlso costName = "R" Then rowName = "PC"

                                If DRStoreID = 0 Then
                                    .Field("Amount") = SAFServFunctions.CountCost(_SAFConnect, .Field("IDGRArticle"), .Field("IDDRStore"), 0, False, rowName)
                                Else
                                    .Field("Amount") = SAFServFunctions.CountCost(_SAFConnect, .Field("IDGRArticle"), DRStoreID, 0, False, rowName)
                                End If

                                .NextRec()

                            End While

                            .FirstRec()

                        End With

                    ElseIf costName = "D" Then

                        'PriceList

                        If CInt(DocData.Field(_priceListField)) <> 0 Then
                            ArticleCompletionRows = GetArtCompletionRow(.Field("IDGRArticle"))
                        Else
                            ArticleCompletionRows = GetArtCompletionRow(.Field("IDGRArticle"))
                        End If

                        ' For D, component Amounts count as gross prices when _isBrutoPrice is
                        ' set.
                        hasAmountInAlternative = _isBrutoPrice

                    Else
                        ArticleCompletionRows = GetArtCompletionRow(.Field("IDGRArticle"))
                    End If

                    ' An article without components leaves nothing to create.
                    If ArticleCompletionRows.EOF Then

                        GoTo Finish

                    End If

                End If

                If ArticleCompletionRows Is Nothing Then
                    GoTo Finish
                End If

                ' Unless _keepOldQuantity is set, _oldQuantity is overwritten with the current
                ' quantity, which makes amountCoef below equal 1. With the flag set, the previous
                ' quantity is kept for one call and the flag is cleared; an old 2 and a new 5 give
                ' amountCoef 2.5.
                quantity = .Field("BaseQuantity")
                If Not _keepOldQuantity Then
                    _oldQuantity = quantity
                Else
                    _keepOldQuantity = False
                End If
                amount = .Field("Amount")

            End With

            ' costPriceRef becomes the total of the component Amounts, net of tax when those
            ' Amounts are gross; 12.1 and 24.2 at 21% tax give 10 + 20 = 30. Empty Amounts are set
            ' to 0 first so CDec does not throw, and rows flagged safAttrNull are left out.
            With ArticleCompletionRows

                .FirstRec()

                While Not .EOF

                    If Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrNull)) Then
                        If CStr(.Field("Amount")) = "" Then .Field("Amount") = 0
                        If hasAmountInAlternative Then
                            costPriceRef = costPriceRef + CDec(.Field("Amount")) / (1 + CDec(_rowOB.Field("GRTax.TaxPercent")) / 100)
                        Else
                            costPriceRef = costPriceRef + CDec(.Field("Amount"))
                        End If
                    End If

                    .NextRec()

                End While

            End With

            ' exchangeRate is the parent cost divided by the children's current cost total. It
            ' stays 1 when costs are not filled, for D, on a first fill, or when the children cost
            ' nothing. A parent cost of 150 over children totalling 100 gives 1.5.
            exchangeRate = 1

            If _fillCost Then

                If costName = "C" OrElse costName = "P" OrElse costName = "A" OrElse costName = "R" Then

                    If CInt(Doc.CachedRows(_rowName, "Next").Execute("ActualRowCount")) > 0 Then

                        With ArticleCompletionRows

                            .FirstRec()

                            While Not .EOF

                                If Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrNull)) Then
                                    costPrice = costPrice + CDec(.Field(_costFieldName))
                                    refCostCount = refCostCount + CDec(.Field(_costFieldName & "Ref"))
                                End If

                                .NextRec()

                            End While

                        End With

                        If costPrice <> 0 Then

                            exchangeRate = CDec(_rowOB.Field(_costFieldName)) / costPrice

                        End If

                    End If

                End If
            End If

            ' When the component Amounts total zero, existing C, P, A or R children fall back to
            ' their @PriceRegulations values as weights. These are the component Amounts stored
            ' when each child was created, and they are mirrored to StatAmount under Intrastat.
            If costPriceRef = 0 Then

                If costName = "C" OrElse costName = "P" OrElse costName = "A" OrElse costName = "R" Then

                    If CInt(Doc.CachedRows(_rowName, "Next").Execute("ActualRowCount")) > 0 Then

                        With ArticleCompletionRows

                            .FirstRec()

                            While Not .EOF

                                If Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrNull)) Then

                                    .Field("Amount") = .Field("@PriceRegulations")

                                    If _useIntrastat Then .Field("StatAmount") = .Field("Amount")
                                    costPriceRef = costPriceRef + CDec(.Field("Amount"))

                                End If

                                .NextRec()

                            End While

                        End With

                        ' With a nonzero weight total, coCount is the parent Amount over that
                        ' total: 120 over 40 + 20 gives 2, and each existing child's Amount is
                        ' later multiplied by it.
                        If costPriceRef <> 0 Then

                            coCount = amount / costPriceRef
                            amount = amount / costPriceRef
                            GoTo CoefDone

                        End If

                    End If

                End If

                ' Otherwise the parent Amount is split evenly, and each child later receives that
                ' share: 90 over three components gives 30 each.
                amount = amount / ArticleCompletionRows.Count
                coCount = 1

            Else

                ' The usual case: amount becomes the parent Amount per unit of component Amount. A
                ' component worth 40 of a total 60 under a parent of 120 gets 40 × 2 = 80.
                coCount = amount / costPriceRef
                amount = amount / costPriceRef

            End If

CoefDone:
            ' With no previous quantity the ratio is 1, so the child quantities stay as they are
            ' and no division by zero occurs.
            If _oldQuantity = 0 Then

                amountCoef = 1

            Else
                amountCoef = quantity / _oldQuantity
            End If

            ' For D, the existing child amounts follow the quantity ratio instead of the parent
            ' Amount, and amount becomes 1.
            If costName = "D" Then

                coCount = amountCoef
                exchangeRate = amountCoef
                amount = 1

            End If

            ' When costs are kept in the Amount field, existing child amounts are not multiplied
            ' by coCount.
            If _fillCost AndAlso _costFieldName = "Amount" Then

                coCount = 1

            End If

            ' From here on _oldQuantity is the baseline for the next call's ratio and for the
            ' unchanged-quantity check on D.
            _oldQuantity = quantity

            ' The cost totals are reset so they now gather the children's new costs for the
            ' remainder check at the end.
            costPrice = 0
            refCostCount = 0

            With Doc.CachedRows(_rowName, "Next")

                ' First fill: one child is added for each component row.
                If CInt(.Execute("ActualRowCount")) = 0 Then

                    Doc.StatusMsg(UIStrings.SStr(UIStrings.safStrings.str_FindingSetRows))

                    ArticleCompletionRows.FirstRec()

                    While Not ArticleCompletionRows.EOF

                        .AddNew()

                        .Field(_articleIDName) = ArticleCompletionRows.Field("IDGRArticle")
                        .Field("IDGRUnit") = ArticleCompletionRows.Field("IDGRUnit")

                        ' The fields named by _depIDName, _projIDName, _workerIDName and the five
                        ' _GARegIDName and _GBRegIDName fields take the parent's value when it is
                        ' nonzero, else the component's.
                        .Field(_depIDName) = If(CInt(_rowOB.Field(_depIDName)) = 0, ArticleCompletionRows.Field(_depIDName), _rowOB.Field(_depIDName))
                        .Field(_projIDName) = If(CInt(_rowOB.Field(_projIDName)) = 0, ArticleCompletionRows.Field(_projIDName), _rowOB.Field(_projIDName))
                        .Field(_workerIDName) = If(CInt(_rowOB.Field(_workerIDName)) = 0, ArticleCompletionRows.Field(_workerIDName), _rowOB.Field(_workerIDName))

                        For j = 1 To 5
                            .Field(_GARegIDName & j) = If(CInt(_rowOB.Field(_GARegIDName & j)) = 0, ArticleCompletionRows.Field(_GARegIDName & j), _rowOB.Field(_GARegIDName & j))
                            .Field(_GBRegIDName & j) = If(CInt(_rowOB.Field(_GBRegIDName & j)) = 0, ArticleCompletionRows.Field(_GBRegIDName & j), _rowOB.Field(_GBRegIDName & j))
                        Next

                        .Field("IDGRCompany") = _rowOB.Field("IDGRCompany")
                        .Field("IDBRAccount") = _rowOB.Field("IDBRAccount")

                        If _docType = "SDConsignmD" OrElse _docType = "SDExpenseD" Then
                            .Field("IDRealExpenseAccount") = _rowOB.Field("IDRealExpenseAccount")
                        End If

                        .Field("IDGRTax") = _rowOB.Field("IDGRTax")

                        If costName = "D" Then
                            ' D children fall back to the article's tax when the parent has none.
                            If CInt(.Field("IDGRTax")) = 0 Then .Field("IDGRTax") = .Field("GRArticle.IDGRTax")

                        End If

                        If _rowDeliveryDates Then .Field("DeliveryDate") = _rowOB.Field("DeliveryDate")

                        .Field("@IDGRPriceList") = DocData.Field(_priceListField)
                        ' The component Amount is stored so that later updates can use it as a
                        ' weight when the component amounts total zero.
                        .Field("@PriceRegulations") = ArticleCompletionRows.Field("Amount")

                        .Field("@OrigQ") = 0
                        .Field("@AltOrigQ") = 0

                        ' Child quantity is the parent base quantity times the component per-unit
                        ' quantity, for example 3 × 0.25 = 0.75. A _roundingQuantity of -1 means
                        ' no rounding.
                        If _roundingQuantity = -1 Then
                            .let_Field("Quantity", quantity * CDec(ArticleCompletionRows.Field("BaseQuantity")))
                        Else
                            .let_Field("Quantity", CDbl(SAFServFunctions.Round(quantity * CDec(ArticleCompletionRows.Field("BaseQuantity")), _roundingQuantity)))
                        End If

                        'unit relation

                        defUnit = GetUnitRelation(.Field("IDGRUnit"), .Field(_defaultUnit))

                        ' BaseQuantity converts Quantity by the relation between the child's unit
                        ' and the field named by _defaultUnit.
                        .let_Field("BaseQuantity", CDec(.Field("Quantity")) * defUnit)

                        ' For articles with QuantityType P or S, the reserve settings switch to
                        ' relational mode, with the FIFO flag read from the user option. When FIFO
                        ' applies and a DDStoreDRow "Next" set exists, FillFIFODRStockReserveRel
                        ' runs for the child's Quantity. A failed fill with no reserve rows, a
                        ' missing set, or FIFO not applying sets the child's quantities to 0.
                        If _useDRStockReserve OrElse _useDRStockReserveRel Then

                            Select Case CStr(.Field("GRArticle.QuantityType"))
                                Case "P", "S"

                                    aStockResName = _DRStockResName
                                    useDRStockReserve = _useDRStockReserve
                                    useDRStockReserveRel = _useDRStockReserveRel
                                    fillDRStockReserveFifo = _fillDRStockReserveFIFO

                                    _DRStockResName = "DRStockReserveRel"
                                    _useDRStockReserve = False
                                    _useDRStockReserveRel = True
                                    _fillDRStockReserveFIFO = _SAFConnect.GetUserOption(_userID, "DRStore", "FillDRStockReserveFifo", 0, False)

                                    If _useNextRows And _fillDRStockReserveFIFO Then

                                        FuncIn("CompletionRowSeries")

                                        If Not Doc.CachedRows("DDStoreDRow", "Next") Is Nothing Then

                                            ' _docRowOB takes the former parent row and receives
                                            ' the sender store, price list and type parameters.
                                            ' The fields switched on these lines are not among the
                                            ' four settings put back below.
                                            _docRowOB = _rowOB
                                            _rowOB = Doc.CachedRows("DDStoreDRow", "Next")

                                            _rowName = "Next"
                                            _isCompletionRow = True
                                            _useCompletionFill = False
                                            _storeIDName = "IDSenderStore"
                                            If DRStoreID = 0 Then
                                                .let_Field(rowStoreIDName, ArticleCompletionRows.Field("IDDRStore"))
                                            Else
                                                .let_Field(rowStoreIDName, DRStoreID)
                                            End If
                                            _docRowOB.let_Field("@IDDRStore", DocData.Field("IDSenderStore"))
                                            _docRowOB.let_Field("@IDDRStoreName", _storeIDName)
                                            _docRowOB.let_Field("@IDGRPriceList", DocData.Field(_priceListField))
                                            _docRowOB.let_Field("@DocType", _docType)

                                            If Not FillFIFODRStockReserveRel(.Field("Quantity")) Then

                                                If Doc.CachedRows("Next", "DRStockReserveRel").Count = 0 Then

                                                    .let_Field("Quantity", 0)
                                                    .let_Field("BaseQuantity", 0)

                                                End If

                                            End If

                                        Else
                                            'remove extra row if no alternative row
                                            .let_Field("Quantity", 0)
                                            .let_Field("BaseQuantity", 0)
                                        End If

                                        FuncOut("CompletionRowSeries")

                                    Else

                                        .let_Field("Quantity", 0)
                                        .let_Field("BaseQuantity", 0)

                                    End If

                                    ' Only these four saved settings are put back for the next
                                    ' component.
                                    _DRStockResName = aStockResName
                                    _useDRStockReserve = useDRStockReserve
                                    _useDRStockReserveRel = useDRStockReserveRel
                                    _fillDRStockReserveFIFO = fillDRStockReserveFifo

                            End Select

                        End If

                        If costName = "D" Then

                            ' D children get their price from FillPrice before their totals are
                            ' computed.
                            FillPrice(Doc.CachedRows(_rowName, "Next"))

                        End If

                        .Field("Name") = .Field("GRArticle.Name")
                        .Field("ArticleType") = .Field("GRArticle.ArticleType")

                        ' @CompQuantity records the quantity the component list asks for, computed
                        ' like Quantity but unaffected by the reserve-driven zeroing above.
                        If _roundingQuantity = -1 Then
                            .Field("@CompQuantity") = quantity * CDec(ArticleCompletionRows.Field("BaseQuantity"))
                        Else
                            .Field("@CompQuantity") = CDec(SAFServFunctions.Round(quantity * CDec(ArticleCompletionRows.Field("BaseQuantity")), CShort(_roundingQuantity)))
                        End If

                        ' Movement and order children take both stores from the header, with the
                        ' sender falling back to the component's store. Stock reservation is
                        ' looked up at the sender.
                        If _docType = "DDMovement" OrElse _docType = "DDOrder" Then

                            .Field(_storeIDName) = DocData.Field("IDDRStore")
                            .Field("IDSenderStore") = DocData.Field("IDSenderStore")

                            If CInt(.Field("IDSenderStore")) = 0 Then
                                .Field("IDSenderStore") = ArticleCompletionRows.Field("IDDRStore")
                            End If

                            If _findStockRes Then
                                FillStockRes(Doc.CachedRows(_rowName, "Next"), .Field("IDSenderStore"), True)

                            End If
                        Else

                            ' In other documents, a DRStoreID of 0 gives production children the
                            ' component's store. Other children take the article's default store,
                            ' then the component's. A nonzero DRStoreID is used directly.
                            If DRStoreID = 0 Then

                                If _docType = "DDProduction" Then

                                    .Field(rowStoreIDName) = ArticleCompletionRows.Field("IDDRStore")

                                Else

                                    .Field(rowStoreIDName) = .Field("GRArticle.IDDRStore")

                                    If CInt(.Field(rowStoreIDName)) = 0 Then

                                        .Field(rowStoreIDName) = ArticleCompletionRows.Field("IDDRStore")

                                    End If

                                End If

                            Else

                                .Field(rowStoreIDName) = DRStoreID

                            End If

                            'altstock res, stockres
                            If _useCampaignWarehouse Then 'for campaign

                                ' For campaign warehouses, the child moves to the first store of
                                ' the row's company when it has stock of the article. Otherwise
                                ' DoAlt tries the partner company's store; if that has none too,
                                ' the stock parameters are cleared and the store stays as set
                                ' above. SkipNext keeps the partner lookup from running after a
                                ' company match.
                                pRowsCount = SAFServer.InitObject("SELECT ID FROM DRStore WHERE IDGRCompany = " & CInt(.Field("IDGRCompany")))
                                If Not pRowsCount.EOF Then

                                    .Field("@StockRes") = SAFServFunctions.CountStockBalance(_SAFConnect, .Field(_articleIDName), pRowsCount.Field("ID"), 0, Doc.Values("CountPreReservations"), _checkSetReserve AndAlso Trim(costName) <> "")
                                    .Field("@AltStockRes") = SAFServFunctions.CountStockBalance(_SAFConnect, .Field(_articleIDName), pRowsCount.Field("ID"), 0, Doc.Values("CountPreReservations"), _checkSetReserve AndAlso Trim(costName) <> "", True)
                                    'if no amount in stock, try set on partner row
                                    If CDec(.Field("@StockRes")) > 0 Then
                                        .Field(rowStoreIDName) = pRowsCount.Field("ID")
                                    Else
                                        GoTo DoAlt
                                    End If

                                    GoTo SkipNext

                                End If

DoAlt:
                                pRowsCount = SAFServer.InitObject("SELECT ID FROM DRStore WHERE IDGRCompany = " & CInt(DocData.Field("IDPartner")))
                                If Not pRowsCount.EOF Then

                                    .Field("@StockRes") = SAFServFunctions.CountStockBalance(_SAFConnect, .Field(_articleIDName), pRowsCount.Field("ID"), 0, Doc.Values("CountPreReservations"), _checkSetReserve AndAlso Trim(costName) <> "")
                                    .Field("@AltStockRes") = SAFServFunctions.CountStockBalance(_SAFConnect, .Field(_articleIDName), pRowsCount.Field("ID"), 0, Doc.Values("CountPreReservations"), _checkSetReserve AndAlso Trim(costName) <> "", True)
                                    If CDec(.Field("@StockRes")) > 0 Then
                                        .Field(rowStoreIDName) = pRowsCount.Field("ID")
                                    Else
                                        .Field("@StockRes") = Nothing
                                        .Field("@AltStockRes") = Nothing
                                    End If

                                End If

SkipNext:
                            End If

                            ' Reservation and booked balance are filled once the child's store is
                            ' final.
                            If _findStockRes Then
                                FillStockRes(Doc.CachedRows(_rowName, "Next"), .Field(rowStoreIDName), True)
                            End If

                            FillBookedBalance(Doc.CachedRows(_rowName, "Next"))

                        End If

                        .Field("@CompType") = costName
                        .Field("@IDDoc") = DocData.Field("ID")

                        totalCostS = 0
                        catPriceCut = 0

                        If costName = "D" Then

                            ' With discounts and a price list in use, and outside campaigns, the
                            ' unit and gross unit prices are moved by the header PriceCut percent.
                            ' A unit price of 50 with a PriceCut of -10 gives 45.
                            If _useDiscounts AndAlso _usePriceList AndAlso (Not _withoutPriceCut OrElse Not _quantityDiscount) AndAlso Not _isCampaignPrice AndAlso Not _isCampaign Then

                                oPrice = CDec(.Field(_unitPriceField)) * (1 + CDec(DocData.Field("PriceCut")) / 100)

                                oBrutoPrice = CDec(.Field("@BrutoUnitPrice")) * (1 + CDec(DocData.Field("PriceCut")) / 100)

                                totalCostS = DocData.Field("PriceCut")

                                ' When the article and the company or partner have price
                                ' categories and a related price list is loaded, GRPriceCatRel
                                ' supplies a further cut. The company's category is tried first,
                                ' then the partner's when the partner is a different company. The
                                ' cut compounds: 45 with a further -5 gives 42.75.
                                If CInt(.Field("GRArticle.IDGRArticlePriceCat")) <> 0 Then 'article

                                    If CInt(DocData.Field("GRCompany.IDGRCompanyPriceCat" & _priceListSuffix)) <> 0 OrElse CInt(DocData.Field("Partner.IDGRCompanyPriceCat" & _priceListSuffix)) <> 0 Then

                                        If Not (_GRPriceListRel Is Nothing) Then

                                            If Not _GRPriceListRel.EOF Then

                                                pSalesPriceCat = SAFServer.InitObject("SELECT A.PriceCut AS PriceCut, A.MinMarkup" & _
                                                                                    " FROM GRPriceCatRel A" & _
                                                                                    " WHERE A.IDGRArticlePriceCat = " & CInt(.Field("GRArticle.IDGRArticlePriceCat")) & _
                                                                                    " AND A.IDGRCompanyPriceCat = " & CInt(DocData.Field("GRCompany.IDGRCompanyPriceCat" & _priceListSuffix)) & _
                                                                                    " AND A.IDGRPriceList = " & CInt(_GRPriceListRel.Field("IDGRPriceList")))

                                                If pSalesPriceCat.EOF Then

                                                    If CInt(DocData.Field("IDPartner")) <> CInt(DocData.Field("IDGRCompany")) AndAlso CInt(DocData.Field("Partner.IDGRCompanyPriceCat" & _priceListSuffix)) <> 0 Then

                                                        pSalesPriceCat = SAFServer.InitObject("SELECT A.PriceCut AS PriceCut, A.MinMarkup" & _
                                                                                        " FROM GRPriceCatRel A" & _
                                                                                        " WHERE A.IDGRArticlePriceCat = " & CInt(.Field("GRArticle.IDGRArticlePriceCat")) & _
                                                                                        " AND A.IDGRCompanyPriceCat = " & CInt(DocData.Field("Partner.IDGRCompanyPriceCat" & _priceListSuffix)) & _
                                                                                        " AND A.IDGRPriceList = " & CInt(_GRPriceListRel.Field("IDGRPriceList")))

                                                    End If

                                                End If

                                                If Not pSalesPriceCat.EOF Then

                                                    oPrice = oPrice * (1 + CDec(pSalesPriceCat.Field("PriceCut")) / 100)
                                                    oBrutoPrice = oBrutoPrice * (1 + CDec(pSalesPriceCat.Field("PriceCut")) / 100)
                                                    catPriceCut = pSalesPriceCat.Field("PriceCut")

                                                    costCount = SAFServFunctions.CountCost(_SAFConnect, .Field(_articleIDName), .Field(rowStoreIDName), .Field("ID"), False, .Field("ArticleType"))

                                                    ' When the category sets MinMarkup, the child's
                                                    ' current Amount per unit is checked against cost
                                                    ' plus that markup. Cost 10, MinMarkup 20 and
                                                    ' quantity 3 give a minimum of 12 per unit, shown as
                                                    ' 36.00.
                                                    If CDec(pSalesPriceCat.Field("MinMarkup")) > 0 AndAlso costCount > 0 AndAlso CDec(.Field("Quantity")) <> 0 Then

                                                        If (CDec(.Field("Amount")) / CDec(.Field("Quantity"))) < (costCount + CDec(pSalesPriceCat.Field("MinMarkup")) / 100 * costCount) Then

                                                            Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_ComplRowsLowAdaos, .Field("GRArticle.Code"), Format((costCount + CDec(pSalesPriceCat.Field("MinMarkup")) / 100 * costCount) * CDec(.Field("Quantity")), ".00")), SAFMsgBoxStyle.vbCritical)

                                                        End If

                                                    End If

                                                End If

                                            End If

                                        End If

                                    End If

                                End If

                                .Field(_priceField) = CRound(oPrice, GetUnitPriceAccuracy())

                                ' With rounded prices the totals use the rounded unit price.
                                ' Totals are unit price times BaseQuantity, rounded to 2 places.
                                If _isRoundedPrice Then
                                    oPrice = .Field(_priceField)
                                    oBrutoPrice = CRound(oBrutoPrice, GetUnitPriceAccuracy())
                                End If

                                totPriceList = CRound(oPrice * CDec(.Field("BaseQuantity")), 2)
                                totSalesPrice = CRound(oBrutoPrice * CDec(.Field("BaseQuantity")), 2)

                            Else

                                ' Without the cuts the price is the plain unit price, as on any row.
                                oPrice = CDec(.Field(_unitPriceField))

                                ' Without the cuts, totals come from the price list prices when
                                ' the header has a price list. Otherwise they come from the
                                ' component Amount, read as gross or net per
                                ' hasAmountInAlternative; a net 10 at 21% tax gives a gross 12.1.
                                If CInt(DocData.Field(_priceListField)) <> 0 Then
                                    totPriceList = CDec(.Field("BaseQuantity")) * CDec(.Field(_unitPriceField))
                                    totSalesPrice = CDec(.Field("BaseQuantity")) * CDec(.Field("@BrutoUnitPrice"))

                                Else

                                    If hasAmountInAlternative Then

                                        totPriceList = CDec(.Field("BaseQuantity")) * (CDec(ArticleCompletionRows.Field("Amount")) / (1 + CDec(_rowOB.Field("GRTax.TaxPercent")) / 100))
                                        totSalesPrice = CDec(.Field("BaseQuantity")) * CDec(ArticleCompletionRows.Field("Amount"))

                                    Else

                                        totPriceList = CDec(.Field("BaseQuantity")) * CDec(ArticleCompletionRows.Field("Amount"))
                                        totSalesPrice = CDec(.Field("BaseQuantity")) * (CDec(ArticleCompletionRows.Field("Amount")) * (1 + CDec(_rowOB.Field("GRTax.TaxPercent")) / 100))

                                    End If

                                End If

                            End If

                            .Field(_priceField) = CRound(oPrice, GetUnitPriceAccuracy())

                        Else

                            ' Other types split the parent Amount. With components totalling zero,
                            ' each child takes the even share; otherwise it takes its component
                            ' Amount times the factor, and gross is net times (1 + tax%).
                            If costPriceRef = 0 Then

                                totPriceList = amount
                                totSalesPrice = amount * (1 + CDec(_rowOB.Field("GRTax.TaxPercent")) / 100)

                            Else

                                If hasAmountInAlternative Then

                                    totPriceList = amount * (CDec(ArticleCompletionRows.Field("Amount")) / (1 + CDec(_rowOB.Field("GRTax.TaxPercent")) / 100))
                                    totSalesPrice = amount * CDec(ArticleCompletionRows.Field("Amount"))

                                Else

                                    totPriceList = amount * CDec(ArticleCompletionRows.Field("Amount"))
                                    totSalesPrice = amount * (CDec(ArticleCompletionRows.Field("Amount")) * (1 + CDec(_rowOB.Field("GRTax.TaxPercent")) / 100))

                                End If

                            End If

                            ' Unit price is the total over BaseQuantity, or the total itself when
                            ' BaseQuantity is 0.
                            If CDec(.Field("BaseQuantity")) = 0 Then
                                .Field(_priceField) = totPriceList
                            Else
                                .Field(_priceField) = CRound(totPriceList / CDec(.Field("BaseQuantity")), GetUnitPriceAccuracy())
                            End If

                        End If

                        'price components
                        totPriceList = CRound(totPriceList, 2)
                        ' Totals are rounded to cents before being summed, so the sums compared
                        ' with the parent match the stored child amounts.
                        totSalesPrice = CRound(totSalesPrice, 2)
                        totalAmountS = totalAmountS + totPriceList
                        totalQuantityPrice = totalQuantityPrice + totSalesPrice

                        .Field("Amount") = totPriceList
                        .Field(_grossAmountField) = totSalesPrice

                        ' Compounds the header cut, the category cut and, for D,
                        ' _quantityDiscountPercent: -10 and -5 give 0.9 × 0.95 = 0.855, stored as
                        ' -14.5. Both cuts are reset for every child and are set only on the
                        ' discounted D path.
                        .Field(_discountPercentField) = ((1 + totalCostS / 100) * (1 + catPriceCut / 100) * (If(costName = "D", (1 + (_quantityDiscountPercent / 100)), 1)) * 100) - 100

                        ' Sums unit price times component per-unit quantity; for D this becomes
                        ' the parent's unit price at the end.
                        totalCostCount = totalCostCount + CDec(.Field(_unitPriceField)) * CDec(ArticleCompletionRows.Field("BaseQuantity"))

                        ' For P, A and R under a parent not of type P, cost is BaseQuantity times
                        ' the component Amount, which on this path is the CountCost unit cost. The
                        ' reference cost divides by _refRate and is skipped when the rate is 0.
                        ' Otherwise, when costs are filled, GetCost is read at the sender store on
                        ' movements (except R) or at the row store.
                        If (costName = "P" OrElse costName = "A" OrElse costName = "R") AndAlso CStr(_rowOB.Field("ArticleType")) <> "P" Then

                            .Field(_costFieldName) = CRound(CDec(.Field("BaseQuantity")) * CDec(ArticleCompletionRows.Field("Amount")), 2)

                            costPrice = costPrice + CDec(.Field(_costFieldName))

                            If _refRate = 0 Then
                                refCostCount = refCostCount + 0
                            Else
                                .Field(_costFieldName & "Ref") = CRound(CDec(.Field(_costFieldName)) / _refRate, 2)
                                refCostCount = refCostCount + CRound(CDec(.Field(_costFieldName)) / _refRate, 2)
                            End If

                        Else

                            If _fillCost Then

                                .Field(_costFieldName) = GetCost(Doc.CachedRows(_rowName, "Next"), .Field(If(_isDDMovement AndAlso costName <> "R", "IDSenderStore", _storeIDName)), True, costCountRef)
                                .Field(_costFieldName & "Ref") = costCountRef

                                costPrice = costPrice + CDec(.Field(_costFieldName))
                                refCostCount = refCostCount + costCountRef

                            End If

                        End If

                        If _useIntrastat Then

                            .Field("Country") = _rowOB.Field("Country")
                            .Field("NetMass") = CDec(.Field("BaseQuantity")) * CDec(.Field("GRArticle.NetMass"))
                            .Field("CNQuantity") = CDec(.Field("BaseQuantity")) * GetUnitRelation(.Field("GRArticle.IDGRUnit"), .Field("GRArticle.DRIntrCNCode.IDGRUnit"))
                            .Field("StatAmount") = .Field("Amount")

                        End If

                        .Update()

                        ArticleCompletionRows.NextRec()

                    End While

                    Doc.StatusMsg("")

                Else

                    ' Update path: each non-null child is rescaled in place. Quantity is
                    ' multiplied by amountCoef, and P, A and R costs by exchangeRate when neither
                    ' the child nor the parent is type P. Amount becomes the even share or the old
                    ' Amount times coCount; gross and unit price follow from it.
                    .FirstRec()

                    While Not .EOF

                        If Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrNull)) Then

                            If costName <> "D" Then

                                .Field("IDGRTax") = _rowOB.Field("IDGRTax")

                            End If

                            .Field("@IDGRPriceList") = DocData.Field(_priceListField)

                            If _roundingQuantity = -1 Then
                                .Field("Quantity") = CDec(.Field("Quantity")) * amountCoef
                            Else
                                .Field("Quantity") = CDec(SAFServFunctions.Round(CDec(.Field("Quantity")) * amountCoef, CShort(_roundingQuantity)))
                            End If

                            'unit relation

                            defUnit = GetUnitRelation(.Field("IDGRUnit"), .Field(_defaultUnit))

                            .Field("BaseQuantity") = CDec(.Field("Quantity")) * defUnit

                            If _fillCost Then

                                If costName = "P" OrElse costName = "A" OrElse costName = "R" Then

                                    If CStr(.Field("ArticleType")) <> "P" AndAlso CStr(_rowOB.Field("ArticleType")) <> "P" Then

                                        .Field(_costFieldName) = CRound(CDec(.Field(_costFieldName)) * exchangeRate, 2)

                                        If _refRate = 0 Then
                                            .Field(_costFieldName & "Ref") = 0
                                        Else
                                            .Field(_costFieldName & "Ref") = CRound(CDec(.Field(_costFieldName)) / _refRate, 2)
                                        End If

                                    End If

                                End If

                            End If

                            If _fillCost Then

                                costPrice = costPrice + CDec(.Field(_costFieldName))
                                refCostCount = refCostCount + CDec(.Field(_costFieldName & "Ref"))

                            End If

                            ' @CompQuantity is refreshed when the child's article is found in the
                            ' component list. The totalCostCount line reads ArtRowsCount at its
                            ' current record, which is the matched one when Find succeeded.
                            If ArtRowsCount.Find("IDGRArticle=" & CInt(.Field(_articleIDName))) Then .Field("@CompQuantity") = quantity * CDec(ArtRowsCount.Field("BaseQuantity"))

                            If costPriceRef = 0 Then
                                .Field("Amount") = CRound(amount, 2)
                            Else
                                .Field("Amount") = CRound(CDec(.Field("Amount")) * coCount, 2)
                            End If

                            .Field(_grossAmountField) = CDec(.Field("Amount")) * (1 + CDec(_rowOB.Field("GRTax.TaxPercent")) / 100)

                            If CDec(.Field("BaseQuantity")) = 0 Then .Field(_priceField) = .Field("Amount") Else .Field(_priceField) = CRound(CDec(.Field("Amount")) / CDec(.Field("BaseQuantity")), GetUnitPriceAccuracy())

                            If _useIntrastat Then

                                .Field("NetMass") = CDec(.Field("BaseQuantity")) * CDec(.Field("GRArticle.NetMass"))
                                .Field("CNQuantity") = CDec(.Field("BaseQuantity")) * GetUnitRelation(.Field("GRArticle.IDGRUnit"), .Field("GRArticle.DRIntrCNCode.IDGRUnit"))
                                .Field("StatAmount") = .Field("Amount")

                            End If

                            totalAmountS = totalAmountS + CDec(.Field("Amount"))
                            totalQuantityPrice = totalQuantityPrice + CDec(.Field(_grossAmountField))
                            totalCostCount = totalCostCount + CDec(.Field(_unitPriceField)) * CDec(ArtRowsCount.Field("BaseQuantity"))

                            .Field("@CompType") = costName
                            .Field("@IDDoc") = DocData.Field("ID")

                            .Update()

                        End If

                        .NextRec()

                    End While

                    ' The loop leaves the cursor at EOF. Stepping back to the last non-null child
                    ' puts it on the row that absorbs the rounding remainder below.
                    While Not .BOF

                        .PrevRec()

                        If Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrNull)) Then Exit While

                    End While

                End If

                ' D sets the parent from the child totals, with gross rounded to a whole number. R
                ' only fills a zero parent Amount with the cost total.
                If costName = "D" Then

                    _rowOB.Field("Amount") = CRound(totalAmountS, 2)
                    _rowOB.Field(_grossAmountField) = CRound(totalQuantityPrice, 0)
                    _rowOB.Field(_unitPriceField) = CRound(totalCostCount, 2)

                ElseIf costName = "R" Then

                    If CDec(_rowOB.Field("Amount")) = 0 Then

                        _rowOB.Field("Amount") = costPrice

                    End If

                Else

                    ' Other types push any difference between the parent and the child totals onto
                    ' the child at the cursor: a parent of 100 over three children of 33.33 adds
                    ' 0.01 to that child.
                    If totalAmountS <> CDec(_rowOB.Field("Amount")) Then

                        .Field("Amount") = CRound(CDec(.Field("Amount")) + CDec(_rowOB.Field("Amount")) - totalAmountS, 2)
                        .Field(_grossAmountField) = CRound(CDec(.Field(_grossAmountField)) + CDec(_rowOB.Field(_grossAmountField)) - totalQuantityPrice, 2)

                        If _useIntrastat Then

                            .Field("StatAmount") = .Field("Amount")

                        End If

                    End If

                    ' The cost remainder also lands on the current child when the parent has a
                    ' nonzero cost that differs. A parent with zero cost instead takes the
                    ' children's total. Neither happens when costs live in Amount or the parent is
                    ' type P.
                    If _fillCost AndAlso _costFieldName <> "Amount" Then

                        If costPrice <> CDec(_rowOB.Field(_costFieldName)) AndAlso CDec(_rowOB.Field(_costFieldName)) <> 0 AndAlso CStr(_rowOB.Field("ArticleType")) <> "P" Then

                            .Field(_costFieldName) = CRound(CDec(.Field(_costFieldName)) + CDec(_rowOB.Field(_costFieldName)) - costPrice, 2)
                            .Field(_costFieldName & "Ref") = CRound(CDec(.Field(_costFieldName & "Ref")) + CDec(_rowOB.Field(_costFieldName & "Ref")) - refCostCount, 2)

                        ElseIf CDec(_rowOB.Field(_costFieldName)) = 0 AndAlso CStr(_rowOB.Field("ArticleType")) <> "P" Then

                            _rowOB.Field(_costFieldName) = costPrice
                            _rowOB.Field(_costFieldName & "Ref") = refCostCount

                        End If

                    End If

                End If

                ' The current child's unit price is recomputed because its Amount may have just
                ' changed.
                If CDec(.Field("BaseQuantity")) = 0 Then
                    .Field(_priceField) = .Field("Amount")
                Else
                    .Field(_priceField) = CRound(CDec(.Field("Amount")) / CDec(.Field("BaseQuantity")), GetUnitPriceAccuracy())
                End If

                If _useIntrastat Then _rowOB.Field("StatAmount") = _rowOB.Field("Amount")

                ' A type P parent on a DDProduction document with zero cost gets its cost from
                ' GetProductionCost at its store, and the reference cost is derived through
                ' _refRate.
                If _fillCost Then

                    If CStr(_rowOB.Field("ArticleType")) = "P" Then

                        If _docName = "DDProduction" Then

                            If CDec(_rowOB.Field(_costFieldName)) = 0 Then

                                _rowOB.Field(_costFieldName) = GetProductionCost(_rowOB, _rowOB.Field(_storeIDName))

                                If _refRate = 0 Then
                                    _rowOB.Field(_costFieldName & "Ref") = 0
                                Else
                                    _rowOB.Field(_costFieldName & "Ref") = CRound(CDec(_rowOB.Field(_costFieldName)) / _refRate, 2)
                                End If

                            End If

                        End If

                    End If

                End If

                ' The cursor returns to the first child, and both flags ask the caller to requery
                ' and refresh.
                .FirstRec()

                _needRowRequery = True
                _needRefreshRow = True

            End With

        ElseIf _useCompletionFill Then

            ' Refresh without rebuilding: each child's @CompQuantity is recomputed from the parent
            ' base quantity and the component list. Reservation, booked balance and parameters are
            ' refilled; quantities, amounts and costs are left untouched.
            costName = _rowOB.Field(_compTypeName)

            ArtRowsCount = GetArtCompletionRow(_rowOB.Field(_articleIDName))

            With Doc.CachedRows(_rowName, "Next")

                .FirstRec()

                While Not .EOF

                    If ArtRowsCount.Find("IDGRArticle=" & CInt(.Field(_articleIDName))) Then

                        If _roundingQuantity = -1 Then
                            .Field("@CompQuantity") = CDec(_rowOB.Field("BaseQuantity")) * CDec(ArtRowsCount.Field("BaseQuantity"))
                        Else
                            .Field("@CompQuantity") = CDec(SAFServFunctions.Round(CDec(_rowOB.Field("BaseQuantity")) * CDec(ArtRowsCount.Field("BaseQuantity")), CShort(_roundingQuantity)))
                        End If

                    End If

                    If _findStockRes Then
                        If _isDDMovement Then
                            FillStockRes(Doc.CachedRows(_rowName, "Next"), .Field("IDSenderStore"), True)
                        Else
                            FillStockRes(Doc.CachedRows(_rowName, "Next"), .Field(_storeIDName), True)
                        End If
                    End If

                    FillBookedBalance(Doc.CachedRows(_rowName, "Next"))
                    .Field("@IDGRPriceList") = DocData.Field(_priceListField)
                    .Field("@CompType") = costName
                    .Field("@IDDoc") = DocData.Field("ID")

                    .NextRec()

                End While

            End With

            With _rowOB

                ' The parent's parameters are set as in the full fill, but no store field on the
                ' row is cleared here.
                Select Case costName

                    Case "C", "D"

                        If _isDDMovement Then

                            .Field("@IDReceiverStore") = DocData.Field("IDDRStore")
                            .Field("@IDSenderStore") = DocData.Field("IDSenderStore")

                        End If

                        DRStoreID = DocData.Field("IDDRStore")
                        rowStoreIDName = _storeIDName

                    Case "A", "P"

                        If _isDDMovement Then

                            DRStoreID = DocData.Field("IDSenderStore")
                            rowStoreIDName = "IDSenderStore"

                        End If

                    Case "R"

                        If _isDDMovement Then

                            DRStoreID = DocData.Field("IDDRStore")
                            rowStoreIDName = _storeIDName

                        End If

                End Select

                .Field("@IDDRStore") = DRStoreID
                .Field("@IDDRStoreName") = rowStoreIDName
                .Field("@IDGRPriceList") = DocData.Field(_priceListField)
                .Field("@DocType") = _docType

            End With

        ElseIf Len(_rowOB.Field(_compTypeName)) = 0 Then

            ' Completion is not in use and the row has no type.
            FillCompletionRows = False

        End If

Finish:

        ' Runs on every exit, including early jumps and errors, and pairs the FuncIn at the start.
        FuncOut("FillCompletionRows")

    End Function

End Class
