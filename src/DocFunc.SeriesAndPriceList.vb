' Validation handlers for a document row's series (lot) reservation data and for the document
' header's price list. VSeries reads the cached reserve rows under the current row and writes
' totals and the shown serial back onto the row. VSerialNo goes the other way, pushing the row's
' serial or chosen reserve ID into those cached rows and reconciling quantities. Both pick the
' child collection, DRStockReserve or DRStockReserveRel, with nearly the same test. VPriceListAsk
' keeps the price-list flags in shared fields that other pricing code reads. Option Compare Text
' makes every string comparison here case-insensitive.
Option Compare Text

Imports System.Windows.Forms
Imports Mellaria.SAF
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFAccount
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.ScriptProxy.UIStrings

Partial Public Class DocFunc

    ''' <summary>
    ''' Returns False only when a DRStockReserve row has a blank serial; the loop still finishes and
    ''' all fields are still written. An error jumps to ERR_ and returns the value set so far.
    ''' </summary>
    Public Function VSeries() As Boolean
        FuncIn("VSeries")

        ' These hold the serial details of the last live reserve row seen, and are used only when
        ' exactly one such row exists.
        Dim vStockReserveName As String = ""
        Dim vSeriesInUseName As String = ""

        ' Counter counts live (not deleted) reserve rows; vResult and sResult start at zero and
        ' sum Quantity and AltQuantity.
        Dim Counter As Integer
        Dim vResult As Decimal
        Dim sResult As Decimal
        VSeries = True

        On Error GoTo ERR_

        Dim DR As String

        With _rowOB
            ' Receipts, and production rows that are not a Next row (or when next rows are off),
            ' read DRStockReserve unless the edited cell is IDDRStockReserveRel. Example:
            ' DDProduction, _rowName "Next", _useNextRows True falls through to DRStockReserveRel.
            If _docType = "PDReceiptD" OrElse (_docType = "DDProduction" AndAlso (_rowName <> "Next" OrElse Not _useNextRows)) Then
                If Doc.Cell.xExpr <> "IDDRStockReserveRel" Then
                    DR = "DRStockReserve"
                    GoTo AFTER
                End If

            End If

            ' Store rows follow the parent document type: a PDReceiptD parent gives
            ' DRStockReserve.
            If _docType = "DDStoreDRow" Then
                If Doc.Parent("DocData").SAFType = "PDReceiptD" Then
                    DR = "DRStockReserve"
                Else
                    DR = "DRStockReserveRel"
                End If
            Else
                DR = "DRStockReserveRel"
            End If
