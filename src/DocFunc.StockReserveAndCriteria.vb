' Sets up the current cell of a document editor: one handler recomputes row prices, one
' recalculates how much of a stock reservation a row may still take, and the rest set the cell's
' link filter or item list so lookups are narrowed by document type, company, partner, price list
' date, article category or open reservations. CrDRStockReserve fills _resOB with the reservations
' open for the row's article and store, and VDRStockReserve reads that set later, so it changes
' quantities only after the criteria method has run. Each handler wraps its work in
' FuncIn/FuncOut, jumps to its exit label on any error, and returns True. Option Compare Text
' makes every string "=" and Like test here case-insensitive.
Option Compare Text

Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFParser

Partial Public Class DocFunc

    ''' <summary>
    ''' Works only when the row set has rows. With pAsk the user option "AskCompany" can force the
    ''' answer, and otherwise a Yes/No box asks. Without pAsk the earlier decision kept in
    ''' _needPriceRecompute is reused, so a call with pAsk normally comes first.
    ''' </summary>
    Public Function VPriceCutAsk(Optional ByVal pAsk As Boolean = True) As Boolean

FuncIn("VPriceCut")

On Error GoTo L0

        If _rowOB.Count > 0 Then

            Dim vbRet As Boolean

            If pAsk Then
                Dim sCred As String
                sCred = Trim(_SAFConnect.GetUserOption(_userID, _docType, "AskCompany"))
                If sCred = "AlwaysYes" Then
                    vbRet = True
                ElseIf sCred = "AlwaysNo" Then
                    vbRet = False
                Else
                    vbRet = (Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_ComputeRowAmounts), SAFMsgBoxStyle.vbYesNo) = SAFMsgBoxResult.vbYes)
                End If
            Else
                vbRet = _needPriceRecompute
            End If

            ' Yes is remembered and recomputes both unit prices and amounts. No is also remembered
            ' but adjusts only unit prices, leaving amounts as they are. Discounts are adjusted
            ' and the row browser refreshed in both cases.
            If vbRet Then
                _needPriceRecompute = True
                AdjustUnitPrices(True)
                AdjustAmounts(True)
            Else
                _needPriceRecompute = False
                AdjustUnitPrices(False)
            End If
            AdjustDiscounts()
            Doc.RefreshBrowser(_rowName & ".@")

        End If

L0:

FuncOut("VPriceCut")

        Return True

    End Function

    ''' <summary>
    ''' Works out how much of the current row's stock reservation is still free once every row
    ''' drawing on the same reservation is counted, and for quantity type "S" writes that amount
    ''' into the row's own quantities.
    ''' </summary>
    Public Function VDRStockReserve() As Boolean

        Dim stockResCellExpr As String = ""

FuncIn("VDRStockReserve")

