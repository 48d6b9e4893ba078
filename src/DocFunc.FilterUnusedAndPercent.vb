' Two document commands for DocFunc. FilterUnused asks for a date and builds a SQL condition of
' NOT EXISTS subqueries from DocData's row-link info and its link fields. It puts that condition
' on the filter of DocData or its parent, keeping the filter it first found in static variables so
' that repeated runs replace their own condition instead of stacking it. ComputePercentAmount asks
' for a percentage and scales Amount, the gross amount and the unit price of the current or
' selected rows, then runs FillCompletionRows when enabled and VAmount on each row. Option Compare
' Text makes the string tests here, such as Select Case Table, = "D" and the "CatRel" check,
' case-insensitive.
Option Compare Text
Imports System.Globalization
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ScriptProxy.UIStrings
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Microsoft.VisualBasic.Interaction

Partial Public Class DocFunc

    'Boolean - Public Function(Form: Doc) 
    Public Function FilterUnused() As Boolean
        Dim objFieldProp As ISAFField
        Dim where As String = ""
        Dim zDate As String = ""
        Dim newFilterSet As Boolean
        Dim valTable As String = ""
        Dim obj As ISAFObject
        Dim zParams As ISAFParams
        Dim objArray(,) As Object
        Dim x As Object
        Dim i As Integer
        ' Static, so it is kept per DocFunc instance across calls. It holds the filter that was in
        ' place before the first run and is reused later, so each new condition replaces the
        ' previous one instead of piling up.
        Static existFilter As String = ""
        ' Set after the first filter is applied and never cleared here, so existFilter is captured
        ' only once.
        Static cfChanged As Boolean
        Dim Fvalue As String
        Dim Table As String
        FuncIn("FilterUnused")

        On Error GoTo FilterUnusedErr
        zParams = SAFServer.newISAFParams()
        ' Asks for date-format input. An empty or invalid entry leaves zDate empty, which selects
        ' the undated branch below.
        ParamsValue(zParams, New String() {SStr(safStrings.str_Date), "DateFormat"}) = True
        If Doc.InputBox(zParams, SAFMsgBoxStyle.vbOKCancel, SStr(safStrings.str_LastUsed)) Then
            Doc.StatusMsg(SStr(safStrings.str_SettingFilter))
            If IsDate(ParamsValue(zParams, New String() {SStr(safStrings.str_Date)})) Then
                zDate = SQLDate(CDate(ParamsValue(zParams, New String() {SStr(safStrings.str_Date)})), False, False)
            End If

            ' Op onderliggende tabellen *UI* controleren
            x = DocData.Attributes(ISAFObjectAttributeEnum.safAttrDBRowsInfo)
            ' Each row of this two-dimensional array is read as (table name, linking field, flag),
            ' and UBound gives the index of the last row.
            objArray = x
            If Len(zDate) > 0 Then
                If Not x Is Nothing Then
                    For i = 0 To UBound(x)
                        Table = objArray(i, 0)
                        Fvalue = objArray(i, 1)
                        ' For flagged tables, a row only counts as a use when its document is
                        ' dated on or after the chosen date, so older use still lets the record
                        ' through.
                        If CBool(objArray(i, 2)) Then 'Something is completed in the detail, so remove those lines
                            valTable = ""
                            Select Case Table
                                ' These row tables reach GDocument through the column chosen here,
                                ' and the subquery joins to it to read DocDate.
                                Case "DDStoreDRow", "GUDocumentRow", "PDInvoiceRow", "PDOrderRow", "SDInvoiceRow", "SDOrderRow"
                                    valTable = "IDDoc"
                                Case "BDBookingORow"
                                    valTable = "IDBDBookingO"
                                Case "CADocRow"
                                    valTable = "IDCADocument"
                                Case "WDocumentRow"
                                    valTable = "IDWDocument"
                                Case "VDVoucherRow"
                                    valTable = "IDVDVoucher"
                                Case "BBookingRow"
                                    'Special case for BBookingRow, you need to check the BBooking master row and not the BBookingRow
                                    where = where & " AND Not Exists (SELECT * FROM BBookingRow X" & i & _
                                        " INNER JOIN BBooking Y" & i & " ON X" & i & ".IDBBooking=Y" & i & ".ID " & _
                                        "WHERE X" & i & "." & Fvalue & " = " & _docType & ".ID" & _
                                        " AND Y" & i & ".DocDate >= " & zDate & ")"
                            End Select
                            If valTable <> "" Then
                                where = where & " AND Not Exists (SELECT * FROM " & Table & " X" & i & _
                                    " INNER JOIN GDocument XX" & i & " ON X" & i & "." & valTable & " = XX" & i & ".ID " & _
                                    " WHERE X" & i & "." & Fvalue & " = " & _docType & ".ID" & _
                                    " AND XX" & i & ".DocDate >= " & zDate & ")"
                            Else
                                ' Tables without a header column from the list are checked on
                                ' their own DocDate field. The clause is skipped when the object
                                ' has no such field.
                                obj = SAFServer.NewObject(Table)
                                newFilterSet = obj.Fields.Exists("DocDate")
                                If newFilterSet Then
                                    where = where & " AND Not Exists (SELECT * FROM " & Table & " X" & i & _
                                        " WHERE X" & i & "." & Fvalue & " = " & _docType & ".ID" & _
                                        " AND X" & i & ".DocDate >= " & zDate & ")"
                                End If
                            End If

                        Else
                            ' Unflagged tables are tested without the date. A record counts as
                            ' used while any balance row for it has a non-zero total, so Quantity
                            ' 5 with RQuantity -5 sums to 0 and does not block it.
                            If Table = "DCurBalanceStore" Then
                                where = where & " AND Not Exists (SELECT * FROM DCurBalanceStore X" & i & " WHERE " & _
                                    "Quantity + RQuantity + PQuantity + AltQuantity + PAltQuantity + RAltQuantity + AmountBase + AmountRef <> 0 AND X" & i & "." & Fvalue & " = " & _docType & ".ID)"
                            ElseIf Table = "DCurDRStockReserve" Then
                                where = where & " AND Not Exists (SELECT * FROM DCurDRStockReserve X" & i & " WHERE " & _
                                    "Quantity + RQuantity + PQuantity + AltQuantity + RAltQuantity + PAltQuantity <> 0 AND X" & i & "." & Fvalue & " = " & _docType & ".ID)"
                            ElseIf Table = "DCurPosBalance" Then
                                where = where & " AND Not Exists (SELECT * FROM DCurPosBalance X" & i & " WHERE " & _
                                    "Quantity + PackageQuantity <> 0 AND X" & i & "." & Fvalue & " = " & _docType & ".ID)"
                            End If
                        End If
                    Next
                End If
            Else
                ' Without a date, any flagged row that references the record counts as a use.
                If Not x Is Nothing Then
                    For i = 0 To UBound(objArray)
                        If objArray(i, 2) Then
                            where = where & " AND Not Exists (SELECT * FROM " & CStr(objArray(i, 0)) & " X" & i & _
                                " WHERE X" & i & "." & CStr(objArray(i, 1)) & " = " & _docType & ".ID)"
                        End If
                    Next
                End If

                ' After the For loop, i is one past the last row, or 0 when there was no row info.
                ' The aliases added here therefore continue the X numbering without clashing, and
                ' i is advanced by hand for each clause.
                For Each objFieldProp In DocData.Fields
                    ' Only fields with these type and link-attribute values are treated as
                    ' references back from LinkObject.
                    If objFieldProp.FType = 1000 AndAlso objFieldProp.LinkAttributes = 8195 Then
                        If Right(objFieldProp.LinkObject, 6) <> "CatRel" Then  'Exclude Category relations to avoid errors
                            where = where & " AND Not Exists (SELECT * FROM " & objFieldProp.LinkObject & " X" & i & " WHERE " & _
                                "X" & i & "." & objFieldProp.LinkProperty.Name & " = " & _docType & ".ID)"
                            i += 1
                        End If
                    End If
                Next
                ' Also excludes records whose ID is stored as the value of an ID-type user option
                ' on this table. The ID is cast to nvarchar so it can be compared with OptValue.
                where = where & " AND Not Exists (SELECT * FROM SAFOptionList X" & i & ", SAFUserOption Y" & i & _
                    " WHERE X" & i & ".TableName = '" & _docType & "' AND X" & i & ".Type = 'ID' AND X" & i & ".Category = Y" & i & ".Category" & _
                    " AND X" & i & ".Name = Y" & i & ".Name  AND Y" & i & ".OptValue = cast(" & _docType & ".ID as nvarchar(255)))"
            End If


            ' In the undated branch the option clause means where is never empty. In the dated
            ' branch it can be empty, and then the filter is left as it is.
            If Len(where) > 0 Then
                ' Drops the leading " AND " (five characters) and wraps the rest in braces, so "
                ' AND Not Exists (...)" becomes "{Not Exists (...)}".
                where = "{" & Mid(where, 6) & "}"
                ' 30**
                If DocData.Parent Is Nothing Then
                    If Not cfChanged Then
                        existFilter = Trim(DocData.Filter)
                    End If
                    ' The saved filter is only prepended while a filter is still set, so saved "A"
                    ' gives "(A) AND {...}". If the filter has since been cleared, only the new
                    ' condition is applied.
                    If Trim(existFilter) <> "" AndAlso Trim(DocData.Filter) <> "" Then
                        where = "(" & existFilter & ") AND " & where
                    End If
                    DocData.Filter = where
                Else
                    If Not cfChanged Then
                        existFilter = Trim(DocData.Parent.Filter)
                    End If
                    If Trim(existFilter) <> "" AndAlso Trim(DocData.Parent.Filter) <> "" Then
                        where = "(" & existFilter & ") AND " & where
                    End If
                    DocData.Parent.Filter = where
                End If
                cfChanged = True
                ' ** 30    (kan ook met een velden test extra, maar dan moet je die velden in de filter laten staan!)
            End If

            ' Reloads all views so that the new filter takes effect.
            Doc.CmdExecute("cmdViewRefreshAll", Nothing, False)
            Doc.StatusMsg("")
        End If

