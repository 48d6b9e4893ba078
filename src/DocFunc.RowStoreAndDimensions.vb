' When a store, department, worker or project value changes, these methods push it into the
' document rows. VDRStoreRow works on the current row of _rowOB. It hands the store to the row's
' "Next" sub-rows and to its DRStockReserve rows, and can recompute cost. VGRDepartment, VWorker
' and VGRProject each take an ID from DocData and, once confirmed, write it into every row and
' into the sub-rows of composite rows. Every method returns True, even after an error, and reports
' through the _need… flags. Option Compare Text makes each string comparison here
' case-insensitive, including the Select Case labels.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFParser
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFWages
Imports Mellaria.SAF.SAFAccount
Imports Mellaria.SAF.ServFunctions

Partial Public Class DocFunc

    Function VDRStoreRow() As Boolean
        ' value and refValue add up sub-row costs and reference costs for a composite parent, and
        ' rowRefValue carries one sub-row's reference cost from GetCost into its "Ref" field.
        Dim value As Decimal
        Dim refValue As Decimal
        Dim rowRefValue As Decimal

        FuncIn("VDRStoreRow")

        ' Any runtime error jumps past the rest of the method, so FillStockRes, FillBookedBalance
        ' and _needRefreshRow are skipped, yet the result is still True.
        On Error GoTo StdExitPoint

        Dim tempStateID As Integer

        ' The edited cell's expression names the field to use, unless it lacks "store", in which
        ' case the method falls back to _storeIDName.
        Dim newState As String = Doc.Cell.xExpr

        If InStr(newState, "store", CompareMethod.Text) = 0 Then
            newState = _storeIDName
        End If
        With _rowOB
            ' A store value of 0 skips all propagation and costing, but FillStockRes and
            ' FillBookedBalance below still run with tempStateID = 0.
            If CInt(.Field(newState)) Then

                tempStateID = CInt(.Field(newState))

                ' The component type picks how the store reaches sub-rows: C and D always, A and P
                ' only for the sender store, R only for the receiver store.
                Select Case CStr(.Field(_compTypeName))
                    Case "C", "D"
                        With Doc.CachedRows(_rowName, "Next")
                            .FirstRec()
                            Do Until .EOF

                                ' In movement documents both store IDs are copied from the parent
                                ' row, not the edited value alone.
                                If _isDDMovement Then
                                    .Field(_storeIDName) = _rowOB.Field(_storeIDName)
                                    .Field("IDSenderStore") = _rowOB.Field("IDSenderStore")
                                Else
                                    .Field(_storeIDName) = tempStateID
                                End If

                                ' Comparing with False means the row's @IsCreditByOld field must
                                ' be zero. Sub-rows are costed at the sender store in movements
                                ' and at the row's store otherwise.
                                If _fillCost = True AndAlso CInt(.Field("@IsCreditByOld")) = False Then
                                    ' The cached stock fields are cleared and @OrigQ is reset to
                                    ' BaseQuantity before GetCost runs, so costing starts from the
                                    ' current quantity.
                                    .Field("@StockRes") = Nothing
                                    .Field("@AltStockRes") = Nothing
                                    .Field("@BQuantity") = Nothing
                                    .Field("@OrigQ") = .Field("BaseQuantity")
                                    .Field(_costFieldName) = GetCost(Doc.CachedRows(_rowName, "Next"), CInt(.Field(If(_isDDMovement, "IDSenderStore", _storeIDName))), False, rowRefValue)
                                    .Field(_costFieldName & "Ref") = rowRefValue

                                    ' Running totals for the parent: sub-row costs of 10 and 15.5
                                    ' give value = 25.5.
                                    value = value + CDec(.Field(_costFieldName))
                                    refValue = refValue + rowRefValue
                                End If

                                ' Each sub-row is requeried after its writes and before moving to
                                ' the next one.
                                .Requery(, False, False)
                                .NextRec()
                            Loop
                        End With
                        ' The parent row is costed only after its sub-rows, because a non-P parent
                        ' takes their sums.
                        If _fillCost = True AndAlso CInt(.Field("@IsCreditByOld")) = False Then
                            .Field("@StockRes") = Nothing
                            .Field("@AltStockRes") = Nothing
                            .Field("@BQuantity") = Nothing
                            .Field("@OrigQ") = .Field("BaseQuantity")
                            If CStr(.Field("ArticleType")) = "P" Then
                                ' In DDProduction, a P row's reference cost is its cost divided by
                                ' _refRate and rounded to 2 places. For example, 150 / 1.5 gives
                                ' 100.00, and a zero rate gives 0 instead of dividing by zero.
                                If _docName = "DDProduction" Then
                                    .Field(_costFieldName) = GetProductionCost(_rowOB, .Field(_storeIDName))
                                    If _refRate = 0 Then
                                        .Field(_costFieldName & "Ref") = 0
                                    Else
                                        .Field(_costFieldName & "Ref") = CRound(CDec(.Field(_costFieldName)) / _refRate, 2)
                                    End If
                                Else
                                    ' Outside DDProduction, a P row is costed on its own by
                                    ' GetCost, and the sub-row sums are not used.
                                    .Field(_costFieldName) = GetCost(_rowOB, CInt(.Field(If(_isDDMovement AndAlso _docName <> "DDProduction", "IDSenderStore", _storeIDName))), False, refValue)
                                    .Field(_costFieldName & "Ref") = refValue
                                End If
                            Else
                                ' Any other article type takes the sums from the sub-row loop.
                                .Field(_costFieldName) = value
                                .Field(_costFieldName & "Ref") = refValue
                            End If
                        End If
                        ' C and D rows hand the store to their sub-rows and then, once costed,
                        ' clear their own store field to 0.
                        .Field(newState) = 0

                    Case "A", "P"
                        ' A and P rows pass the store to sub-rows only when the edited field is
                        ' IDSenderStore, and then they cost every sub-row at that same store.
                        If newState = "IDSenderStore" Then
                            With Doc.CachedRows(_rowName, "Next")
                                .FirstRec()
                                Do Until .EOF

                                    .Field("IDSenderStore") = tempStateID

                                    If _fillCost = True AndAlso CInt(.Field("@IsCreditByOld")) = False Then
                                        .Field("@StockRes") = Nothing
                                        .Field("@AltStockRes") = Nothing
                                        .Field("@BQuantity") = Nothing
                                        .Field("@OrigQ") = .Field("BaseQuantity")
                                        .Field(_costFieldName) = GetCost(Doc.CachedRows(_rowName, "Next"), tempStateID, False, rowRefValue)
                                        .Field(_costFieldName & "Ref") = rowRefValue

                                        value = value + CDec(.Field(_costFieldName))
                                        refValue = refValue + rowRefValue
                                    End If

                                    .Requery(, False, False)
                                    .NextRec()
                                Loop
                            End With

                            If _fillCost = True AndAlso CInt(.Field("@IsCreditByOld")) = False Then
                                .Field("@StockRes") = Nothing
                                .Field("@AltStockRes") = Nothing
                                .Field("@BQuantity") = Nothing
                                .Field("@OrigQ") = .Field("BaseQuantity")
                                If CStr(.Field("ArticleType")) = "P" Then
                                    If _docName = "DDProduction" Then
                                        .Field(_costFieldName) = GetProductionCost(_rowOB, .Field(_storeIDName))
                                        If _refRate = 0 Then
                                            .Field(_costFieldName & "Ref") = 0
                                        Else
                                            .Field(_costFieldName & "Ref") = CRound(CDec(.Field(_costFieldName)) / _refRate, 2)

                                        End If
                                    Else
                                        .Field(_costFieldName) = GetCost(_rowOB, CInt(.Field(If(_isDDMovement AndAlso _docName <> "DDProduction", "IDSenderStore", _storeIDName))), False, refValue)
                                        .Field(_costFieldName & "Ref") = refValue

                                    End If

                                Else
                                    .Field(_costFieldName) = value
                                    .Field(_costFieldName & "Ref") = refValue
                                End If
                            End If
                            ' As with C and D, the parent's own sender store is cleared once the
                            ' sub-rows hold it.
                            .Field(newState) = 0
                        End If

                    Case "R"
                        ' R rows only copy the receiver store to sub-rows and clear their own; no
                        ' cost is computed.
                        If newState = "IDReceiverStore" Then
                            With Doc.CachedRows(_rowName, "Next")
                                .FirstRec()
                                Do Until .EOF

                                    .Field("IDReceiverStore") = tempStateID

                                    .Requery(, False, False)
                                    .NextRec()
                                Loop
                            End With
                            .Field(newState) = 0
                        End If

                    Case Else
                        If _fillCost Then
                            ' For plain rows in a movement, a receiver-store edit leaves cost
                            ' untouched, and any other edit costs the row at the new store value.
                            If _isDDMovement AndAlso newState = "IDReceiverStore" Then

                            Else

                                If CInt(.Field("@IsCreditByOld")) = False Then
                                    .Field("@StockRes") = Nothing
                                    .Field("@AltStockRes") = Nothing
                                    .Field("@BQuantity") = Nothing
                                    .Field("@OrigQ") = .Field("BaseQuantity")
                                    .Field(_costFieldName) = GetCost(_rowOB, tempStateID, False, refValue)
                                    .Field(_costFieldName & "Ref") = refValue
                                End If
                            End If
                        End If
                End Select

                ' Stock-reserve rows take the new store for every component type when
                ' _useDRStockReserve is set.
                If _useDRStockReserve Then
                    With Doc.CachedRows(_rowName, "DRStockReserve")
                        .FirstRec()
                        Do Until .EOF
                            .Field("IDDRStore") = tempStateID
                            .Requery(, False, False)
                            .NextRec()
                        Loop
                    End With
                End If
            End If

            ' Stock reservation is refilled for every edit except a receiver-store edit in a
            ' movement. It uses tempStateID, which is 0 when the store is empty.
            If Not (_isDDMovement And newState = "IDReceiverStore") Then
                FillStockRes(_rowOB, tempStateID, True)
            End If

            ' The booked balance is refreshed on every path that gets this far.
            FillBookedBalance(_rowOB)
        End With
        _needRefreshRow = True

