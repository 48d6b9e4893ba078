' Validation handlers on the DocFunc document class respond when a register, bar code, article
' category or article type changes on the current row held in _rowOB. Each handler wraps its work
' in FuncIn and FuncOut. On any runtime error it jumps to its exception label, so FuncOut still
' runs, and it returns True either way. The handlers do not repaint anything; they set the shared
' _needRowRequery, _needRefreshRow or _needRefreshBrowser flags. Option Compare Text makes every
' string = and Select Case test here case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class DocFunc

    ''' <summary>
    ''' Copies the register ID from the edited header cell onto every row of _rowOB, after either
    ''' applying the AskRegister user option or asking the user.
    ''' </summary>
    Public Function VRegisters() As Boolean


        FuncIn("VRegisters")
        On Error GoTo exception

        Dim idReg As Integer
        Dim fieldName As String
        Dim doUpdate As Boolean

        ' An expression starting with "GRArticle." maps to "GRArticle". Anything else keeps its
        ' first 11 characters. The header field read below is "ID" plus that name.
        If Left(Doc.Cell.Expr, 10) = "GRArticle." Then
            fieldName = "GRArticle"
        Else
            fieldName = Left(Doc.Cell.Expr, 11)
        End If

        With _rowOB
            If .Count > 0 Then
                ' "AlwaysYes" and "AlwaysNo" skip the prompt. Any other value, including an empty
                ' one, asks. The question offers deletion when the header ID is 0 and copying
                ' otherwise.
                Select Case Trim(CStr(_SAFConnect.GetUserOption(_userID, _docType, "AskRegister", "", False)))
                    Case "AlwaysYes"
                        doUpdate = True
                    Case "AlwaysNo"
                        doUpdate = False
                    Case Else
                        doUpdate = (Doc.MsgBox(SStr(If(CInt(DocData.Field("ID" & fieldName)) = 0, _
                             safStrings.str_DoYouWantToDeleteMemoData, safStrings.str_DoYouWantToCopyMemoData), SStr(safStrings.str_Registers)), _
                                SAFMsgBoxStyle.vbYesNo, "", Nothing) = SAFMsgBoxResult.vbYes)
                End Select

                If doUpdate Then
                    idReg = DocData.Field("ID" & fieldName)
                    ' Maps the header name to the row field. A GA or GB prefix becomes the
                    ' matching row register name plus the prefix's last character. Anything else,
                    ' GRArticle included, becomes _articleIDName.
                    If Left(fieldName, 2) = "GA" Then
                        fieldName = _GARegIDName & Right(fieldName, 1)
                    ElseIf Left(fieldName, 2) = "GB" Then
                        fieldName = _GBRegIDName & Right(fieldName, 1)
                    Else
                        fieldName = _articleIDName
                    End If
                    .FirstRec()
                    Do While Not .EOF
                        ' Component rows of type C, D, A, R or P also push the ID into the cached
                        ' "Next" rows of _rowName, requerying each row. An empty cache is freed
                        ' instead of being walked.
                        Select Case CStr(.Field(_compTypeName))
                            Case "C", "D", "A", "R", "P"
                                Dim ob As ISAFObject
                                With Doc
                                    ob = .CachedRows(_rowName, "Next")
                                    With ob
                                        .FirstRec()
                                        If .EOF Then
                                            Doc.FreeCachedRows(_rowName, "Next")
                                        Else
                                            Do While Not .EOF
                                                .Field(fieldName) = idReg
                                                .Requery(True, False, False)
                                                .NextRec()
                                            Loop
                                        End If
                                    End With
                                End With
                                ob = Nothing
                        End Select
                        .Field(fieldName) = idReg
                        ' In CDReceipts, sender and receiver registers stay paired. Writing a
                        ' field whose name contains "Sender" also writes the same name with
                        ' "Receiver", and the reverse.
                        If _docType = "CDReceipts" Then
                            If InStr(fieldName, "Sender", vbTextCompare) > 0 Then
                                .Field(Replace(fieldName, "Sender", "Receiver", 1, -1, vbTextCompare)) = idReg
                            ElseIf InStr(fieldName, "Receiver", vbTextCompare) > 0 Then
                                .Field(Replace(fieldName, "Receiver", "Sender", 1, -1, vbTextCompare)) = idReg
                            End If
                        End If


                        .NextRec()
                    Loop
                    _needRowRequery = True
                    _needRefreshBrowser = True

                End If
            End If

        End With

