' Holds the COM-visible design settings of one data section and turns them back into script. The
' caption is language-aware: `mCaption` is the base text, and `mVTexts` holds translations keyed
' "_" plus a language id. `LangID` picks which one `sCaption` reads and decides where a write
' goes. `GetScript` writes each non-default field, the link info and the `aCells`, `aCS` and
' `aBrow` collections as script text. Each collection entry is built into `CI` and stored in
' `DSVar`, and the script text is meant to run inside a `With` block on a fresh instance. `Option
' Compare Text` makes the string comparisons here, such as `mCaption = ""`, case-insensitive.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ParameterObjects

<ProgId("DSInfo_NET.DSInfo")> _
<Guid("3709089B-2D24-42B9-A180-83653CA40C44")> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<ComVisible(True)> _
Public Class DSInfo
    Inherits Mellaria.SAF.ScriptProxy.SAFIInfo

    Dim mCaption As String = ""

    Public lType As Integer
    Public bList As Boolean
    Public sExpr As String = ""
    Public iPos As Integer
    Public iRows As Integer
    Public iCols As Integer
    Public iLHeight As Integer
    Public iBHeight As Integer
    Public iBSplitPos As Integer
    Public iBTabSplitPos As Integer
    Public sProgname As String = ""
    Public sColWidth As String = ""
    Public sValid As String = ""
    Public sWhen As String = ""
    Public OnGetStyle As String = ""
    Public iLayout As Integer
    Public bHeader As Boolean
    Public iBrowmode As Integer
    Public iListmode As Integer
    Public sListmaster As String = ""
    Public sOnAddNew As String = ""
    Public sOnDelete As String = ""
    Public bMultiRow As Boolean
    Public bAltStyle As Boolean

    'SAF 6.1 fields (Proposed change Multirow + SetPos/GetPos)
    Public dRowHeight As Double
    Public bDontAddDynamicFields As Boolean

    ''' <summary>
    ''' Backing field for `LnkInfo`; `GetScript` reads this field directly, so link info that was
    ''' never created produces no script.
    ''' </summary>
    Private me_LinkInfo As LinkInfo
    Public isLoaded As Boolean 'Unused?
    Public needRefresh As Boolean 'Unused?
    Public isSingle As Boolean 'Unused?

    Public aCells As Object
    Public aCS As Object
    Public aBrow As Object

    Public SkipMaster As String = ""    'No need to save

    Public U_SplitPos As Integer 'new

    ''' <summary>
    ''' Chooses the translation `sCaption` returns, and whether a caption write sets the base text
    ''' or adds a translation; 0 means the base text.
    ''' </summary>
    Public LangID As Integer

    ''' <summary>
    ''' Translations keyed "_" &amp; language id, with the text as the entry's first item; stays
    ''' Nothing until `AddLangString` first runs.
    ''' </summary>
    Private mVTexts As ValueTexts

    ''' <summary>
    ''' Created on first read, so even a read of `LinkSAFIndex` or `lIDLinkForm` makes `me_LinkInfo`
    ''' non-null, and `GetScript` then emits a `With .LnkInfo` block.
    ''' </summary>
    Public Property LnkInfo() As LinkInfo
        Get
            If me_LinkInfo Is Nothing Then
                me_LinkInfo = New LinkInfo
            End If
            Return me_LinkInfo
        End Get
        Set(ByVal Value As LinkInfo)
            Me.me_LinkInfo = Value
        End Set
    End Property

    Public Property LinkSAFIndex() As String
        Get
            Return Me.LnkInfo.FormSAFIndex
        End Get
        Set(ByVal Value As String)
            Me.LnkInfo.FormSAFIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter keeps nothing; the value always comes from `LnkInfo.FormID`.
    ''' </summary>
    Public Property lIDLinkForm() As Integer
        Get
            Return Me.LnkInfo.FormID
        End Get
        Set(ByVal Value As Integer)
            'Nothing
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the same `FormSAFIndex` as `LinkSAFIndex`, so the two names are aliases.
    ''' </summary>
    Public Property SAFFormIndex() As String
        Get
            Return Me.LnkInfo.FormSAFIndex
        End Get
        Set(ByVal Value As String)
            Me.LnkInfo.FormSAFIndex = Value
        End Set
    End Property

    Public Property lIDSAFForms() As Integer
        Get
            Return Me.LnkInfo.FormID
        End Get
        Set(ByVal Value As Integer)
            'Nothing
        End Set
    End Property

    ''' <remarks>
    ''' Kód-eltérés! ML-ez
    ''' </remarks>
    Public Property sCaption() As String
        Get
            Dim rv As String
            Dim ltext As String = ""

            rv = mCaption

            ' With `LangID` 3, an "_3" entry wins; without it, when `WinLangID` differs, the "_" &
            ' `WinLangID` entry is tried. An empty or missing translation falls back to
            ' `mCaption`, and `LangID` 0 always returns `mCaption`.
            If LangID <> 0 And Not (mVTexts Is Nothing) Then

                If mVTexts.Exists("_" & LangID) Then
                    ltext = mVTexts.Item("_" & LangID)(0)
                Else
                    If LangID <> SAFUsers.WinLangID Then
                        If mVTexts.Exists("_" & SAFUsers.WinLangID) Then
                            ltext = mVTexts.Item("_" & SAFUsers.WinLangID)(0)
                        End If
                    End If
                End If

                If ltext <> "" Then
                    rv = ltext
                End If
            End If
            Return rv
        End Get
        Set(ByVal Value As String)
            ' Under a nonzero `LangID`, the first write fills an empty base caption and later
            ' writes add or replace that language's translation; under `LangID` 0 the base caption
            ' is overwritten.
            If LangID <> 0 Then
                'Übersetzung ist erlaubt!
                If mCaption = "" Then
                    mCaption = Value
                Else
                    Call Me.AddLangString(Value, LangID)
                End If
            Else
                'Englischen Resetzen!
                mCaption = Value
            End If
        End Set
    End Property

    ' Tulajdonság (Property)
    ' Szótári kulcs
    Default Public Property Prop(ByVal propName As String) As Object
        Get
            Return Nothing
        End Get
        Set(ByVal value As Object)

        End Set
    End Property


    ''' <summary>
    ''' Creates the translation collection on first use; an existing language's first item is
    ''' overwritten, so each language keeps one text.
    ''' </summary>
    Public Function AddLangString(ByVal Text As String, ByVal LangID As Integer) As Boolean
        If mVTexts Is Nothing Then mVTexts = New ValueTexts
        If mVTexts.Exists("_" & LangID) Then
            mVTexts.Item("_" & LangID)(0) = Text
        Else
            mVTexts.Add("_" & LangID, Text, LangID)
        End If
    End Function

    ''' <summary>
    ''' Adds to `sc` and also returns it, so nested objects are written by handing them the same
    ''' string and assigning back their result, with `Tabs` + 1 for their `With` blocks.
    ''' </summary>
    Public Overrides Function GetScript(ByRef sc As String, Optional ByVal Tabs As Integer = 0) As String
        Dim o As Cellinfo
        Dim W As Integer
        Dim V As Integer
        Dim B1 As BrowInfo

        ' Each declaration is put at the front only if `sc` lacks it, so repeated calls declare it
        ' once; with an empty `sc` the result starts with the `DSVar` line, then the `CI` line.
        If InStr(sc, "Dim CI As Object", CompareMethod.Text) = 0 Then sc = ML("Dim CI As Object", 0) & sc
        If InStr(sc, "Dim DSVar As Variant", CompareMethod.Text) = 0 Then sc = ML("Dim DSVar As Variant", 0) & sc
        ' Appended on every call, even when `sc` already contains it.
        sc = sc & ML("On Error Resume Next", 0)
        ' Only values differing from their defaults (0, empty string, False) are written, so the
        ' rebuilt instance keeps its own defaults for the rest.
        If Me.lId <> 0 Then sc = sc & ML(".lID = " & Me.lId, Tabs)
        If mCaption <> "" Then sc = sc & ML(".sCaption = " & CHQ(mCaption), Tabs)
        'Headerhez is!!!
        Dim VT As ValueText
        If Not (mVTexts Is Nothing) Then
            For Each VT In mVTexts
                ' `Mid(VT.Key, 2)` drops the leading "_" to recover the language id, e.g. key "_7"
                ' gives 7.
                sc = sc & ML(".AddLangString " & CHQ(VT.Item(0)) & ", " & Mid(VT.Key, 2), Tabs)
            Next
        End If

        If lType <> 0 Then sc = sc & ML(".lType = " & lType, Tabs)
        If bList Then sc = sc & ML(".bList = True", Tabs)
        If bLocked Then sc = sc & ML(".bLocked = True", Tabs)
        If sExpr <> "" Then sc = sc & ML(".sExpr = " & CHQ(sExpr), Tabs)
        If iPos <> 0 Then sc = sc & ML(".iPos = " & iPos, Tabs)
        If iRows <> 0 Then sc = sc & ML(".iRows = " & iRows, Tabs)
        If iCols <> 0 Then sc = sc & ML(".iCols = " & iCols, Tabs)
        If iLHeight <> 0 Then sc = sc & ML(".iLHeight = " & iLHeight, Tabs)
        If iBHeight <> 0 Then sc = sc & ML(".iBHeight = " & iBHeight, Tabs)
        If iBSplitPos <> 0 Then sc = sc & ML(".iBSplitPos = " & iBSplitPos, Tabs)
        ' 50 is skipped like 0: a value of 40 is written, while 50 produces nothing.
        If iBTabSplitPos <> 0 And iBTabSplitPos <> 50 Then sc = sc & ML(".iBTabSplitPos = " & iBTabSplitPos, Tabs)
        If sProgname <> "" Then sc = sc & ML(".sProgname = " & CHQ(sProgname), Tabs)
        If sColWidth <> "" Then sc = sc & ML(".sColWidth = " & CHQ(sColWidth), Tabs)
        If sValid <> "" Then sc = sc & ML(".sValid = " & CHQ(sValid), Tabs)
        If sWhen <> "" Then sc = sc & ML(".sWhen = " & CHQ(sWhen), Tabs)
        If OnGetStyle <> "" Then sc = sc & ML(".OnGetStyle=" & CHQ(OnGetStyle), Tabs)
        If iLayout <> 0 Then sc = sc & ML(".iLayout = " & iLayout, Tabs)
        If bHeader Then sc = sc & ML(".bHeader = True", Tabs)
        If bBrowser Then sc = sc & ML(".bBrowser = True", Tabs) '.bBrowser is READONLY!
        If iBrowmode <> 0 Then sc = sc & ML(".iBrowmode = " & iBrowmode, Tabs)
        If iListmode <> 0 Then sc = sc & ML(".iListmode = " & iListmode, Tabs)
        If sListmaster <> "" Then sc = sc & ML(".sListmaster = " & CHQ(sListmaster), Tabs)
        If sOnAddNew <> "" Then sc = sc & ML(".sOnAddNew = " & CHQ(sOnAddNew), Tabs)
        If sOnDelete <> "" Then sc = sc & ML(".sOnDelete = " & CHQ(sOnDelete), Tabs)
        If SkipMaster <> "" Then sc = sc & ML(".SkipMaster = " & CHQ(SkipMaster), Tabs)
        If bAltStyle = True Then sc = sc & ML(".bAltStyle = True", Tabs)
        If bMultiRow = True Then sc = sc & ML(".bMultiRow = True", Tabs)

        ' The comma is swapped for a dot so the number stays readable under cultures that use a
        ' comma decimal separator, e.g. 1,5 becomes 1.5.
        If dRowHeight <> 0 Then sc = sc & ML(".dRowHeight = " & Replace(dRowHeight, ",", "."), Tabs)
        If Me.bDontAddDynamicFields Then sc = sc & ML(".bDontAddDynamicFields=True", Tabs)

        ' Checks the field, not `LnkInfo`, so serializing does not itself create link info.
        If Not me_LinkInfo Is Nothing Then
            sc = sc & ML("With .LnkInfo", Tabs)
            sc = me_LinkInfo.GetScript(sc, Tabs + 1)
            sc = sc & ML("End With", Tabs)
        End If

        ' `aCells` is treated as a 2-D array; the script re-dimensions `DSVar` to the same upper
        ' bounds and stores each non-dynamic cell at its own (W,V) position, so dynamic or empty
        ' cells leave empty slots.
        If Not IsNothing(Me.aCells) Then
            sc = sc & ML("", 0)
            sc = sc & ML("ReDim DSVar(" & UBound(Me.aCells, 1) & "," & UBound(Me.aCells, 2) & ")", Tabs)
            sc = sc & ML("", 0)
            For W = 0 To UBound(Me.aCells, 1)
                For V = 0 To UBound(Me.aCells, 2)
                    If Not IsNothing(CType(Me.aCells, Object(,))(W, V)) Then
                        o = CType(Me.aCells, Object(,))(W, V)
                        With o
                            If Not .Dynamic Then
                                sc = sc & ML("Set CI = New Cellinfo", Tabs)
                                sc = sc & ML("With CI", Tabs)
                                sc = o.GetScript(sc, Tabs + 1)
                                sc = sc & ML("End With", Tabs)
                                sc = sc & ML("Set DSVar(" & W & "," & V & ") = CI", Tabs)
                                sc = sc & ML("", 0)
                            End If
                        End With
                    End If
                Next
            Next
            sc = sc & ML(".aCells = DSVar", Tabs)
        End If

        ' Unlike `aCells`, non-dynamic entries are packed by the counter `V`: with three entries
        ' where index 1 is dynamic, `DSVar(0)` and `DSVar(1)` are filled and `DSVar(2)` stays
        ' empty, because the `ReDim` still uses the full upper bound.
        If Not IsNothing(Me.aCS) Then
            sc = sc & ML("", 0)
            sc = sc & ML("ReDim DSVar(" & UBound(Me.aCS) & ")", Tabs)
            sc = sc & ML("", 0)
            Dim myType As String
            myType = "Cellinfo"
            V = 0
            For W = 0 To UBound(Me.aCS)
                If Not IsNothing(CType(Me.aCS, Object())(W)) Then
                    o = CType(Me.aCS, Object())(W)
                    With o
                        If Not .Dynamic Then
                            sc = sc & ML("Set CI = New " & myType, Tabs)
                            sc = sc & ML("With CI", Tabs)
                            sc = o.GetScript(sc, Tabs + 1)
                            sc = sc & ML("End With", Tabs)
                            sc = sc & ML("Set DSVar(" & V & ") = CI", Tabs)
                            sc = sc & ML("", 0)
                            V = V + 1
                        End If
                    End With
                End If
            Next
            sc = sc & ML(".aCS = DSVar", Tabs)
        End If

        ' Browser entries have no dynamic filter and keep their original index `W`; only Nothing
        ' entries are skipped.
        If Not IsNothing(Me.aBrow) Then
            sc = sc & ML("", 0)
            sc = sc & ML("ReDim DSVar(" & UBound(Me.aBrow) & ")", Tabs)
            sc = sc & ML("", 0)
            For W = 0 To UBound(Me.aBrow)
                If Not IsNothing(CType(Me.aBrow, Object())(W)) Then
                    B1 = CType(Me.aBrow, Object())(W)
                    With B1
                        sc = sc & ML("Set CI = New Browinfo", Tabs)
                        sc = sc & ML("With CI", Tabs)
                        sc = .GetScript(sc, Tabs + 1)
                        sc = sc & ML("End With", Tabs)
                        sc = sc & ML("Set DSVar(" & W & ") = CI", Tabs)
                        sc = sc & ML("", 0)
                    End With
                End If
            Next
            sc = sc & ML(".aBrow = DSVar", Tabs)
        End If

        Return sc
    End Function
End Class