StdExitPoint:

        FuncOut("VDRStoreRow")

        ' The result is True on every path, so callers cannot detect failure from it.
        VDRStoreRow = True
    End Function

    'Proc: VGRDepartment
    Function VGRDepartment() As Boolean

        ' An empty row set does nothing. Otherwise the department ID is written to every row only
        ' if the user option or the user agrees.
        FuncIn("VGRDepartment")

        On Error GoTo StdExitPoint

        Dim tempID As Integer
        Dim useStockReserve As Boolean

        With _rowOB
            If .Count > 0 Then
                ' An "AskRegister" value of "AlwaysYes" applies without asking and "AlwaysNo"
                ' never applies. Any other value, including an empty one, asks the user: the
                ' prompt offers to fill rows when the header ID is non-zero and to clear them when
                ' it is 0.
                Select Case Trim(_SAFConnect.GetUserOption(_userID, _docType, "AskRegister", "", False))
                    Case "AlwaysYes"
                        useStockReserve = True
                    Case "AlwaysNo"
                        useStockReserve = False
                    Case Else
                        If Doc.MsgBox(UIStrings.SStr(If(CInt(DocData.Field("IDGRDepartment")) <> 0, UIStrings.safStrings.str_AskFillRows, UIStrings.safStrings.str_AskClearRows2), UIStrings.SStr(UIStrings.safStrings.str_Departments)), SAFMsgBoxStyle.vbYesNo, "") = SAFMsgBoxResult.vbYes Then
                            useStockReserve = True
                        End If
                End Select
                If useStockReserve Then
                    ' A header ID of 0 is written as well, which clears the department on every
                    ' row.
                    tempID = CInt(DocData.Field("IDGRDepartment"))
                    .FirstRec()
                    Do Until .EOF
                        Select Case CStr(.Field(_compTypeName))
                            ' Composite rows also pass the ID to their "Next" sub-rows. An empty
                            ' sub-row set is released from the cache instead of being walked.
                            Case "C", "D", "A", "R", "P"

                                With Doc.CachedRows(_rowName, "Next")
                                    .FirstRec()
                                    If .EOF Then
                                        Doc.FreeCachedRows(_rowName, "Next")
                                    Else
                                        Do Until .EOF

                                            .Field(_depIDName) = tempID
                                            .Requery(, False, False)
                                            .NextRec()
                                        Loop
                                    End If
                                End With
                        End Select
                        .Field(_depIDName) = tempID
                        ' In CDReceipts the matching field on the other side gets the same ID. If
                        ' the field name is IDSenderX, then IDReceiverX is also set. A name with
                        ' neither word sets no second field.
                        If _docType = "CDReceipts" Then
                            If InStr(_depIDName, "Sender", vbTextCompare) > 0 Then
                                .Field(Replace(_depIDName, "Sender", "Receiver", 1, -1, vbTextCompare)) = tempID
                            ElseIf InStr(_depIDName, "Receiver", vbTextCompare) > 0 Then
                                .Field(Replace(_depIDName, "Receiver", "Sender", 1, -1, vbTextCompare)) = tempID
                            End If
                        End If
                        .NextRec()
                    Loop
                    ' Flags that the row set must be requeried and the browser refreshed once the
                    ' caller regains control.
                    _needRowRequery = True
                    _needRefreshBrowser = True
                End If
            End If
        End With
