' Holds small COM-visible data classes and an arithmetic evaluator for document rows. ExprParser
' is bound to a document with Init. Evaluate then passes the text to an Expression, which calls
' back into ComputeFunction for each named function, and ComputeFunction reads row, article and
' tax values from that document; EvaluateEx runs the same evaluation with every function reduced
' to 0. DVItems is a case-insensitive collection of named items with sub-items. It reads and
' writes a bracketed section text through Create and ToString, and it creates missing items
' whenever they are read through the default Item.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParser

' -----------------------------------------------------------------------
' Implements FileInfo class
' -----------------------------------------------------------------------
<Guid("F124A667-8413-41A2-8082-DCC93A14EE51")> _
<ClassInterface(ClassInterfaceType.AutoDual)> <ProgId("FileInfo_NET.FileInfo")> <ComVisible(True)> Public Class FileInfo
	
	''' <summary>
	''' Plain holder for a file's content, name, path and key, plus the table, record ID, field and
	''' link name it came from; the class does no work of its own.
	''' </summary>
	Public Property FileData As Object
	Public Property FileName As String
	Public Property FilePath As String
	Public Property FileKey As String
	Public Property SourceTable As String
	Public Property SourceTableID As Long
	Public Property SourceTableField As String
	Public Property SourceTableLinkName As String
	Public Property IsDeletable As Boolean
       
End Class

   ''' <summary>
   ''' Acts as the parser callback for single-letter functions. Init must run before any evaluation
   ''' that reaches ComputeFunction's document lookups.
   ''' </summary>
   Class ExprParser
       Implements ISAFParserCallback

	Private mDoc As DocFunc
	''' <summary>
	''' True only while EvaluateEx runs, and makes ComputeFunction return 0 without touching the
	''' document.
	''' </summary>
	Private bSimpleEvaluator As Boolean
	
	Private Const cStackChunk As Integer = 100
	
	''' <summary>
	''' Returns False only if the assignment raises, because the error jump skips the line that sets
	''' True.
	''' </summary>
	Public Function Init(ByRef vDoc As DocFunc) As Boolean
		On Error GoTo Exit_Function
		
		mDoc = vDoc
		Init = True
Exit_Function: 

	End Function
	
	Public Function Evaluate(ByVal expression As String) As Object
		Dim objExpression As Expression
		objExpression = New Expression(Me)
		' Commas become dots before parsing, so "1,5" is read as 1.5.
		expression = Replace(expression, ",", ".", 1, -1, CompareMethod.Binary)
		' The result is held as Decimal, and when the parser flags an error the caller gets
		' Nothing instead.
		Dim result As Decimal = objExpression.Evaluate(expression)
		If objExpression.IsError Then
			Evaluate = Nothing
		Else
			Evaluate = result
		End If
	End Function

	''' <summary>
	''' Same evaluation as Evaluate, but each function call yields 0 so only the plain arithmetic
	''' counts; the flag is cleared afterwards.
	''' </summary>
	Public Function EvaluateEx(ByVal expression As String) As Object
		Dim result As Object = Nothing

		' set the evaluator to simple
		bSimpleEvaluator = True

		expression = Replace(expression, ",", ".", 1, -1, CompareMethod.Binary)
		result = Evaluate(expression)

		bSimpleEvaluator = False
		EvaluateEx = result
	End Function

	''' <summary>
	''' Called by the parser once per function call, with the function name and the argument texts.
	''' Only the first argument is read.
	''' </summary>
	Public Function ComputeFunction(ByVal name As String, ByVal ParamArray paramValues() As String) As Object Implements ISAFParserCallback.ComputeFunction

		' If the simple evaluator is selected, return 0
		If bSimpleEvaluator Then
			ComputeFunction = 0
			Exit Function
		End If

           Dim docObject As DocFunc = mDoc

		Dim result As Object
		Dim c As Char

		' Option Compare Text makes these cases ignore letter case, so "b" is handled as "B".
		Select Case name
			Case "B" 'Brutto
				' Finds a tax percent. It first takes the row's tax, then the document's tax when
				' the row's is missing or zero, then the article's tax, and finally 1 when still
				' missing; a document percent of 0 is kept. The gross amount is stored on the
				' document, and the net is returned rounded to two places, so 119 at 19 percent
				' gives 119 / 1.19 = 100.00.
				result = docObject.ExprCallBack("Row.GRTax.TaxPercent")
				If IsNothing(result) OrElse CDec(result) = 0 Then
					result = docObject.ExprCallBack("Doc.GRTax.TaxPercent")
					If IsNothing(result) Then
						result = docObject.ExprCallBack("Row.GRArticle.GRTax.TaxPercent")
						If IsNothing(result) Then result = 1
					End If
				End If
				docObject.WriteGrossAmount(CDec(paramValues(0)))
				ComputeFunction = CDec(SAFServFunctions.Round(CDec(paramValues(0)) / (1 + (CDec(result) / 100)), 2))
			Case "U" 'Umrechnen pro Karton in Stueck
                   ' Multiplies the argument by the row quantity, so an argument of 12 with a
                   ' quantity of 5 gives 60.
                   result = docObject.ExprCallBack("Row.Quantity")
                   ComputeFunction = CDec(paramValues(0)) * CDec(result)

			Case "I" 'Inventory
                   ' Subtracts the argument from the row's @StockRes, which is read through
                   ' Double, so stock 10 and an argument of 3 give 7.
                   result = CDbl(docObject.ExprCallBack("Row.@StockRes"))
                   ComputeFunction = CDec(result) - CDec(paramValues(0))

               Case "S" 'Unitat de continut
                   ' Takes the article's content quantity when the row has no barcode ID,
                   ' otherwise the barcode's, falling back to the article's when the barcode gives
                   ' 0 or 1. The argument is multiplied by it, so 2 with a content of 12 gives 24.
                   result = docObject.ExprCallBack("Row.IDGRBarCode")
                   If CDec(result) = 0 Then
                       result = docObject.ExprCallBack("Row.GRArticle.ContentQuantity")
                   Else
                       result = docObject.ExprCallBack("Row.GRBarCode.ContentQuantity")
                       If CDec(result) = 0 OrElse CDec(result) = 1 Then
                           result = docObject.ExprCallBack("Row.GRArticle.ContentQuantity")
                       End If
                   End If
                   If CDec(result) <> 0 Then
                       ComputeFunction = CDec(paramValues(0)) * CDec(result)
                   Else
                       ComputeFunction = 0
                   End If
               Case Else
                   ' An unknown single letter returns its argument as a Decimal. A longer name is
                   ' applied one letter at a time from left to right, each result becoming the
                   ' next argument, so "UB" multiplies by the quantity and then strips tax;
                   ' unknown letters inside it pass the value through.
                   result = paramValues(0)

                   If Len(name) > 1 Then
                       For Each c In name
                           result = ComputeFunction(CStr(c), CStr(result))
                       Next
                   End If

                   ComputeFunction = CDec(result)
		End Select

	End Function
