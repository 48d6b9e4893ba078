' Validation handlers for document header and row fields: reference number, document, deal, prompt
' and delivery dates, payment and delivery terms, country and tax. They read and write the header
' through DocData and the rows through _rowOB. When a row's _compTypeName field is non-empty,
' values are also pushed into the records returned by Doc.CachedRows(_rowName, "Next"). Instead of
' refreshing directly, most handlers raise flags such as _needRefreshHeader, _needRowRequery,
' _needRefreshBrowser and _needAdjustAmountsAll. Each handler returns True only when it reaches
' its final assignment; a failed check or any runtime error jumps to FuncError, which still calls
' FuncOut.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Partial Public Class DocFunc

    Public Function VGRDocSeries() As Boolean

        FuncIn("VGRDocSeries")

        On Error GoTo FuncError

        ' Resets DocNo to 0 and redraws only that header field; nothing else is checked.
        DocData.let_Field("DocNo", 0)
        Doc.RefreshHeader("DocNo")

        VGRDocSeries = True

FuncError:
        FuncOut("VGRDocSeries")

    End Function
    Public Function VReferenceNo() As Boolean

        Dim fieldVal As String
        Dim fieldValTarget As String

        FuncIn("VReferenceNo")

        On Error GoTo FuncError

        Doc.StatusMsg("")
        With DocData
            ' fieldVal holds the name of the field behind the current cell, so the same check can
            ' serve any reference-number column.
            fieldVal = Doc.Cell.xExpr
            ' An empty value is accepted without any check.
            If Not CStr(.Field(fieldVal)) = "" Then
                ' Option Compare Text makes this comparison case-insensitive, so a trailing "r"
                ' also matches. For "12345R", the text "123450" is passed to SetTargetFigure and
                ' the result is stored in the field.
                If Right(.Field(fieldVal), 1) = "R" Then
                    .Field(fieldVal) = SetTargetFigure(Left(.Field(fieldVal), Len(.Field(fieldVal)) - 1) & "0")
                    _needRefreshHeader = True
                End If
                ' The stored value, rewritten or not, must equal its own SetTargetFigure result;
                ' otherwise the handler fails.
                fieldValTarget = SetTargetFigure(.Field(fieldVal))
                If Not CStr(.Field(fieldVal)) = fieldValTarget Then
                    ' The message is given the last character of the expected value, so the user
                    ' sees which final character was expected.
                    Doc.StatusMsg((SStr(safStrings.str_InvoiceNoNotCorrect, Right(fieldValTarget, 1))))
                    GoTo FuncError
                End If
            End If

        End With

        VReferenceNo = True
FuncError:
        FuncOut("VReferenceNo")

    End Function
    Public Function VDocDate() As Boolean

        Dim clsDate As Date
        Dim refType As String

        FuncIn("VDocDate")

        On Error GoTo FuncError

        With DocData
            ' Dates before 1900-01-01 count as missing. This branch only shows a message, but the
            ' handler still returns False because the True assignment is skipped.
            If CDate(.Field("DocDate")) < #1/1/1900# Then
                Doc.StatusMsg(SAFServer.Translate("Err_DocDateMissing", SAFLanguageEnum.saflangEnglish, gSAFLanguage))
            Else

                ' RefType selects which "DateFixed" option is read; when it is blank, the data
                ' object's SAFType is used.
                refType = .Field("RefType")
                If Len(refType) = 0 Then
                    refType = .SAFType
                End If
                ' The option value is an OLE Automation date number. An unset option of 0 gives
                ' 1899-12-30, which fails the test on the next line, so no closed-period check is
                ' made.
                clsDate = Date.FromOADate(CDbl(CDec(_SAFConnect.GetOption(0, "DateFixed", GetSysName(refType), 0, False))))
                If clsDate > #1/1/1900# Then
                    If CDate(.Field("DocDate")) > #1/1/1900# Then
                        If CDate(.Field("DocDate")) < clsDate Then
                            Doc.StatusMsg(SAFServer.Translate("Err_DocInClosedPeriod", SAFLanguageEnum.saflangEnglish, gSAFLanguage))
                            GoTo FuncError
                        End If
                    End If
                End If

                ' The accepted window runs from Today - (_docDateLimitMin - 1) to Today +
                ' (_docDateLimit - 1). For example, with _docDateLimit = 30, a date 30 days ahead
                ' prompts the user. Answering Yes keeps the date; answering No fails the handler.
                If CDate(.Field("DocDate")) > Today.AddDays(_docDateLimit - 1) OrElse CDate(.Field("DocDate")) < Today.AddDays(-_docDateLimitMin + 1) OrElse CDate(.Field("DocDate")) < #1/1/1900# Then
                    If Doc.MsgBox(SStr(safStrings.str_DocDateOutOfRange), SAFMsgBoxStyle.vbYesNo, "", Nothing) = SAFMsgBoxResult.vbNo Then
                        GoTo FuncError
                    End If
                End If
                ' A prompt date earlier than the document date is rejected only when no payment
                ' term is set. When a term is set, VTermPayment (called below) recomputes
                ' PromptDate from the new DocDate.
                If _useTermPayment Then
                    If CDate(.Field("PromptDate")) > #1/1/1900# Then
                        If CDate(.Field("PromptDate")) < CDate(.Field("DocDate")) Then
                            If CInt(.Field("IDGRTermPayment")) = 0 Then
                                Doc.StatusMsg(SStr(safStrings.str_PromptDateOutOfRange))
                                GoTo FuncError
                            End If
                        End If
                    End If
                End If
                ' DealDate follows DocDate before the payment term is applied. The result of
                ' VTermPayment is ignored.
                .let_Field("DealDate", .Field("DocDate"))
                VTermPayment()
                VDocDate = True
                Doc.StatusMsg("")
            End If
        End With

