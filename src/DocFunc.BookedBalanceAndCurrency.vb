' Option Compare Text makes string comparisons here case-insensitive, so checks like _docType =
' "SDOrder" ignore case. The methods fill a row's booked balance for its article and store,
' convert an amount from the price list currency into the document currency, choose the decimal
' places for unit prices, and check whether a matching document already exists. They share DocFunc
' state: the header row set, the connection and user ID, the document type, and
' _IDPriceListCurrency, which ConvertCurrency sets on first use and keeps. Data is read through
' SAFServer.InitObject queries built as SQL text, and problems are shown through Doc status
' messages or message boxes.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Partial Public Class DocFunc


    Public Function FillBookedBalance(ByRef pRowOB As ISAFObject) As Boolean
        Dim vBookedQuantity As Decimal
        Dim vRowOB As ISAFObject
        Dim vOB As ISAFObject
        Dim vBookmark
        Dim vIDDRStore As Integer
        Dim vIDGRArticle As Integer

        ' An early exit returns False. A runtime error below jumps to L1, which puts the caller's
        ' row set back on its row and returns False.
        If Not _findBookedQuantity OrElse Not _useBookings Then Exit Function

        On Error GoTo L1

        vRowOB = pRowOB
        ' isnull maps a missing store to 0, so a row whose store field holds 0 matches balances
        ' stored with no store.
        vOB = SAFServer.InitObject("SELECT Sum(BQuantity) AS BQuantity FROM DCurBalanceStore WHERE IDGRArticle = " & CInt(vRowOB.Field("IDGRArticle")) & " AND isnull(IDDRStore, 0) = " & CInt(vRowOB.Field(_storeIDName)), "", "", "", SAFRecordSetType.safSnapshot)
        vRowOB.let_Field("@BQuantity", vOB.Field("BQuantity"))

        If _docType = "SDOrder" Then
            vIDGRArticle = vRowOB.Field("IDGRArticle")
            vIDDRStore = vRowOB.Field("IDDRStore")

            ' The quantities this order already has saved for the article and store are taken off.
            ' Then the quantities of the other lines now on screen are added back, so unsaved
            ' edits count instead of the stored ones.
            vOB = SAFServer.InitObject("SELECT BaseQuantity, IDDRStore FROM SDOrderRow WHERE IDDoc = " & CInt(DocData.Field("ID")) & " AND IDGRArticle = " & CInt(vRowOB.Field("IDGRArticle")) & " AND isnull(IDDRStore, 0) = " & CInt(vRowOB.Field(_storeIDName)), "", "", "", SAFRecordSetType.safSnapshot)

            ' Example: stored sum 10, this order's saved lines hold 3 and 1, and the other
            ' on-screen line now holds 2, giving 10 - 4 + 2 = 8.
            Do While Not vOB.EOF
                vRowOB.let_Field("@BQuantity", CDec(vRowOB.Field("@BQuantity")) - CDec(vOB.Field("BaseQuantity")))
                vOB.NextRec()
            Loop

            vBookmark = vRowOB.Bookmark
            vRowOB.FirstRec()

            While Not vRowOB.EOF
                ' Internal rows and the edited row itself are skipped, so its own quantity is not
                ' added back. Matching here uses the IDDRStore field, while the queries above use
                ' the field named by _storeIDName.
                If Not CBool(vRowOB.Attributes(ISAFObjectAttributeEnum.safAttrInternal)) Then
                    If CDec(vRowOB.Bookmark) <> CDec(vBookmark) Then
                        If vIDGRArticle = CInt(vRowOB.Field("IDGRArticle")) Then
                            If vIDDRStore = CInt(vRowOB.Field("IDDRStore")) Then
                                vBookedQuantity = vBookedQuantity + CDec(vRowOB.Field("BaseQuantity"))
                            End If
                        End If
                    End If
                End If
                vRowOB.NextRec()
            End While

            vRowOB.Bookmark = vBookmark
            vRowOB.Field("@BQuantity") = CDec(vRowOB.Field("@BQuantity")) + vBookedQuantity
        End If

        vRowOB = Nothing
        Return True
