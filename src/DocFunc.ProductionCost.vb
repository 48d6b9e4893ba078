' Prices the product rows of a stored document from price lists, pre-fills stock reserve rows for
' an empty document, and reads the component rows of an article. Production costing runs as: lock
' the document, build a per-user temporary table of resolved prices, optionally convert
' currencies, update the rows, run the AfterUpdate script and write the audit log, then drop the
' table and unlock. The label L5 is the single exit that drops the table and unlocks. The code
' shares DocData, _SAFConnect and the document setting fields (_docType, currency IDs, rates) with
' the rest of the class. Option Compare Text makes the string tests below, such as the document
' type and QuantityType checks, case-insensitive.
Option Compare Text

Imports Mellaria.SAF
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class DocFunc

    Private _isSet As Boolean

    ''' <summary>
    ''' Recomputes the cost, or for PDReceiptD the amount, of the product (ArticleType 'P') rows of
    ''' document pID. Once the lock succeeds, every path ends at L5, so the lock is released; a
    ''' failed lock exits before anything is created.
    ''' </summary>
    Private Sub DocProductionCost(ByVal pID As Integer)
        Dim prFilter As String
        Dim xCur As Integer
        Dim xDate As Date
        Dim xRate As Decimal
        Dim xRateRef As Decimal
        Dim xCases As Decimal
        Dim xRObj As ISAFObject
        Dim lTmpProductionCostTab As String
        Dim lParams As ISAFParams
        Dim lUserName As String
        Dim xRowStr As String
        Dim lDocNo As String

        lUserName = ""
        lDocNo = ""

        'Lock object
        lParams = SAFServer.newISAFParams

        ParamsValue(lParams, "ID", "1") = pID
        ParamsValue(lParams, "SAFType") = _docType
        ' When Lock returns False, IDSAFUser is read back from the same params after the call to
        ' name the user holding the document, so Lock is expected to fill it in.
        If Not CBool(_SAFConnect.Execute("Lock", lParams)) Then
            xRObj = SAFServer.InitObject("SELECT Name FROM SAFUser WHERE ID = " & CStr(CInt(ParamsValue(lParams, "IDSAFUser"))), , , , SAFRecordSetType.safSnapshot)
            If Not xRObj.EOF Then
                lUserName = CStr(xRObj.Field("Name"))
            End If
            xRObj = SAFServer.InitObject("SELECT DocDate, SourceDocNo FROM GDocument WHERE ID = " & CStr(pID), , , , SAFRecordSetType.safSnapshot)
            If Not xRObj.EOF Then
                lDocNo = CStr(xRObj.Field("SourceDocNo"))
            End If
            Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_CannotStartProductionCosts, lDocNo, lUserName), SAFMsgBoxStyle.vbExclamation)
            Exit Sub
        End If

        ' Naming the table by user ID keeps concurrent users from sharing one work table; a table
        ' left by an earlier failed run is dropped first.
        lTmpProductionCostTab = "tmpProductionCost_" & CStr(_userID)

        ' Errors from the drop are ignored; from here on any error jumps to L5, which still drops
        ' the table and unlocks.
        On Error Resume Next

        _SAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & lTmpProductionCostTab & "', N'U') IS NOT NULL DROP TABLE " & lTmpProductionCostTab, 4)
        On Error GoTo L5

        ' CurRate is filled with 0 on insert and stays 0 for base-currency rows, which the later
        ' Cost formula treats as a factor of 1.
        _SAFConnect.ExecuteSQL("CREATE TABLE " & lTmpProductionCostTab & " (ID int, IDGRPriceListRel int, Price decimal(19,5), Cost money, IDSrcPriceList int, IDGRArticle int, IDGRUnit int, IDGRPriceList int, IDGRCurrency int, CurRate decimal(19,5))", 4)
        _SAFConnect.ExecuteSQL("CREATE INDEX IDGRPriceList ON " & lTmpProductionCostTab & " (IDGRPriceList)", 0)

        With DocData
            ' A date at or before 1900-01-01 counts as empty, so every list counts as valid.
            If CDate(.Field("DocDate")) > #1/1/1900# Then
                ' A list passes when it began on or before the document date and either ends on or
                ' after it or has an end date that casts to an integer below 2, which counts as
                ' open-ended.
                prFilter = " p5.BeginDate <= " & SAFServFunctions.SQLDate(.Field("DocDate")) & " AND (p5.EndDate >= " & SAFServFunctions.SQLDate(.Field("DocDate")) & " OR Cast(p5.EndDate as int) < 2)"
            Else
                prFilter = " 1 = 1"
            End If
        End With

        ' Flattens price list inheritance through idfirst. plevel 1 is a list's own rows, plevel 2
        ' the rows of the list it points to, and so on up to 5 steps; deeper chains are not
        ' followed. idgrpricelist is the list being priced and idsrcpricelist the list the row
        ' came from.
        xRowStr = "SELECT pr.id, pr.price, pr.idgrarticle, pr.idgrunit, pl.id as idgrpricelist, pl.id as idsrcpricelist, 1 as plevel, pl.begindate, pl.enddate, pl.idgrcurrency FROM grpricelistrel pr inner join grpricelist pl on pr.idgrpricelist = pl.id UNION ALL SELECT pr.id, pr.price, pr.idgrarticle, pr.idgrunit, pl.id as idgrpricelist, pl1.id as idsrcpricelist, 2 as plevel, pl1.begindate, pl1.enddate, pl1.idgrcurrency FROM (grpricelistrel pr inner join grpricelist pl1 on pr.idgrpricelist=pl1.id) inner join grpricelist pl on pl.idfirst=pl1.id UNION ALL SELECT pr.id, pr.price, pr.idgrarticle, pr.idgrunit, pl.id as idgrpricelist, pl2.id as idsrcpricelist, 3 as plevel, pl2.begindate, pl2.enddate, pl2.idgrcurrency FROM ((grpricelistrel pr inner join grpricelist pl2 on pr.idgrpricelist=pl2.id) inner join grpricelist pl1 on pl1.idfirst=pl2.id) inner join grpricelist pl on pl.idfirst=pl1.id UNION ALL SELECT pr.id, pr.price, pr.idgrarticle, pr.idgrunit, pl.id as idgrpricelist, pl3.id as idsrcpricelist, 4 as plevel, pl3.begindate, pl3.enddate, pl3.idgrcurrency FROM (((grpricelistrel pr inner join grpricelist pl3 on pr.idgrpricelist=pl3.id) inner join grpricelist pl2 on pl2.idfirst=pl3.id) inner join grpricelist pl1 on pl1.idfirst=pl2.id) inner join grpricelist pl on pl.idfirst=pl1.id UNION ALL SELECT pr.id, pr.price, pr.idgrarticle, pr.idgrunit, pl.id as idgrpricelist, pl4.id as idsrcpricelist, 5 as plevel, pl4.begindate, pl4.enddate, pl4.idgrcurrency FROM ((((grpricelistrel pr inner join grpricelist pl4 on pr.idgrpricelist=pl4.id) inner join grpricelist pl3 on pl3.idfirst=pl4.id) inner join grpricelist pl2 on pl2.idfirst=pl3.id) inner join grpricelist pl1 on pl1.idfirst=pl2.id) inner join grpricelist pl on pl.idfirst=pl1.id"
        ' For each article and price list, keeps the rows at the lowest plevel that passes the
        ' date filter, so a list's own price overrides an inherited one. Example: list A inherits
        ' from B and both price an article; A's row at plevel 1 wins and B's is dropped. Only
        ' product articles of this document are loaded, and the row id fills both ID and
        ' IDGRPriceListRel.
        prFilter = "SELECT p5u.id, p5u.id, p5u.price, p5u.idsrcpricelist, p5u.idgrarticle, p5u.idgrunit, p5u.idgrpricelist, p5u.idgrcurrency, 0 AS CurRate FROM (" & xRowStr & ") p5u INNER JOIN (select  min (p5.plevel) as plevel, p5.idgrarticle, p5.idgrpricelist from (" & xRowStr & ") p5 where " & prFilter & " group by p5.idgrarticle, p5.idgrpricelist) p5l ON (p5u.plevel = p5l.plevel) AND (p5u.idgrarticle = p5l.idgrarticle) AND (p5u.idgrpricelist = p5l.idgrpricelist)" & vbNewLine & "WHERE p5u.idgrarticle in (select idgrarticle from ddstoredrow where articletype='P' and iddoc=" & CStr(pID) & ")"
        _SAFConnect.ExecuteSQL("INSERT INTO " & lTmpProductionCostTab & "(ID, IDGRPriceListRel, Price, IDSrcPriceList, IDGRArticle, IDGRUnit, IDGRPriceList, IDGRCurrency, CurRate) " & prFilter, 5)

        ' Without price-list currency handling, cost equals the list price as stored.
        _SAFConnect.ExecuteSQL("UPDATE " & lTmpProductionCostTab & " SET Cost = Price")

        If _usePriceListCurrency Then
            xRObj = SAFServer.InitObject("SELECT IDGRCurrency, DealDate, ExchangeRate, ExchangeRateRef FROM GDocument WHERE ID = " & CStr(pID), , , , SAFRecordSetType.safSnapshot)
            xCur = CInt(xRObj.Field("IDGRCurrency"))
            xDate = CDate(xRObj.Field("DealDate"))
            xRate = CDec(xRObj.Field("ExchangeRate"))
            xRateRef = CDec(xRObj.Field("ExchangeRateRef"))
            ' A zero stored rate means the document has none: the base currency uses 1, and other
            ' currencies take the rate for DealDate.
            If xRate = 0 Then
                If _baseCurrencyID = xCur Then
                    xRate = 1
                Else
                    xRate = CurRate(_SAFConnect, xCur, xDate)
                    If xRate = 0 Then
                        Doc.MsgBox(SAFServer.Translate("Err_CurRateMissing"), SAFMsgBoxStyle.vbOKOnly)
                        ' A missing rate goes to L5 with no pending error, so only this message is
                        ' shown, and the table is still dropped and the document unlocked.
                        GoTo L5
                    End If
                End If
            End If
            ' The reference rate falls back first to the rate for DealDate and then to _refRate;
            ' with no reference currency it stays 0.
            If xRateRef = 0 Then
                If _refCurrencyID <> 0 Then
                    xRateRef = CurRate(_SAFConnect, _refCurrencyID, xDate)
                    If xRateRef = 0 Then
                        If _refRate = 0 Then
                            Doc.MsgBox(SAFServer.Translate("Err_CurRateMissing"), SAFMsgBoxStyle.vbOKOnly)
                            GoTo L5
                        Else
                            xRateRef = _refRate
                        End If
                    End If
                End If
            End If

            ' Every non-base currency used by the loaded prices needs a rate on DealDate; one
            ' missing rate stops the whole costing.
            xRObj = SAFServer.InitObject("SELECT DISTINCT A.IDGRCurrency, C.Code FROM " & lTmpProductionCostTab & " A INNER JOIN GRCurrency C ON A.IDGRCurrency = C.ID WHERE IDGRCurrency NOT IN (" & _baseCurrencyID & ")", , , , SAFRecordSetType.safSnapshot)
            While Not xRObj.EOF
                xCases = CurRate(_SAFConnect, CInt(xRObj.Field("IDGRCurrency")), xDate)
                If xCases = 0 Then
                    Doc.MsgBox(SAFServer.Translate("Err_CurRateMissing") & " (" & CStr(xRObj.Field("Code")) & ")", SAFMsgBoxStyle.vbOKOnly)
                    GoTo L5
                Else
                    _SAFConnect.ExecuteSQL("UPDATE " & lTmpProductionCostTab & " SET CurRate = " & SQLDouble(xCases) & " WHERE IDGRCurrency = " & CStr(CInt(xRObj.Field("IDGRCurrency"))))
                End If
                xRObj.NextRec()
            End While

            ' Converts Price into the document currency and Cost into the base currency. SQL
            ' Server evaluates each SET expression on the row before the update, so Cost uses the
            ' original Price. Example: a list in a third currency with CurRate 2, document rate 4
            ' and Price 10 gives Price 10*2/4 = 5 and Cost 10*2 = 20. The first matching WHEN
            ' wins, so prices already in the document currency stay unchanged.
            _SAFConnect.ExecuteSQL("UPDATE " & lTmpProductionCostTab & " SET Price = case IDGRCurrency when " & xCur & " then Price when " & _baseCurrencyID & " then Price / " & SQLDouble(If(xCur = _refCurrencyID, xRateRef, xRate)) & " when  " & _refCurrencyID & " then Price * " & SQLDouble(xRateRef) & If(xCur = _baseCurrencyID, "", " / " & SQLDouble(xRate)) & " else Price * CurRate" & If(xCur = _baseCurrencyID, "", If(xCur = _refCurrencyID, " / " & SQLDouble(xRateRef), " / " & SQLDouble(xRate))) & " end, Cost = Price * (case when CurRate = 0 then 1 else CurRate end)")
        End If
        ' Receipts set the row Amount from the receipt's own price list and clear the other amount
        ' and cost fields.
        If _docType = "PDReceiptD" Then
            xRObj = SAFServer.InitObject("SELECT IDGRPriceList FROM PDReceiptD WHERE ID = " & CStr(pID), , , , SAFRecordSetType.safSnapshot)
            ' If the price's unit has IDFirst equal to the row unit and a nonzero Relation, the
            ' price is divided by Relation; otherwise it is used as is. Example: price 12 per unit
            ' with Relation 12, row BaseQuantity 5 gives round(5 * 12 / 12, 2) = 5.00. Rows whose
            ' article has no price in that list keep their Amount.
            _SAFConnect.ExecuteSQL("UPDATE A SET Amount = round(A.BaseQuantity * (case when A.IDGRUnit = P.IDGRUnit OR A.IDGRUnit <> U.IDFirst OR U.Relation = 0 OR U.Relation Is Null then P.Price else P.Price / U.Relation end), 2), AmountBase = 0, AmountRef = 0, Cost = 0, CostRef = 0 FROM DDStoreDRow A INNER JOIN " & lTmpProductionCostTab & " P ON A.IDGRArticle = P.IDGRArticle LEFT JOIN GRUnit U ON P.IDGRUnit = U.ID WHERE A.ArticleType = 'P' AND A.IDDoc = " & CStr(pID) & " AND P.IDGRPriceList = " & CStr(CInt(xRObj.Field("IDGRPriceList"))), 4)
        Else
            ' Clearing first means sender rows whose article has no price in the sender store's
            ' list end with cost 0 rather than an old value.
            _SAFConnect.ExecuteSQL("UPDATE R SET Cost = 0, CostRef = 0 FROM DDStoreDRow R WHERE R.IDDoc = " & CStr(pID) & " AND R.ArticleType = 'P' AND R.IDSenderStore Is Not Null")
            ' Cost comes from the sender store's price list. CostRef is the same figure divided by
            ' _refRate and is set only when _refRate is nonzero; otherwise it keeps the 0 written
            ' just before.
            _SAFConnect.ExecuteSQL("UPDATE R SET Cost = round(R.BaseQuantity * (case when R.IDGRUnit = P.IDGRUnit OR R.IDGRUnit <> U.IDFirst OR U.Relation = 0 OR U.Relation Is Null then P.Cost else P.Cost / U.Relation end), 2) " & If(_refRate = 0, "", ", CostRef = round(R.BaseQuantity * (case when R.IDGRUnit = P.IDGRUnit OR R.IDGRUnit <> U.IDFirst OR U.Relation = 0 OR U.Relation Is Null then P.Cost else P.Cost / U.Relation end) / " & SQLDouble(_refRate) & ", 2) ") & " FROM DDStoreDRow R INNER JOIN " & lTmpProductionCostTab & " P ON R.IDGRArticle = P.IDGRArticle INNER JOIN DRStore D ON P.IDGRPriceList = D.IDGRPriceList LEFT JOIN GRUnit U ON P.IDGRUnit = U.ID WHERE R.IDDoc = " & CStr(pID) & " AND R.ArticleType = 'P' AND R.IDSenderStore = D.ID")
            ' For movements, receiving rows with no sender are cleared and then costed the same
            ' way from the receiving store's IDComplPriceList.
            If _refType = "DDMovement" Then
                _SAFConnect.ExecuteSQL("UPDATE DDStoreDRow SET Cost = 0, CostRef = 0 WHERE IDDoc = " & CStr(pID) & " AND ArticleType = 'P' AND IDReceiverStore Is Not Null AND IDSenderStore Is Null")
                _SAFConnect.ExecuteSQL("UPDATE R SET Cost = round(R.BaseQuantity * (case when R.IDGRUnit = P.IDGRUnit OR R.IDGRUnit <> U.IDFirst OR U.Relation = 0 OR U.Relation Is Null then P.Cost else P.Cost / U.Relation end), 2) " & If(_refRate = 0, "", ", CostRef = round(R.BaseQuantity * (case when R.IDGRUnit = P.IDGRUnit OR R.IDGRUnit <> U.IDFirst OR U.Relation = 0 OR U.Relation Is Null then P.Cost else P.Cost / U.Relation end) / " & SQLDouble(_refRate) & ", 2) ") & " FROM DDStoreDRow R INNER JOIN " & lTmpProductionCostTab & " P ON R.IDGRArticle = P.IDGRArticle INNER JOIN DRStore D ON P.IDGRPriceList = D.IDComplPriceList LEFT JOIN GRUnit U ON P.IDGRUnit = U.ID WHERE R.IDDoc = " & CStr(pID) & " AND R.ArticleType = 'P' AND R.IDReceiverStore = D.ID AND R.IDSenderStore Is Null")
            End If
        End If

        'Execute After update script
        lParams = SAFServer.newISAFParams

        ParamsValue(lParams, "ID", "1") = pID
        ParamsValue(lParams, "OnUpdateDoc") = True
        ParamsValue(lParams, "NoCostUpdate") = True
        DocData.Execute("AfterUpdate", lParams)

        ' A change log entry with the document number and date is written only when auditing is on
        ' for this document type.
        If _SAFConnect.GetAudit(_userID, "Document", _docType) <> 0 Then
            _SAFConnect.WriteLog(LogActionEnum.logChange, _docType, pID, UIStrings.SStr(UIStrings.safStrings.str_ProductionCostsLog), CStr(DocData.Field("SourceDocNo")), CDate(DocData.Field("DocDate")).ToOADate)
        End If
        ' Clearing Err lets L5 tell a normal finish from a jump caused by an error.
        Err.Clear()

' This point is reached on success, on error and after a missing rate. An error is shown, then
' errors are ignored so the unlock is always tried.
L5:
        If Err.Number <> 0 Then Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_Error) & Err.Description, SAFMsgBoxStyle.vbExclamation)
        On Error Resume Next
        ' The drop runs under Resume Next, so a failure here cannot prevent the unlock below.
        If Trim(lTmpProductionCostTab) <> "" Then _SAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & lTmpProductionCostTab & "', N'U') IS NOT NULL DROP TABLE " & lTmpProductionCostTab, 4)

        'UnLock object
        lParams = SAFServer.newISAFParams

        ParamsValue(lParams, "ID", "1") = pID
        ParamsValue(lParams, "SAFType") = _docType
        _SAFConnect.Execute("UnLock", lParams)

    End Sub

    ''' <summary>
    ''' When the user option is set and the document has no rows yet, adds one row per distinct
    ''' stock reserve ID from _resOB, which is built by CrDRStockReserve. Only consecutive records
    ''' with the same ID are skipped, so repeats are fully removed only when _resOB is ordered by
    ''' ID; because lID starts at 0, a leading record with ID 0 is skipped too.
    ''' </summary>
    Private Sub FillDRStockReserveRel()
        Dim lID As Integer

        If CInt(_SAFConnect.GetUserOption(_SAFConnect.UserID, "DRStore", "FillDRStockReserveRows")) <> 0 Then
            If CInt(DocData.Execute("ActualRowCount")) = 0 Then
                CrDRStockReserve()
                With _resOB
                    .FirstRec()
                    While Not .EOF
                        If lID = CInt(.Field("ID")) Then
                            ' Skips the rest of a run of equal IDs; reaching the end leaves the
                            ' outer loop through ex_fil.
                            While lID = CInt(.Field("ID"))
                                .NextRec()
                                If .EOF Then GoTo ex_fil
                            End While
                        End If
                        lID = CInt(.Field("ID"))
                        DocData.AddNew()
                        DocData.Field("IDDRStockReserve") = .Field("ID")
                        VDRStockReserve()
                        ' Articles with QuantityType S get a Quantity of 0 on the new row.
                        If CStr(DocData.Parent.Parent.Field("GRArticle.QuantityType")) = "S" Then
                            DocData.Field("Quantity") = 0
                        End If
                        .NextRec()
                    End While
ex_fil:
                End With
                ' Moves back to the first row and rebinds the browser so the added rows are shown.
                DocData.FirstRec()
                Doc.RefreshBrowser("##Rebind")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the component rows of article pIDGRArticle as a snapshot with the same column names
    ''' either way. With parts explosion on, it reads through dbo.BillOfMaterialsArticle; otherwise
    ''' it reads straight from the article's GRArtCompletion, with Quantity returned as BaseQuantity
    ''' and PriceRegulations as Amount, so callers read both sources alike.
    ''' </summary>
    Private Function GetArtCompletionRow(ByVal pIDGRArticle As Integer) As ISAFObject
        If _usePartsExplosion Then
            GetArtCompletionRow = SAFServer.InitObject("SELECT A.IDGRArticle, A.IDDRStore, A.IDGRDepartment, A.IDGRUnit, A.IDGRProject, A.IDWorker, A.IDGARegister1, A.IDGARegister2, A.IDGARegister3, A.IDGARegister4, A.IDGARegister5, A.IDGBRegister1, A.IDGBRegister2, A.IDGBRegister3, A.IDGBRegister4, A.IDGBRegister5, B.BaseQuantity, B.Amount, B.ArticleType FROM dbo.BillOfMaterialsArticle(" & CStr(pIDGRArticle) & ") B INNER JOIN GRArtCompletionRow A ON B.IDGRArtCompletionRow = A.ID", , , , SAFRecordSetType.safSnapshot)
        Else
            GetArtCompletionRow = SAFServer.InitObject("SELECT A.IDGRArticle, A.IDDRStore, A.IDGRDepartment, A.IDGRUnit, A.IDGRProject, A.IDWorker, A.IDGARegister1, A.IDGARegister2, A.IDGARegister3, A.IDGARegister4, A.IDGARegister5, A.IDGBRegister1, A.IDGBRegister2, A.IDGBRegister3, A.IDGBRegister4, A.IDGBRegister5, A.Quantity AS BaseQuantity, A.PriceRegulations AS Amount, C.ArticleType FROM GRArtCompletionRow A INNER JOIN GRArtCompletion B ON A.IDGRArtCompletion = B.ID INNER JOIN GRArticle C ON A.IDGRArticle = C.ID WHERE B.IDGRArticle = " & CStr(pIDGRArticle), , , , SAFRecordSetType.safSnapshot)
        End If
    End Function

End Class