AFTER:

            Dim reserveRows As ISAFObject
            ' Order rows read reserve rows cached under an empty row name, and only
            ' ShippedQuantity is written from the sum; the serial and quantity fields are left
            ' alone.
            If _rowName = "SDOrderRow" Then
                reserveRows = Doc.CachedRows("", DR)
                reserveRows.FirstRec()

                Do Until reserveRows.EOF
                    If Not CBool(reserveRows.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) Then
                        vResult = vResult + CDec(reserveRows.Field("Quantity"))
                        sResult = sResult + CDec(reserveRows.Field("AltQuantity"))
                    End If
                    reserveRows.NextRec()
                Loop
                reserveRows = Nothing

                .Field("ShippedQuantity") = vResult
            Else
                reserveRows = Doc.CachedRows(_rowName, DR)
                reserveRows.FirstRec()

                Do Until reserveRows.EOF
                    ' Relation rows with both quantities zero are deleted. Continue Do skips the
                    ' NextRec call for that row.
                    If DR = "DRStockReserveRel" AndAlso CDec(reserveRows.Field("Quantity")) = 0 AndAlso CDec(reserveRows.Field("AltQuantity")) = 0 Then
                        reserveRows.Delete()
                        Continue Do
                    End If

                    If Not CBool(reserveRows.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) Then
                        Counter += 1

                        vResult = vResult + CDec(reserveRows.Field("Quantity"))
                        sResult = sResult + CDec(reserveRows.Field("AltQuantity"))

                        ' Uses the same condition as the DR choice, widened to store rows. The
                        ' reserve row inherits the row's article, and owned serial rows must carry
                        ' a serial number.
                        If _docType = "PDReceiptD" OrElse (_docType = "DDProduction" AndAlso (_rowName <> "Next" OrElse Not _useNextRows) AndAlso Doc.Cell.xExpr <> "IDDRStockReserveRel") OrElse _docType = "DDStoreDRow" Then
                            reserveRows.Field(_articleIDName) = _rowOB.Field(_articleIDName)

                            If DR = "DRStockReserve" AndAlso Trim(CStr(reserveRows.Field("SerialNo"))) = "" Then
                                Doc.StatusMsg(SStr(safStrings.str_SerialNoNeeded))

                                VSeries = False
                            End If
                        End If

                        ' Each live row overwrites these values, so they only stay meaningful when
                        ' Counter ends at 1.
                        If Doc.Cell.xExpr <> "IDDRStockReserveRel" OrElse _useDRStockReserveRel Then
                            If _useDRStockReserve Then
                                vSeriesInUseName = CStr(reserveRows.Field("SerialNo"))
                                vStockReserveName = CStr(reserveRows.Field("Name"))
                            Else
                                vSeriesInUseName = CStr(reserveRows.Field("IDDRStockReserve"))
                            End If
                        ElseIf _rowName = "Next" AndAlso DR = "DRStockReserveRel" AndAlso _useDRStockReserve Then
                            vSeriesInUseName = CStr(reserveRows.Field("IDDRStockReserve"))
                        End If
                    End If
                    reserveRows.NextRec()
                Loop
                reserveRows.FirstRec()
                reserveRows = Nothing

                ' One live row puts its serial on the row; zero or several clear it. Example: two
                ' reserve rows give Counter 2, so @SerialNo becomes "" and @IDDRStockReserve
                ' becomes 0.
                If Counter = 1 Then
                    If Doc.Cell.xExpr <> "IDDRStockReserveRel" OrElse _useDRStockReserveRel Then
                        If _useDRStockReserve Then
                            .Field("@SerialNo") = vSeriesInUseName
                            .Field("@SerialName") = vStockReserveName
                        Else
                            .Field("@IDDRStockReserve") = vSeriesInUseName
                            ' Clearing the lookup field alongside the ID makes the looked-up
                            ' serial text follow the new ID.
                            .Field("@DRStockReserve#SerialNo#@IDDRStockReserve") = Nothing
                        End If
                    ElseIf _rowName = "Next" AndAlso DR = "DRStockReserveRel" AndAlso _useDRStockReserve Then
                        .Field("@IDDRStockReserve") = vSeriesInUseName
                        .Field("@DRStockReserve#SerialNo#@IDDRStockReserve") = Nothing
                    End If
                Else
                    .Field("@SerialNo") = ""
                    .Field("@SerialName") = ""
                    .Field("@IDDRStockReserve") = 0
                    .Field("@DRStockReserve#SerialNo#@IDDRStockReserve") = Nothing
                End If

                ' When the row owns its serial rows, relation rows with zero quantities are pruned
                ' too. RemoveAddedDeletedRows then runs on the collection.
                If DR = "DRStockReserve" Then
                    Dim DRR As ISAFObject = Doc.CachedRows(_rowName, "DRStockReserveRel")
                    DRR.FirstRec()

                    Do While Not DRR.EOF
                        If Not CBool(DRR.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) AndAlso CDec(DRR.Field("Quantity")) = 0 AndAlso CDec(DRR.Field("AltQuantity")) = 0 Then
                            DRR.Delete()
                        Else
                            DRR.NextRec()
                        End If
                    Loop

                    DRR.Execute("RemoveAddedDeletedRows", Nothing, 0)
                    DRR = Nothing
                End If

                ' AltQuantity is taken from the series only when _altQInSeries is set.
                If _altQInSeries Then .Field("AltQuantity") = sResult

                ' Receipts rewrite Quantity and rerun VQuantity only when the sum differs or
                ' Amount is zero; other types always do. Example: a receipt with Quantity 5, sum 5
                ' and Amount 12 is left untouched.
                If (_docType <> "PDReceiptD" OrElse (CDec(.Field("Quantity")) <> vResult OrElse CDec(.Field("Amount")) = 0)) Then
                    .Field("Quantity") = vResult
                    VQuantity()
                End If
            End If

            ' Reached on every path except SDOrderRow-independent errors; it flags the row for
            ' redisplay.
            _needRefreshRow = True
        End With

