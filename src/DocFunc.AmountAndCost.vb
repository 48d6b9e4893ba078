' Recalculates a document row's derived figures after its amount or cost is edited. These are unit
' price, tax-inclusive unit price, markup, cover (margin) percent and amount, and discount against
' the unit price field. VAmount and VCost both raise _doCompletionFill and _needAdjustAmounts on
' the shared _rowOB. When _adjustRowDiscounts is set, they rewrite the "@" fields using the header
' ExchangeRate and then raise _needRefreshRow. VCost first rounds Cost and keeps CostRef
' consistent through _refRate. VAmount also warns about a minimum markup taken from price category
' relations and copies Amount into StatAmount for Intrastat.
Option Compare Text

Imports Mellaria.SAF
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class DocFunc

#Region "Script functions"

#End Region

    'Handling of Intrastat fields

    Public Function VAmount() As Boolean
        FuncIn("VAmount")
        ' Any runtime error jumps to L0, so later steps are skipped and fields may be left partly
        ' updated, but the function still returns True.
        On Error GoTo L0
        Dim cost As Decimal
        Dim PriceListOB As ISAFObject

        _doCompletionFill = True

        _needAdjustAmounts = True

        If _adjustRowDiscounts Then
            With _rowOB
                If CDec(.Field("Quantity")) <> 0 Then
                    ' Unit price is Amount divided by Quantity, e.g. Amount 150 and Quantity 3
                    ' give 50.
                    .let_Field("@UnitPrice", CDec(.Field("Amount")) / CDec(.Field("Quantity")))
                    If _storeRows Then
                        If CDec(.Field("Cost")) <> 0 Then
                            ' Markup over cost, with Amount converted by ExchangeRate unless the
                            ' rate is zero. For example, Amount 100, rate 1.2 and Cost 100 give
                            ' (120 - 100) / 100 * 100 = 20.
                            .let_Field("@RetailPercent", CDec(Round((If(CDec(_headerOB.Field("ExchangeRate")) = 0, CDec(.Field("Amount")), CDec(.Field("Amount")) * CDec(_headerOB.Field("ExchangeRate"))) - CDec(.Field("Cost"))) / CDec(.Field("Cost")) * 100, 2)))
                        Else
                            .let_Field("@RetailPercent", 0)
                        End If
                        If CDec(.Field("Amount")) <> 0 Then
                            If CDec(_headerOB.Field("ExchangeRate")) = 0 Then
                                ' Without a rate, Amount 200 and Cost 150 give 100 - 75 = 25
                                ' percent, and the next line gives a cover amount of 50.
                                .let_Field("@CoverPercent", CDec(Round(100 - ((100 * CDec(.Field("Cost"))) / CDec(.Field("Amount"))), 2)))
                                .let_Field("@CoverAmount", CDec(.Field("Amount")) - CDec(.Field("Cost")))
                            Else
                                ' The converted amount is used as the divisor here, and the cover
                                ' amount below subtracts Cost from that converted amount rounded
                                ' to 2 decimals.
                                .let_Field("@CoverPercent", CDec(Round(100 - ((100 * CDec(.Field("Cost"))) / (CDec(.Field("Amount")) * CDec(_headerOB.Field("ExchangeRate")))), 2)))
                                .let_Field("@CoverAmount", CDec(Round(CDec(.Field("Amount")) * CDec(_headerOB.Field("ExchangeRate")), 2)) - CDec(.Field("Cost")))
                            End If
                        Else
                            .let_Field("@CoverPercent", 0)
                            .let_Field("@CoverAmount", 0)
                        End If
                    End If
                    If _useRowTaxAmounts Then
                        If CDec(.Field("TaxAmount")) <> 0 Then
                            If CDec(.Field("BaseQuantity")) <> 0 Then
                                ' The row tax is spread over BaseQuantity and added to the net
                                ' unit price.
                                .let_Field("@UnitPriceTax", CDec(.Field("@UnitPrice")) + (CDec(.Field("TaxAmount")) / CDec(.Field("BaseQuantity"))))
                            Else
                                .let_Field("@UnitPriceTax", .Field("@UnitPrice"))
                            End If
                        Else
                            ' Without a stored tax amount, the gross is derived from the tax
                            ' percent, rounded to 2 decimals, then divided by Quantity. For
                            ' example, Amount 100 at 25 percent over 4 units gives 31.25.
                            .let_Field("@UnitPriceTax", CRound(CDec(.Field("Amount")) * (1 + (CDec(.Field("GRTax.TaxPercent")) / 100)), 2) / CDec(.Field("Quantity")))
                        End If
                    Else
                        .let_Field("@UnitPriceTax", CRound(CDec(.Field("Amount")) * (1 + (CDec(.Field("GRTax.TaxPercent")) / 100)), 2) / CDec(.Field("Quantity")))
                    End If
                    If _usePriceList Then
                        If _isOutGo Then
                            If Not _isCampaign Then
                                If CInt(.Field("GRArticle.IDGRArticlePriceCat")) <> 0 Then
                                    ' The check runs only if the company or the partner has a
                                    ' price category for the current suffix.
                                    If CInt(DocData.Field("GRCompany.IDGRCompanyPriceCat" & _priceListSuffix)) <> 0 OrElse CInt(DocData.Field("Partner.IDGRCompanyPriceCat" & _priceListSuffix)) <> 0 Then
                                        ' The lookup tries the company category first, even when
                                        ' only the partner category is nonzero.
                                        PriceListOB = SAFServer.InitObject("SELECT A.MinMarkup AS MinMarkup FROM GRPriceCatRel A WHERE A.IDGRArticlePriceCat = " & CInt(.Field("GRArticle.IDGRArticlePriceCat")) & " AND A.IDGRCompanyPriceCat = " & CInt(DocData.Field("GRCompany.IDGRCompanyPriceCat" & _priceListSuffix)), "", "", "", SAFRecordSetType.safSnapshot)
                                        If PriceListOB.EOF Then
                                            ' It falls back to the partner category only when the
                                            ' partner is a different record from the company.
                                            If CInt(DocData.Field("IDPartner")) <> CInt(DocData.Field("IDGRCompany")) AndAlso CInt(DocData.Field("Partner.IDGRCompanyPriceCat" & _priceListSuffix)) <> 0 Then
                                                PriceListOB = SAFServer.InitObject("SELECT A.MinMarkup AS MinMarkup FROM GRPriceCatRel A WHERE A.IDGRArticlePriceCat = " & CInt(.Field("GRArticle.IDGRArticlePriceCat")) & " AND A.IDGRCompanyPriceCat = " & CInt(DocData.Field("Partner.IDGRCompanyPriceCat" & _priceListSuffix)), "", "", "", SAFRecordSetType.safSnapshot)
                                            End If
                                        End If
                                        If Not PriceListOB.EOF Then
                                            ' Cost comes from CountCost for this article, store
                                            ' and row rather than from the row's Cost field.
                                            cost = CountCost(_SAFConnect, .Field(_articleIDName), .Field(_storeIDName), .Field("ID"), False, .Field("ArticleType"))
                                            If CDec(PriceListOB.Field("MinMarkup")) > 0 Then
                                                If cost > 0 Then
                                                    ' The minimum unit price is cost * (1 + MinMarkup /
                                                    ' 100). Cost 80 with MinMarkup 25 gives 100, so a
                                                    ' unit price of 90 warns with 100 * Quantity to two
                                                    ' decimals. Only a message is shown, and no field is
                                                    ' changed.
                                                    If CDec(.Field("@UnitPrice")) < (cost + (CDec(PriceListOB.Field("MinMarkup")) / 100 * cost)) Then
                                                        Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_MinMarkup, Format((cost + (CDec(PriceListOB.Field("MinMarkup")) / 100 * cost)) * CDec(.Field("Quantity")), ".00")))
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    ' With zero Quantity, every derived field is reset so that no division by
                    ' Quantity happens.
                    .let_Field("@UnitPrice", 0)
                    .let_Field("@UnitPriceTax", 0)
                    .let_Field("@CoverPercent", 0)
                    .let_Field("@CoverAmount", 0)
                    .let_Field("@RetailPercent", 0)
                End If
                If CDec(.Field("BaseQuantity")) <> 0 AndAlso CDec(.Field(_unitPriceField)) <> 0 Then
                    ' Amount per base unit is rounded to unit price accuracy and compared with the
                    ' unit price field. Amount 90, BaseQuantity 1 and price 100 give -10, so
                    ' negative values are below that price.
                    .let_Field("@Discount", CRound(((CRound((CDec(.Field("Amount")) / CDec(.Field("BaseQuantity"))), GetUnitPriceAccuracy()) - CDec(.Field(_unitPriceField))) / CDec(.Field(_unitPriceField)) * 100), 2))
                Else
                    .let_Field("@Discount", 0)
                End If

                If _useIntrastat Then
                    ' Intrastat's statistical amount simply mirrors the row amount.
                    .let_Field("StatAmount", .Field("Amount"))
                End If

                ' The gross amount is adjusted only after all derived fields above are in place.
                AdjustGrossAmount()

            End With
            ' This flags that the row must be redisplayed with the recalculated fields.
            _needRefreshRow = True
        End If