End Class

<ProgId("ImpParams_NET.ImpParams")> _
<Guid("EE84EBD3-60E2-4A20-BB9B-9B761ECB1555")> _
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class ImpParams
	''' <summary>
	''' Pairs a caption with an expression text; both start as empty strings rather than Nothing.
	''' </summary>
	Public sCaption As String = ""
	Public sExpr As String = ""
End Class

   <Guid("45FD4CBF-0969-4DF3-8CAA-204D3D0B28DE")> _
   <ClassInterface(ClassInterfaceType.AutoDual)> _
   <ProgId("DVItems_NET.DVItems")> _
   <ComVisibleAttribute(True)> _
   Public Class DVItems        
       Implements IEnumerable

       ''' <summary>
       ''' Keyed by item name and created in New with a case-insensitive comparer.
       ''' </summary>
       Private mCol As Dictionary(Of String, DVItem)
       ''' <summary>
       ''' When on, values carry a "#" suffix holding the checked state, both when Create parses
       ''' them and when ToString writes them. Create and Add copy the flag onto each item they
       ''' touch.
       ''' </summary>
       Private bUseCheckedAttribute As Boolean

       Public Property UseCheckedAttribute As Boolean
           Set(value As Boolean)
               bUseCheckedAttribute = value
           End Set
           Get
               Return bUseCheckedAttribute
           End Get
       End Property

       ''' <summary>
       ''' Reading a name that is missing creates and stores an empty item, so a lookup can raise
       ''' Count. Use Exists to test without adding.
       ''' </summary>
       Default Public ReadOnly Property Item(ByVal Name As String) As DVItem
           Get
               If mCol.ContainsKey(Name) Then
                   Item = mCol(Name)
               Else
                   Item = Add(Name)
               End If
           End Get
       End Property

       Public ReadOnly Property Exists(ByVal Name As String) As Boolean
           Get
               Exists = mCol.ContainsKey(Name)
           End Get
       End Property

       Public ReadOnly Property Count() As Integer
           Get
               Count = mCol.Count
           End Get
       End Property

       ''' <summary>
       ''' Copies the checked flag and a clone of each item into a new collection. Resume Next hides
       ''' errors, so an item whose clone raises is left out of the copy.
       ''' </summary>
       Public Function Clone() As DVItems
           On Error Resume Next
           Dim myItem As DVItem, newItems As DVItems

           newItems = New DVItems
           newItems.UseCheckedAttribute = bUseCheckedAttribute

           For Each myItem In mCol.Values
               newItems.AddItem(myItem.Clone)
           Next

           Clone = newItems
       End Function

       ''' <summary>
       ''' Stores the item under its own Key. A duplicate key makes Dictionary.Add raise, and Resume
       ''' Next swallows that, so the item already stored is kept.
       ''' </summary>
       Friend Function AddItem(ByRef Item As DVItem) As Boolean
           On Error Resume Next
           mCol.Add(Item.Key, Item)
       End Function

       ''' <summary>
       ''' Lines are split on CR LF. A trimmed "[name]" longer than two characters starts an item,
       ''' and blank lines and lines before the first section are ignored. A line starting with "*"
       ''' sets the item's own value from the text after the first "=", and any other line adds a
       ''' sub-item named by the text before "=". AsDefault writes into DefaultValue instead of
       ''' Value. The result is False if any step raises, and items added before that stay.
       ''' </summary>
       Public Function Create(ByVal Source As String, Optional ByVal AsDefault As Boolean = False) As Boolean
           On Error GoTo hError
           Dim iRow As Integer, sKey As String, sValue As String
           Dim aLines() As String
           sKey = ""
           sValue = ""

           ' For example, "[Color]", "*=Red#1" and "Shade = Dark" give item Color with value Red,
           ' checked when the flag is on, and a sub-item Shade with value Dark.
           aLines = Split(Source, vbCrLf)
           If IsArray(aLines) Then
               For iRow = aLines.GetLowerBound(0) To aLines.GetUpperBound(0)
                   sValue = Trim(aLines(iRow))
                   If Left(sValue, 1) = "[" And Right(sValue, 1) = "]" And Len(sValue) > 2 Then
                       sKey = Mid(sValue, 2, Len(sValue) - 2)
                       Add(sKey)
                   ElseIf sKey <> "" And sValue <> "" Then
                       If Left(sValue, 1) = "*" Then
                           sValue = Trim(Mid(sValue, InStr(sValue, "=") + 1))
                           With Item(sKey)
                               .UseCheckedAttribute = bUseCheckedAttribute
                               If bUseCheckedAttribute Then
                                   ' "Red#1" sets Checked from CBool("1") = True and keeps "Red".
                                   ' Text after "#" that CBool cannot read raises and ends the
                                   ' parse with False.
                                   If InStr(sValue, "#") > 0 Then
                                       .Checked = CBool(Mid(sValue, InStr(sValue, "#") + 1))
                                       sValue = Left(sValue, InStr(sValue, "#") - 1)
                                   End If
                               End If
                               If AsDefault Then
                                   .DefaultValue = sValue
                               Else
                                   .Value = sValue
                               End If
                           End With
                       Else
                           ' A line with no "=" gives Left a length of -1, which raises and ends
                           ' the parse with False.
                           With Item(sKey).SubItems.Add(Trim(Left(sValue, InStr(sValue, "=") - 1)))
                               .UseCheckedAttribute = bUseCheckedAttribute
                               sValue = Trim(Mid(sValue, InStr(sValue, "=") + 1))
                               If bUseCheckedAttribute Then
                                   If InStr(sValue, "#") > 0 Then
                                       .Checked = CBool(Mid(sValue, InStr(sValue, "#") + 1))
                                       sValue = Left(sValue, InStr(sValue, "#") - 1)
                                   End If
                               End If
                               If AsDefault Then
                                   .DefaultValue = sValue
                               Else
                                   .Value = sValue
                               End If
                           End With
                       End If
                   End If
               Next
           End If
           Create = True
           Exit Function
