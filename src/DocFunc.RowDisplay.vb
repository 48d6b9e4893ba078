' Computes display values, enable flags and validation for document rows and the header. The
' functions read the current row `_rowOB`, the header `_headerOB`, `DocData` and the linked row
' sets from `Doc.CachedRows`. Almost every function brackets its body with `FuncIn`/`FuncOut` and
' uses `On Error GoTo` to its exit label, so a failed field read returns the value assigned so far
' or the type's default. `DRowDiscount` caches its derived "@" fields on the row behind the
' "@DiscountOK" flag. `VDocRow` fills completion rows first, then runs its checks in order and
' stops at the first failure, leaving a status message.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.ServFunctions

Partial Public Class DocFunc

   ' row Members 

   ' stock members

   ' SBE Events Row head
   Function DRowDiscount() As Decimal
      ' The error target still reaches `FuncOut`, so the `FuncIn`/`FuncOut` pair stays balanced
      ' when a field read or division fails; the result is then the Decimal default 0.
      FuncIn("DRowDiscount")

      On Error GoTo Exit_DRowDiscount

      If Not _rowOB Is Nothing Then
         With _rowOB
            Dim lngDec As Integer
            ' "@DiscountOK" acts as a per-row cache flag: every "@" field below is recomputed only
            ' while it is false, and it is set true at the end, so later calls for other columns
            ' just read the stored values.
            If Not CBool(.Field("@DiscountOK")) Then

               ' ---11.07.2006-----
               Dim decAmount As Decimal
               Dim decAmountBase As Decimal
               Dim decAmountRef As Decimal
               Dim decQuantity As Decimal
               Dim decBaseQuantity As Decimal
               Dim decUnitPrice As Decimal
               Dim decExchangeRate As Decimal

               decAmount = .Field("Amount")
               decAmountBase = .Field("AmountBase")
               decAmountRef = .Field("AmountRef")
               decQuantity = .Field("Quantity")
               ' When prices follow the ordered quantity, a zero delivered quantity falls back to
               ' `OrderedQuantity` so that unit prices can still be derived from the amount.
               If decQuantity = 0 And _priceByOrderedQuantity Then
                  decQuantity = .Field("OrderedQuantity")
               End If

               decBaseQuantity = .Field("BaseQuantity")
               If decBaseQuantity = 0 And _priceByOrderedQuantity Then
                  decBaseQuantity = .Field("OrderedQuantity")
               End If
               ' `_unitPriceField` selects the list price column that the discount is measured
               ' against.
               decUnitPrice = .Field(_unitPriceField)

               ' A zero exchange rate means the amount is used unconverted in the retail and cover
               ' figures below.
               decExchangeRate = _headerOB.Field("ExchangeRate")


               ' Unit prices are the amount divided by quantity for each of the three amount
               ' columns. For example, Amount 150 with Quantity 3 gives @UnitPrice 50.
               If decQuantity <> 0 Then
                  .let_Field("@UnitPrice", decAmount / decQuantity)
                  .let_Field("@UnitPriceBase", decAmountBase / decQuantity)
                  .let_Field("@UnitPriceRef", decAmountRef / decQuantity)

                  If _storeRows Then
                     If CDec(.Field("Cost")) <> 0 Then
                        ' Retail percent is the markup over cost, rounded to 2 decimals. For
                        ' example, amount 120, rate 0 and Cost 100 give (120/100 - 1) * 100 = 20.
                        ' With a nonzero rate the amount is first multiplied by it.
                        .let_Field("@RetailPercent", CDec(SAFServFunctions.Round(((If(decExchangeRate = 0, decAmount, decAmount * decExchangeRate) / CDec(.Field("Cost"))) - 1) * 100, 2)))
                     Else
                        .let_Field("@RetailPercent", 0)
                     End If


                     ' Cover percent is the margin as a share of the amount, and cover amount is
                     ' amount minus cost. For example, amount 200 and Cost 150 give 25 and 50.
                     ' With a nonzero rate the converted amount is used, rounded to 2 decimals for
                     ' the cover amount.
                     If decAmount <> 0 Then
                        If decExchangeRate = 0 Then
                           .let_Field("@CoverPercent", CDec(SAFServFunctions.Round(100 - (100 * CDec(.Field("Cost")) / decAmount), 2)))
                           .let_Field("@CoverAmount", decAmount - CDec(.Field("Cost")))
                        Else
                           .let_Field("@CoverPercent", CDec(SAFServFunctions.Round(100 - (100 * CDec(.Field("Cost")) / (decAmount * decExchangeRate)), 2)))
                           .let_Field("@CoverAmount", CDec(SAFServFunctions.Round(decAmount * decExchangeRate, 2)) - CDec(.Field("Cost")))
                        End If
                     Else
                        .let_Field("@CoverPercent", 0)
                        .let_Field("@CoverAmount", 0)
                     End If
                  End If

                  ' With stored row tax, the tax per base quantity is added to the net unit price.
                  ' For example, @UnitPrice 10, TaxAmount 22 and BaseQuantity 10 give
                  ' @UnitPriceTax 12.2.
                  If _useRowTaxAmounts Then
                     If CDec(.Field("TaxAmount")) <> 0 Then
                        If decBaseQuantity <> 0 Then
                           .let_Field("@UnitPriceTax", CDec(.Field("@UnitPrice")) + CDec(.Field("TaxAmount")) / decBaseQuantity)
                           .let_Field("@UnitPriceTaxBase", CDec(.Field("@UnitPriceBase")) + CDec(.Field("TaxAmountBase")) / decBaseQuantity)
                           .let_Field("@UnitPriceTaxRef", CDec(.Field("@UnitPriceRef")) + CDec(.Field("TaxAmountRef")) / decBaseQuantity)
                        Else
                           ' With a zero base quantity, the tax-inclusive prices simply copy the
                           ' net unit prices.
                           .let_Field("@UnitPriceTax", .Field("@UnitPrice"))
                           .let_Field("@UnitPriceTaxBase", .Field("@UnitPriceBase"))
                           .let_Field("@UnitPriceTaxRef", .Field("@UnitPriceRef"))
                        End If
                     Else
                        ' Without a stored tax amount, the gross amount comes from the tax
                        ' percent, rounded to 2 decimals, then divided by quantity. For example,
                        ' 100 at 22% gives 122.00 / 4 = 30.5.
                        .let_Field("@UnitPriceTax", (CRound((decAmount * (1 + CDec(.Field("GRTax.TaxPercent")) / 100)), 2)) / decQuantity)
                        .let_Field("@UnitPriceTaxBase", (CRound((decAmountBase * (1 + CDec(.Field("GRTax.TaxPercent")) / 100)), 2)) / decQuantity)
                        .let_Field("@UnitPriceTaxRef", (CRound((decAmountRef * (1 + CDec(.Field("GRTax.TaxPercent")) / 100)), 2)) / decQuantity)
                     End If
                  Else
                     .let_Field("@UnitPriceTax", (CRound((decAmount * (1 + CDec(.Field("GRTax.TaxPercent")) / 100)), 2)) / decQuantity)
                     .let_Field("@UnitPriceTaxBase", (CRound((decAmountBase * (1 + CDec(.Field("GRTax.TaxPercent")) / 100)), 2)) / decQuantity)
                     .let_Field("@UnitPriceTaxRef", (CRound((decAmountRef * (1 + CDec(.Field("GRTax.TaxPercent")) / 100)), 2)) / decQuantity)
                  End If
               Else
                  ' A zero quantity sets every derived price and margin to 0 instead of dividing
                  ' by it.
                  .let_Field("@UnitPrice", 0)
                  .let_Field("@UnitPriceBase", 0)
                  .let_Field("@UnitPriceRef", 0)
                  .let_Field("@UnitPriceTax", 0)
                  .let_Field("@UnitPriceTaxBase", 0)
                  .let_Field("@UnitPriceTaxRef", 0)

                  .let_Field("@CoverPercent", 0)
                  .let_Field("@CoverAmount", 0)
                  .let_Field("@RetailPercent", 0)
               End If

               ' -------------------
               If decBaseQuantity <> 0 And decUnitPrice <> 0 Then
                  lngDec = GetUnitPriceAccuracy()
                  If _isRoundedPrice Then
                     .let_Field("@Discount", CRound(((((CRound((decAmount / decBaseQuantity), lngDec)) - decUnitPrice) / decUnitPrice) * 100), 2))
                  Else
                     .let_Field("@Discount", CRound(((((decAmount / decBaseQuantity) - decUnitPrice) / decUnitPrice) * 100), 2))
                  End If
               Else
                  .let_Field("@Discount", 0)
               End If
               .let_Field("@DiscountOK", True)
            End If

            ' Returns whichever row field the current cell's expression names, so one function
            ' serves every derived column.
            DRowDiscount = .Field(Doc.Cell.Expr)
         End With
      End If