On Error GoTo L0

        If Not (doc.Cell Is Nothing) Then
            stockResCellExpr = doc.Cell.xExpr
        End If

        Dim QuantityType As String
        Dim VerticalRow As Boolean
        Dim StockRS As ISAFObject
        Dim IDStockReserve As String

        ' When the edited column is one of the @DRStockReserve columns or the relation flag is
        ' set, the reservation rows are the cached DRStockReserveRel rows of the current row.
        ' Otherwise DocData itself holds them, and the article is read two parents up.
        If stockResCellExpr Like "@DRStockReserve*" OrElse _useDRStockReserveRel Then
            StockRS = doc.CachedRows(_rowName, "DRStockReserveRel")
            IDStockReserve = "IDDRStockReserve"
            QuantityType = _rowOB.Field("GRArticle.QuantityType")
            If QuantityType = "S" Then VerticalRow = True
        Else
            StockRS = DocData
            IDStockReserve = "IDDRStockReserve"
            QuantityType = DocData.Parent.Parent.Field("GRArticle.QuantityType")
            If QuantityType = "S" Then VerticalRow = True
        End If

        If _resOB IsNot Nothing Then
            Dim sr As ISAFObject

            sr = _resOB
            ' Positions _resOB on the row's reservation. If that reservation is not in the set,
            ' nothing is recalculated, but the row is still flagged for refresh.
            If sr.Find("ID=" & StockRS.Field(IDStockReserve)) Then
                Dim idsr As Integer
                Dim origBM As Object
                Dim otherQ As Decimal
                Dim otherAltQ As Decimal
                ' Sums the quantities of all rows that share the reservation ID. For the current
                ' row, found by bookmark, @OrigQ is used instead of the edited Quantity so the
                ' user's own edit does not count against itself. The bookmark is restored
                ' afterwards so the writes below land on the current row.
                With StockRS
                    idsr = .Field(IDStockReserve)
                    origBM = .Bookmark
                    .FirstRec()
                    Do While Not .EOF
                        If CInt(.Field(IDStockReserve)) = idsr Then
                            If CDec(.Bookmark) = CDec(origBM) Then
                                otherQ += CDec(.Field("@OrigQ"))
                                otherAltQ += CDec(.Field("@AltOrigQ"))
                            Else
                                otherQ += CDec(.Field("Quantity"))
                                otherAltQ += CDec(.Field("AltQuantity"))
                            End If
                        End If
                        .NextRec()
                    Loop
                    .Bookmark = origBM
                End With
                ' Example: ResQ 10, current row @OrigQ 2, another row Quantity 3 gives otherQ 5
                ' and @StockReserveQ 5. A type "S" row then gets Quantity 10 - 5 + 2 = 7.
                StockRS.Field("@StockReserveQ") = CDec(sr.Field("ResQ")) - otherQ
                StockRS.Field("@AltStockReserveQ") = CDec(sr.Field("ResAltQ")) - otherAltQ
                If VerticalRow Then
                    StockRS.Field("Quantity") = CDec(sr.Field("ResQ")) - otherQ + CDec(StockRS.Field("@OrigQ"))
                    StockRS.Field("AltQuantity") = CDec(sr.Field("ResAltQ")) - otherAltQ + CDec(StockRS.Field("@AltOrigQ"))
                End If
            End If
            _needRefreshRow = True
        End If

L0:

FuncOut("VDRStockReserve")

        Return True

    End Function

    ''' <summary>
    ''' Builds the list of reservations open for the row's article and store and turns it into an ID
    ''' filter on the cell. The Static locals keep the last article, store, row and filter between
    ''' calls so an unchanged row can reuse the filter without a query.
    ''' </summary>
    Public Function CrDRStockReserve() As Boolean

        Static sResFilterD As String = ""

        Static sIDStore As Integer
        Static sIDDStore As Integer

        Dim docRow As ISAFObject
        Dim vbRet As Boolean

FuncIn("CrDRStockReserve")

On Error GoTo L3

        vbRet = True

        ' Picks the source row by the same rule as VDRStockReserve: _rowOB for the @DRStockReserve
        ' columns or the relation flag, otherwise the record two parents above DocData.
        If Doc.Cell Is Nothing Then
            docRow = DocData.Parent.Parent
        Else
            If Doc.Cell.xExpr Like "@DRStockReserve*" OrElse _useDRStockReserveRel Then
                docRow = _rowOB
            Else
                docRow = DocData.Parent.Parent
            End If
        End If

        With docRow
            ' Reuse is considered only when article, store and row ID all match the previous call.
            If CInt(.Field(_articleIDName)) = _resArticle AndAlso CInt(.Field(_storeIDName)) = sIDStore AndAlso CInt(.Field("ID")) = sIDDStore Then

                ' With NoDRStockReserveFilter set, the filter is widened to every reservation of
                ' the article. sIDDStore is zeroed so the next call cannot match, and the query
                ' below is skipped.
                If Doc.Values("NoDRStockReserveFilter") Then
                    '  With stock reserve "change" link filter to force SAF to re-evaluate the filter expression
                    sIDDStore = 0 '  Lets trick SAF
                    Doc.Cell.LinkFilter = "IDGRArticle = " & _resArticle
                    Doc.Cell.needRefresh = True
                    GoTo L3
                Else '  no change yet; just check those cases where register row can
                    ' have several items (moves, productions...)
                        '  If there is change in delivery register then linkfilter will is
                        '  re-evaluated (condition later in this function). 
                        ' This check is just for user-changes in stock resevation register
                        If Not _resOB Is Nothing Then
                            ' Reapplies the previous filter through L1 when the safAttrEOF
                            ' attribute of DocData equals the number of rows cached in _resOB.
                            If sIDDStore <> 0 And CInt(DocData.Attributes(ISAFObjectAttributeEnum.safAttrEOF)) = _resOB.Count Then   '  nothing is changed in delivery register rows
                                GoTo L1
                            End If
                        End If
                End If

            End If
            ' Records the new keys, so the next call with the same article, store and row can take
            ' the reuse path.
            Doc.Values("NoDRStockReserveFilter") = False
            _resArticle = .Field(_articleIDName)
            sIDDStore = .Field("ID")
            sIDStore = .Field(_storeIDName)
            ' Production documents look up the reservation in the receiver store and movements in
            ' the sender store.
            If Not .Parent Is Nothing AndAlso Not (.Parent.Parent Is Nothing) Then
                If .Parent.Parent.SAFType = "DDProduction" Then
                    sIDStore = .Field("IDReceiverStore")
                ElseIf .Parent.Parent.SAFType = "DDMovement" Then
                    sIDStore = .Field("IDSenderStore")
                End If
            End If
            ' A zero store only shows a status message; the query still runs with store 0.
            If sIDStore = 0 Then Doc.StatusMsg(UIStrings.SStr(UIStrings.safStrings.str_LotWarehouseNeeded))
            ' For type "S" the reservation's full Quantity/AltQuantity is returned from
            ' DRStockReserve. Otherwise ResQ is the balance Quantity + RQuantity (+ PQuantity when
            ' pre-reservations are on) less what DRStockReserveRel already links to this row. In
            ' every case only reservations with a non-zero balance are listed. NOLOCK reads
            ' without waiting on locks.
            If .Field("GRArticle.QuantityType") = "S" Then
                _resOB = SAFServer.InitObject("SELECT DISTINCT B.ID, " & _
                                  "B.Quantity AS ResQ, " & _
                                  "B.AltQuantity AS ResAltQ " & _
                                  "FROM DCurDRStockReserve A WITH (NOLOCK) INNER JOIN DRStockReserve B WITH (NOLOCK) " & _
                                  "ON A.IDDRStockReserve = B.ID " & _
                                  "WHERE A.IDGRArticle = " & _resArticle & " AND A.IDDRStore = " & _
                                  sIDStore & " AND ((A.Quantity + A.RQuantity" & If(_stockResPreReservations, " + A.PQuantity", "") & ") - (SELECT IsNull(Sum(" & _
                                  If(_storeIDName = "IDReceiverStore", "", "-") & _
                                      "X.Quantity), 0) FROM DRStockReserveRel X " & _
                                      "WHERE X.IDDRStockReserve = A.IDDRStockReserve AND X.IDDDStoreDRow = " & sIDDStore & "))" & " <> 0")
            Else
                ' The link sum is negated unless the store field is IDReceiverStore. Example:
                ' balance 10, linked 4 gives 10 - 4 = 6 for a receiver store, otherwise 10 - (-4)
                ' = 14.
                _resOB = SAFServer.InitObject("SELECT DISTINCT " & _
                                  "A.IDDRStockReserve AS ID, " & _
                                  "((A.Quantity + A.RQuantity" & If(_stockResPreReservations, " + A.PQuantity", "") & ") - (SELECT IsNull(Sum(" & _
                                      If(_storeIDName = "IDReceiverStore", "", "-") & _
                                      "X.Quantity), 0) FROM DRStockReserveRel X " & _
                                      "WHERE X.IDDRStockReserve = A.IDDRStockReserve AND X.IDDDStoreDRow = " & sIDDStore & ")) AS ResQ, " & _
                                  "(A.AltQuantity - (SELECT IsNull(Sum(" & _
                                        If(_storeIDName = "IDReceiverStore", "", "-") & _
                                      "X.AltQuantity), 0) FROM DRStockReserveRel X " & _
                                      "WHERE X.IDDRStockReserve = A.IDDRStockReserve AND X.IDDDStoreDRow = " & sIDDStore & ")) AS ResAltQ " & _
                                  "FROM DCurDRStockReserve A WITH (NOLOCK) " & _
                                  "WHERE A.IDGRArticle = " & _resArticle & " AND A.IDDRStore = " & _
                                  sIDStore & " AND ((A.Quantity + A.RQuantity" & If(_stockResPreReservations, " + A.PQuantity", "") & ") - (SELECT IsNull(Sum(" & _
                                  If(_storeIDName = "IDReceiverStore", "", "-") & _
                                  "X.Quantity), 0) FROM DRStockReserveRel X " & _
                                  "WHERE X.IDDRStockReserve = A.IDDRStockReserve AND X.IDDDStoreDRow = " & sIDDStore & "))" & " <> 0")
            End If
        End With

        ' An empty result gives "1 = 0", which matches nothing. Otherwise the IDs are joined and
        ' the trailing comma cut, so IDs 3 and 7 give "ID In (3,7)".
        With _resOB
            If .EOF Then
                sResFilterD = "1 = 0"
            Else
                sResFilterD = "ID In ("
                .FirstRec()
                Do While Not .EOF
                    sResFilterD = sResFilterD & .Field("ID") & ","
                    .NextRec()
                Loop
                sResFilterD = Left(sResFilterD, Len(sResFilterD) - 1) & ")"
            End If
        End With
L1:
        ' Reached both after a fresh query and from the reuse path, so the cell always gets the
        ' stored filter and a refresh.
        Doc.Cell.linkFilter = sResFilterD
        Doc.Cell.needRefresh = True

L3:

FuncOut("CrDRStockReserve")

        Return vbRet

    End Function

    ''' <summary>
    ''' Consignment, expense and movement documents may also pick series of DRStoreOut. Every other
    ''' type sees only series of its own type.
    ''' </summary>
    Public Function CrDocSeries() As Boolean

FuncIn("CrDocSeries")

On Error GoTo L3

        Select Case _docType
            Case "SDConsignmD", "SDExpenseD", "DDMovement"
                doc.Cell.linkFilter = "DocType In ('DRStoreOut', '" & _docType & "')"
            Case Else
                doc.Cell.linkFilter = "DocType = '" & _docType & "'"
        End Select

L3:

FuncOut("CrDocSeries")

        Return True

    End Function

    ''' <summary>
    ''' Limits the lookup to records whose SAFType is the current document type.
    ''' </summary>
    Public Function CrDocType() As Boolean

