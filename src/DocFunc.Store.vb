' Copies the warehouse chosen on the document header onto its rows and, where cost filling is on,
' clears cached stock figures and recomputes each row's cost and reference cost. The header field
' to read comes from the current cell's expression. Each row's component type decides where the
' store goes: on the row itself, on its "Next" detail rows, or on sender or receiver fields. For
' composite rows, the cost is summed from their detail rows. Option Compare Text makes the = and
' Select Case string tests below case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.VB6Helper

Partial Public Class DocFunc


    'ΠΡΟΣΟΧΗ!!!!!  -  επιστρέφει Boolean - ΠΡΟΣΟΧΗ!!!!
    Public Function VDRStore() As Boolean
        'Command: VDRStore
        'Script: SAF-Script Function
        '********************************************************************************************************************
        'Function: VDRStore() as Boolean
        '********************************************************************************************************************

        Call FuncIn("VDRStore")

        ' Applies the validated document warehouse to every line when the user agrees or the saved
        ' option says so. Errors jump to the exit label, so remaining rows are skipped and the
        ' function returns False.
        On Error GoTo Error_Renamed

        ' cost and ReceiverCost add up the detail rows of one composite row and are reset for each
        ' row; DetailReceiverCost carries the reference cost that comes back from GetCost for one
        ' detail row.
        Dim cost As Decimal
        Dim ReceiverCost As Decimal
        Dim DetailReceiverCost As Decimal
        Dim txtExpr As String
        txtExpr = Doc.Cell.xExpr

        ' Any expression without "Store" falls back to the receiver field. For example, editing a
        ' price cell reads IDDRStore, while editing IDSenderStore keeps that name. Later branches
        ' compare txtExpr to "IDDRStore" to tell a receiver edit from a sender edit.
        If InStr(txtExpr, "Store", CompareMethod.Text) = 0 Then txtExpr = "IDDRStore"

        Dim storeID As Integer

        ' The field value is converted to Integer, so an empty or zero store gives 0.
        storeID = DocData.Field(txtExpr)

        Dim RowsOB As ISAFObject
        Dim detOB As ISAFObject
        Dim AutoRegister As Boolean
        Dim ord As String

        ' A zero store skips all work, and the function still returns True.
        If storeID Then
            RowsOB = _rowOB
            If RowsOB.Count > 0 Then
                ' The saved answer is trimmed; any value other than AlwaysYes or AlwaysNo,
                ' including an empty one, falls through to asking the user.
                ord = Trim(_SAFConnect.GetUserOption(_userID, _docType, "AskRegister"))
                If ord = "AlwaysYes" Then
                    AutoRegister = True
                ElseIf ord = "AlwaysNo" Then
                    AutoRegister = False
                Else
                    ' Answering No leaves AutoRegister False, so no row is touched and the
                    ' function returns True.
                    If Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_ChangeInAllRows, UIStrings.SStr(UIStrings.safStrings.str_Warehouses)), SAFMsgBoxStyle.vbYesNo) = SAFMsgBoxResult.vbYes Then AutoRegister = True
                End If
                If AutoRegister Then

                    ' The store is read again after the dialog, so the loop uses the header's
                    ' value as it stands once the user has answered.
                    storeID = DocData.Field(txtExpr)
                    ' Rows are walked from the first record; NextRec at the bottom of the loop
                    ' advances, and this happens for every component type.
                    RowsOB.FirstRec()

                    While Not RowsOB.EOF

                        ' The component type picks how the store is spread: composite types C and
                        ' D always work on detail rows, while A, P and R depend on which header
                        ' field was edited.
                        Select Case CStr(RowsOB.Field(_compTypeName))
                            Case "C", "D"
                                cost = 0
                                ReceiverCost = 0
                                ' The detail rows belonging to the current row come from the
                                ' document cache; an empty set is freed at once instead of being
                                ' walked.
                                detOB = Doc.CachedRows(_rowName, "Next")
                                detOB.FirstRec()
                                If detOB.EOF Then
                                    Doc.FreeCachedRows(_rowName, "Next")
                                Else

                                    While Not detOB.EOF

                                        ' For DD movements, both header stores are copied as they
                                        ' stand, instead of the single storeID.
                                        If _isDDMovement Then
                                            detOB.Field(_storeIDName) = DocData.Field("IDDRStore")
                                            detOB.Field("IDSenderStore") = DocData.Field("IDSenderStore")
                                        Else
                                            detOB.Field(_storeIDName) = storeID
                                        End If

                                        ' Costs are refilled only when cost filling is on and the
                                        ' line is not credited by an old one (@IsCreditByOld is
                                        ' 0).
                                        If _fillCost AndAlso CInt(detOB.Field("@IsCreditByOld")) = 0 Then

                                            Rem 2001-11-06  σβησιμο ποσοτητας αν πολλαπλα τιμολογια
                                            detOB.Field("@StockRes") = Nothing
                                            ' The stock reservation values are cleared, and @OrigQ
                                            ' is reset to BaseQuantity on the next line, so they
                                            ' are worked out again for the new store.
                                            detOB.Field("@AltStockRes") = Nothing

                                            Rem 2001-11-06
                                            detOB.Field("@BQuantity") = Nothing
                                            detOB.Field("@OrigQ") = detOB.Field("BaseQuantity")

                                            ' GetCost receives a fresh handle to the same detail
                                            ' cache; for DD movements the cost is taken from the
                                            ' sender store.
                                            detOB.Field(_costFieldName) = GetCost(Doc.CachedRows(_rowName, "Next"), _
                                            detOB.Field(If(_isDDMovement, "IDSenderStore", _storeIDName)), False, DetailReceiverCost)
                                            detOB.Field(_costFieldName & "Ref") = DetailReceiverCost

                                            ' The parent's cost is the sum of its details; for
                                            ' example, details costing 10 and 15.5 give the row a
                                            ' cost of 25.5.
                                            cost = cost + CDec(detOB.Field(_costFieldName))
                                            ReceiverCost = ReceiverCost + DetailReceiverCost
                                        End If
                                        ' Requery is called before moving on, so the edited detail
                                        ' is recalculated before the next one is read.
                                        detOB.Requery()
                                        detOB.NextRec()

                                    End While
                                End If
                                ' The detail handle is dropped before the parent row's own fields
                                ' are written.
                                detOB = Nothing

                                If _fillCost AndAlso CInt(RowsOB.Field("@IsCreditByOld")) = 0 Then

                                    Rem 2001-11-06  σβησιμο ποσοτητας αν πολλαπλα τιμολογια
                                    RowsOB.Field("@StockRes") = Nothing
                                    RowsOB.Field("@AltStockRes") = Nothing

                                    Rem 2001-11-06
                                    RowsOB.Field("@BQuantity") = Nothing
                                    RowsOB.Field("@OrigQ") = RowsOB.Field("BaseQuantity")

                                    ' Rows of article type P get their own cost instead of the sum
                                    ' of their details.
                                    If CStr(RowsOB.Field("ArticleType")) = "P" Then
                                        If _docName = "DDProduction" Then
                                            RowsOB.Field(_costFieldName) = GetProductionCost(_rowOB, RowsOB.Field(_storeIDName))
                                            ' The reference cost is the cost divided by _refRate
                                            ' and rounded to 2 places; for example, 100 / 1.2
                                            ' gives 83.33. A zero rate gives 0 and so avoids
                                            ' dividing by zero.
                                            If _refRate = 0 Then
                                                RowsOB.Field(_costFieldName & "Ref") = 0
                                            Else
                                                RowsOB.Field(_costFieldName & "Ref") = CRound(CDec(RowsOB.Field(_costFieldName)) / _refRate, 2)
                                            End If
                                        Else
                                            ' Inside this Else, _docName is never DDProduction, so
                                            ' the store choice depends only on _isDDMovement.
                                            RowsOB.Field(_costFieldName) = GetCost(_rowOB, _
                                            RowsOB.Field(If(_isDDMovement AndAlso _docName <> "DDProduction", "IDSenderStore", _storeIDName)), False, ReceiverCost)
                                            RowsOB.Field(_costFieldName & "Ref") = ReceiverCost
                                        End If
                                    Else
                                        ' Other article types take the totals gathered from the
                                        ' detail rows above; with no details, or none that
                                        ' qualified, both are 0.
                                        RowsOB.Field(_costFieldName) = cost
                                        RowsOB.Field(_costFieldName & "Ref") = ReceiverCost
                                    End If
                                End If

                            ' For a receiver edit, A and P rows only take the new IDReceiverStore.
                            ' For a sender edit, the store goes to the details' IDSenderStore, and
                            ' costs are rebuilt as for C and D.
                            Case "A", "P"
                                If txtExpr = "IDDRStore" Then
                                    RowsOB.Field("IDReceiverStore") = storeID
                                Else

                                    cost = 0
                                    ReceiverCost = 0
                                    detOB = Doc.CachedRows(_rowName, "Next")
                                    detOB.FirstRec()
                                    If detOB.EOF Then
                                        Doc.FreeCachedRows(_rowName, "Next")
                                    Else

                                        While Not detOB.EOF

                                            detOB.Field("IDSenderStore") = storeID

                                            If _fillCost AndAlso CInt(detOB.Field("@IsCreditByOld")) = 0 Then

                                                Rem 2001-11-06  σβησιμο ποσοτητας αν πολλαπλα τιμολογια
                                                detOB.Field("@StockRes") = Nothing
                                                detOB.Field("@AltStockRes") = Nothing

                                                Rem 2001-11-06
                                                detOB.Field("@BQuantity") = Nothing
                                                detOB.Field("@OrigQ") = detOB.Field("BaseQuantity")

                                                ' For this branch, the cost always comes from the
                                                ' new storeID, whatever the document type.
                                                detOB.Field(_costFieldName) = GetCost(Doc.CachedRows(_rowName, "Next"), _
                                                storeID, False, DetailReceiverCost)
                                                detOB.Field(_costFieldName & "Ref") = DetailReceiverCost

                                                cost = cost + CDec(detOB.Field(_costFieldName))
                                                ReceiverCost = ReceiverCost + DetailReceiverCost
                                            End If
                                            detOB.Requery()
                                            detOB.NextRec()

                                        End While
                                    End If
                                    detOB = Nothing

                                    If _fillCost AndAlso CInt(RowsOB.Field("@IsCreditByOld")) = 0 Then

                                        Rem 2001-11-06  σβησιμο ποσοτητας αν πολλαπλα τιμολογια
                                        RowsOB.Field("@StockRes") = Nothing
                                        RowsOB.Field("@AltStockRes") = Nothing

                                        Rem 2001-11-06
                                        RowsOB.Field("@BQuantity") = Nothing
                                        RowsOB.Field("@OrigQ") = RowsOB.Field("BaseQuantity")

                                        If CStr(RowsOB.Field("ArticleType")) = "P" Then
                                            If _docName = "DDProduction" Then
                                                RowsOB.Field(_costFieldName) = GetProductionCost(_rowOB, RowsOB.Field(_storeIDName))
                                                If _refRate = 0 Then
                                                    RowsOB.Field(_costFieldName & "Ref") = 0
                                                Else
                                                    RowsOB.Field(_costFieldName & "Ref") = CRound(CDec(RowsOB.Field(_costFieldName)) / _refRate, 2)
                                                End If
                                            Else
                                                RowsOB.Field(_costFieldName) = GetCost(_rowOB, _
                                                RowsOB.Field(If(_isDDMovement AndAlso _docName <> "DDProduction", "IDSenderStore", _storeIDName)), False, ReceiverCost)
                                                RowsOB.Field(_costFieldName & "Ref") = ReceiverCost
                                            End If
                                        Else
                                            RowsOB.Field(_costFieldName) = cost
                                            RowsOB.Field(_costFieldName & "Ref") = ReceiverCost
                                        End If
                                    End If

                                End If
                            ' R rows never get costs here: a receiver edit goes to every detail's
                            ' IDReceiverStore, and a sender edit goes to the row's IDSenderStore.
                            Case "R"
                                If txtExpr = "IDDRStore" Then
                                    detOB = Doc.CachedRows(_rowName, "Next")
                                    detOB.FirstRec()
                                    If detOB.EOF Then
                                        Doc.FreeCachedRows(_rowName, "Next")
                                    Else

                                        While Not detOB.EOF

                                            detOB.Field("IDReceiverStore") = storeID
                                            detOB.Requery()
                                            detOB.NextRec()

                                        End While
                                    End If
                                    detOB = Nothing
                                Else
                                    RowsOB.Field("IDSenderStore") = storeID
                                End If
                            ' Plain rows take the store in their own store field for a receiver
                            ' edit, and in IDSenderStore otherwise.
                            Case Else
                                If txtExpr = "IDDRStore" Then
                                    RowsOB.Field(_storeIDName) = storeID
                                    ' On CDReceipts, the counterpart field is kept equal; for
                                    ' example, an IDSenderStore field also sets IDReceiverStore.
                                    If _docType = "CDReceipts" Then
                                        If InStr(_storeIDName, "Sender") > 0 Then
                                            RowsOB.Field(Replace(_storeIDName, "Sender", "Receiver", 1, -1, CompareMethod.Text)) = storeID
                                        ElseIf InStr(_storeIDName, "Receiver") > 0 Then
                                            RowsOB.Field(Replace(_storeIDName, "Receiver", "Sender", 1, -1, CompareMethod.Text)) = storeID
                                        End If
                                    End If
                                Else
                                    RowsOB.Field("IDSenderStore") = storeID
                                End If
                                ' The cost is skipped when a DD movement's receiver edit lands on
                                ' IDReceiverStore, as well as for lines credited by old ones.
                                If _fillCost AndAlso _
                                Not (_isDDMovement AndAlso txtExpr = "IDDRStore" AndAlso _storeIDName = "IDReceiverStore") _
                                AndAlso _
                                CInt(RowsOB.Field("@IsCreditByOld")) = 0 Then


                                    Rem 2001-11-06  σβησιμο ποσοτητας αν πολλαπλα τιμολογια
                                    RowsOB.Field("@StockRes") = Nothing
                                    RowsOB.Field("@AltStockRes") = Nothing

                                    Rem 2001-11-06
                                    RowsOB.Field("@BQuantity") = Nothing
                                    RowsOB.Field("@OrigQ") = RowsOB.Field("BaseQuantity")

                                    ' Plain rows cost against storeID directly and write the
                                    ' reference cost to the Ref field.
                                    RowsOB.Field(_costFieldName) = GetCost(_rowOB, storeID, False, ReceiverCost)
                                    RowsOB.Field(_costFieldName & "Ref") = ReceiverCost
                                End If
                        End Select

                        ' When reserve rows are used, every reserve entry of the current row takes
                        ' storeID as IDDRStore, whichever header field was edited.
                        If _useDRStockReserve Then
                            detOB = Doc.CachedRows(_rowName, "DRStockReserve")
                            detOB.FirstRec()
                            If detOB.EOF Then
                                Doc.FreeCachedRows(_rowName, "DRStockReserve")
                            Else

                                While Not detOB.EOF

                                    ' Each reserve entry is requeried before the next one is read,
                                    ' as with the detail rows.
                                    detOB.Field("IDDRStore") = storeID
                                    detOB.Requery()
                                    detOB.NextRec()

                                End While
                            End If
                            detOB = Nothing
                        End If
                        RowsOB.NextRec()

                    End While
                    ' These flags are only raised when rows were actually walked, so the caller
                    ' knows to reload the rows and the grid.
                    _needRowRequery = True
                    _needRefreshBrowser = True
                End If
            End If
            RowsOB = Nothing
        End If

        ' Clearing the error here lets normal completion fall through the label with Err.Number at
        ' 0.
        Err.Clear()
Error_Renamed:
        ' Any error caught by the jump leaves a nonzero number, and that marks the call as failed.
        Dim failed As Boolean = Err.Number <> 0

        Call FuncOut("VDRStore")
        ' True means no error, including the cases where nothing was changed.
        Return Not failed
    End Function

End Class