FuncError:
        ' DealDate is copied again here so that it matches DocDate in every outcome, including a
        ' missing date, a rejected date or a runtime error.
        DocData.let_Field("DealDate", DocData.Field("DocDate"))
        _needRefreshHeader = True
        FuncOut("VDocDate")

    End Function
    Public Function VDealDate() As Boolean

        Dim clsDate As Date
        Dim refType As String

        FuncIn("VDealDate")

        On Error GoTo FuncError

        With DocData
            ' Mirrors VDocDate but checks DealDate, uses its own message keys and does not touch
            ' payment terms or other fields.
            If CDate(.Field("DealDate")) < #1/1/1900# Then
                Doc.StatusMsg(SAFServer.Translate("Err_DealDateMissing", SAFLanguageEnum.saflangEnglish, gSAFLanguage))
            Else

                refType = .Field("RefType")
                If Len(refType) = 0 Then
                    refType = .SAFType
                End If
                ' Same closing-date lookup as in VDocDate. A zero option disables the
                ' closed-period test.
                clsDate = Date.FromOADate(CDbl(CDec(_SAFConnect.GetOption(0, "DateFixed", GetSysName(refType), 0, False))))
                If clsDate > #1/1/1900# Then
                    If CDate(.Field("DealDate")) > #1/1/1900# Then
                        If CDate(.Field("DealDate")) < clsDate Then
                            Doc.StatusMsg(SAFServer.Translate("Err_DealDateOutOfRange", SAFLanguageEnum.saflangEnglish, gSAFLanguage))
                            GoTo FuncError
                        End If
                    End If
                End If

                ' The same day window as for DocDate applies, driven by _docDateLimit and
                ' _docDateLimitMin.
                If CDate(.Field("DealDate")) > Today.AddDays(_docDateLimit - 1) OrElse CDate(.Field("DealDate")) < Today.AddDays(-_docDateLimitMin + 1) OrElse CDate(.Field("DealDate")) < #1/1/1900# Then
                    If Doc.MsgBox(SStr(safStrings.str_DocDateOutOfRange), SAFMsgBoxStyle.vbYesNo, "", Nothing) = SAFMsgBoxResult.vbNo Then
                        GoTo FuncError
                    End If
                End If
                VDealDate = True
                Doc.StatusMsg("")
            End If
        End With

