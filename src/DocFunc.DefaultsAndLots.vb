' Fills a document's header fields from per-user default options and links the document's store
' rows to stock-reserve lots. FillDefaults picks an option name, then writes each header field
' from the matching user or global option, either always or only where the field is still empty.
' Save_DRStockReserve refreshes and requeries the document, refuses when negative lot links exist,
' and locks the document against other users. It then clears each row's lot links and walks the
' rows and the available lots, both sorted by article and store, splitting each row's ordered
' quantity across lots before posting a save. FillDeltaStockReserve adds signed per-store quantity
' changes into a dictionary keyed "store_article" and collects the touched article IDs in a
' string.
Option Compare Text
Option Strict Off
Option Explicit On
#If SAF_DEBUG_NGN = 0 Then

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.ScriptProxy.UIStrings

Partial Public Class DocFunc


    ''' <summary>
    ''' For article 42 with receiver 3, sender 7 and quantity 5, key "3_42" drops by 5 and "7_42"
    ''' rises by 5; a deleted row reverses both signs.
    ''' </summary>
    Private Shared Sub FillDeltaStockReserve(ByRef pDeltaQ As Dictionary(Of String, Decimal), pIDGRArticle As Integer, pIDReceiverStore As Integer, ByRef pIDSenderStore As Integer, ByRef pQuantity As Decimal, ByRef pArticleIDs As String, pIsDeleted As Boolean)

        Dim key As String

        ' Each ID is kept as " 42," with a leading space and trailing comma, so the search for "
        ' 42," cannot match inside " 142,". Binary comparison overrides the file's Option Compare
        ' Text.
        If InStr(1, pArticleIDs, " " & pIDGRArticle & ",", CompareMethod.Binary) = 0 Then
            pArticleIDs = pArticleIDs & " " & pIDGRArticle & ","
        End If

        If pIsDeleted Then
            ' pQuantity is ByRef, so the flipped sign is also seen by the caller.
            pQuantity = -pQuantity
        End If

        ' Under Option Strict Off the store ID acts as a Boolean, so a zero store adds no entry.
        If pIDReceiverStore Then
            key = pIDReceiverStore & "_" & pIDGRArticle
            If pDeltaQ.ContainsKey(key) Then
                pDeltaQ(key) = pDeltaQ(key) - pQuantity
            Else
                pDeltaQ.Add(key, -pQuantity)
            End If
        End If

        If pIDSenderStore Then
            key = pIDSenderStore & "_" & pIDGRArticle
            If pDeltaQ.ContainsKey(key) Then
                pDeltaQ(key) = pDeltaQ(key) + pQuantity
            Else
                pDeltaQ.Add(key, pQuantity)
            End If
        End If

    End Sub

    ''' <summary>
    ''' With pEmptyOnly False every field is overwritten by its option; with True only fields that
    ''' are still zero or blank are filled. Each option is read for the current user under the
    ''' chosen option name, with 0 or "" as the fallback.
    ''' </summary>
    Private Sub FillDefaults(Optional ByVal pEmptyOnly As Boolean = False)

        Dim optName As String

        Dim i As Integer

        Dim rsTmp As ISAFObject

        With DocData

            optName = Doc.Values("OptionName")
            ' An empty OptionName falls back to the document type, so options are read under the
            ' type's own name.
            If Len(optName) = 0 Then
                optName = _docType
            End If

            Select Case optName

                ' These three types take separate receiver and sender store defaults; every other
                ' type takes one "DRStore" option into IDDRStore only.
                Case "DDMovement", "DDProduction", "DDOrder"

                    If Not pEmptyOnly OrElse CInt(.Field("IDDRStore")) = 0 Then .let_Field("IDDRStore", _SAFConnect.GetUserOption(_userID, optName, "ReceiverStore", 0, False))
                    If Not pEmptyOnly OrElse CInt(.Field("IDSenderStore")) = 0 Then .let_Field("IDSenderStore", _SAFConnect.GetUserOption(_userID, optName, "SenderStore", 0, False))

                Case Else

                    If Not pEmptyOnly OrElse CInt(.Field("IDDRStore")) = 0 Then .let_Field("IDDRStore", _SAFConnect.GetUserOption(_userID, optName, "DRStore", 0, False))

            End Select

            If Not pEmptyOnly OrElse CInt(.Field("IDGRCompany")) = 0 Then
                ' This type reads its company from the global Owner option rather than from the
                ' user's own option.
                If optName = "SDExpenseD" Then
                    .let_Field("IDGRCompany", _SAFConnect.GetOption(0, "Owner", "GRCompany", 0, False))
                Else
                    .let_Field("IDGRCompany", _SAFConnect.GetUserOption(_userID, optName, "GRCompany", 0, False))
                End If
            End If

            ' IDOwner is written even when pEmptyOnly is True, because the bank account queries
            ' just below are filtered by it.
            .let_Field("IDOwner", _SAFConnect.GetOption(0, "Owner", "GRCompany", 0, False))
            ' attempt to read the default bank account, use old procedure if none
            rsTmp = SAFServer.InitObject("SELECT TOP 1 ID FROM GRBankAccount WHERE IsDefault <> 0 AND IDGRCompany = " & CInt(.Field("IDOwner")), "", "", "", SAFRecordSetType.safDynaset)
            ' No account flagged as default for the owner, so the first one shown in reports is
            ' used instead.
            If rsTmp.EOF Then
                rsTmp = SAFServer.InitObject("SELECT TOP 1 ID FROM GRBankAccount WHERE ShowInReport <> 0 AND IDGRCompany = " & CInt(.Field("IDOwner")), "", "", "", SAFRecordSetType.safDynaset)
            End If
            If Not rsTmp.EOF Then
                .let_Field("IDOwnerBAcc", rsTmp.Field("ID"))
            Else
                .let_Field("IDOwnerBAcc", 0)
            End If

            ' When pEmptyOnly is False the user's GRBankAccount option replaces the looked-up
            ' account even if that option is 0; when True it applies only if neither query found
            ' an account.
            If Not pEmptyOnly OrElse CInt(.Field("IDOwnerBAcc")) = 0 Then .let_Field("IDOwnerBAcc", _SAFConnect.GetUserOption(_userID, optName, "GRBankAccount", 0, False))
            If _useTaxID Then
                If Not pEmptyOnly OrElse CInt(.Field("IDGRTax")) = 0 Then
                    .let_Field("IDGRTax", _SAFConnect.GetUserOption(_userID, optName, "GRTax", 0, False))
                    ' The flag is raised only while VTax runs after the tax field changes, and
                    ' lowered right after.
                    _ignoreTaxMessage = True : VTax() : _ignoreTaxMessage = False
                End If
            End If

            If Not pEmptyOnly OrElse CInt(.Field("IDGRDepartment")) = 0 Then .let_Field("IDGRDepartment", _SAFConnect.GetUserOption(_userID, optName, "GRDepartment", 0, False))
            If Not pEmptyOnly OrElse CInt(.Field("IDGRProject")) = 0 Then .let_Field("IDGRProject", _SAFConnect.GetUserOption(_userID, optName, "GRProject", 0, False))
            If Not pEmptyOnly OrElse CInt(.Field(_priceListField)) = 0 Then .let_Field(_priceListField, _SAFConnect.GetUserOption(_userID, optName, "GRPriceList", 0, False))
            If Not pEmptyOnly OrElse CInt(.Field("IDWorker")) = 0 Then .let_Field("IDWorker", _SAFConnect.GetUserOption(_userID, optName, "Worker", 0, False))

            ' Five numbered pairs: fields IDGARegister1 to 5 and IDGBRegister1 to 5, read from
            ' options named without the "ID" prefix.
            For i = 1 To 5

                If Not pEmptyOnly OrElse CInt(.Field("IDGARegister" & i)) = 0 Then .let_Field("IDGARegister" & i, _SAFConnect.GetUserOption(_userID, optName, "GARegister" & i, 0, False))
                If Not pEmptyOnly OrElse CInt(.Field("IDGBRegister" & i)) = 0 Then .let_Field("IDGBRegister" & i, _SAFConnect.GetUserOption(_userID, optName, "GBRegister" & i, 0, False))

            Next

            If _useTermPayment Then
                If Not pEmptyOnly OrElse CInt(.Field("IDGRTermPayment")) = 0 Then .let_Field("IDGRTermPayment", _SAFConnect.GetUserOption(_userID, optName, "GRTermPayment", 0, False))
            End If

            If _useTermDelivery Then
                If Not pEmptyOnly OrElse CInt(.Field("IDGRTermDelivery")) = 0 Then .let_Field("IDGRTermDelivery", _SAFConnect.GetUserOption(_userID, optName, "GRTermDelivery", 0, False))
            End If

            If _useIntrastat Then
                If Not pEmptyOnly OrElse CInt(.Field("IDDRIntrTermDelivery")) = 0 Then .let_Field("IDDRIntrTermDelivery", _SAFConnect.GetUserOption(_userID, optName, "DRIntrTermDelivery", 0, False))
                If Not pEmptyOnly OrElse CInt(.Field("IDDRIntrTransport")) = 0 Then .let_Field("IDDRIntrTransport", _SAFConnect.GetUserOption(_userID, optName, "DRIntrTransport", 0, False))
                If Not pEmptyOnly OrElse CInt(.Field("IDDRIntrCustomsProc")) = 0 Then .let_Field("IDDRIntrCustomsProc", _SAFConnect.GetUserOption(_userID, optName, "DRIntrCustomsProc", 0, False))
                ' DeliveryLocation is text, so emptiness is tested on the trimmed value instead of
                ' against zero.
                If Not pEmptyOnly OrElse Trim(.Field("DeliveryLocation")) = "" Then .let_Field("DeliveryLocation", _SAFConnect.GetUserOption(_userID, optName, "DeliveryLocation", "", False))
            End If

            If optName = "SDSupply" Then
                If Not pEmptyOnly OrElse CInt(.Field("IDSRStatus")) = 0 Then .let_Field("IDSRStatus", _SAFConnect.GetUserOption(_userID, optName, "Status", 0, False))
            End If

            If optName = "SDOrder" Then
                ' BookedOrder is set to 1 whenever bookings are on, whatever pEmptyOnly says.
                If _useBookings Then .let_Field("BookedOrder", 1)
            End If

        End With

    End Sub

    ''' <summary>
    ''' Returns False when negative lot links exist or another user holds the lock, True after the
    ''' save is posted. An error also returns False, after unlocking.
    ''' </summary>
    Public Function Save_DRStockReserve() As Boolean

        Dim deltaQRes As Decimal
        Dim dq As Decimal
        Dim rsDRStockReserve As ISAFObject
        Dim idGRArticleLast As Integer
        Dim articleIDs As String
        Dim rs As ISAFObject
        Dim order As String
        Dim params As ISAFParams
        Dim idSenderStore As Integer
        Dim q As Decimal

        articleIDs = ""
        On Error GoTo errh

        ' Refreshing the view and requerying the data first makes the database queries below see
        ' the rows as they are now.
        Doc.CmdExecute("cmdRefreshView", Nothing, False)

        DocData.Requery(True, True, True)
        ' A document without an ID skips both the negative-lot check and the lock.
        If CInt(DocData.Field("ID")) Then

            ' Any link with negative quantity on this document's rows stops the whole allocation.
            rs = SAFServer.InitObject("SELECT TOP 1 A.ID FROM DRStockReserveRel A INNER JOIN DDStoreDRow B ON A.IDDDStoreDRow = B.ID WHERE A.Quantity < 0 AND B.IDDoc = " & CInt(DocData.Field("ID")), "", "", "", 1)
            If Not rs.EOF Then
                Doc.MsgBox(SStr(safStrings.str_NegativeLotsExist), SAFMsgBoxStyle.vbOKOnly, "", Nothing)
                Return False
            End If

            params = SAFServer.newISAFParams()
            ParamsValue(params, "ID", "1") = DocData.Field("ID")
            ParamsValue(params, "SAFType") = "SDConsignmD"
            ParamsValue(params, "LockType") = 1
            If Not CBool(_SAFConnect.Execute("Lock", params)) Then
                ' Lock fills IDSAFUser with the holder; a lock already held by this user is
                ' treated as success.
                If CInt(ParamsValue(params, "IDSAFUser")) <> _SAFConnect.UserID Then
                    Doc.MsgBox(SStr(safStrings.str_LotsAreCurrentlyAdded), SAFMsgBoxStyle.vbOKOnly, "", Nothing)
                    Return False
                End If
            End If

        End If

        Doc.StatusMsg(SStr(safStrings.str_AddingLots))

        rsDRStockReserve = Doc("DDStoreDRow")
        rsDRStockReserve.FirstRec()

        While Not rsDRStockReserve.EOF
            ' Only rows that are not quantity type "B", have a sender store and have positive
            ' ordered quantity count. Only consecutive repeats of an article are skipped, so the
            ' list may repeat IDs, which the IN clause tolerates.
            If CInt(rsDRStockReserve.Field("IDGRArticle")) <> idGRArticleLast AndAlso CStr(rsDRStockReserve.Field("GRArticle.QuantityType")) <> "B" AndAlso CInt(rsDRStockReserve.Field("IDSenderStore")) AndAlso CDec(rsDRStockReserve.Field("OrderedQuantity")) > 0 Then
                idGRArticleLast = rsDRStockReserve.Field("IDGRArticle")
                articleIDs = articleIDs & idGRArticleLast & ","
            End If
            ' Each row's existing lot links are either requeried, when their parent collection is
            ' empty, or deleted one by one, so allocation starts from no links.
            If Doc.CheckCachedRows(_rowName, "DRStockReserveRel") OrElse (Not CBool(rsDRStockReserve.Attributes(CType(17, ISAFObjectAttributeEnum)))) Then
                If Doc.CachedRows(_rowName, "DRStockReserveRel").Parent.Count = 0 Then
                    Doc.CachedRows(_rowName, "DRStockReserveRel").Requery(False, False, True)
                Else
                    With Doc.CachedRows(_rowName, "DRStockReserveRel")
                        .FirstRec()
                        Do While Not .EOF
                            .Delete()
                        Loop
                    End With
                End If
            End If
            rsDRStockReserve.NextRec()
        End While

        If articleIDs <> "" Then

            rsDRStockReserve.FirstRec()
            ' Drops the trailing comma so the list fits the SQL IN clause.
            articleIDs = Left(articleIDs, Len(articleIDs) - 1)
            ' DQ is a lot's free quantity: quantity plus RQuantity, plus PQuantity when
            ' pre-reservations are on, plus what this document's rows already hold in the
            ' database. Only lots with positive DQ are returned, sorted by article, store and lot
            ' ID to match the row order below.
            rs = SAFServer.InitObject("SELECT A.IDGRArticle, A.IDDRStore, A.IDDRStockReserve, (A.Quantity + A.RQuantity" & If(_stockResPreReservations, " + A.PQuantity", "") & " + IsNull(B.Quantity, 0)) AS DQ FROM DCurDRStockReserve A LEFT JOIN (SELECT X.IDDRStockReserve, Sum(X.Quantity) AS Quantity FROM DRStockReserveRel X INNER JOIN DDStoreDRow Y ON X.IDDDStoreDRow = Y.ID WHERE Y.IDDoc = " & CInt(DocData.Field("ID")) & " GROUP BY X.IDDRStockReserve) B ON A.IDDRStockReserve = B.IDDRStockReserve WHERE (A.Quantity + A.RQuantity" & If(_stockResPreReservations, " + A.PQuantity", "") & " + IsNull(B.Quantity, 0)) > 0 AND A.IDGRArticle IN (" & articleIDs & ") ORDER BY A.IDGRArticle, A.IDDRStore, A.IDDRStockReserve", "", "", "", SAFRecordSetType.safSnapshot)

            ' The row order is saved here and restored after the loop.
            order = rsDRStockReserve.Order
            ' Within one article and store, rows with smaller ordered quantities are served first.
            rsDRStockReserve.Order = "IDGRArticle, IDSenderStore, OrderedQuantity"
            rsDRStockReserve.FirstRec()

            While Not rsDRStockReserve.EOF
                If Not CBool(rsDRStockReserve.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) AndAlso CStr(rsDRStockReserve.Field("GRArticle.QuantityType")) <> "B" AndAlso CInt(rsDRStockReserve.Field("IDSenderStore")) AndAlso CDec(rsDRStockReserve.Field("OrderedQuantity")) > 0 Then
                    ' A rounding setting of -1 means quantities are used unrounded.
                    If _roundingQuantity = -1 Then
                        q = CDec(rsDRStockReserve.Field("OrderedQuantity"))
                    Else
                        q = CDec(Round(rsDRStockReserve.Field("OrderedQuantity"), _roundingQuantity))
                    End If
                    idGRArticleLast = rsDRStockReserve.Field("IDGRArticle")
                    idSenderStore = rsDRStockReserve.Field("IDSenderStore")
                    ' Moves the lot cursor forward to this article and sender store. Both lists
                    ' are sorted the same way, so the cursor never goes back. Moving past a lot
                    ' drops its leftover. The store loop stays within the article, so a store
                    ' without lots leaves the next article's lots for its rows.
                    With rs
                        While Not .EOF AndAlso CInt(.Field("IDGRArticle")) < idGRArticleLast
                            deltaQRes = 0
                            .NextRec()
                            If .EOF Then Exit While
                        End While
                        While Not .EOF AndAlso CInt(.Field("IDGRArticle")) = idGRArticleLast AndAlso CInt(.Field("IDDRStore")) < idSenderStore
                            deltaQRes = 0
                            .NextRec()
                            If .EOF Then Exit While
                        End While
                    End With
                    ' The lot is used only when both article and store match; used-up lots
                    ' leave the cursor at the end.
                    If Not rs.EOF AndAlso CInt(rs.Field("IDGRArticle")) = idGRArticleLast AndAlso CInt(rs.Field("IDDRStore")) = idSenderStore Then
                        ' deltaQRes carries a lot's remainder into the next row of the same
                        ' article and store. It is reloaded from DQ only once used up, and is
                        ' reset to 0 whenever the cursor skips a lot.
                        If deltaQRes <= 0 Then
                            If _roundingQuantity = -1 Then
                                deltaQRes = rs.Field("DQ")
                            Else
                                deltaQRes = CDec(Round(rs.Field("DQ"), _roundingQuantity))
                            End If
                        End If
                        ' Example: q = 10, lot A has 6, lot B has 8. The row gets 6 from A, then 4
                        ' from B, and B's remaining 4 carry to the next row. If the lots run out
                        ' first, the row stays partly unallocated.
                        While q > 0
                            If q <= deltaQRes Then
                                dq = q
                            Else
                                dq = deltaQRes
                            End If
                            ' @WSeries runs before each new link and @VSeries after it.
                            Doc.InvokeFunc("@WSeries")
                            With Doc.CachedRows(_rowName, "DRStockReserveRel")
                                .AddNew()
                                .let_Field("IDDRStockReserve", rs.Field("IDDRStockReserve"))
                                If _roundingQuantity = -1 Then
                                    .let_Field("Quantity", dq)
                                Else
                                    .let_Field("Quantity", CDec(Round(dq, _roundingQuantity)))
                                End If
                            End With
                            Doc.InvokeFunc("@VSeries")
                            q = q - dq
                            deltaQRes = deltaQRes - dq
                            If deltaQRes <= 0 Then
                                ' Once a lot is used up the cursor advances. If the next lot
                                ' belongs to another article or store the loop ends, and any
                                ' leftover q stays unallocated.
                                rs.NextRec()
                                If rs.EOF Then Exit While
                                If (CInt(rs.Field("IDGRArticle")) = idGRArticleLast) AndAlso (CInt(rs.Field("IDDRStore")) = idSenderStore) Then
                                    If _roundingQuantity = -1 Then
                                        deltaQRes = rs.Field("DQ")
                                    Else
                                        deltaQRes = CDec(Round(rs.Field("DQ"), _roundingQuantity))
                                    End If
                                Else
                                    Exit While
                                End If
                            End If
                        End While
                    End If
                End If
                rsDRStockReserve.NextRec()
            End While
            rsDRStockReserve.Order = order
            rsDRStockReserve.FirstRec()

        End If

        ' A change log entry records the lot run before the status text is cleared and the save
        ' and refresh commands are posted.
        SAFServer.SAFConnect.WriteLog(LogActionEnum.logChange, "SDConsignmD", CInt(DocData.Field("ID")), SStr(safStrings.str_mnuAddLots) & vbCrLf, "", 0)
        Doc.StatusMsg("")
        Doc.CmdPost("cmdDataSave", False)
        Doc.CmdPost("cmdRefreshView", False)

        Return True
errh:
        Doc.MsgBox(SStr(safStrings.str_Error) & Err.Description, SAFMsgBoxStyle.vbOKOnly, "", Nothing)
        ' Resume Next lets the unlock below run even if showing the message or building the params
        ' fails. It unlocks whether or not the lock was obtained, and the function then returns
        ' its default False.
        On Error Resume Next

        params = SAFServer.newISAFParams()
        ParamsValue(params, "ID", "1") = DocData.Field("ID")
        ParamsValue(params, "SAFType") = "SDConsignmD"
        ParamsValue(params, "LockType") = 1
        SAFServer.SAFConnect.Execute("UnLock", params)

    End Function

End Class
#End If