hError:
       End Function

       Public Overrides Function ToString() As String
           Return ToString(False)
       End Function
       ''' <summary>
       ''' Writes the format that Create reads. Each item gives a "[key]" line, then "*=value" when
       ''' its value is non-empty, then "key=value" for each sub-item with a non-empty value, adding
       ''' "#1" or "#0" when the checked flag is on. With UseDefault, DValue is used, and
       ''' DefaultValue replaces it when it is an empty string; a Nothing DValue writes no line.
       ''' </summary>
       Public Overloads Function ToString(Optional ByVal UseDefault As Boolean = False) As String
           On Error GoTo hError
           Dim Item As DVItem, subItem As DVItem, sTemp As String
           Dim sValue As String, oValue As Object

           ' Set before the loop, so an error jumps to hError and returns an empty string.
           ToString = ""
           sTemp = ""
           For Each Item In mCol.Values
               With Item
                   sTemp &= "[" & .Key & "]" & vbCrLf
                   If UseDefault Then
                       oValue = .DValue
                   Else
                       oValue = .Value
                   End If
                   If Not IsNothing(oValue) Then
                       sValue = CStr(oValue)
                       If sValue <> "" Then
                           If bUseCheckedAttribute Then
                               sTemp = sTemp & "*=" & sValue & "#" & If(.Checked, "1", "0") & vbCrLf
                           Else
                               sTemp &= "*=" & sValue & vbCrLf
                           End If
                       Else
                           If UseDefault Then
                               oValue = .DefaultValue
                               If Not IsNothing(oValue) Then
                                   sValue = CStr(oValue)
                                   If sValue <> "" Then
                                       If bUseCheckedAttribute Then
                                           sTemp = sTemp & "*=" & sValue & "#" & If(.Checked, "1", "0") & vbCrLf
                                       Else
                                           sTemp &= "*=" & sValue & vbCrLf
                                       End If
                                   End If
                               End If
                           End If
                       End If
                   End If
                   For Each subItem In .SubItems.Values
                       With subItem
                           If UseDefault Then
                               oValue = .DValue
                           Else
                               oValue = .Value
                           End If
                           If Not IsNothing(oValue) Then
                               sValue = CStr(oValue)
                               If sValue <> "" Then
                                   If bUseCheckedAttribute Then
                                       sTemp = sTemp & .Key & "=" & sValue & "#" & If(.Checked, "1", "0") & vbCrLf
                                   Else
                                       sTemp &= .Key & "=" & sValue & vbCrLf
                                   End If
                               Else
                                   If UseDefault Then
                                       oValue = .DefaultValue
                                       If Not IsNothing(oValue) Then
                                           sValue = CStr(oValue)
                                           If sValue <> "" Then
                                               If bUseCheckedAttribute Then
                                                   sTemp = sTemp & .Key & "=" & sValue & "#" & If(.Checked, "1", "0") & vbCrLf
                                               Else
                                                   sTemp &= .Key & "=" & sValue & vbCrLf
                                               End If
                                           End If
                                       End If
                                   End If
                               End If
                           End If
                       End With
                   Next
               End With
           Next
           Return sTemp