' Reached both after normal completion and after any error, so failures are never reported to the
' caller.
exception:
        FuncOut("VRegisters")
        VRegisters = True
    End Function
    ''' <summary>
    ''' Pushes the register ID of the edited cell on the current component row down to its cached
    ''' next-level rows. Zero IDs and other row types are skipped, and no refresh flag is set.
    ''' </summary>
    Public Function VRowRegisters() As Boolean
        FuncIn("VRowRegisters")
        On Error GoTo exception

        Dim idReg As Integer
        Dim fieldName As String

        ' The same field name is used on the current row and on the cached rows, so both must
        ' expose it.
        fieldName = Doc.Cell.xExpr
        With _rowOB
            Select Case CStr(.Field(_compTypeName))
                Case "C", "D", "A", "R", "P"

                    If CInt(.Field(fieldName)) <> 0 Then
                        idReg = .Field(fieldName)
                        Dim ob As ISAFObject
                        With Doc
                            ob = .CachedRows(_rowName, "Next")
                            With ob
                                .FirstRec()
                                If .EOF Then
                                    Doc.FreeCachedRows(_rowName, "Next")
                                Else
                                    Do While Not .EOF
                                        .Field(fieldName) = idReg
                                        .Requery(True, False, False)
                                        .NextRec()
                                    Loop
                                End If
                            End With
                        End With
                        ob = Nothing
                    End If
            End Select
        End With
exception:
        FuncOut("VRowRegisters")
        VRowRegisters = True
    End Function
    Public Function VBarCode() As Boolean
        FuncIn("VBarCode")
        On Error GoTo exception

        With _rowOB
            ' The requery loads the joined GRBarCode fields read below, after which the article ID
            ' and, when one is set, the unit are taken from them.
            If CInt(.Field("IDGRBarCode")) <> 0 Then
                .Requery(True, False, False)
                .Field(_articleIDName) = .Field("GRBarCode.IDGRArticle")
                If CInt(.Field("GRBarCode.IDGRUnit")) <> 0 Then
                    .Field("IDGRUnit") = .Field("GRBarCode.IDGRUnit")
                    _noUnitReplace = True
                End If
                Dim barCode As String
                Dim Quantity As Decimal
                barCode = .Field("GRBarCode.Code")
                Quantity = .Field("GRBarCode.ContentQuantity")
                ' Only 13-character codes starting with "2" carry a number. Prefixes 23, 24 and 25
                ' read the four characters from position 9, divided by 1000, 100 or 10. Prefix 27
                ' reads five characters from position 8, divided by 100. For example,
                ' "2312345012345" gives 1234/1000 = 1.234, multiplied by ContentQuantity. Other
                ' "2" prefixes leave ContentQuantity unchanged.
                If Len(barCode) = 13 AndAlso Left(barCode, 1) = "2" Then
                    Select Case Left(barCode, 2)
                        Case "23"
                            Quantity = Quantity * (CDec(Mid(barCode, 9, 4)) / 1000)
                        Case "24"
                            Quantity = Quantity * (CDec(Mid(barCode, 9, 4)) / 100)
                        Case "25"
                            Quantity = Quantity * (CDec(Mid(barCode, 9, 4)) / 10)
                        Case "27"
                            Quantity = Quantity * (CDec(Mid(barCode, 8, 5)) / 100)

                    End Select
                End If
                .Field("Quantity") = Quantity
                .Field("BaseQuantity") = Quantity
                .Field("@OrigQ") = 0
                .Field("@AltOrigQ") = 0
                ' _oldArticleID is set to the new ID just before VArticle, so both hold the same
                ' article when it runs. _noUnitReplace stays raised only for that call.
                _oldArticleID = .Field(_articleIDName)
                VArticle()
                _noUnitReplace = False
            End If
        End With

        ' These flags are set even when the bar code ID is 0.
        _needRowRequery = True
        _needRefreshRow = True