' Both normal completion and errors land here, so FuncOut always pairs with FuncIn.
ERR_:
        FuncOut("VSeries")
    End Function

    ''' <summary>
    ''' Pushes the row's serial edit into the reserve collection. VSerialNo is set to True before
    ''' WSerialNo runs, so a failed WSerialNo still returns True.
    ''' </summary>
    Public Function VSerialNo() As Boolean
        FuncIn("VSerialNo")

        Dim vDocCellName As String = ""

        On Error GoTo ERR_

        VSerialNo = True

        If Not WSerialNo() Then
            GoTo ERR_
        End If

        ' With no current cell, vDocCellName stays "" and every cell-name test below treats it as
        ' some other cell.
        If Doc.Cell IsNot Nothing Then
            vDocCellName = Doc.Cell.xExpr
        End If

        With _rowOB

            Dim DR As String
            ' Unlike VSeries, a Next row never chooses DRStockReserve here.
            If _docType = "PDReceiptD" OrElse (_docType = "DDProduction" AndAlso (_rowName <> "Next" OrElse Not _useNextRows)) Then
                If vDocCellName <> "IDDRStockReserveRel" AndAlso _rowName <> "Next" Then
                    DR = "DRStockReserve"
                    GoTo AFTER
                End If
            End If

            If _docType = "DDStoreDRow" Then
                If Doc.Parent("DocData").SAFType = "PDReceiptD" Then
                    DR = "DRStockReserve"
                Else
                    DR = "DRStockReserveRel"
                End If
            Else
                DR = "DRStockReserveRel"
            End If
