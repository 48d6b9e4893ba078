Option Compare Text

#Region "Imports"

Imports Mellaria.SAF.SAFParser
Imports Mellaria.SAF.SAFJsonParser2
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFAccount
Imports Mellaria.SAF.SAFWages

#End Region

Partial Public Class DocFunc

    #Region "Public Variables & Properties"

    #End Region

    #Region "Private Variables"

        'Pro kazdou uroven nastavenych funkci nesu jmeno daneho radku a typ dokumentu

        'V RowOB mi vzdy zustava nacteny aktualne editovany radek.
        '(DocRowOB se pouziva pri pouziti XLT doc11)


        'Jmeno pole, kde se maji ukladat prodejni ceny (pouziva se v tarifovani)
        'Jmeno pole s castkou brutto pro SpecLoadAmounts
        'Priznak, ze se uziva komplety zapis
        'Rada se zapisuje podle IDStore

        'Pri vnorenem volani funkci se pri vstupu do funkce ulozi aktualni hodnoty a pri odchodu vraci, aby se v rodicovske funkci dalo pokracovat v editaci.

        'Ci je treba na konci jiste funkce provest napocitani vsech castek v dokladu.

        'Ci se ma zapisovat anebo cachovat (Pro komplet. radky)

    #End Region

    #Region "Public Methods"

        '============ Call "EvaluateExpr" method ========================================================
        ''' <summary>
        '''    Call "EvaluateExpr" method
        ''' </summary>
        ''' <param name="pOBName">"Jmeno objektu"</param>
        ''' <param name="pExpr">"Vyraz"</param>
        ''' <returns>Object based on the definition</returns>
        Public Function EvaluateExpr(ByVal pExpr As String, Optional ByVal pOBName As String = "Doc") As Object
            ' The parser is created once per instance and is bound to it, so field names in
            ' expressions are resolved through ExprCallBack.
            If (_exprParser Is Nothing) Then
                _exprParser = New ExprParser()
                _exprParser.Init(Me)
            End If
            _exprOB = Nothing
            ' On a completion row the object name is ignored and the header is always used.
            If (pOBName = "Doc" OrElse _isCompletionRow) Then
                _exprOB = Me.DocData
            Else
                _exprOB = Me.Doc.Item(pOBName)
            End If
            Return _exprParser.Evaluate(pExpr)
        End Function

        '============ Call "EvaluateExprEx" method ========================================================
        ''' <summary>
        '''    Call "EvaluateExprEx" method
        ''' </summary>
        ''' <param name="pExpr">"Vyraz"</param>
        ''' <returns>Object based on the definition</returns>
        Public Function EvaluateExprEx(ByVal pExpr As String) As Object
            If (_exprParser Is Nothing) Then
                _exprParser = New ExprParser()
                _exprParser.Init(Me)
            End If
            _exprOB = Nothing
            Return _exprParser.EvaluateEx(pExpr)
        End Function

    #End Region

    #Region "Expression Callback"

        '7. <callback>ExprCallBack(pFName As String) As Object</callback>  
        '<signature>DocFunc._exprOB.ExprCallBack(pFName As String) As Object</signature>
        ''' <visible>True</visible>  
        ''' <short-description>Vraci hodnotu pole z objektu</short-description>  
        ''' <description>  
        ''' Funkce je volana vyhodnocovacem vyrazu kdykoli narazi  
        ''' v definici vyrazu na jmeno pole ve formatu Ob.Pole, pFName  
        ''' Hodnota pole muze byt rovnez objekt.  
        ''' </description>  
        ''' <seealso>DocFunc.EvaluateExpr</seealso>  
        ''' <seealso>DocFunc.EvaluateExprEx</seealso>  
        ''' <param name="pFName">Name of the field in Ob.Field format</param> 
        Friend Function ExprCallBack(ByVal pFName As String) As Object
            ' Any failed lookup leaves the result as Nothing instead of raising, so each fallback
            ' below runs in turn: the current object, then the parent DocData, then the parent
            ' row, then the name without its prefix.
            On Error Resume Next

            'ExprEvaluator muze v persistent vyrazu nebo v segmentu obsahovat 'Row.'. Jelikoz bere Row v takovem pripade jak 
            'DocData, tak RowOB musime podchytit
            If Not _rowOB Is Nothing AndAlso Left(pFName, 4) = "Row." Then
                ' Mid from position 5 drops the four-character prefix, so "Row.Amount" is read as
                ' "Amount" on the current row.
                ExprCallBack = _rowOB.Field(Mid(pFName, 5))
            ElseIf Left(pFName, 4) = "Doc." OrElse (_rowOB Is Nothing AndAlso Left(pFName, 4) = "Row.") Then
                ExprCallBack = DocData.Field(Mid(pFName, 5))
            Else
                '23.2.18 Pri vyhodnocovani pole GRTax. v GRPriceListRel nesaham pro ziskani hodnoty do GRTax, ale do DRDoc. 
                If (_exprOB.SAFType = "GRPriceListRel" AndAlso Left(pFName, 6) = "GRTax.") Then
                    ' Here the full name, prefix included, is read from the document header rather
                    ' than from the price list object.
                    ExprCallBack = DocData.Field(pFName)
                Else
                    ExprCallBack = _exprOB.Field(pFName)
                End If
            End If


            'Zkusim ziskat hodnotu z DocData rodice
            If ExprCallBack Is Nothing Then ExprCallBack = Doc.Parent.Item("DocData").Field(pFName)

            'Jeste zkusim radek rodice
            If ExprCallBack Is Nothing Then ExprCallBack = Doc.Parent.Item(ServFunctions.SAFServFunctions.GetRowName(Doc.Parent.Item("DocData").SAFType)).Field(pFName)

            If ExprCallBack Is Nothing Then
                If (Left(pFName, 4) = "Row." OrElse Left(pFName, 4) = "Doc.") Then
                    'Zkusim proto precist pole bez prefixu, pokud existuje.
                    ExprCallBack = Doc.Parent.Item("DocData").Field(Mid(pFName, 5))

                    'SAF5.3.2.13
                    If ExprCallBack Is Nothing Then
                        ExprCallBack = Doc.Parent.Item(ServFunctions.SAFServFunctions.GetRowName(Doc.Parent.Item("DocData").SAFType)).Field(Mid(pFName, 5))
                    End If
                End If
            End If
        End Function

    #End Region

    #Region "WriteGrossAmounts"

        ''' <visible>False</visible>
        ''' <nodocument>True</nodocument>  
        Friend Function WriteGrossAmount(ByVal pValue As Decimal) As Boolean
            On Error Resume Next
            ' Errors are ignored, so True comes back even when the field cannot be written.
            _rowOB.Field(_grossAmountField) = pValue
            Return True
        End Function

    #End Region

    #Region "Set Constructors and Destructors"

        ''' <visible>False</visible>
        ''' <nodocument>True</nodocument>
        Public Sub SetRowOB(ByRef pRowOB As ISAFObject)
            ' Both references point to the same row until FuncIn switches editing to a cached row.
            _rowOB = pRowOB
            _docRowOB = _rowOB
        End Sub

        ''' <visible>False</visible>
        ''' <nodocument>True</nodocument>
        Private Sub FuncIn(ByVal pFuncName As String)
            ' Static locals in an instance method are kept per instance, so this flag blocks
            ' re-entry while a FuncIn on this object is still running.
            Static creditedFuncIn As Boolean

            'Pokud uz jsem ve funkci FuncIn, pak uz do ni nevstupuji
            ' a tato volana funkce muze normalne nastavovat svoje
            ' promenne.
            If creditedFuncIn Then Exit Sub
            creditedFuncIn = True
            ' An error clears the flag before it goes on to the caller, so later calls still save
            ' their state.
            On Error GoTo Failed

            'Pri vstupu do funkce si ulozim data funkce.
            _nestingLevel = _nestingLevel + 1
            ' The stack grows ten slots past the current level, e.g. level 10 with an upper bound
            ' of 9 gives slots 0 to 20.
            If (_nestingLevel >= 10) Then
                If _nestingLevel > UBound(_functionStates) Then
                    ReDim Preserve _functionStates(0 To _nestingLevel + 10)
                End If
            End If
            '16.2.09
            With _functionStates(_nestingLevel)
                .RowBkm = Nothing
                .RowOB = Nothing
                .DocRowOB = Nothing
                .IsCompletionRow = _isCompletionRow
                .UseCompletionFill = _useCompletionFill
                .RowName = _rowName
                .StoreIDName = _storeIDName
                .FunctionName = pFuncName
                If Not (_rowOB Is Nothing) Then
                    ' A bookmark is taken only when the row is on a record, because at BOF or EOF
                    ' there is no position to restore.
                    If (Not _rowOB.BOF AndAlso Not _rowOB.EOF) Then .RowBkm = _rowOB.Bookmark
                    .RowOB = _rowOB
                    .DocRowOB = _docRowOB
                    'SAF5.1.27 Pokud pouze cachuji Next radek, tak v DDStoreDRow musi zustat drzet _rowOB, ale v navratovych funkcich chci mit _docrowOB
                    If Not (Doc.Cell Is Nothing) AndAlso pFuncName <> "WhenDocument" AndAlso pFuncName <> "VDocument" AndAlso pFuncName <> "Doc_Valid" AndAlso Left((Doc.Cell.Feature), 5) = "Next." AndAlso Not (Doc.CachedRows("DDStoreDRow", "Next") Is Nothing) Then
                        _docRowOB = _rowOB
                        _rowOB = Doc.CachedRows("DDStoreDRow", "Next")
                        _rowName = "Next"
                        _isCompletionRow = True
                        _useCompletionFill = False
                        _storeIDName = "IDSenderStore"

                        ' The document row is given the store, store field name, price list and
                        ' document type that apply to the cached Next row.
                        _docRowOB.Field("@IDDRStore") = DocData.Field("IDSenderStore")
                        _docRowOB.Field("@IDDRStoreName") = _storeIDName
                        _docRowOB.Field("@IDGRPriceList") = DocData.Field(_priceListField)
                        _docRowOB.Field("@DocType") = _docType
                    End If
                End If
            End With

            creditedFuncIn = False
            Exit Sub
Failed:
            creditedFuncIn = False
            Throw Err.GetException()
        End Sub

        ''' <visible>False</visible>
        ''' <nodocument>True</nodocument>
        Private Sub FuncOut(ByVal pFuncName As String)
            Static creditedFuncOut As Boolean

            Dim pErrNumber As Integer
            Dim pErrDescript As String

            On Error GoTo L1
            'SAF 3.0.04
            pErrNumber = Err.Number
            pErrDescript = Err.Description
            If pErrNumber Then
                ' A failing status message must not jump to L1 and skip the refresh steps.
                On Error Resume Next
                Doc.StatusMsg(UIStrings.SStr(UIStrings.safStrings.str_ScriptError, pFuncName, pErrNumber, pErrDescript))
                On Error GoTo L1
            End If

            'Pokud uz jsem ve funkci FuncOut, pak uz do ni nevstupuji a tato volana funkce muze normalne nastavovat svoje promenne.
            If creditedFuncOut Then
                DoFuncOutExit()
                Exit Sub
            End If
            creditedFuncOut = True

            ' Requery, refresh and recalculation run only when the outermost call ends, so nested
            ' calls do not repeat them.
            If (_nestingLevel <= 1) Then
                If (_needRowRequery) Then
                    _needRowRequery = False
                    If Not (_rowOB Is Nothing) Then
                        ' With a browser refresh pending every row is requeried, otherwise only
                        ' the current one.
                        If (_needRefreshBrowser) Then
                            'SAF5.0.33 Pri refreshi browseru zavolam Requery na vsech radcich
                            With _rowOB
                                .FirstRec()
                                While Not (.EOF)
                                    .Requery(True, False, False)
                                    .NextRec()
                                End While
                            End With
                        Else
                            _rowOB.Requery(True, False, False)
                        End If
                    End If
                End If

                If _needRefreshHeader Then
                    _needRefreshHeader = False
                    Doc.RefreshHeader("")
                End If

                If _needRefreshBrowser Then
                    ' A browser refresh also redraws the current row, so a separate row refresh is
                    ' dropped.
                    _needRefreshRow = False
                    _needRefreshBrowser = False

                    Doc.RefreshBrowser("")
                End If

                If (_needRefreshRow) Then
                    _needRefreshRow = False
                    Doc.RefreshRow()
                End If

                ' A full recalculation includes the row one, so both flags are cleared.
                If _needAdjustAmountsAll Then
                    _needAdjustAmountsAll = False
                    _needAdjustAmounts = False
                    AdjustAmounts(True)
                End If
                If (_needAdjustAmounts) Then
                    _needAdjustAmounts = False
                    ' Rows the server marks read-only are not recalculated.
                    If Not CBool(_rowOB.Attributes(ISAFObjectAttributeEnum.safAttrServerReadOnly)) Then
                        AdjustAmounts(False)
                    End If
                End If
            End If

            'Po navratu ze vsech vnorenych funkci doplnim pred opustenim
            'funkce zasobnik puvodnimi hodnotami.
L1:
            ' Errors in the refresh block jump here, so the saved state is still restored and the
            ' level lowered.
            DoFuncOutExit()

            creditedFuncOut = False
        End Sub

        ''' <visible>False</visible>
        ''' <nodocument>True</nodocument>
        Private Sub DoFuncOutExit()
            With _functionStates(_nestingLevel)
                ' A level saved without a row object leaves the current _rowOB and _docRowOB as
                ' they are.
                If Not (.RowOB Is Nothing) Then
                    _rowOB = .RowOB
                End If
                If Not (.DocRowOB Is Nothing) Then
                    _docRowOB = .DocRowOB
                End If
                _rowName = .RowName
                _isCompletionRow = .IsCompletionRow
                _useCompletionFill = .UseCompletionFill
                _storeIDName = .StoreIDName
                ' The bookmark is set after the row object is restored, so it repositions the
                ' saved row.
                If Not (.RowBkm Is Nothing) Then
                    _rowOB.Bookmark = .RowBkm
                End If
            End With
            ' The level never drops below zero, even if FuncOut runs more often than FuncIn.
            If _nestingLevel > 0 Then
                _nestingLevel = _nestingLevel - 1
            End If
        End Sub

    #End Region

End Class
