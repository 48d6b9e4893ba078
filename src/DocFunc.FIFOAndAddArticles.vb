' Fills stock-reserve links, costs and stock balances for a document's rows, adds articles to a
' document, and opens its penalty records. FillFIFODRStockReserveRel splits one row's quantity
' across free stock reserves for the same article and sender store, oldest reserve first, after
' subtracting what the document's other rows already hold. FillCost walks every row of _rowOB,
' summing component costs for set-type rows and calling GetCost or GetProductionCost for the
' others. AddArtToDocument runs from an article list whose Parent is the target document and adds
' one parent row per chosen article. Option Compare Text makes the string tests below
' case-insensitive, such as the component type cases and the document name check.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Partial Public Class DocFunc

    ''' <summary>
    ''' Re-entrancy guard: set on entry and cleared on every exit, including the path through Err_,
    ''' so a nested call returns True without touching any links.
    ''' </summary>
    Private _isInFillFIFODRStockReserveRel As Boolean

    ''' <summary>
    ''' Returns True when the whole quantity was linked, when the quantity is zero or negative, or
    ''' on a nested call. Returns False when the reserves ran out first, and also after an error,
    ''' because nothing has been assigned to the result at that point.
    ''' </summary>
    Private Function FillFIFODRStockReserveRel(pRowQuantity As Decimal) As Boolean
        If _isInFillFIFODRStockReserveRel Then
            Return True
        End If
        FuncIn("FillFIFODRStockReserveRel")
        _isInFillFIFODRStockReserveRel = True
        On Error GoTo Err_

        Dim lDRStockReserveOB, lDRStockResRelOB As ISAFObject
        Dim lBookMarkArticle As Object
        Dim lOpenQuantity, lCurRowQuantity, lQuantityForRow As Decimal
        Dim lStoreId, lArtId As Integer
        Dim lAllocatedDRStockReserve As Dictionary(Of Integer, Decimal)

        With _rowOB
            ' The scan below moves the cursor over every row, so the bookmark is restored
            ' afterwards. Later field reads and link fetches must refer to the row being filled.
            lBookMarkArticle = .Bookmark
            lAllocatedDRStockReserve = New Dictionary(Of Integer, Decimal)

            lArtId = CInt(.Field("IDGRArticle"))
            lStoreId = CInt(.Field("IDSenderStore"))

            ' Builds lAllocatedDRStockReserve, which maps each reserve ID to the total quantity
            ' linked by the other non-deleted rows with the same article and sender store. For
            ' example, two such rows linking reserve 7 with 3 and 2 give the entry 7 → 5.
            .FirstRec()
            While Not .EOF
                If Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) Then
                    If CDec(lBookMarkArticle) <> CDec(.Bookmark) Then
                        If CInt(.Field("IDGRArticle")) = lArtId Then
                            If CInt(.Field("IDSenderStore")) = lStoreId Then
                                ' The cached link rows are fetched while _rowOB is positioned on
                                ' that other row.
                                lDRStockResRelOB = Doc.CachedRows(_rowName, "DRStockReserveRel")
                                lDRStockResRelOB.FirstRec()
                                While Not lDRStockResRelOB.EOF
                                    If Not CBool(lDRStockResRelOB.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) Then
                                        If Not lAllocatedDRStockReserve.ContainsKey(CInt(lDRStockResRelOB.Field("IDDRStockReserve"))) Then
                                            lAllocatedDRStockReserve.Add(CInt(lDRStockResRelOB.Field("IDDRStockReserve")), CDec(lDRStockResRelOB.Field("Quantity")))
                                        Else
                                            lAllocatedDRStockReserve(CInt(lDRStockResRelOB.Field("IDDRStockReserve"))) = lAllocatedDRStockReserve(CInt(lDRStockResRelOB.Field("IDDRStockReserve"))) + CDec(lDRStockResRelOB.Field("Quantity"))
                                        End If
                                    End If
                                    lDRStockResRelOB.NextRec()
                                End While
                                lDRStockResRelOB = Nothing
                            End If
                        End If
                    End If
                End If
                .NextRec()
            End While
            .Bookmark = lBookMarkArticle

            ' Otsime vaba liikumiskoguseid
            lDRStockReserveOB = SAFServer.InitObject(
                                        "SELECT " & _
                                        "R.ID AS IDDRStockReserve, " & _
                                        "(IsNull(A.Quantity + A.RQuantity" & If(_stockResPreReservations, " + A.PQuantity", "") & ", 0) + IsNull(B.Quantity, 0)) AS DQ " & _
                                        "FROM DRStockReserve R " & _
                                        "INNER JOIN DDStoreDRow D ON R.IDDDStoreDRow = D.ID " & _
                                        "LEFT JOIN DCurDRStockReserve A ON (R.ID = A.IDDRStockReserve AND A.IDDRStore = " & CInt(.Field("IDSenderStore")) & ") " & _
                                        "LEFT JOIN (SELECT X.IDDRStockReserve, Sum(X.Quantity) AS Quantity FROM DRStockReserveRel X INNER JOIN DDStoreDRow Y ON X.IDDDStoreDRow = Y.ID WHERE Y.IDDoc = " & CInt(DocData.Field("ID")) & " GROUP BY X.IDDRStockReserve) B ON R.ID = B.IDDRStockReserve " & _
                                        "WHERE (IsNull(A.Quantity + A.RQuantity" & If(_stockResPreReservations, " + A.PQuantity", "") & ", 0) + IsNull(B.Quantity, 0)) > 0 " & _
                                        "AND D.IDGRArticle = " & CInt(.Field("IDGRArticle")) & " " & _
                                        "ORDER BY R.ID", "", "", "", SAFRecordSetType.safSnapshot)

            ' DQ from the query is the reserve's free quantity in the sender store (Quantity +
            ' RQuantity, plus PQuantity when _stockResPreReservations is set), plus what this
            ' document's saved rows already link to that reserve. The document's own saved links
            ' therefore count as available. Only reserves for this article with DQ above zero are
            ' returned, ordered by ID. A preferred reserve in @IDDRStockReserve is tried before
            ' the FIFO pass.
            If pRowQuantity <> 0 AndAlso CInt(.Field("@IDDRStockReserve")) <> 0 Then
                If lDRStockReserveOB.Find("IDDRStockReserve = " & CInt(.Field("@IDDRStockReserve")), SAFFindDirectionEnum.safFindForward) Then
                    ' A _roundingQuantity of -1 means no rounding. Any other value is the number
                    ' of decimal places passed to SAFServFunctions.Round, here and at every later
                    ' rounding step.
                    If _roundingQuantity = -1 Then
                        lOpenQuantity = CDec(lDRStockReserveOB.Field("DQ"))
                    Else
                        lOpenQuantity = CDec(SAFServFunctions.Round(lDRStockReserveOB.Field("DQ"), CShort(_roundingQuantity)))
                    End If
                    ' The open quantity is DQ minus what the other rows hold. For example, with DQ
                    ' 10 and 4 held elsewhere, 6 is open: a row quantity of 5 fits, while 7 does
                    ' not.
                    If lAllocatedDRStockReserve.ContainsKey(CInt(lDRStockReserveOB.Field("IDDRStockReserve"))) Then
                        lOpenQuantity -= lAllocatedDRStockReserve(CInt(lDRStockReserveOB.Field("IDDRStockReserve")))
                    End If

                    ' A quantity that fits, or any negative quantity, only overwrites the existing
                    ' link to the preferred reserve and returns. If no such link exists, or the
                    ' quantity does not fit, control falls through to the full rebuild below.
                    If pRowQuantity <= lOpenQuantity OrElse _
                        pRowQuantity < 0 _
                    Then
                        lDRStockResRelOB = Doc.CachedRows(_rowName, "DRStockReserveRel")
                        lDRStockResRelOB.FirstRec()

                        While Not lDRStockResRelOB.EOF
                            If Not CBool(lDRStockResRelOB.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) _
                                AndAlso CInt(lDRStockResRelOB.Field("IDDRStockReserve")) = CInt(_rowOB.Field("@IDDRStockReserve")) Then

                                WSeries()

                                If _roundingQuantity = -1 Then
                                    lDRStockResRelOB.Field("Quantity") = pRowQuantity
                                Else
                                    lDRStockResRelOB.Field("Quantity") = CDec(SAFServFunctions.Round(pRowQuantity, CShort(_roundingQuantity)))
                                End If

                                VSeries()

                                _isInFillFIFODRStockReserveRel = False
                                FuncOut("FillFIFODRStockReserveRel")
                                Return True
                            End If
                            lDRStockResRelOB.NextRec()
                        End While
                        lDRStockResRelOB = Nothing
                    End If
                End If
                ' Find moved the cursor, so it is put back on the oldest reserve before the FIFO
                ' pass.
                lDRStockReserveOB.FirstRec()
            End If

            ' Load the free quantity of the first reserve. The result set has only reserves with
            ' DQ above zero, ordered by ID, so the oldest reserve is used first. With no such
            ' reserve the free quantity stays 0.
            lCurRowQuantity = pRowQuantity
            If Not lDRStockReserveOB.EOF Then
                If _roundingQuantity = -1 Then
                    lOpenQuantity = CDec(lDRStockReserveOB.Field("DQ"))
                Else
                    lOpenQuantity = CDec(SAFServFunctions.Round(lDRStockReserveOB.Field("DQ"), CShort(_roundingQuantity)))
                End If
                If lAllocatedDRStockReserve.ContainsKey(CInt(lDRStockReserveOB.Field("IDDRStockReserve"))) Then
                    lOpenQuantity -= lAllocatedDRStockReserve(CInt(lDRStockReserveOB.Field("IDDRStockReserve")))
                End If
            End If


            ' The row's existing links are removed before the rebuild, but only when they are
            ' cached or the row is already saved. When the parent of the cached object has no
            ' records, the links are requeried instead of deleted.
            If Doc.CheckCachedRows(_rowName, "DRStockReserveRel") OrElse Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrNew)) Then
                If Doc.CachedRows(_rowName, "DRStockReserveRel").Parent.Count = 0 Then
                    Doc.CachedRows(_rowName, "DRStockReserveRel").Requery(False, False, True)
                Else
                    lDRStockResRelOB = Doc.CachedRows(_rowName, "DRStockReserveRel")
                    lDRStockResRelOB.FirstRec()
                    While Not lDRStockResRelOB.EOF
                        ' The loop has no NextRec; it advances only through Delete.
                        lDRStockResRelOB.Delete()
                    End While
                    lDRStockResRelOB = Nothing
                End If
            End If

            ' A zero quantity leaves the row without links and returns True.
            If pRowQuantity = 0 Then
                _isInFillFIFODRStockReserveRel = False
                FuncOut("FillFIFODRStockReserveRel")
                Return True
            End If

            ' FIFO allocation. For example, a row quantity of 10 with reserve A open 4 and reserve
            ' B open 9 links 4 to A, moves on to B, then links 6 to B, which leaves 0. A negative
            ' quantity never enters the loop and ends with the links cleared.
            While lCurRowQuantity > 0

                If lOpenQuantity > 0 Then
                    If lCurRowQuantity <= lOpenQuantity Then
                        lQuantityForRow = lCurRowQuantity
                    Else
                        lQuantityForRow = lOpenQuantity
                    End If
                    WSeries()
                    lDRStockResRelOB = Doc.CachedRows(_rowName, "DRStockReserveRel")
                    lDRStockResRelOB.AddNew()
                    lDRStockResRelOB.Field("IDDRStockReserve") = lDRStockReserveOB.Field("IDDRStockReserve")

                    If _roundingQuantity = -1 Then
                        lDRStockResRelOB.Field("Quantity") = lQuantityForRow
                    Else
                        lDRStockResRelOB.Field("Quantity") = CDec(SAFServFunctions.Round(lQuantityForRow, CShort(_roundingQuantity)))
                    End If

                    lDRStockResRelOB = Nothing
                    VSeries()
                    lCurRowQuantity -= lQuantityForRow
                    lOpenQuantity -= lQuantityForRow
                End If

                ' A reserve whose open quantity is used up, or is fully held by other rows, is
                ' skipped without a link. Reaching EOF ends the loop with the remainder still in
                ' lCurRowQuantity.
                If lOpenQuantity <= 0 Then
                    lDRStockReserveOB.NextRec()
                    If lDRStockReserveOB.EOF Then
                        Exit While
                    Else
                        If _roundingQuantity = -1 Then
                            lOpenQuantity = CDec(lDRStockReserveOB.Field("DQ"))
                        Else
                            lOpenQuantity = CDec(SAFServFunctions.Round(lDRStockReserveOB.Field("DQ"), CShort(_roundingQuantity)))
                        End If
                        If lAllocatedDRStockReserve.ContainsKey(CInt(lDRStockReserveOB.Field("IDDRStockReserve"))) Then
                            lOpenQuantity -= lAllocatedDRStockReserve(CInt(lDRStockReserveOB.Field("IDDRStockReserve")))
                        End If
                    End If
                End If
            End While

            lAllocatedDRStockReserve.Clear()
        End With

        ' Any quantity left over means the free reserves did not cover the row.
        If lCurRowQuantity > 0 Then
            FillFIFODRStockReserveRel = False
        Else
            FillFIFODRStockReserveRel = True
        End If
' The normal path also falls through this label, so the guard reset and FuncOut run on success as
' well as on error.
Err_:
        _isInFillFIFODRStockReserveRel = False
        FuncOut("FillFIFODRStockReserveRel")
    End Function

    ''' <summary>
    ''' Loads the penalty records on this document's invoice rows, plus those that name the document
    ''' as their source, and shows them in the form set by the user option. An error is shown with
    ''' Err.Description and the function returns False.
    ''' </summary>
    Public Function InterestNoteInfo() As Boolean
        On Error GoTo Err_
        Dim lForm As String
        Dim lInterestNote As ISAFObject = SAFServer.InitObject("SDInvoiceRowPenalty", "", "IDSDInvoiceRow IN (SELECT ID FROM SDInvoiceRow WHERE IDDoc = " & CInt(DocData.Field("ID")) & ") OR IDSourceDoc = " & CInt(DocData.Field("ID")), "", SAFRecordSetType.safDynamic)
        lForm = CStr(_SAFConnect.GetUserOption(_SAFConnect.UserID, "SDInvoice", "PenaltyInfoForm", "SAFViivisArveRead", False))
        ' A blank user option falls back to the same form name used as the option's default.
        If Trim(lForm) = "" Then lForm = "SAFViivisArveRead"
        Doc.ShowForm(lForm, "", "", True, lInterestNote, "")
        Return True
