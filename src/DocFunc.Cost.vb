' Computes the cost of a document row and checks whether a row's quantity fits the available store
' balance. GetCost picks the cost source from the row and the options: a fixed article cost for
' "S" rows, a running-cost total, a price-list price through GetProductionCost, the last known
' unit cost, or CountCost. GetProductionCost and GetCost can call each other, and the static pie
' flag keeps that from looping. CheckRowStockReserve reads balance fields cached on the row
' (@StockRes, @OrigQ, @BQuantity), fills them when needed and posts status messages when a
' quantity exceeds what is available.
Option Compare Text
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Partial Public Class DocFunc
	
	''' <summary>
	''' Returns the base-currency cost rounded to 2 places and writes the reference-currency cost
	''' into pCostRef; on a zero _refRate the reference cost is 0 so no division by zero happens.
	''' </summary>
	Private Function GetCost(ByRef pRowOB As ISAFObject, ByVal pIDDRStore As Integer, Optional ByVal pIsSetRow As Boolean = False, Optional ByRef pCostRef As Decimal = 0) As Decimal
		' Static locals keep their values between calls on the same instance: rc caches the
		' RunningCost option, and cc only becomes True when a call runs to the end, so "S" rows
		' never mark it as read.
		Static cc As Boolean
		Static rc As Boolean
		' pie is set while GetProductionCost runs, so a nested GetCost call from it skips the
		' production branch and computes the cost normally.
		Static pie As Boolean
		Dim idArticle As Integer
		Dim articleType As String
		Dim baseQuantity As Decimal
		Dim stockBalance As Decimal
		Dim dealState As String
		Dim amount As Decimal
		Dim costRS As ISAFObject
		Dim cost As Decimal
		Dim costRef As Decimal
		Dim costCount As Integer
		Dim unitRelation As Decimal
		Dim SQLSelect As String
		If Not cc Then
			rc = _SAFConnect.GetOption(0, "CostCounting", "RunningCost", 0, False)
		End If
		With pRowOB
			idArticle = CInt(.Field(_articleIDName))
			baseQuantity = CDec(.Field("BaseQuantity"))
			' With series in use the balance is recounted on every call; otherwise @StockRes and
			' @AltStockRes are cached on the row and recounted only when missing or zero. @OrigQ
			' is added onto the balance in both paths.
			If CInt(.Field("@SeriesInUse")) = 1 Then
				stockBalance = SAFServFunctions.CountStockBalance(_SAFConnect, idArticle, CInt(.Field("IDSenderStore")), 0, Doc.Values("CountPreReservations"), _checkSetReserve AndAlso Trim(.Field(_compTypeName)) <> "", False) + CDec(.Field("@OrigQ"))
			Else
				If .Field("@StockRes") Is Nothing OrElse CDec(.Field("@StockRes")) = 0 Then .Field("@StockRes") = SAFServFunctions.CountStockBalance(_SAFConnect, idArticle, CInt(.Field("IDSenderStore")), 0, Doc.Values("CountPreReservations"), _checkSetReserve AndAlso Trim(.Field(_compTypeName)) <> "", False)
				If .Field("@AltStockRes") Is Nothing OrElse CDec(.Field("@AltStockRes")) = 0 Then .Field("@AltStockRes") = SAFServFunctions.CountStockBalance(_SAFConnect, idArticle, CInt(.Field("IDSenderStore")), 0, Doc.Values("CountPreReservations"), _checkSetReserve AndAlso Trim(.Field(_compTypeName)) <> "", True)
				stockBalance = CDec(.Field("@StockRes")) + CDec(.Field("@OrigQ"))
			End If
			
			' DDOrder rows leave dealState empty, so the "P" test below never excludes them.
			If _docType = "DDOrder" Then
				dealState = ""
			Else
				dealState = CStr(.Field("DealState"))
			End If
			
			' Service rows cost the article cost times quantity, e.g. 12.345 × 4 = 49.38, and
			' return at once.
			If CStr(.Field("ArticleType")) = "S" Then
				amount = CRound(CDec(.Field("GRArticle.Cost")) * baseQuantity, 2)
				If _refRate = 0 Then
					pCostRef = 0
				Else
					pCostRef = CRound(amount / _refRate, 2)
				End If
				GetCost = amount
				Exit Function
			End If
			
			' The running-cost total is used only when the option is on and the quantity is
			' nonzero and takes the whole balance (balance 10, quantity 10 qualifies). DealState
			' "P" rows are excluded, and so are "P" articles when a store is given.
			If rc AndAlso (baseQuantity >= stockBalance) AndAlso (baseQuantity <> 0) AndAlso (dealState <> "P") AndAlso ((pIDDRStore = 0) OrElse (CStr(.Field("ArticleType")) <> "P")) Then
				' IsNull turns an empty sum into 0, and the store filter is added only for a
				' nonzero store.
				SQLSelect = "SELECT IsNull(Sum(AmountBase), 0) AS Cost, IsNull(Sum(AmountRef), 0) AS CostRef FROM DCurBalanceStore WHERE IDGRArticle = " & idArticle & If(pIDDRStore = 0, "", " AND IDDRStore = " & pIDDRStore)
				costRS = SAFServer.InitObject(SQLSelect, "", "", "", SAFRecordSetType.safRecordSet)
				If Not costRS.EOF Then
					cost = CRound(costRS.Field("Cost"), 2)
					costRef = CRound(costRS.Field("CostRef"), 2)
				End If
				' Adds the cost already saved for this row in its own table, matched by row ID
				' and, when nonzero, by article and sender store.
				costRS = SAFServer.InitObject("SELECT " & _costFieldName & ", " & _costFieldName & "Ref FROM " & _rowOB.SafType & " WHERE ID = " & CInt(.Field("ID")) & If(idArticle = 0, "", " AND IDGRArticle = " & idArticle) & If(pIDDRStore = 0, "", " AND IDSenderStore = " & pIDDRStore), "", "", "", CType(3, SAFRecordSetType))
				If Not costRS.EOF Then
					cost = cost + CDec(costRS.Field(_costFieldName))
					costRef = costRef + CDec(costRS.Field(_costFieldName & "Ref"))
				End If
			Else
				' "P" becomes "PC" in DDProduction for non-set rows whose comp type is not "R" and
				' for set rows whose comp type is "R". In a document whose parent is DDProduction,
				' it becomes "PC" when the parent row's comp type is "R".
				articleType = CStr(.Field("ArticleType"))
				If articleType = "P" Then
					If _docType = "DDProduction" Then
						If Not pIsSetRow AndAlso CStr(_rowOB.Field(_compTypeName)) <> "R" Then
							articleType = "PC"
						ElseIf pIsSetRow AndAlso CStr(_rowOB.Field(_compTypeName)) = "R" Then
							articleType = "PC"
						End If
					ElseIf Not Doc.Parent Is Nothing AndAlso Not (Doc.Parent("DocData") Is Nothing) AndAlso Doc.Parent("DocData").SafType = "DDProduction" Then
						If CStr(Doc.Parent("DDStoreDRow").Field(_compTypeName)) = "R" Then
							articleType = "PC"
						End If
					End If
				End If
				' Like "P*" matches both "P" and "PC".
				If articleType Like "P*" AndAlso _usePriceListCurrency AndAlso Not pie Then
					pie = True
					cost = GetProductionCost(pRowOB, pIDDRStore)
					pie = False
				Else
					' A negative quantity on an empty balance takes the unit cost of the latest
					' earlier row with nonzero cost and quantity, e.g. 50 / 5 = 10. When no such
					' row exists, cost stays 0.
					If baseQuantity < 0 AndAlso stockBalance = 0 Then
						costRS = SAFServer.InitObject("SELECT TOP 1 Cost, BaseQuantity FROM DDStoreDRow WHERE IDGRArticle = " & idArticle & " AND IDSenderStore = " & pIDDRStore & " AND BaseQuantity <> 0 AND Cost <> 0 ORDER BY DocDate DESC", "", "", "", SAFRecordSetType.safForwardOnly)
						If Not costRS.EOF Then
							cost = CDec(costRS.Field("Cost")) / CDec(costRS.Field("BaseQuantity"))
						End If
					Else
						' costCount, which stays 0 on the path above, is passed as the first
						' argument to GetUnitRelation.
						cost = CDec(SAFServFunctions.CountCost(_SAFConnect, idArticle, pIDDRStore, CInt(.Field("ID")), False, articleType, costCount))
					End If
					unitRelation = GetUnitRelation(costCount, CInt(_rowOB.Field(_defaultUnit)))
					' Unit cost times quantity over the unit relation, e.g. 10 × 3 / 1 = 30.00.
					cost = CRound(cost * baseQuantity / unitRelation, 2)
				End If
				If _refRate = 0 Then
					costRef = 0
				Else
					costRef = CRound(cost / _refRate, 2)
				End If
			End If
		End With
		cc = True
		pie = False
		pCostRef = costRef
		Return cost
	End Function
	
	''' <summary>
	''' Prices a row from the store's price list valid on the document date; without cost-by-store
	''' or a store it defers to GetCost.
	''' </summary>
	Private Function GetProductionCost(ByRef pRowOB As ISAFObject, ByVal pIDDRStore As Integer) As Decimal
		Dim SQLSelect As String
		Dim stopDate As String
		Dim idArticle As Integer
		Dim IDPriceList As Integer
		Dim IDPriceListCurrency0 As Integer
		Dim rowOB As ISAFObject
		Dim priceListRS As ISAFObject
		Dim unitRelation As Decimal
		Dim complement As Boolean

		' In production documents with no store given, "R" rows use the sender store and the other
		' rows use the store field named by _storeIDName.
		If (pIDDRStore = 0) AndAlso (_docType = "DDProduction") Then
			If CStr(_rowOB.Field(_compTypeName)) = "R" Then
				pIDDRStore = CInt(_rowOB.Field("IDSenderStore"))
			Else
				pIDDRStore = CInt(_rowOB.Field(_storeIDName))
			End If
		End If

		' complement selects the store's complement price list instead of its main one.
		If CBool(_SAFConnect.GetOption(0, "CostCounting", "CostByStore", 0, False)) AndAlso (pIDDRStore <> 0) Then
			If _docType = "DDProduction" Then
				If CStr(_rowOB.Field(_compTypeName)) <> "R" Then
					complement = True
				End If
			ElseIf Not Doc.Parent Is Nothing AndAlso Not (Doc.Parent("DocData") Is Nothing) AndAlso Doc.Parent("DocData").SafType = "DDProduction" Then
				If CStr(Doc.Parent("DDStoreDRow").Field(_compTypeName)) = "R" Then
					complement = True
				End If
			End If
			rowOB = SAFServer.InitObject("SELECT " & If(complement, "IDComplPriceList AS IDGRPriceList ", "IDGRPriceList ") & "FROM DRStore WHERE ID = " & pIDDRStore, "", "", "", SAFRecordSetType.safForwardOnly)
			IDPriceList = CInt(rowOB.Field("IDGRPriceList"))
			stopDate = SAFServFunctions.SQLDate(DocData.Field("DocDate"), False, False)
			idArticle = CInt(pRowOB.Field(_articleIDName))

			' Price lists chain to their parent through IDFirst, up to five levels. B weights each
			' chain level that is valid on the date (1 = nearest, 5 = none) and keeps the lowest
			' weight for the article. C lists the chain starting at the store's list, and the join
			' keeps the rows of the list at that weight, newest BeginDate first.
			SQLSelect = "SELECT A.IDGRArticle, A.IDGRPriceList, A.IDGRUnit, A.BeginDate, A.EndDate, A.Price FROM GRPriceListRel A, (SELECT WA.IDGRArticle, Min(case WA.IDGRPriceList when WB.ID_1 then 1 when WB.ID_2 then 2 when WB.ID_3 then 3 when WB.ID_4 then 4 else 5 end) AS Weight FROM GRPriceListRel WA, (SELECT case when " & stopDate & " >= WA1.BeginDate AND (" & stopDate & " <= WA1.EndDate OR Year(WA1.EndDate) < 1900) then WA1.ID else 0 end AS ID_1, case when " & stopDate & " >= WA2.BeginDate AND (" & stopDate & " <= WA2.EndDate OR Year(WA2.EndDate) < 1900) then WA2.ID else 0 end AS ID_2, case when " & stopDate & " >= WA3.BeginDate AND (" & stopDate & " <= WA3.EndDate OR Year(WA3.EndDate) < 1900) then WA3.ID else 0 end AS ID_3, case when " & stopDate & " >= WA4.BeginDate AND (" & stopDate & " <= WA4.EndDate OR Year(WA4.EndDate) < 1900) then WA4.ID else 0 end AS ID_4, case when " & stopDate & " >= WA5.BeginDate AND (" & stopDate & " <= WA5.EndDate OR Year(WA5.EndDate) < 1900) then WA5.ID else 0 end AS ID_5 FROM GRPriceList WA1 LEFT JOIN GRPriceList WA2 ON WA1.IDFirst = WA2.ID LEFT JOIN GRPriceList WA3 ON WA2.IDFirst = WA3.ID LEFT JOIN GRPriceList WA4 ON WA3.IDFirst = WA4.ID LEFT JOIN GRPriceList WA5 ON WA4.IDFirst = WA5.ID WHERE " & CStr(IDPriceList) & " In (WA1.ID, WA2.ID, WA3.ID, WA4.ID, WA5.ID)) WB WHERE WA.IDGRArticle = " & idArticle & " GROUP BY WA.IDGRArticle) B, (SELECT A1.ID AS ID_1, A2.ID AS ID_2, A3.ID AS ID_3, A4.ID AS ID_4, A5.ID AS ID_5 FROM GRPriceList A1 LEFT JOIN GRPriceList A2 ON A1.IDFirst = A2.ID LEFT JOIN GRPriceList A3 ON A2.IDFirst = A3.ID LEFT JOIN GRPriceList A4 ON A3.IDFirst = A4.ID LEFT JOIN GRPriceList A5 ON A4.IDFirst = A5.ID WHERE " & CStr(IDPriceList) & " In (A1.ID)) C WHERE A.IDGRArticle = B.IDGRArticle AND (case B.Weight when 1 then C.ID_1 when 2 then C.ID_2 when 3 then C.ID_3 when 4 then C.ID_4 else C.ID_5 end) = A.IDGRPriceList ORDER BY A.BeginDate DESC, A.EndDate"

			rowOB = SAFServer.InitObject(SQLSelect, "", "", "", SAFRecordSetType.safForwardOnly)
			If rowOB.EOF Then
				GetProductionCost = 0
			Else
				' Stops at the first row whose range covers the document date; an EndDate before
				' 1900 counts as open-ended. If none does, the result is 0.
				Do While Not rowOB.EOF
					If CDate(rowOB.Field("BeginDate")) <= CDate(DocData.Field("DocDate")) AndAlso (CDate(rowOB.Field("EndDate")) >= CDate(DocData.Field("DocDate")) OrElse CDate(rowOB.Field("EndDate")) < #1/1/1900#) Then
						Exit Do
					Else
						rowOB.NextRec()
					End If
				Loop
				If rowOB.EOF Then
					GetProductionCost = 0
				Else
					unitRelation = GetUnitRelation(CInt(rowOB.Field("IDGRUnit")), CInt(pRowOB.Field(_defaultUnit)))
					' _IDPriceListCurrency is swapped to the list's currency (base currency when
					' it has none) only for the ConvertCurrency call and then restored, so other
					' code keeps its value.
					If _usePriceListCurrency Then 'Use priceList currency.
						IDPriceListCurrency0 = _IDPriceListCurrency
						priceListRS = SAFServer.InitObject("SELECT IDGRCurrency FROM GRPriceList WHERE ID = " & CInt(rowOB.Field("IDGRPriceList")), "", "", "", SAFRecordSetType.safForwardOnly)
						_IDPriceListCurrency = _baseCurrencyID
						If Not priceListRS.EOF Then
							If CInt(priceListRS.Field("IDGRCurrency")) <> 0 Then
								_IDPriceListCurrency = CInt(priceListRS.Field("IDGRCurrency"))
							End If
						End If
						GetProductionCost = CRound(ConvertCurrency(CDec(rowOB.Field("Price")), _baseCurrencyID) * CDec(pRowOB.Field("BaseQuantity")) / unitRelation, 2)
						_IDPriceListCurrency = IDPriceListCurrency0
					Else
						GetProductionCost = CRound(CDec(rowOB.Field("Price")) * CDec(pRowOB.Field("BaseQuantity")) / unitRelation, 2)
					End If
				End If
			End If
		Else
			' When reached from GetCost, pie is still True here, so this call does not return to
			' GetProductionCost.
			GetProductionCost = GetCost(pRowOB, pIDDRStore)
		End If
	End Function
	
	''' <summary>
	''' Returns True when the row passes, or False after posting a status message about insufficient
	''' or booked stock.
	''' </summary>
	Private Function CheckRowStockReserve(ByRef pRowOB As ISAFObject) As Boolean
		Dim baseQuantity As Decimal
		Dim allowedQuantity As Decimal
		Dim doShowMsg As Boolean
		
		doShowMsg = True
		
		With pRowOB
			' Only goods rows ("G") under _checkStockReserve and production rows ("P") under
			' _checkProductionReserve are checked; any other row passes.
			If Not ((_checkStockReserve AndAlso (CStr(.Field("ArticleType")) = "G")) OrElse (_checkProductionReserve AndAlso (CStr(.Field("ArticleType")) = "P"))) Then
				Return doShowMsg
			End If
			
			baseQuantity = CDec(.Field("BaseQuantity"))
			
			If (.Field("@OrigQ") Is Nothing) OrElse (CStr(.Field("ArticleType")) = "S") Then
				Return doShowMsg
			End If
			
			' The sender store must hold the quantity: @StockRes 8 plus @OrigQ 2 gives 10, so 11
			' fails.
			If baseQuantity > 0 Then
				If CInt(.Field("IDSenderStore")) <> 0 Then
					FillStockRes(pRowOB, CInt(.Field("IDSenderStore")), False)
					If baseQuantity > CDec(.Field("@StockRes")) + CDec(.Field("@OrigQ")) Then
						Doc.StatusMsg(UIStrings.SStr(UIStrings.safStrings.str_InsufficientStore, CStr(.Field("SenderStore.Code")), CStr(.Field("GRArticle.Code")), CDec(.Field("@StockRes")) + CDec(.Field("@OrigQ")), CStr(.Field("GRUnit.Code"))))
						doShowMsg = False
					End If
				End If
			ElseIf baseQuantity < 0 Then
				' For a negative quantity the receiver store is checked instead: balance 5 minus
				' @OrigQ 1 leaves 4, so -6 fails.
				If CInt(.Field("IDReceiverStore")) <> 0 Then
					allowedQuantity = SAFServFunctions.CountStockBalance(_SAFConnect, CInt(.Field(_articleIDName)), CInt(.Field("IDReceiverStore")), 0, Doc.Values("CountPreReservations"), _checkSetReserve AndAlso (Trim(.Field(_compTypeName)) <> ""), False)
					If System.Math.Abs(baseQuantity) > allowedQuantity - CDec(.Field("@OrigQ")) Then
						Doc.StatusMsg(UIStrings.SStr(UIStrings.safStrings.str_InsufficientReceiverStore, CStr(.Field("ReceiverStore.Code")), CStr(.Field("GRArticle.Code")), allowedQuantity - CDec(.Field("@OrigQ")), CStr(.Field("GRUnit.Code"))))
						doShowMsg = False
					End If
				End If
			End If
			
			' The booked-quantity check runs only after the store checks pass and when the user
			' option forbids selling booked quantity. It needs a positive quantity and a sender
			' store, so @StockRes has been filled at that point. E.g. 10 + 0 - 3 booked leaves 7.
			If doShowMsg AndAlso _useBookings Then
				If _findBookedQuantity AndAlso (baseQuantity > 0) AndAlso (CInt(.Field("IDSenderStore")) <> 0) AndAlso (CInt(_SAFConnect.GetUserOption(_SAFConnect.UserID, "SDConsignmD", "AllowBookedQuantitySale", 0, False)) = 0) Then
					If (.Field("@BQuantity") Is Nothing) Then
						FillBookedBalance(pRowOB)
					End If
					If baseQuantity > CDec(.Field("@StockRes")) + CDec(.Field("@OrigQ")) - CDec(.Field("@BQuantity")) Then
						Doc.StatusMsg(UIStrings.SStr(UIStrings.safStrings.str_QuantityIsBooked, CStr(.Field("SenderStore.Code")), CStr(.Field("GRArticle.Code")), CDec(.Field("@StockRes")) + CDec(.Field("@OrigQ")) - CDec(.Field("@BQuantity")), CStr(.Field("GRUnit.Code"))))
						doShowMsg = False
					End If
				End If
			End If
		End With
		
		Return doShowMsg
	End Function
	
End Class