AFTER:

            Dim DRStockReserve As ISAFObject = Doc.CachedRows(_rowName, DR)
            DRStockReserve.FirstRec()

            Dim serID As Integer

            ' The first branch handles rows that own their serial records (DRStockReserve). The
            ' Else branch handles rows that point at an existing reserve through
            ' @IDDRStockReserve.
            If (_docType = "PDReceiptD" OrElse (_docType = "DDProduction" AndAlso (_rowName <> "Next" OrElse Not _useNextRows))) AndAlso (vDocCellName <> "IDDRStockReserveRel" AndAlso _rowName <> "Next") _
                OrElse (_docType = "DDStoreDRow" And DR = "DRStockReserve") Then

                Dim DRStockReserveRel As ISAFObject

                ' A blank serial deletes each live owned serial row together with the relation
                ' rows whose IDDRStockReserve matches its ID, then zeroes the row's quantities.
                If Trim(CStr(_rowOB.Field("@SerialNo"))) = "" Then

                    DRStockReserve.FirstRec()

                    Do Until DRStockReserve.EOF

                        If CBool(DRStockReserve.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) Then
                            DRStockReserve.NextRec()
                        Else
                            serID = CInt(DRStockReserve.Field("ID"))

                            DRStockReserveRel = Doc.CachedRows(_rowName, "DRStockReserveRel")
                            DRStockReserveRel.FirstRec()

                            Do Until DRStockReserveRel.EOF
                                If Not CBool(DRStockReserveRel.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) AndAlso CInt(DRStockReserveRel.Field("IDDRStockReserve")) = serID Then
                                    DRStockReserveRel.Delete()
                                Else
                                    DRStockReserveRel.NextRec()
                                End If
                            Loop

                            DRStockReserveRel.Execute("RemoveAddedDeletedRows", Nothing, 0)
                            DRStockReserveRel = Nothing

                            DRStockReserve.Delete()
                        End If
                    Loop

                    .Field("@SerialName") = ""
                    .Field("@IDDRStockReserve") = 0

                    ' The Quantity change is bracketed by WQuantity before and VQuantity after,
                    ' the same order used in the other branches.
                    WQuantity()

                    .Field("@StockRes") = Nothing
                    .Field("@AltStockRes") = Nothing
                    .Field("Quantity") = 0
                    If _altQInSeries Then
                        .Field("AltQuantity") = 0
                    End If

                    VQuantity()
                Else
                    ' The serial name defaults to the serial number when it is left blank.
                    If Trim(CStr(_rowOB.Field("@SerialName"))) = "" Then
                        .Field("@SerialName") = _rowOB.Field("@SerialNo")
                    End If

                    ' The first record is reused. With none, one is added; otherwise the cursor
                    ' moves to the first live record. If all records are deleted, the first is
                    ' revived. Example: [deleted, deleted] revives the first record.
                    If DRStockReserve.EOF Then
                        DRStockReserve.AddNew()
                    ElseIf CBool(DRStockReserve.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) Then
                        Do Until DRStockReserve.EOF
                            If Not CBool(DRStockReserve.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) Then
                                Exit Do
                            Else
                                DRStockReserve.NextRec()
                            End If
                        Loop

                        If DRStockReserve.EOF Then
                            DRStockReserve.FirstRec()
                            DRStockReserve.Attributes(ISAFObjectAttributeEnum.safAttrDeleted) = False
                        End If
                    End If

                    ' The row's article, serial, name and quantities are copied onto the chosen
                    ' record.
                    DRStockReserve.Field(_articleIDName) = _rowOB.Field(_articleIDName)
                    DRStockReserve.Field("SerialNo") = _rowOB.Field("@SerialNo")
                    DRStockReserve.Field("Name") = _rowOB.Field("@SerialName")
                    DRStockReserve.Field("Quantity") = _rowOB.Field("Quantity")
                    DRStockReserve.Field("AltQuantity") = _rowOB.Field("AltQuantity")
                End If

                If DR = "DRStockReserve" Then
                    DRStockReserveRel = Doc.CachedRows(_rowName, "DRStockReserveRel")
                    DRStockReserveRel.FirstRec()

                    Do While Not DRStockReserveRel.EOF
                        If Not CBool(DRStockReserveRel.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) AndAlso CDec(DRStockReserveRel.Field("Quantity")) = 0 AndAlso CDec(DRStockReserveRel.Field("AltQuantity")) = 0 Then
                            DRStockReserveRel.Delete()
                        Else
                            DRStockReserveRel.NextRec()
                        End If
                    Loop

                    DRStockReserveRel.Execute("RemoveAddedDeletedRows", Nothing, 0)
                    DRStockReserveRel = Nothing
                End If

            Else
                ' An ID of "" or "0" means the selection was cleared. Only the record at the
                ' cursor is deleted, and quantities are zeroed only if one existed.
                If Trim(CStr(_rowOB.Field("@IDDRStockReserve"))) = "" OrElse Trim(CStr(_rowOB.Field("@IDDRStockReserve"))) = "0" Then

                    If Not DRStockReserve.EOF Then
                        DRStockReserve.Delete()
                        WQuantity()

                        .Field("@StockRes") = Nothing
                        .Field("@AltStockRes") = Nothing
                        .Field("Quantity") = 0
                        If _altQInSeries Then
                            .Field("AltQuantity") = 0
                        End If

                        VQuantity()
                    End If
                Else
                    ' The same reuse-or-add choice is made as for owned serial rows.
                    If DRStockReserve.EOF Then
                        DRStockReserve.AddNew()
                    ElseIf CBool(DRStockReserve.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) Then
                        Do Until DRStockReserve.EOF
                            If Not CBool(DRStockReserve.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) Then
                                Exit Do
                            Else
                                DRStockReserve.NextRec()
                            End If
                        Loop

                        If DRStockReserve.EOF Then
                            DRStockReserve.FirstRec()
                            DRStockReserve.Attributes(ISAFObjectAttributeEnum.safAttrDeleted) = False
                        End If
                    End If

                    DRStockReserve.Field("IDDRStockReserve") = .Field("@IDDRStockReserve")

                    ' Any nonzero value of the StockReservePreReservation user option counts as
                    ' pre-reservation.
                    Dim vPreReservation As Boolean = CInt(_SAFConnect.GetUserOption(_userID, "DRStore", "StockReservePreReservation", -1, False)) <> 0

                    ' CrDRStockReserve runs only when no available quantity is loaded. If it is
                    ' still missing after VDRStockReserve, @OrigQ and @AltOrigQ serve as the
                    ' fallback.
                    If DRStockReserve.Field("@StockReserveQ") Is Nothing Then
                        CrDRStockReserve()
                    End If

                    VDRStockReserve()

                    If DRStockReserve.Field("@StockReserveQ") Is Nothing Then
                        DRStockReserve.Field("@StockReserveQ") = .Field("@OrigQ")
                    End If
                    If DRStockReserve.Field("@AltStockReserveQ") Is Nothing Then
                        DRStockReserve.Field("@AltStockReserveQ") = .Field("@AltOrigQ")
                    End If

                    .Field("@SeriesInUse") = 1
                    .Field("@StockRes") = DRStockReserve.Field("@StockReserveQ")
                    .Field("@AltStockRes") = DRStockReserve.Field("@AltStockReserveQ")

                    ' When the row asks for more than the lot holds and _checkLotReserve is set,
                    ' the call fails, except on a deal in state "P" without pre-reservation.
                    ' Example: reserve 3, Quantity 5, DealState "P", option 0 gives no message.
                    If CDec(DRStockReserve.Field("@StockReserveQ")) < CDec(.Field("Quantity")) AndAlso _checkLotReserve Then
                        If CStr(DocData.Field("DealState")) <> "P" OrElse vPreReservation Then
                            Doc.StatusMsg(SStr(safStrings.str_QuantitySmallerThanLot))

                            VSerialNo = False
                            GoTo SKIP
                        End If
                    End If

                    ' For quantity type "S", the row quantity follows the reserve record, negated
                    ' when the available quantity is zero. Example: reserve Quantity 4 with
                    ' @StockReserveQ 0 gives -4; with 7 it gives 4.
                    If CStr(.Field("GRArticle.QuantityType")) = "S" Then
                        WQuantity()

                        If CDec(DRStockReserve.Field("@StockReserveQ")) = 0 AndAlso CDec(.Field("Quantity")) <> CDec(0 - CDec(DRStockReserve.Field("Quantity"))) Then
                            .Field("Quantity") = CDec(0 - CDec(DRStockReserve.Field("Quantity")))
                        ElseIf CDec(DRStockReserve.Field("@StockReserveQ")) <> 0 AndAlso CDec(.Field("Quantity")) <> CDec(DRStockReserve.Field("Quantity")) Then
                            .Field("Quantity") = DRStockReserve.Field("Quantity")
                        End If

                        VQuantity()

                        If _altQInSeries Then
                            WAltQuantity()

                            If CDec(DRStockReserve.Field("@AltStockReserveQ")) = 0 AndAlso CDec(.Field("AltQuantity")) <> CDec(0 - CDec(DRStockReserve.Field("AltQuantity"))) Then
                                .Field("AltQuantity") = CDec(0 - CDec(DRStockReserve.Field("AltQuantity")))
                            ElseIf CDec(DRStockReserve.Field("@AltStockReserveQ")) <> 0 AndAlso CDec(.Field("AltQuantity")) <> CDec(DRStockReserve.Field("AltQuantity")) Then
                                .Field("AltQuantity") = DRStockReserve.Field("AltQuantity")
                            End If
                        End If
                    End If
