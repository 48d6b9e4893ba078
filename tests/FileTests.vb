''' <summary>J5: the document's files in the viewer, dropping, deleting and following a comment row.</summary>
Public Class FileTests

    ''' <summary>The key the viewer shows for a file name.</summary>
    Private Shared Function KeyOf(host As HostRun, name As String) As String
        ' Takes the first file whose name matches exactly; First throws when none does.
        Return host.Form.Files.Cast(Of Mellaria.SAF.ScriptProxy.FileInfo).First(Function(f) f.FileName = name).FileKey
    End Function

    <Fact>
    Public Sub TheViewer_ListsTheDocumentsFileAndItsCommentFiles()
        Dim host As New HostRun()
        Dim shown As String = host.Run("open SDInvoice 1", "files")
        ' The header file's key is 1_idsaffile1, and a comment file's key is b followed by digits.
        Assert.Matches("files: 1_idsaffile1=invoice.pdf, b\d+=delivery.pdf", shown)
        ' The viewer's first file is the same object as the first entry of the SAFFileSources
        ' value.
        Assert.Same(host.Form.Files(0), DirectCast(host.Form.Proxy.Values("SAFFileSources"), Object())(0))
    End Sub

    <Fact>
    Public Sub ADroppedFile_BecomesACommentFileRow_AndTheActiveFile()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "note.txt")
        IO.File.WriteAllText(file, "hello")
        Dim host As New HostRun()
        Dim shown As String = host.Run("open SDInvoice 1", "drop " & file, "files", "save")
        Assert.Contains("Doc_FileDropped = True", shown)
        Assert.Matches("active file b\d+", shown)
        ' After saving, the dropped file is comment row 2 of type 1 on document 1, joined to a
        ' SAFFile whose path contains note.txt.
        Assert.Contains("note.txt", host.Run("sql SELECT F.FilePath FROM GRCommentFiles C INNER JOIN SAFFile F ON C.IDSAFFile = F.ID WHERE C.IDDoc = 1 AND C.idgrcommenttype = 1 AND C.ID = 2"))
        ' With the header file cleared, dropping onto Header gives False.
        Assert.Contains("Doc_FileDropped = False", New HostRun("UPDATE SDInvoice SET IDSAFFile = 0").Run("open SDInvoice 1", "drop " & file & " Header"))
    End Sub

    <Fact>
    Public Sub DeletingAFile_RemovesIt_AndOneWithoutANameIsRefused()
        Dim host As New HostRun("UPDATE SAFFile SET FileName = '' WHERE ID = 2")
        host.Run("open SDInvoice 1", "files")
        ' Deleting the header file's key clears IDSAFFile to 0, while the file whose name the
        ' UPDATE blanked can't be deleted.
        Dim shown As String = host.Run("delfile 1_idsaffile1", "delfile " & KeyOf(host, ""))
        Assert.Contains("file deleted 1_idsaffile1", shown)
        Assert.Contains("message: This file is not deletable", shown)
        Assert.Equal(0, host.Form.DocData("IDSAFFile"))
        ' After save and reopen no idsaffile key is listed, so the deletion was stored.
        Assert.DoesNotContain("idsaffile", host.Run("save", "open SDInvoice 1", "files"))
    End Sub

    <Fact>
    Public Sub ALinkedFile_IsDeleted_AndItsCommentRowGoesOnSave()
        ' A comment row with IDSAFFile 0 and only a path, which the viewer lists under that path.
        Dim host As New HostRun("INSERT INTO GRCommentFiles VALUES (2, 1, 1, 0, '/scans/plan.pdf', 'Plan')")
        host.Run("open SDInvoice 1", "files")
        Assert.Contains("file deleted", host.Run("delfile " & KeyOf(host, "/scans/plan.pdf"), "save"))
        Assert.DoesNotContain("plan.pdf", host.Run("sql SELECT * FROM GRCommentFiles"))
    End Sub

    <Fact>
    Public Sub MovingToACommentRow_MakesItsFileActive()
        Dim host As New HostRun()
        host.Run("open SDInvoice 1", "files")
        ' Moving to the first GRCommentFiles row and calling WFileRow makes delivery.pdf's key the
        ' active file.
        Assert.Contains("active file " & KeyOf(host, "delivery.pdf"), host.Run("row GRCommentFiles 1", "call WFileRow"))
    End Sub

End Class