hError:
       End Function

       ''' <summary>
       ''' Returns the argument even when its key was already present, in which case the earlier
       ''' item stays stored.
       ''' </summary>
       Public Function Add(ByVal Item As DVItem) As DVItem
           AddItem(Item)
           Return Item
       End Function

       ''' <summary>
       ''' Reuses the item under Name or creates one, then sets its Key to Name, so a call with
       ''' other letter casing changes the key that ToString writes. Value and DefaultValue change
       ''' only when passed. With the checked flag on, Checked is always applied because a Boolean
       ''' is never Nothing, so leaving it out clears the item's checked state.
       ''' </summary>
       Public Function Add(ByVal Name As String, Optional ByVal Value As Object = Nothing, Optional ByVal DefaultValue As Object = Nothing, Optional ByVal Checked As Boolean = False, Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing) As DVItem
           On Error Resume Next
           Dim myItem As DVItem

           If mCol.ContainsKey(Name) Then
               myItem = Item(Name)
           Else
               myItem = New DVItem()
               mCol.Add(Name, myItem)
           End If

           With myItem
               .Key = Name
               If Not IsNothing(Value) Then
                   .Value = Value
               End If
               If Not IsNothing(DefaultValue) Then
                   .DefaultValue = DefaultValue
               End If
               .UseCheckedAttribute = bUseCheckedAttribute
               If bUseCheckedAttribute Then
                   If Not IsNothing(Checked) Then
                       .Checked = Checked
                   End If
               End If
           End With

           Return myItem
       End Function

       Public Sub Remove(ByVal Name As String)
           If mCol.ContainsKey(Name) Then
               mCol.Remove(Name)
           End If
       End Sub

       Public Sub Clear()
           If mCol IsNot Nothing Then
               mCol.Clear()
           End If
       End Sub

       Public Sub New()
           mCol = New Dictionary(Of String, DVItem)(StringComparer.OrdinalIgnoreCase)
       End Sub

       <ComVisible(False)>
       Public ReadOnly Property Values As Dictionary(Of String, DVItem).ValueCollection
           Get
               Return mCol.Values
           End Get
       End Property

       ''' <summary>
       ''' Enumerates the dictionary, so each element is a key and item pair rather than a DVItem.
       ''' Values walks the items alone.
       ''' </summary>
       Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
           Return mCol.GetEnumerator()
       End Function

   End Class