L0:
        FuncOut("VAmount")
        Return True
    End Function

    Public Function VCost() As Boolean
        FuncIn("VCost")
        On Error GoTo L0

        _doCompletionFill = True

        _needAdjustAmounts = True

        With _rowOB
            ' The previous amounts are saved before any recalculation so that later steps can
            ' compare against them.
            _oldAmount = .Field("Amount")
            _oldBrutoAmount = .Field(_grossAmountField)
            ' When a reference currency cell is edited in REF cost mode, CostRef is the input and
            ' Cost is derived, e.g. CostRef 10 * rate 7.5 = 75. Otherwise Cost is the input.
            If Doc.Cell.CostMode = "REF" AndAlso Doc.Cell.CellType = Cellinfo.cellTypes.ctRefCurData Then
                .let_Field("CostRef", CRound(.Field("CostRef"), 2))
                .let_Field("Cost", CRound(CDec(.Field("CostRef")) * _refRate, 2))
            Else
                .let_Field("Cost", CRound(.Field("Cost"), 2))
                ' A zero rate yields CostRef 0 instead of a division by zero.
                If _refRate = 0 Then
                    .let_Field("CostRef", 0)
                Else
                    .let_Field("CostRef", CRound(CDec(.Field("Cost")) / _refRate, 2))
                End If
            End If
        End With
        If _adjustRowDiscounts Then
            With _rowOB
                ' This repeats VAmount's markup and cover formulas, but does not touch unit
                ' prices, tax prices or discount.
                If CDec(.Field("Quantity")) <> 0 Then
                    If _storeRows Then
                        If CDec(.Field("Cost")) <> 0 Then
                            .let_Field("@RetailPercent", CDec(Round((If(CDec(_headerOB.Field("ExchangeRate")) = 0, CDec(.Field("Amount")), CDec(.Field("Amount")) * CDec(_headerOB.Field("ExchangeRate"))) - CDec(.Field("Cost"))) / CDec(.Field("Cost")) * 100, 2)))
                        Else
                            .let_Field("@RetailPercent", 0)
                        End If
                        If CDec(.Field("Amount")) <> 0 Then
                            If CDec(_headerOB.Field("ExchangeRate")) = 0 Then
                                .let_Field("@CoverPercent", CDec(Round(100 - ((100 * CDec(.Field("Cost"))) / CDec(.Field("Amount"))), 2)))
                                .let_Field("@CoverAmount", CDec(.Field("Amount")) - CDec(.Field("Cost")))
                            Else
                                .let_Field("@CoverPercent", CDec(Round(100 - ((100 * CDec(.Field("Cost"))) / (CDec(.Field("Amount")) * CDec(_headerOB.Field("ExchangeRate")))), 2)))
                                .let_Field("@CoverAmount", CDec(Round(CDec(.Field("Amount")) * CDec(_headerOB.Field("ExchangeRate")), 2)) - CDec(.Field("Cost")))
                            End If
                        Else
                            .let_Field("@CoverPercent", 0)
                            .let_Field("@CoverAmount", 0)
                        End If
                    End If
                Else
                    ' With zero Quantity, only the cost-dependent fields are cleared.
                    .let_Field("@CoverPercent", 0)
                    .let_Field("@CoverAmount", 0)
                    .let_Field("@RetailPercent", 0)
                End If
            End With
            _needRefreshRow = True
        End If
L0:
        FuncOut("VCost")
        Return True
    End Function

End Class