Exit_DRowDiscount:
      FuncOut("DRowDiscount")

   End Function

   Function DCompletionRows() As String
      DCompletionRows = ""
      FuncIn("DCompletionRows")
      On Error GoTo Exit_DCompletionRows

      ' return values:
      ' "1" means that selection fields will be used
      ' "" must be null string, never 0 or False

Exit_DCompletionRows:
      FuncOut("DCompletionRows")

   End Function


   Function DSeries() As String
      DSeries = ""
      FuncIn("DSeries")

      On Error GoTo Exit_DSeries

      If Not _rowOB Is Nothing Then
         ' Quantity type "S" yields the series label and "P" the lot label; any other type keeps
         ' the empty result.
         Select Case CStr(_rowOB.Field("GRArticle.QuantityType"))
            Case "S"
               DSeries = SStr(safStrings.str_Series)
            Case "P"
               DSeries = SStr(safStrings.str_Lot)
         End Select
      End If

Exit_DSeries:
      FuncOut("DSeries")

   End Function

   Function DRowSeries() As String
      DRowSeries = ""

      ' With exactly one reserve row, the field name is the text between the first and last "#" of
      ' the cell's `xExpr`. For example, "x#SerialNo#" reads "SerialNo", prefixed with
      ' "DRStockReserve." when the relation is used. Several rows show "#####", and none leaves an
      ' empty string. This function has no error handler, so failures reach the caller.
      If Doc.CachedRows(_rowName, _DRStockResName).Count = 1 Then
         Dim strTemp As String

         strTemp = Doc.Cell.xExpr
         DRowSeries = Doc.CachedRows(_rowName, _DRStockResName).Field((If(_useDRStockReserveRel, "DRStockReserve.", "")) & Mid(strTemp, InStr(1, strTemp, "#", CompareMethod.Binary) + 1, InStrRev(strTemp, "#", -1, CompareMethod.Binary) - InStr(1, strTemp, "#", CompareMethod.Binary) - 1))
      ElseIf Doc.CachedRows(_rowName, _DRStockResName).Count > 1 Then
         DRowSeries = "#####"
      End If

   End Function

   Function DStockReserveQ() As Decimal
      DStockReserveQ = 0
      FuncIn("DStockReserveQ")

      On Error GoTo Exit_DStockReserveQ

      If Not _resOB Is Nothing Then
         With _resOB
            ' The reserve record is matched by the document data ID; without a match the result
            ' stays 0.
            If .Find("ID=" & CStr(DocData.Field("ID"))) Then
               DStockReserveQ = .Field("ResQ")
            End If
         End With
      End If

