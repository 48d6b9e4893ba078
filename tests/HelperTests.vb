Imports Mellaria.SAF.ScriptProxy

''' <summary>The helpers scripts create: value lists.</summary>
Public Class HelperTests

    <Fact>
    Public Sub ValueTexts_ValueOfText_And_RealValuesForText()
        ' Codes map to texts: C to Set, D to Particular, S to Service.
        Dim vt As New ValueTexts
        vt.Add("C", "Set")
        vt.Add("D", "Particular")
        vt.Add("S", "Service")
        ' Looking a text up ignores case, so particular finds D; an unknown text gives Nothing.
        Assert.Equal("D", vt.Value("particular"))
        Assert.Null(vt.Value("None"))
        ' The texts matched by s are Set and Service; with a field name the codes come back as
        ' OR-ed comparisons after a leading space, without one as a comma list, and a text
        ' matching nothing comes back as given.
        Assert.Equal(" CompletionType='C' or CompletionType='S'", vt.GetRealValuesForText("s", "CompletionType"))
        Assert.Equal("C,S", vt.GetRealValuesForText("S"))
        Assert.Equal("X", vt.GetRealValuesForText("X"))
        ' Indexing by code gives an item whose first element is the text.
        Assert.Equal("Set", vt("C")(0))
    End Sub

End Class

''' <summary>J51, J53, J54: the settings tree, the line buffer and the messages.</summary>
Public Class TextHelperTests

    <Fact>
    Public Sub ASettingsText_IsReadIntoItems_AndWrittenBackTheSame()
        ' Under the section line, * holds the section's own value and Shade a sub-item; #1 and #0
        ' are the checked flags, read because UseCheckedAttribute is on.
        Dim source As String = "[Color]" & vbCrLf & "*=Red#1" & vbCrLf & "Shade=Dark#0" & vbCrLf
        Dim items As New DVItems With {.UseCheckedAttribute = True}
        ' The comment and blank line before the first section are accepted but not written back,
        ' which is why ToString equals the source alone.
        Assert.True(items.Create("; before any section" & vbCrLf & vbCrLf & source))
        ' Section names are matched without regard to case.
        Assert.Equal("Red", items("color").Value)
        Assert.True(items("Color").Checked)
        Assert.Equal("Dark", items("Color").SubItems("Shade").Value)
        Assert.False(items("Color").SubItems("Shade").Checked)
        Assert.Equal(source, items.ToString())
        ' The clone is independent: removing Color from the original leaves the copy's text whole.
        Dim copy As DVItems = items.Clone()
        items.Remove("Color")
        Assert.Equal(source, copy.ToString())
        Dim host As New HostRun()
        ' Created by name through the host, Add puts 10 as the * value of a new Size section.
        Assert.Contains("DV.ToString = [Size]" & vbCrLf & "*=10" & vbCrLf, host.Run("new DV DVItems_NET.DVItems", "call DV.Add Size 10", "call DV.ToString False"))
    End Sub

    <Fact>
    Public Sub DefaultValues_AreWrittenWhenAsked()
        Dim items As New DVItems
        ' Passing True marks the values read as defaults, which ToString leaves out unless it is
        ' also given True.
        items.Create("[Size]" & vbCrLf & "*=12", True)
        Assert.Equal("[Size]" & vbCrLf, items.ToString())
        Assert.Equal("[Size]" & vbCrLf & "*=12" & vbCrLf, items.ToString(True))
    End Sub

    <Fact>
    Public Sub ASubItemLineWithoutEquals_StopsTheRead_KeepingWhatWasRead()
        Dim items As New DVItems
        ' The line without = makes Create return False and stops the read, so A is kept and B is
        ' never read.
        Assert.False(items.Create("[A]" & vbCrLf & "*=1" & vbCrLf & "broken" & vbCrLf & "[B]" & vbCrLf & "*=2"))
        Assert.Equal("1", items("A").Value)
        Assert.False(items.Exists("B"))
    End Sub

    <Fact>
    Public Sub ALineBuffer_AddsReadsAndSplitsItsText()
        Dim host As New HostRun()
        ' Text takes a 1-based index, so Text 2 is the second line added.
        Dim shown As String = host.Run("new SA StringArray_NET.StringArray", "call SA.Add one", "call SA.Add two", "call SA.Text 2", "call SA.Count")
        Assert.Contains("SA.Text = two", shown)
        Assert.Contains("SA.Count = 2", shown)
        Dim lines As New StringArray
        lines.Text = "a" & vbCrLf & "b"
        lines.Text(5) = "e"
        Assert.Equal(5, lines.Count)
        Assert.True(lines.Text(4) = "")
        Assert.Equal("", lines.Text(9))
        ' Read as one text, every line is followed by a CRLF.
        Assert.Equal("a" & vbCrLf & "b" & vbCrLf & vbCrLf & vbCrLf & "e" & vbCrLf, lines.Text)
        ' Feeding that text back adds no empty line for the final CRLF, so the count stays 5.
        lines.Text = lines.Text
        Assert.Equal(5, lines.Count)
    End Sub

    <Fact>
    Public Sub AddingAfterATextOfOneOrElevenLines_Works()
        Dim lines As New StringArray
        lines.Text = "first"
        lines.Add("second")
        Assert.Equal("first" & vbCrLf & "second" & vbCrLf, lines.Text)
        lines.Text = String.Join(vbCrLf, Enumerable.Range(1, 11).Select(Function(i) CStr(i)))
        lines.Add("12")
        Assert.Equal("12", lines.Text(12))
    End Sub

    <Fact>
    Public Sub Messages_ComeInTheHostsLanguage_WithTheirValuesInOrder()
        Dim host As New HostRun("INSERT INTO SAFUserOption VALUES (0, 'SAF', 'Language', 3)")
        ' The host's language option changes the menu text, and the SStr call below gets the same
        ' language without being passed it, so the language is shared state.
        Assert.Contains("menu: Allahindlus summast -> @ComputePercentAmount", host.Run("open SDInvoice 1"))
        Assert.Equal("Jääk 5, kriitiline 2", UIStrings.SStr(UIStrings.safStrings.str_CriticalAmount, 5, 2))
        ' With saflangRussian the text comes out in English.
        UIStrings.gSAFLanguage = Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.saflangRussian
        Assert.Equal("On hand 5, critical 2", UIStrings.SStr(UIStrings.safStrings.str_CriticalAmount, 5, 2))
        ' A value not passed leaves its place empty.
        Assert.Equal("On hand 5, critical ", UIStrings.SStr(UIStrings.safStrings.str_CriticalAmount, 5))
        ' str_Last and a number past the table both give an empty string.
        Assert.Equal("", UIStrings.SStr(UIStrings.safStrings.str_Last))
        Assert.Equal("", UIStrings.SStr(CType(500, UIStrings.safStrings)))
        ' gSAFLanguage is shared, so it is put back to English for the tests that follow.
        UIStrings.gSAFLanguage = Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.saflangEnglish
    End Sub

End Class
