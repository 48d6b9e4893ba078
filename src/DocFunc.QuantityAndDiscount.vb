' Recalculates a document row when its unit, quantity or discount changes, working on the shared
' row object _rowOB and header _headerOB. VUnit and VQuantity convert the entered quantity to
' BaseQuantity, and VQuantity then either prices a credit row from stored credit values or calls
' FillPrice and VDiscount. VDiscount applies header and price-category cuts to the unit price and
' rebuilds Amount, gross amount and cost. W-prefixed methods capture values before an edit, and
' the matching V-prefixed methods use them afterwards. Module flags such as _needRefreshRow and
' _needAdjustAmounts are set for the caller to act on.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Partial Public Class DocFunc
	
	' SAF20 DMS 
	
	'u cakanju isCampaignPrice a isCampaign prepnuti na true,
	'pokud pri oteven dokumentu zachazek jmen cenoveho programu se kterym byl vytvoren
	'jmeno kampan cenovych programu obsahuje slovo kampan nebo campaign
	
	
 	Public Function VUnit() As Boolean
		' Returns True whether or not an error occurred, because the ErrorHandler label is reached
		' in both paths and the result is assigned after it.
		FuncIn("VUnit")
		On Error GoTo ErrorHandler
		_doCompletionFill = True
		
		With _rowOB
			' A row with no unit (IDGRUnit 0) skips the quantity recalculation and only asks for a
			' row refresh.
			If CInt(.Field("IDGRUnit")) <> 0 Then
				Call VQuantity
				_needAdjustAmountsAll = True
			End If
		End With   
		_needRefreshRow = True
