' Describes one cell of a form or grid definition and writes it back out as script. Most settings
' are plain public fields. The properties add logic: Expr, Caption and Mask keep a base string
' plus per-language texts in a ValueTexts table, and resolve them against the current LangID when
' read. Setting Expr also derives xExpr, the matching ID field, and clears the many-to-many field
' names that Parse_NN_Field builds and caches on demand. Link, style and UF settings live in
' objects created on first read. Option Compare Text makes every = and Like string test here
' case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Microsoft.VisualBasic.CompilerServices

''' <summary>
''' Exposed to COM with an AutoDual class interface, so COM clients reach the public fields and
''' properties directly.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), ProgId("Cellinfo_NET.Cellinfo"), Guid("AC4FDC4C-C85C-49A0-BF9A-2A71BFE21790")>
Public Class Cellinfo
  Inherits SAFIInfo

#Region "Privates"
  Public [CType] As cellTypes
  ''' <summary>
  ''' Base expression as stored and scripted; the Expr getter builds language, amount-mode or suffix
  ''' variants from it.
  ''' </summary>
  Private mExpr As String = ""
  Public AmountMode As String = ""
  Public CostMode As String = ""
  Private mLangID As Integer
  ''' <summary>
  ''' Per-language texts keyed "_" or "_b" followed by the LangID, with element 0 holding the text.
  ''' Caption, Mask and text-cell Expr all read and write the same "_" key, so a cell holds one
  ''' translated string per language there.
  ''' </summary>
  Private mVTexts As ValueTexts
  Private mTranslated As cellTrans
  ''' <summary>
  ''' Appended by Expr and ListShow only when it matches "_" plus exactly three characters; the "*"
  ''' set by the LangID and Translated setters never matches, so nothing is appended until a real
  ''' suffix is assigned.
  ''' </summary>
  Public LangSuffix As String = ""
#End Region

  Public Editable As Boolean
  Public Text As String = ""
  Public isChanged As Boolean
  Public isEditing As Boolean
  Public LOID As Integer
  Public OnDisplay As String = ""
  Public Valid As String = ""
  Public [When] As String = ""
  Public isValid As Boolean
  Public OnGetStyle As String = ""
  Public Flags As Integer

  Public FromList As Boolean

  Private mMask As String = ""
  Public DataWidth As Integer
  Public DataType As SAFDataType
  Public Style As String = ""
  Public FStyle As String = ""
  Private mSkip As Boolean

  ''' <summary>
  ''' When not Nothing, overrides the stored skip flag in the Skip getter; a value that cannot
  ''' convert to Boolean makes Skip read False.
  ''' </summary>
  Public RTSkip As Object
  Public RTLocked As Boolean

  'Optionele lijsten
  Public forceEnter As Boolean
  Public ItemArray As Object
  Public ItemsInitialized As Boolean
  Public RefreshItems As Boolean
  Public ValueList As ValueTexts

  ''' <devdoc>
  ''' Once a link is made or changed, this property must be set to True
  ''' </devdoc>
  Public needRefresh As Boolean
  Public lastRefreshed As Integer
  'Gebruikt om scriptnaam van api-fctie op te nemen
  Public Script As String = ""
  Public ButtonScript As String = ""
  Public FilterScript As String = ""
  Private mObjectName As String = ""
  Public LinkTypes As Integer

  Public showIDFields As Boolean
  Public selectFolders As Boolean

  Public DefaultFolder As String = ""

  Public Width As Integer
  Public Height As Integer

  Public DDWidth As Integer
  Public RT_DDWidth As Integer
  Public Feature As String = ""
  Public Visible As Boolean
  Public Shrink As Boolean

  Public ListLink As String = ""
  Private mListShow As String = ""
  Public ListSave As String = ""
  Public Dynamic As Boolean

  Private me_LinkInfo As LinkInfo
  Private me_StyleInfo As CIStyle
  Private me_UFInfo As UFInfo
  Public QuickFindInfo As ISAFParams

  Public Property FilterBarFilter As String

  Private mCaption As String = ""
  Public RT_Caption As String = ""
  Public GridCol As Object
  ''' <summary>
  ''' Derived ID field for Expr, set by the Expr setter; text and button cells with a language get
  ''' the raw value instead.
  ''' </summary>
  Public xExpr As String = ""

  Public OldValue As Object
  Public Value As Object
  Public TempCType As cellTypes

  Public CDOrder As String = ""
  Public CDFilter As String = ""
  Public RowFilter As String = ""
  Public SkipN1 As Boolean
  Public NoUTFilter As Boolean
  Public InputFilterID As Integer
  Public InputFilter As String
  Public Row As Integer
  Public Col As Integer
  Public isDDLoaded As Boolean
  Public Required As Boolean
  'housekeeping
  Public DispCType As cellTypes
  Public isLongText As Boolean
  Private mValueFilter As String = ""

  ''' <devdoc>
  ''' NN-Vars
  ''' </devdoc>
  Private m_NN_DataFld As String = ""

  Private m_NN_DataIDFld As String = ""
  Private m_NN_RelTable As String = ""
  Private m_NN_RelIDFld As String = ""
  Private m_NN_RelNIDFld As String = ""
  Private m_NN_Parsed As Boolean
  Public ScriptName As String = ""
  Public Description As String = ""

  Public Pushed As Boolean

  Public CTCol As Integer
  Public IgnoreDBDropValue As Boolean

  <Guid("FE53699F-3367-48CC-B077-2B500125B8FF"), ComVisible(True)> Friend Enum cellFlags
    cfNone = 0
    cfReCalc = 1
  End Enum

  ''' <summary>
  ''' Returns mExpr unless one of the type-specific branches below replaces it.
  ''' </summary>
  Public Property Expr() As String
    Get
      Dim p As Integer, t As String = "", Amount As String
      Expr = mExpr
      If [CType] = cellTypes.ctText OrElse [CType] = cellTypes.ctButton Then
        ' Falls back to the LangID 3 text unless the LangID is 4; when no text is found or it is
        ' empty, the base mExpr is returned.
        If LangID <> 0 AndAlso mVTexts IsNot Nothing Then
          Dim Suffix As String
          If [CType] = cellTypes.ctButton Then
            Suffix = "_b"
          Else
            Suffix = "_"
          End If
          If mVTexts.Exists(Suffix & LangID) Then
            t = mVTexts(Suffix & LangID)(0)
          ElseIf LangID <> 4 AndAlso mVTexts.Exists(Suffix & 3) Then
            t = mVTexts(Suffix & 3)(0)
          End If
          If t <> "" Then
            Expr = t
          End If
        End If

      ElseIf [CType] <> cellTypes.ctList AndAlso Translated <> cellTrans.ctrNone Then
        If LangSuffix Like "_???" Then
          Expr = mExpr & LangSuffix
        End If
      ElseIf [CType] = cellTypes.ctCurData Then
        ' Inserts AmountMode after the last "Amount". Example: mExpr "Job.Amount" with mode "X"
        ' gives p=5, prefix "Job." and tail "AmountX", so "Job.AmountX". Replace with a start
        ' position returns only the text from p onward, which is why the prefix is added back.
        p = InStrRev(mExpr, "Amount", , vbTextCompare)
        If p > 1 Then
          Expr = Left(mExpr, p - 1) & Replace(mExpr, "Amount", "Amount" & AmountMode, p, , vbTextCompare)
        Else
          Expr = mExpr & AmountMode
        End If
      ElseIf [CType] = cellTypes.ctRefCurData Then
        ' Adds "REF" only when the mode in force is REF; AmountMode wins and CostMode is used only
        ' when AmountMode is empty.
        If AmountMode = "" Then
          Amount = If(CostMode = "REF", "REF", "")
        Else
          Amount = If(AmountMode = "REF", "REF", "")
        End If
        Expr = mExpr & Amount
      End If
    End Get
    Set(value As String)
      ' Any change to the expression makes the NN field names stale.
      m_NN_Parsed = False
      If [CType] = cellTypes.ctText OrElse [CType] = cellTypes.ctButton Then
        If LangID <> 0 Then
          ' The first value set becomes the base text, whatever LangID is current; each later
          ' value is stored as that language's text.
          If mExpr = "" Then
            mExpr = value
          Else
            AddLangString(value, LangID, [CType] = cellTypes.ctButton, True)
          End If
          xExpr = value
          Exit Property
        End If
      End If
      Dim p As Integer

      mExpr = value
      ' Values starting with "@", or with no dot, are their own ID field.
      If Left(mExpr, 1) <> "@" Then
        p = InStr(1, mExpr, ".", vbBinaryCompare)
        If p > 0 Then
          ' "Link_Person.Name" gives p=12 and Mid(…, 6, 6) = "Person", the text between "Link_"
          ' and the first dot.
          If Left(mExpr, 5) = "Link_" Then
            xExpr = Mid(mExpr, 6, p - 6)
          Else
            Dim p1 As Integer = InStrRev(mExpr, ".", , vbBinaryCompare)
            ' With two or more dots the first segment plus "ID" is used, so "A.B.C" gives "A.ID".
            If p <> p1 Then
              xExpr = Left(mExpr, p) & "ID"
            ElseIf Left(mExpr, p - 1) = "ERPerson" Then
              xExpr = "IDWRPerson"
            ElseIf Left(mExpr, p - 1) = "ERDisability" Then
              xExpr = "IDWRDisability"
            ElseIf Left(mExpr, p - 1) = "ERJob" Then
              xExpr = "IDWRJob"
            ElseIf Left(mExpr, p - 1) = "ERPAYACCOUNT" Then
              xExpr = "IDWRPayAccount"
            ElseIf Left(mExpr, p - 1) = "WRPosition" Then
              xExpr = "IDERPosition"
            ElseIf Left(mExpr, p - 1) = "WRDivision" Then
              xExpr = "IDERDivision"
            ElseIf Left(mExpr, p - 1) = "WREmploymentAct" Then
              xExpr = "IDEREmploymentAct"
            ElseIf Left(mExpr, p - 1) = "WREmplFreeze" Then
              xExpr = "IDEREmplFreeze"
            Else
              xExpr = "ID" & Left(mExpr, p - 1)
            End If
          End If
        Else
          xExpr = mExpr
        End If
      Else
        xExpr = mExpr
      End If
    End Set
  End Property

  Public Property Mask() As String
    Get
      Dim x As String = ""
      ' Only check cells translate their mask, and they use the same "_" language key as Caption.
      If [CType] = cellTypes.ctCheck Then
        Mask = mMask
        If LangID <> 0 AndAlso mVTexts IsNot Nothing Then
          If mVTexts.Exists("_" & LangID) Then
            x = mVTexts("_" & LangID)(0)
          ElseIf LangID <> 4 AndAlso mVTexts.Exists("_" & 3) Then
            x = mVTexts("_" & 3)(0)
          End If
          If x <> "" Then
            Mask = x
          End If
        End If
      Else
        Mask = mMask
      End If
    End Get
    Set(value As String)
      If [CType] = cellTypes.ctCheck AndAlso LangID <> 0 Then
        If mMask = "" Then
          mMask = value
        Else
          AddLangString(value, LangID, False, True)
        End If

      Else
        mMask = value
      End If
    End Set
  End Property

  Public Property Caption() As String
    Get
      Dim x As String = ""
      ' A runtime caption overrides both the base caption and the translations, until the setter
      ' clears it.
      If RT_Caption <> "" Then
        Caption = RT_Caption
      Else
        Caption = mCaption
        If LangID <> 0 AndAlso mVTexts IsNot Nothing Then
          Dim Suffix As String = "_"
          If mVTexts.Exists(Suffix & LangID) Then
            x = mVTexts(Suffix & LangID)(0)
          ElseIf LangID <> 4 AndAlso mVTexts.Exists(Suffix & 3) Then
            x = mVTexts(Suffix & 3)(0)
          End If
          If x <> "" Then
            Caption = x
          End If
        End If
      End If
    End Get
    Set(value As String)
      RT_Caption = ""
      If LangID <> 0 Then
        If mCaption = "" Then
          mCaption = value
        Else
          AddLangString(value, LangID, False, True)
        End If

      Else
        mCaption = value
      End If
    End Set
  End Property

  Public Property LinkFilter() As String
    Get
      LinkFilter = LnkInfo.LinkFilter
    End Get
    Set(value As String)
      ' Because the comparison ignores case, a value that differs only in case is neither stored
      ' nor flags a refresh.
      If value <> LnkInfo.LinkFilter Then
        LnkInfo.LinkFilter = value
        needRefresh = True
      End If
    End Set
  End Property

  Public Property LinkOrder() As String
    Get
      LinkOrder = LnkInfo.LinkOrder
    End Get
    Set(value As String)
      If value <> LnkInfo.LinkOrder Then
        LnkInfo.LinkOrder = value
        needRefresh = True
      End If
    End Set
  End Property

  Public Property LinkQuery() As String
    Get
      LinkQuery = LnkInfo.LinkQuery
    End Get
    Set(value As String)
      LnkInfo.LinkQuery = value
    End Set
  End Property

  Public Property StyleInfo As CIStyle
    Get
      ' Created on first read, so merely reading this (or any Link* property through LnkInfo)
      ' makes GetScript emit the matching With block.
      If me_StyleInfo Is Nothing Then me_StyleInfo = New CIStyle
      StyleInfo = me_StyleInfo
    End Get
    Set(value As CIStyle)
      me_StyleInfo = value
    End Set
  End Property

  Public Property UFInfo As UFInfo
    Get
      If me_UFInfo Is Nothing Then me_UFInfo = New UFInfo
      UFInfo = me_UFInfo
    End Get
    Set(value As UFInfo)
      me_UFInfo = value
    End Set
  End Property

  Public Property LnkInfo As LinkInfo
    Get
      If me_LinkInfo Is Nothing Then me_LinkInfo = New LinkInfo
      LnkInfo = me_LinkInfo
    End Get
    Set(value As LinkInfo)
      me_LinkInfo = value
    End Set
  End Property

  Public Property LinkSAFIndex As String
    Get
      LinkSAFIndex = LnkInfo.FormSAFIndex
    End Get
    Set(value As String)
      LnkInfo.FormSAFIndex = value
    End Set
  End Property

  Public Property IDLinkForm() As Integer
    Get
      IDLinkForm = LnkInfo.FormID
    End Get
    Set(value As Integer)
    End Set
  End Property

  Public Property LinkFType As Integer
    Get
      LinkFType = LnkInfo.FormType
    End Get
    Set(value As Integer)
      LnkInfo.FormType = value
    End Set
  End Property

  'Een niet-zero LangID betekent dat de text in een taal is
  Public Property LangID() As Integer
    Get
      LangID = mLangID
    End Get
    Set(value As Integer)
      ' A changed language on a translated cell marks the suffix as stale with "*".
      If mLangID <> value And mTranslated <> cellTrans.ctrNone Then
        LangSuffix = "*"
      End If
      mLangID = value
    End Set
  End Property

  Public Property Translated As cellTrans
    Get
      Translated = mTranslated
    End Get
    Set(value As cellTrans)
      ' Turning translation off clears the suffix; changing to another mode marks it stale.
      If value = cellTrans.ctrNone Then
        LangSuffix = ""
      ElseIf value <> mTranslated Then
        LangSuffix = "*"
      End If
      mTranslated = value
    End Set
  End Property

  Public Property ObjectName As String
    Get
      ObjectName = mObjectName
    End Get
    Set(value As String)
      mObjectName = value
      ' Only a zero LinkTypes is replaced, so a value set before ObjectName is kept and one set
      ' after it wins.
      If LinkTypes = 0 Then 'default: multi select
        LinkTypes = 20480
      End If
    End Set
  End Property

  Public Function AddLangString(Text As String, LangID As Integer, Optional ButtonText As Boolean = False, Optional FromCode As Boolean = False) As Boolean
    Dim x As String

    If mVTexts Is Nothing Then mVTexts = New ValueTexts
    ' Calls from the property setters choose the key by ButtonText. Script replay passes FromCode
    ' False, so on a button cell every replayed text goes under "_b".
    If ButtonText OrElse (Not FromCode AndAlso [CType] = cellTypes.ctButton) Then
      x = "_b"
    Else
      x = "_"
    End If
    If mVTexts.Exists(x & LangID) Then
      mVTexts.Item(x & LangID)(0) = Text
    Else
      mVTexts.Add(x & LangID, Text, LangID)
    End If
  End Function

  ''' <summary>
  ''' Appends one statement for each setting that differs from its default, then returns the grown
  ''' text; sc is also updated in place.
  ''' </summary>
  Public Overrides Function GetScript(ByRef sc As String, Optional Tabs As Integer = 0) As String
    Dim AVT As ValueText, Suffix As String

    ' CType comes first because replaying the Expr and Mask statements branches on the cell type.
    ' The enum is stored as its number, so renumbering cellTypes would change what saved scripts
    ' mean.
    sc &= ML(".CType = " & CInt([CType]), Tabs)
    ' Raw base fields are written rather than the resolved getters, so replay restores the base
    ' strings and the AddLangString lines restore the translations.
    If mExpr <> "" Then sc &= ML(".Expr=" & CHQ(mExpr), Tabs)
    If Editable Then sc &= ML(".Editable=True", Tabs)
    If LOID <> 0 Then sc &= ML(".LOID=" & LOID, Tabs)
    If Valid <> "" Then sc &= ML(".Valid=" & CHQ(Valid), Tabs)
    If [When] <> "" Then sc &= ML(".When=" & CHQ([When]), Tabs)
    If OnGetStyle <> "" Then sc &= ML(".OnGetStyle=" & CHQ(OnGetStyle), Tabs)
    If Flags <> 0 Then sc &= ML(".Flags=" & Flags, Tabs)
    If mMask <> "" Then sc &= ML(".Mask=" & CHQ(mMask), Tabs)
    If Style <> "" Then sc &= ML(".Style=" & CHQ(Style), Tabs)
    If ButtonScript <> "" Then sc &= ML(".ButtonScript=" & CHQ(ButtonScript), Tabs)
    If FilterScript <> "" Then sc &= ML(".FilterScript=" & CHQ(FilterScript), Tabs)
    If FStyle <> "" Then sc &= ML(".FStyle=" & CHQ(FStyle), Tabs)
    If mSkip Then sc &= ML(".Skip=True", Tabs)
    If RefreshItems Then sc &= ML(".RefreshItems=True", Tabs)
    If Script <> "" Then sc &= ML(".Script=" & CHQ(Script), Tabs)
    If OnDisplay <> "" Then sc &= ML(".OnDisplay=" & CHQ(OnDisplay), Tabs)
    If Width <> 0 Then sc &= ML(".Width=" & Width, Tabs)
    ' Drop-down widths of 100 or less are not written.
    If DDWidth > 100 Then sc &= ML(".DDWidth=" & DDWidth, Tabs)
    If Height <> 0 Then sc &= ML(".Height=" & Height, Tabs)
    If mCaption <> "" Then sc &= ML(".Caption=" & CHQ(mCaption), Tabs)
    If Feature <> "" Then sc &= ML(".Feature=" & CHQ(Feature), Tabs)
    If NoUTFilter Then sc &= ML(".NoUTFilter=True", Tabs)
    If mVTexts IsNot Nothing Then
      ' The "_" or "_b" prefix is stripped and only the LangID is written; on replay the prefix is
      ' chosen again from the cell type.
      For Each AVT In mVTexts
        If Left(AVT.Key, 2) = "_b" Then
          Suffix = Mid(AVT.Key, 3)
        Else
          Suffix = Mid(AVT.Key, 2)
        End If
        sc &= ML(".AddLangString " & CHQ(AVT(0)) & ", " & Suffix, Tabs)
      Next AVT
    End If
    If Translated <> cellTrans.ctrNone Then sc &= ML(".Translated=" & CInt(Translated), Tabs)
    If Valuefilter <> "" Then sc &= ML(".ValueFilter=" & CHQ(Valuefilter), Tabs)
    If ScriptName <> "" Then sc &= ML(".ScriptName=" & CHQ(ScriptName), Tabs)
    If [CType] = cellTypes.ctList Then
      If ListLink <> "" Then sc &= ML(".ListLink=" & CHQ(ListLink), Tabs)
      If mListShow <> "" Then sc &= ML(".ListShow=" & CHQ(mListShow), Tabs)
      If ListSave <> "" Then sc &= ML(".ListSave=" & CHQ(ListSave), Tabs)
    End If
    ' Nested objects are written one indent deeper inside a With block; style and UF blocks are
    ' skipped when their object reports itself empty.
    If me_LinkInfo IsNot Nothing Then
      sc &= ML("With .LnkInfo", Tabs)
      sc = me_LinkInfo.GetScript(sc, Tabs + 1)
      sc &= ML("End With", Tabs)
    End If

    If me_StyleInfo IsNot Nothing AndAlso Not me_StyleInfo.bIsEmpty Then
      sc &= ML("With .StyleInfo", Tabs)
      sc = me_StyleInfo.GetScript(sc, Tabs + 1)
      sc &= ML("End With", Tabs)
    End If

    If me_UFInfo IsNot Nothing AndAlso Not me_UFInfo.bIsEmpty Then
      sc &= ML("With .UFInfo", Tabs)
      sc = me_UFInfo.GetScript(sc, Tabs + 1)
      sc &= ML("End With", Tabs)
    End If

    GetScript = sc
  End Function

  ''' <summary>
  ''' Builds the many-to-many field names once and caches them until Expr or Valuefilter changes. A
  ''' failing step is skipped and the cache flag is still set.
  ''' </summary>
  Private Sub Parse_NN_Field()
    On Error Resume Next
    'Haal relatietable, en identifying fields op voor huidige NN-veld (mExpr=NN-extern thuis)

    If m_NN_Parsed Then Exit Sub

    Dim NFD() As String = Split(mExpr, ".")
    Select Case UBound(NFD)
      ' Example: mExpr "Rel.Item.Name" with value filter "Active" gives DataFld
      ' "FILTER(Rel.Item.Name;Rel.Item.Active)", DataIDFld "FILTER(Rel.Item.ID;Rel.Item.Active)",
      ' RelTable "Rel", RelIDFld "FILTER(Rel.ID;Rel.Item.Active)" and RelNIDFld "IDItem".
      Case 1, 2
        NFD(UBound(NFD)) = mValueFilter
        Dim DF As String = Join(NFD, ".")
        NFD(UBound(NFD)) = "ID"
        Dim DFI As String = Join(NFD, ".")

        m_NN_DataFld = "FILTER(" & mExpr & ";" & DF & ")"
        m_NN_DataIDFld = "FILTER(" & DFI & ";" & DF & ")"

        m_NN_RelTable = NFD(0)
        m_NN_RelIDFld = "FILTER(" & m_NN_RelTable & ".ID;" & DF & ")"
        m_NN_RelNIDFld = "ID" & Split(mExpr, ".")(1)
      ' No dot (including an empty expression) or more than two dots: the expression and its
      ' derived xExpr are used directly, with no relation table.
      Case Else
        m_NN_DataFld = mExpr
        m_NN_DataIDFld = xExpr
        m_NN_RelTable = ""
        m_NN_RelIDFld = ""
        m_NN_RelNIDFld = ""
    End Select
    m_NN_Parsed = True
  End Sub

  Public ReadOnly Property NN_DataFld As String
    Get
      Parse_NN_Field()
      Return m_NN_DataFld
    End Get
  End Property

  Public ReadOnly Property NN_DataIDFld As String
    Get
      Parse_NN_Field()
      Return m_NN_DataIDFld
    End Get
  End Property

  Public ReadOnly Property NN_RelTable As String
    Get
      Parse_NN_Field()
      Return m_NN_RelTable
    End Get
  End Property

  Public ReadOnly Property NN_RelIDFld As String
    Get
      Parse_NN_Field()
      Return m_NN_RelIDFld
    End Get
  End Property

  Public ReadOnly Property NN_RelNIDFld As String
    Get
      Parse_NN_Field()
      Return m_NN_RelNIDFld
    End Get
  End Property

  Public Property Skip As Boolean
    Get
      On Error Resume Next

      ' A runtime skip value takes precedence; the setter changes only the stored flag, so the
      ' override holds until RTSkip is set back to Nothing.
      If Not IsNothing(RTSkip) Then
        Skip = RTSkip
      Else
        Skip = mSkip
      End If
    End Get
    Set(value As Boolean)
      mSkip = value
    End Set
  End Property

  Public Property ListShow As String
    Get
      ListShow = mListShow
      ' Only list cells that are translated and have a real "_???" suffix get it appended to the
      ' shown field.
      If [CType] = cellTypes.ctList AndAlso (Translated <> cellTrans.ctrNone AndAlso LangSuffix Like "_???") Then
        ListShow = mListShow & LangSuffix
      End If
    End Get
    Set(value As String)
      mListShow = value
    End Set
  End Property

  Public Property Valuefilter As String
    Get
      Return mValueFilter
    End Get
    Set(value As String)
      mValueFilter = value
      ' The value filter feeds the FILTER expressions, so the cached NN names must be rebuilt.
      m_NN_Parsed = False
    End Set
  End Property

  Public Property CellType As cellTypes
    Get
      CellType = [CType]
    End Get
    Set(value As cellTypes)
      [CType] = value
    End Set
  End Property

  ''' <summary>
  ''' Cells start visible; every other flag starts False.
  ''' </summary>
  Public Sub New()
    Visible = True
  End Sub

  Public Function Clone() As Cellinfo
    Dim Lid As Integer, OrgLid As SAFLanguageEnum
    Clone = New Cellinfo

    ' The clone starts with LangID 0, so its first Caption assignment sets the base caption;
    ' copying the table texts by key leaves this cell's LangID untouched.
    With Clone
      .AmountMode = AmountMode
      .ButtonScript = ButtonScript
      OrgLid = LangID

      ' The base caption is copied first, then each language's text from this cell's table, so
      ' this cell's LangID is left as it is.
      .Caption = mCaption
      ' Only "_" caption texts for LangIDs 3 to 8 are copied here.
      For Lid = 3 To 8 'LangEn To LangSe
        If mVTexts IsNot Nothing AndAlso mVTexts.Exists("_" & Lid) Then
          .AddLangString(mVTexts("_" & Lid)(0), Lid, False, True)
        End If
      Next
      .LangID = OrgLid

      .CDFilter = CDFilter
      .CDOrder = CDOrder
      .CostMode = CostMode
      ' CellType is set before Expr because the Expr setter branches on the cell type.
      .CellType = CellType
      .DataType = DataType
      .DataWidth = DataWidth
      .DDWidth = DDWidth
      .DefaultFolder = DefaultFolder
      .Description = Description
      .DispCType = DispCType
      .Dynamic = Dynamic
      .Editable = Editable
      .Expr = mExpr
      .Feature = Feature
      .FilterScript = FilterScript
      .Flags = Flags
      .forceEnter = forceEnter
      .FromList = FromList
      .FStyle = FStyle
      .Height = Height
      .IDLinkForm = IDLinkForm
      .InputFilter = InputFilter
      .InputFilterID = InputFilterID
      .ItemArray = ItemArray
      .LangID = LangID
      .LangSuffix = LangSuffix
      ' These assignments go into the clone's own LinkInfo and set its needRefresh. Both are
      ' replaced further down, by the LnkInfo copy and by the source's needRefresh.
      .LinkFilter = LinkFilter
      .LinkFType = LinkFType
      .LinkOrder = LinkOrder
      .LinkQuery = LinkQuery
      .LinkSAFIndex = LinkSAFIndex
      .LinkTypes = LinkTypes
      .ListLink = ListLink
      .ListSave = ListSave
      .ListShow = ListShow
      .LnkInfo = LnkInfo.Clone
      .Mask = Mask
      .needRefresh = needRefresh
      .NoUTFilter = NoUTFilter
      .ObjectName = ObjectName
      .OnDisplay = OnDisplay
      .OnGetStyle = OnGetStyle
      .RefreshItems = RefreshItems
      .Required = Required
      .RowFilter = RowFilter
      .RT_Caption = RT_Caption
      .RT_DDWidth = RT_DDWidth
      .RTLocked = RTLocked
      .RTSkip = RTSkip
      .Script = Script
      .ScriptName = ScriptName
      .selectFolders = selectFolders
      .showIDFields = showIDFields
      .Shrink = Shrink
      ' The resolved value, which honours RTSkip, becomes the clone's stored flag.
      .Skip = Skip
      .SkipN1 = SkipN1
      .Style = Style
      .StyleInfo = StyleInfo.Clone
      .TempCType = TempCType
      .Text = Text
      ' Assigned after LangSuffix, so a translated source gives the clone the stale marker "*" in
      ' place of the copied suffix.
      .Translated = Translated
      .UFInfo = UFInfo.Clone
      .Valid = Valid
      .Value = Value
      .Valuefilter = Valuefilter
      .When = [When]
      .Width = Width
      .Visible = Visible
      .xExpr = xExpr
    End With
  End Function

  <Guid("2A07B70D-6991-4EA5-927E-43715C39DC68")> Public Enum cellTrans
    ctrNone = 0
    ctrOnRead = 1
    ctrOnRW = 2
  End Enum

  ''' <summary>
  ''' Stored in scripts as numbers by GetScript, so existing values must keep their numbers.
  ''' </summary>
  <Guid("6638BDAD-237D-4A9B-A370-CB640FD66C74")> Public Enum cellTypes
    ctText = 0
    ctData = 1
    ctYesNo = 2
    ctScript = 3
    ctLink = 4
    ctList = 5
    ctLList = 6
    ctDLink = 7
    ctCombo = 8
    ctCheck = 9
    ctMemo = 10
    ctStruct = 11
    ctCurData = 12
    ctCurCode = 13
    ctMLink = 14
    ctFile = 15
    ctComboFind = 16
    ctComboValues = 17
    ctRefCurData = 18
    ctURL = 19
    ctNNLink = 20
    ctNNData = 21
    ctFolder = 22
    ctButton = 23
    ctBookmark = 24
    CTObject = 25
    ctObjectPart = 26
    ctCrossTab = 27
    ctColor = 28
    ctFileInDatabase = 29
  End Enum
End Class