exception:
        FuncOut("VBarCode")
        VBarCode = True
    End Function
    ''' <summary>
    ''' Resolves typed or scanned code text instead of an ID. Codes that are not 13 characters
    ''' starting with "2" change nothing.
    ''' </summary>
    Public Function VAltBarCode() As Boolean
        FuncIn("VAltBarCode")
        On Error GoTo exception

        With _rowOB
            Dim AltBarCode As String
            Dim AltBarRow As ISAFObject
            Dim Quantity As Decimal

            AltBarCode = Trim(.Field("AltBarCode"))
            If AltBarCode <> "" Then
                If Len(AltBarCode) = 13 AndAlso Left(AltBarCode, 1) = "2" Then
                    Select Case Left(AltBarCode, 2)
                        Case "23"
                            Quantity = (CDec(Mid(AltBarCode, 9, 4)) / 1000)
                            ' The embedded number is zeroed before lookup, so "2312345012345" is
                            ' searched as "2312345000000". For prefix 27 the zeroing also covers
                            ' position 8 and the last character.
                            Mid(AltBarCode, 9, 5) = "00000"
                        Case "24"
                            Quantity = (CDec(Mid(AltBarCode, 9, 4)) / 100)
                            Mid(AltBarCode, 9, 5) = "00000"
                        Case "25"
                            Quantity = (CDec(Mid(AltBarCode, 9, 4)) / 10)
                            Mid(AltBarCode, 9, 5) = "00000"
                        Case "27"
                            Quantity = (CDec(Mid(AltBarCode, 8, 5)) / 100)
                            Mid(AltBarCode, 8, 6) = "000000"
                        Case Else
                            ' A code without a weight stands for one piece.
                            Quantity = 1
                    End Select
                    ' Single quotes are doubled so the code stays inside the N'...' literal.
                    AltBarRow = SAFServer.InitObject("SELECT ID, IDGRArticle, IDGRUnit, ContentQuantity FROM GRBarCode WHERE Code = N'" & Replace(AltBarCode, "'", "''") & "'", "", "", "", SAFRecordSetType.safSnapshot)
                    ' When no bar code matches, the quantity taken from the code, or 1, is still
                    ' written, but no article is set and VQuantity is skipped.
                    If Not AltBarRow.EOF Then
                        .Field(_articleIDName) = AltBarRow.Field("IDGRArticle")
                        If CInt(AltBarRow.Field("IDGRUnit")) <> 0 Then
                            .Field("IDGRUnit") = AltBarRow.Field("IDGRUnit")
                            _noUnitReplace = True
                        End If
                        .Field("IDGRBarCode") = AltBarRow.Field("ID")
                        ' A match scales the quantity by the stored content. For example, 1.234
                        ' with ContentQuantity 2 gives 2.468.
                        Quantity = Quantity * CDec(AltBarRow.Field("ContentQuantity"))
                        _oldArticleID = .Field(_articleIDName)
                        VArticle()
                        _noUnitReplace = False
                        _needRowRequery = True
                    End If
                    .Field("Quantity") = Quantity
                    .Field("BaseQuantity") = Quantity
                    .Field("@OrigQ") = 0
                    .Field("@AltOrigQ") = 0
                    ' The scanned quantity gives the base quantity, price and amount.
                    If Not AltBarRow.EOF Then VQuantity()
                    _needRefreshRow = True

                End If
            End If
        End With
