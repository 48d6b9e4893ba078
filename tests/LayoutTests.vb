Imports Mellaria.SAF.ScriptProxy

''' <summary>J47–J50: layout records write themselves as script text, serve texts per language, derive values and copy themselves.</summary>
Public Class LayoutTests

    ''' <summary>A data cell with a link and a style, built as the host's form designer builds it.</summary>
    Private Shared Function CustomerCell() As Cellinfo
        ' The values set here are exactly the ones CustomerScript lists, so the two must change
        ' together. LnkInfo and StyleInfo are written through without being assigned, so a new
        ' Cellinfo must already hold both objects or these lines would fail on Nothing.
        Dim ci As New Cellinfo With {.CellType = Cellinfo.cellTypes.ctData, .Expr = "Order.Customer.Name", .Width = 80, .Caption = "Customer"}
        ci.AddLangString("Klient", 4)
        ci.LnkInfo.LinkName = "Cust"
        ci.StyleInfo.FontBold = True
        ci.StyleInfo.FontSize = 8.5
        Return ci
    End Function

    ''' <summary>
    ''' This is the text GetScript is expected to give at indent 1: one tab before each member, and
    ''' one more inside each nested With block. Spacing is compared exactly: ".CType = 1" has spaces
    ''' around the equals sign and the other members have none. Only set values appear, in the order
    ''' type, expression, width, caption, language texts, link, style.
    ''' </summary>
    Private Const CustomerScript As String = vbTab & ".CType = 1" & vbCrLf & vbTab & ".Expr=""Order.Customer.Name""" & vbCrLf & vbTab & ".Width=80" & vbCrLf &
        vbTab & ".Caption=""Customer""" & vbCrLf & vbTab & ".AddLangString ""Klient"", 4" & vbCrLf &
        vbTab & "With .LnkInfo" & vbCrLf & vbTab & vbTab & ".LinkName=""Cust""" & vbCrLf & vbTab & "End With" & vbCrLf &
        vbTab & "With .StyleInfo" & vbCrLf & vbTab & vbTab & ".FontBold=True" & vbCrLf & vbTab & vbTab & ".FontSize=8.5" & vbCrLf & vbTab & "End With" & vbCrLf

    <Fact>
    Public Sub ACellWritesOnlyItsSetValues_AsScriptText()
        ' The host builds the same cell as CustomerCell through command lines: "new" creates an
        ' object, "let" sets a member and "call" invokes one. The last command passes an empty
        ' quoted string and indent 1 to GetScript.
        Dim host As New HostRun()
        Dim shown As String = host.Run("new CI Cellinfo_NET.Cellinfo", "let CI.CellType 1", "let CI.Expr Order.Customer.Name", "let CI.Width 80", "let CI.Caption Customer",
                                       "call CI.AddLangString Klient 4", "new L CI.LnkInfo", "let L.LinkName Cust", "new S CI.StyleInfo", "let S.FontBold True", "let S.FontSize 8.5",
                                       "call CI.GetScript """" 1")
        ' Line breaks are normalised on both sides, so the comparison holds whichever newline the
        ' host writes after "CI.GetScript = ".
        Assert.Contains("CI.GetScript = " & CustomerScript.Replace(vbCrLf, Environment.NewLine), shown.Replace(vbCrLf, Environment.NewLine))
        Dim sc As String = ""
        ' A default cell writes only its type line with value 0. Unset members are left out rather
        ' than written with default values.
        Assert.Equal(vbTab & ".CType = 0" & vbCrLf, New Cellinfo().GetScript(sc, 1))
    End Sub

    <Fact>
    Public Sub Containers_NestTheirRecords_AndDeclareTheirVariablesOnce()
        ' The form holds a 1×1 cell grid, and its browser holds one cell followed by a Nothing
        ' slot. A sheet inside an MDInfo follows, so that two top-level records are written into
        ' one string.
        Dim form As New DSInfo With {.lID = 7}
        form.sCaption = "Head"
        form.aCells = New Object(0, 0) {{CustomerCell()}}
        Dim brow As New BrowInfo With {.Caption = "Rows", .RowHeight = 12.5}
        brow.CIArray = New Object() {New Cellinfo With {.Expr = "Quantity"}, Nothing}
        form.aBrow = New Object() {brow}
        Dim sheet As New SheetInfo With {.sCaption = "Sheet"}
        Dim md As New MDInfo With {.aSI = New Object() {sheet}}
        Dim sc As String = ""
        ' Both calls write into the same sc, the form at indent 1 and the MD record at indent 0.
        ' The assertions below read sc afterwards, so GetScript adds its text to the string that
        ' is passed in.
        form.GetScript(sc, 1)
        md.GetScript(sc, 0)
        For Each declaration As String In {"Dim MDVar As Variant", "Dim SI As Object", "Dim DSVar As Variant", "Dim CI As Object", "Dim aVar As Variant", "Dim BI As Object"}
            ' Splitting on a text that occurs n times gives n+1 parts. A single occurrence gives 2
            ' parts, so the count is 1. The trailing vbCrLf makes each match a whole declaration
            ' line.
            Assert.Equal(1, Split(sc, declaration & vbCrLf).Length - 1)
            ' Each declaration must come before the first "On Error Resume Next" anywhere in sc,
            ' even though two containers wrote into it.
            Assert.True(sc.IndexOf(declaration) < sc.IndexOf("On Error Resume Next"))
        Next
        ' A grid made with New Object(0, 0) is re-dimensioned with the same upper bounds in the
        ' script.
        Assert.Contains(vbTab & "ReDim DSVar(0,0)" & vbCrLf, sc)
        ' A cell inside the form is written at one tab with its members one tab deeper, which is
        ' indent + 1 for a form written at indent 1.
        Assert.Contains(vbTab & "Set CI = New Cellinfo" & vbCrLf & vbTab & "With CI" & vbCrLf & vbTab & vbTab & ".CType = 1" & vbCrLf, sc)
        Assert.Contains(vbTab & vbTab & ".FontSize=8.5" & vbCrLf, sc)
        Assert.Contains(".RowHeight = 12.5", sc)
        ' The browser is stored as element 0 of aVar. No aVar(1) assignment may appear in the
        ' script.
        Assert.Contains("Set aVar(0) = BI", sc)
        Assert.DoesNotContain("Set aVar(1)", sc)
        ' At indent 0 the Set, With and On Error lines carry no tab, and the members inside the
        ' With block carry one.
        Assert.Contains("Set SI = New SheetInfo" & vbCrLf & "With SI" & vbCrLf & "On Error Resume Next" & vbCrLf & vbTab & ".sCaption = ""Sheet""", sc)
        ' The MD script ends by handing the finished array to .aSI, so every sheet is built before
        ' the assignment.
        Assert.EndsWith(".aSI = MDVar" & vbCrLf, sc)
    End Sub

    <Fact>
    Public Sub TextsPerLanguage_FallBackToEnglishAndThenTheBaseText()
        Dim host As New HostRun()
        ' Base text "Base", language 3 "English", language 4 "Eesti". LangID 4 reads "Eesti".
        ' LangID 5 has no text and falls back to the language-3 text instead of the base text.
        Dim shown As String = host.Run("new CI Cellinfo_NET.Cellinfo", "let CI.Caption Base", "call CI.AddLangString English 3", "call CI.AddLangString Eesti 4",
                                       "let CI.LangID 4", "call CI.Caption", "let CI.LangID 5", "call CI.Caption")
        Assert.Contains("CI.Caption = Eesti", shown)
        Assert.Contains("CI.Caption = English", shown)
        ' The initializer sets Caption before LangID, so "Base" is stored as the base text. With
        ' LangID 4 and no language texts, reading the caption gives the base text back.
        Dim ci As New Cellinfo With {.Caption = "Base", .LangID = 4}
        Assert.Equal("Base", ci.Caption)
        ' Setting Caption while LangID is 4 stores the language-4 text. A second set replaces it,
        ' so only "Eesti 2" is read back.
        ci.Caption = "Eesti"
        ci.Caption = "Eesti 2"
        Assert.Equal("Eesti 2", ci.Caption)
        ' LangID 0 reads the base text, which the two language-4 writes left untouched.
        ci.LangID = 0
        Assert.Equal("Base", ci.Caption)
        ' LangID is set before Caption here. Reading with LangID 6 gives the language-3 text
        ' "Read", while LangID 4 gives the text that was assigned through Caption.
        Dim brow As New BrowInfo With {.LangID = 6}
        brow.Caption = "Rows"
        brow.AddLangString("Read", 3)
        Assert.Equal("Read", brow.Caption)
        brow.LangID = 4
        Assert.Equal("Rows", brow.Caption)
        Dim check As New Cellinfo With {.CellType = Cellinfo.cellTypes.ctCheck, .Mask = "Yes;No"}
        check.AddLangString("Jah;Ei", 4)
        check.LangID = 4
        Dim sc As String = ""
        ' The check cell's script keeps its base mask "Yes;No" even though LangID 4 has its own
        ' mask text.
        Assert.Contains(".Mask=""Yes;No""", check.GetScript(sc))
        Assert.Equal("Text", New UFInfo With {.sType = UFInfo.ODTypes.sTextEditor}.Value)
    End Sub

    <Fact>
    Public Sub DerivedValues_OfACell_ALink_AStyleAndABrowser()
        ' A two-step path gives the first part plus ".ID" ("Order.Customer.Name" to "Order.ID"). A
        ' one-step path gives "ID" plus the first part ("Customer.Name" to "IDCustomer"). A name
        ' starting with @ stays as it is.
        Assert.Equal("Order.ID", New Cellinfo With {.Expr = "Order.Customer.Name"}.xExpr)
        Assert.Equal("IDCustomer", New Cellinfo With {.Expr = "Customer.Name"}.xExpr)
        Assert.Equal("@Total", New Cellinfo With {.Expr = "@Total"}.xExpr)
        ' For a currency cell with AmountMode "Base", Expr comes back with the mode appended:
        ' "Doc.Amount" becomes "Doc.AmountBase".
        Assert.Equal("Doc.AmountBase", New Cellinfo With {.CellType = Cellinfo.cellTypes.ctCurData, .AmountMode = "Base", .Expr = "Doc.Amount"}.Expr)
        Dim three As New Cellinfo With {.Expr = "Rel.Item.Name", .Valuefilter = "Active"}
        ' NN_DataFld wraps the expression in FILTER(expression;filter path). The filter path
        ' replaces the last part with Valuefilter: "Rel.Item.Name" gives "Rel.Item.Active".
        Assert.Equal("FILTER(Rel.Item.Name;Rel.Item.Active)", three.NN_DataFld)
        Assert.Equal("IDItem", three.NN_RelNIDFld)
        ' NN_RelNIDFld takes the part before the last one and prefixes "ID". "Rel.Item.Name" gives
        ' "IDItem" and "Rel.Name" gives "IDName".
        Assert.Equal("IDName", New Cellinfo With {.Expr = "Rel.Name", .Valuefilter = "Active"}.NN_RelNIDFld)
        Dim ci As New Cellinfo
        ci.LinkFilter = "X=1"
        ' needRefresh is cleared by hand, so only the following assignments can set it. Assigning
        ' the same filter leaves it False, and a different filter sets it True.
        ci.needRefresh = False
        ci.LinkFilter = "X=1"
        Assert.False(ci.needRefresh)
        ci.LinkFilter = "X=2"
        Assert.True(ci.needRefresh)
        Assert.Equal("Cust", CStr(New LinkInfo With {.LinkName = "Cust"}.Value))
        ' Once RTFormID is set, Value gives an empty string instead of the link name.
        Assert.Equal("", New LinkInfo With {.LinkName = "Cust", .RTFormID = 3}.Value)
        Dim style As New CIStyle With {.RTBackColor = 255}
        ' Until BackColor is assigned it reads RTBackColor. After assignment it reads the assigned
        ' value.
        Assert.Equal(255, style.BackColor)
        style.BackColor = 10
        Assert.Equal(10, style.BackColor)
        ' Counting stops at the Nothing. Two cells come before it, so the cell after it is not
        ' counted and ColCount is 2.
        Assert.Equal(2, New BrowInfo With {.CIArray = New Object() {New Cellinfo, New Cellinfo, Nothing, New Cellinfo}}.ColCount)
    End Sub

    <Fact>
    Public Sub ACopy_WritesTheSameScript_AndLeavesTheOriginalUnchanged()
        Dim original As Cellinfo = CustomerCell()
        ' The original gets a second language text, a translation mode, LangID 4 and a suffix.
        ' Clone then has to carry state beyond what CustomerCell sets.
        original.AddLangString("Customer EN", 3)
        original.Translated = Cellinfo.cellTrans.ctrOnRead
        original.LangID = 4
        original.LangSuffix = "_EST"
        Dim before As String = ""
        original.GetScript(before, 1)
        Dim copy As Cellinfo = original.Clone()
        Dim copied As String = ""
        copy.GetScript(copied, 1)
        Dim after As String = ""
        original.GetScript(after, 1)
        ' The copy's script must have the same lines as the original's, in any order. The
        ' original's own script must be unchanged to the character.
        Assert.Equal(Sorted(before), Sorted(copied))
        Assert.Equal(before, after)
        ' The original keeps its LangID and LangSuffix after being cloned and written out.
        Assert.Equal(4, original.LangID)
        Assert.Equal("_EST", original.LangSuffix)
        ' The copy carries the language texts, so switching it to language 3 reads "Customer EN".
        copy.LangID = 3
        Assert.Equal("Customer EN", copy.Caption)
    End Sub

    <Fact>
    Public Sub QuotesAndLineBreaksInATextValue_StayInsideItsLiteral()
        Dim text As String = "MsgBox ""Hi""" & vbCrLf & "Exit Sub"
        ' Quotes are doubled and the line break becomes a concatenation with vbCrLf. MsgBox "Hi",
        ' a break, then Exit Sub turns into "MsgBox ""Hi""" & vbCrLf & "Exit Sub".
        Dim literal As String = """MsgBox """"Hi""""" & """ & vbCrLf & """ & "Exit Sub"""
        Dim sc As String = ""
        Call New Cellinfo With {.Script = text}.GetScript(sc)
        Call New CSInfo With {.sScript = text}.GetScript(sc)
        Call New DSInfo With {.sExpr = text}.GetScript(sc)
        Call New BrowInfo With {.Expr = text}.GetScript(sc)
        Call New SheetInfo With {.sScript = text}.GetScript(sc)
        ' Cellinfo writes ".Script=" without spaces, while the other records write their member
        ' with " = ".
        For Each member As String In {".Script=", ".sScript = ", ".sExpr = ", ".Expr = "}
            Assert.Contains(member & literal & vbCrLf, sc)
        Next
        ' The ".sScript = " member is expected twice, once from CSInfo and once from SheetInfo.
        Assert.Equal(2, Split(sc, ".sScript = " & literal).Length - 1)
    End Sub

    Private Shared Function Sorted(script As String) As String()
        ' The script is split on vbCrLf and the lines sorted, so two scripts compare equal when
        ' they hold the same lines in a different order.
        Dim lines() As String = Split(script, vbCrLf)
        Array.Sort(lines)
        Return lines
    End Function

    <Fact>
    Public Sub AStyleCopy_KeepsUnsetFlags_AndHeadColoursCount()
        Dim style As New CIStyle With {.RTFontBold = True}
        ' A bold flag set only at run time survives Clone and is read back through FontBold.
        Assert.True(style.Clone().FontBold)
        Assert.False(New CIStyle With {.HeadBackColor = 5}.bIsEmpty)
        Assert.True(New CIStyle().bIsEmpty)
        Dim sc As String = ""
        ' The two head colours are written in order, background then foreground, each on its own
        ' line.
        Assert.Equal(".HeadBackColor=5" & vbCrLf & ".HeadForeColor=6" & vbCrLf, New CIStyle With {.HeadBackColor = 5, .HeadForeColor = 6}.GetScript(sc))
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' FontSize must still be written with a decimal point under a culture that uses a
            ' comma. The Finally block restores the thread culture so later tests are not
            ' affected.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            sc = ""
            Assert.Equal(".FontSize=8.5" & vbCrLf, New CIStyle With {.FontSize = 8.5}.GetScript(sc))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

End Class
