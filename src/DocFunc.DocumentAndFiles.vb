Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.ServFunctions

Partial Public Class DocFunc

    ''' <summary>
    ''' Attaches a dropped file to the file list named by LinkName, which defaults to
    ''' GRCommentFiles. It then selects the new row in that list's browser and makes it the active
    ''' file. Returns True only when the list exists and the drop is accepted.
    ''' </summary>
    Public Function Doc_FileDropped(p As ISAFParams) As Boolean
        ' Stays empty when no Sender parameter is passed, so it matches neither "Header" nor
        ' "Grid" below. Option Compare Text makes all these string comparisons case-insensitive.
        Dim sender As String = ""
        ' The name chosen here decides how the drop is stored. For GRCommentFiles, every drop adds
        ' a new row and also calls AddNewFileRow. For any other list, a row is added only while
        ' the list is empty, so a later drop overwrites the file name, path and data of that
        ' list's current row. The same name is then passed to RefreshBrowser and UIObject to
        ' refresh that list's browser and move its current row to the bookmark of the row just
        ' written.
        Dim linkName As String = ""
        ' A runtime error skips the rest and continues at L2. The function then returns False
        ' unless it had already been set True.
        On Error GoTo L2

        '1
        FuncIn("Doc_FileDropped")
        '2
        If p.Exists("Sender") Then
            '3
            sender = SAFServFunctions.ParamsValue(p, "Sender")
            '4
        End If
        '5
        linkName = "GRCommentFiles"
        '6
        If p.Exists("LinkName") Then
            '7
            linkName = Convert.ToString(SAFServFunctions.ParamsValue(p, "LinkName"))
            '8
        End If
        '9
        If Doc(linkName) IsNot Nothing Then
            ' True when the document has no SAFFile field, the drop came from the header, or the
            ' document's own file name is empty.
            If Not DocData.Fields.Exists("SAFFile") OrElse sender = "Header" OrElse Convert.ToString(DocData.Field("SAFFile.Filename")) = "" Then
                ' Such a drop is ignored and the function returns False, unless it came from the
                ' grid or the document type is grcompany.
                If sender <> "Grid" AndAlso DocData.SAFType <> "grcompany" Then GoTo L2
            End If
            '10
            Doc.DataChanged()

            '11
            Dim fn As String = Convert.ToString(SAFServFunctions.ParamsValue(p, "FileName"))
            '12
            Dim fd As Byte() = CType(SAFServFunctions.ParamsValue(p, "FileData"), Byte())
            '13
            Dim fileRows As ISAFObject = Doc(linkName)
            '14
            If linkName = "GRCommentFiles" OrElse fileRows.Count = 0 Then
                '15
                fileRows.AddNew()
                '16
                If linkName = "GRCommentFiles" Then
                    '17
                    AddNewFileRow(linkName)
                    '18
                End If
                '19
            End If
            '20
            fileRows.Field("SAFFile.FileName") = CStr(Mid(fn, InStrRev(fn, "\") + 1))
            '21
            fileRows.Field("SAFFile.Name") = CStr(Mid(fn, InStrRev(fn, "\") + 1))
            '22
            fileRows.Field("SAFFile.FilePath") = CStr(fn)
            '23
            fileRows.Field("SAFFile.FileData") = fd
            '24
            fileRows.Update()
            '25
            Dim id As String = CStr(fileRows.Field("id"))
            '26
            Dim bm As Object = fileRows.Bookmark
            '27
            If id = "0" Or True Then
                '28
                id = "b" & CStr(fileRows.Bookmark)
                '29
            End If
            '30
            fileRows = Nothing
            '31
            Doc.RefreshBrowser(linkName)
            '32
            Doc_FileDropped = True
            '33
            Dim fileParams As ISAFParams = SAFServer.newISAFParams()
            '34
            SAFServFunctions.ParamsValue(fileParams, "Mode") = "Bookmark"
            '35
            SAFServFunctions.ParamsValue(fileParams, "Bookmark") = bm
            '36
            Doc.UIObject(linkName)("SetCurrentRow") = fileParams
            '37
            Doc.SetActiveFile(id)
            '38
            Doc_FileDropped = True
            '39
        End If
' Accepted, ignored and failed drops all reach here, so FuncOut always pairs with FuncIn.
L2:
        '40
        FuncOut("Doc_FileDropped")
    End Function
    '%UseForCaseAction(ClassCombo="GR-Doc")
    Public Function VFile() As Boolean
        '1
        FuncIn("VFile")
        '2
        VFile = True
        '3
        If Convert.ToString(Doc("GRCommentFiles").Field(Doc.Cell.Expr)) = "" Then
            '4
            '7
        End If
        '8
        FuncOut("VFile")
    End Function
    '%UseForCaseAction(ClassCombo="GR-Doc")
    Public Function WFile() As Boolean
        '1
        FuncIn("WFile")
        '2
        Doc.Cell.OldValue = Convert.ToString(Doc("GRCommentFiles").Field(Doc.Cell.Expr))
        '3
        WFile = True
        '4
        FuncOut("WFile")
    End Function
    '%UseForCaseAction(ClassCombo="GR-Doc")
    Public Function VDocument() As Boolean
        '1
        FuncIn("VDocument")
        ' A runtime error from here jumps to L3 and skips the remaining checks. VDocument keeps
        ' whatever value it had then, so it is still True if no check had failed yet.
        On Error GoTo L3
        ' Starts True. Each check below only leaves it or sets it False. The duplicate check runs
        ' only while it is still True.
        VDocument = True
        '2
        If _deleteEmptyRows Then
            '3
            With _rowOB
                '4
                .FirstRec()
                '5
                Do While Not .EOF
                    '6
                    If _useCompletionFill Then
                        '7
                        If Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) Then
                            '8
                            If CStr(.Field(_compTypeName)) <> "" Then
                                '9
                                If Doc.CachedRows(_rowName, "Next").Count = 0 Then
                                    '10
                                    Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_EmptySet) & " '" & Trim(CStr(.Field("GRArticle.Code"))) & "'", SAFMsgBoxStyle.vbOKOnly, "", Nothing)
                                    '11
                                End If
                                '12
                            End If
                            '13
                        End If
                        '14
                    End If
                    '15
                    If _storeRows Then
                        '16
                        If CDec(.Field("Amount")) = 0 AndAlso CDec(.Field("BaseQuantity")) = 0 AndAlso CDec(.Field("AltQuantity")) = 0 AndAlso CDec(.Field("Cost")) = 0 AndAlso CDec(.Field("OrderedQuantity")) = 0 Then
                            '17
                            .Delete()
                            '18
                        Else
                            '19
                            .NextRec()
                            '20
                        End If
                        '21
                    ElseIf _docType = "GUDocument" Then
                        '22
                        If CDec(.Field("Amount")) = 0 AndAlso CDec(.Field("BaseQuantity")) = 0 Then
                            '23
                            .Delete()
                            '24
                        Else
                            '25
                            .NextRec()
                            '26
                        End If
                        '27
                    Else
                        '28
                        If CDec(.Field("Amount")) = 0 AndAlso CDec(.Field("BaseQuantity")) = 0 AndAlso CDec(.Field("AltQuantity")) = 0 Then
                            '29
                            .Delete()
                            '30
                        Else
                            '31
                            .NextRec()
                            '32
                        End If
                        '33
                    End If
                    '34
                Loop
                '35
            End With
            '36
        End If
        '37
        If VDocument Then
            ' The currency, reference number and booked-store checks below run whatever this
            ' returns, so they can still turn a True result False.
            VDocument = CheckDuplicateDoc(False)
        End If
        '38
        With DocData
            '39
            If CInt(.Field("IDGRCurrency")) <> 0 Then
                '40
                If Not CBool(SAFServer.Attributes(SAFServerAttributeEnum.saDBOwner Or SAFServerAttributeEnum.saDBTest)) AndAlso Not CBool(SAFServer.Attributes(SAFServerAttributeEnum.saDBDeveloper)) AndAlso CInt(.Field("IDGRCurrency")) <> CInt(_SAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0, False)) AndAlso CInt(.Field("IDGRCurrency")) <> CInt(_SAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0, False)) Then
                    '41
                    Doc.StatusMsg(UIStrings.SStr(UIStrings.safStrings.str_NoMultiCurrencyLicense))
                    '42
                    VDocument = False
                    '43
                End If
                '44
            End If
            '45
            If _docType = "PDReceiptD" OrElse _docType = "PDOrder" OrElse _docType = "PDInvoice" OrElse _docType = "GDDPurchase" Then
                '46
                If CInt(.Field("Partner.ReferenceNoReq")) <> 0 And CStr(.Field("ReferenceNo")) = "" Then
                    '47
                    If Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_ErrReferenceNoIsEmpty), SAFMsgBoxStyle.vbOKCancel Or SAFMsgBoxStyle.vbQuestion Or SAFMsgBoxStyle.vbDefaultButton2, "", Nothing) = SAFMsgBoxResult.vbCancel Then
                        '48
                        VDocument = False
                        '49
                    End If
                    '50
                End If
                '51
            End If
            '52
        End With
        '53
        If _docType = "SDOrder" AndAlso _useBookings Then
            '54
            If CInt(DocData.Field("BookedOrder")) <> 0 AndAlso CStr(DocData.Field("DocState")) <> "F" Then
                '55
                With _rowOB
                    '56
                    .FirstRec()
                    '57
                    Do While Not .EOF
                        '58
                        If Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) Then
                            '59
                            If _useCompletionFill AndAlso CStr(.Field(_compTypeName)) <> "" Then
                                '60
                                With Doc.CachedRows(_rowName, "Next")
                                    '61
                                    .FirstRec()
                                    '62
                                    Do While Not .EOF
                                        '63
                                        If Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrDeleted)) AndAlso CDec(.Field("BaseQuantity")) <> 0 AndAlso CInt(.Field("IDDRStore")) = 0 Then
                                            '64
                                            Doc.StatusMsg(UIStrings.SStr(UIStrings.safStrings.str_MissingStoreForBookedOrder))
                                            '65
                                            VDocument = False
                                            '66
                                            GoTo L3
                                            '67
                                        End If
                                        '68
                                        .NextRec()
                                        '69
                                    Loop
                                    '70
                                End With
                                '71
                            Else
                                '72
                                If CDec(.Field("BaseQuantity")) <> 0 AndAlso CInt(.Field("IDDRStore")) = 0 Then
                                    '73
                                    Doc.StatusMsg(UIStrings.SStr(UIStrings.safStrings.str_MissingStoreForBookedOrder))
                                    '74
                                    VDocument = False
                                    '75
                                    GoTo L3
                                    '76
                                End If
                                '77
                            End If
                            '78
                        End If
                        '79
                        .NextRec()
                        '80
                    Loop
                    '81
                    .FirstRec()
                    '82
                End With
                '83
            End If
            '84
        End If
' Every path ends here: the normal end, the GoTo L3 exits on a missing store, and any runtime
' error. So the UnLock (LockType 1, this document's ID and type) is always sent, whether VDocument
' returns True or False.
L3:
        '85
        FuncOut("VDocument")
        '86
        Dim p As ISAFParams = SAFServer.newISAFParams()
        '87
        SAFServFunctions.ParamsValue(p, "ID", "1") = DocData.Field("ID")
        '88
        SAFServFunctions.ParamsValue(p, "SAFType") = _docType
        '89
        SAFServFunctions.ParamsValue(p, "LockType") = 1
        '90
        SAFServer.SAFConnect.Execute("UnLock", p)
        '91
    End Function
    '%UseForCaseAction(ClassCombo="GR-Doc")
    Public Function DelRow() As Boolean
        '1
        FuncIn("DelRow")
        ' A runtime error jumps to L0 with DelRow still False, so neither AdjustAmounts call runs.
        On Error GoTo L0
        '2
        With _rowOB
            '3
            If .Attributes(ISAFObjectAttributeEnum.safAttrDeleted) Then
                '4
                _oldAmount = 0
                '5
                _oldBrutoAmount = 0
                '6
            Else
                '7
                If _useDRStockReserve OrElse _useDRStockReserveRel Then
                    '8
                    If Doc.CheckCachedRows(_rowName, _DRStockResName) OrElse Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrDeleted Or ISAFObjectAttributeEnum.safAttrNew)) Then
                        '9
                        If Doc.CachedRows(_rowName, _DRStockResName).Parent.Count = 0 Then
                            '10
                            Doc.CachedRows(_rowName, _DRStockResName).Requery(False, False, True)
                            '11
                        Else
                            '12
                            With Doc.CachedRows(_rowName, _DRStockResName)
                                '13
                                .FirstRec()
                                '14
                                Do While Not .EOF
                                    '15
                                    If .Attributes(ISAFObjectAttributeEnum.safAttrDeleted) Then
                                        '16
                                        .NextRec()
                                        '17
                                    Else
                                        '18
                                        .Delete()
                                        '19
                                    End If
                                    '20
                                Loop
                                '21
                                .Execute("RemoveAddedDeletedRows", Nothing, 0)
                                '22
                            End With
                            '23
                        End If
                        '24
                    End If
                    '25
                    If _DRStockResName <> "DRStockReserveRel" Then
                        '26
                        If Doc.CheckCachedRows(_rowName, "DRStockReserveRel") OrElse Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrDeleted Or ISAFObjectAttributeEnum.safAttrNew)) Then
                            '27
                            If Doc.CachedRows(_rowName, "DRStockReserveRel").Parent.Count = 0 Then
                                '28
                                Doc.CachedRows(_rowName, "DRStockReserveRel").Requery(False, False, True)
                                '29
                            Else
                                '30
                                With Doc.CachedRows(_rowName, "DRStockReserveRel")
                                    '31
                                    .FirstRec()
                                    '32
                                    Do While Not .EOF
                                        '33
                                        If .Attributes(ISAFObjectAttributeEnum.safAttrDeleted) Then
                                            '34
                                            .NextRec()
                                            '35
                                        Else
                                            '36
                                            .Delete()
                                            '37
                                        End If
                                        '38
                                    Loop
                                    '39
                                    .Execute("RemoveAddedDeletedRows", Nothing, 0)
                                    '40
                                End With
                                '41
                            End If
                            '42
                        End If
                        '43
                    End If
                    '44
                End If
                '45
                _oldAmount = CDec(.Field("Amount")) * 2
                '46
                _oldBrutoAmount = CDec(.Field(_grossAmountField)) * 2
                '47
            End If
            '48
        End With
        '49
        If Not _rowTaxAmountsChecked Then
            '50
            AdjustAmounts(True)
            '51
        End If
        '52
        AdjustAmounts(False)
        '53
        DelRow = True
' Reached on success and on error alike, so FuncOut always pairs with FuncIn.
L0:
        '54
        FuncOut("DelRow")
    End Function

End Class