FuncError:
        FuncOut("VDealDate")

    End Function
    Public Function VTermPayment() As Boolean

        Dim rowTermsD As Mellaria.SAF.SAFTypeLibNET.ISAFObject

        FuncIn("VTermPayment")

        On Error GoTo FuncError

        ' When _useTermPayment is off, only the header-refresh flag is set and the handler still
        ' returns True.
        If _useTermPayment Then
            With DocData
                If CInt(.Field("IDGRTermPayment")) <> 0 Then
                    ' Selects the term row(s) with the largest PromptTime for this term. If
                    ' several rows share that maximum, only the first record read is used. The ID
                    ' is passed through CInt before being added to the SQL text.
                    rowTermsD = SAFServer.InitObject("SELECT A.PromptTime, A.PenaltyPercent FROM GRTermPaymentRow A WHERE A.IDGRTermPayment = " & CInt(.Field("IDGRTermPayment")) & " AND A.PromptTime = (SELECT Max(X.PromptTime) FROM GRTermPaymentRow X WHERE X.IDGRTermPayment = " & CInt(.Field("IDGRTermPayment")) & ")", "", "", "", SAFRecordSetType.safSnapshot)
                    If Not rowTermsD.EOF Then
                        ' PromptDate = DocDate + PromptTime days. For example, DocDate 10 March
                        ' with PromptTime 14 gives 24 March. No term rows leaves PromptDate
                        ' unchanged.
                        .let_Field("PromptDate", CDate(.Field("DocDate")).AddDays(CDec(rowTermsD.Field("PromptTime"))))
                        ' When _addNewByOld is set, PenaltyPercent is left as it is, and the
                        ' partner and company overrides below are also skipped.
                        If Not _addNewByOld Then
                            .let_Field("PenaltyPercent", rowTermsD.Field("PenaltyPercent"))
                        End If
                    End If
                End If
                If Not _addNewByOld Then
                    ' A non-zero partner penalty overrides the term's value, then a non-zero
                    ' company penalty does. If both are zero, the term value (or the existing
                    ' value) remains.
                    If CDec(.Field("Partner.PenaltyPercent")) <> 0 Then
                        .Field("PenaltyPercent") = .Field("Partner.PenaltyPercent")
                    ElseIf CDec(.Field("GRCompany.PenaltyPercent")) <> 0 Then
                        .Field("PenaltyPercent") = .Field("GRCompany.PenaltyPercent")
                    End If
                End If
            End With
        End If
        _needRefreshHeader = True

        VTermPayment = True

FuncError:
        FuncOut("VTermPayment")

    End Function
    Public Function VPromptDate() As Boolean

        FuncIn("VPromptDate")

        On Error GoTo FuncError

        With DocData
            ' A prompt date before 1900-01-01 counts as unset and is accepted; otherwise it must
            ' not precede DocDate.
            If CDate(.Field("PromptDate")) > #1/1/1900# Then
                If CDate(.Field("PromptDate")) < CDate(.Field("DocDate")) Then
                    Doc.StatusMsg(SStr(safStrings.str_PromptDateOutOfRange))
                    GoTo FuncError
                End If
            End If
        End With

        VPromptDate = True
        Doc.StatusMsg("")

FuncError:
        FuncOut("VPromptDate")

    End Function

    Public Function VTermDelivery() As Boolean

        FuncIn("VTermDelivery")

        On Error GoTo FuncError

        ' Delivery terms are applied only when enabled and not in _addNewByOld mode. The refresh
        ' flag and the True result still follow in every case.
        If _useTermDelivery And Not _addNewByOld Then
            With DocData
                If CInt(.Field("IDGRTermDelivery")) <> 0 Then
                    ' DeliveryDate = DocDate + the term's DeliveryTime days. VDeliveryDate then
                    ' copies the new date into the rows.
                    .let_Field("DeliveryDate", CDate(.Field("DocDate")).AddDays(CDec(.Field("GRTermDelivery.DeliveryTime"))))
                    VDeliveryDate()
                End If
            End With
        End If
        _needRefreshHeader = True

        VTermDelivery = True

FuncError:
        FuncOut("VTermDelivery")

    End Function

    Public Function VDeliveryDate() As Boolean

        FuncIn("VDeliveryDate")

        On Error GoTo FuncError

        If _rowDeliveryDates Then
            With _rowOB
                Dim dateDocDeliveryDate As Date
                ' The header date is read once, before the loop, so every row receives the same
                ' value.
                dateDocDeliveryDate = DocData.Field("DeliveryDate")
                .FirstRec()
                While Not .EOF
                    If Len(.Field(_compTypeName)) > 0 Then
                        Dim sessRowOB As Mellaria.SAF.SAFTypeLibNET.ISAFObject
                        ' The cached sub-rows are fetched while the outer row is current, so each
                        ' fetch presumably returns the records belonging to that row.
                        sessRowOB = Doc.CachedRows(_rowName, "Next")
                        sessRowOB.FirstRec()
                        While Not sessRowOB.EOF
                            sessRowOB.let_Field("DeliveryDate", dateDocDeliveryDate)
                            sessRowOB.NextRec()
                        End While
                        sessRowOB = Nothing
                    End If
                    .let_Field("DeliveryDate", dateDocDeliveryDate)
                    .NextRec()
                End While
            End With
        End If
        ' These flags are set even when _rowDeliveryDates is off and no row was changed.
        _needRowRequery = True
        _needRefreshBrowser = True

        VDeliveryDate = True