SKIP:
                    ' The SKIP path also arrives here, so the reserve record always gets the row's
                    ' quantities before it is requeried.
                    DRStockReserve.Field("Quantity") = .Field("Quantity")
                    DRStockReserve.Field("AltQuantity") = .Field("AltQuantity")
                    DRStockReserve.Requery(True, False, False)
                End If

                ' This runs in the ID branch even when the selection was cleared.
                VDRStockReserve()
            End If

            DRStockReserve = Nothing
        End With
ERR_:
        FuncOut("VSerialNo")
    End Function

    '--VPriceList------------------------------------------------------
    Public Function VPriceList() As Boolean
        ' Always lets VPriceCutAsk ask the user.
        Return VPriceListAsk(True)
    End Function

    '--VPriceListAsk---------------------------------------------------
    Public Function VPriceListAsk(Optional ByVal pAsk As Boolean = True) As Boolean
        ' A nonzero ID in the field named by _priceListField loads the list's name and flags, then
        ' runs VPriceCutAsk with pAsk. A zero ID resets everything, including PriceCut.
        FuncIn("VPriceListAsk")

        On Error GoTo ERR_

        With DocData

            If CInt(.Field(_priceListField)) <> 0 Then

                ' The display name comes from the GRPriceList lookup of the chosen ID.
                .Field("PriceList") = .Field("GRPriceList.Name")

                _isBrutoPrice = CInt(.Field("GRPriceList.IsBruto")) <> 0
                _withoutPriceCut = CInt(.Field("GRPriceList.WithoutPriceCut")) <> 0
                ' _lastPriceListID remembers the applied list and is reset to 0 when the list is
                ' cleared.
                _lastPriceListID = CInt(.Field(_priceListField))

                VPriceCutAsk(pAsk)
            Else
                .Field("PriceList") = ""
                .Field("PriceCut") = 0
                _isBrutoPrice = False
                _withoutPriceCut = False
                _lastPriceListID = 0
            End If

        End With

        ' This is skipped when an error jumps straight to ERR_.
        _needRefreshHeader = True

ERR_:
        FuncOut("VPriceListAsk")
        ' Assigned after the label, so the function returns True on every path, including errors.
        VPriceListAsk = True
    End Function
End Class
