' Fills the current document row from a newly entered article. It resolves the row's warehouse,
' tax, completion type, unit, name, account, reservation sets, default quantity, stock figures,
' Intrastat values and analysis dimensions. Values come from the article, the document header
' (DocData) or, for completion rows, the parent row (_docRowOB). Stock figures are refreshed
' through FillStockRes and FillBookedBalance, and the unit is finalised by VUnit. The method sets
' shared flags such as _doCompletionFill, _deleteCompletionRows, _needRowRequery and
' _needRefreshRow for later processing. Option Compare Text makes every string test here
' case-insensitive, so a value of "c" matches "C".
Option Compare Text

Imports System.Math
Imports Mellaria.SAF
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFAccount
Imports Mellaria.SAF.SAFWages

Partial Public Class DocFunc
#Region "Γραμμές Παραστατικού"
    ''' <summary>
    ''' Fills the current row from the article's defaults once the article id field is set. With no
    ''' article id, only the requery and refresh flags below are set. Errors jump to ER, so FuncOut
    ''' still pairs with Funcin; the flags are set on both paths, and an error returns False.
    ''' </summary>
    Public Function VArticle() As Boolean
        Funcin("VArticle")
        On Error GoTo ER

        ' Every unqualified .Field below reads or writes the current row, except inside the nested
        ' With blocks on the cached reservation sets. The enclosing test treats a zero or empty
        ' article id as "not set" and skips all filling.
        With _rowOB
            'checko an einai smeni o kodikos eidous
            If .Field(_articleIDName) Then
                ' an vrethike to EID
                If _storeRows OrElse _isDDMovement Then
                    'an einai ugeia
                    If Not _isCompletionRow Then
                        ' Only non-completion rows of stock-keeping or DD movement documents reach
                        ' here. Transfer documents take both stores from the header, and only when
                        ' the row holds 0, so a store the user typed in is kept.
                        If _docType = "DDMovement" OrElse _docType = "DDOrder" Then
                            'απόθηκη αποστολής-λήψης επεσεργεμασία αποθεματικού
                            If CInt(.Field(_storeIDName)) = 0 Then
                                .Field(_storeIDName) = DocData.Field("IDDRStore")
                            End If
                            If CInt(.Field("IDSenderStore")) = 0 Then
                                .Field("IDSenderStore") = DocData.Field("IDSenderStore")
                            End If
                        Else
                            ' For other documents, an empty store is resolved in order: the
                            ' campaign warehouse of the document company if it holds stock, then a
                            ' warehouse of the partner, then the header store, then the article's
                            ' completion record, then the article's own store.
                            If CInt(.Field(_storeIDName)) = 0 Then
                                If _useCampaignWarehouse Then
                                    Dim warehouseRs As ISAFObject
                                    ' CInt limits the value concatenated into the SQL text to an
                                    ' integer.
                                    warehouseRs = SAFServer.InitObject("SELECT ID FROM DRStore WHERE IDGRCompany = " & CInt(DocData.Field("IDGRCompany")), "", "", "", SAFRecordSetType.safSnapshot)
                                    If Not warehouseRs.EOF Then
                                        ' The outcome of FillStockRes is judged only by the
                                        ' @StockRes value it leaves on the row.
                                        FillStockRes(_rowOB, warehouseRs.Field("ID"), True)
                                        If .Field("@StockRes") > 0 Then
                                            .Field(_storeIDName) = warehouseRs.Field("ID")
                                        Else
                                            ' This branches into the Else block, so the partner
                                            ' lookup runs both when the company has no warehouse
                                            ' and when its warehouse shows no positive reserve.
                                            ' Example: the company warehouse gives @StockRes 0 and
                                            ' the partner warehouse gives 5, so the row takes the
                                            ' partner warehouse id.
                                            GoTo KeepGoing
                                        End If
                                    Else
KeepGoing:
                                        ' DRStore.IDGRCompany is matched against the document's
                                        ' IDPartner here, not against IDGRCompany.
                                        warehouseRs = SAFServer.InitObject("SELECT ID FROM DRStore WHERE IDGRCompany = " & CInt(DocData.Field("IDPartner")), "", "", "", SAFRecordSetType.safSnapshot)
                                        If Not warehouseRs.EOF Then
                                            FillStockRes(_rowOB, warehouseRs.Field("ID"), True)
                                            If .Field("@StockRes") > 0 Then
                                                .Field(_storeIDName) = warehouseRs.Field("ID")
                                            Else
                                                ' The reserve fields are cleared and the store stays
                                                ' 0, so the fallbacks below still apply.
                                                .Field("@StockRes") = Nothing
                                                .Field("@AltStockRes") = Nothing
                                            End If
                                        End If
                                    End If
                                End If
                                ' Runs whether or not the campaign lookup ran, and applies to any
                                ' store still 0.
                                If CInt(.Field(_storeIDName)) = 0 Then
                                    .Field(_storeIDName) = DocData.Field("IDDRStore")
                                    If CInt(.Field(_storeIDName)) = 0 Then
                                        Dim StoreRs As ISAFObject
                                        ' Only the record the result set is positioned on is used.
                                        StoreRs = SAFServer.InitObject("SELECT IDDRStore FROM GRArtCompletion WHERE IDGRArticle = " & CInt(.Field(_articleIDName)), "", "", "", SAFRecordSetType.safSnapshot)
                                        If Not StoreRs.EOF Then
                                            .Field(_storeIDName) = StoreRs.Field("IDDRStore")
                                        End If
                                        If CInt(.Field(_storeIDName)) = 0 Then
                                            ' Last fallback. The store can still end up 0 if the
                                            ' article has none.
                                            .Field(_storeIDName) = .Field("GRArticle.IDDRStore")
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' This method only ever sets the completion flags to True and never resets them,
                ' so they stay set until other code clears them.
                If _docType = "DDMovement" OrElse _docType = "DDOrder" Then
                    If _useCompletionFill Then
                        .Field(_compTypeName) = .Field("GRArticle.CompletionTypeOut")
                        _doCompletionFill = True
                        _deleteCompletionRows = True ' dillopsi gia to delete completion rows
                    End If
                ElseIf _docType = "DDProduction" AndAlso _rowName <> "Next" Then
                    If .Field("GRArticle.CompletionTypeIn") = "C" Then
                        .Field(_compTypeName) = "P"
                    Else
                        .Field(_compTypeName) = "A"
                    End If
                    _doCompletionFill = True
                    _deleteCompletionRows = True ' dillopsi gia to delete completion rows
                ElseIf _useRowTaxID Then
                    ' A completion row copies the parent row's tax, except when the parent has tax
                    ' 0 and completion type "D". In that case the article's tax is used.
                    If _isCompletionRow Then
                        If CInt(_docRowOB.Field("IDGRTax")) = 0 AndAlso _docRowOB.Field(_compTypeName) = "D" Then
                            .Field("IDGRTax") = .Field("GRArticle.IDGRTax")
                        Else
                            .Field("IDGRTax") = _docRowOB.Field("IDGRTax")
                        End If
                    Else
                        ' The header tax replaces the row tax only when amounts are being filled
                        ' or the row has none. If the header tax is 0, the article's tax is used
                        ' instead.
                        If IsFillAmounts() OrElse .Field("IDGRTax") = 0 Then
                            .Field("IDGRTax") = DocData.Field("IDGRTax")
                            If .Field("IDGRTax") = 0 Then .Field("IDGRTax") = .Field("GRArticle.IDGRTax")
                        End If
                    End If
                    ' In this single-line If, all three resets after the colons belong to the
                    ' inner Then, so they run only when both conditions hold.
                    If _useRowTaxAmounts Then If IsFillAmounts() Then .Field("TaxAmount") = 0 : .Field("TaxAmountBase") = 0 : .Field("TaxAmountRef") = 0
                    If _useCompletionFill Then
                        ' Outgoing documents use the article's outbound completion type, all
                        ' others the inbound one.
                        If _isOutGo Then
                            .Field(_compTypeName) = .Field("GRArticle.CompletionTypeOut")
                        Else
                            .Field(_compTypeName) = .Field("GRArticle.CompletionTypeIn")
                        End If
                        _doCompletionFill = True
                        _deleteCompletionRows = True ' dillopsi gia to delete completion rows
                    End If
                End If

                ' VUnit, called at the end, can still change the unit according to the packaging.
                If Not _noUnitReplace Then .Field("IDGRUnit") = .Field("GRArticle.IDGRUnit")

                ' A barcode from a different, earlier article is dropped. Re-validating the same
                ' article keeps the barcode.
                If _oldArticleID <> .Field(_articleIDName) Then
                    .Field("IDGRBarCode") = 0
                End If

                .Field("ArticleType") = .Field("GRArticle.ArticleType")
                ' A blank article type becomes "G". It therefore fails the "S" test below, and
                ' purchase rows get the default GoodsInTransit account.
                If Trim(.Field("ArticleType")) = "" Then  '---------ΠΡΟΣΟΧΗ ΓΙΑ ΑΥΤΟ!!!!!
                    .Field("ArticleType") = "G"           '---------ΠΡΟΣΟΧΗ ΓΙΑ ΑΥΤΟ!!!!!
                End If

                .Field("Name") = .Field("GRArticle.Name")

                ' για τα δικαιόγραφα στις αγορές όπου γεμίζει ο λογαριασμός βάση του αποθηκευμένου είναι
                If _SAFConnect.GetUserOption(_userID, _docType, "FillBRAccount", 0, False) Then
                    ' Runs only when the user option FillBRAccount is set for this document type.
                    ' Consignment rows write IDRealIncomeAccount instead of IDBRAccount.
                    Select Case _docType
                        Case "PDOrder", "PDInvoice", "GDDPurchase"
                            If .Field("ArticleType") = "S" Then
                                .Field("IDBRAccount") = .Field("GRArticle.IDExpenseAccount")
                            Else
                                .Field("IDBRAccount") = _SAFConnect.GetUserOption(_userID, "Default_BRAccount", "GoodsInTransit", 0, False)
                            End If
                        Case "SDOrder", "SDInvoice"
                            .Field("IDBRAccount") = .Field("GRArticle.IDRealAccount")
                        Case "SDConsignmD"
                            .Field("IDRealIncomeAccount") = .Field("GRArticle.IDRealAccount")
                    End Select
                End If

                '---------------------------------------- DRStockReserve Handling
                If _useDRStockReserve Or _useDRStockReserveRel Then
                    ' Serial and reservation ids are reset on each article entry, so values tied
                    ' to a previous article are not carried over.
                    .Field("@SerialNo") = "" 'Αυτά είναι μόνιμα για αυτόν τον τύπο κατά την εισαγωγή του είδους
                    .Field("@SerialName") = "" 'Αυτά είναι μόνιμα για αυτόν τον τύπο κατά την εισαγωγή του είδους
                    .Field("@IDDRStockReserve") = 0    'Αυτά είναι μόνιμα για αυτόν τον τύπο κατά την εισαγωγή του είδους
                    ' A cached reservation set is reset when it is already cached or when not in
                    ' jump mode. A set with no parent rows is requeried. Otherwise rows marked
                    ' safAttrExtra are kept and all others are deleted before RemoveAddedDeletedRows.
                    If Doc.CheckCachedRows(_rowName, _DRStockResName) OrElse Not .Attributes(ISAFObjectAttributeEnum.safAttrJumpMode) Then
                        ' A set with no parent rows is requeried instead of swept.
                        If Doc.CachedRows(_rowName, _DRStockResName).Parent.Count = 0 Then
                            Doc.CachedRows(_rowName, _DRStockResName).Requery(False, False, True)
                        Else
                            With Doc.CachedRows(_rowName, _DRStockResName)
                                .FirstRec()
                                ' The loop advances explicitly only for kept rows, so it ends only
                                ' if Delete leaves the set on the following row or at EOF.
                                Do While Not .EOF
                                    If .Attributes(ISAFObjectAttributeEnum.safAttrExtra) Then
                                        .NextRec()
                                    Else
                                        .Delete()
                                    End If
                                Loop
                                ' Run after the sweep so the set is reconciled once all deletions
                                ' are marked.
                                .Execute("RemoveAddedDeletedRows", Nothing, 0)
                            End With
                        End If
                    End If
                    ' When the main set already is DRStockReserveRel, it was reset above. Skipping
                    ' here avoids resetting it twice.
                    If _DRStockResName <> "DRStockReserveRel" Then
                        If Doc.CheckCachedRows(_rowName, "DRStockReserveRel") OrElse Not .Attributes(ISAFObjectAttributeEnum.safAttrJumpMode) Then
                            If Doc.CachedRows(_rowName, "DRStockReserveRel").Parent.Count = 0 Then
                                Doc.CachedRows(_rowName, "DRStockReserveRel").Requery(False, False, True)
                            Else
                                With Doc.CachedRows(_rowName, "DRStockReserveRel")
                                    .FirstRec()
                                    Do While Not .EOF
                                        If .Attributes(ISAFObjectAttributeEnum.safAttrExtra) Then
                                            .NextRec()
                                        Else
                                            .Delete()
                                        End If
                                    Loop
                                    .Execute("RemoveAddedDeletedRows", Nothing, 0)
                                End With
                            End If
                        End If
                    End If
                End If

                ' Only an empty quantity is defaulted. Example: 0 becomes 1, with BaseQuantity 1
                ' and the original-quantity trackers at 0. A quantity the user entered is kept.
                If CDec(.Field("Quantity")) = 0 Then
                    .Field("Quantity") = 1
                    .Field("BaseQuantity") = 1
                    .Field("@OrigQ") = 0
                    .Field("@AltOrigQ") = 0
                End If
                ' Reset on every article entry, whatever the row quantity is.
                _oldQuantity = 0
                If _storeRows Then
                    ' For stock rows, quantity type "P" or "S" undoes the default above: quantity
                    ' returns to 0 and @AltOrigQ takes the current AltQuantity.
                    Select Case .Field("GRArticle.QuantityType")
                        Case "P", "S"
                            .Field("Quantity") = 0
                            .Field("BaseQuantity") = 0
                            .Field("@OrigQ") = 0
                            .Field("@AltOrigQ") = .Field("AltQuantity")
                    End Select
                End If

                Dim docOB As ISAFObject
                ' docOB is the source for the later defaults (country, delivery date, dimensions).
                ' It is the parent row for completion rows and the header otherwise.
                If _isCompletionRow Then
                    docOB = _docRowOB
                    .Field("@CompType") = _docRowOB.Field(_compTypeName)
                    If .Field("IDGRCompany") = 0 Then
                        .Field("IDGRCompany") = _docRowOB.Field("IDGRCompany")
                    End If
                    .Field("@IDGRPriceList") = _docRowOB.Field("@IDGRPriceList")
                    ' Transfer completion rows take the sender store from the parent. A DDOrder
                    ' puts the receiving store into IDDRStore, and a DDMovement puts it into
                    ' IDReceiverStore.
                    If _docRowOB.Field("@DocType") = "DDMovement" OrElse _docRowOB.Field("@DocType") = "DDOrder" Then
                        If .Field("IDSenderStore") = 0 Then
                            .Field("IDSenderStore") = _docRowOB.Field("@IDSenderStore")
                        End If
                        If _docRowOB.Field("@DocType") = "DDOrder" Then
                            If .Field("IDDRStore") = 0 Then .Field("IDDRStore") = _docRowOB.Field("@IDReceiverStore")
                        Else
                            If .Field("IDReceiverStore") = 0 Then .Field("IDReceiverStore") = _docRowOB.Field("@IDReceiverStore")
                        End If
                    Else
                        ' The store field name itself comes from the parent's @IDDRStoreName, so
                        ' which field gets filled depends on the parent row.
                        If .Field(_docRowOB.Field("@IDDRStoreName")) = 0 Then
                            .Field(_docRowOB.Field("@IDDRStoreName")) = _docRowOB.Field("@IDDRStore")
                            If .Field(_docRowOB.Field("@IDDRStoreName")) = 0 Then
                                .Field(_docRowOB.Field("@IDDRStoreName")) = .Field("GRArticle.IDDRStore")
                            End If
                        End If
                        ' The company id comes from the row, which may have just been copied from
                        ' the parent, and the partner fallback reads _headerOB. Unlike the
                        ' non-completion path, the reserve fields are cleared before the jump.
                        If _useCampaignWarehouse Then
                            Dim warehouseRs As ISAFObject
                            warehouseRs = SAFServer.InitObject("SELECT ID FROM DRStore WHERE IDGRCompany = " & CInt(.Field("IDGRCompany")), "", "", "", SAFRecordSetType.safSnapshot)
                            If Not warehouseRs.EOF Then
                                FillStockRes(_rowOB, warehouseRs.Field("ID"), True)
                                If .Field("@StockRes") > 0 Then
                                    .Field(_docRowOB.Field("@IDDRStoreName")) = warehouseRs.Field("ID")
                                Else
                                    .Field("@StockRes") = Nothing
                                    .Field("@AltStockRes") = Nothing
                                    GoTo KeepGoing2
                                End If
                            Else
KeepGoing2:
                                warehouseRs = SAFServer.InitObject("SELECT ID FROM DRStore WHERE IDGRCompany = " & CInt(_headerOB.Field("IDPartner")), "", "", "", SAFRecordSetType.safSnapshot)
                                If Not warehouseRs.EOF Then
                                    FillStockRes(_rowOB, warehouseRs.Field("ID"), True)
                                    If .Field("@StockRes") > 0 Then
                                        .Field(_docRowOB.Field("@IDDRStoreName")) = warehouseRs.Field("ID")
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    docOB = DocData
                    ' Rows filled from the header default their company to the document partner.
                    If .Field("IDGRCompany") = 0 Then .Field("IDGRCompany") = DocData.Field("IDPartner")
                End If

                If _findStockRes Then
                    ' For DD movements, stock is measured at the sender store.
                    If _isDDMovement Then
                        FillStockRes(_rowOB, .Field("IDSenderStore"), True)
                    Else
                        If Not _storeRows Then
                            If Not _isCompletionRow Then
                                ' Same store resolution chain as the earlier block, here for rows
                                ' of documents that do not keep store rows.
                                If _useCampaignWarehouse Then
                                    Dim warehouseRs As ISAFObject
                                    warehouseRs = SAFServer.InitObject("SELECT ID FROM DRStore WHERE IDGRCompany = " & CInt(DocData.Field("IDGRCompany")), "", "", "", SAFRecordSetType.safSnapshot)
                                    If Not warehouseRs.EOF Then
                                        FillStockRes(_rowOB, warehouseRs.Field("ID"), True)
                                        If .Field("@StockRes") > 0 Then
                                            .Field(_storeIDName) = warehouseRs.Field("ID")
                                        Else
                                            GoTo KeepGoing3
                                        End If
                                    Else
KeepGoing3:
                                        warehouseRs = SAFServer.InitObject("SELECT ID FROM DRStore WHERE IDGRCompany = " & CInt(DocData.Field("IDPartner")), "", "", "", SAFRecordSetType.safSnapshot)
                                        If Not warehouseRs.EOF Then
                                            FillStockRes(_rowOB, warehouseRs.Field("ID"), True)
                                            If .Field("@StockRes") > 0 Then
                                                .Field(_storeIDName) = warehouseRs.Field("ID")
                                            Else
                                                .Field("@StockRes") = Nothing
                                                .Field("@AltStockRes") = Nothing
                                            End If
                                        End If
                                    End If
                                End If
                                If CInt(.Field(_storeIDName)) = 0 Then
                                    .Field(_storeIDName) = DocData.Field("IDDRStore")
                                    If CInt(.Field(_storeIDName)) = 0 Then
                                        Dim StoreRs As ISAFObject
                                        StoreRs = SAFServer.InitObject("SELECT IDDRStore FROM GRArtCompletion WHERE IDGRArticle = " & CInt(.Field(_articleIDName)), "", "", "", SAFRecordSetType.safSnapshot)
                                        If Not StoreRs.EOF Then
                                            .Field(_storeIDName) = StoreRs.Field("IDDRStore")
                                        End If
                                        If CInt(.Field(_storeIDName)) = 0 Then
                                            .Field(_storeIDName) = .Field("GRArticle.IDDRStore")
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' Runs for every non-movement row while _findStockRes is set, including
                        ' store and completion rows. It uses whatever store the row holds by now,
                        ' which may be 0.
                        FillStockRes(_rowOB, .Field(_storeIDName), True)
                    End If
                End If
                ' Called for every row with an article, whatever the flags are.
                FillBookedBalance(_rowOB)

                If _useIntrastat Then
                    ' Country comes from the article, else from docOB. An outgoing row that is
                    ' still blank takes the country of the article's company.
                    If Trim(.Field("GRArticle.Country")) = "" Then
                        .Field("Country") = docOB.Field("Country")
                    Else
                        .Field("Country") = .Field("GRArticle.Country")
                    End If
                    If _isOutGo And Trim(.Field("Country")) = "" Then
                        .Field("Country") = .Field("GRArticle.GRCompany.Country")
                    End If
                    ' Example: BaseQuantity 3 and article NetMass 0.5 give 1.5. For quantity types
                    ' "P" and "S" on store rows, BaseQuantity is 0 here, so both results are 0.
                    .Field("NetMass") = CDec(.Field("BaseQuantity")) * CDec(.Field("GRArticle.NetMass"))
                    ' GetUnitRelation converts from the article unit to the unit of the article's
                    ' combined-nomenclature code.
                    .Field("CNQuantity") = CDec(.Field("BaseQuantity")) * GetUnitRelation(.Field("GRArticle.IDGRUnit"), .Field("GRArticle.DRIntrCNCode.IDGRUnit"))
                End If

                If _rowDeliveryDates Then
                    .Field("DeliveryDate") = docOB.Field("DeliveryDate")
                End If

                ' Only dimensions that are still 0 are filled, so values already on the row win
                ' over docOB.
                If .Field(_depIDName) = 0 Then .Field(_depIDName) = docOB.Field("IDGRDepartment")
                If .Field(_projIDName) = 0 Then .Field(_projIDName) = docOB.Field("IDGRProject")
                If .Field(_workerIDName) = 0 Then .Field(_workerIDName) = docOB.Field("IDWorker")
                Dim n As Integer
                For n = 1 To 5
                    ' The field names are built by suffix. Example: n = 2 reads docOB's
                    ' IDGARegister2 into the field named _GARegIDName followed by "2".
                    If .Field(_GARegIDName & n) = 0 Then .Field(_GARegIDName & n) = docOB.Field("IDGARegister" & n)
                    If .Field(_GBRegIDName & n) = 0 Then .Field(_GBRegIDName & n) = docOB.Field("IDGBRegister" & n)
                Next n
                Dim RCompRs As ISAFObject
                ' The article's completion record fills only the dimensions still 0 after docOB,
                ' so it ranks below the header or parent row.
                RCompRs = SAFServer.InitObject("SELECT * FROM GRArtCompletion WHERE IDGRArticle = " & CInt(.Field(_articleIDName)), "", "", "", SAFRecordSetType.safSnapshot)
                If Not RCompRs.EOF Then
                    If .Field(_depIDName) = 0 Then .Field(_depIDName) = RCompRs.Field("IDGRDepartment")
                    If .Field(_projIDName) = 0 Then .Field(_projIDName) = RCompRs.Field("IDGRProject")
                    If .Field(_workerIDName) = 0 Then .Field(_workerIDName) = RCompRs.Field("IDWorker")
                    For n = 1 To 5
                        If .Field(_GARegIDName & n) = 0 Then .Field(_GARegIDName & n) = RCompRs.Field("IDGARegister" & n)
                        If .Field(_GBRegIDName & n) = 0 Then .Field(_GBRegIDName & n) = RCompRs.Field("IDGBRegister" & n)
                    Next n
                End If
                'βάζει μονάδα μέτρησης ανάλογα την συσκευασία
                Call VUnit()
            End If
        End With

        ' Clears Err so that falling through into ER on the normal path gives True.
        Err.Clear()
ER:
        ' True only when no error was raised between On Error and ER.
        VArticle = (Err.Number = 0)
        ' Set even when no article is entered, and after an error that left the row half filled.
        _needRowRequery = True
        _needRefreshRow = True
        FuncOut("VArticle")
    End Function

#End Region

End Class