' Reached both on normal completion and on cancel, and both return True.
FilterUnusedEnd:

        FuncOut("FilterUnused")
        FilterUnused = True
        Exit Function

FilterUnusedErr:
        ' Any runtime error lands here, and the result stays False.
        Doc.MsgBox(SStr(safStrings.str_Error) + Err.Description, SAFMsgBoxStyle.vbOKOnly, "", Nothing)
        Doc.StatusMsg("")
        FuncOut("FilterUnused")
        Exit Function

    End Function

    'Boolean - Public Function(Form: Doc) 40010070
    Public Function ComputePercentAmount() As Boolean
        Dim LastRec As Object
        Dim zParams As ISAFParams
        Dim amountDiscountP As Decimal
        Dim strAmountDiscountP As String
        Dim rowOBTemp As ISAFObject
        Dim StartLoop As Integer
        Dim EndLoop As Integer
        Dim i As Integer

        On Error GoTo errMsg
        ' Nothing can be changed when no row is current.
        If _rowOB.EOF Then
            ComputePercentAmount = False
            Exit Function
        End If

        zParams = SAFServer.newISAFParams()
        ParamsValue(zParams, New String() {SStr(safStrings.str_Percent)}) = 0
        If Doc.InputBox(zParams, SAFMsgBoxStyle.vbOKCancel, SStr(safStrings.str_AmountDiscount)) Then
            strAmountDiscountP = Convert.ToString(ParamsValue(zParams, New String() {SStr(safStrings.str_Percent)}))
            ' Both '.' and ',' become the current culture's decimal separator, so "12,5" and
            ' "12.5" both give 12.5. A value containing both, such as one with grouping, fails in
            ' CDec and goes to errMsg.
            strAmountDiscountP = Replace(strAmountDiscountP, ".", NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
            strAmountDiscountP = Replace(strAmountDiscountP, ",", NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
            amountDiscountP = CDec(strAmountDiscountP)

            ' The position is saved because the loop moves _rowOB through the selection.
            LastRec = _rowOB.Bookmark
            If Doc.SelBookmarks.Count = 0 Then
                StartLoop = -1 'Reken de current row
            Else
                StartLoop = 0
            End If


            ' With no selection this is -1, so the loop runs once, at -1, on the current row.
            ' Otherwise it walks through each selected bookmark.
            EndLoop = Doc.SelBookmarks.Count - 1

            For i = StartLoop To EndLoop
                If i > -1 Then
                    _rowOB.Bookmark = Doc.SelBookmarks(i)
                End If
                ' rowOBTemp refers to the same row object, and its amounts are stored in fields
                ' before the row is changed.
                rowOBTemp = _rowOB
                _oldAmount = rowOBTemp.Field("Amount")
                _oldBrutoAmount = rowOBTemp.Field(_grossAmountField)
                ' A row of type "D" is not changed itself. Instead, every row from the "Next"
                ' cache for this row set is scaled the same way.
                If CStr(rowOBTemp.Field(_compTypeName)) = "D" Then
                    Dim oTemp As ISAFObject
                    oTemp = Doc.CachedRows(_rowName, "Next")
                    oTemp.FirstRec()
                    While Not oTemp.EOF
                        ' Scales by 1 + p/100 and rounds to 2 decimals, so p = -10 turns 200.00
                        ' into 180.00.
                        oTemp.Field("Amount") = CRound(CDec(oTemp.Field("Amount")) * (1 + amountDiscountP / 100), 2)
                        oTemp.Field(_grossAmountField) = CRound(CDec(oTemp.Field(_grossAmountField)) * (1 + amountDiscountP / 100), 2)
                        ' The price is Amount divided by BaseQuantity at unit-price accuracy, for
                        ' example 180 / 4 = 45. A zero quantity copies Amount instead of dividing
                        ' by zero.
                        If CDec(oTemp.Field("BaseQuantity")) = 0 Then
                            oTemp.Field(_priceField) = oTemp.Field("Amount")
                        Else
                            oTemp.Field(_priceField) = CRound(CDec(oTemp.Field("Amount")) / CDec(oTemp.Field("BaseQuantity")), GetUnitPriceAccuracy())
                        End If
                        If _useIntrastat Then
                            oTemp.Field("StatAmount") = oTemp.Field("Amount")
                        End If
                        oTemp.NextRec()
                    End While
                    oTemp = Nothing
                Else
                    ' Applies the same scaling and price recalculation to the row itself.
                    rowOBTemp.Field("Amount") = CRound(CDec(rowOBTemp.Field("Amount")) * (1 + amountDiscountP / 100), 2)
                    rowOBTemp.Field(_grossAmountField) = CRound(CDec(rowOBTemp.Field(_grossAmountField)) * (1 + amountDiscountP / 100), 2)
                    If CDec(rowOBTemp.Field("BaseQuantity")) = 0 Then
                        rowOBTemp.Field(_priceField) = rowOBTemp.Field("Amount")
                    Else
                        rowOBTemp.Field(_priceField) = CRound(CDec(rowOBTemp.Field("Amount")) / CDec(rowOBTemp.Field("BaseQuantity")), GetUnitPriceAccuracy())
                    End If
                    If _useIntrastat Then
                        rowOBTemp.Field("StatAmount") = rowOBTemp.Field("Amount")
                    End If
                End If
                rowOBTemp = Nothing
                ' Both fields are set before each call, so FillCompletionRows runs once for each
                ' processed row.
                If _useCompletionFill Then 'Check if the extra fields are already filled in before doing an automatic fill
                    _oldQuantity = 0
                    _doCompletionFill = True
                    FillCompletionRows()
                End If
                ' VAmount runs for each processed row after its values have changed.
                Call VAmount()
            Next

            ' Goes back to the row that was current before the loop, then redraws the Amount
            ' column.
            _rowOB.Bookmark = LastRec
            Doc.RefreshBrowser(_rowName + ".Amount")
        Else
            'User pressed cancel
            ComputePercentAmount = False
            Exit Function
        End If

errMsg:
        ' Normal completion also falls through to this label, so both success and errors return
        ' True.
        ComputePercentAmount = True

    End Function

End Class
