' Works out which price list and price row apply to a document row's article, then writes the
' resulting prices onto that row. FillPrice clears the row, then calls GetPriceList, which leaves
' its result in shared fields: the campaign row in _GRCPriceListRel, the regular row in
' _GRPriceListRel, and the bruto, price cut, currency and last-list values. GetPriceList works as
' a GoTo state machine. It tries campaign lists for outgoing documents, then explicit campaign
' lists, then the document's list or one derived from the price category. It follows IDFirst links
' to fallback lists and uses CheckPriceListDate to swap out lists that are not valid on the
' document date. Option Compare Text makes plain string = case-insensitive; the InStr marker
' searches pass Binary explicitly.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Partial Public Class DocFunc



#Region "Private Members"

#End Region

    ''' <summary>
    ''' The relations it leaves behind are used by FillPrice. Every path either exits with a
    ''' positioned _GRPriceListRel or reaches NoPrice, which replaces both relations with empty
    ''' recordsets.
    ''' </summary>
    Private Sub GetPriceList(ByVal pIDGRArticle As Integer)
        Dim vIDPriceList As Integer
        Dim vPartnerIDGRCompanyPriceCat As Long
        ' Holds "#id#" markers of lists already reached through IDFirst in FindFirst, so a
        ' circular chain of fallback lists stops instead of looping.
        Dim vWasIDs As String
        ' Holds "#id#" markers of lists whose zero-price row already sent the search on to
        ' IDFirst, so each such list redirects only once.
        Dim vTaboo As String
        Dim vOB As ISAFObject
        Dim vNoFirstOB As ISAFObject
        Dim vPrevIDPriceList As Integer
        '#2084#
        vWasIDs = ""
        vTaboo = ""

        _isCampaign = False
        ' For outgoing documents this starts False; otherwise it keeps the value it had before the
        ' call.
        _isCampaignPrice = Not _isOutGo And _isCampaignPrice
        ' Reset per article; the first zero-price row met later sets it, and FillPrice applies it
        ' as a percentage to the fallback price.
        _priceListPriceCut = 0
        ' "@NoPriceList" (or "@NoGRPriceList") skips the lookup. NoPrice leaves both relations as empty recordsets, so
        ' callers test EOF rather than Nothing.
        If _priceListField = "@NoPriceList" OrElse _priceListField = "@NoGRPriceList" Then
            GoTo NoPrice
        End If

        Dim vDocDate As Date
        ' Completion rows take the document date from the header object rather than from DocData.
        If _isCompletionRow Then
            vDocDate = CType(_headerOB("DocDate"), Date)
        Else
            vDocDate = CType(DocData("DocDate"), Date)
        End If

        If _isOutGo Then
            ' First campaign attempt: a certified list assigned to the header company and valid on
            ' the document date. An EndDate before 1910 counts as open-ended, and TOP 1 ordered by
            ' Price picks the cheapest matching row.
            _GRCPriceListRel = SAFServer.InitObject("SELECT TOP 1 R.*, P.IsBruto, " & _
                "P.IDGRCurrency, P.IDGRPriceList FROM (GRCPriceListRel R " & _
                "INNER JOIN GRCPriceList P ON R.IDGRCPriceList = P.ID) " & _
                "INNER JOIN GRCPriceLCompany C ON C.IDGRCPriceList = P.ID " & _
                "WHERE P.IsCertified <> 0 AND P.ValidForAllExceptions = 0 AND " & _
                "R.IDGRArticle = " & pIDGRArticle & " AND C.IDGRCompany = " & CInt(_headerOB("IDGRCompany")) & " AND " & _
                SQLDate(vDocDate, False, False) & " >= P.BeginDate AND " & _
                "(" & SQLDate(vDocDate, False, False) & " <= P.EndDate OR " & _
                "Year(P.EndDate) < 1910)" & _
                "ORDER BY R.Price")
            If _GRCPriceListRel.EOF Then
                ' Second attempt: the same query, but for lists assigned to the header partner.
                _GRCPriceListRel = SAFServer.InitObject("SELECT TOP 1 R.*, P.IsBruto, " & _
                    "P.IDGRCurrency, P.IDGRPriceList FROM (GRCPriceListRel R " & _
                    "INNER JOIN GRCPriceList P ON R.IDGRCPriceList = P.ID) " & _
                    "INNER JOIN GRCPriceLCompany C ON C.IDGRCPriceList = P.ID " & _
                    "WHERE P.IsCertified <> 0 AND P.ValidForAllExceptions = 0 AND " & _
                    "R.IDGRArticle = " & pIDGRArticle & " AND C.IDGRCompany = " & CInt(_headerOB("IDPartner")) & " AND " & _
                    SQLDate(vDocDate, False, False) & " >= P.BeginDate AND " & _
                    "(" & SQLDate(vDocDate, False, False) & " <= P.EndDate OR " & _
                    "Year(P.EndDate) < 1910)" & _
                    "ORDER BY R.Price")
            End If
            If _GRCPriceListRel.EOF Then
                ' Last attempt: lists valid for everyone, excluding exception lists that name
                ' either the company or the partner in GRCPriceLCompany.
                _GRCPriceListRel = SAFServer.InitObject("SELECT TOP 1 R.*, P.IsBruto, P.IDGRCurrency, P.IDGRPriceList" & _
                " FROM (GRCPriceListRel R " &
                  "INNER JOIN GRCPriceList P ON R.IDGRCPriceList = P.ID) " &
                  "WHERE P.IsCertified <> 0 AND P.ValidForAll <> 0 AND R.IDGRArticle = " & pIDGRArticle & " AND " &
                  SQLDate(vDocDate, False, False) & " >= P.BeginDate AND " &
                  "(" & SQLDate(vDocDate, False, False) &
                  " <= P.EndDate OR Year(P.EndDate) < 1910) AND " &
                  "(P.ValidForAllExceptions = 0 OR P.ValidForAllExceptions <> 0 " &
                  " AND NOT EXISTS (SELECT * FROM GRCPriceLCompany X With (NoLock)" & _
                  " WHERE P.ID = X.IDGRCPriceList AND X.IDGRCompany = " & CInt(_headerOB("IDGRCompany")) & _
                  ") AND NOT EXISTS (SELECT * FROM GRCPriceLCompany X With (NoLock)" & _
                  " WHERE P.ID = X.IDGRCPriceList AND X.IDGRCompany = " & CInt(_headerOB("IDPartner")) & "))" & _
                  "ORDER BY R.Price")
            End If
            ' On a hit the campaign row stays in _GRCPriceListRel and vIDPriceList becomes the
            ' regular list linked to it, so a regular row is searched for as well.
            If Not _GRCPriceListRel.EOF Then
                _isCampaignPrice = False
                _isCampaign = True
                _isCampaignBrutoPrice = CInt(_GRCPriceListRel("IsBruto")) <> 0
                _IDPriceListCurrency = CInt(_GRCPriceListRel("IDGRCurrency"))
                vIDPriceList = CInt(_GRCPriceListRel("IDGRPriceList"))
            End If
        End If

        'SWD-162269
        If _isOutGo AndAlso CInt(_headerOB("GRCompany.IDGRPriceListC")) <> 0 Then
            ' An explicit campaign list on the company, or else on the partner, overrides the list
            ' linked to any campaign found above and marks the result as a campaign price.
            _isCampaignPrice = True
            vIDPriceList = CInt(_headerOB("GRCompany.IDGRPriceListC"))
            GoTo FindRel
        ElseIf _isOutGo AndAlso CInt(_headerOB("Partner.IDGRPriceListC")) <> 0 Then
            _isCampaignPrice = True
            vIDPriceList = CInt(_headerOB("Partner.IDGRPriceListC"))
            GoTo FindRel
        ElseIf _isCampaign And vIDPriceList <> 0 Then
            ' A campaign with no linked list (0) falls through to the normal list.
            GoTo FindRel
        End If

' Also reached by jumps back from below when a campaign list yields no usable row; the flag is
' cleared so that the second pass does not return here.
NonCampaignPriceList:
        _isCampaignPrice = False
        ' A zero price list on the document means the list comes from the price category. The
        ' company category is tried first; the partner category is only used on non-completion
        ' rows.
        If CInt(DocData(_priceListField)) = 0 Then
            _isBrutoPrice = False
            _withoutPriceCut = False
            _IDPriceListCurrency = 0
            _lastPriceListID = 0
            If CInt(DocData("GRCompany.IDGRCompanyPriceCat" & _priceListSuffix)) <> 0 Then
                vPartnerIDGRCompanyPriceCat = _
                  CInt(DocData("GRCompany.IDGRCompanyPriceCat" & _priceListSuffix))
            ElseIf Not _isCompletionRow AndAlso CInt(DocData("Partner.IDGRCompanyPriceCat" & _priceListSuffix)) <> 0 Then
                vPartnerIDGRCompanyPriceCat = _
                  CInt(DocData("Partner.IDGRCompanyPriceCat" & _priceListSuffix))

            End If
            ' The Long is used as a condition, so any nonzero category passes.
            If vPartnerIDGRCompanyPriceCat Then
                ' The category rule for the article's price category is tried first, then the
                ' category's base list. If neither exists there is no price.
                vOB = SAFServer.InitObject("SELECT A.IDGRPriceList " & _
                                           "FROM GRPriceCatRel A, GRArticle B " & _
                                           "WHERE B.ID = " & pIDGRArticle & " AND " & _
                                           "B.IDGRArticlePriceCat = A.IDGRArticlePriceCat " & _
                                           "AND A.IDGRCompanyPriceCat = " & vPartnerIDGRCompanyPriceCat, "", "", "", CType(9, SAFRecordSetType))
                If vOB.EOF Then
                    vOB = SAFServer.InitObject("SELECT IDBasePriceList AS IDGRPriceList " & _
                                               "FROM GRCompanyPriceCat " & _
                                               "WHERE ID = " & vPartnerIDGRCompanyPriceCat, "", "", "", CType(9, SAFRecordSetType))
                    If vOB.EOF Then
                        GoTo NoPrice
                    End If
                End If
                vIDPriceList = CInt(vOB("IDGRPriceList"))
            Else
                GoTo NoPrice
            End If
        Else
            vIDPriceList = CInt(DocData(_priceListField))
        End If

FindRel:
        _GRPriceListRel = Nothing
        ' Rows are ordered by newest BeginDate first, so the first row FoundRel accepts is the
        ' latest-starting one that covers the date.
        _GRPriceListRel = SAFServer.InitObject(
             "SELECT * FROM GRPriceListRel " +
             "WHERE IDGRArticle = " + CStr(pIDGRArticle) + " AND " +
             "IDGRPriceList = " & vIDPriceList &
             " ORDER BY BeginDate DESC, EndDate")

        If Not _GRPriceListRel.EOF Then
            GoTo FoundRel
        End If

FindFirst:
        ' Reached when the list has no usable row. If IDFirst names a list not yet visited, the
        ' search moves there; otherwise the list's own flags are loaded and _lastPriceListID marks
        ' them as already loaded.
        vNoFirstOB = SAFServer.InitObject(
          "SELECT IDFirst, IsBruto, WithoutPriceCut, IDGRCurrency FROM GRPriceList " +
          "WHERE ID = " & vIDPriceList)
        If Not vNoFirstOB.EOF Then
            If CInt(vNoFirstOB("IDFirst")) <> 0 AndAlso InStr(1, vWasIDs, "#" & CStr(vNoFirstOB("IDFirst")) & "#", CompareMethod.Binary) = 0 Then
                vIDPriceList = CInt(vNoFirstOB("IDFirst"))
                vWasIDs = vWasIDs & "#" & CStr(vIDPriceList) & "#"
            Else
                _isBrutoPrice = CInt(vNoFirstOB("IsBruto")) <> 0
                _withoutPriceCut = CInt(vNoFirstOB("WithoutPriceCut")) <> 0
                _IDPriceListCurrency = CInt(vNoFirstOB("IDGRCurrency"))
                _lastPriceListID = vIDPriceList
                GoTo LoopEnd
            End If
        Else
            _isBrutoPrice = False
            _withoutPriceCut = False
            _IDPriceListCurrency = 0
            _lastPriceListID = 0
            GoTo LoopEnd
        End If
        ' After following a link, the relation is still EOF, so CheckRel sends control back to
        ' FindRel for the new list.
        GoTo CheckRel

FoundRel:
        With _GRPriceListRel
            While Not .EOF
                ' An EndDate before 1900 means the row has no end date.
                If CDate(.Field("BeginDate")) <= vDocDate AndAlso
                        (CDate(.Field("EndDate")) >= vDocDate OrElse CDate(.Field("EndDate")) < #1/1/1900#) Then
                    Exit While
                End If
                .NextRec()
            End While
            If .EOF Then GoTo FindFirst
        End With
        ' Zero means the list's bruto, cut and currency flags are not loaded yet; they are loaded
        ' just before exit.
        _lastPriceListID = 0

CheckRel:
        If _GRPriceListRel.EOF Then
            GoTo FindRel
        End If

LoopEnd:
        vPrevIDPriceList = vIDPriceList
        ' If the list is not valid on the date, CheckPriceListDate may replace it with a valid
        ' list from its IDFirst chain, and the rows are searched again for that list.
        vIDPriceList = CheckPriceListDate(vDocDate, vIDPriceList)
        If vPrevIDPriceList <> vIDPriceList AndAlso vIDPriceList <> 0 Then
            GoTo FindRel
        End If

        '#2084#
        With _GRPriceListRel
            ' A zero price works as a cut on the fallback list. Example: PriceCut -10 and IDFirst
            ' pointing to a list priced 100 gives 90 in FillPrice. Only the first cut found is
            ' kept, the relation is moved past its end, and each list redirects once.
            If CDec(.Field("Price")) = 0 Then
                If _priceListPriceCut = 0 Then
                    _priceListPriceCut = CDec(.Field("PriceCut"))          '#2803#
                End If
                If Not .EOF Then .LastRec() : .NextRec()
                If InStr(1, vTaboo, "#" & CStr(vIDPriceList) & "#", CompareMethod.Binary) = 0 Then
                    vTaboo = vTaboo & "#" & CStr(vIDPriceList) & "#"
                    GoTo FindFirst
                End If
            ElseIf vIDPriceList = 0 Then
                If _isCampaignPrice Then
                    _isCampaignPrice = False
                    GoTo NonCampaignPriceList
                Else
                    GoTo NoPrice
                End If
            End If
            ' A campaign list that left no row falls back to the normal list.
            If .EOF AndAlso _isCampaignPrice Then
                _isCampaignPrice = False
                GoTo NonCampaignPriceList
            ElseIf _lastPriceListID = 0 Then
                ' Loads the flags of the list the row came from, when FindFirst did not already
                ' load them.
                vOB = SAFServer.InitObject("SELECT IsBruto, WithoutPriceCut, IDGRCurrency FROM " +
                     "GRPriceList WHERE ID = " & vIDPriceList)
                If vOB.EOF Then
                    _isBrutoPrice = False
                    _withoutPriceCut = False
                    _IDPriceListCurrency = 0
                    _lastPriceListID = 0
                    Exit Sub
                Else
                    _isBrutoPrice = CInt(vOB("IsBruto")) <> 0
                    _withoutPriceCut = CInt(vOB("WithoutPriceCut")) <> 0
                    _IDPriceListCurrency = CInt(vOB("IDGRCurrency"))
                    _lastPriceListID = vIDPriceList
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
        End With

NoPrice:
        ' Empty recordsets rather than Nothing, so callers can test EOF directly.
        _GRPriceListRel =
          SAFServer.InitObject("SELECT * FROM GRPriceListRel WHERE 1=0")
        _GRCPriceListRel =
         SAFServer.InitObject("SELECT * FROM GRCPriceListRel WHERE 1=0")

    End Sub

    ''' <summary>
    ''' Returns pIDGRPriceList when that list is valid on pDate; otherwise it walks IDFirst links
    ''' until it reaches a valid list. Example: list 5 has expired, its IDFirst is 3, and list 3
    ''' covers the date, so the result is 3. It returns 0 when the chain ends, a list is missing, or
    ''' a list repeats. A date on or before 1900, or an id of 0, is returned unchanged.
    ''' </summary>
    Private Function CheckPriceListDate _
      (ByVal pDate As Date, ByVal pIDGRPriceList As Integer) As Integer

        Dim vBeginDate As DateTime
        Dim vEndDate As DateTime
        Dim vOB As ISAFObject
        Dim vWorkDate As Date
        Dim vSeen As New HashSet(Of Integer)

        vWorkDate = pDate
        If vWorkDate > #1/1/1900# AndAlso pIDGRPriceList <> 0 Then
            Do
                vOB = SAFServer.InitObject("SELECT BeginDate, EndDate, IDFirst FROM GRPriceList " &
                                                  "WHERE ID = " & pIDGRPriceList)
                With vOB
                    If Not .EOF Then
                        vBeginDate = CDate(.Field("BeginDate"))
                        vEndDate = CDate(.Field("EndDate"))
                        If vWorkDate >= vBeginDate Then
                            If vWorkDate <= vEndDate OrElse vEndDate < #1/1/1900# Then
                                Return (pIDGRPriceList)
                            End If
                        End If
                        ' A list met again ends the chain, so links that come round in a circle
                        ' are not followed forever.
                        If CInt(.Field("IDFirst")) AndAlso vSeen.Add(pIDGRPriceList) Then
                            pIDGRPriceList = CInt(.Field("IDFirst"))
                        Else
                            Exit Do
                        End If
                    End If
                End With
            Loop Until vOB.EOF
        Else
            Return (pIDGRPriceList)
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Always returns True. Whether a price was found shows in the row fields, which stay zero when
    ''' none applies.
    ''' </summary>
    Public Function FillPrice(ByRef pRowOB As ISAFObject) As Boolean
        Dim vNewPrice As Decimal
        Dim vRelUnitQuantity As Decimal
        With pRowOB
            ' Cleared first so that a row with no price never keeps figures from an earlier
            ' article.
            .Field(_unitPriceField) = 0
            .Field(_baseUnitPriceField) = 0
            .Field(_priceField) = 0
            .Field(_IDGRPriceListField) = 0
            .Field(_IDGRCPriceListField) = 0
            _quantityDiscount = False
            _quantityDiscountPercent = 0
            GetPriceList(CInt(.Field(_articleIDName)))

            ' The Nothing check covers calls where GetPriceList left the campaign relation
            ' unassigned.
            If Not _GRCPriceListRel Is Nothing AndAlso Not _GRCPriceListRel.EOF Then
                ' The minimum quantity is compared in the campaign row's unit. Example: MNQuantity
                ' 10, BaseQuantity 24 and a relation of 3 give 8, which is below 10, so the
                ' campaign is skipped and the regular row is used.
                vRelUnitQuantity = GetUnitRelation(CInt(_GRCPriceListRel.Field("IDGRUnit")), CInt(.Field(_defaultUnit)))
                If (CDec(_GRCPriceListRel.Field("MNQuantity")) <> 0) AndAlso (CDec(_GRCPriceListRel.Field("MNQuantity")) > CDec(.Field("BaseQuantity")) / vRelUnitQuantity) Then
                    _isCampaign = False
                    If _GRPriceListRel.EOF Then
                        Return True ' na vrstici obstaja popust ampak ni cene ampak je to kampanjska vrstica zato je fildprice API 0
                    End If
                Else
                    'SWD-29205
                    vNewPrice = CDec(_GRCPriceListRel.Field("Price"))
                    ' A zero campaign price with a cut and a linked list applies that cut to the
                    ' regular price at FindPrice.
                    If vNewPrice = 0 AndAlso CDec(_GRCPriceListRel.Field("PriceCut")) <> 0 AndAlso
                    CInt(_GRCPriceListRel.Field("IDGRPriceList")) <> 0 Then
                        _priceListPriceCut = CDec(_GRCPriceListRel.Field("PriceCut"))
                        GoTo FindPrice
                    End If
                    If _usePriceListCurrency Then
                        vNewPrice = ConvertCurrency(vNewPrice, 0)
                    End If
                    If _isCampaignBrutoPrice Then
                        ' Bruto prices have tax removed. Example: 122 with 22% tax and a relation
                        ' of 1 gives a unit price of 100 and a bruto price of 122.
                        .Field(_unitPriceField) = vNewPrice / (1 + CDec(.Field("GRTax.TaxPercent")) / 100) / vRelUnitQuantity
                        .Field("@BrutoUnitPrice") = vNewPrice / vRelUnitQuantity
                    Else
                        .Field(_unitPriceField) = vNewPrice / vRelUnitQuantity
                        .Field("@BrutoUnitPrice") = vNewPrice * (1 + CDec(.Field("GRTax.TaxPercent")) / 100) / vRelUnitQuantity
                    End If
                    .Field(_baseUnitPriceField) = .Field(_unitPriceField)

                    .Field(_IDGRPriceListField) = 0
                    ' Campaign results record only the campaign list id; the regular list id stays
                    ' zero.
                    .Field(_IDGRCPriceListField) = _GRCPriceListRel.Field("IDGRCPriceList")
                    .Field(_priceField) = CRound(vNewPrice / vRelUnitQuantity, GetUnitPriceAccuracy)
                    GoTo NoPrice
                End If
            End If

            If _GRPriceListRel.EOF Then
                GoTo NoPrice
            End If
FindPrice:
            vRelUnitQuantity = GetUnitRelation(CInt(_GRPriceListRel.Field("IDGRUnit")), CInt(.Field(_defaultUnit)))
            If _useQPrices Then
                ' Quantity breaks pick the largest threshold at or below the row quantity in the
                ' list's unit. An explicit break price wins; otherwise the percent adjusts the
                ' list price, so 50 at -5 becomes 47.5.
                Dim quantityOB = SAFServer.InitObject("SELECT Price, QuantityPercent FROM GRPriceLQuantity WHERE Quantity <= " & SQLDouble(CDec(.Field("BaseQuantity")) / vRelUnitQuantity) & " AND IDGRPriceListRel = " & CInt(_GRPriceListRel.Field("ID")) & " ORDER BY Quantity DESC", "", "", "", SAFRecordSetType.safDetail)
                If quantityOB.EOF Then
                    vNewPrice = CDec(_GRPriceListRel.Field("Price"))
                Else
                    _quantityDiscount = True
                    If CDec(quantityOB.Field("Price")) <> 0 Then
                        vNewPrice = CDec(quantityOB.Field("Price"))
                    Else
                        vNewPrice = CDec(_GRPriceListRel.Field("Price")) * (1 + CDec(quantityOB.Field("QuantityPercent")) / 100)
                        _quantityDiscountPercent = CDec(quantityOB.Field("QuantityPercent"))
                    End If
                End If
            Else
                vNewPrice = CDec(_GRPriceListRel.Field("Price"))
            End If
            ' Keeps the raw list price, before quantity breaks, cut, currency conversion and unit
            ' relation.
            .Field(_baseUnitPriceField) = _GRPriceListRel.Field("Price")
            If _priceListPriceCut <> 0 Then
                ' Example: 100 with a -10 cut becomes 90, rounded to 5 decimals.
                vNewPrice = CRound(vNewPrice * (1 + _priceListPriceCut / 100), 5) '#2803#
            End If
            If _usePriceListCurrency Then
                vNewPrice = ConvertCurrency(vNewPrice, 0)
            End If
            If _isBrutoPrice Then
                .Field(_unitPriceField) = vNewPrice / (1 + CDec(.Field("GRTax.TaxPercent")) / 100) / vRelUnitQuantity
                .Field("@BrutoUnitPrice") = vNewPrice / vRelUnitQuantity
            Else
                .Field(_unitPriceField) = vNewPrice / vRelUnitQuantity
                .Field("@BrutoUnitPrice") = vNewPrice * (1 + CDec(.Field("GRTax.TaxPercent")) / 100) / vRelUnitQuantity
            End If
            .Field(_IDGRCPriceListField) = 0
            .Field(_IDGRPriceListField) = _GRPriceListRel.Field("IDGRPriceList")
            ' Built from the raw list price divided by the relation, so quantity breaks and cuts
            ' do not affect it.
            .Field(_priceField) = CRound(CDec(_GRPriceListRel.Field("Price")) / vRelUnitQuantity, GetUnitPriceAccuracy)
        End With
NoPrice:
        Return True
    End Function

    ''' <summary>
    ''' Returns the booked quantity of the current row, or 0 when there is no current row.
    ''' </summary>
    Public Function DBookedQuantity() As Decimal
        If _rowOB Is Nothing Then
            Return 0
        Else
            With _rowOB
                ' The value is filled on first use and then read from the row field on later
                ' calls.
                If .Field("@BQuantity") Is Nothing Then
                    FillBookedBalance(_rowOB)
                End If
                Return CDec(.Field("@BQuantity"))
            End With
        End If
    End Function

End Class