Exit_DStockReserveQ:
      FuncOut("DStockReserveQ")

   End Function

   Function DQuantity() As Decimal
      ' 28877

      FuncIn("DQuantity")

      On Error GoTo Exit_DQuantity

      ' A missing row object raises an error here, which jumps to the exit label and returns 0.
      DQuantity = _rowOB.Field("Quantity")

Exit_DQuantity:
      FuncOut("DQuantity")

   End Function

   ' SBE Events Row body
   Function WDocRow() As Boolean
      ' #33752

      WDocRow = True
      FuncIn("WDocRow")

      On Error GoTo Exit_WDocRow

      With _rowOB

         Dim rowOBS As SAFTypeLibNET.ISAFObject

         ' For each row, serial data from its single cached reserve row is copied into "@" fields.
         ' Then each "Next" child row takes `IDDRStockReserve` from its own single reserve
         ' relation. The function always returns True.
         If _useDRStockReserve Or _useDRStockReserveRel Then
            .FirstRec()
            While Not .EOF
               'Check the DRStockRes
               If Doc.CachedRows(_rowName, _DRStockResName).Count = 1 Then
                  If _useDRStockReserve Then
                     .let_Field("@SerialNo", Doc.CachedRows(_rowName, _DRStockResName).Field("SerialNo"))
                     .let_Field("@SerialName", Doc.CachedRows(_rowName, _DRStockResName).Field("Name"))
                  Else
                     .let_Field("@IDDRStockReserve", Doc.CachedRows(_rowName, _DRStockResName).Field("IDDRStockReserve"))
                  End If
               End If

               rowOBS = Doc.CachedRows(_rowName, "Next")

               If Not rowOBS Is Nothing Then
                  With rowOBS
                     .FirstRec()
                     While Not .EOF
                        If Doc.CachedRows("Next", "DRStockReserveRel").Count = 1 Then
                           .Field("@IDDRStockReserve") = Doc.CachedRows("Next", "DRStockReserveRel").Field("IDDRStockReserve")
                        End If
                        .NextRec()
                     End While
                     .FirstRec()
                  End With
               End If
               .NextRec()
            End While
            ' Rewinding leaves the row set positioned at its first record for whatever code reads
            ' it next.
            .FirstRec()
         End If

      End With