StdExitPoint:
        ' A failing option read, prompt or field write ends here without setting the refresh
        ' flags, and the result is still True.
        FuncOut("VGRDepartment")

        VGRDepartment = True
    End Function

    'Proc: VWorker
    Function VWorker() As Boolean

        ' Follows the same confirm-and-propagate steps as VGRDepartment, using IDWorker from the
        ' header and the field named by _workerIDName.
        FuncIn("VWorker")

        On Error GoTo StdExitPoint

        Dim tempID As Integer
        Dim useStockReserve As Boolean

        With _rowOB
            If .Count > 0 Then
                Select Case Trim(_SAFConnect.GetUserOption(_userID, _docType, "AskRegister", "", False))
                    Case "AlwaysYes"
                        useStockReserve = True
                    Case "AlwaysNo"
                        useStockReserve = False
                    Case Else
                        ' The prompt names workers and depends on whether the header IDWorker is
                        ' non-zero.
                        If Doc.MsgBox(UIStrings.SStr(If(CInt(DocData.Field("IDWorker")) <> 0, UIStrings.safStrings.str_AskFillRows, UIStrings.safStrings.str_AskClearRows2), UIStrings.SStr(UIStrings.safStrings.str_Workers)), SAFMsgBoxStyle.vbYesNo, "") = SAFMsgBoxResult.vbYes Then
                            useStockReserve = True
                        End If
                End Select
                If useStockReserve Then
                    ' A header worker of 0 clears the worker on every row and sub-row.
                    tempID = CInt(DocData.Field("IDWorker"))
                    .FirstRec()
                    Do Until .EOF
                        Select Case CStr(.Field(_compTypeName))
                            Case "C", "D", "A", "R", "P"

                                With Doc.CachedRows(_rowName, "Next")
                                    .FirstRec()
                                    If .EOF Then
                                        ' A composite row with no sub-rows has its empty "Next"
                                        ' cache released.
                                        Doc.FreeCachedRows(_rowName, "Next")
                                    Else
                                        Do Until .EOF

                                            .Field(_workerIDName) = tempID
                                            .Requery(, False, False)
                                            .NextRec()
                                        Loop
                                    End If
                                End With
                        End Select
                        .Field(_workerIDName) = tempID
                        ' The Sender/Receiver mirroring applies only when _docType is CDReceipts.
                        If _docType = "CDReceipts" Then
                            If InStr(_workerIDName, "Sender", vbTextCompare) > 0 Then
                                .Field(Replace(_workerIDName, "Sender", "Receiver", 1, -1, vbTextCompare)) = tempID
                            ElseIf InStr(_workerIDName, "Receiver", vbTextCompare) > 0 Then
                                .Field(Replace(_workerIDName, "Receiver", "Sender", 1, -1, vbTextCompare)) = tempID
                            End If
                        End If
                        .NextRec()
                    Loop
                    ' The refresh flags are set only when the ID was actually written.
                    _needRowRequery = True
                    _needRefreshBrowser = True
                End If
            End If
        End With