L1:
        On Error Resume Next
        If vBookmark IsNot Nothing Then pRowOB.Bookmark = vBookmark
        Return False
    End Function

    ''' <summary>
    ''' Returns pAmount converted from the price list currency into the header currency, or into
    ''' pIDTargetCurrency when that is non-zero. It returns 0 after a status message when a needed
    ''' rate is missing.
    ''' </summary>
    Private Function ConvertCurrency(ByVal pAmount As Decimal, Optional ByVal pIDTargetCurrency As Integer = 0) As Decimal
        Dim vResult As Decimal
        Dim vExchToRef As Decimal
        Dim vExchFromRef As Decimal

        Dim vDocDate As Date
        Dim vDealDate As Date
        Dim vIDGRCurrency As Integer

        Dim vCheckRate As Decimal

        vResult = pAmount

        On Error GoTo L6

        ' With the option off or no header loaded, the amount comes back unchanged.
        If _usePriceListCurrency Then
            If Not _headerOB Is Nothing Then

                vIDGRCurrency = _headerOB.Field("IDGRCurrency")
                vDocDate = _headerOB.Field("DocDate")
                vDealDate = _headerOB.Field("DealDate")

                ' With no header currency, the date against _EURReady and the _currencyChanged
                ' flag choose between the base and reference currency. The base currency is used
                ' when no reference currency is set or _EURReady's year is 2000 or earlier.
                If vIDGRCurrency = 0 Then
                    If Year(_EURReady) > 2000 Then
                        If (vDocDate < _EURReady AndAlso Not _currencyChanged) OrElse (vDocDate >= _EURReady AndAlso _currencyChanged) Then
                            vIDGRCurrency = _baseCurrencyID
                        Else
                            If _refCurrencyID <> 0 Then
                                vIDGRCurrency = _refCurrencyID
                            Else
                                vIDGRCurrency = _baseCurrencyID
                            End If
                        End If
                    Else
                        vIDGRCurrency = _baseCurrencyID
                    End If
                End If

                If pIDTargetCurrency <> 0 Then
                    vIDGRCurrency = pIDTargetCurrency
                End If

                ' The same choice sets the price list currency, stored in the field so later calls
                ' skip it while it is non-zero.
                If _IDPriceListCurrency = 0 Then
                    If Year(_EURReady) > 2000 Then
                        If (vDocDate < _EURReady AndAlso Not _currencyChanged) OrElse (vDocDate >= _EURReady AndAlso _currencyChanged) Then
                            _IDPriceListCurrency = _baseCurrencyID
                        Else
                            If _refCurrencyID <> 0 Then
                                _IDPriceListCurrency = _refCurrencyID
                            Else
                                _IDPriceListCurrency = _baseCurrencyID
                            End If
                        End If
                    Else
                        _IDPriceListCurrency = _baseCurrencyID
                    End If
                End If

                ' Equal currencies need no rate, and the amount is returned as given.
                If _IDPriceListCurrency <> vIDGRCurrency Then
                    vExchToRef = _headerOB.Field("ExchangeRate")
                    ' ExchangeRate from the header wins. Otherwise it is 1 for the base currency,
                    ' or the rate for the deal date.
                    If vExchToRef = 0 Then
                        If _baseCurrencyID = vIDGRCurrency Then
                            vExchToRef = 1
                        Else
                            vExchToRef = CurRate(_SAFConnect, vIDGRCurrency, vDealDate)
                            If vExchToRef = 0 Then
                                Doc.StatusMsg(SAFServer.Translate("Err_CurRateMissing"))
                                Return 0
                            End If
                        End If
                    End If

                    vExchFromRef = _headerOB.Field("ExchangeRateRef")

                    ' ExchangeRateRef falls back to the reference currency's rate on the deal date
                    ' and then to _refRate.
                    If vExchFromRef = 0 AndAlso _refCurrencyID <> 0 Then
                        vExchFromRef = CurRate(_SAFConnect, _refCurrencyID, vDealDate)
                        If vExchFromRef = 0 AndAlso _refCurrencyID <> 0 Then
                            If _refRate = 0 Then
                                Doc.StatusMsg(SAFServer.Translate("Err_CurRateMissing"))
                                Return 0
                            Else
                                vExchFromRef = _refRate
                            End If
                        End If
                    End If

                    ' Example: price list in base currency, target another currency at rate 4: 100
                    ' / 4 = 25. Price list in reference currency with ExchangeRateRef 2, target at
                    ' rate 4: 100 * 2 / 4 = 50.
                    If _IDPriceListCurrency = _baseCurrencyID Then
                        If vIDGRCurrency = _refCurrencyID Then
                            vResult = pAmount / vExchFromRef
                        Else
                            vResult = pAmount / vExchToRef
                        End If
                    ElseIf _IDPriceListCurrency = _refCurrencyID Then
                        If vIDGRCurrency = _baseCurrencyID Then
                            vResult = pAmount * vExchFromRef
                        Else
                            vResult = pAmount * vExchFromRef / vExchToRef
                        End If
                    Else
                        ' For any other price list currency, the amount is first multiplied by
                        ' that currency's own rate on the deal date, then divided by the target's
                        ' rate unless the target is the base currency.
                        vCheckRate = CurRate(_SAFConnect, _IDPriceListCurrency, vDealDate)
                        If vCheckRate = 0 Then
                            Doc.StatusMsg(SAFServer.Translate("Err_CurRateMissing"))
                            Return 0
                        End If
                        If vIDGRCurrency = _baseCurrencyID Then
                            vResult = pAmount * vCheckRate
                        ElseIf vIDGRCurrency = _refCurrencyID Then
                            vResult = pAmount * vCheckRate / vExchFromRef
                        Else
                            vResult = pAmount * vCheckRate / vExchToRef
                        End If
                    End If
                End If
            End If
        End If
' A runtime error also lands here, returning vResult as it stood, which is pAmount unless a branch
' had already assigned it.
L6:
        Return vResult
    End Function

    ''' <summary>
    ''' Returns the decimal places for unit prices and sets _isRoundedPrice when a real setting was
    ''' found.
    ''' </summary>
    Private Function GetUnitPriceAccuracy() As Integer
        ' Static cache kept across calls: 0 untested, 1 the UnitPriceAccuracy column can be read,
        ' -1 the test query gave Nothing. Under Resume Next a failing query leaves vTestOB
        ' Nothing, so it counts as -1.
        Static vUnitPriceAccuracyEnabled As Integer
        Dim vResult As Integer
        Dim vTestOB As ISAFObject

        On Error Resume Next

        If vUnitPriceAccuracyEnabled = 0 Then
            vTestOB = SAFServer.InitObject("SELECT UnitPriceAccuracy FROM GRCompany WHERE ID = 0", "", "", "", SAFRecordSetType.safSnapshot)
            If vTestOB Is Nothing Then
                vUnitPriceAccuracyEnabled = -1
            Else
                vUnitPriceAccuracyEnabled = 1
            End If
        End If

        If vUnitPriceAccuracyEnabled = 1 Then
            ' The company's setting wins, and the partner's is used only when the company's is 0.
            vResult = _headerOB.Field("GRCompany.UnitPriceAccuracy")
            If vResult = 0 Then
                vResult = _headerOB.Field("Partner.UnitPriceAccuracy")
            End If
        End If

        If vResult = 0 Then
            vResult = _SAFConnect.GetUserOption(_userID, "GDocument", "UnitPriceDecimals", 0, False)
        End If

        ' Set before the defaults below, so only a non-zero setting counts as rounded.
        _isRoundedPrice = vResult <> 0

        ' Example: nothing set gives 5 with _isRoundedPrice False; a setting of -1 gives 0 with
        ' _isRoundedPrice True; 3 stays 3.
        If vResult = 0 Then
            vResult = 5
        ElseIf vResult < 0 Then
            vResult = 0
        End If

        Return vResult
    End Function

    ''' <summary>
    ''' Returns False when the document must not be saved as it stands, and True otherwise.
    ''' </summary>
    Private Function CheckDuplicateDoc(Optional ByVal pWarningOnly As Boolean = False) As Boolean
        Dim vWhere As String = ""
        Dim vSQL As String
        Dim vOB As ISAFObject
        Dim vBaseOB As ISAFObject
        Dim vYearBegin As Date
        Dim vYearEnd As Date
        Dim vRefYearBegin As Date

        ' AskDocDisabled mode blocks any document of the same name or type, company and
        ' SourceDocNo in the matching year window, with no prompt.
        If CInt(_SAFConnect.GetUserOption(_userID, _docType, "AskDocDisabled", 0, False)) <> 0 Then
            vBaseOB = DocData

            ' The years are read in order. The loop stops at the first next year that starts on or
            ' after DocDate, keeping that start in vRefYearBegin. vYearEnd is one day after the
            ' start of the last year passed.
            vOB = SAFServer.InitObject("SELECT AccYearBegin FROM BRAccountingYear ORDER BY AccYearBegin", "", "", "", SAFRecordSetType.safSnapshot)
            While Not vOB.EOF
                vYearBegin = vOB.Field("AccYearBegin")
                vYearEnd = vYearBegin.AddDays(1)
                vOB.NextRec()
                If Not vOB.EOF AndAlso CDate(vOB.Field("AccYearBegin")) >= CDate(vBaseOB.Field("DocDate")) Then
                    vRefYearBegin = vOB.Field("AccYearBegin")
                    Exit While
                End If
            End While

            ' vYearEnd is past the #1/1/1900# check only when at least one year was read.
            ' Otherwise there is no date filter.
            If vYearEnd > #1/1/1900# Then
                If vYearEnd > CDate(vBaseOB.Field("DocDate")) Then
                    vWhere = " AND DocDate < " & SQLDate(vYearEnd, False, False)
                ElseIf vRefYearBegin > #1/1/1900# Then
                    vWhere = " AND DocDate BETWEEN " & SQLDate(vYearEnd, False, False) & " AND " & SQLDate(vRefYearBegin, False, False)
                Else
                    vWhere = " AND DocDate >= " & SQLDate(vYearEnd, False, False)
                End If
            End If

            ' _docName, when set, takes priority over _refType. Quotes are doubled to stay inside
            ' the SQL literals. A saved document excludes its own ID so it does not match itself.
            vSQL = "SELECT ID FROM GDocument WHERE " & _
                If(_docName = "", "RefType = '" & Replace(_refType, "'", "''") & "' ", "DocName = '" & Replace(_docName, "'", "''") & "' ") & _
                "AND IDGRCompany = " & CInt(vBaseOB.Field("IDGRCompany")) & " AND SourceDocNo = N'" & Replace(Trim(vBaseOB.Field("SourceDocNo")), "'", "''") & "'" & _
                vWhere & _
                If(CBool(vBaseOB.Attributes(ISAFObjectAttributeEnum.safAttrEmpty)), "", " AND ID <> " & CInt(vBaseOB.Field("ID")))
            vBaseOB = Nothing

            vOB = SAFServer.InitObject(vSQL, "", "", "", SAFRecordSetType.safDynaset)
            If Not vOB.EOF Then
                Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_AnalogousDocDisabled), vbExclamation, "", Nothing)
                Return False
            End If

            ' Purchase documents are also checked against PDInvoice documents with the same
            ' SourceDocNo.
            If _docType = "GDDPurchase" Then
                With DocData
                    vSQL = "SELECT ID FROM GDocument WHERE RefType = 'PDInvoice' AND IDGRCompany = " & CInt(.Field("IDGRCompany")) & _
                    " AND SourceDocNo = N'" & Replace(Trim(.Field("SourceDocNo")), "'", "''") & "'" & _
                    vWhere & _
                    If(CBool(.Attributes(ISAFObjectAttributeEnum.safAttrEmpty)), "", " AND ID <> " & CInt(.Field("ID")))
                End With

                vOB = SAFServer.InitObject(vSQL, "", "", "", SAFRecordSetType.safDynaset)
                If Not vOB.EOF Then
                    Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_AnalogousDocDisabled), vbExclamation, "", Nothing)
                    Return False
                End If
            End If
        ElseIf _SAFConnect.GetUserOption(_userID, _docType, "AskDoc", 0, False) Then
            With DocData
                vSQL = "SELECT ID FROM GDocument WHERE " & _
                    If(_docName = "", "RefType = '" & Replace(_refType, "'", "''") & "' ", "DocName = '" & Replace(_docName, "'", "''") & "' ") & _
                    "AND IDGRCompany = " & CInt(.Field("IDGRCompany")) & " AND DocDate = " & SQLDate(.Field("DocDate"), False, False) & _
                    If(CBool(.Attributes(ISAFObjectAttributeEnum.safAttrEmpty)), "", " AND ID <> " & CInt(.Field("ID")))

                If Not _isOutGo Then
                    vSQL = vSQL & " AND SourceDocNo = N'" & Replace(Trim(.Field("SourceDocNo")), "'", "''") & "'"
                End If
            End With

            vOB = SAFServer.InitObject(vSQL, "", "", "", SAFRecordSetType.safDynaset)
            If Not vOB.EOF Then
                ' pWarningOnly turns the prompt into a block. Otherwise the user is asked, with No
                ' as the default button, and No returns False.
                If pWarningOnly Then
                    Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_AnalogousDocDisabled), vbExclamation, "", Nothing)
                    Return False
                Else
                    If Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_AnalogousDocExists), vbYesNo + vbDefaultButton2, "", Nothing) = vbNo Then Return False
                End If
            End If

            If _docType = "GDDPurchase" Then
                With DocData
                    vSQL = "SELECT ID FROM GDocument WHERE RefType = 'PDInvoice' AND IDGRCompany = " & CInt(.Field("IDGRCompany")) & _
                        " AND DocDate = " & SQLDate(.Field("DocDate"), False, False) & _
                        If(CBool(.Attributes(ISAFObjectAttributeEnum.safAttrEmpty)), "", " AND ID <> " & CInt(.Field("ID"))) & _
                        " AND SourceDocNo = N'" & Replace(Trim(.Field("SourceDocNo")), "'", "''") & "'"
                End With

                vOB = SAFServer.InitObject(vSQL, "", "", "", SAFRecordSetType.safDynaset)
                If Not vOB.EOF Then
                    If pWarningOnly Then
                        Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_AnalogousDocDisabled), vbExclamation, "", Nothing)
                        Return False
                    Else
                        If Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_AnalogousDocExists), vbYesNo + vbDefaultButton2, "", Nothing) = vbNo Then Return False
                    End If
                End If
            End If
        End If

        ' Reached when neither option is on, nothing matched, or the user answered Yes to each
        ' prompt.
        Return True
    End Function
End Class