Err_:
        Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_Error) & Err.Description, SAFMsgBoxStyle.vbOKOnly, "", Nothing)
        Return False
    End Function

    Private Sub FillStockRes(ob As ISAFObject, pIDDRStore As Integer, Optional noCheck As Boolean = False)
        If noCheck OrElse ob.Field("@StockRes") Is Nothing Then
            ob.Field("@StockRes") = SAFServFunctions.CountStockBalance(_SAFConnect, CInt(ob.Field(_articleIDName)), pIDDRStore, _
                                                                       0, CBool(Doc.Values("CountPreReservations")), _
                                                                       (_checkSetReserve AndAlso Not (Trim(CStr(ob.Field(_compTypeName))) = "")), False)
        End If
        If noCheck OrElse ob.Field("@AltStockRes") Is Nothing Then
            ob.Field("@AltStockRes") = SAFServFunctions.CountStockBalance(_SAFConnect, CInt(ob.Field(_articleIDName)), pIDDRStore, _
                                                                       0, CBool(Doc.Values("CountPreReservations")), _
                                                                       (_checkSetReserve AndAlso Not (Trim(CStr(ob.Field(_compTypeName))) = "")), True)
        End If
    End Sub

    Public Function ShowAddArticles() As Boolean
        ' Description: Näitab artiklite lisamise vormi
        Doc.Values("@SAF@AddArticlesRowName") = _rowName
        ' The form opens as "Sheet" when _addArtFormAsDoc is set, otherwise as "List".
        Doc.ShowForm(_addArticlesForm, "", "", True, Nothing, If(_addArtFormAsDoc, "Sheet", "List"))

        Return True
    End Function

    ''' <summary>
    ''' Doc is the article list and Doc.Parent is the document that receives the rows. Every Exit
    ''' Function path returns the default False.
    ''' </summary>
    Public Function AddArtToDocument() As Boolean
        On Error GoTo NoCare_
        Dim lOldBook As Object
        Dim lMaxCount As Integer
        Dim lArtID() As Integer
        Dim lParOB As SAFSBEproxy

        With Doc
            ' A pending edit or new record in the list stops the function at once.
            If CBool(.Properties("IsChanged")) OrElse CBool(.Properties("IsAddNew")) Then Exit Function

            If CBool(.Parent.Properties("IsLockedByNoAutoEdit")) OrElse Not CBool(.Parent.Properties("IsEditable")) Then
                Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_msgCantAddArticles), SAFMsgBoxStyle.vbExclamation, "", Nothing)
                Exit Function
            End If

            ' An unchanged parent needs confirmation, with No as the default button. On Yes,
            ' DataChanged is called on the parent before any rows are added.
            If CBool(.Parent.Properties("IsChanged")) = False AndAlso CBool(.Parent.Properties("IsAddNew")) = False Then
                If .MsgBox(UIStrings.SStr(UIStrings.safStrings.str_msgCantAddArticlesQ), SAFMsgBoxStyle.vbYesNo Or SAFMsgBoxStyle.vbQuestion Or SAFMsgBoxStyle.vbDefaultButton2, "", Nothing) = SAFMsgBoxResult.vbNo Then
                    Exit Function
                Else
                    Doc.Parent.DataChanged()
                End If
            End If

            Dim lRowNR As Integer

            ' Without a grid selection, only the current record's ID is used.
            ReDim lArtID(0)
            lArtID(0) = CInt(DocData.Field("ID"))
            If CBool(.Properties("IsGrid")) Then
                lMaxCount = .SelBookmarks.Count
                If lMaxCount > 0 Then
                    ReDim lArtID(lMaxCount - 1)
                    ' The bookmark is saved and restored around the walk over the selected
                    ' bookmarks. For example, three selected records give lArtID(0) to lArtID(2).
                    lOldBook = DocData.Bookmark
                    For lRowNR = 0 To lMaxCount - 1
                        DocData.Bookmark = .SelBookmarks(lRowNR)
                        lArtID(lRowNR) = CInt(DocData.Field("ID"))
                    Next
                    DocData.Bookmark = lOldBook
                End If
            End If
            lMaxCount = UBound(lArtID) + 1
            lParOB = .Parent
            For lRowNR = 0 To lMaxCount - 1
                With lParOB
                    With lParOB(_parentRowName)
                        ' Each article becomes its own parent row, saved with Update, and
                        ' *VArticle and @VDocRow are invoked once per added row.
                        .AddNew()
                        .Field("IDGRArticle") = lArtID(lRowNR)
                        .Update()
                    End With

                    .InvokeFunc("*VArticle")
                    .InvokeFunc("@VDocRow")
                End With
            Next lRowNR
            ' The browser is refreshed only once, after all rows have been added.
            lParOB.RefreshBrowser("")
        End With

        Return True