Exit_WDocRow:
      FuncOut("WDocRow")

   End Function

   ' GRInvDirC_6_1
   Function VDocRow() As Boolean
      FuncIn("VDocRow")

      On Error GoTo Exit_VDocRow

      Dim rowOBS As SAFTypeLibNET.ISAFObject

      VDocRow = True
      Doc.StatusMsg("")

      ' Completion rows are filled first, so the "Next" row set exists for the empty-set check and
      ' the reserve loop below.
      FillCompletionRows()

      If _useCompletionFill Then
         ' A row with a completion type but no child rows is rejected with the empty-set message.
         If CStr(_rowOB.Field(_compTypeName)) <> "" Then
            If Doc.CachedRows(_rowName, "Next").Count = 0 Then
               Doc.StatusMsg(SStr(safStrings.str_EmptySet))
               VDocRow = False
            End If
         End If
      End If

      ' Ordinary stock rows that are not completion rows and have no completion type must carry a
      ' warehouse ID.
      If _storeRows And Not _isCompletionRow Then
         If CStr(_rowOB.Field(_compTypeName)) = "" Then
            If CInt(_rowOB.Field(_storeIDName)) = 0 Then
               Doc.StatusMsg(SStr(safStrings.str_WarehouseRequired))
               VDocRow = False
            End If
         End If
      End If

      ' Reserve checks run only when the earlier checks passed and the deal state is not "P".
      If (_checkStockReserve Or _checkProductionReserve) And VDocRow Then

         If CStr(DocData.Field("DealState")) <> "P" Then

            With _rowOB
               ' Completion rows check each child row; other rows check themselves unless
               ' ArticleType is "S". The first failing check exits with False.
               If CStr(.Field(_compTypeName)) <> "" Then

                  rowOBS = Doc.CachedRows(_rowName, "Next")

                  With rowOBS
                     .FirstRec()
                     While Not .EOF

                        VDocRow = CheckRowStockReserve(rowOBS)

                        If Not VDocRow Then GoTo Exit_VDocRow

                        .NextRec()
                     End While
                  End With

               Else
                  If CStr(.Field("ArticleType")) <> "S" Then

                     VDocRow = CheckRowStockReserve(_rowOB)

                     If Not VDocRow Then GoTo Exit_VDocRow

                  End If

               End If

               ' mentre controlli la stockreserve controlla anche il drstockreserve con il check dell'affido
               If _useDRStockReserveRel Or _useDRStockReserve Then
                  If _checkLotReserve Then

                     rowOBS = Doc.CachedRows(_rowName, _DRStockResName)

                     With rowOBS
                        .FirstRec()
                        While Not .EOF
                           ' Missing reserve quantities default to the original quantities. A lot
                           ' whose reserved quantity is below the row quantity fails, with a
                           ' message naming the article, serial, store (sender if set, else
                           ' receiver), requested quantity and available quantity, with line
                           ' breaks turned into spaces.
                           If .Field("@StockReserveQ") Is Nothing Then .let_Field("@StockReserveQ", .Field("@OrigQ"))
                           If .Field("@AltStockReserveQ") Is Nothing Then .let_Field("@AltStockReserveQ", .Field("@AltOrigQ"))
                           If Not .Field("@StockReserveQ") Is Nothing Then
                              If CDec(.Field("@StockReserveQ")) < CDec(.Field("Quantity")) Then
                                 Doc.StatusMsg(Replace(SStr(safStrings.str_LotQNotAvailable, CStr(_rowOB.Field("GRArticle.Code")), _
                                                           If(_useDRStockReserveRel, CStr(.Field("DRStockReserve.SerialNo")), CStr(.Field("SerialNo"))), _
                                                           If(CInt(_rowOB.Field("IDSenderStore")) <> 0, CStr(_rowOB.Field("SenderStore.Code")), CStr(_rowOB.Field("ReceiverStore.Code"))), _
                                                           CStr(.Field("Quantity")), CStr(.Field("@StockReserveQ"))), vbCrLf, " "))
                                 VDocRow = False
                                 GoTo Exit_VDocRow
                              End If
                           End If
                           .NextRec()
                        End While
                     End With
                  End If
               End If
            End With

         End If

      End If
      ' Reaching this line means no error diverted the flow, so clearing guarantees the exit test
      ' sees error number 0.
      Err.Clear()