FuncError:
        FuncOut("VDeliveryDate")

    End Function
    Public Function VCountry() As Boolean

        FuncIn("VCountry")

        On Error GoTo FuncError

        ' Unlike VDeliveryDate, this handler has no enabling flag: the header Country is always
        ' copied into every row and its cached sub-rows.
        With _rowOB
            Dim countryCode As String
            countryCode = DocData.Field("Country")
            .FirstRec()
            While Not .EOF
                If Len(.Field(_compTypeName)) > 0 Then
                    Dim sessRowOB As Mellaria.SAF.SAFTypeLibNET.ISAFObject
                    sessRowOB = Doc.CachedRows(_rowName, "Next")
                    sessRowOB.FirstRec()
                    While Not sessRowOB.EOF
                        sessRowOB.let_Field("Country", countryCode)
                        sessRowOB.NextRec()
                    End While
                    sessRowOB = Nothing
                End If
                .let_Field("Country", countryCode)
                .NextRec()
            End While
        End With
        _needRowRequery = True
        _needRefreshBrowser = True

        VCountry = True

FuncError:
        FuncOut("VCountry")

    End Function

    Public Function VRowTax() As Boolean

        Dim tax As Integer

        FuncIn("VRowTax")

        On Error GoTo FuncError

        ' Works on the current row only, whereas VTax rewrites every row.
        With _rowOB
            ' A zero tax ID clears the row's tax amounts only when _useRowTaxAmounts is on. Its
            ' cached sub-rows keep their tax in this case.
            If CInt(.Field("IDGRTax")) = 0 Then
                If _useRowTaxAmounts Then
                    .let_Field("TaxAmount", 0)
                    .let_Field("TaxAmountBase", 0)
                    .let_Field("TaxAmountRef", 0)
                End If
            Else
                If Len(.Field(_compTypeName)) > 0 Then
                    tax = .Field("IDGRTax")
                    Dim sessRowOB As Mellaria.SAF.SAFTypeLibNET.ISAFObject
                    sessRowOB = Doc.CachedRows(_rowName, "Next")
                    sessRowOB.FirstRec()
                    While Not sessRowOB.EOF
                        sessRowOB.let_Field("IDGRTax", tax)
                        ' Each sub-row is requeried after its tax ID changes so that values
                        ' depending on the tax are refreshed.
                        sessRowOB.Requery(True, False, False)
                        sessRowOB.NextRec()
                    End While
                    sessRowOB = Nothing
                End If
            End If
            If _adjustRowDiscounts Then
                ' The amounts are captured before VAmount runs, which gives VAmount the pre-change
                ' values to compare against.
                _oldAmount = .Field("Amount")
                _oldBrutoAmount = .Field(_grossAmountField)
                VAmount()
            End If
        End With

        ' Clearing these flags forces row tax amounts to be re-examined and all amounts to be
        ' readjusted later.
        _rowTaxAmountsChecked = False
        _existRowTaxAmounts = False
        _needAdjustAmountsAll = True

        VRowTax = True

FuncError:
        FuncOut("VRowTax")

    End Function
    Public Function VRowTaxAmount() As Boolean

        FuncIn("VRowTaxAmount")

        On Error GoTo FuncError

        ' VRowTax may already have run VAmount. The amounts are then captured again, after that
        ' recalculation.
        VRowTax()
        _oldAmount = _rowOB.Field("Amount")
        _oldBrutoAmount = _rowOB.Field(_grossAmountField)
        _needRefreshHeader = True

        VRowTaxAmount = True