NoCare_:
        Return False
    End Function

    ''' <summary>
    ''' Always returns True. An error jumps to NoCare_ and skips the rows not yet processed, and the
    ''' refresh flags are then left unset.
    ''' </summary>
    Public Function FillCost() As Boolean
        Dim lCompRowsOB As ISAFObject
        Dim lCurPrice, lPriceMinus, lPriceMinusRef As Decimal

        FuncIn("FillCost")
        On Error GoTo NoCare_

        If _fillCost = True Then
            With _rowOB
                If .Count > 0 Then
                    .FirstRec()
                    While Not .EOF
                        ' Component types C, D, A and P take their cost from the "Next" cached
                        ' rows, which are the row's components. Each component whose
                        ' @IsCreditByOld is 0 is costed with GetCost in its own sender store.
                        Select Case CStr(.Field(_compTypeName))
                            Case "C", "D", "A", "P"
                                lCurPrice = 0
                                lPriceMinus = 0
                                lCompRowsOB = Doc.CachedRows(_rowName, "Next")
                                With lCompRowsOB
                                    .FirstRec()
                                    If .EOF Then
                                        ' When the row has no component rows, the empty cache is
                                        ' freed.
                                        Doc.FreeCachedRows(_rowName, "Next")
                                    Else
                                        While Not .EOF
                                            If CInt(.Field("@IsCreditByOld")) = 0 Then
                                                ' The value left in lPriceMinusRef after the call
                                                ' becomes the component's Ref cost and is added to
                                                ' the row's reference total.
                                                .Field(_costFieldName) = GetCost(Doc.CachedRows(_rowName, "Next"), CInt(.Field("IDSenderStore")), False, lPriceMinusRef)
                                                .Field(_costFieldName & "Ref") = lPriceMinusRef
                                                lCurPrice += CDec(.Field(_costFieldName))
                                                lPriceMinus += lPriceMinusRef
                                            End If
                                            .NextRec()
                                        End While
                                    End If
                                End With

                                ' Rows with a nonzero @IsCreditByOld keep their existing cost.
                                If CInt(.Field("@IsCreditByOld")) = 0 Then
                                    ' A P article in a DDProduction document gets
                                    ' GetProductionCost. Its Ref cost is the cost divided by
                                    ' _refRate, rounded to 2 places, or 0 when the rate is 0; for
                                    ' example, cost 100 at rate 3 gives 33.33. Other P articles
                                    ' use GetCost, and non-P set rows take the summed component
                                    ' costs.
                                    If CStr(.Field("ArticleType")) = "P" Then
                                        If _docName = "DDProduction" Then
                                            .Field(_costFieldName) = GetProductionCost(_rowOB, CInt(.Field(_storeIDName)))
                                            If _refRate = 0 Then
                                                .Field(_costFieldName & "Ref") = 0
                                            Else
                                                .Field(_costFieldName & "Ref") = CRound(CDec(.Field(_costFieldName)) / _refRate, 2)
                                            End If
                                        Else
                                            ' Movement documents cost from the sender store; other
                                            ' documents use the row's store field.
                                            .Field(_costFieldName) = GetCost(_rowOB, CInt(.Field(If(_isDDMovement, "IDSenderStore", _storeIDName))), False, lPriceMinus)
                                            .Field(_costFieldName & "Ref") = lPriceMinus
                                        End If
                                    Else
                                        .Field(_costFieldName) = lCurPrice
                                        .Field(_costFieldName & "Ref") = lPriceMinus
                                    End If
                                End If
                            ' Rows of type R are left untouched.
                            Case "R"
                            Case Else
                                If CInt(_rowOB.Field("@IsCreditByOld")) = 0 Then
                                    If CStr(.Field("ArticleType")) = "P" AndAlso _docName = "DDProduction" Then
                                        ' In this branch a production cost is filled only while
                                        ' the cost is still zero, so an entered cost is kept.
                                        If CDec(.Field(_costFieldName)) = 0 Then
                                            .Field(_costFieldName) = GetProductionCost(_rowOB, CInt(.Field(_storeIDName)))
                                            If _refRate = 0 Then
                                                .Field(_costFieldName & "Ref") = 0
                                            Else
                                                .Field(_costFieldName & "Ref") = CRound(CDec(.Field(_costFieldName)) / _refRate, 2)
                                            End If
                                        End If
                                    Else
                                        .Field(_costFieldName) = GetCost(_rowOB, CInt(.Field(If(_isDDMovement, "IDSenderStore", _storeIDName))), False, lPriceMinus)
                                        .Field(_costFieldName & "Ref") = lPriceMinus
                                    End If
                                End If
                        End Select
                        .NextRec()
                    End While
                    ' Both flags are set only when at least one row was processed.
                    _needRefreshBrowser = True
                    _needAdjustAmounts = True
                End If
            End With
        End If
NoCare_:
        FuncOut("FillCost")
        Return True
    End Function

    ''' <summary>
    ''' Rounds to pPos decimal places (default 0) with SAFServFunctions.Round and returns the result
    ''' as Decimal.
    ''' </summary>
    Private Shared Function CRound(ByVal pInVal As Object, Optional pPos As Integer = 0) As Decimal
        CRound = CDec(SAFServFunctions.Round(pInVal, CShort(pPos)))
    End Function

    ''' <summary>
    ''' Returns True unless _keepAmounts is set and the header has no price list. The CLng value is
    ''' used as a Boolean, so any nonzero ID counts as True: with _keepAmounts on, ID 0 gives False
    ''' and ID 12 gives True.
    ''' </summary>
    Private Function IsFillAmounts() As Boolean
        On Error GoTo Err_
        If Not _keepAmounts Then Return True
        If CLng(_headerOB.Field(_IDGRPriceListField)) Then Return True
        Return False
' Any error in the checks above also yields True.
Err_:
        Return True
    End Function

End Class
