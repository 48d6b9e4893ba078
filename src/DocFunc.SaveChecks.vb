' Validates a document before it is saved and returns whether the save may go on; any check that
' fails sets the result to False, and some checks show a message first. The checks run in a fixed
' order on the header (DocData, _headerOB), the rows (_rowOB) and their cached child rows
' (Doc.CachedRows): a currency confirmation, the pre-reservation rule, the credit limit, lot
' reservation quantities, quantity on hand from a temporary inventory report, booked balances, and
' finally a company or partner message. The reservation and quantity checks both fill a dictionary
' from the saved rows in the database and from the edited rows in memory, then compare it with
' current balances. Option Compare Text makes every string comparison below, such as DealState =
' "P", case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On
#Region "Imports directives"
Imports Microsoft.VisualBasic
Imports System
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFJsonParser2
Imports Mellaria.SAF.SAFParser
Imports Mellaria.SAF.SAFWages
Imports Mellaria.SAF.SAFAccount
Imports Mellaria.SAF.ScriptProxy.UIStrings.safStrings
#End Region


Partial Public Class DocFunc

#Region "Validation"

    ''' <summary>
    ''' Returns True only when every enabled check passes. Once the credit-limit result has been
    ''' stored, later steps can only turn bResult to False, never back to True. The lot and quantity
    ''' checks can therefore still show their messages after an earlier failure.
    ''' </summary>
    Public Function Doc_Valid() As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim FromEEKStartDate As Boolean

        Dim ArticleCode As String
        Dim ResArticle As String
        Dim StoreCode As String
        Dim msg As String

        ' Shortage table for the quantity check. Column 6 holds "0" until that shortage's message
        ' has been shown, then "1", so each shortage is reported at most once per row pass. Rows
        ' that were never filled keep Nothing, and VB compares Nothing as an empty string, so they
        ' never match an article, a store or "0".
        Dim StockRes(,) As String ' Column0 = ArticleID, Column1 = StoreID,
        '   column2 = Article Code, column3 = Store Code, column 4 = Stock to be reserved, column 5 = free quantity,  column 6 = message shown
        Dim bInconsistentReserve As Boolean
        Dim StockResKey As String
        Dim s0 As String
        Dim s1 As String

        Dim vDate As Date
        Dim IDGRCurrency As Integer

        Dim IDDPInventoryB As Integer
        Dim SelectedArticlesIDs As String

        Dim oRs As ISAFObject
        Dim oRs1 As ISAFObject
        Dim oP As ISAFParams

        Dim StockResName As String

        ' Keys are built as store ID & "_" & second ID. The lot check uses the reserve ID as the
        ' second part and the quantity check uses the article ID, so "12_345" means store 12 with
        ' reserve or article 345. The dictionary is rebuilt for each check and cleared afterwards.
        Dim DeltaStockReserveList As Dictionary(Of String, Decimal)

        Dim StockResList As String
        Dim bResult As Boolean

        Dim O As ISAFObject
        Dim cQuantity As Decimal

        ' Set when the user presses Cancel on one of the OkCancel messages, which suppresses the
        ' rest of that group of messages. It does not by itself make the result False.
        Dim lotMessagesCanceled As Boolean


        StockResList = ""
        StockResName = ""
        StockRes = Nothing
        SelectedArticlesIDs = ""
        bInconsistentReserve = False
        bResult = True

        ' Table types not flagged as documents skip every check and return True through NoCheck,
        ' before FuncIn is called, so no FuncOut pairing is needed on that path.
        If Not CBool(SAFServFunctions.ParamsValue(SAFServer.TableInfos, _docType, "isDocument")) Then GoTo NoCheck


        FuncIn("Doc_Valid")

        ' From here on a runtime error jumps to EvError, which calls FuncOut and returns False.
        On Error GoTo EvError

        FromEEKStartDate = True

        ' The user option is stored as an OLE Automation date number and converted with
        ' Date.FromOADate.
        vDate = Date.FromOADate(_SAFConnect.GetUserOption(0, "EURReady", "ShowEEKFrom", 0, False))
        ' The currency confirmation only runs when the stored date's year is after 2000. Otherwise
        ' the option is treated as not set.
        If Year(vDate) > 2000 Then
            Dim dateChanged As Date = Date.FromOADate(_SAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged", 0, False))
            If dateChanged.Year > 2000 Then
                IDGRCurrency = _SAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0, False)
            Else
                IDGRCurrency = _SAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0, False)
            End If

            With DocData
                ' The currency to compare comes from RefCurrency when the CurrencyChanged date is
                ' set, and from BaseCurrency otherwise. Only documents dated on or after vDate in
                ' that currency, with a non-zero currency ID, ask for confirmation, and the
                ' message shows the day before vDate. Cancel rejects the save immediately.
                If .Field("DocDate") >= vDate AndAlso .Field("IDGRCurrency") = IDGRCurrency AndAlso IDGRCurrency <> 0 Then
                    If Doc.MsgBox(SStr(str_EUR_EEK_Msg, .Field("GRCurrency.Code"), vDate.AddDays(-1)), MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "", Nothing) = MsgBoxResult.Cancel Then
                        FuncOut("Doc_Valid")
                        Return False
                    End If
                End If
            End With
        End If

        ' When pre-reservations are disabled, a document in deal state "P" cannot be saved at all.
        If Not _createPreReservation AndAlso DocData.Field("DealState") = "P" Then
            Doc.MsgBox(SStr(str_NoPreReservations), MsgBoxStyle.OkOnly, "", Nothing)
            FuncOut("Doc_Valid")
            Return False
        End If

        ' The credit-limit result seeds bResult. Every later step can only lower it.
        bResult = CheckCreditLimit(True)

        If _useDRStockReserveRel OrElse _useDRStockReserve Then

            If _checkLotReserve Then
                ' Pre-reserved documents skip the lot check unless pre-reservations count toward
                ' stock reserves.
                If DocData.Field("DealState") <> "P" OrElse _stockResPreReservations Then

                    With _rowOB
                        .FirstRec()
                        Do While Not .EOF
                            ' For receipts and production documents, a row counts if it has either
                            ' reserve cache. For other types, only the cache named by
                            ' _DRStockResName counts. StockResList collects those row IDs,
                            ' comma-separated.
                            If _docType = "PDReceiptD" OrElse _docType = "DDProduction" Then
                                If Doc.CheckCachedRows(_rowName, "DRStockReserve") OrElse Doc.CheckCachedRows(_rowName, "DRStockReserveRel") Then
                                    StockResList &= CStr(.Field("ID")) & ","
                                End If
                            Else
                                If Doc.CheckCachedRows(_rowName, _DRStockResName) Then
                                    StockResList &= CStr(.Field("ID")) & ","
                                End If
                            End If
                            .NextRec()
                        Loop
                        ' The trailing comma is stripped. If no row has a reserve cache, the whole
                        ' lot check is skipped through NoResInVirEntry.
                        If Len(StockResList) > 0 Then
                            StockResList = Left(StockResList, Len(StockResList) - 1)
                        Else
                            GoTo NoResInVirEntry
                        End If
                    End With

                    Doc.StatusMsg(SStr(str_LotOnHand))

                    DeltaStockReserveList = New Dictionary(Of String, Decimal)
                    ' Reads the saved reserve relations of the collected rows, so their old
                    ' quantities enter the dictionary. Saved pre-reserved rows are excluded unless
                    ' the document itself is in state "P". In that state the receiver store is
                    ' passed as 0.
                    O = SAFServer.InitObject(
                                    "SELECT A.IDDRStockReserve, A.Quantity, B.IDReceiverStore, B.IDSenderStore FROM DRStockReserveRel A INNER JOIN DDStoreDRow B ON A.IDDDStoreDRow = B.ID" &
                                    " WHERE " & If(DocData.Field("DealState") = "P", "", "B.DealState <> 'P' AND ") & "B.IDDoc = " & _headerOB.Field("ID") & " AND B.ID IN (" & StockResList & ")", "", "", "", SAFRecordSetType.safForwardOnly)

                    With O
                        Do While Not .EOF
                            ' Saved rows go in with the last argument True, while the in-memory
                            ' rows in the next loop go in with False. FillDeltaStockReserve also
                            ' appends reserve IDs to SelectedArticlesIDs, which is later used in
                            ' an IN list.
                            FillDeltaStockReserve(DeltaStockReserveList, CInt(.Field("IDDRStockReserve")), If(DocData.Field("DealState") = "P", 0, CInt(.Field("IDReceiverStore"))), CInt(.Field("IDSenderStore")), CDec(.Field("Quantity")), SelectedArticlesIDs, True)
                            .NextRec()
                        Loop
                    End With

                    With _rowOB
                        .FirstRec()
                        Do While Not .EOF
                            ' Chooses which cache to read for this row. By default it reads
                            ' _DRStockResName, with the reserve ID taken from the row's own ID
                            ' when _useDRStockReserve is set. For receipts and production
                            ' documents that have only DRStockReserveRel rows, or no checked cache
                            ' at all, the Rel cache is read and the ID comes from
                            ' IDDRStockReserve.
                            StockResName = _DRStockResName
                            Dim useRel = _useDRStockReserve
                            If _docType = "PDReceiptD" OrElse _docType = "DDProduction" Then
                                If Doc.CheckCachedRows(_rowName, "DRStockReserve") OrElse Doc.CheckCachedRows(_rowName, "DRStockReserveRel") Then
                                    If Doc.CachedRows(_rowName, "DRStockReserve").Count = 0 AndAlso Doc.CachedRows(_rowName, "DRStockReserveRel").Count <> 0 Then
                                        'Only  DRStockReserveRel are present
                                        StockResName = "DRStockReserveRel"
                                        useRel = False
                                    End If
                                Else
                                    'Only  DRStockReserveRel are present
                                    StockResName = "DRStockReserveRel"
                                    useRel = False
                                End If
                            End If
                            If Doc.CheckCachedRows(_rowName, StockResName) Then
                                If Doc.CachedRows(_rowName, StockResName).Count = 0 Then
                                    Doc.FreeCachedRows(_rowName, StockResName)
                                Else
                                    With Doc.CachedRows(_rowName, StockResName)

                                        ' Relation rows with both Quantity and AltQuantity at zero
                                        ' are removed from the cache before totals are built, so
                                        ' they neither count nor get saved. The cursor only
                                        ' advances when nothing was deleted.
                                        If StockResName = "DRStockReserveRel" Then
                                            'we delete zero length lines
                                            .FirstRec()
                                            Do While Not .EOF
                                                If Not .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrDeleted) _
                                                AndAlso .Field("Quantity") = 0 AndAlso .Field("AltQuantity") = 0 Then
                                                    .Delete()
                                                Else
                                                    .NextRec()
                                                End If
                                            Loop

                                        End If

                                        .FirstRec()
                                        Do While Not .EOF
                                            ' Only live child rows of a live parent row are
                                            ' counted. Inside this branch both deleted flags are
                                            ' false, so the last argument works out to False.
                                            If Not _rowOB.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrDeleted) AndAlso
                                               Not .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrDeleted) Then

                                                FillDeltaStockReserve(DeltaStockReserveList, CInt(.Field(If(useRel, "ID", "IDDRStockReserve"))),
                                                                    CInt(_rowOB.Field("IDReceiverStore")), CInt(_rowOB.Field("IDSenderStore")),
                                                                    CDec(.Field("Quantity")), SelectedArticlesIDs,
                                                                    Not (Not .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrDeleted) AndAlso Not _rowOB.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrDeleted)))
                                            End If
                                            .NextRec()
                                        Loop

                                    End With
                                End If

                            End If

                            ' Empty reserve caches of receipts and production documents are freed,
                            ' whichever of the two caches was read above.
                            If _docType = "PDReceiptD" OrElse _docType = "DDProduction" Then
                                If Doc.CheckCachedRows(_rowName, "DRStockReserve") Then
                                    If Doc.CachedRows(_rowName, "DRStockReserve").Count = 0 Then
                                        Doc.FreeCachedRows(_rowName, "DRStockReserve")
                                    End If
                                End If
                                If Doc.CheckCachedRows(_rowName, "DRStockReserveRel") Then
                                    If Doc.CachedRows(_rowName, "DRStockReserveRel").Count = 0 Then
                                        Doc.FreeCachedRows(_rowName, "DRStockReserveRel")
                                    End If
                                End If
                            End If

                            .NextRec()
                        Loop
                    End With

                    ' SelectedArticlesIDs is expected to end with a separator here, and Left drops
                    ' its last character before it goes into the IN list.
                    If DeltaStockReserveList.Count > 0 Then

                        SelectedArticlesIDs = Left(SelectedArticlesIDs, Len(SelectedArticlesIDs) - 1)

                        ' Current reserve balance per store and reserve: Quantity plus RQuantity,
                        ' plus PQuantity when pre-reservations count toward stock reserves. The
                        ' left join keeps balance rows whose store is missing, leaving StoreCode
                        ' empty.
                        O = SAFServer.InitObject(
                            "SELECT DR.ID, DR.SerialNo, ART.Code AS ArticleCode, A.IDDRStore, S.Code AS StoreCode, (A.Quantity + A.RQuantity" & If(_stockResPreReservations, " + A.PQuantity", "") & ") AS Q FROM DCurDRStockReserve A INNER JOIN DRStockReserve DR ON A.IDDRStockReserve = DR.ID INNER JOIN GRArticle ART ON DR.IDGRArticle = ART.ID LEFT JOIN DRStore S ON S.ID = A.IDDRStore WHERE A.IDDRStockReserve IN (" & SelectedArticlesIDs & ")", "", "", "", SAFRecordSetType.safForwardOnly)

                        With O
                            Do While Not .EOF
                                ' Builds the same store_reserve key that FillDeltaStockReserve
                                ' used, so a balance row can be matched to its requested quantity.
                                StockResKey = .Field("IDDRStore") & "_" & .Field("ID")
                                If DeltaStockReserveList.ContainsKey(StockResKey) Then

                                    ' Both sides are rounded to 10 decimals before comparing, so
                                    ' tiny decimal residues do not count as a shortage. The
                                    ' requested quantity must be larger than the balance to fail.
                                    If SAFServFunctions.Round(DeltaStockReserveList(StockResKey), 10) > SAFServFunctions.Round(.Field("Q"), 10) Then
                                        ' Outgoing documents and movements report the requested
                                        ' and available quantities as they are.
                                        If _isOutGo OrElse _docType = "DDMovement" Then
                                            ' Once the user presses Cancel, lotMessagesCanceled stops further
                                            ' messages, but every shortage still sets bResult to
                                            ' False.
                                            If lotMessagesCanceled = False Then : If Doc.MsgBox(SStr(str_NoReserveForLot, .Field("ArticleCode"), .Field("SerialNo"), .Field("StoreCode"), DeltaStockReserveList(StockResKey), .Field("Q")), MsgBoxStyle.OkCancel, "", Nothing) = MsgBoxResult.Cancel Then
                                                    lotMessagesCanceled = True
                                                End If : End If
                                        Else
                                            ' Other document types subtract the excess from both
                                            ' figures. For example, a request of 10 against a
                                            ' balance of 7 gives cQuantity 3, and the message
                                            ' shows 7 and 4.
                                            cQuantity = DeltaStockReserveList(StockResKey) - .Field("Q")
                                            If lotMessagesCanceled = False Then : If Doc.MsgBox(SStr(str_NoReserveForLot, .Field("ArticleCode"), .Field("SerialNo"), .Field("StoreCode"), DeltaStockReserveList(StockResKey) - cQuantity, .Field("Q") - cQuantity), MsgBoxStyle.OkCancel, "", Nothing) = MsgBoxResult.Cancel Then
                                                    lotMessagesCanceled = True
                                                End If : End If
                                        End If
                                        bResult = False
                                    End If

                                    ' Matched keys are removed, so after this loop the dictionary
                                    ' holds only keys without any balance row.
                                    DeltaStockReserveList.Remove(StockResKey)
                                End If

                                .NextRec()
                            Loop
                        End With

                        ' Each remaining key with a positive quantity has no balance at all. Its
                        ' lot and store codes are looked up for a message with 0 available, and
                        ' the result fails whether or not a message was shown.
                        If DeltaStockReserveList.Count > 0 Then
                            For Each s0 In DeltaStockReserveList.Keys
                                If SAFServFunctions.Round(DeltaStockReserveList(s0), 10) > 0 Then
                                    ' The key is split at "_": the part before it is the store ID
                                    ' and the part after it is the reserve ID.
                                    O = SAFServer.InitObject(
                                        "SELECT DR.SerialNo, A.Code AS ArticleCode, B.Code AS StoreCode FROM DRStockReserve DR, GRArticle A, DRStore B WHERE DR.ID = " & Mid(s0, InStr(s0, "_") + 1) & " AND B.ID = " & Left(s0, InStr(s0, "_") - 1) & " AND DR.IDGRArticle = A.ID", "", "", "", SAFRecordSetType.safForwardOnly)

                                    With O
                                        If lotMessagesCanceled = False Then
                                            If Not .EOF Then
                                                If Doc.MsgBox(SStr(str_NoReserveForLot, .Field("ArticleCode"), .Field("SerialNo"), .Field("StoreCode"), DeltaStockReserveList(s0), 0), MsgBoxStyle.OkCancel, "", Nothing) = MsgBoxResult.Cancel Then
                                                    lotMessagesCanceled = True
                                                End If
                                            Else
                                                ' When no lot row exists and the reserve part of the
                                                ' key is "0", the negative-lot message is shown
                                                ' instead. Other unmatched keys fail silently.
                                                If Mid(s0, InStr(s0, "_") + 1) = "0" Then
                                                    If Doc.MsgBox(SStr(str_NegativeLot), MsgBoxStyle.OkCancel, "", Nothing) = MsgBoxResult.Cancel Then
                                                        lotMessagesCanceled = True
                                                    End If
                                                End If
                                            End If

                                        End If
                                    End With
                                    bResult = False
                                End If
                            Next
                        End If
                    End If

                    DeltaStockReserveList.Clear()
                    Doc.StatusMsg("")

                End If
NoResInVirEntry:
            End If

        End If

        ' FromEEKStartDate is set to True before the currency check and is not changed afterwards,
        ' so this check depends only on _findStockRes.
        If FromEEKStartDate AndAlso _findStockRes Then

            ' Cancelling the lot messages does not silence the quantity messages, because the flag
            ' is reset here.
            lotMessagesCanceled = False

            Doc.StatusMsg(SStr(str_QuantityOnHand))

            If _checkStockReserve OrElse _checkProductionReserve Then
                ' Pre-reserved documents are not checked for quantity on hand. s1 collects the
                ' article IDs used for the inventory report.
                If DocData.Field("DealState") <> "P" Then

                    s1 = ""

                    DeltaStockReserveList = New Dictionary(Of String, Decimal)
                    ' Saved rows are read from the database, excluding services ('S') and any
                    ' article type whose check is off: 'P' for production, 'G' for stock. With
                    ' pre-reservations, only incoming rows with a receiver store and outgoing rows
                    ' with a sender store are read, and the store on the other side is passed as
                    ' 0.
                    If _createPreReservation Then
                        O = SAFServer.InitObject(
                            "SELECT IDGRArticle, BaseQuantity, IDReceiverStore, IDSenderStore FROM DDStoreDRow WHERE ArticleType Not In ('S'" & If(_checkProductionReserve, "", ", 'P'") & If(_checkStockReserve, "", ", 'G'") & ") AND ((BaseQuantity > 0 AND IDReceiverStore Is Not Null) OR (BaseQuantity < 0 AND IDSenderStore Is Not Null)) AND IDDoc = " & _headerOB.Field("ID"), "", "", "", SAFRecordSetType.safForwardOnly)
                    Else
                        O = SAFServer.InitObject(
                            "SELECT IDGRArticle, BaseQuantity, IDReceiverStore, IDSenderStore FROM DDStoreDRow WHERE ArticleType Not In ('S'" & If(_checkProductionReserve, "", ", 'P'") & If(_checkStockReserve, "", ", 'G'") & ")  AND IDDoc = " & _headerOB.Field("ID"), "", "", "", SAFRecordSetType.safForwardOnly)
                    End If

                    With O
                        Do While Not .EOF
                            FillDeltaStockReserve(DeltaStockReserveList, CInt(.Field("IDGRArticle")), CInt(.Field("IDReceiverStore")), CInt(.Field("IDSenderStore")), CDec(.Field("BaseQuantity")), s1, True)
                            .NextRec()
                        Loop
                    End With

                    ' Applies the same type filter and store rules to the edited rows, skipping
                    ' deleted ones. The empty branches let checked types fall through to the
                    ' FillDeltaStockReserve calls.
                    With _rowOB
                        .FirstRec()
                        Do While Not .EOF
                            If Not .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrDeleted) Then

                                If _checkProductionReserve AndAlso .Field("ArticleType") = "P" Then

                                ElseIf _checkStockReserve AndAlso .Field("ArticleType") = "G" Then

                                Else
                                    ' Unchecked types skip their own quantity but still go to
                                    ' ContinueLoop, so their component rows are still examined.
                                    GoTo ContinueLoop
                                End If

                                If _createPreReservation Then
                                    If .Field("BaseQuantity") > 0 AndAlso CInt(.Field("IDReceiverStore")) <> 0 Then
                                        FillDeltaStockReserve(DeltaStockReserveList, CInt(.Field("IDGRArticle")), CInt(.Field("IDReceiverStore")), 0, CDec(.Field("BaseQuantity")), s1, .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrDeleted))
                                    ElseIf .Field("BaseQuantity") < 0 AndAlso CInt(.Field("IDSenderStore")) <> 0 Then
                                        FillDeltaStockReserve(DeltaStockReserveList, CInt(.Field("IDGRArticle")), 0, CInt(.Field("IDSenderStore")), CDec(.Field("BaseQuantity")), s1, .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrDeleted))
                                    End If
                                Else
                                    FillDeltaStockReserve(DeltaStockReserveList, CInt(.Field("IDGRArticle")), CInt(.Field("IDReceiverStore")), CInt(.Field("IDSenderStore")), CDec(.Field("BaseQuantity")), s1, .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrDeleted))
                                End If

ContinueLoop:
                                ' A row with a non-empty component type field keeps its components
                                ' in the "Next" cache. An empty cache is freed, and otherwise each
                                ' live component goes through the same filter and store rules as
                                ' its parent row.
                                If Len(.Field(_compTypeName)) > 0 Then
                                    If Doc.CachedRows(_rowName, "Next").Count = 0 Then
                                        Doc.FreeCachedRows(_rowName, "Next")

                                    Else

                                        With Doc.CachedRows(_rowName, "Next")
                                            .FirstRec()
                                            Do While Not .EOF
                                                If Not .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrDeleted) Then

                                                    If _checkProductionReserve AndAlso .Field("ArticleType") = "P" Then

                                                    ElseIf _checkStockReserve AndAlso .Field("ArticleType") = "G" Then

                                                    Else
                                                        GoTo NextOf2
                                                    End If
                                                    If _createPreReservation Then
                                                        If .Field("BaseQuantity") > 0 AndAlso CInt(.Field("IDReceiverStore")) <> 0 Then
                                                            FillDeltaStockReserve(DeltaStockReserveList, CInt(.Field("IDGRArticle")), CInt(.Field("IDReceiverStore")), 0, CDec(.Field("BaseQuantity")), s1, .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrDeleted))
                                                        ElseIf .Field("BaseQuantity") < 0 AndAlso CInt(.Field("IDSenderStore")) <> 0 Then
                                                            FillDeltaStockReserve(DeltaStockReserveList, CInt(.Field("IDGRArticle")), 0, CInt(.Field("IDSenderStore")), CDec(.Field("BaseQuantity")), s1, .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrDeleted))
                                                        End If
                                                    Else
                                                        FillDeltaStockReserve(DeltaStockReserveList, CInt(.Field("IDGRArticle")), CInt(.Field("IDReceiverStore")), CInt(.Field("IDSenderStore")), CDec(.Field("BaseQuantity")), s1, .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrDeleted))
                                                    End If

                                                End If
NextOf2:
                                                .NextRec()
                                            Loop
                                        End With
                                    End If

                                End If

                            End If
                            .NextRec()
                        Loop
                    End With

                    ' With nothing to check, the report is skipped. EndStockResCheck still runs
                    ' the cleanup.
                    If DeltaStockReserveList.Count = 0 Then
                        GoTo EndStockResCheck
                    End If

                    oP = SAFServer.newISAFParams

                    ' Creates a temporary DPInventoryB record restricted to the collected
                    ' articles, then runs MakeReport on it. The report fills DPInventoryBRow,
                    ' which is read below, and the record is deleted at EndStockResCheck.
                    oRs = SAFServer.InitObject("DPInventoryB", "", "", "", 4)

                    With oRs
                        .AddNew()
                        .Field("Documents") = True
                        .Field("ReservedD") = True
                        .Field("PreReservedD") = CBool(Doc.Values("CountPreReservations"))
                        ' s1 ends with a separator, which Left drops. This line is reached only
                        ' when the dictionary is non-empty.
                        .Field("GRArticleIDs") = Left(s1, Len(s1) - 1)
                        .Update()
                        IDDPInventoryB = .Field("ID")

                        SAFServFunctions.ParamsValue(oP, "ID", "1") = IDDPInventoryB
                        .Execute("MakeReport", oP, 0)

                    End With

                    ' Available quantity per article and store is TotalQuantity, plus
                    ' PreReservedQuantity when the document's CountPreReservations value is set.
                    ' The inner joins drop report rows without a matching article or store.
                    oRs = SAFServer.InitObject(
                        "SELECT A.Code AS ArticleCode, D.Code AS StoreCode, R.IDGRArticle, R.IDDRStore, (R.TotalQuantity " & If(Doc.Values("CountPreReservations"), "+ R.PreReservedQuantity) AS Q, ", ") AS Q, ") & "B.BQuantity FROM DPInventoryBRow R INNER JOIN GRArticle A ON R.IDGRArticle = A.ID INNER JOIN DRStore D ON R.IDDRStore = D.ID LEFT JOIN DCurBalanceStore B ON (R.IDGRArticle = B.IDGRArticle AND R.IDDRStore = B.IDDRStore) WHERE R.IDDPInventoryB = " & IDDPInventoryB, "", "", "", SAFRecordSetType.safForwardOnly)

                    With oRs
                        Do While Not .EOF

                            StoreCode = .Field("IDDRStore")
                            ArticleCode = .Field("IDGRArticle")

                            ' The key is store ID & "_" & article ID, matching the keys built by
                            ' FillDeltaStockReserve in this check.
                            StockResKey = StoreCode & "_" & ArticleCode

                            If DeltaStockReserveList.ContainsKey(StockResKey) Then
                                ' Only positive requests can be short. Keys with zero or negative
                                ' quantities are just removed.
                                If DeltaStockReserveList(StockResKey) > 0 Then
                                    If SAFServFunctions.Round(DeltaStockReserveList(StockResKey), 10) > SAFServFunctions.Round(.Field("Q"), 10) Then
                                        ' The table is sized on the first shortage from the
                                        ' dictionary's count at that time, which gives Count + 1
                                        ' rows. That is enough, because each key adds at most one
                                        ' row.
                                        If i = 0 Then ReDim StockRes(DeltaStockReserveList.Count, 6)
                                        StockRes(i, 0) = ArticleCode
                                        StockRes(i, 1) = StoreCode
                                        StockRes(i, 2) = .Field("ArticleCode")
                                        StockRes(i, 3) = .Field("StoreCode")
                                        StockRes(i, 4) = CStr(DeltaStockReserveList(StockResKey))
                                        StockRes(i, 5) = .Field("Q")
                                        StockRes(i, 6) = "0"
                                        i = i + 1
                                        bResult = False
                                    End If
                                End If

                                DeltaStockReserveList.Remove(StockResKey)

                            End If

                            .NextRec()

                        Loop
                    End With

                    If DeltaStockReserveList.Count > 0 Then
                        For Each s0 In DeltaStockReserveList.Keys
                            If SAFServFunctions.Round(DeltaStockReserveList(s0), 10) > 0 Then
                                oRs1 = SAFServer.InitObject("SELECT A.Code AS ArticleCode, B.Code AS StoreCode FROM GRArticle A, DRStore B WHERE A.ID = " & Mid(s0, InStr(s0, "_") + 1) & " AND B.ID = " & Left(s0, InStr(s0, "_") - 1), "", "", "", 3)

                                ' The same sizing applies when the first shortage is an article
                                ' with no report row. Its available quantity is recorded as "0".
                                If i = 0 Then ReDim StockRes(DeltaStockReserveList.Count, 6)
                                StockRes(i, 0) = Mid(s0, InStr(s0, "_") + 1)
                                StockRes(i, 1) = Left(s0, InStr(s0, "_") - 1)
                                StockRes(i, 2) = oRs1.Field("ArticleCode")
                                StockRes(i, 3) = oRs1.Field("StoreCode")
                                StockRes(i, 4) = CStr(DeltaStockReserveList(s0))
                                StockRes(i, 5) = "0"
                                StockRes(i, 6) = "0"
                                i = i + 1
                                bResult = False
                            End If
                        Next
                    End If

                    ' With shortages found, each row whose article and store match a shortage is
                    ' unhidden, and that shortage's message is shown once.
                    If i > 0 Then
NextBalance:
                        With _rowOB
                            .FirstRec()
                            Do While Not .EOF

                                ' The first pass looks only at live rows. The second pass, entered
                                ' with bInconsistentReserve set, also includes deleted rows, so
                                ' shortages that come from deleted lines still get a row-level
                                ' message.
                                If Not .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrDeleted) OrElse bInconsistentReserve Then

                                    If Len(.Field(_compTypeName)) > 0 Then

                                        ArticleCode = .Field("GRArticle.Code")

                                        With Doc.CachedRows(_rowName, "Next")
                                            .FirstRec()

                                            If .EOF Then
                                                Doc.FreeCachedRows(_rowName, "Next")
                                            Else
                                                Do While Not .EOF
                                                    If Not .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrDeleted) OrElse bInconsistentReserve Then
                                                        ResArticle = .Field("IDGRArticle")
                                                        ' The store compared is the sender store for
                                                        ' positive quantities and the receiver store
                                                        ' otherwise. It must equal column 1 of the shortage
                                                        ' table.
                                                        StoreCode = If(CDec(.Field("BaseQuantity")) > 0, .Field("IDSenderStore"), .Field("IDReceiverStore"))

                                                        For j = 0 To UBound(StockRes, 1)
                                                            If StockRes(j, 0) = ResArticle AndAlso StockRes(j, 1) = StoreCode Then

                                                                ' Makes the short component row visible, so the user
                                                                ' can find the line the message refers to.
                                                                .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrHidden) = False

                                                                ' Column 6 makes sure each shortage is shown only
                                                                ' once across both passes. Cancel suppresses the
                                                                ' remaining row messages.
                                                                If Not lotMessagesCanceled AndAlso StockRes(j, 6) = "0" Then
                                                                    StockRes(j, 6) = "1"
                                                                    If Doc.MsgBox(SStr(str_NoQuantityOnHandLot, ArticleCode, StockRes(j, 2), StockRes(j, 3), StockRes(j, 4), StockRes(j, 5)), MsgBoxStyle.OkCancel, "", Nothing) = MsgBoxResult.Cancel Then
                                                                        lotMessagesCanceled = True
                                                                    End If
                                                                End If

                                                                Exit For

                                                            End If
                                                        Next

                                                    End If
                                                    .NextRec()
                                                Loop
                                            End If

                                        End With


                                    Else

                                        ResArticle = .Field("IDGRArticle")
                                        StoreCode = If(CDec(.Field("BaseQuantity")) > 0, .Field("IDSenderStore"), .Field("IDReceiverStore"))

                                        For j = 0 To UBound(StockRes, 1)
                                            If StockRes(j, 0) = ResArticle AndAlso StockRes(j, 1) = StoreCode Then

                                                .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrHidden) = False

                                                If Not lotMessagesCanceled AndAlso StockRes(j, 6) = "0" Then
                                                    StockRes(j, 6) = "1"
                                                    If Doc.MsgBox(SStr(str_NoQuantityOnHand, StockRes(j, 3), StockRes(j, 2), StockRes(j, 4), StockRes(j, 5)), MsgBoxStyle.OkCancel, "", Nothing) = MsgBoxResult.Cancel Then
                                                        lotMessagesCanceled = True
                                                    End If
                                                End If

                                                Exit For

                                            End If
                                        Next

                                    End If

                                End If

                                .NextRec()
                            Loop
                        End With

                        ' Runs the row walk a second time, including deleted rows, at most once
                        ' and only if the user has not cancelled.
                        If Not lotMessagesCanceled AndAlso Not bInconsistentReserve Then
                            bInconsistentReserve = True
                            GoTo NextBalance
                        End If

                        ' Shortages that matched no row in the document are listed one by one;
                        ' Cancel stops the list. lotMessagesCanceled is set first, which also skips the
                        ' booked-stock check below.
                        If Not lotMessagesCanceled Then
                            lotMessagesCanceled = True
                            ' Unfilled table rows hold Nothing in column 6 and are skipped. Exit
                            ' For on Cancel ends the list.
                            For j = 0 To UBound(StockRes, 1) : If StockRes(j, 6) = "0" Then
                                    If Doc.MsgBox(SStr(str_NoQuantityOnHand, StockRes(j, 3), StockRes(j, 2), StockRes(j, 4), StockRes(j, 5)), MsgBoxStyle.OkCancel, "", Nothing) = MsgBoxResult.Cancel Then
                                        Exit For
                                    End If
                                End If : Next
                        End If

                    End If

EndStockResCheck:

                    ' Cleanup runs whether the check found shortages or jumped here with nothing
                    ' to check. It deletes the temporary report record by ID.
                    DeltaStockReserveList.Clear()

                    On Error GoTo EvError

                    _SAFConnect.ExecuteSQL("DELETE FROM DPInventoryB WHERE ID = " & IDDPInventoryB, 4)


                End If
            End If

        End If

        ' The booked-balance check runs only if everything so far passed, the stock check is on,
        ' the user did not cancel, and the document is not pre-reserved.
        If bResult AndAlso _checkStockReserve AndAlso Not lotMessagesCanceled AndAlso DocData.Field("DealState") <> "P" Then

            Doc.StatusMsg(SStr(str_QuantityOnHand))

            With _rowOB
                .FirstRec()

                Do While Not .EOF
                    If Not .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrDeleted) Then

                        If .Field("ArticleType") <> "S" Then
                            ' Only outgoing quantities from a sender store are checked, and only
                            ' when the row carries an @OrigQ value.
                            If .Field("BaseQuantity") > 0 AndAlso CInt(.Field("IDSenderStore")) <> 0 AndAlso .Field("@OrigQ") IsNot Nothing Then

                                FillStockRes(_rowOB, CInt(.Field("IDSenderStore")), False)

                                ' FillBookedBalance is called only when @BQuantity is still unset,
                                ' so a value already on the row is reused.
                                If .Field("@BQuantity") Is Nothing Then FillBookedBalance(_rowOB)

                                ' Available quantity is @StockRes + @OrigQ - @BQuantity. For
                                ' example, 5 + 3 - 2 gives 6, so a BaseQuantity of 7 is short.
                                If .Field("BaseQuantity") > .Field("@StockRes") + .Field("@OrigQ") - .Field("@BQuantity") Then

                                    ' When bookings are in use, booked-quantity checking is on,
                                    ' pre-reservations are off, and the user may not sell booked
                                    ' quantity, an OK-only message is shown and the save fails.
                                    If _useBookings AndAlso _findBookedQuantity AndAlso Not _createPreReservation AndAlso CInt(_SAFConnect.GetUserOption(_SAFConnect.UserID, "SDConsignmD", "AllowBookedQuantitySale", 0, False)) = 0 Then
                                        Doc.MsgBox(SStr(str_StockResNotValidBooking, .Field("SenderStore.Code"), .Field("GRArticle.Code"), CRound(.Field("@StockRes") + .Field("@OrigQ") - .Field("@BQuantity"), GetUnitPriceAccuracy()), .Field("GRUnit.Code")), MsgBoxStyle.OkOnly, "", Nothing)
                                        bResult = False
                                    ElseIf _createPreReservation AndAlso CInt(_SAFConnect.GetUserOption(_SAFConnect.UserID, _docType, "AllowPreResTermination", 0, False)) Then

                                        If Doc.MsgBox(SStr(str_NoQuantityOnHand, .Field("SenderStore.Code"), .Field("GRArticle.Code"), CRound(.Field("BaseQuantity"), GetUnitPriceAccuracy()), CRound(.Field("@StockRes") + .Field("@OrigQ") - .Field("@BQuantity"), GetUnitPriceAccuracy()), .Field("GRUnit.Code")), MsgBoxStyle.OkCancel, "", Nothing) = MsgBoxResult.Cancel Then
                                            bResult = False
                                        End If

                                    End If

                                End If

                            End If

                        End If

                        If Len(.Field(_compTypeName)) > 0 Then

                            If Doc.CachedRows(_rowName, "Next").Count = 0 Then
                                Doc.FreeCachedRows(_rowName, "Next")

                            Else

                                With Doc.CachedRows(_rowName, "Next")
                                    .FirstRec()
                                    Do While Not .EOF

                                        ' A deleted component is not checked.
                                        If .Field("ArticleType") <> "S" AndAlso Not .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrDeleted) Then
                                            If .Field("BaseQuantity") > 0 AndAlso CInt(.Field("IDSenderStore")) <> 0 AndAlso .Field("@OrigQ") IsNot Nothing Then

                                                ' Components go through the same booked-balance
                                                ' test, with the "Next" cache passed so that their
                                                ' own @ fields are filled.
                                                FillStockRes(Doc.CachedRows(_rowName, "Next"), CInt(.Field("IDSenderStore")), False)

                                                If .Field("@BQuantity") Is Nothing Then FillBookedBalance(Doc.CachedRows(_rowName, "Next"))

                                                If .Field("BaseQuantity") > .Field("@StockRes") + .Field("@OrigQ") - .Field("@BQuantity") Then
                                                    If _useBookings AndAlso _findBookedQuantity AndAlso Not _createPreReservation AndAlso CInt(_SAFConnect.GetUserOption(_SAFConnect.UserID, "SDConsignmD", "AllowBookedQuantitySale", 0, False)) = 0 Then
                                                        Doc.MsgBox(SStr(str_StockResNotValidBooking, .Field("SenderStore.Code"), .Field("GRArticle.Code"), CRound(.Field("@StockRes") + .Field("@OrigQ") - .Field("@BQuantity"), GetUnitPriceAccuracy()), .Field("GRUnit.Code")), MsgBoxStyle.OkOnly, "", Nothing)
                                                        bResult = False
                                                    ElseIf _createPreReservation AndAlso CInt(_SAFConnect.GetUserOption(_SAFConnect.UserID, _docType, "AllowPreResTermination", 0, False)) Then

                                                        If Doc.MsgBox(SStr(str_NoQuantityOnHand, .Field("SenderStore.Code"), .Field("GRArticle.Code"), CRound(.Field("BaseQuantity"), GetUnitPriceAccuracy()), CRound(.Field("@StockRes") + .Field("@OrigQ") - .Field("@BQuantity"), GetUnitPriceAccuracy()), .Field("GRUnit.Code")), MsgBoxStyle.OkCancel, "", Nothing) = MsgBoxResult.Cancel Then
                                                            bResult = False
                                                        End If
                                                    End If
                                                End If

                                            End If

                                        End If

                                        .NextRec()
                                    Loop
                                End With

                            End If
                        End If
                    End If
                    .NextRec()
                Loop

            End With

        End If

        Doc.StatusMsg("")

        ' The company message applies only when it starts with "@$". Otherwise the partner message
        ' is used.
        If _checkCompanyMessage Then
            msg = Trim(DocData.Field("GRCompany.Message"))
            If Left(msg, 2) <> "@$" Then
                msg = Trim(DocData.Field("Partner.Message"))
            End If
            ' An "@$" message is shown for every type except SDSupply and SDOrder, while "@$$" is
            ' shown for all types. The prefix is cut off, so "@$$Stop" displays as "Stop".
            If (_docType <> "SDSupply" AndAlso _docType <> "SDOrder" AndAlso Left(msg, 2) = "@$") OrElse
               Left(msg, 3) = "@$$" Then
                If Left(msg, 3) = "@$$" AndAlso Len(msg) > 3 Then
                    msg = Mid(msg, 4)
                ElseIf Len(msg) > 2 Then
                    msg = Mid(msg, 3)
                End If
                Doc.MsgBox(msg, vbInformation, "", Nothing)
                ' Showing the message always blocks the save.
                bResult = False
            End If
        End If

        ' On the normal path the error state is cleared before falling into EvError, so Err.Number
        ' is non-zero only when a runtime error jumped here.
        Err.Clear()
EvError:
        ' A runtime error anywhere after On Error GoTo EvError makes the result False.
        If Err.Number <> 0 Then bResult = False

        FuncOut("Doc_Valid")

        Return bResult

' Reached only through the GoTo for table types that are not documents.
NoCheck:
        Return True
    End Function

#End Region

End Class