ErrorHandler:
		    
		FuncOut("VUnit")
		
		VUnit = True
	End Function

	Public Function VQuantity() As Boolean
		Dim relation As Decimal
		Dim OK As Boolean = True
	
		FuncIn("VQuantity")
		On Error GoTo ErrorHandler
		
		_doCompletionFill = True
		 
		With _rowOB
			' A _roundingQuantity of -1 means no configured precision, so five decimals are kept.
			If _roundingQuantity = -1 Then
				.Field("Quantity") = CDec(Round(.Field("Quantity"), 5))
			Else
                .Field("Quantity") = CDec(Round(.Field("Quantity"), CShort(_roundingQuantity)))
			End If
		
			'Viz SBEProxy.xls funkce GetUnitRelation
            relation = GetUnitRelation(.Field("IDGRUnit"), .Field(_defaultUnit))
			' For example, Quantity 2.5 in a unit with a relation of 12 to the default unit gives
			' BaseQuantity 30.
			.Field("BaseQuantity") = CDec(.Field("Quantity")) * relation
			
			Call CheckWholeNumber(_rowOB)
            'Indert vypocet prevodu na mnozstvi v intrastatu
			If _useIntrastat Then
				' NetMass is per base unit, and CNQuantity converts BaseQuantity from the article
				' unit into the unit of its customs code.
				.Field("NetMass") = CDec(.Field("BaseQuantity")) * CDec(.Field("GRArticle.NetMass"))
				.Field("CNQuantity") = CDec(.Field("BaseQuantity")) * GetUnitRelation(.Field("GRArticle.IDGRUnit"), .Field("GRArticle.DRIntrCNCode.IDGRUnit"))
			End If
			If _checkMinQuantity Then
				If CInt(.Field(_articleIDName)) <> 0 AndAlso CDec(.Field("GRArticle.MnQuantity")) > 0 Then
					Call FillStockRes(_rowOB, .Field("IDSenderStore"), False)
					' The warning is shown when stock after this movement would fall below the
					' article minimum. For example, with 8 in stock, 5 moved and a minimum of 4,
					' it fires with 3; the row is still accepted.
					If (CDec(.Field("@StockRes")) - CDec(.Field("BaseQuantity"))) < CDec(.Field("GRArticle.MnQuantity")) Then
						Call Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.safMsgBeforeMovement, CStr(CDec(.Field("@StockRes")) - CDec(.Field("BaseQuantity"))), .Field("GRArticle.MnQuantity")), SAFMsgBoxStyle.vbOKOnly, "", Nothing)
					End If
				End If
			End If
			
			If _fillAmount Then
				If IsFillAmounts() Then
                	' Credit rows created from an earlier document take their price from
                	' @CreditUnitPrice instead of the price list. For example, Quantity 2 at 10
                	' gives Amount 20, and with BaseQuantity 24 the unit price becomes 20/24
                	' rounded to GetUnitPriceAccuracy.
                	If .Field("@IsCreditByOld") Then
                       If CDec(.Field("@CreditUnitPrice")) <> 0 Then
                            ' WAmount runs before Amount is rewritten and VAmount after it, the
                            ' same before/after pairing used by the discount methods.
                            Call WAmount
                            .Field("Amount") = CDec(.Field("Quantity")) * CDec(.Field("@CreditUnitPrice"))
                            ' A zero BaseQuantity would divide by zero, so the whole amount is
                            ' stored as the price instead.
                            If CDec(.Field("BaseQuantity")) = 0 Then
									.Field(_priceField) = CRound(.Field("Amount"), GetUnitPriceAccuracy)
                            Else
									.Field(_priceField) = CRound(CDec(.Field("Amount")) / CDec(.Field("BaseQuantity")), GetUnitPriceAccuracy)
                            End If
                            .Field("Amount") = CRound(.Field("Amount"), 2)
							' For example, Amount 20.00 with TaxPercent 21 gives a gross amount of
							' 24.20.
							.Field(_grossAmountField) = CRound(CDec(.Field("Amount")) * (1 + CDec(_rowOB.Field("GRTax.TaxPercent")) / 100), 2)
                            Call VAmount
                       End If

                       If _fillCost Then
                            If CDec(.Field("@CreditCost")) <> 0 Then
                               .Field(_costFieldName) = CRound(CDec(.Field("Quantity")) * CDec(.Field("@CreditCost")), 2)
									' A zero reference rate would divide by zero, so the reference
									' cost is set to 0.
									If _refRate = 0 Then
										.Field(_costFieldName & "Ref") = 0
									Else
										.Field(_costFieldName & "Ref") = CRound(CDec(.Field(_costFieldName)) / _refRate, 2)
									End If
                            End If
                        End If
                    Else
                       Call FillPrice(_rowOB)
						If _amountFromSDOrder Then
							If CInt(.Field("OrderRowID")) <> 0 Then
								Dim sdOrderRowOB As ISAFObject
								' The order row table is chosen by document type: PD for
								' PDReceiptD, SD otherwise. The unit price becomes the order's
								' Amount divided by its BaseQuantity, for example 120 / 10 = 12.
								sdOrderRowOB = SAFServer.InitObject("SELECT Amount, BaseQuantity FROM " & If(_docType = "PDReceiptD", "PD", "SD") & "OrderRow WHERE ID = " & CStr(CInt(.Field("OrderRowID"))), "", "", "", 1)
								If Not sdOrderRowOB.EOF Then
									If CDec(sdOrderRowOB.Field("BaseQuantity")) <> 0 Then
										.Field(_unitPriceField) = CRound(CDec(sdOrderRowOB.Field("Amount")) / CDec(sdOrderRowOB.Field("BaseQuantity")), GetUnitPriceAccuracy)
										.Field("@BrutoUnitPrice") = CRound(CDec(.Field(_unitPriceField)) * (1 + CDec(_rowOB.Field("GRTax.TaxPercent")) / 100), GetUnitPriceAccuracy)
									End If
								End If
							End If
						End If
                       ' Clearing @DiscountOK before VDiscount makes the discount step recalculate
                       ' the price.
                       .Field("@DiscountOK") = False
                       Call VDiscount
                    End If
                Else
                    Call WAmount
                End If
            End If
		End With
		If _useCompletionFill Then
			' _keepOldQuantity is held True only while FillCompletionRows runs. Existing
			' completion rows are marked for deletion unless this is a credit-by-old row.
			_keepOldQuantity = True
			If CInt(_rowOB.Field("@IsCreditByOld")) = 0 Then
			    _deleteCompletionRows = True
			End If
			Call FillCompletionRows
			_keepOldQuantity = False
			Call VCompletionRows
		End If
		
		If _fillDRStockReserveFIFO Then
			' FIFO reservation and serial-number checks run only when _nestingLevel is at most 1.
			' The FIFO fill applies only to articles whose QuantityType is S or P.
			If _nestingLevel <= 1 Then
				If CStr(_rowOB.Field("GRArticle.QuantityType")) = "S" OrElse CStr(_rowOB.Field("GRArticle.QuantityType")) = "P" Then OK = FillFIFODRStockReserveRel(_rowOB.Field("Quantity"))
			End If
		End If
		
		If _findStockRes Then
			' Stock and booked balances are loaded only when the row does not already hold them.
			If _rowOB.Field("@StockRes") Is Nothing AndAlso _docType = "SDOrder" Then
				Call FillStockRes(_rowOB, _rowOB.Field("IDDRStore"), True)
			End If
		End If
		
		If _findBookedQuantity Then
			If _rowOB.Field("@BQuantity") Is Nothing Then
				Call FillBookedBalance(_rowOB)
			End If
		End If

		If _useDRStockReserve Or _useDRStockReserveRel Then
			If Not _fillDRStockReserveFIFO Then
				If _nestingLevel <= 1 Then
					OK = VSerialNo()
				End If
			End If
		End If
		
		_needRefreshRow = True
		' Err.Clear makes the normal path arrive at ErrorHandler with Err.Number 0, so only a jump
		' from an error turns OK to False.
		Err.Clear()