FuncError:
        FuncOut("VRowTaxAmount")

    End Function
    Public Function VTax() As Boolean

        Dim tax As Integer
        Dim taxCorrFactor As Decimal

        FuncIn("VTax")

        On Error GoTo FuncError

        With DocData
            ' A zero header tax clears the header tax amounts. Row taxes are removed only if rows
            ' exist, _ignoreTaxMessage is off and the user answers Yes. Answering No leaves the
            ' rows unchanged, but the handler still returns True.
            If CInt(.Field("IDGRTax")) = 0 Then
                .let_Field("TaxAmount", 0)
                .let_Field("TaxAmountBase", 0)
                .let_Field("TaxAmountRef", 0)
                _needRefreshHeader = True
                With _rowOB
                    .FirstRec()
                    If Not .EOF And Not _ignoreTaxMessage Then
                        If Doc.MsgBox(SStr(safStrings.str_DeleteRowTax), SAFMsgBoxStyle.vbYesNo, "", Nothing) = SAFMsgBoxResult.vbYes Then
                            While Not .EOF
                                If Len(.Field(_compTypeName)) > 0 Then
                                    Dim sessRowOB As Mellaria.SAF.SAFTypeLibNET.ISAFObject
                                    sessRowOB = Doc.CachedRows(_rowName, "Next")
                                    sessRowOB.FirstRec()
                                    ' An empty cached set is released instead of being walked.
                                    If sessRowOB.EOF Then
                                        Doc.FreeCachedRows(_rowName, "Next")
                                    Else
                                        While Not sessRowOB.EOF
                                            sessRowOB.let_Field("IDGRTax", 0)
                                            sessRowOB.Requery(True, False, False)
                                            sessRowOB.NextRec()
                                        End While
                                    End If
                                    sessRowOB = Nothing
                                End If
                                .let_Field("IDGRTax", 0)
                                If _useRowTaxAmounts Then
                                    .let_Field("TaxAmount", 0)
                                    .let_Field("TaxAmountBase", 0)
                                    .let_Field("TaxAmountRef", 0)
                                End If
                                If _adjustRowDiscounts Then
                                    If Not .Field("@UnitPrice") Is Nothing Then
                                        ' With no tax, the tax-inclusive unit price is just
                                        ' @UnitPrice rounded to GetUnitPriceAccuracy().
                                        .let_Field("@UnitPriceTax", CRound(.Field("@UnitPrice"), GetUnitPriceAccuracy()))
                                    End If
                                End If
                                .NextRec()
                            End While
                        End If
                    End If
                End With
            Else
                ' A non-zero header tax is forced onto every row without asking the user, and any
                ' row tax amounts are reset to 0.
                _rowTaxAmountsChecked = True
                _existRowTaxAmounts = False
                ' For example, TaxPercent 21 gives a factor of 1.21. A unit price of 10 then
                ' yields @UnitPriceTax 12.10, rounded to GetUnitPriceAccuracy().
                taxCorrFactor = 1 + CDec(.Field("GRTax.TaxPercent")) / 100
                tax = .Field("IDGRTax")
                With _rowOB
                    .FirstRec()
                    While Not .EOF
                        If Len(.Field(_compTypeName)) > 0 Then
                            Dim sessRowOB As Mellaria.SAF.SAFTypeLibNET.ISAFObject
                            sessRowOB = Doc.CachedRows(_rowName, "Next")
                            sessRowOB.FirstRec()
                            If sessRowOB.EOF Then
                                Doc.FreeCachedRows(_rowName, "Next")
                            Else
                                While Not sessRowOB.EOF
                                    sessRowOB.let_Field("IDGRTax", tax)
                                    sessRowOB.Requery(True, False, False)
                                    sessRowOB.NextRec()
                                End While
                            End If
                            sessRowOB = Nothing
                        End If
                        .let_Field("IDGRTax", tax)
                        If _useRowTaxAmounts Then
                            .let_Field("TaxAmount", 0)
                            .let_Field("TaxAmountBase", 0)
                            .let_Field("TaxAmountRef", 0)
                        End If
                        If _adjustRowDiscounts Then
                            ' Rows whose @UnitPrice is Nothing keep their current @UnitPriceTax.
                            If Not .Field("@UnitPrice") Is Nothing Then
                                .let_Field("@UnitPriceTax", CRound(CDec(.Field("@UnitPrice")) * taxCorrFactor, GetUnitPriceAccuracy()))
                            End If
                        End If
                        .NextRec()
                    End While
                End With
            End If
        End With

        _needRowRequery = True
        _needRefreshBrowser = True
        _needAdjustAmountsAll = True
        VTax = True

FuncError:

        FuncOut("VTax")

    End Function
    Public Function VTaxAmount() As Boolean

        FuncIn("VTaxAmount")

        On Error GoTo FuncError

        ' Changing the header tax amount only schedules a readjustment of all amounts; nothing is
        ' recalculated here.
        _needAdjustAmountsAll = True
        VTaxAmount = True

FuncError:
        FuncOut("VTaxAmount")

    End Function

End Class