StdExitPoint:
        FuncOut("VWorker")

        VWorker = True
    End Function

    'Proc: VGRProject
    Function VGRProject() As Boolean

        ' Follows the same confirm-and-propagate steps, using IDGRProject from the header and the
        ' field named by _projIDName.
        FuncIn("VGRProject")

        On Error GoTo StdExitPoint

        Dim tempID As Integer
        Dim useStockReserve As Boolean

        With _rowOB
            If .Count > 0 Then
                Select Case Trim(_SAFConnect.GetUserOption(_userID, _docType, "AskRegister", "", False))
                    Case "AlwaysYes"
                        useStockReserve = True
                    Case "AlwaysNo"
                        useStockReserve = False
                    Case Else
                        ' The prompt names projects and depends on whether the header IDGRProject
                        ' is non-zero.
                        If Doc.MsgBox(UIStrings.SStr(If(CInt(DocData.Field("IDGRProject")) <> 0, UIStrings.safStrings.str_AskFillRows, UIStrings.safStrings.str_AskClearRows2), UIStrings.SStr(UIStrings.safStrings.str_Projects)), SAFMsgBoxStyle.vbYesNo, "") = SAFMsgBoxResult.vbYes Then
                            useStockReserve = True
                        End If
                End Select
                If useStockReserve Then
                    ' A header project of 0 clears the project on every row and sub-row.
                    tempID = CInt(DocData.Field("IDGRProject"))
                    .FirstRec()
                    Do Until .EOF
                        Select Case CStr(.Field(_compTypeName))
                            Case "C", "D", "A", "R", "P"

                                With Doc.CachedRows(_rowName, "Next")
                                    .FirstRec()
                                    If .EOF Then
                                        ' A composite row with no sub-rows has its empty "Next"
                                        ' cache released.
                                        Doc.FreeCachedRows(_rowName, "Next")
                                    Else
                                        Do Until .EOF
                                            .Field(_projIDName) = tempID
                                            .Requery(, False, False)
                                            .NextRec()
                                        Loop
                                    End If
                                End With
                        End Select
                        .Field(_projIDName) = tempID
                        ' The Sender/Receiver mirroring applies only to CDReceipts, and at most
                        ' one mirrored field is set per row.
                        If _docType = "CDReceipts" Then
                            If InStr(_projIDName, "Sender", vbTextCompare) > 0 Then
                                .Field(Replace(_projIDName, "Sender", "Receiver", 1, -1, vbTextCompare)) = tempID
                            ElseIf InStr(_projIDName, "Receiver", vbTextCompare) > 0 Then
                                .Field(Replace(_projIDName, "Receiver", "Sender", 1, -1, vbTextCompare)) = tempID
                            End If
                        End If
                        .NextRec()
                    Loop
                    ' The refresh flags are set only after all rows have been written.
                    _needRowRequery = True
                    _needRefreshBrowser = True
                End If
            End If
        End With
StdExitPoint:
        FuncOut("VGRProject")

        ' The result is True here too, whether the rows were changed, declined or interrupted by
        ' an error.
        VGRProject = True
    End Function
End Class
