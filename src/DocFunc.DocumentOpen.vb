' Prepares a document's header and rows when a new document is added and when an existing one is
' loaded, and handles the document's attached file list and file removal. AddNewDocument either
' fills a blank header from user options or keeps a header carried from an existing document,
' resets numbering and dates, runs the header validation routines, and for a carried header calls
' WhenDocument to rebuild the totals. WhenDocument fills the calculated "@" header fields: from
' the rows for a carried document, from GDTax sums for a stored one, plus per-column row totals
' and stock-reserve serial data. The methods share state fields such as _addNew, _addNewByOld and
' _existRowTaxAmounts, so WhenDocument must run while _addNewByOld is still set. Option Compare
' Text makes string comparisons with =, <> and Select Case case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper

Partial Public Class DocFunc

    ''' <summary>
    ''' Starts a new document in DocData; errors jump to the end, and the function reports True on
    ''' every path.
    ''' </summary>
    Public Function AddNewDocument() As Boolean
        Const FuncName As String = "AddNewDocument"

        FuncIn(FuncName)

        On Error GoTo ErrorHandler

        Doc.StatusMsg("")

        Dim optName As String = Doc.Values("OptionName")

        ' An empty OptionName falls back to the document type, so user options are read under that
        ' key.
        If Len(optName) = 0 Then
            optName = _docType
        End If

        With DocData
            ' A zero IDGRDocType means a blank header that needs defaults; a non-zero one means
            ' the header was carried over from an existing document and is kept.
            If CInt(.Field("IDGRDocType")) = 0 Then
                .Field("DealState") = _SAFConnect.GetUserOption(_userID, optName, "DealState", "", False)
                ' The option keys include the trimmed deal state, e.g. DealState "2" reads
                ' "GRDocType2" and "GRDocSeries2", so each deal state can have its own defaults.
                .Field("IDGRDocType") = _SAFConnect.GetUserOption(_userID, optName, "GRDocType" + Trim(.Field("DealState")), 0, False)
                .Field("IDGRDocSeries") = _SAFConnect.GetUserOption(_userID, optName, "GRDocSeries" + Trim(.Field("DealState")), 0, False)
                FillDefaults(False)
                .Field("IsApproximated") = _SAFConnect.GetUserOption(_userID, optName, "IsApproximated", 0, False)

                If _useGrossAmounts Then .Field("Gross_Net") = _SAFConnect.GetUserOption(_userID, optName, "IsBruto", 0, False)

                ' A missing series only shows a status message; the document is still created.
                If CInt(.Field("IDGRDocSeries")) = 0 Then
                    Doc.StatusMsg(UIStrings.SStr(UIStrings.safStrings.str_MissingDocSeries))
                End If
                ' Cleared so that the next row-total pass probes the rows again for stored tax
                ' amounts.
                _existRowTaxAmounts = False
            Else
                ' if IDGRDocType have value
                _addNewByOld = True
            End If

            ' Numbering, state and dates are reset in both branches, so a carried document never
            ' keeps the source's number or date.
            .Field("DocNo") = 0                                '   Партиден номер на документа
            .Field("SourceDocNo") = ""                         '   Изходен номер на документа
            .Field("DocState") = ""                            '   Състояние на ДОК

            .Field("DocDate") = Today                          '   Дата на ДОК
            .Field("DealDate") = Today                         '   Дата на операция 
            .Field("IDEREmployee") = _SAFConnect.SAFUser.User("").Field("IDEREmployee")        '   Изготвил - свързване с EREMployee
            .Field("IDSAFUser") = _SAFConnect.UserID              '   Обновил - референция към SAFUser

            ' Matching is case-insensitive because of Option Compare Text.
            Select Case _docType
                Case "PDReceiptD"
                    .Field("IDPDInvoice") = 0                        '   Facture de recue
                    .Field("IDPDOrder") = 0                           '   Commande d'achat
                Case "SDConsignmD", "SDExpenseD"
                    .Field("IDSDInvoice") = 0                         '   Facture de vente
                    .Field("IDSDOrder") = 0                         '   Commande de vente
            End Select
        End With

        _needPriceRecompute = True

        ' Header and row references are shared with the other methods, which read them through
        ' these fields.
        _headerOB = DocData

        _rowOB = Doc(_rowName)

        _docRowOB = _rowOB

        VGRCompany()
        If _fillReferenceNo Then
            Dim BankAccOB As ISAFObject

            ' Only for non-outgoing documents is the partner's default bank account looked up; the
            ' header is requeried so linked fields follow the new IDPartnerBAcc.
            If _isOutGo = False Then
                BankAccOB = SAFServer.InitObject("SELECT ID, ReferenceNo FROM GRBankAccount WHERE IsDefault <> 0 AND IDGRCompany = " & CInt(DocData.Field("IDPartner")), "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSet)

                If BankAccOB.EOF = False Then
                    DocData.Field("IDPartnerBAcc") = BankAccOB.Field("ID")
                    DocData.Requery(True, False, False)
                End If
            End If

            VGRBankAccount()
        End If
        VTermPayment()
        VTermDelivery()

        ' WhenDocument branches on _addNewByOld and sets _addNew to False, so it must run here,
        ' before the flag is cleared and before _addNew is set.
        If _addNewByOld Then
            WhenDocument()
            FillCost()
            _needAdjustAmountsAll = True
        End If

        _addNew = True
' Reached after success and after an error alike, so _addNewByOld is always cleared; after an
' error _addNew stays as it was.
ErrorHandler:
        _addNewByOld = False

        FuncOut(FuncName)

        AddNewDocument = True
    End Function

    ''' <summary>
    ''' Fills the calculated header fields for the current document; always returns True, also after
    ''' an error.
    ''' </summary>
    Public Function WhenDocument() As Boolean
        Const FuncName As String = "WhenDocument"

        FuncIn(FuncName)

        On Error GoTo ErrorHandler

        ' Reset so a carried document's rows are probed again for stored tax amounts; it becomes
        ' True after the first full row pass.
        _rowTaxAmountsChecked = False

        _addNew = False

        ' These options can only switch the flags on; nothing here switches them off.
        If Doc.Values("UseSets") Then _useCompletionFill = True
        If Doc.Values("UseNextRows") Then _useNextRows = True

        With DocData

            Dim nameArr() As String
            ' RowTotals is a comma-separated list of row field names whose sums go into "@Total_"
            ' header fields.
            nameArr = Split(Doc.Values("RowTotals"), ",")

            Dim i As Integer
            Dim NetAmount As Decimal
            Dim GrossAmount As Decimal
            Dim TaxAmountSum As Decimal

            _headerOB = DocData
            _rowOB = Doc(_rowName)
            _docRowOB = _rowOB

            ' With no header record nothing is computed and the header is not refreshed.
            If Not .EOF Then

                If _addNewByOld Then
                    With _rowOB
                        .FirstRec()
                        While Not .EOF
                            ' Deleted rows stay in the collection until saved, so they are skipped
                            ' in every sum.
                            If CBool(.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) = False Then
                                NetAmount = NetAmount + CDec(.Field("Amount"))
                                GrossAmount = GrossAmount + CDec(.Field(_grossAmountField))
                                If _useRowTaxID Then
                                    If CInt(.Field("IDGRTax")) <> 0 Then
                                        If _existRowTaxAmounts Then
                                            TaxAmountSum = TaxAmountSum + CDec(.Field("TaxAmount"))
                                        Else
                                            ' The first row whose stored TaxAmount is non-zero
                                            ' replaces the percentage-based sum gathered so far,
                                            ' and stored amounts are added for all later rows.
                                            If _rowTaxAmountsChecked = False Then
                                                If CDec(.Field("TaxAmount")) <> 0 Then
                                                    TaxAmountSum = CDec(.Field("TaxAmount"))
                                                    _existRowTaxAmounts = True
                                                End If
                                            End If

                                            If _existRowTaxAmounts = False Then
                                                ' Without stored amounts, tax is derived from the
                                                ' rate, e.g. 20 percent of an Amount of 150 adds 30.
                                                TaxAmountSum = TaxAmountSum + CDec(.Field("GRTax.TaxPercent")) * CDec(.Field("Amount")) / 100
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            .NextRec()
                        End While
                        _rowTaxAmountsChecked = True
                    End With


                    With DocData
                        ' Gross_Net zero is net mode: a non-zero header TaxAmount takes priority
                        ' over the row sum.
                        If CInt(.Field("Gross_Net")) = 0 Then
                            If CDec(.Field("TaxAmount")) = 0 Then
                                .Field("@TaxAmount") = TaxAmountSum
                            Else
                                .Field("@TaxAmount") = .Field("TaxAmount")
                            End If

                            .Field("@NetAmount") = NetAmount
                            ' E.g. net 100, tax 20 and ApproxDifference 0.004 give 120.004,
                            ' rounded to 120.00.
                            .Field("TotalAmount") = CRound(NetAmount + CDec(.Field("@TaxAmount")) + CDec(.Field("ApproxDifference")), 2)
                        Else
                            .Field("@NetAmount") = NetAmount                                     ' Нетен сбор
                            ' In gross mode, tax is the gap between the sums, e.g. gross 120 and
                            ' net 100 give 20, and the total is the gross sum.
                            .Field("@TaxAmount") = GrossAmount - NetAmount                             ' Сума на данъчен процент
                            .Field("TotalAmount") = GrossAmount                         '   Обща стойност на EXP-купените стоки по документа, включващи всички приспадания, удръжки и т.н.
                        End If
                    End With
                Else
                    Dim GDTaxOB As ISAFObject
                    ' A stored document takes its tax from the summed GDTax records; the net is
                    ' then derived backwards from the saved totals for each of the three currency
                    ' columns.
                    GDTaxOB = SAFServer.InitObject("SELECT Sum(TaxAmount) AS Tax, Sum(TaxAmountBase) AS TaxBase, Sum(TaxAmountRef) AS TaxRef FROM GDTax WHERE IDGDocument = " & CInt(.Field("ID")), "", "", "", SAFTypeLibNET.SAFRecordSetType.safDetail)

                    .Field("@TaxAmount") = CRound(GDTaxOB.Field("Tax"), 2)
                    ' E.g. TotalAmount 120, ApproxDifference 0.5 and tax 20 give a net of 99.50.
                    .Field("@NetAmount") = CRound(CDec(.Field("TotalAmount")) - CDec(.Field("ApproxDifference")) - CDec(.Field("@TaxAmount")), 2)

                    .Field("@TaxAmountBase") = CRound(GDTaxOB.Field("TaxBase"), 2)
                    .Field("@NetAmountBase") = CRound(CDec(.Field("TotalAmountBase")) - CDec(.Field("ApproxDifferenceBase")) - CDec(.Field("@TaxAmountBase")), 2)

                    .Field("@TaxAmountRef") = CRound(GDTaxOB.Field("TaxRef"), 2)
                    .Field("@NetAmountRef") = CRound(CDec(.Field("TotalAmountRef")) - CDec(.Field("ApproxDifferenceRef")) - CDec(.Field("@TaxAmountRef")), 2)

                End If
                If UBound(nameArr) >= 0 Then
                    For i = 0 To UBound(nameArr)
                        nameArr(i) = Trim(nameArr(i))
                        ' Each total is zeroed before summing, so repeated calls do not
                        ' accumulate.
                        .Field("@Total_" + nameArr(i)) = 0
                    Next

                    With _rowOB
                        .FirstRec()

                        While Not .EOF
                            For i = 0 To UBound(nameArr)
                                ' Blank names left by extra commas, and deleted rows, are skipped
                                ' while summing.
                                If nameArr(i) <> "" AndAlso Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) Then
                                    DocData.Field("@Total_" + nameArr(i)) = CDec(DocData.Field("@Total_" + nameArr(i))) + CDec(.Field(nameArr(i)))
                                End If
                            Next
                            .NextRec()
                        End While
                    End With
                End If

                ' Serial data is shown only when a row has exactly one reserve link; _resOB is
                ' dropped so it is rebuilt later.
                If _useDRStockReserve Or _useDRStockReserveRel Then
                    _resOB = Nothing

                    Dim notEmpty As Boolean
                    Dim nextOB As ISAFObject

                    ' Checks whether any row of this document has exactly one DRStockReserveRel
                    ' link; the document ID goes into the SQL as an integer.
                    nextOB = SAFServer.InitObject("SELECT TOP 1 D.ID FROM " & _rowName & " D WHERE D.IDDoc = " & CInt(DocData.Field("ID")) & " AND 1 = (SELECT count(*) FROM DRStockReserveRel R WHERE R.IDDDStoreDRow = D.ID)", "", "", "", SAFTypeLibNET.SAFRecordSetType.safSavedCollection)

                    If Not nextOB.EOF Then
                        ' The second check also requires IDFirst, and only then are the cached
                        ' "Next" rows filled.
                        nextOB = SAFServer.InitObject("SELECT TOP 1 D.ID FROM " & _rowName & " D WHERE D.IDDoc = " & CInt(DocData.Field("ID")) & " AND D.IDFirst Is Not Null  AND 1 = (SELECT count(*) FROM DRStockReserveRel R WHERE R.IDDDStoreDRow = D.ID)", "", "", "", SAFTypeLibNET.SAFRecordSetType.safSavedCollection)

                        If Not nextOB.EOF Then
                            notEmpty = True
                        End If

                        With _rowOB
                            .FirstRec()

                            While Not .EOF
                                ' With reserve mode the serial number and name are copied;
                                ' otherwise only the reserve ID is copied.
                                If CDec(.Field("count(" & _DRStockResName & ".ID)")) = 1 Then
                                    If _useDRStockReserve Then
                                        .Field("@SerialNo") = .Field(_DRStockResName & ".SerialNo")
                                        .Field("@SerialName") = .Field(_DRStockResName & ".Name")
                                    Else
                                        .Field("@IDDRStockReserve") = .Field(_DRStockResName & ".IDDRStockReserve")
                                    End If
                                End If

                                If notEmpty Then
                                    Dim CachedRowsOB As ISAFObject

                                    ' The cached "Next" rows are filled inside the loop, once for
                                    ' each main row, and rewound each time.
                                    CachedRowsOB = Doc.CachedRows(_rowName, "Next")
                                    If (CachedRowsOB Is Nothing) = False Then
                                        With CachedRowsOB
                                            .FirstRec()

                                            While Not .EOF
                                                If CInt(.Field("count(DRStockReserveRel.ID)")) = 1 Then
                                                    .Field("@IDDRStockReserve") = .Field("DRStockReserveRel.IDDRStockReserve")
                                                    .Field("@SerialNo") = .Field("DRStockReserveRel.DRStockReserve.SerialNo")
                                                    .Field("@SerialName") = .Field("DRStockReserveRel.DRStockReserve.Name")
                                                End If

                                                .NextRec()
                                            End While

                                            .FirstRec()
                                        End With
                                    End If
                                End If

                                .NextRec()
                            End While

                            ' Rewound so later code starts at the first row.
                            .FirstRec()
                        End With


                    End If
                End If

                ' Refreshes the header with the "@" argument after the calculated fields change.
                Doc.RefreshHeader("@")
            End If
        End With
