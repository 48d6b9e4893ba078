Imports Mellaria.SAF.ScriptProxy
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>J32–J46: what a script asks of the host through the form's proxy, and the callbacks.</summary>
Public Class BridgeTests

    ''' <summary>
    ''' Each hosted test starts here: the SQL statements go to HostRun's constructor, and "open
    ''' SDInvoice 1" opens invoice 1 so that the script calls on Doc have an open form. The registry
    ''' test passes an UPDATE and an INSERT that its later asserts rely on.
    ''' </summary>
    Private Shared Function Opened(ParamArray SQL() As String) As HostRun
        Dim host As New HostRun(SQL)
        host.Run("open SDInvoice 1")
        Return host
    End Function

    <Fact>
    Public Sub DataObjects_AreAskedOnce_AndCachedUnderAnyCase()
        Dim host As HostRun = Opened()
        ' Run returns the printed output, in which a script call shows up as "name = result", so
        ' every check matches a line with Contains.
        Assert.Contains("Doc.Item = HostObject", host.Run("call Doc.Item SDInvoiceRow"))
        Dim proxy As SAFSBEproxy = host.Form.Proxy
        ' Both spellings give the same instance, so the object is kept after the first request and
        ' looked up ignoring case.
        Assert.Same(proxy("SDInvoiceRow"), proxy.DataObject("sdinvoicerow"))
        ' A name the form never loaded gives Nothing, not an error.
        Assert.Null(proxy("NoSuchPart"))
        Dim other As ISAFObject = host.Session.Server.InitObject("GRUnit")
        ' AddDataOB overwrites the entry for an existing name, so later lookups give the GRUnit
        ' object.
        proxy.AddDataOB("SDInvoiceRow", other)
        Assert.Same(other, proxy("SDInvoiceRow"))
        Assert.Equal("GRUnit", proxy.CTObject("GRUnit").SAFType)
        ' CTObject, unlike the data objects, builds a new object on each call.
        Assert.NotSame(proxy.CTObject("GRUnit"), proxy.CTObject("GRUnit"))
    End Sub

    <Fact>
    Public Sub CachedRows_AndTheSelection_ComeFromTheHost()
        Dim host As HostRun = Opened()
        ' Before CachedRows is asked for the pair SDInvoiceRow/GRUnit, the check is False, even
        ' with row 1 current.
        Assert.Contains("Doc.CheckCachedRows = False", host.Run("row 1", "call Doc.CheckCachedRows SDInvoiceRow GRUnit"))
        ' The cached rows hang under the form's row set: their Parent's Parent is the form's own
        ' Rows object.
        Assert.Same(host.Form.Rows, host.Form.Proxy.CachedRows("SDInvoiceRow", "GRUnit").Parent.Parent)
        Assert.Contains("Doc.CheckCachedRows = True", host.Run("call Doc.CheckCachedRows SDInvoiceRow GRUnit"))
        ' FreeCachedRows drops the pair, so the check that follows in the same Run is False again.
        Assert.Contains("Doc.CheckCachedRows = False", host.Run("call Doc.FreeCachedRows SDInvoiceRow GRUnit", "call Doc.CheckCachedRows SDInvoiceRow GRUnit"))
        ' "newrow" adds a second row so that "select 1 2" can pick two.
        host.Run("newrow", "select 1 2")
        Assert.Equal(2, host.Form.Proxy.SelBookmarks.Count)
        ' The selection holds the rows' keys: its item at index 1 equals the key of Rows(1).
        Assert.Equal(host.Form.Rows.Rows(1).Key, host.Form.Proxy.SelBookmarks(1))
    End Sub

    <Fact>
    Public Sub MessageAndInputBoxes_TakeTheUsersAnswers()
        Dim host As HostRun = Opened()
        ' "answer 7" queues the reply vbNo for the next box; style 4 is vbYesNo, and the call
        ' returns 7.
        Assert.Contains("Doc.MsgBox = 7", host.Run("answer 7", "call Doc.MsgBox ""Delete it?"" 4"))
        ' With nothing queued the test expects 6 (vbYes), so a queued answer serves one box only.
        Assert.Contains("Doc.MsgBox = 6", host.Run("call Doc.MsgBox ""Go on?"" 4"))
        ' "input Name=..." is what is typed into the first box, shown with buttons 1 (vbOKCancel)
        ' and accepted; "answer 2" (vbCancel) makes the second InputBox return False.
        Dim shown As String = host.Run("new P SAFServer.newISAFParams", "input Name=Mary", "call Doc.InputBox P 1 ""Your name""", "answer 2", "call Doc.InputBox P 1 ""Again""")
        Assert.Contains("input: Your name Name=Mary -> OK", shown)
        Assert.Contains("Doc.InputBox = False", shown)
    End Sub

    <Fact>
    Public Sub StatusRefreshAndReload_ReachTheHost()
        Dim host As HostRun = Opened()
        ' Each call prints one line, so one Run covers all eight; OnNewRow is called only after
        ' "newrow" has added a row.
        Dim shown As String = host.Run("call Doc.StatusMsg Saving", "call Doc.WaitMsg ""Please wait""", "call Doc.RefreshData X", "call Doc.RefreshCrosstab Y",
                                       "call Doc.ReloadSheet 3", "call Doc.DataChanged", "newrow", "call Doc.OnNewRow")
        Assert.Contains("status: Saving", shown)
        Assert.Contains("wait: Please wait", shown)
        Assert.Contains("refresh data X", shown)
        Assert.Contains("refresh crosstab Y", shown)
        Assert.Contains("Doc.ReloadSheet = True", shown)
        Assert.Contains("data changed", shown)
        Assert.Contains("Doc.OnNewRow = True", shown)
        ' ReloadLayout is called on the proxy directly, outside a script, with an empty DSInfo and
        ' the sheet name Main.
        Assert.True(host.Form.Proxy.ReloadLayout(New DSInfo, "Main"))
    End Sub

    <Fact>
    Public Sub Commands_RunInTheHost_AndCmdStatForwardsThem()
        Dim host As HostRun = Opened()
        ' A CmdStat object is made by name and given the script's Doc; its Message and Post then
        ' show as a status line and a posted command, the same lines that Doc.StatusMsg and
        ' Doc.CmdPost give.
        Dim shown As String = host.Run("call Doc.InvokeFunc @Doc_TestScript", "call Doc.CmdPost cmdRefreshView", "call Doc.AppActivate", "call Doc.Execute Recalc Nothing",
                                       "call Doc.CmdHide Toolbar", "call Doc.SAFExecuteCB Nothing Post Nothing Posting",
                                       "new CS CmdStat_NET.CmdStat", "let CS.Doc Doc", "call CS.Message Ready", "call CS.Post cmdViewRefreshAll")
        Assert.Contains("Doc.InvokeFunc = True", shown)
        Assert.Contains("command: cmdRefreshView", shown)
        ' AppActivate reaches the host as the command cmdAppActivate.
        Assert.Contains("command: cmdAppActivate", shown)
        Assert.Contains("Doc.Execute = True", shown)
        Assert.Contains("Doc.CmdHide = True", shown)
        Assert.Contains("Doc.SAFExecuteCB = True", shown)
        Assert.Contains("status: Ready", shown)
        Assert.Contains("command: cmdViewRefreshAll", shown)
        ' CmdExecute with cmdDataSave is expected to make the host save the open invoice 1.
        Assert.Contains("saved SDInvoice 1", host.Run("call Doc.CmdExecute cmdDataSave"))
    End Sub

    <Fact>
    Public Sub AnErrorInAScriptFunction_IsToldOnTheStatusLine()
        Dim host As HostRun = Opened()
        ' Err.Raise inside the Try fills Err with number 5 and its text, which RaiseError reads in
        ' the Catch; the status line takes the form "Error in script '<name>': (<number>) <text>".
        Try
            Err.Raise(5, , "Invalid call")
        Catch
            host.Form.Proxy.RaiseError("VArticle", Err)
        End Try
        Assert.Contains("status: Error in script 'VArticle': (5) Invalid call", host.Output.ToString())
    End Sub

    <Fact>
    Public Sub AHandlerError_ComesBackAsTheErrorText()
        ' No host is needed: Execute raises DoExecute, and an exception in a handler makes it
        ' return False with the exception's message, "busy", in the ByRef error text.
        Dim proxy As New SAFSBEproxy
        AddHandler proxy.DoExecute, Sub(c As String, p As ISAFParams, ByRef e As String) Throw New InvalidOperationException("busy")
        Dim outErr As String = ""
        Assert.False(proxy.Execute("Recalc", Nothing, outErr))
        Assert.Equal("busy", outErr)
    End Sub

    <Fact>
    Public Sub MenusSettingsPropertiesAndVersion()
        Dim host As HostRun = Opened()
        ' let stores Width 640, which a call without a value reads back; a call with a value,
        ' Height 480, gives that value too. IsAddNew is expected False on the form that Opened
        ' opened.
        Dim shown As String = host.Run("call Doc.AddMenuItem Recalc @RecomputeDocAmounts", "call Doc.AddCmdTarget cmdDataSave Doc_Valid",
                                       "let Doc.Settings Width 640", "call Doc.Settings Width", "call Doc.Settings Height 480", "call Doc.Properties IsAddNew", "call Doc.GetVersion")
        Assert.Contains("Doc.AddMenuItem = @RecomputeDocAmounts", shown)
        Assert.Contains("Doc.AddCmdTarget = True", shown)
        Assert.Contains("Doc.Settings = 640", shown)
        Assert.Contains("Doc.Settings = 480", shown)
        Assert.Contains("Doc.Properties = False", shown)
        Assert.Matches("Doc.GetVersion = \d+\.\d+", shown)
        ' A proxy made with New, outside a host, gives Nothing for the version, unlike the hosted
        ' one.
        Assert.Null(New SAFSBEproxy().GetVersion())
    End Sub

    <Fact>
    Public Sub FormsPasswordsAndTheFileDialog()
        Dim host As HostRun = Opened()
        ' The process form is opened and closed on the same bag P; "input Password=..." fills P
        ' for GetPassword, and SetPassword then shows what P holds.
        Dim shown As String = host.Run("call Doc.ShowForm 12 ""ID = 1""", "new P SAFServer.newISAFParams", "call Doc.InitProccessForm P", "call Doc.DestroyProccessForm P",
                                       "input Password=secret", "call Doc.GetPassword P", "call Doc.SetPassword P",
                                       "input FileName=/tmp/a.txt", "call Doc.FileDialog x")
        Assert.Contains("show form 12 filter ID = 1", shown)
        Assert.Contains("process form closed", shown)
        Assert.Contains("set password: Password=secret", shown)
        ' FileDialog hands the chosen name back through its ByRef first argument, which the script
        ' prints as "argument 1".
        Assert.Contains("argument 1 = /tmp/a.txt", shown)
        ' Cancelling with "answer 2" leaves that argument empty.
        Assert.Contains("argument 1 = ", host.Run("answer 2", "call Doc.FileDialog x"))
        Dim name As String = "kept"
        ' Outside a host, FileDialog leaves the ByRef argument as it was.
        Call New SAFSBEproxy().FileDialog(name)
        Assert.Equal("kept", name)
    End Sub

    <Fact>
    Public Sub ReportsAndMail_GoToTheHost()
        Dim host As HostRun = Opened()
        Dim shown As String = host.Run("call Doc.PrintReport 5", "new P SAFServer.newISAFParams", "call Doc.ShowReport P", "call Doc.SendReport 5 Nothing a@b.c PDF",
                                       "call Doc.ExportReport 5 Nothing out.pdf", "call Doc.SendMail P", "call Doc.ShowMailForm P")
        Assert.Contains("print report 5", shown)
        Assert.Contains("Doc.ShowReport = True", shown)
        Assert.Contains("send report 5 to a@b.c as PDF", shown)
        Assert.Contains("export report 5 to out.pdf", shown)
        Assert.Contains("Doc.SendMail = True", shown)
        ' Only the presence of ShowMailForm's result is checked, not its value.
        Assert.Contains("Doc.ShowMailForm = ", shown)
    End Sub

    <Fact>
    Public Sub PluginsAndExcelImports_AndTheCallbackAnswers()
        Dim host As HostRun = Opened()
        Dim callback As New SAFCBProxy
        ' The handler answers True only for the message "import bank.xml", which is why
        ' PluginImport is expected True and PluginExport False; the callback is stored under CB so
        ' the scripts can pass it by that name.
        AddHandler callback.NotifyNet, Sub(id As Integer, n As enuSAFNotifies, msg As String, p As Object, ByRef result As Boolean) result = msg = "import bank.xml"
        host.Session.Objects("CB") = callback
        Dim data As String = IO.Path.Combine(IO.Path.GetTempPath(), "wages.txt")
        ' A tab-separated file with a header and two rows: after NextRec the object is on the
        ' second row, so Hours reads 80, not 160.
        IO.File.WriteAllText(data, "Name" & vbTab & "Hours" & vbLf & "Ann" & vbTab & "160" & vbLf & "Bob" & vbTab & "80" & vbLf)
        Dim shown As String = host.Run("call Doc.PluginImport Bank bank.xml Nothing CB", "call Doc.PluginExport Bank Nothing Nothing out.xml Nothing CB",
                                       "new W Doc.ExcelWagesImport f.xls " & data, "call W.NextRec", "call W.Field Hours", "call Doc.ExcelTermTableImport " & data)
        Assert.Contains("Doc.PluginImport = True", shown)
        Assert.Contains("Doc.PluginExport = False", shown)
        Assert.Contains("W.Field = 80", shown)
        ' The result is expected to hold the header line, its fields joined by a tab.
        Assert.Contains("Doc.ExcelTermTableImport = Name" & vbTab & "Hours", shown)
    End Sub

    <Fact>
    Public Sub RegistryLookUps_AnswerFromTheCompanies()
        ' The UPDATE gives company 2 the registry number asked about below, and the INSERT adds
        ' the translation that GetExplanation must find for the key VAT.
        Dim host As HostRun = Opened("UPDATE GRCompany SET RegNo = '10000001' WHERE ID = 2", "INSERT INTO SAFTranslation VALUES ('VAT', 'Value added tax')")
        ' CheckKMKR is expected to return the company's name and to set its ByRef second argument
        ' from 0 to 1.
        Dim shown As String = host.Run("call Doc.CheckKMKR 10000001 0", "call Doc.GetRIKCompanyInfo Acme """"")
        Assert.Contains("Doc.CheckKMKR = Acme Corp", shown)
        Assert.Contains("argument 2 = 1", shown)
        Assert.Contains("<name>Acme Corp</name><regno>10000001</regno>", shown)
        Dim xml As String = ""
        ' Of the two numbers asked, only the known one appears in the XML; 999 adds nothing.
        Assert.True(host.Form.Proxy.GetRIKEInvoiceInfo({"10000001", "999"}, True, "", xml))
        Assert.Equal("<companies><company><name>Acme Corp</name><regno>10000001</regno></company></companies>", xml)
        Dim p As ISAFParams = host.Session.Server.newISAFParams()
        p.Add("Key").Value = "VAT"
        ' GetExplanation takes the key from the bag's Key item and returns the text inserted
        ' above.
        Assert.Equal("Value added tax", host.Form.Proxy.GetExplanation(p))
    End Sub

    <Fact>
    Public Sub TheFilePanel_ShowsTheFiles()
        Dim host As HostRun = Opened()
        Dim files() As Object = {New FileInfo With {.FileKey = "d1", .FileName = "scan.pdf"}}
        ' ShowFile is given only the screen, 1, and the panel comes out as -1; SetFileSource lists
        ' the files as key=name pairs.
        host.Form.Proxy.ShowFile(files, 1)
        host.Form.Proxy.SetFileSource(files)
        host.Run("call Doc.SetActiveFile d1")
        Assert.Contains("show file d1=scan.pdf screen 1 panel -1", host.Output.ToString())
        Assert.Contains("files: d1=scan.pdf", host.Output.ToString())
        Assert.Contains("active file d1", host.Output.ToString())
    End Sub

    <Fact>
    Public Sub SharedState_ValuesListsUIObjectsAndTheCell()
        Dim proxy As New SAFSBEproxy
        Dim p As New SAFParams
        ' A stored bag reads back as its Value while it has one (5), and as the bag itself once
        ' its Value is Nothing; names ignore case.
        p.Value = 5
        proxy.Values("Count") = p
        Assert.Equal(5, proxy.Values("count"))
        p.Value = Nothing
        proxy.Values("Count") = p
        Assert.Same(p, proxy.Values("COUNT"))
        ' An empty list name gives Nothing; a named list is made once and shared under any case.
        Assert.Null(proxy.ValueLists(""))
        Assert.Same(proxy.ValueLists("State"), proxy.ValueLists("STATE"))
        Dim ui As New ISAFUIObject
        Dim store As Object = Nothing
        ' UIObject properties pass through the PropertiesSet and PropertiesGet events; these two
        ' handlers share one variable, so the Caption set is the Caption read.
        AddHandler ui.PropertiesSet, Sub(n As String, ByRef v As Object) store = v
        AddHandler ui.PropertiesGet, Sub(n As String, ByRef v As Object) v = store
        proxy.AddUIOB("_form_", ui)
        proxy.UIObject("_form_")("Caption") = "Invoice"
        Assert.Equal("Invoice", proxy.UIObject("_form_")("Caption"))
        ' A name never added with AddUIOB gives Nothing.
        Assert.Null(proxy.UIObject("other"))
        ' Without a Cell, a set ItemArray is dropped and reading gives Nothing; once a Cell is
        ' set, ItemArray writes into the cell's own ItemArray.
        proxy.ItemArray = 1
        Assert.Null(proxy.ItemArray)
        proxy.Cell = New Cellinfo
        proxy.ItemArray = {1, 2}
        Assert.Equal({1, 2}, proxy.Cell.ItemArray)
    End Sub

    <Fact>
    Public Sub ObjectsAndJSON()
        Dim host As HostRun = Opened()
        ' The script doubles a quote to escape it, so the first JSON2XML gets {"a":1} with the
        ' root data; CreateObject prints the class name, or (nothing) for an unknown name.
        Dim shown As String = host.Run("call Doc.CreateObject ValueTexts_NET.ValueTexts", "call Doc.CreateObject My.BQExprParser.1", "call Doc.CreateObject No.Such",
                                       "call Doc.JSON2XML ""{""""a"""":1}"" data", "call Doc.JSON2XML ""{bad""", "call Doc.JSON2Object ""[1,2]""", "call Doc.JSON2Object ""[1,""")
        Assert.Contains("Doc.CreateObject = ValueTexts", shown)
        Assert.Contains("Doc.CreateObject = BQExprParser", shown)
        Assert.Contains("Doc.CreateObject = (nothing)", shown)
        Assert.Contains("Doc.JSON2XML = <data><a>1</a></data>", shown)
        ' Bad JSON prints an empty result; the two Replace calls turn a line end of LF or CRLF
        ' into CRLF, e.g. " \r\n" becomes " \r\r\n" and then " \r\n" again, so the match holds
        ' either way.
        Assert.Contains("Doc.JSON2XML = " & vbCrLf, shown.Replace(vbLf, vbCrLf).Replace(vbCr & vbCr, vbCr))
        Assert.Contains("Doc.JSON2Object = SAFJObject", shown)
        ' JSON cut short gives Nothing instead of an error.
        Assert.Contains("Doc.JSON2Object = (nothing)", shown)
    End Sub

    <Fact>
    Public Sub TheHostsCallback_ReachesTheNetHandlers_AndTheirAnswerComesBack()
        ' Through ISAFCallback each call raises the matching Net event and returns what the
        ' handler put in its ByRef result.
        Dim proxy As New SAFCBProxy
        AddHandler proxy.MsgBoxNet, Sub(id As Integer, prompt As String, b As SAFMsgBoxStyle, t As String, h As String, c As Integer, ByRef r As SAFMsgBoxResult) r = SAFMsgBoxResult.vbYes
        AddHandler proxy.InputBoxNet, Sub(id As Integer, ByRef prms As ISAFParams, b As SAFMsgBoxStyle, t As String, ByRef r As Boolean)
                                          prms = New SAFParams("Filled")
                                          r = True
                                      End Sub
        Dim host As ISAFCallback = proxy
        Assert.Equal(SAFMsgBoxResult.vbYes, host.MsgBox(1, "Continue?"))
        Dim p As ISAFParams = Nothing
        ' The handler swaps the ByRef bag, so p, Nothing before, comes back as the new bag named
        ' Filled.
        Assert.True(host.InputBox(1, p))
        Assert.Equal("Filled", p.Name)
        ' With no handler attached, Notify gives False and CallBack gives Nothing.
        Assert.False(host.Notify(1, enuSAFNotifies.safNotifyNone))
        Assert.Null(host.CallBack(1, "Progress"))
    End Sub

    <Fact>
    Public Sub ACallbackObjectCalledDirectly_AnswersThroughItsHandlers()
        ' SAFCBProxy2 is called on the class itself, not through ISAFCallback, and still answers
        ' from its handlers; CallBack has none and gives Nothing.
        Dim proxy As New SAFCBProxy2
        AddHandler proxy.NotifyNet, Sub(id As Integer, n As enuSAFNotifies, msg As String, p As Object, ByRef r As Boolean) r = True
        AddHandler proxy.MsgBoxNet, Sub(id As Integer, prompt As String, b As SAFMsgBoxStyle, t As String, h As String, c As Integer, ByRef r As SAFMsgBoxResult) r = SAFMsgBoxResult.vbNo
        Assert.True(proxy.Notify(2, enuSAFNotifies.safNotifyNone, "done"))
        Assert.Equal(SAFMsgBoxResult.vbNo, proxy.MsgBox(2, "Sure?"))
        Assert.Null(proxy.CallBack(2, "Progress"))
    End Sub

End Class