ErrorHandler:
		If Err.Number <> 0 Then OK = False
		FuncOut("VQuantity")
	
		' Returns the result of the FIFO fill or VSerialNo, False after an error, otherwise True.
		Return OK
	End Function
	
	Public Function VAltQuantity() As Boolean
		FuncIn("VAltQuantity")
		' Starts as True after the handler is set up, and is replaced by the VSerialNo result only
		' when that check runs.
		VAltQuantity = False
		
		On Error GoTo ErrorHandler
		VAltQuantity = True
		
		If _useDRStockReserve Or _useDRStockReserveRel Then
			If Not _fillDRStockReserveFIFO Then
				If _nestingLevel <= 1 Then
					VAltQuantity = VSerialNo
				End If
			End If
		End If
	
ErrorHandler:
		FuncOut("VAltQuantity")
		
	End Function
	
	Public Function WDiscountPercent() As Boolean
		FuncIn("WDiscountPercent")
	
		On Error GoTo ErrorHandler
		' Keeps the discount percent as it was before the edit; VDiscountPercent divides it back
		' out of Amount.
		_oldDiscountPercent = _rowOB.Field("@Discount")
ErrorHandler:
		FuncOut("WDiscountPercent")
		WDiscountPercent = True
	End Function

	Public Function VDiscountPercent() As Boolean
		FuncIn("VDiscountPercent")
		
		On Error GoTo ErrorHandler
		
		Call WAmount
		
		With _rowOB
			' An old discount of -100 would make the divisor (1 + -100/100) zero. Amount is
			' therefore rebuilt from the unit price and BaseQuantity instead.
			If _oldDiscountPercent = -100 Then
				'Jestlize byly smazany vsechny slevy.
				.Field("Amount") = CDec(.Field(_unitPriceField)) * CDec(.Field("BaseQuantity")) * (1 + CDec(.Field("@Discount")) / 100)
			Else
				' For example, Amount 90 with an old discount of -10 gives 90 / 0.9 = 100, and a
				' new discount of -20 then gives 80.
				.Field("Amount") = CDec(.Field("Amount")) / (1 + _oldDiscountPercent / 100) * (1 + CDec(.Field("@Discount")) / 100)
			End If
			
			.Field(_grossAmountField) = CRound(CDec(.Field("Amount")) * (1 + CDec(.Field("GRTax.TaxPercent")) / 100), 2)
		End With
		
		VDiscountPercent = VAmount
		
		_needRefreshRow = True
