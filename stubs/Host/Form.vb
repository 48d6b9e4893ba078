' Plain stand-in for a document form of the host application: it loads the form's script by
' ProgId, binds it to the proxy and the form's data, and answers every request the script makes
' through SAFSBEproxy, printing what the host would show.
Imports Mellaria.SAF.ScriptProxy
Imports Mellaria.SAF.ServFunctions
Imports Microsoft.VisualBasic.CompilerServices

Public Class HostForm
    Public WithEvents Proxy As SAFSBEproxy
    Public Script As Object
    Public ReadOnly Server As HostServer
    Public ReadOnly SAFType As String
    Public DocData As HostObject
    Public ReadOnly RowName As String
    ''' <summary>The form that opened this one, or Nothing.</summary>
    Public ReadOnly ParentForm As HostForm
    Public ReadOnly MenuItems As New List(Of String)
    Public ReadOnly UIProperties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Public Selection As New List(Of Integer)
    Private ReadOnly mAnswers As Queue(Of Integer)
    Private ReadOnly mInputs As Dictionary(Of String, String)
    Private ReadOnly mCaches As New Dictionary(Of String, CachedRows)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mSettings As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private mTyped As HostObject
    Private mTypedName As String
    Private mTypedCell As Cellinfo

    ''' <summary>
    ''' Opens record ID of a type (0 = a new record, or a copy of CopyOf's document), or a sub-form
    ''' over Data, and runs the form's script on it: a new document or copy gets AddNewDocument, an
    ''' existing one WhenDocument. A record opened by ID is a sheet of its list: DocData's parent is
    ''' the list of the type's records, standing on that record.
    ''' </summary>
    Public Sub New(Server As HostServer, SAFType As String, ID As Integer, Answers As Queue(Of Integer), Inputs As Dictionary(Of String, String), Optional ParentForm As HostForm = Nothing, Optional CopyOf As HostForm = Nothing, Optional Data As HostObject = Nothing)
        Me.Server = Server
        Me.SAFType = SAFType
        mAnswers = Answers
        mInputs = Inputs
        If Data IsNot Nothing Then
            DocData = Data
        ElseIf ID = 0 Then
            DocData = DirectCast(Server.NewObject(SAFType), HostObject)
            DocData.Immediate = False
            DocData.AddNew()
            If CopyOf IsNot Nothing Then Copy(CopyOf.DocData.CurrentRow, DocData.CurrentRow)
        Else
            DocData = New HostObject(Server, SAFType, "SELECT * FROM " & HostDatabase.QuoteName(SAFType) & " WHERE ID = @ID", HostServer.Params("ID", ID))
            If DocData.EOF Then Throw New ArgumentException(SAFType & " " & ID & " not found")
            DocData.Parent = New HostObject(Server, SAFType, "SELECT * FROM " & HostDatabase.QuoteName(SAFType) & " ORDER BY ID")
            DocData.Parent.Find("ID = " & ID)
        End If
        RowName = SAFServFunctions.GetRowName(SAFType)
        If RowName <> "" AndAlso Server.Database.Columns(RowName) Is Nothing Then RowName = ""

        Proxy = CType(CreateObject("SAFSBEproxy_NET.SAFSBEproxy"), SAFSBEproxy)
        Me.ParentForm = ParentForm
        If ParentForm IsNot Nothing Then Proxy.Parent = ParentForm.Proxy
        Dim form As New ISAFUIObject
        AddHandler form.PropertiesGet, Sub(name As String, ByRef value As Object) value = If(UIProperties.ContainsKey(name), UIProperties(name), Nothing)
        AddHandler form.PropertiesSet, Sub(name As String, ByRef value As Object) UIProperties(name) = value
        UIProperties("Caption") = SAFType
        Proxy.AddUIOB("_form_", form)
        Proxy.AddDataOB("DocData", DocData)
        ' Some field always has the focus: on opening, the header's first field.
        If DocData.Columns.Count > 0 Then
            Dim focused As Object = DocData(DocData.Columns(0))
            Focus(DocData.Columns(0), focused, focused)
        End If
        For Each name As String In Parts()
            Dim grid As New ISAFUIObject
            Dim part As String = name
            AddHandler grid.PropertiesSet, Sub(prop As String, ByRef value As Object) GridProperty(part, prop, value)
            Proxy.AddUIOB(name, grid)
        Next

        If CopyOf IsNot Nothing AndAlso Rows IsNot Nothing Then
            For Each r As HostRow In CopyOf.Rows.Rows
                Rows.AddNew()
                Copy(r, Rows.CurrentRow)
            Next
            Rows.FirstRec()
        End If

        Script = CreateObject("DocFunc_NET.DocFunc")
        Script.Doc = Proxy
        Script.DocData = DocData
        Script.SAFServer = Server
        Script.Create()
        Script.Doc_Initialize()
        Script.Doc_Activate()
        Script.Doc_Show()
        If Rows IsNot Nothing Then Script.SetRowOB(Rows)
        If SAFServFunctions.isDocument(Server.SAFConnect, Server, SAFType) Then CallScript(If(ID = 0, "AddNewDocument", "WhenDocument"))
        For Each list As KeyValuePair(Of String, ValueTexts) In Proxy.CValuelists
            Dim items As New List(Of String)
            For Each vt As ValueText In list.Value
                items.Add(vt.Key & "=" & vt.Text)
            Next
            Server.Show("values " & list.Key & ": " & Join(items.ToArray(), ", "))
        Next
        Server.Show("opened " & SAFType & " " & CStr(DocData("ID")) & " (" & CStr(UIProperties("Caption")) & ")")
    End Sub

    ''' <summary>A script sets a property of a part's grid: SetCurrentRow by bookmark moves to that row.</summary>
    Private Sub GridProperty(Part As String, Name As String, Value As Object)
        Server.Show("grid " & Part & ": " & Name & " " & If(TypeOf Value Is ISAFParams, HostServer.Describe(DirectCast(Value, ISAFParams)), CStr(Value)))
        If Name = "SetCurrentRow" AndAlso TypeOf Value Is ISAFParams AndAlso CStr(SAFServFunctions.ParamsValue(DirectCast(Value, ISAFParams), "Mode")) = "Bookmark" Then
            Proxy(Part).Bookmark = SAFServFunctions.ParamsValue(DirectCast(Value, ISAFParams), "Bookmark")
        End If
    End Sub

    ''' <summary>The files the viewer shows, as the script last handed them over.</summary>
    Public Files() As Object = {}

    ''' <summary>The viewer asks the script for the document's files.</summary>
    Public Sub QueryFiles()
        CallScript("Doc_QueryFiles", Server.newISAFParams())
    End Sub

    ''' <summary>The user drops a file on the form, from the grid of a part or on the header.</summary>
    Public Sub DropFile(FileName As String, Sender As String)
        Dim p As ISAFParams = HostServer.Params("Sender", Sender, "FileName", FileName, "FileData", IO.File.ReadAllBytes(FileName))
        Server.Show("Doc_FileDropped = " & CStr(CallScript("Doc_FileDropped", p)))
    End Sub

    ''' <summary>The user deletes a file in the viewer; the script may refuse (Cancel).</summary>
    Public Sub DeleteFile(Key As String)
        Dim f As FileInfo = Files.Cast(Of FileInfo).First(Function(x) x.FileKey = Key)
        Dim p As ISAFParams = HostServer.Params("Caption", f.FileName, "SourceTable", f.SourceTable, "SourceTableField", f.SourceTableField, "SourceTableID", f.SourceTableID,
                                                "SourceTableLinkName", f.SourceTableLinkName, "IsDeletable", f.IsDeletable, "FileKey", f.FileKey)
        CallScript("Doc_BeforeFileDelete", p)
        Server.Show(If(CBool(If(SAFServFunctions.ParamsValue(p, "Cancel"), False)), "file kept " & Key, "file deleted " & Key))
    End Sub

    ''' <summary>A record's values on a new record, but for its own ID and its document link.</summary>
    Private Shared Sub Copy(Source As HostRow, Target As HostRow)
        For Each v As KeyValuePair(Of String, Object) In Source.Values
            If Not v.Key.Equals("ID", StringComparison.OrdinalIgnoreCase) AndAlso Not v.Key.Equals("IDDoc", StringComparison.OrdinalIgnoreCase) Then Target.Values(v.Key) = v.Value
        Next
    End Sub

    ''' <summary>The form's row part, or Nothing for a form without rows.</summary>
    Public ReadOnly Property Rows As HostObject
        Get
            If RowName = "" Then Return Nothing
            Return DirectCast(Proxy(RowName), HostObject)
        End Get
    End Property

    ''' <summary>
    ''' The user makes row Index (from 0), or a new row for Nothing, the current row: of the form's
    ''' row part, whose script is told, or of a sub-form's rows, its DocData, which its script works on.
    ''' </summary>
    Public Sub GoToRow(Index As Integer?)
        Dim ob As HostObject = If(Rows, DocData)
        If Index Is Nothing Then ob.AddNew() Else ob.MoveTo(Index.Value)
        If Rows IsNot Nothing Then Script.SetRowOB(Rows)
    End Sub

    ''' <summary>The data object of "Row.Field" (the current row) or "Field" (the header), and the field.</summary>
    Public Function Target(ByRef Name As String) As HostObject
        If Name Like "Row.*" Then
            Name = Mid(Name, 5)
            Return Rows
        End If
        Return DocData
    End Function

    ''' <summary>The user types a value into a field: the field is written and Doc.Cell describes it.</summary>
    Public Sub SetField(Name As String, Value As Object)
        Dim ob As HostObject = Target(Name)
        mTypedCell = Focus(Name, ob(Name), Value)
        mTyped = ob
        mTypedName = Name
        ob(Name) = Value
        Proxy.Value = Value
        Proxy.Text = CStr(Value)
    End Sub

    ''' <summary>A field gets the focus: Doc.Cell and ActiveCell describe it, with its value before and after.</summary>
    Private Function Focus(Name As String, OldValue As Object, Value As Object) As Cellinfo
        Dim cell As New Cellinfo With {.xExpr = Name, .Expr = Name, .OldValue = OldValue, .Value = Value}
        Proxy.Cell = cell
        Proxy.ActiveCell = cell
        Return cell
    End Function

    ''' <summary>
    ''' The user opens the current row's sub-form of a link (its lots, or a set's components for
    ''' "Next"): a child form of the cached rows' type whose DocData is those cached rows, on the first.
    ''' </summary>
    Public Function OpenSub(Link As String) As HostForm
        Dim cache As HostObject = DirectCast(Proxy.CachedRows(RowName, Link), HostObject)
        cache.FirstRec()
        Return New HostForm(Server, cache.SAFType, 0, mAnswers, mInputs, Me, Data:=cache)
    End Function

    ''' <summary>
    ''' Before a field's lookup opens, the host makes that field the current cell and calls its
    ''' criterion; it shows the filter the criterion set and the records of the lookup's table that
    ''' the filter lets through, or the list the criterion handed over.
    ''' </summary>
    Public Sub Lookup(Name As String, Criterion As String)
        Dim ob As HostObject = Target(Name)
        Dim cell As Cellinfo = Focus(Name, ob(Name), ob(Name))
        Server.Show(Criterion & " = " & HostSession.Show(CallScript(Criterion)))
        If cell.ItemArray IsNot Nothing Then Server.Show("list: " & Join(Array.ConvertAll(DirectCast(cell.ItemArray, Object()), Function(v) CStr(v)), " | "))
        Server.Show("filter: " & cell.LinkFilter)
        Dim table As String = If(Name.TrimStart("@"c) Like "ID?*", Server.LinkTable(Mid(Name.TrimStart("@"c), 3)), "")
        If table <> "" AndAlso Server.Database.Columns(table) IsNot Nothing Then
            Dim found As HostObject = DirectCast(Server.InitObject("SELECT ID FROM " & HostDatabase.QuoteName(table) & If(cell.LinkFilter = "", "", " WHERE " & cell.LinkFilter) & " ORDER BY ID"), HostObject)
            Server.Show("records: " & Join(found.Rows.ConvertAll(Function(r) CStr(r.Values("ID"))).ToArray(), ", "))
        End If
    End Sub

    ''' <summary>
    ''' The host calls a handler or menu function of the script by name. A field's V handler that
    ''' answers False refuses the value the user typed: the field gets its old value back (the row
    ''' and document checks VDocRow and VDocument refuse the row or the save instead).
    ''' </summary>
    Public Function CallScript(Name As String, ParamArray Args() As Object) As Object
        Dim result As Object = Invoke(Name, Args)
        If Name Like "V*" AndAlso Name <> "VDocRow" AndAlso Name <> "VDocument" AndAlso Equals(result, False) AndAlso mTypedCell IsNot Nothing AndAlso Proxy.Cell Is mTypedCell AndAlso mTypedCell.xExpr = mTypedName Then
            mTyped(mTypedName) = mTypedCell.OldValue
            Server.Show("refused: " & mTypedName & " stays " & HostSession.Show(mTypedCell.OldValue))
        End If
        Return result
    End Function

    Private Function Invoke(Name As String, Args() As Object) As Object
        Return NewLateBinding.LateGet(Script, Nothing, Name.TrimStart("@"c, "*"c), Args, Nothing, Nothing, Enumerable.Repeat(True, Args.Length).ToArray())
    End Function

    ''' <summary>The user deletes the current row (in a sub-form, of its rows), or undeletes a deleted one, when the script's DelRow agrees.</summary>
    Public Sub DeleteRow()
        Dim ob As HostObject = If(Rows, DocData)
        Dim deleted As Boolean = CBool(If(ob.Attributes(ISAFObjectAttributeEnum.safAttrDeleted), False))
        If CBool(CallScript("DelRow")) Then
            ob.Attributes(ISAFObjectAttributeEnum.safAttrDeleted) = Not deleted
            Server.Show(If(deleted, "row undeleted", "row deleted"))
        End If
    End Sub

    ''' <summary>Saving: the script's VDocument and Doc_Valid decide, then the header and the rows are written.</summary>
    Public Function Save() As Boolean
        If Not CBool(CallScript("VDocument")) OrElse Not CBool(CallScript("Doc_Valid")) Then
            Server.Show("not saved")
            Return False
        End If
        Server.WriteRow(SAFType, DocData.CurrentRow)
        For Each name As String In Parts()
            WriteRows(name, DirectCast(Proxy(name), HostObject), DocData("ID"))
        Next
        If RowName <> "" AndAlso SAFServFunctions.isDocument(Server.SAFConnect, Server, SAFType) Then WriteTaxes()
        Server.Show("saved " & SAFType & " " & CStr(DocData("ID")))
        Return True
    End Function

    ''' <summary>
    ''' The rows of a part or of a cache, written with their link to their owner (and to the
    ''' document, where their table has IDDoc), each with the rows linked to it; deleted rows go.
    ''' </summary>
    Private Sub WriteRows(Table As String, OB As HostObject, OwnerID As Object)
        Dim hasDoc As Boolean = Server.Database.HasColumn(Table, "IDDoc")
        For Each r As HostRow In OB.DeletedRows.Concat(OB.Rows.Where(Function(x) x.IsDeleted)).ToList()
            Server.DeleteRow(Table, r)
            OB.Rows.Remove(r)
        Next
        OB.DeletedRows.Clear()
        For Each r As HostRow In OB.Rows
            r.Values(OB.LinkField) = OwnerID
            If hasDoc Then r.Values("IDDoc") = DocData("ID")
            Server.WriteRow(Table, r)
            For Each c As CachedRows In mCaches.Values.Where(Function(x) x.OwnerRow Is r AndAlso x.Rows.SAFType <> "").ToList()
                WriteRows(c.Table, c.Rows, r.Values("ID"))
            Next
        Next
    End Sub

    ''' <summary>
    ''' The document's tax records (GDTax), one a row tax, from its saved rows (not a set's
    ''' components): a row's own TaxAmount, else its tax percent of Amount. Documents are in the
    ''' base currency (there is no multi-currency licence), so the base amount is the same.
    ''' </summary>
    Private Sub WriteTaxes()
        Dim p As ISAFParams = HostServer.Params("ID", DocData("ID"))
        Dim components As Boolean = Server.Database.HasColumn(RowName, "IDFirst")
        Server.Database.Execute("DELETE FROM GDTax WHERE IDGDocument = @ID", p)
        Server.Database.Execute("INSERT INTO GDTax (IDGDocument, IDGRTax, TaxAmount, TaxAmountBase, TaxAmountRef) SELECT @ID, IDGRTax, Tax, Tax, TaxRef FROM (SELECT R.IDGRTax, " &
                                "Round(Sum(IfNull(NullIf(R.TaxAmount, 0), R.Amount * T.TaxPercent / 100)), 2) AS Tax, Sum(IfNull(R.TaxAmountRef, 0)) AS TaxRef FROM " & HostDatabase.QuoteName(RowName) &
                                " R INNER JOIN GRTax T ON R.IDGRTax = T.ID WHERE R.IDDoc = @ID" & If(components, " AND R.IDFirst IS NULL", "") & " GROUP BY R.IDGRTax)", p)
    End Sub

    Private Function NextAnswer(DefaultAnswer As Integer) As Integer
        If mAnswers.Count > 0 Then Return mAnswers.Dequeue()
        Return DefaultAnswer
    End Function

    ''' <summary>The form's parts: its rows and its comment files, where the data has them.</summary>
    Public Function Parts() As List(Of String)
        Dim list As New List(Of String)
        If RowName <> "" Then list.Add(RowName)
        If Server.Database.Columns(CommentFiles) IsNot Nothing Then list.Add(CommentFiles)
        Return list
    End Function

    Public Const CommentFiles As String = "GRCommentFiles"

    Private Sub Proxy_DoGetObject(Name As String, Mode As SAFSBEproxy.EnuObjectModes, ByRef DataOB As ISAFObject) Handles Proxy.DoGetObject
        ' A row form's script (a sub-form's) has no row name and means its own rows by "".
        If Name = "DocData" OrElse Name = "" Then
            DataOB = DocData
        ElseIf Parts.Contains(Name) Then
            Dim components As Boolean = Server.Database.HasColumn(Name, "IDFirst")
            DataOB = New HostObject(Server, Name, "SELECT * FROM " & HostDatabase.QuoteName(Name) & " WHERE IDDoc = @ID" & If(components, " AND IDFirst IS NULL", "") & " ORDER BY ID", HostServer.Params("ID", If(DocData("ID"), 0))) With {.LinkField = "IDDoc", .Parent = DocData}
        End If
    End Sub

    ''' <summary>The answers of each set of buttons (OK, OKCancel…, YesNo, RetryCancel); DefaultButton2 or 3 picks the default.</summary>
    Private Shared ReadOnly ButtonSets()() As Integer = {New Integer() {1}, New Integer() {1, 2}, New Integer() {3, 4, 5}, New Integer() {6, 7, 2}, New Integer() {6, 7}, New Integer() {4, 2}}

    Private Sub Proxy_DoMsgBox2(Prompt As String, Buttons As SAFMsgBoxStyle, Title As String, ByRef RetVal As SAFMsgBoxResult, Params As ISAFParams) Handles Proxy.DoMsgBox2
        Dim choices() As Integer = ButtonSets(Buttons And 7)
        Dim answer As Integer = NextAnswer(choices(Math.Min((Buttons And &H300) \ &H100, UBound(choices))))
        Server.Show("message: " & Replace(Prompt, vbCrLf, " ") & " -> " & answer)
        RetVal = CType(answer, SAFMsgBoxResult)
    End Sub

    ''' <summary>
    ''' The input box takes the queued inputs; a list the user picks from that got no input takes
    ''' its default, else its first entry.
    ''' </summary>
    Private Sub Proxy_DoInputBox(Params As ISAFParams, Buttons As SAFMsgBoxStyle, Title As String, ByRef RetVal As Boolean) Handles Proxy.DoInputBox
        For Each key As String In mInputs.Keys
            SAFServFunctions.ParamsValue(Params, key) = mInputs(key)
        Next
        mInputs.Clear()
        For Each p As ISAFParams In Params
            If TypeOf p.Value Is Array Then p.Value = If(CStr(SAFServFunctions.ParamsValue(p, "DefaultValue")) <> "", SAFServFunctions.ParamsValue(p, "DefaultValue"), DirectCast(p.Value, Array).GetValue(0))
        Next
        RetVal = NextAnswer(MsgBoxResult.Ok) <> MsgBoxResult.Cancel
        Server.Show("input: " & Title & " " & HostServer.Describe(Params) & " -> " & If(RetVal, "OK", "Cancel"))
    End Sub

    Private Sub Proxy_DoStatusMsg(Msg As String) Handles Proxy.DoStatusMsg
        If Msg <> "" Then Server.Show("status: " & Replace(Msg, vbCrLf, " "))
    End Sub

    Private Sub Proxy_DoWaitMsg(Msg As String) Handles Proxy.DoWaitMsg
        If Msg <> "" Then Server.Show("wait: " & Msg)
    End Sub

    Private Sub Proxy_DoAddMenuItem(sCaption As String, sFuncName As String, ByRef sCmdString As String, fForceEdit As Boolean, iShift As Short, iKeyCode As Short, sMode As String) Handles Proxy.DoAddMenuItem
        MenuItems.Add(sFuncName)
        sCmdString = sFuncName
        Server.Show("menu: " & sCaption & " -> " & sFuncName & If(sMode = "", "", " (" & sMode & ")"))
    End Sub

    Private Sub Proxy_DoCmdExecute(Cmd As String, Posted As Boolean, Param As Object, ByRef Result As Boolean) Handles Proxy.DoCmdExecute
        Server.Show("command: " & Cmd)
        Dim list As ISAFObject = If(DocData.Parent, DocData)
        If Cmd = "cmdViewRefreshAll" AndAlso list.Filter <> "" Then ShowFiltered(list.Filter)
        Result = If(Cmd = "cmdDataSave", Save(), True)
    End Sub

    Private Sub Proxy_DoInvokeFunc(FuncName As String, ByRef RetVal As Object) Handles Proxy.DoInvokeFunc
        RetVal = Invoke(FuncName, {})
    End Sub

    Private Sub Proxy_DoRefreshHeader(sWhat As String) Handles Proxy.DoRefreshHeader
        Server.Show("refresh header " & sWhat)
    End Sub

    Private Sub Proxy_DoRefreshBrowser(sWhat As String) Handles Proxy.DoRefreshBrowser
        Server.Show("refresh rows " & sWhat)
    End Sub

    Private Sub Proxy_DoRefreshRow() Handles Proxy.DoRefreshRow
        Server.Show("refresh row")
    End Sub

    ''' <summary>The list view of a register under its filter ("{…}" holds plain SQL): the IDs it lets through.</summary>
    Private Sub ShowFiltered(Filter As String)
        Server.Show("filter: " & Filter)
        Dim where As String = Filter.Replace("{", "(").Replace("}", ")")
        Dim shown As HostObject = DirectCast(Server.InitObject("SELECT ID FROM " & HostDatabase.QuoteName(SAFType) & " WHERE " & where & " ORDER BY ID"), HostObject)
        Server.Show("list: " & Join(shown.Rows.ConvertAll(Function(r) CStr(r.Values("ID"))).ToArray(), ", "))
    End Sub

    Private Sub Proxy_DoOnNewRow(ByRef RetVal As Boolean) Handles Proxy.DoOnNewRow
        RetVal = Rows IsNot Nothing AndAlso Rows.CurrentRow IsNot Nothing AndAlso Rows.CurrentRow.IsNew
    End Sub

    Private Sub Proxy_DoDataChanged() Handles Proxy.DoDataChanged
        Server.Show("data changed")
    End Sub

    ''' <summary>Rows linked to one row of a part, as the host keeps them while the document is open.</summary>
    Private Class CachedRows
        Public OwnerRow As HostRow
        Public Table As String
        Public Rows As HostObject
    End Class

    Private Function CacheKey(sData As String, sLink As String, ByRef Owner As HostObject) As String
        Owner = DirectCast(Proxy(sData), HostObject)
        If Owner Is Nothing OrElse Owner.CurrentRow Is Nothing Then Return Nothing
        Return sData & "|" & sLink & "|" & Owner.CurrentRow.Key
    End Function

    ''' <summary>
    ''' The rows linked to the current row of a part: a set's components ("Next") are rows of the
    ''' same table whose IDFirst is that row; other links are the rows of the link's table whose
    ''' ID<part> is that row. They are written with the document.
    ''' </summary>
    Private Sub Proxy_DoGetCache(sData As String, sLink As String, ByRef obCache As ISAFObject) Handles Proxy.DoGetCache
        Dim owner As HostObject = Nothing
        Dim key As String = CacheKey(sData, sLink, owner)
        If key Is Nothing Then Exit Sub
        If Not mCaches.ContainsKey(key) Then
            Dim table As String = If(sLink = "Next", owner.SAFType, Server.LinkTable(sLink))
            Dim linkField As String = If(sLink = "Next", "IDFirst", "ID" & owner.SAFType)
            Dim cache As HostObject
            If Server.Database.HasColumn(table, linkField) Then
                cache = New HostObject(Server, table, "SELECT * FROM " & HostDatabase.QuoteName(table) & " WHERE " & HostDatabase.QuoteName(linkField) & " = @ID ORDER BY ID", HostServer.Params("ID", If(owner("ID"), 0))) With {.LinkField = linkField}
            Else
                cache = New HostObject(Server, "", "")
            End If
            ' The cached rows' parent is their link: the row that owns them, whose parent is the part.
            Dim link As New HostObject(Server, "", "")
            link.Rows.Add(owner.CurrentRow)
            link.Parent = owner
            cache.Parent = link
            mCaches(key) = New CachedRows With {.OwnerRow = owner.CurrentRow, .Table = table, .Rows = cache}
        End If
        obCache = mCaches(key).Rows
    End Sub

    Private Sub Proxy_DoCheckCache(sData As String, sLink As String, ByRef bExists As Boolean) Handles Proxy.DoCheckCache
        Dim owner As HostObject = Nothing
        Dim key As String = CacheKey(sData, sLink, owner)
        bExists = key IsNot Nothing AndAlso mCaches.ContainsKey(key)
    End Sub

    Private Sub Proxy_DoReleaseCache(sData As String, sLink As String) Handles Proxy.DoReleaseCache
        Dim owner As HostObject = Nothing
        Dim key As String = CacheKey(sData, sLink, owner)
        If key IsNot Nothing Then mCaches.Remove(key)
    End Sub

    Private Sub Proxy_DoGetSelBookmarks(ByRef SelBookmarks As SelectedBookmarks) Handles Proxy.DoGetSelBookmarks
        Dim keys As New List(Of Object)
        For Each n As Integer In Selection
            keys.Add(Rows.Rows(n - 1).Key)
        Next
        SelBookmarks = New HostBookmarks(keys)
    End Sub

    Private Sub Proxy_DoProperties(Name As String, WriteEnabled As Boolean, ByRef Value As Object) Handles Proxy.DoProperties
        Select Case Name
            Case "IsAddNew"
                Value = DocData.CurrentRow IsNot Nothing AndAlso DocData.CurrentRow.IsNew
            Case "IsEditable"
                Value = Locker() = 0 AndAlso Server.SAFConnect.GetAccess(Server.SAFConnect.UserID, "DOCUMENT", SAFType, 0, SAFAccessEnum.SAFAccess_Modify, "")
            Case "IsLockedByNoAutoEdit"
                Value = Locker() <> 0
            Case "IsGrid", "IsChanged"
                Value = False
        End Select
    End Sub

    Private Sub Proxy_DoGetSettings(sKey As String, vDefault As Object, ByRef vRetVal As Object) Handles Proxy.DoGetSettings
        vRetVal = If(mSettings.ContainsKey(sKey), mSettings(sKey), vDefault)
    End Sub

    Private Sub Proxy_DoSetSettings(sKey As String, vVal As String) Handles Proxy.DoSetSettings
        mSettings(sKey) = vVal
    End Sub

    ''' <summary>The other user who holds this document's edit lock, or 0.</summary>
    Private Function Locker() As Integer
        Return DirectCast(Server.SAFConnect, HostConnect).LockedBy(SAFType, CInt(If(DocData("ID"), 0)))
    End Function

    ''' <summary>A form this form opens: the user goes on in that form.</summary>
    Public Event Opened(Form As HostForm)

    ''' <summary>
    ''' A form the script opens: its rows are listed when it shows a data object; a form of the
    ''' data's forms (SAFForms, by ID or type) opens on the first record its filter lets through, as a
    ''' child of this form.
    ''' </summary>
    Private Sub Proxy_DoShowForm(FormID As Object, Filter As String, Order As String, Linked As Boolean, DataOB As ISAFObject, OpenMode As String) Handles Proxy.DoShowForm
        Server.Show("show form " & CStr(FormID) & If(Filter = "", "", " filter " & Filter) & If(OpenMode = "", "", " mode " & OpenMode))
        If TypeOf DataOB Is HostObject Then
            Server.ShowRows("", DirectCast(DataOB, HostObject))
            Exit Sub
        End If
        Dim form As ISAFObject = Server.SAFConnect.Execute("SELECT SAFType FROM SAFForms WHERE CAST(ID AS TEXT) = @Form OR SAFType = @Form", HostServer.Params("Form", CStr(FormID)))
        If form.EOF Then Exit Sub
        Dim first As ISAFObject = Server.InitObject("SELECT Min(ID) AS ID FROM " & HostDatabase.QuoteName(CStr(form("SAFType"))) & If(Filter = "", "", " WHERE " & Filter))
        RaiseEvent Opened(New HostForm(Server, CStr(form("SAFType")), CInt(If(first("ID"), 0)), mAnswers, mInputs, Me))
    End Sub

    ' The host's services that can't be had here (reports, mail, plugins, registries, Excel, the
    ' file panel) print the request and answer from the data, the file named or the user's queued answer.

    Private Sub Proxy_DoReloadSheet(newID As Integer, ByRef RetVal As Boolean) Handles Proxy.DoReloadSheet
        Server.Show("reload sheet " & newID)
        RetVal = True
    End Sub

    Private Sub Proxy_DoReloadLayout(Layout As Object, AreaName As String, ByRef RetVal As Boolean) Handles Proxy.DoReloadLayout
        Server.Show("reload layout " & TypeName(Layout) & " " & AreaName)
        RetVal = True
    End Sub

    Private Sub Proxy_DoRefreshData(sWhat As String) Handles Proxy.DoRefreshData
        Server.Show("refresh data " & sWhat)
    End Sub

    Private Sub Proxy_DoRefreshCrosstab(sWhat As String) Handles Proxy.DoRefreshCrosstab
        Server.Show("refresh crosstab " & sWhat)
    End Sub

    Private Sub Proxy_DoAddCmdTarget(Cmd As String, FuncName As String, ProcessAfterSAF As Boolean, ByRef RetVal As Boolean) Handles Proxy.DoAddCmdTarget
        Server.Show("command target: " & Cmd & " -> " & FuncName)
        RetVal = True
    End Sub

    ''' <summary>A cross-tab object is the table of that name.</summary>
    Private Sub Proxy_DoGetCTObject(Name As String, Mode As SAFSBEproxy.EnuObjectModes, ByRef DataOB As ISAFObject) Handles Proxy.DoGetCTObject
        If Server.Database.Columns(Name) IsNot Nothing Then DataOB = Server.InitObject(Name)
    End Sub

    Private Sub Proxy_DoSAFExecuteCB(DataOB As ISAFObject, FuncName As String, FuncParms As ISAFParams, Caption As String, ByRef RetVal As Object) Handles Proxy.DoSAFExecuteCB
        Server.Show("execute " & FuncName & " " & Caption & " " & HostServer.Describe(FuncParms))
        RetVal = True
    End Sub

    ''' <summary>The file dialog takes the queued FileName, or is cancelled by answer 2.</summary>
    Private Sub Proxy_DoFileDialog(Params As ISAFParams) Handles Proxy.DoFileDialog
        Dim chosen As Boolean
        Proxy_DoInputBox(Params, SAFMsgBoxStyle.vbOKCancel, "file dialog", chosen)
        If Not chosen Then SAFServFunctions.ParamsValue(Params, "Cancelled") = True
    End Sub

    Private Sub Proxy_DoInitProccessForm(Params As ISAFParams) Handles Proxy.DoInitProccessForm
        Server.Show("process form: " & HostServer.Describe(Params))
    End Sub

    Private Sub Proxy_DoDestroyProccessForm(Params As ISAFParams) Handles Proxy.DoDestroyProccessForm
        Server.Show("process form closed: " & HostServer.Describe(Params))
    End Sub

    Private Sub Proxy_DoGetPassword(ByRef Params As ISAFParams) Handles Proxy.DoGetPassword
        Proxy_DoInputBox(Params, SAFMsgBoxStyle.vbOKCancel, "password", False)
    End Sub

    Private Sub Proxy_DoSetPassword(ByRef Params As ISAFParams) Handles Proxy.DoSetPassword
        Server.Show("set password: " & HostServer.Describe(Params))
    End Sub

    Private Sub Proxy_DoGetVersion(ByRef Params As ISAFParams) Handles Proxy.DoGetVersion
        SAFServFunctions.ParamsValue(Params, "SAFVersion") = GetType(HostForm).Assembly.GetName().Version.ToString()
    End Sub

    Private Sub Proxy_DoPrintReport2(ReportID As Integer, Selection As Object, ByRef RetVal As Object, ByRef Params As ISAFParams) Handles Proxy.DoPrintReport2
        Server.Show("print report " & ReportID & " selection " & HostSession.Show(Selection) & " " & HostServer.Describe(Params))
        RetVal = True
    End Sub

    Private Sub Proxy_DoShowReport(ByRef Params As ISAFParams, ByRef RetVal As Object) Handles Proxy.DoShowReport
        Server.Show("show report " & HostServer.Describe(Params))
        RetVal = True
    End Sub

    Private Sub Proxy_DoSendReport(ReportID As Integer, Selection As Object, Address As String, AttachmentType As String, ByRef RetVal As Object) Handles Proxy.DoSendReport
        Server.Show("send report " & ReportID & " to " & Address & " as " & AttachmentType)
        RetVal = True
    End Sub

    Private Sub Proxy_DoExportReport(ReportID As Integer, Selection As Object, FileName As String, ByRef Params As ISAFParams, ByRef RetVal As Object) Handles Proxy.DoExportReport
        Server.Show("export report " & ReportID & " to " & FileName)
        RetVal = True
    End Sub

    Private Sub Proxy_DoSendMail(ByRef Params As ISAFParams, ByRef RetVal As Object) Handles Proxy.DoSendMail
        Server.Show("send mail " & HostServer.Describe(Params))
        RetVal = True
    End Sub

    Private Sub Proxy_DoShowMailForm(ByRef pParams As ISAFParams, ByRef outErr As Object) Handles Proxy.DoShowMailForm
        Server.Show("mail form " & HostServer.Describe(pParams))
        outErr = ""
    End Sub

    ''' <summary>The plugin reports through the script's callback, and its answer is the result.</summary>
    Private Sub Proxy_DoPluginImport(PluginName As String, Filename As String, Params As ISAFParams, Callback As ISAFCallback, ByRef RetVal As Object) Handles Proxy.DoPluginImport
        Server.Show("plugin import " & PluginName & " " & Filename)
        If Callback IsNot Nothing Then RetVal = Callback.Notify(0, enuSAFNotifies.safNotifyNone, "import " & Filename)
    End Sub

    Private Sub Proxy_DoPluginExport(PluginName As String, OB As ISAFObject, Selection As Object, Filename As String, Params As ISAFParams, Callback As ISAFCallback, ByRef RetVal As Object) Handles Proxy.DoPluginExport
        Server.Show("plugin export " & PluginName & " " & Filename)
        If Callback IsNot Nothing Then RetVal = Callback.Notify(0, enuSAFNotifies.safNotifyNone, "export " & Filename)
    End Sub

    ''' <summary>The wages data file is a text file: the field names on its first line, then a row a line, tab-separated.</summary>
    Private Sub Proxy_DoExcelWagesImport(FormulasFileName As String, DataFileName As String, ByRef outResultOB As ISAFObject) Handles Proxy.DoExcelWagesImport
        Server.Show("excel wages import " & FormulasFileName & " " & DataFileName)
        Dim lines() As String = IO.File.ReadAllLines(DataFileName)
        Dim names() As String = Split(lines(0), vbTab)
        Dim result As New HostObject(Server, "", "")
        For Each line As String In lines.Skip(1)
            Dim values() As String = Split(line, vbTab)
            result.AddNew()
            For i As Integer = 0 To Math.Min(UBound(names), UBound(values))
                result.let_Field(names(i), HostSession.ParseValue(values(i)))
            Next
        Next
        result.FirstRec()
        outResultOB = result
    End Sub

    ''' <summary>The term table import answers the data file's text.</summary>
    Private Sub Proxy_DoExcelExcelTermTableImport(DataFileName As String, ByRef outResult As String) Handles Proxy.DoExcelExcelTermTableImport
        Server.Show("excel term table import " & DataFileName)
        outResult = IO.File.ReadAllText(DataFileName)
    End Sub

    ''' <summary>The tax registry's answer comes from the companies in the data.</summary>
    Private Sub Proxy_DoCheckKMKR(CompanyRegNo As String, ByRef tResult As String, ByRef Status As Integer) Handles Proxy.DoCheckKMKR
        Server.Show("registry check " & CompanyRegNo)
        Dim found As ISAFObject = Server.SAFConnect.Execute("SELECT Name FROM GRCompany WHERE RegNo = @RegNo", HostServer.Params("RegNo", CompanyRegNo))
        Status = If(found.EOF, 0, 1)
        tResult = If(found.EOF, "", CStr(found("Name")))
    End Sub

    Private Sub Proxy_DoGetRIKCompanyInfo(CompanyName As String, ByRef outResultXML As String, ByRef bResult As Boolean) Handles Proxy.DoGetRIKCompanyInfo
        Server.Show("registry company " & CompanyName)
        outResultXML = CompaniesXML("Name LIKE @Key", CompanyName & "%")
        bResult = outResultXML <> "<companies></companies>"
    End Sub

    Private Sub Proxy_DoGetRIKEInvoiceInfo(RegNo() As String, ReturnName As Boolean, Page As String, ByRef outResultXML As String, ByRef bResult As Boolean) Handles Proxy.DoGetRIKEInvoiceInfo
        Server.Show("registry e-invoice " & Join(RegNo, ","))
        outResultXML = "<companies>"
        For Each r As String In RegNo
            outResultXML &= Mid(CompaniesXML("RegNo = @Key", r), 12).Replace("</companies>", "")
        Next
        outResultXML &= "</companies>"
        bResult = True
    End Sub

    Private Function CompaniesXML(Where As String, Key As String) As String
        Dim found As ISAFObject = Server.SAFConnect.Execute("SELECT Name, RegNo FROM GRCompany WHERE " & Where, HostServer.Params("Key", Key))
        Dim xml As New Text.StringBuilder("<companies>")
        Do While Not found.EOF
            xml.Append("<company><name>" & Security.SecurityElement.Escape(CStr(found("Name"))) & "</name><regno>" & Security.SecurityElement.Escape(CStr(found("RegNo"))) & "</regno></company>")
            found.NextRec()
        Loop
        Return xml.Append("</companies>").ToString()
    End Function

    Private Sub Proxy_DoGetExplanation(pParams As ISAFParams, ByRef outExplanation As String) Handles Proxy.DoGetExplanation
        Server.Show("explanation " & HostServer.Describe(pParams))
        outExplanation = Server.Translate(CStr(SAFServFunctions.ParamsValue(pParams, "Key")))
    End Sub

    Private Sub Proxy_DoExecute(pCommand As String, pParams As ISAFParams, ByRef outErr As String) Handles Proxy.DoExecute
        Server.Show("execute " & pCommand & " " & HostServer.Describe(pParams))
        outErr = "OK"
    End Sub

    Private Sub Proxy_DoCmdHide(pCommand As String, pParams As ISAFParams, ByRef outErr As String) Handles Proxy.DoCmdHide
        Server.Show("hide " & pCommand & " " & HostServer.Describe(pParams))
        outErr = "OK"
    End Sub

    Private Sub Proxy_DoShowFile(FileSrc() As Object, ScreenNum As Integer, PanelPos As Integer) Handles Proxy.DoShowFile
        Server.Show("show file " & DescribeFiles(FileSrc) & " screen " & ScreenNum & " panel " & PanelPos)
    End Sub

    Private Sub Proxy_DoSetFileSource(FileSrc() As Object) Handles Proxy.DoSetFileSource
        Files = If(FileSrc, {})
        Server.Show("files: " & DescribeFiles(FileSrc))
    End Sub

    Private Sub Proxy_DoSetActiveFile(FileKey As String) Handles Proxy.DoSetActiveFile
        Server.Show("active file " & FileKey)
    End Sub

    Private Shared Function DescribeFiles(FileSrc() As Object) As String
        If FileSrc Is Nothing Then Return ""
        Return Join(Array.ConvertAll(FileSrc, Function(f) If(TypeOf f Is FileInfo, DirectCast(f, FileInfo).FileKey & "=" & DirectCast(f, FileInfo).FileName, CStr(f))), ", ")
    End Function
End Class

''' <summary>The rows the user selected, as bookmarks.</summary>
Public Class HostBookmarks
    Implements SelectedBookmarks

    Private ReadOnly mKeys As List(Of Object)

    Public Sub New(Keys As List(Of Object))
        mKeys = Keys
    End Sub

    Public ReadOnly Property Count As Integer Implements SelectedBookmarks.Count
        Get
            Return mKeys.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(Index As Integer) As Object Implements SelectedBookmarks.Item
        Get
            Return mKeys(Index)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mKeys.GetEnumerator()
    End Function
End Class
