''' <summary>J55: the open, save, folder, colour and font dialogs, created by full name and answered by the user's queued answers.</summary>
Public Class DialogTests

    ''' <summary>
    ''' Repeated calls give the same path, since CreateDirectory accepts an existing folder and
    ''' WriteAllText overwrites the file, so the asserts call it again to build expected paths.
    ''' </summary>
    Private Shared Function Folder() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "dialogtest")
        IO.Directory.CreateDirectory(dir)
        IO.File.WriteAllText(IO.Path.Combine(dir, "a.txt"), "a")
        Return dir
    End Function

    Private Shared Function Dialog(ParamArray Lines() As String) As String
        Dim host As New HostRun()
        ' Each call starts a new host, creates the dialog object by its full name as FD and points
        ' it at the folder before running the given lines.
        Return host.Run({"new FD Mellaria.SAF.ScriptProxy.clsFileDialog", "let FD.InitDir " & Folder()}.Concat(Lines).ToArray())
    End Function

    <Fact>
    Public Sub TheOpenDialog_ReturnsTheChosenFile_AndCancelGivesZero()
        ' Answer 1 accepts the dialog and answer 2 cancels it; ShowOpen returns 1 or 0
        ' accordingly.
        Dim shown As String = Dialog("let FD.Filter ""Text|*.txt""", "let FD.DialogTitle ""Pick a file""", "let FD.fileName a.txt", "answer 1", "call FD.ShowOpen Nothing",
                                     "call FD.fileName", "call FD.Path", "answer 2", "call FD.ShowOpen Nothing", "call FD.DialogCanceled")
        Assert.Contains("dialog: Pick a file -> OK", shown)
        Assert.Contains("FD.ShowOpen = 1", shown)
        ' The chosen name comes back as a full path joined to the initial folder.
        Assert.Contains("FD.fileName = " & IO.Path.Combine(Folder(), "a.txt"), shown)
        ' On Linux the folder is not found: Path looks for "\".
        Assert.Contains("FD.Path = (nothing)", shown)
        Assert.Contains("FD.ShowOpen = 0", shown)
        Assert.Contains("FD.DialogCanceled = True", shown)
    End Sub

    <Fact>
    Public Sub TheSaveAndFolderDialogs_ReturnTheNameAndTheFolder()
        Dim shown As String = Dialog("let FD.fileName new.txt", "answer 1", "call FD.ShowSave Nothing", "call FD.fileName", "answer 1", "call FD.ShowOpenFolder Nothing", "call FD.Folder")
        Assert.Contains("FD.ShowSave = 1", shown)
        Assert.Contains("FD.fileName = " & IO.Path.Combine(Folder(), "new.txt"), shown)
        Assert.Contains("FD.ShowOpenFolder = 1", shown)
        Assert.Contains("FD.Folder = " & Folder(), shown)
    End Sub

    <Fact>
    Public Sub TheColourAndFontDialogs_ReturnTheChoice_AndKeepItOnCancel()
        Dim shown As String = Dialog("let FD.Color 255", "answer 1", "call FD.ShowColor Nothing", "call FD.Color", "answer 2", "call FD.ShowColor Nothing", "call FD.DialogCanceled",
                                     "call FD.Color", "answer 1", "call FD.ShowFont Nothing", "call FD.DialogCanceled")
        ' Color is read twice and is 255 both times, after OK and after a cancel that keeps the
        ' earlier choice; the split count minus one is the number of matches.
        Assert.Equal(2, Split(shown, "FD.Color = 255").Length - 1)
        Assert.Contains("FD.DialogCanceled = True", shown)
        ' The font dialog accepted last sets DialogCanceled back to False after the earlier
        ' cancel.
        Assert.EndsWith("FD.DialogCanceled = False" & Environment.NewLine, shown)
    End Sub

End Class
