Imports Mellaria.SAF.ScriptProxy

''' <summary>The helpers scripts create: value lists.</summary>
Public Class HelperTests

    <Fact>
    Public Sub ValueTexts_ValueOfText_And_RealValuesForText()
        Dim vt As New ValueTexts
        vt.Add("C", "Set")
        vt.Add("D", "Particular")
        vt.Add("S", "Service")
        Assert.Equal("D", vt.Value("particular"))
        Assert.Null(vt.Value("None"))
        Assert.Equal(" CompletionType='C' or CompletionType='S'", vt.GetRealValuesForText("s", "CompletionType"))
        Assert.Equal("C,S", vt.GetRealValuesForText("S"))
        Assert.Equal("X", vt.GetRealValuesForText("X"))
        Assert.Equal("Set", vt("C")(0))
    End Sub

End Class