' Errors land here and the function still returns True.
ErrorHandler:
        FuncOut(FuncName)

        WhenDocument = True

    End Function

    ''' <summary>
    ''' Builds the document's attached-file list; NoData keeps the list from being set as the
    ''' document's file source.
    ''' </summary>
    Public Function Doc_QueryFiles(Optional ByVal p As ISAFParams = Nothing) As Boolean

        Const FuncName As String = "Doc_QueryFiles"
        Dim NoData As Boolean
        Dim sBuf() As Object = New Object() {}

        FuncIn(FuncName)

        On Error GoTo Err_Handler

        If Not p Is Nothing AndAlso p.Exists("NoData") Then NoData = ParamsValue(p, "NoData")
        If FillFileArray(sBuf, p) Then
            If Not NoData Then
                Doc.SetFileSource(sBuf)
            End If
        End If
        ' Stored even when FillFileArray returns False or NoData is set; an error skips this step.
        Doc.Values("SAFFileSources") = sBuf
Err_Handler:
        FuncOut(FuncName)

        Doc_QueryFiles = True

    End Function

    ''' <summary>
    ''' Checks a file deletion request and applies it to the header or a row; sets Cancel when it is
    ''' refused.
    ''' </summary>
    Public Function Doc_BeforeFileDelete(ByVal p As SAFParamsTypeLib.ISAFParams) As Boolean
        Const FuncName = "Doc_BeforeFileDelete"
        Dim Caption As String, SourceTable As String, SourceTableField As String, SourceTableLinkName As String
        Dim SourceTableID As Long
        Dim isDeletable As Boolean, Key As String

        FuncIn(FuncName)
        On Error GoTo Err_Handler

        Caption = ParamsValue(p, "Caption")
        SourceTable = ParamsValue(p, "SourceTable")
        SourceTableField = ParamsValue(p, "SourceTableField")
        SourceTableID = CInt(ParamsValue(p, "SourceTableID"))
        SourceTableLinkName = ParamsValue(p, "SourceTableLinkName")
        isDeletable = ParamsValue(p, "IsDeletable")
        Key = ParamsValue(p, "FileKey")

        ' A file that is not deletable or lacks a caption, table or field is refused with a
        ' message and Cancel.
        If Not isDeletable Or Caption = "" Or SourceTable = "" Or SourceTableField = "" Then
            Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_FileIsNotDeletable), SAFMsgBoxStyle.vbExclamation, "", Nothing)
            ParamsValue(p, "Cancel") = True
            GoTo Exit_Func
        End If

        If Caption <> "" AndAlso SourceTable <> "" AndAlso SourceTableField <> "" Then

            ' The file belongs to the header when the table matches the header's type and the ID
            ' matches.
            If SourceTable = DocData.SAFType AndAlso CInt(DocData.Field("id")) = SourceTableID Then
                Doc.DataChanged()
                ' When the header's own IDSAFFile link is removed, the joined file fields are
                ' blanked too, including an empty byte array for the data.
                If DocData.Fields.Exists("SAFFile") AndAlso SourceTableField = "IDSAFFile" Then
                    Doc("DocData").Field("SAFFile.Name") = ""
                    Doc("DocData").Field("SAFFile.Filename") = ""
                    Doc("DocData").Field("SAFFile.FilePath") = ""
                    Doc("DocData").Field("SAFFile.FileData") = New Byte() {}
                End If
                ' The link field is cleared by type: 0 for numeric fields, an empty string
                ' otherwise.
                If DocData.Fields(SourceTableField).FType = SAFDataType.safNumeric Then
                    Doc("DocData").Field(SourceTableField) = 0
                Else
                    Doc("DocData").Field(SourceTableField) = ""
                End If
                Doc.RefreshHeader("")


            Else
                Dim RowOB As ISAFObject
                ' The link name takes priority over the table name when locating the row
                ' collection.
                RowOB = Doc(IIf(SourceTableLinkName = "", SourceTable, SourceTableLinkName))
                If Not RowOB Is Nothing Then
                    Doc.DataChanged()
                    If SourceTableID <> 0 Then
                        RowOB.Find("id=" & SourceTableID, SAFFindDirectionEnum.safFindForward)
                    ElseIf Key <> "" Then
                        ' The key's first character is dropped to form the bookmark, e.g. "X123"
                        ' gives "123"; with neither ID nor key the current position is used.
                        RowOB.Bookmark = Mid(Key, 2)
                    End If
                    If Not RowOB.EOF Then
                        ' The row is only marked deleted, not removed, so the deletion follows the
                        ' document's save.
                        RowOB.Attributes(ISAFObjectAttributeEnum.safAttrDeleted) = True
                        Doc.RefreshBrowser(IIf(SourceTableLinkName = "", SourceTable, SourceTableLinkName))
                    End If
                Else
                    ' An unknown row collection cancels the deletion.
                    ParamsValue(p, "Cancel") = True
                End If
            End If
        End If

' A refused request also ends here and returns True.
Exit_Func:

        Doc_BeforeFileDelete = True
' After an error the True assignment is skipped, so the function returns False.
Err_Handler:
        FuncOut(FuncName)

    End Function

End Class
