' Holds a list of value/label pairs and declares two script-facing COM dispatch interfaces.
' ValueTexts keeps ValueText items in a dictionary keyed by each value's string form, and offers
' lookup in both directions: from key to item, and from label text to value. GetRealValuesForText
' turns a label prefix into a comma list or an OR condition of matching values. Option Compare
' Text makes the = and Like comparisons below case-insensitive.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

<ProgId("ValueText_NET.ValueText")> _
Public Class ValueText
    Private mValue As Object = Nothing
    Private mText As String = ""
    Private mKey As String = ""
    Private mTag As Object = Nothing
    Public Property Value() As Object
        Get
            Value = mValue
        End Get
        Set(ByVal vNewValue As Object)
            mValue = vNewValue
        End Set
    End Property
    ''' <summary>
    ''' LangID is accepted but ignored, so every language index reads and writes the same single
    ''' text field.
    ''' </summary>
    Public Property Text(Optional ByVal LangID As Integer = 0) As String
        Get
            Text = mText
        End Get
        Set(ByVal vNewValue As String)
            mText = vNewValue
        End Set
    End Property
    ''' <summary>
    ''' The text: the layout records read and write it as (0).
    ''' </summary>
    Default Public Property Item(ByVal Index As Integer) As String
        Get
            Item = Text(Index)
        End Get
        Set(ByVal vNewValue As String)
            Text(Index) = vNewValue
        End Set
    End Property
    ''' <summary>
    ''' Returns the label rather than the value, so a ValueText shown in a list or joined into a
    ''' string displays its text.
    ''' </summary>
    Public Overrides Function ToString() As String
        ToString = Text
    End Function
    Public Property Tag() As Object
        Get
            Tag = mTag
        End Get
        Set(ByVal value As Object)
            mTag = value
        End Set
    End Property
    Public Property Key() As String
        Get
            Key = mKey
        End Get
        Set(ByVal vNewValue As String)
            mKey = vNewValue
        End Set
    End Property
    Public Sub New()
    End Sub
End Class

<ProgId("ValueTexts_NET.ValueTexts")> _
Public Class ValueTexts : Implements IEnumerable
    Private Const DebugEvents As Boolean = False
    Private Const DebugProps As Boolean = False
    Private Const DebugFriends As Boolean = False
    ''' <summary>
    ''' Keys are Value.ToString under OrdinalIgnoreCase, so values "A" and "a" share one entry.
    ''' </summary>
    Private mCol As Generic.Dictionary(Of String, ValueText)
    Public Name As String = ""
    ''' <summary>
    ''' Linear scan that returns the value of the first item whose text equals Text, ignoring case.
    ''' It returns Nothing when no text matches, and among duplicate texts the winner depends on
    ''' dictionary enumeration order.
    ''' </summary>
    Public Function Value(ByVal Text As String, Optional ByVal LangID As Integer = 0) As Object
        Dim v As Object = Nothing
        Dim oVT As ValueText
        For Each oVT In mCol.Values
            With oVT
                If .Text(LangID) = Text Then
                    v = .Value
                    Exit For
                End If
            End With
        Next

        Value = v
        Exit Function
    End Function
    ''' <summary>
    ''' Upsert: adding a value whose string form already exists reuses that item and overwrites its
    ''' text and value instead of creating a duplicate.
    ''' </summary>
    Public Function Add(ByVal Value As Object, Optional ByVal Text As String = "", Optional ByVal LangID As Integer = 0) As ValueText
        Dim VTO As ValueText
        Dim skey As String = Value.ToString
        If Not mCol.ContainsKey(skey) Then
            VTO = New ValueText
            mCol.Add(skey, VTO)
        End If
        VTO = mCol.Item(skey)
        With VTO
            .Key = skey
            .Text(LangID) = Text
            .Value = Value
        End With
        Add = VTO
        Exit Function
    End Function
    ''' <summary>
    ''' Under Resume Next a missing key makes the lookup fail silently, so the property returns
    ''' Nothing instead of throwing; a Nothing key is looked up as "".
    ''' </summary>
    Default ReadOnly Property Item(ByVal key As String) As ValueText
        Get
            On Error Resume Next
            If key Is Nothing Then key = ""

            Item = mCol.Item(key)
        End Get
    End Property
    ReadOnly Property Exists(ByVal key As String) As Boolean
        Get
            ' If the check errors, execution jumps to the label and the property returns the
            ' Boolean default, False.
            On Error GoTo Error_
            If key Is Nothing Then key = ""

            If mCol.ContainsKey(key) Then
                Return True
            Else
                Return False
            End If
        Error_:
        End Get
    End Property
    ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count
            Exit Property
        End Get
    End Property
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mCol.Values.GetEnumerator
    End Function
    Sub Remove(ByVal key As String)
        ' Dictionary.Remove returns False for a missing key; Resume Next also swallows the
        ' exception a Nothing key would raise.
        On Error Resume Next

        mCol.Remove(key)
    End Sub
    Public Sub Clear()
        mCol.Clear()
    End Sub
    Sub New()
        mCol = New Generic.Dictionary(Of String, ValueText)(StringComparer.OrdinalIgnoreCase)
    End Sub
    ''' <summary>
    ''' Collects values whose text starts with pText. With values 10 "Apple" and 20 "Apricot" and
    ''' pText "Ap", it returns "10,20". With FieldName "Code" it returns " Code='10' or Code='20'",
    ''' doubling single quotes inside values. If nothing matches, or an error occurs, it returns
    ''' pText unchanged.
    ''' </summary>
    Function GetRealValuesForText(ByVal pText As String, Optional ByVal FieldName As String = "") As String
        On Error GoTo ErrorLine
        Dim sb As New System.Text.StringBuilder
        Dim VT As ValueText
        Dim prefixLen As Integer
        For Each VT In mCol.Values
            With VT
                ' pText is used as a Like pattern, so any ?, # or [ in it acts as a wildcard
                ' rather than a literal.
                If VT.Text(0) Like pText & "*" Then
                    If FieldName <> "" Then sb.Append(" or " & FieldName & "='" & Replace(CStr(VT.Value), "'", "''") & "'") Else sb.Append("," & CStr(VT.Value))
                End If
            End With
        Next

        ' Strips the separator that leads the first entry: 3 characters for " or" (leaving a
        ' leading space) or 1 for ",".
        If FieldName <> "" Then prefixLen = 3 Else prefixLen = 1
        If sb.Length > prefixLen Then
            Return sb.ToString(prefixLen, sb.Length - prefixLen)
        Else
        End If
' Reached both on error and when the builder holds only the separator length or less, i.e. no
' match.
ErrorLine:
        GetRealValuesForText = pText
    End Function

End Class

''' <summary>
''' Callback events raised to the host through IDispatch with fixed DispIds 1 to 4; each passes the
''' caller's ID, and the handler returns its answer through the ByRef Result argument.
''' </summary>
<ComVisible(True)> _
<Guid("db8d2705-8dbd-4361-b2f5-0836328cfb31")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _SAFCBProxyEvents

    <DispId(1)> Sub CallBack(ByVal callerID As Integer, ByVal sCommand As String, ByVal sMessage As String, ByVal vParam As Object, ByRef Result As Object)
    <DispId(2)> Sub InputBox(ByVal callerID As Integer, ByRef Params As ISAFParams, ByVal Buttons As SAFMsgBoxStyle, ByVal Title As String, ByRef Result As Boolean)
    <DispId(3)> Sub MsgBox(ByVal callerID As Integer, ByVal Prompt As String, ByVal Buttons As SAFMsgBoxStyle, ByVal Title As String, ByVal Helpfile As String, ByVal Context As Integer, ByRef Result As SAFMsgBoxResult)
    <DispId(4)> Sub Notify(ByVal callerID As Integer, ByVal eNotify As enuSAFNotifies, ByVal sMessage As String, ByVal vParam As Object, ByRef Result As Boolean)

End Interface

''' <summary>
''' Dispatch-only set of Boolean hooks that a script document exposes for the host to call by name
''' at points in the document's life, such as Initialize, Valid, AfterSave and Terminate.
''' </summary>
<ComVisible(True)> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
<Guid("C596D0AD-B2BA-44EC-9219-2E5BE8409B50")> _
Public Interface _SAFScriptDocInterface

    Function Activate() As Boolean
    Function AfterMailFormShow() As Boolean
    Function AfterReport() As Boolean
    Function AfterSalesDialog() As Boolean
    Function AfterSave() As Boolean
    Function AfterUpdate() As Boolean
    Function BeforeFileDelete(ByVal p As ISAFParams) As Boolean
    Function BeforeMailFormShow() As Boolean
    Function BeforeMailSend() As Boolean
    Function BeforeReport() As Boolean
    Function ChangeCurRate() As Boolean
    Function DataSaveEx() As Boolean
    Function ExtDevice() As Boolean
    Function FileDropped(ByVal p As ISAFParams) As Boolean
    Function GridLoad() As Boolean
    Function Initialize() As Boolean
    Function OnUpdate() As Boolean
    Function Paste() As Boolean
    Function Prepare() As Boolean
    Function QueryFiles(Optional ByVal p As ISAFParams = Nothing) As Boolean
    Function QueryUnload() As Boolean
    Function Refresh() As Boolean
    Function SelectionChanged() As Boolean
    Function Show() As Boolean
    Function Terminate() As Boolean
    Function TestScript() As Boolean
    Function Valid() As Boolean
End Interface