FuncIn("CrDocType")

On Error GoTo L0

        doc.Cell.linkFilter = "SAFType = '" & _docType & "'"

L0:

FuncOut("CrDocType")

        Return True

    End Function

    ''' <summary>
    ''' On the company column itself, the filter follows the register filter type by Active status,
    ''' and a value with no Case leaves the filter unchanged. On dependent columns, entries are
    ''' limited to the chosen company, or unfiltered when none is chosen.
    ''' </summary>
    Public Function CrGRCompany() As Boolean

        Dim sAddWhere As String = ""

FuncIn("CrGRCompany")

On Error GoTo L0

        With DocData
            If doc.Cell.xExpr = "IDGRCompany" Then
                Select Case _registerFilterType
                    Case RegisterFilterEnum.SHOW_ALL
                        doc.Cell.linkFilter = ""
                    Case RegisterFilterEnum.SHOW_IN
                        doc.Cell.linkFilter = "Active IN ('', 'V')"
                    Case RegisterFilterEnum.SHOW_OUT
                        doc.Cell.linkFilter = "Active IN ('', 'C')"
                    Case RegisterFilterEnum.SHOW_ACTIVE
                        doc.Cell.linkFilter = "Active IN ('', 'V', 'C')"
                End Select
            Else
                If CInt(.Field("IDGRCompany")) <> 0 Then
                    If doc.Cell.xExpr = "IDGRCompContPerson" Then
                        Dim vRows As ISAFObject
                        ' The TOP 1 query is only an existence test. Contact persons are limited
                        ' to ShowInReport ones only when at least one exists, and otherwise all of
                        ' the company's contacts stay visible.
                        vRows = SAFServer.InitObject("SELECT TOP 1 ID FROM GRCompContPerson WHERE ShowInReport <> 0 AND IDGRCompany = " & CInt(.Field("IDGRCompany")), "", "", "", SAFRecordSetType.safSnapshot)
                        If Not vRows.EOF Then sAddWhere = " AND ShowInReport <> 0"
                    End If
                    doc.Cell.linkFilter = "IDGRCompany = " & .Field("IDGRCompany") & sAddWhere
                Else
                    doc.Cell.linkFilter = ""
                End If
            End If
        End With

L0:

FuncOut("CrGRCompany")

        Return True

    End Function

    ''' <summary>
    ''' Same pattern as CrGRCompany for the partner field. Bank accounts are keyed by IDGRCompany,
    ''' so the partner ID is matched against that column.
    ''' </summary>
    Public Function CrPartner() As Boolean

        Dim sAddWhere As String = ""

FuncIn("CrPartner")

On Error GoTo L0

        With DocData
            If doc.Cell.xExpr = "IDPartner" Then
                Select Case _registerFilterType
                    Case RegisterFilterEnum.SHOW_ALL
                        doc.Cell.linkFilter = ""
                    Case RegisterFilterEnum.SHOW_IN
                        doc.Cell.linkFilter = "Active IN ('', 'V')"
                    Case RegisterFilterEnum.SHOW_OUT
                        doc.Cell.linkFilter = "Active IN ('', 'C')"
                    Case RegisterFilterEnum.SHOW_ACTIVE
                        doc.Cell.linkFilter = "Active IN ('', 'V', 'C')"
                End Select
            Else
                If CInt(.Field("IDPartner")) <> 0 Then
                    If doc.Cell.xExpr = "IDPartnerBAcc" Then
                        Dim vRows As ISAFObject
                        vRows = SAFServer.InitObject("SELECT TOP 1 ID FROM GRBankAccount WHERE ShowInReport <> 0 AND IDGRCompany = " & CInt(.Field("IDPartner")), "", "", "", SAFRecordSetType.safSnapshot)
                        If Not vRows.EOF Then sAddWhere = " AND ShowInReport <> 0"
                    End If
                    doc.Cell.linkFilter = "IDGRCompany = " & .Field("IDPartner") & sAddWhere
                Else
                    doc.Cell.linkFilter = ""
                End If
            End If
        End With

L0:

FuncOut("CrPartner")

        Return True

    End Function

    ''' <summary>
    ''' Limits the lookup to records of the document's partner, or clears the filter when no partner
    ''' is set.
    ''' </summary>
    Public Function CrDocPartner() As Boolean

FuncIn("CrDocPartner")

On Error GoTo L0

        With DocData
            If CInt(.Field("IDPartner")) <> 0 Then
                doc.Cell.linkFilter = "IDPartner = " & .Field("IDPartner")
            Else
                doc.Cell.linkFilter = ""
            End If
        End With

L0:

FuncOut("CrDocPartner")

        Return True

    End Function

    ''' <summary>
    ''' Fills the cell's drop-down with the location, delivery and legal addresses of the partner or
    ''' company, plus its extra delivery addresses. UNION drops duplicates, and the list is sorted.
    ''' </summary>
    Public Function CrAddress() As Boolean

FuncIn("CrAddress")

On Error GoTo L0

        Dim sCheck As String
        With DocData
            ' A cell expression containing "Partner", in any case, reads IDPartner; otherwise
            ' IDGRCompany.
            If InStr(Doc.Cell.Expr, "Partner") > 0 Then
                sCheck = "Partner"
            Else
                sCheck = "GRCompany"
            End If

            ' Starts with one unset element, so with no ID or no addresses the drop-down gets a
            ' single empty entry.
            Dim sa(0) As String
            Dim rw As ISAFObject
            Dim cnt As Integer

            If CInt(.Field("ID" & sCheck)) <> 0 Then
                rw = SAFServer.InitObject("SELECT RTrim(LocationAddr) AS Address FROM GRCompany WHERE RTrim(LocationAddr) <> '' AND ID = " & CInt(.Field("ID" & sCheck)) & _
                        " UNION SELECT RTrim(DeliveryAddr) FROM GRCompany WHERE RTrim(DeliveryAddr) <> '' AND ID = " & CInt(.Field("ID" & sCheck)) & _
                        " UNION SELECT RTrim(LegalAddr) FROM GRCompany WHERE RTrim(LegalAddr) <> '' AND ID = " & CInt(.Field("ID" & sCheck)) & _
                        " UNION SELECT RTrim(DeliveryAddr) FROM GRCompDeliveryAddr WHERE RTrim(DeliveryAddr) <> '' AND IDGRCompany = " & CInt(.Field("ID" & sCheck)) & _
                        " ORDER BY 1", "", "", "", SAFRecordSetType.safDynaset)
                If Not rw.EOF Then
                    ' Sized from the row count; cnt fills it in order.
                    ReDim sa(rw.Count - 1)
                    Do While Not rw.EOF
                        sa(cnt) = Trim(rw.Field("Address"))
                        rw.NextRec()
                        cnt = cnt + 1
                    Loop
                End If
            End If

            ' Clone hands Doc its own copy of the array.
            Doc.ItemArray = sa.Clone
        End With

L0:

FuncOut("CrAddress")

        Return True

    End Function

    ''' <summary>
    ''' Shows price lists valid on the document date: begun on or before it, and ending on or after
    ''' it or with EndDate equal to SQLDate(0). A date not after 1/1/1900 clears the filter.
    ''' </summary>
    Public Function CrPriceList() As Boolean

FuncIn("CrPriceList")

On Error GoTo L0

        With DocData
            If CDate(.Field("DocDate")) > #1/1/1900# Then
                doc.Cell.linkFilter = "BeginDate <= " & _
                    SQLDate(.Field("DocDate")) & " AND (EndDate >= " & _
                    SQLDate(.Field("DocDate")) & " OR EndDate=" & _
                    SQLDate(0) & ")"
            Else
                doc.Cell.linkFilter = ""
            End If
        End With

L0:

FuncOut("CrPriceList")

        Return True

    End Function


    ''' <summary>
    ''' Combines the row's article category with the register filter type. Example: category 5 and
    ''' SHOW_IN give "GRArticleCatRel.IDGRArticleCat = 5 AND Active IN ('', 'V')". SHOW_ALL adds
    ''' nothing, and a missing _rowOB leaves the filter untouched.
    ''' </summary>
    Public Function CrArticle() As Boolean

        Dim sAddWhere As String

FuncIn("CrArticle")

On Error GoTo L0

        If Not _rowOB Is Nothing Then
            With _rowOB
                If CInt(.Field("IDGRArticleCat")) <> 0 Then
                    sAddWhere = "GRArticleCatRel.IDGRArticleCat = " & .Field("IDGRArticleCat")
                Else
                    sAddWhere = ""
                End If
                Select Case _registerFilterType
                    Case RegisterFilterEnum.SHOW_IN
                        sAddWhere = sAddWhere & If(sAddWhere = "", "", " AND ") & "Active IN ('', 'V')"
                    Case RegisterFilterEnum.SHOW_OUT
                        sAddWhere = sAddWhere & If(sAddWhere = "", "", " AND ") & "Active IN ('', 'C')"
                    Case RegisterFilterEnum.SHOW_ACTIVE
                        sAddWhere = sAddWhere & If(sAddWhere = "", "", " AND ") & "Active IN ('', 'V', 'C')"
                End Select
                Doc.Cell.LinkFilter = sAddWhere
            End With
        End If

L0:

FuncOut("CrArticle")

        Return True

    End Function

End Class
