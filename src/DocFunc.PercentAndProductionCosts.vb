' Holds two document commands. ComputePercentPricelist asks for a percentage and reprices the
' current item row, each selected row, or every cached row of a "D" row. It combines that
' percentage with an optional category-pair price cut, then recomputes the amounts.
' ComputeProductionCosts confirms with the user, then runs DocProductionCost for the current
' document or for each uncertified selected one. Both methods move the shared _rowOB or DocData
' bookmarks. Option Compare Text makes string tests such as the "D" check case-insensitive.
Option Compare Text

Imports System.Globalization
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class DocFunc


	Public Function ComputePercentPricelist() As Boolean
		On Error GoTo Err
		' With no item row the method returns False without prompting.
		If _rowOB.EOF Then Exit Function


		Dim newGrossUnitPrice, newUnitPrice, priceCut, articlePriceCut As Decimal
		Dim ncCurs As ISAFObject
		Dim PercentList As Decimal
		Dim percentLocaleStr As String
		Dim j As Integer
		Dim rowBookmark As Object

		Dim PercentParams As SAFParamsTypeLib.ISAFParams
		PercentParams = SAFServer.newISAFParams()
		With PercentParams
			' Seeds the percent parameter with 0 so the input box shows a default value.
			ServFunctions.SAFServFunctions.ParamsValue(PercentParams, UIStrings.SStr(UIStrings.safStrings.str_Percent)) = 0
		End With
		If Doc.InputBox(PercentParams, SAFTypeLibNET.SAFMsgBoxStyle.vbOKCancel, UIStrings.SStr(UIStrings.safStrings.str_PricelistDiscount)) Then
			percentLocaleStr = Convert.ToString(ServFunctions.SAFServFunctions.ParamsValue(PercentParams, UIStrings.SStr(UIStrings.safStrings.str_Percent)))
			' Both "." and "," become the current culture's decimal separator, so "5.5" and "5,5"
			' both parse as 5.5 in CDec.
			percentLocaleStr = Replace(percentLocaleStr, ".", NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
			percentLocaleStr = Replace(percentLocaleStr, ",", NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
			PercentList = CDec(percentLocaleStr)
			' Saved so the cursor returns to the user's row after the selected rows are visited.
			rowBookmark = _rowOB.Bookmark
			' j starts at 0 by default; -1 means no selection, so the loop runs once on the
			' current row without moving the bookmark.
			If Doc.SelBookmarks.Count = 0 Then j = -1
			For j = j To Doc.SelBookmarks.Count - 1
				If j > -1 Then _rowOB.Bookmark = Doc.SelBookmarks.Item(j)
				With _rowOB
					_oldAmount = CDec(.Field("Amount"))
					_oldBrutoAmount = CDec(.Field(_grossAmountField))
					' For a "D" row every cached row under "Next" is repriced instead of the row
					' itself.
					If CStr(.Field(_compTypeName)) = "D" Then 'bevuxen az osszes NGRCache sor
						With Doc.CachedRows(_rowName, "Next")
							.FirstRec()
							Do Until .EOF
								' Example: unit price 200 at +10% gives 220. A PriceCut of -5 then
								' gives 220 × 0.95 = 209.
								newUnitPrice = CDec(.Field(_unitPriceField)) * (1 + PercentList / 100)
								newGrossUnitPrice = CDec(.Field("@BrutoUnitPrice")) * (1 + PercentList / 100)
								priceCut = PercentList
								articlePriceCut = 0
								' The category lookup is skipped only when both _withoutPriceCut
								' and _quantityDiscount are set.
								If Not _withoutPriceCut OrElse Not _quantityDiscount Then   'GPArticle-based PriceCut
									' CInt acts as a test: a zero article price category means no
									' lookup.
									If Not _isCampaignPrice AndAlso Not _isCampaign AndAlso CInt(.Field("GRArticle.IDGRArticlePriceCat")) Then
										If CInt(DocData.Field("GRCompany.IDGRCompanyPriceCat" & _priceListSuffix)) Then
											ncCurs = SAFServer.InitObject("SELECT PriceCut FROM GRPriceCatRel" & _
											 " WHERE IDGRArticlePriceCat = " & CStr(CInt(.Field("GRArticle.IDGRArticlePriceCat"))) & _
											 " AND IDGRCompanyPriceCat = " & CStr(CInt(DocData.Field("GRCompany.IDGRCompanyPriceCat" & _priceListSuffix))), "", "", "", SAFTypeLibNET.SAFRecordSetType.safSnapshot)
											If Not ncCurs.EOF Then
												newUnitPrice *= (1 + CDec(ncCurs.Field("PriceCut")) / 100)
												newGrossUnitPrice *= (1 + CDec(ncCurs.Field("PriceCut")) / 100)
												articlePriceCut = CDec(ncCurs.Field("PriceCut"))
											End If
										End If
									End If
								End If
								' The two percentages compound. 10 and -5 give 1.10 × 0.95 × 100 −
								' 100 = 4.5.
								.Field(_discountPercentField) = (1 + priceCut / 100) * (1 + articlePriceCut / 100) * 100 - 100
								.Field(_priceField) = CRound(newUnitPrice, GetUnitPriceAccuracy())
								' With rounded prices, amounts use the stored rounded unit price,
								' so amount equals quantity times the displayed price.
								If _isRoundedPrice Then
									newUnitPrice = CDec(.Field(_priceField))
									newGrossUnitPrice = CRound(newGrossUnitPrice, GetUnitPriceAccuracy())
								End If
								' Amounts are rounded to two decimals after multiplying by
								' BaseQuantity.
								.Field("Amount") = CRound(CDec(.Field("BaseQuantity")) * newUnitPrice, 2)
								.Field(_grossAmountField) = CRound(CDec(.Field("BaseQuantity")) * newGrossUnitPrice, 2)
								If _useIntrastat Then
									.Field("StatAmount") = .Field("Amount")
								End If
								.NextRec()
							Loop
						End With
					Else
						' a beszurt recordra
						newUnitPrice = CDec(.Field(_unitPriceField)) * (1 + PercentList / 100)
						' Same pricing as the cached-row loop, applied only to the current row.
						newGrossUnitPrice = CDec(.Field("@BrutoUnitPrice")) * (1 + PercentList / 100)
						priceCut = PercentList
						articlePriceCut = 0
						If Not _withoutPriceCut OrElse Not _quantityDiscount Then   'GPArticle-based PriceCut
							If Not _isCampaignPrice AndAlso Not _isCampaign AndAlso CInt(.Field("GRArticle.IDGRArticlePriceCat")) Then
								If CInt(DocData.Field("GRCompany.IDGRCompanyPriceCat" & _priceListSuffix)) Then
									ncCurs = SAFServer.InitObject("SELECT PriceCut FROM GRPriceCatRel" & _
									 " WHERE IDGRArticlePriceCat = " & CStr(CInt(.Field("GRArticle.IDGRArticlePriceCat"))) & _
									 " AND IDGRCompanyPriceCat = " & CStr(CInt(DocData.Field("GRCompany.IDGRCompanyPriceCat" & _priceListSuffix))), "", "", "", SAFTypeLibNET.SAFRecordSetType.safSnapshot)
									If Not ncCurs.EOF Then
										newUnitPrice *= (1 + CDec(ncCurs.Field("PriceCut")) / 100)
										newGrossUnitPrice *= (1 + CDec(ncCurs.Field("PriceCut")) / 100)
										articlePriceCut = CDec(ncCurs.Field("PriceCut"))
									End If
								End If
							End If
						End If
						.Field(_discountPercentField) = (1 + priceCut / 100) * (1 + articlePriceCut / 100) * 100 - 100
						.Field(_priceField) = CRound(newUnitPrice, GetUnitPriceAccuracy())
						If _isRoundedPrice Then
							newUnitPrice = CDec(.Field(_priceField))
							newGrossUnitPrice = CRound(newGrossUnitPrice, GetUnitPriceAccuracy())
						End If
						.Field("Amount") = CRound(CDec(.Field("BaseQuantity")) * newUnitPrice, 2)
						.Field(_grossAmountField) = CRound(CDec(.Field("BaseQuantity")) * newGrossUnitPrice, 2)
						If _useIntrastat Then
							.Field("StatAmount") = .Field("Amount")
						End If
					End If
				End With
				' Completion rows are refilled per row with _oldQuantity reset to 0.
				If _useCompletionFill Then
					_oldQuantity = 0
					_doCompletionFill = True
					FillCompletionRows()
				End If
				' Recalculates amounts for the row just repriced before moving on.
				VAmount()
			Next
			_rowOB.Bookmark = rowBookmark
			Doc.RefreshBrowser(_rowName & ".Amount")
		Else
			Exit Function
		End If

' Normal completion also falls through here, so both success and error return True.
Err:
		Return True
	End Function

	Function ComputeProductionCosts() As Boolean
		' If the DDStoreDRow lookup fails, row stays Nothing and DDStoreInBrowse stays False.
		On Error Resume Next
		Dim DDStoreInBrowse As Boolean
		Dim row As SAF.SAFTypeLibNET.ISAFObject = Doc("DDStoreDRow")
		If Not row Is Nothing Then DDStoreInBrowse = True
		On Error GoTo Err
		' Certification blocks the run only for a single document or a DDStore row; with a
		' multi-selection, certified documents are skipped in the loop instead.
		If DDStoreInBrowse OrElse Doc.SelBookmarks.Count <= 1 Then
			' only check 1 row on copy-pasted value change in non-DDStore rows
			If CBool(DocData.Field("ISCertified")) Then
				Doc.MsgBox(SAFServer.Translate("Err_ChangeCertifiedDoc", SAFTypeLibNET.SAFLanguageEnum.saflangEnglish, UIStrings.gSAFLanguage), SAFTypeLibNET.SAFMsgBoxStyle.vbOKOnly, "", Nothing)
				' Jumps to the exit, returning True without computing anything.
				GoTo Err
			End If
		End If
		If Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_ProductionCostsMsg), SAFTypeLibNET.SAFMsgBoxStyle.vbYesNo, "", Nothing) = SAFTypeLibNET.SAFMsgBoxResult.vbYes Then
			Doc.StatusMsg(UIStrings.SStr(UIStrings.safStrings.str_ProductionCostsStatus))
			' Each selected bookmark moves DocData, and only rows with IsCertified 0 get costed.
			If Not DDStoreInBrowse AndAlso Doc.SelBookmarks.Count > 1 Then
				For Each r As Object In Doc.SelBookmarks
					DocData.Bookmark = r
					If CInt(DocData.Field("IsCertified")) = 0 Then DocProductionCost(CInt(DocData.Field("ID")))
				Next
			Else
				DocProductionCost(CInt(DocData.Field("ID")))
			End If
			Doc.StatusMsg("")
			' Refreshes all views so the new costs become visible.
			Doc.CmdExecute("cmdViewRefreshAll", Nothing, False)
		End If
Err:
		Return True
	End Function

End Class
