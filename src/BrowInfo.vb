' Stores a set of display and data settings together with an array of Cellinfo column objects, and
' writes them back out as script text. The caption is kept as a base string plus per-language
' translations in a ValueTexts collection keyed "_" plus a language ID, and the Caption getter
' chooses among them using LangID. GetScript appends to the caller's script: first shared
' declarations, then one assignment per non-default setting, then one AddLangString call per
' translation, and finally each non-dynamic Cellinfo, built into an array that is assigned to
' CIArray.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices

''' <summary>
''' AutoDual exposes the public fields and members of this class to COM clients under the given
''' ProgId and Guid.
''' </summary>
<Guid("CD58849F-AC01-4849-A490-793112566738"), _
 ProgId("BrowInfo_NET.BrowInfo"), _
 ComVisible(True), _
 ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class BrowInfo
    Inherits SAFIInfo
    Public LOID As Integer
    Private mCaption As String = ""
    Public Expr As String = ""
    ''' <summary>
    ''' The ProgName setter keeps this equal to ProgName, but assigning sClone directly does not
    ''' change ProgName.
    ''' </summary>
    Public sClone As String = ""
    Public DataFilter As String = ""
    Public DataOrder As String = ""
    Public Locked As Boolean
    Public Valid As String = ""
    Public [When] As String = ""
    Public OnGetStyle As String = ""
    Public Pos As Integer
    Private _Progname As String = ""
    Public AltStyle As Boolean
    Public MultiRow As Boolean
    Public RowHeight As Double
    Public Master As String = ""
    Public SkipMaster As String = ""
    Public OnAddNew As String = ""
    Public OnDelete As String = ""
    Public Loaded As Boolean
    Public SplitSize1 As Integer
    Public SplitSize2 As Integer
    Public FixedCols As Integer
    Public FilterBar As Boolean
    ''' <summary>
    ''' Holds Cellinfo objects. ColCount treats the first Nothing entry as the end of the used
    ''' columns, while GetScript skips Nothing entries and keeps going.
    ''' </summary>
    Public CIArray As Object
    Public SAFBrowNr As Integer
    Public Filter As String = ""
    Public DefaultData As String = ""
    Public SheetName As String = ""
    Public DocName As String = ""
    Public DocNr As Integer
    Public AlreadyUpdated As Boolean
    Public TreeSrc As String = ""
    Public TreeName As String = ""
    Public TreeFields As String = ""
    Public ShowTree As Boolean
    Public MaxRows As Integer
    Public Required As Boolean
    Public Feature As String = ""
    Public bDontAddDynamicFields As Boolean
    ''' <summary>
    ''' Selects which translation Caption returns and the key under which the Caption setter stores
    ''' a new value. A value of 0 means only the base caption is used.
    ''' </summary>
    Public LangID As Integer
    ''' <summary>
    ''' Created lazily by AddLangString. Each entry's key is "_" followed by a language ID, and its
    ''' first item is the text.
    ''' </summary>
    Private mVTexts As ValueTexts
    Public Property ProgName() As String
        Get
            ProgName = _Progname
        End Get
        Set(ByVal Value As String)
            _Progname = Value
            sClone = _Progname
        End Set
    End Property
    Public ReadOnly Property ColCount() As Integer
        Get
            ' If CIArray is not an array, the result stays at its default of 0.
            If IsArray(CIArray) Then
                Dim i As Integer
                ' Counts entries up to the first Nothing. For slots holding a, b, Nothing, c, the
                ' loop exits at i = 2, giving 2. If every slot is filled, i ends at UBound + 1,
                ' which is the full length.
                For i = 0 To UBound(CIArray)
                    If IsNothing(CIArray(i)) Then
                        Exit For
                    End If
                Next i
                ColCount = i
            End If
        End Get
    End Property
    Public Property Caption() As String
        Get
            Dim sLangCap As String = ""
            Caption = mCaption
            ' A translation replaces the base caption only when LangID is set, a matching or
            ' fallback entry exists, and that entry's text is not empty.
            If LangID <> 0 AndAlso Not mVTexts Is Nothing Then
                'Return the translated caption
                If mVTexts.Exists("_" & LangID) Then
                    sLangCap = mVTexts("_" & LangID)(0)
                ElseIf LangID <> 4 AndAlso mVTexts.Exists("_" & 3) Then
                    sLangCap = mVTexts("_" & 3)(0) 'Fallback
                End If
                If sLangCap <> "" Then
                    Caption = sLangCap
                End If
            End If
        End Get
        Set(ByVal vNewValue As String)
            ' With a language set, the first value assigned becomes the base caption. Later values
            ' are stored as translations for the current LangID, replacing any earlier one for
            ' that language.
            If LangID <> 0 Then
                If mCaption = "" Then
                    mCaption = vNewValue
                Else
                    AddLangString(vNewValue, LangID)
                End If
            Else
                mCaption = vNewValue
            End If
        End Set
    End Property
    ''' <summary>
    ''' Adds or overwrites the translation for the given language. The parameter shadows the LangID
    ''' field, so a text can be stored for any language regardless of the current one.
    ''' </summary>
    Function AddLangString(ByVal Text As String, ByVal LangID As Integer) As Boolean
        If mVTexts Is Nothing Then
            mVTexts = New ValueTexts
        End If

        If mVTexts.Exists("_" & LangID) Then
            mVTexts("_" & LangID).Item(0) = Text
        Else
            mVTexts.Add("_" & LangID, Text, LangID)
        End If

    End Function
    Public Overrides Function GetScript(ByRef sc As String, Optional ByVal Tabs As Integer = 0) As String
        Dim CI As Cellinfo
        Dim vt As ValueText

        ' The declarations are prepended only when they are not already present (compared
        ' case-insensitively), so building several objects into one script declares BI and aVar
        ' once.
        If InStr(sc, "Dim BI As Object", CompareMethod.Text) = 0 Then
            sc = ML("Dim BI As Object") & sc
        End If
        If InStr(sc, "Dim aVar As Variant", CompareMethod.Text) = 0 Then
            sc = ML("Dim aVar As Variant") & sc
        End If
        sc = sc & ML("On Error Resume Next")
        If LOID <> 0 Then
            sc = sc & ML(".LOID = " & LOID, Tabs)
        End If
        ' The base mCaption is written rather than the translated Caption, so the output does not
        ' depend on LangID. Translations follow as AddLangString calls.
        If mCaption <> "" Then
            sc = sc & ML(".Caption = " & CHQ(mCaption), Tabs)
        End If
        If Feature <> "" Then
            sc = sc & ML(".Feature=" & CHQ(Feature), Tabs)
        End If
        If Not mVTexts Is Nothing Then
            For Each vt In mVTexts
                ' Mid strips the leading underscore from the key, so an entry keyed "_7" emits its
                ' text followed by 7 as the language argument.
                sc = sc & ML(".AddLangString " & CHQ(vt(0)) & ", " & Mid(vt.Key, 2), Tabs)
            Next
        End If
        If Expr <> "" Then
            sc = sc & ML(".Expr = " & CHQ(Expr), Tabs)
        End If
        If DataFilter <> "" Then
            sc = sc & ML(".DataFilter = " & CHQ(DataFilter), Tabs)
        End If
        If DataOrder <> "" Then
            sc = sc & ML(".DataOrder = " & CHQ(DataOrder), Tabs)
        End If
        If Locked Then
            sc = sc & ML(".Locked = True", Tabs)
        End If
        If Valid <> "" Then
            sc = sc & ML(".Valid = " & CHQ(Valid), Tabs)
        End If
        If OnGetStyle <> "" Then
            sc = sc & ML(".OnGetStyle=" & CHQ(OnGetStyle), Tabs)
        End If
        If [When] <> "" Then
            sc = sc & ML(".When = " & CHQ([When]), Tabs)
        End If
        ' Numeric and Boolean settings are emitted only when they differ from zero or False, so
        ' any setting not written stays at its default when the script runs.
        If Pos <> 0 Then
            sc = sc & ML(".Pos = " & Pos, Tabs)
        End If
        If ProgName <> "" Then
            sc = sc & ML(".Progname = " & CHQ(ProgName), Tabs)
        End If
        If AltStyle Then
            sc = sc & ML(".AltStyle = True", Tabs)
        End If
        If MultiRow Then
            sc = sc & ML(".MultiRow = True", Tabs)
        End If
        If RowHeight <> 0 Then
            ' Replace turns a comma decimal separator into a dot, so on a comma locale a RowHeight
            ' of 12.5, which converts to "12,5", is written as 12.5.
            sc = sc & ML(".RowHeight = " & Replace(RowHeight, ",", "."), Tabs)
        End If
        If Master <> "" Then
            sc = sc & ML(".Master = " & CHQ(Master), Tabs)
        End If
        If SkipMaster <> "" Then
            sc = sc & ML(".SkipMaster = " & CHQ(SkipMaster), Tabs)
        End If
        If OnAddNew <> "" Then
            sc = sc & ML(".OnAddNew = " & CHQ(OnAddNew), Tabs)
        End If
        If OnDelete <> "" Then
            sc = sc & ML(".OnDelete = " & CHQ(OnDelete), Tabs)
        End If
        If TreeSrc <> "" Then
            sc = sc & ML(".TreeSrc = " & CHQ(TreeSrc), Tabs)
        End If
        If TreeName <> "" Then
            sc = sc & ML(".TreeName = " & CHQ(TreeName), Tabs)
        End If
        If TreeFields <> "" Then
            sc = sc & ML(".TreeFields = " & CHQ(TreeFields), Tabs)
        End If
        If SplitSize1 <> 0 Then
            sc = sc & ML(".SplitSize1 = " & SplitSize1, Tabs)
        End If
        If SplitSize2 <> 0 Then
            sc = sc & ML(".SplitSize2 = " & SplitSize2, Tabs)
        End If
        If bDontAddDynamicFields Then
            sc = sc & ML(".bDontAddDynamicFields=True", Tabs)
        End If
        If Not IsNothing(CIArray) Then
            sc = sc & ML("")
            ' aVar is sized for every slot of CIArray, but only non-dynamic Cellinfos fill it,
            ' packed from index 0 by cVar. If slot 1 is dynamic, slot 2 goes into aVar(1) and the
            ' last slot of aVar stays unassigned.
            sc = sc & ML("ReDim aVar(" & UBound(CIArray) & ")", Tabs)
            sc = sc & ML("")
            Dim cVar As Integer = 0
            For i As Integer = 0 To UBound(CIArray)
                If Not IsNothing(CIArray(i)) Then
                    CI = CIArray(i)
                    With CI
                        If Not .Dynamic Then 'Dynamic Cellinfos are index and builtd by the column property as we open the Browse eg CI.Field=FLD_BROW_DET.DS_CAMPO
                            sc = sc & ML("Set BI = New Cellinfo", Tabs)
                            sc = sc & ML("With BI", Tabs)
                            ' The Cellinfo writes its own settings into sc one indentation level
                            ' deeper. sc is passed ByRef and the return value is also assigned
                            ' back to it.
                            sc = .GetScript(sc, Tabs + 1)
                            sc = sc & ML("End With", Tabs)
                            sc = sc & ML("Set aVar(" & cVar & ") = BI", Tabs)
                            sc = sc & ML("")
                            cVar += 1
                        End If
                    End With
                End If
            Next
            ' Replaces the target's CIArray with the packed array once all cells have been built.
            sc = sc & ML(".CIArray = aVar", Tabs)
        End If
        Return sc
    End Function
End Class
