' Plain stand-in for a document form of the host application: it loads the form's script by
' ProgId, binds it to the proxy and the form's data, and answers every request the script makes
' through SAFSBEproxy, printing what the host would show.
Imports Mellaria.SAF.ScriptProxy
Imports Mellaria.SAF.ServFunctions

Public Class HostForm
    Public WithEvents Proxy As SAFSBEproxy
    Public Script As Object
    Public ReadOnly Server As HostServer
    Public ReadOnly SAFType As String
    Public DocData As HostObject
    Public ReadOnly RowName As String
    Public ReadOnly MenuItems As New List(Of String)
    Public ReadOnly UIProperties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Public Selection As New List(Of Integer)
    Private ReadOnly mAnswers As Queue(Of Integer)
    Private ReadOnly mInputs As Dictionary(Of String, String)
    Private ReadOnly mCaches As New Dictionary(Of String, HostObject)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mSettings As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Opens record ID of a type (0 = a new record) and runs the form's script on it.</summary>
    Public Sub New(Server As HostServer, SAFType As String, ID As Integer, Answers As Queue(Of Integer), Inputs As Dictionary(Of String, String), Optional ParentForm As HostForm = Nothing)
        Me.Server = Server
        Me.SAFType = SAFType
        mAnswers = Answers
        mInputs = Inputs
        If ID = 0 Then
            DocData = DirectCast(Server.NewObject(SAFType), HostObject)
            DocData.Immediate = False
            DocData.AddNew()
        Else
            DocData = New HostObject(Server, SAFType, "SELECT * FROM " & HostDatabase.QuoteName(SAFType) & " WHERE ID = @ID", HostServer.Params("ID", ID))
            If DocData.EOF Then Throw New ArgumentException(SAFType & " " & ID & " not found")
        End If
        RowName = SAFServFunctions.GetRowName(SAFType)
        If RowName <> "" AndAlso Server.Database.Columns(RowName) Is Nothing Then RowName = ""

        Proxy = CType(CreateObject("SAFSBEproxy_NET.SAFSBEproxy"), SAFSBEproxy)
        If ParentForm IsNot Nothing Then Proxy.Parent = ParentForm.Proxy
        Dim form As New ISAFUIObject
        AddHandler form.PropertiesGet, Sub(name As String, ByRef value As Object) value = If(UIProperties.ContainsKey(name), UIProperties(name), Nothing)
        AddHandler form.PropertiesSet, Sub(name As String, ByRef value As Object) UIProperties(name) = value
        UIProperties("Caption") = SAFType
        Proxy.AddUIOB("_form_", form)

        Script = CreateObject("DocFunc_NET.DocFunc")
        Script.Doc = Proxy
        Script.DocData = DocData
        Script.SAFServer = Server
        Script.Create()
        Script.Doc_Initialize()
        Script.Doc_Activate()
        Script.Doc_Show()
        If Rows IsNot Nothing Then Script.SetRowOB(Rows)
        For Each list As KeyValuePair(Of String, ValueTexts) In Proxy.CValuelists
            Dim items As New List(Of String)
            For Each vt As ValueText In list.Value
                items.Add(vt.Key & "=" & vt.Text)
            Next
            Server.Show("values " & list.Key & ": " & Join(items.ToArray(), ", "))
        Next
        Server.Show("opened " & SAFType & " " & CStr(DocData("ID")) & " (" & CStr(UIProperties("Caption")) & ")")
    End Sub

    ''' <summary>The form's row part, or Nothing for a form without rows.</summary>
    Public ReadOnly Property Rows As HostObject
        Get
            If RowName = "" Then Return Nothing
            Return DirectCast(Proxy(RowName), HostObject)
        End Get
    End Property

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
        Dim cell As New Cellinfo With {.xExpr = Name, .Expr = Name, .OldValue = ob(Name), .Value = Value}
        ob(Name) = Value
        Proxy.Cell = cell
        Proxy.ActiveCell = cell
        Proxy.Value = Value
        Proxy.Text = CStr(Value)
    End Sub

    ''' <summary>The host calls a handler or menu function of the script by name.</summary>
    Public Function CallScript(Name As String, ParamArray Args() As Object) As Object
        Return CallByName(Script, Name.TrimStart("@"c, "*"c), CallType.Method, Args)
    End Function

    ''' <summary>Saving: the script's Doc_Valid decides, then the header and the rows are written.</summary>
    Public Function Save() As Boolean
        If Not CBool(CallScript("Doc_Valid")) Then
            Server.Show("not saved")
            Return False
        End If
        Server.WriteRow(SAFType, DocData.CurrentRow)
        Dim part As HostObject = Rows
        If part IsNot Nothing Then
            For Each r As HostRow In part.DeletedRows
                Server.Database.Execute("DELETE FROM " & HostDatabase.QuoteName(RowName) & " WHERE ID = @ID", HostServer.Params("ID", r.Values("ID")))
            Next
            part.DeletedRows.Clear()
            For Each r As HostRow In part.Rows
                r.Values("IDDoc") = DocData("ID")
                Server.WriteRow(RowName, r)
            Next
        End If
        Server.Show("saved " & SAFType & " " & CStr(DocData("ID")))
        Return True
    End Function

    Private Function NextAnswer(DefaultAnswer As Integer) As Integer
        If mAnswers.Count > 0 Then Return mAnswers.Dequeue()
        Return DefaultAnswer
    End Function

    Private Sub Proxy_DoGetObject(Name As String, Mode As SAFSBEproxy.EnuObjectModes, ByRef DataOB As ISAFObject) Handles Proxy.DoGetObject
        If Name = "DocData" Then
            DataOB = DocData
        ElseIf Name = RowName AndAlso RowName <> "" Then
            Dim part As New HostObject(Server, RowName, "SELECT * FROM " & HostDatabase.QuoteName(RowName) & " WHERE IDDoc = @ID ORDER BY ID", HostServer.Params("ID", If(DocData("ID"), 0))) With {.LinkField = "IDDoc", .Parent = DocData}
            DataOB = part
        End If
    End Sub

    Private Sub Proxy_DoMsgBox2(Prompt As String, Buttons As SAFMsgBoxStyle, Title As String, ByRef RetVal As SAFMsgBoxResult, Params As ISAFParams) Handles Proxy.DoMsgBox2
        Dim answer As Integer = NextAnswer(If((Buttons And 7) = MsgBoxStyle.YesNo OrElse (Buttons And 7) = MsgBoxStyle.YesNoCancel, MsgBoxResult.Yes, MsgBoxResult.Ok))
        Server.Show("message: " & Replace(Prompt, vbCrLf, " ") & " -> " & answer)
        RetVal = CType(answer, SAFMsgBoxResult)
    End Sub

    Private Sub Proxy_DoInputBox(Params As ISAFParams, Buttons As SAFMsgBoxStyle, Title As String, ByRef RetVal As Boolean) Handles Proxy.DoInputBox
        For Each key As String In mInputs.Keys
            SAFServFunctions.ParamsValue(Params, key) = mInputs(key)
        Next
        mInputs.Clear()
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
        Server.Show("menu: " & sCaption & " -> " & sFuncName)
    End Sub

    Private Sub Proxy_DoCmdExecute(Cmd As String, Posted As Boolean, Param As Object, ByRef Result As Boolean) Handles Proxy.DoCmdExecute
        Server.Show("command: " & Cmd)
        Result = If(Cmd = "cmdDataSave", Save(), True)
    End Sub

    Private Sub Proxy_DoInvokeFunc(FuncName As String, ByRef RetVal As Object) Handles Proxy.DoInvokeFunc
        RetVal = CallScript(FuncName)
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

    Private Sub Proxy_DoOnNewRow(ByRef RetVal As Boolean) Handles Proxy.DoOnNewRow
        RetVal = Rows IsNot Nothing AndAlso Rows.CurrentRow IsNot Nothing AndAlso Rows.CurrentRow.IsNew
    End Sub

    Private Sub Proxy_DoDataChanged() Handles Proxy.DoDataChanged
        Server.Show("data changed")
    End Sub

    ''' <summary>The rows of the link's table that belong to the current row of a part.</summary>
    Private Sub Proxy_DoGetCache(sData As String, sLink As String, ByRef obCache As ISAFObject) Handles Proxy.DoGetCache
        Dim owner As HostObject = DirectCast(Proxy(sData), HostObject)
        If owner Is Nothing OrElse owner.CurrentRow Is Nothing Then Exit Sub
        Dim key As String = sData & "|" & sLink & "|" & owner.CurrentRow.Key
        If Not mCaches.ContainsKey(key) Then
            Dim table As String = Server.LinkTable(sLink)
            Dim cols As List(Of String) = Server.Database.Columns(table)
            Dim linkField As String = "ID" & owner.SAFType
            Dim cache As HostObject
            If cols IsNot Nothing AndAlso cols.Contains(linkField) Then
                cache = New HostObject(Server, table, "SELECT * FROM " & HostDatabase.QuoteName(table) & " WHERE " & HostDatabase.QuoteName(linkField) & " = @ID", HostServer.Params("ID", If(owner("ID"), 0))) With {.LinkField = linkField}
            Else
                cache = New HostObject(Server, "", "")
            End If
            cache.Parent = owner
            mCaches(key) = cache
        End If
        obCache = mCaches(key)
    End Sub

    Private Sub Proxy_DoCheckCache(sData As String, sLink As String, ByRef bExists As Boolean) Handles Proxy.DoCheckCache
        Dim owner As HostObject = DirectCast(Proxy(sData), HostObject)
        bExists = owner IsNot Nothing AndAlso owner.CurrentRow IsNot Nothing AndAlso mCaches.ContainsKey(sData & "|" & sLink & "|" & owner.CurrentRow.Key)
    End Sub

    Private Sub Proxy_DoReleaseCache(sData As String, sLink As String) Handles Proxy.DoReleaseCache
        Dim owner As HostObject = DirectCast(Proxy(sData), HostObject)
        If owner IsNot Nothing AndAlso owner.CurrentRow IsNot Nothing Then mCaches.Remove(sData & "|" & sLink & "|" & owner.CurrentRow.Key)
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
                Value = True
            Case "IsGrid", "IsLockedByNoAutoEdit", "IsChanged"
                Value = False
        End Select
    End Sub

    Private Sub Proxy_DoGetSettings(sKey As String, vDefault As Object, ByRef vRetVal As Object) Handles Proxy.DoGetSettings
        vRetVal = If(mSettings.ContainsKey(sKey), mSettings(sKey), vDefault)
    End Sub

    Private Sub Proxy_DoSetSettings(sKey As String, vVal As String) Handles Proxy.DoSetSettings
        mSettings(sKey) = vVal
    End Sub

    Private Sub Proxy_DoShowForm(FormID As Object, Filter As String, Order As String, Linked As Boolean, DataOB As ISAFObject, OpenMode As String) Handles Proxy.DoShowForm
        Server.Show("show form " & CStr(FormID) & If(Filter = "", "", " filter " & Filter) & If(OpenMode = "", "", " mode " & OpenMode))
    End Sub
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