ErrorHandler:
		FuncOut("VDiscountPercent")
	End Function

	Public Function VDiscount() As Boolean
		Dim unitPrice As Decimal, brutoUnitPrice As Decimal, discountPriceCatPercent As Decimal, priceCatTotalDiscount As Decimal, costRef As Decimal, oPriceCat As ISAFObject
		FuncIn("VDiscount")
	
		On Error GoTo ErrorHandler
		
		With _rowOB
			' Amount and gross amount are saved before being recalculated, so the previous values
			' stay available.
			_oldAmount = .Field("Amount")
			_oldBrutoAmount = .Field(_grossAmountField)
		
			If _useDiscounts Then
				' Header and category cuts apply with a price list unless both _withoutPriceCut
				' and _quantityDiscount are set. Campaign prices never receive them.
				If _usePriceList And (Not _withoutPriceCut Or Not _quantityDiscount) Then
					If Not _isCampaignPrice And Not _isCampaign Then
						unitPrice = CDec(.Field(_unitPriceField)) * (1 + CDec(_headerOB.Field("PriceCut")) / 100)
						brutoUnitPrice = CDec(.Field("@BrutoUnitPrice")) * (1 + CDec(_headerOB.Field("PriceCut")) / 100)
						priceCatTotalDiscount = _headerOB.Field("PriceCut")
						
						If CInt(.Field("GRArticle.IDGRArticlePriceCat")) <> 0 Then
							If CInt(_headerOB.Field("GRCompany.IDGRCompanyPriceCat" & _priceListSuffix)) <> 0 OrElse CInt(_headerOB.Field("Partner.IDGRCompanyPriceCat" & _priceListSuffix)) <> 0 Then
								If Not _GRPriceListRel Is Nothing Then
									If Not _GRPriceListRel.EOF Then
										' The category cut is looked up for the article category
										' and the company's price category in the current price
										' list. If there is no match, and the partner differs from
										' the company, the partner's price category is tried.
										oPriceCat = SAFServer.InitObject("SELECT A.PriceCut AS PriceCut FROM GRPriceCatRel A WHERE A.IDGRArticlePriceCat = " & CInt(.Field("GRArticle.IDGRArticlePriceCat")) & " AND A.IDGRCompanyPriceCat = " & CInt(_headerOB.Field("GRCompany.IDGRCompanyPriceCat" & _priceListSuffix)) & " AND A.IDGRPriceList = " & CInt(_GRPriceListRel.Field("IDGRPriceList")), "", "", "", 3)
										If oPriceCat.EOF Then
											If CInt(_headerOB.Field("IDPartner")) <> CInt(_headerOB.Field("IDGRCompany")) Then
												If CInt(_headerOB.Field("Partner.IDGRCompanyPriceCat" & _priceListSuffix)) <> 0 Then
													oPriceCat = SAFServer.InitObject("SELECT A.PriceCut AS PriceCut FROM GRPriceCatRel A WHERE A.IDGRArticlePriceCat = " & CInt(.Field("GRArticle.IDGRArticlePriceCat")) & " AND A.IDGRCompanyPriceCat = " & CInt(_headerOB.Field("Partner.IDGRCompanyPriceCat" & _priceListSuffix)) & " AND A.IDGRPriceList = " & CInt(_GRPriceListRel.Field("IDGRPriceList")), "", "", "", 3)
												End If
											End If
										End If
										If Not oPriceCat.EOF Then
											unitPrice = unitPrice * (1 + CDec(oPriceCat.Field("PriceCut")) / 100)
											brutoUnitPrice = brutoUnitPrice * (1 + CDec(oPriceCat.Field("PriceCut")) / 100)
											discountPriceCatPercent = oPriceCat.Field("PriceCut")
										End If
									End If
								End If
							End If
						End If
					Else
						unitPrice = .Field(_unitPriceField)
						brutoUnitPrice = .Field("@BrutoUnitPrice")
					End If
				Else
					unitPrice = .Field(_unitPriceField)
					brutoUnitPrice = .Field("@BrutoUnitPrice")
				End If
			Else
				unitPrice = .Field(_unitPriceField)
				brutoUnitPrice = .Field("@BrutoUnitPrice")
			End If
		
			If _amountFromSDOrder Then
				If CInt(.Field("OrderRowID")) <> 0 Then
					' A row linked to an order keeps the price taken from the order and drops any
					' cuts computed above.
					unitPrice = .Field(_unitPriceField)
					brutoUnitPrice = .Field("@BrutoUnitPrice")
				End If
			End If
			
			.Field(_priceField) = CRound(unitPrice, GetUnitPriceAccuracy)
			' With rounded prices, Amount and gross amount are built from the rounded unit prices,
			' so they match the displayed price times quantity.
			If _isRoundedPrice Then
				unitPrice = .Field(_priceField)
				brutoUnitPrice = CRound(brutoUnitPrice, GetUnitPriceAccuracy)
			End If

			'generic formula vypoctu slevy:
			.Field(_discountPercentField) = (1 + priceCatTotalDiscount / 100) * (1 + discountPriceCatPercent / 100) * (1 + CShort(_quantityDiscountPercent) / 100) * 100 - 100
			.Field("Amount") = CRound(CDec(.Field("BaseQuantity")) * unitPrice, 2)
			.Field(_grossAmountField) = CRound(CDec(.Field("BaseQuantity")) * brutoUnitPrice, 2)
			If _useIntrastat Then
				.Field("StatAmount") = .Field("Amount")
			End If
		
			If _fillCost Then
				' Produced articles in DDProduction get a production cost. Rows without a
				' completion type use GetCost, with the sender store for DD movements other than
				' DDProduction. Completion rows get zero cost while completion filling is active.
				If CStr(.Field("ArticleType")) = "P" AndAlso _docName = "DDProduction" Then
					.Field(_costFieldName) = GetProductionCost(_rowOB, .Field(_storeIDName))
				
					If _refRate = 0 Then
						.Field(_costFieldName & "Ref") = 0
					Else
						.Field(_costFieldName & "Ref") = CRound(CDec(.Field(_costFieldName)) / _refRate, 2)
					End If
				ElseIf CStr(.Field("CompletionType")) = "" Then
					.Field(_costFieldName) = GetCost(_rowOB, .Field(If(_isDDMovement AndAlso _docName <> "DDProduction", "IDSenderStore", _storeIDName)), False, costRef)
					.Field(_costFieldName & "Ref") = costRef
				ElseIf _doCompletionFill Then
					.Field(_costFieldName) = 0
					.Field(_costFieldName & "Ref") = 0
				End If
			End If
		End With
		Call VAmount
		_needAdjustAmounts = True
		_needRefreshRow = True
		Err.Clear()
ErrorHandler:
		' Reports success only when no error reached the handler, because Err is cleared on the
		' normal path.
		VDiscount = (Err.Number = 0)
		FuncOut("VDiscount")
	End Function

End Class