Exit_VDocRow:
      ' An error skips the remaining checks, so the row does not pass.
      If Err.Number <> 0 Then VDocRow = False
      FuncOut("VDocRow")

   End Function

   Function WPriceCut() As Boolean
      FuncIn("WPriceCut")

      On Error GoTo Exit_WPriceCut

      ' True only when the header names a price list; an error leaves the Boolean default False.
      If CInt(DocData.Field(_priceListField)) = 0 Then
         WPriceCut = False
      Else
         WPriceCut = True
      End If

Exit_WPriceCut:
      FuncOut("WPriceCut")

   End Function

   Function WDRStoreRow() As Boolean
      FuncIn("WDRStoreRow")
      On Error GoTo Exit_WDRStoreRow
      WDRStoreRow = True

      If _useCompletionFill Then
         ' With completion fill active, completion types "C" and "D" give False. Because True is
         ' set before any field read, an error here still returns True.
         If CStr(_rowOB.Field(_compTypeName)) = "C" OrElse CStr(_rowOB.Field(_compTypeName)) = "D" Then
            WDRStoreRow = False
         End If
      End If

Exit_WDRStoreRow:
      FuncOut("WDRStoreRow")

   End Function

   ' SBE Events Header
   Function WTaxAmount() As Boolean
      FuncIn("WTaxAmount")

      On Error GoTo Exit_WTaxAmount

      ' True only when the header carries a tax code.
      If CInt(DocData.Field("IDGRTax")) = 0 Then
         WTaxAmount = False
      Else
         WTaxAmount = True
      End If

Exit_WTaxAmount:
      FuncOut("WTaxAmount")

   End Function

   Function WRowTaxAmount() As Boolean
      FuncIn("WRowTaxAmount")

      On Error GoTo Exit_WRowTaxAmount

      ' True only when the header has no tax code and the row has one.
      If CInt(DocData.Field("IDGRTax")) <> 0 OrElse CInt(_rowOB.Field("IDGRTax")) = 0 Then
         WRowTaxAmount = False
      Else
         If Doc.OnNewRow Then
         Else
         End If
         WRowTaxAmount = True
      End If

Exit_WRowTaxAmount:
      FuncOut("WRowTaxAmount")

   End Function

   Function WRowTax() As Boolean
      ' #16923

      FuncIn("WRowTax")

      On Error GoTo Exit_WRowTax

      ' Completion rows give True only when the document row has no tax code and completion type
      ' "D". Other rows give True whenever the header has no tax code.
      If _isCompletionRow Then
         If CInt(_docRowOB.Field("IDGRTax")) <> 0 OrElse CStr(_docRowOB.Field(_compTypeName)) <> "D" Then
            WRowTax = False
         Else
            WRowTax = True
         End If
      Else
         If CInt(DocData.Field("IDGRTax")) <> 0 Then
            WRowTax = False
         Else
            WRowTax = True
         End If
      End If

Exit_WRowTax:
      FuncOut("WRowTax")

   End Function

End Class