exception:
        FuncOut("VAltBarCode")
        VAltBarCode = True
    End Function
    Public Function VArticleCat() As Boolean
        FuncIn("VArticleCat")
        On Error GoTo exception

        With _rowOB
            ' A nonzero category clears the article and every quantity, amount, price and discount
            ' before VArticle runs with article ID 0.
            If CInt(.Field("IDGRArticleCat")) <> 0 Then
                .Requery(True, False, False)
                .Field(_articleIDName) = 0
                .Field("Amount") = 0
                .Field(_grossAmountField) = 0
                .Field("Quantity") = 0
                .Field("BaseQuantity") = 0
                .Field("AltQuantity") = 0
                .Field("@OrigQ") = 0
                .Field("@AltOrigQ") = 0
                If _fillCost Then
                    .Field(_costFieldName) = 0
                    .Field(_costFieldName & "Ref") = 0
                End If
                If _useIntrastat Then
                    ' Amount was set to 0 just above, so StatAmount also becomes 0.
                    .Field("StatAmount") = .Field("Amount")
                End If
                .Field(_priceField) = 0
                .Field(_discountPercentField) = 0
                VArticle()

            End If
        End With

        _needRowRequery = True
        _needRefreshRow = True
exception:
        FuncOut("VArticleCat")
        VArticleCat = True
    End Function
    Public Function VArticleType() As Boolean
        FuncIn("VArticleType")
        On Error GoTo exception

        With _rowOB
            ' With FillBRAccount on, purchase order, invoice and GDDPurchase rows get an account.
            ' Article type "S" takes the article's expense account; every other type takes the
            ' user's default GoodsInTransit account.
            If CBool(_SAFConnect.GetUserOption(_userID, _docType, "FillBRAccount", 0, False)) Then
                Select Case _docType
                    Case "PDOrder", "PDInvoice", "GDDPurchase"
                        If CStr(.Field("ArticleType")) = "S" Then
                            .Field("IDBRAccount") = .Field("GRArticle.IDExpenseAccount")
                        Else
                            .Field("IDBRAccount") = _SAFConnect.GetUserOption(_userID, "Default_BRAccount", "GoodsInTransit", 0, False)
                        End If
                        _needRowRequery = True
                        _needRefreshRow = True
                End Select
            End If

            If _fillCost Then
                Dim cRate As Decimal
                ' Production articles in DDProduction are costed with GetProductionCost. The Ref
                ' value is cost / _refRate rounded to 2 decimals, for example 150 / 7.5 = 20. A
                ' zero rate gives 0 and avoids division by zero.
                If CStr(.Field("ArticleType")) = "P" AndAlso _docName = "DDProduction" Then
                    .Field(_costFieldName) = GetProductionCost(_rowOB, .Field(_storeIDName))
                    If _refRate = 0 Then
                        .Field(_costFieldName & "Ref") = 0
                    Else
                        .Field(_costFieldName & "Ref") = CRound(CDec(.Field(_costFieldName)) / _refRate, 2)
                    End If
                Else
                    ' Only rows with an empty CompletionType are costed. Movement documents other
                    ' than DDProduction cost from the sender store, and the rest from
                    ' _storeIDName. The Ref field receives whatever cRate holds after GetCost,
                    ' which is 0 unless GetCost sets it.
                    If CStr(.Field("CompletionType")) = "" Then
                        .Field(_costFieldName) = GetCost(_rowOB, .Field(If(_isDDMovement AndAlso _docName <> "DDProduction", "IDSenderStore", _storeIDName)), False, cRate)
                        .Field(_costFieldName & "Ref") = cRate
                    End If
                End If
                _needRefreshRow = True
            End If
        End With

exception:
        FuncOut("VArticleType")
        VArticleType = True
    End Function
End Class
