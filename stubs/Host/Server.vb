' Plain stand-in for the host's server and connection objects (ISAFServer, ISAFConnect) over the
' stand-in database. Options, access rights, translations and table information come from
' tables in the data (SAFUserOption, SAFAccess, SAFTranslation, SAFTableInfo); link names that are
' not table names map to their table through SAFLink. Licence checks stay in force: there is never
' a licence.
Imports System.Data
Imports Mellaria.SAF.ServFunctions

Public Class HostServer
    Implements ISAFServer

    Public ReadOnly Database As HostDatabase
    Private ReadOnly mOutput As IO.TextWriter
    Private ReadOnly mConnect As HostConnect
    Private ReadOnly mLastIDs As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(Database As HostDatabase, Output As IO.TextWriter)
        Me.Database = Database
        mOutput = Output
        mConnect = New HostConnect(Me)
    End Sub

    ''' <summary>Prints what the host would show.</summary>
    Public Sub Show(Text As String)
        mOutput.WriteLine(Text)
    End Sub

    ''' <summary>Prints the rows of a data object, one a line, with their filled fields.</summary>
    Public Sub ShowRows(Title As String, OB As HostObject)
        If Title <> "" Then Show("[" & Title & "]")
        For i As Integer = 0 To OB.Rows.Count - 1
            Dim parts As New List(Of String)
            For Each entry As KeyValuePair(Of String, Object) In OB.Rows(i).Values
                If entry.Value IsNot Nothing AndAlso HostSession.Show(entry.Value) <> "" Then parts.Add(entry.Key & "=" & HostSession.Show(entry.Value))
            Next
            Show(If(OB.Rows.Count > 1, (i + 1) & ": ", "") & Join(parts.ToArray(), ", "))
        Next
    End Sub

    Public Shared Function Params(ParamArray NamesAndValues() As Object) As ISAFParams
        Dim p As New SAFParams()
        For i As Integer = 0 To UBound(NamesAndValues) Step 2
            p.Add(CStr(NamesAndValues(i))).Value = NamesAndValues(i + 1)
        Next
        Return p
    End Function

    ''' <summary>"name=value" for each parameter, sub-parameters in brackets.</summary>
    Public Shared Function Describe(P As ISAFParams) As String
        If P Is Nothing Then Return ""
        Dim parts As New List(Of String)
        For Each item As ISAFParams In P
            Dim inner As String = Describe(item)
            parts.Add(item.Name & "=" & If(TypeOf item.Value Is Array, Join(Array.ConvertAll(DirectCast(item.Value, Object()), Function(v) CStr(v)), "|"), HostSession.Show(item.Value)) & If(inner = "", "", "[" & inner & "]"))
        Next
        Return Join(parts.ToArray(), " ")
    End Function

    ''' <summary>The table a link name stands for (SAFLink), else the name itself.</summary>
    Public Function LinkTable(LinkName As String) As String
        Dim t As DataTable = Database.Query("SELECT TableName FROM SAFLink WHERE LinkName = @LinkName", Params("LinkName", LinkName))
        If t.Rows.Count > 0 Then Return CStr(t.Rows(0)(0))
        Return LinkName
    End Function

    ''' <summary>
    ''' The tables whose records point to records of a table (through an ID<table> field), as rows
    ''' of (table, field, True for rows of documents: a table with IDDoc or DocDate); Nothing for none.
    ''' </summary>
    Public Function RowsInfo(Table As String) As Object(,)
        Dim found As New List(Of Object())
        For Each t As DataRow In Database.Query("SELECT name FROM sqlite_master WHERE type = 'table' ORDER BY name").Rows
            Dim cols As List(Of String) = Database.Columns(CStr(t(0)))
            Dim link As String = cols.Find(Function(c) String.Equals(c, "ID" & Table, StringComparison.OrdinalIgnoreCase))
            If link IsNot Nothing Then found.Add({CStr(t(0)), link, cols.Exists(Function(c) c.Equals("IDDoc", StringComparison.OrdinalIgnoreCase) OrElse c.Equals("DocDate", StringComparison.OrdinalIgnoreCase))})
        Next
        If found.Count = 0 Then Return Nothing
        Dim info(found.Count - 1, 2) As Object
        For i As Integer = 0 To found.Count - 1
            For j As Integer = 0 To 2
                info(i, j) = found(i)(j)
            Next
        Next
        Return info
    End Function

    ''' <summary>The row that a link field's ID points to, or Nothing.</summary>
    Public Function LinkedRow(LinkName As String, ID As Object) As HostRow
        If ID Is Nothing OrElse Not IsNumeric(ID) OrElse CInt(ID) = 0 Then Return Nothing
        Dim ob As New HostObject(Me, LinkTable(LinkName), "SELECT * FROM " & HostDatabase.QuoteName(LinkTable(LinkName)) & " WHERE ID = @ID", Params("ID", ID))
        Return ob.CurrentRow
    End Function

    ''' <summary>A field of a row, following dotted link names.</summary>
    Public Function PathValue(Row As HostRow, Path As String) As Object
        Dim dot As Integer = InStr(Path, ".")
        If dot = 0 Then
            If Row.Values.ContainsKey(Path) Then Return Row.Values(Path)
            Throw New ArgumentException("Field '" & Path & "' not found")
        End If
        Dim linked As HostRow = LinkedRow(Left(Path, dot - 1), PathValue(Row, "ID" & Left(Path, dot - 1)))
        If linked Is Nothing Then Return Nothing
        Return PathValue(linked, Mid(Path, dot + 1))
    End Function

    ''' <summary>
    ''' Writes a row to its table: a new row gets the next free ID of its table, or of all documents.
    ''' Fields written through a link ("SAFFile.FileName") go to the linked record first, a new one
    ''' when the link is empty; a link cleared to 0 gets no record.
    ''' </summary>
    Public Sub WriteRow(Table As String, Row As HostRow)
        For Each link As String In (From k In Row.Values.Keys Where InStr(k, ".") > 0 Select Left(k, InStr(k, ".") - 1) Distinct).ToList()
            Dim linked As New HostRow
            For Each k As String In Row.Values.Keys.Where(Function(x) x.StartsWith(link & ".", StringComparison.OrdinalIgnoreCase)).ToList()
                linked.Values(Mid(k, Len(link) + 2)) = Row.Values(k)
                Row.Values.Remove(k)
            Next
            Dim linkID As Object = If(Row.Values.ContainsKey("ID" & link), Row.Values("ID" & link), Nothing)
            If linkID IsNot Nothing AndAlso CInt(linkID) = 0 Then Continue For
            linked.Values("ID") = If(linkID, 0)
            linked.IsNew = CInt(If(linked.Values("ID"), 0)) = 0
            WriteRow(LinkTable(link), linked)
            Row.Values("ID" & link) = linked.Values("ID")
        Next
        Dim cols As List(Of String) = Database.Columns(Table)
        Dim p As New SAFParams()
        Dim names As New List(Of String)
        For Each c As String In cols
            If Row.Values.ContainsKey(c) AndAlso Not String.Equals(c, "ID", StringComparison.OrdinalIgnoreCase) Then
                names.Add(c)
                p.Add(c).Value = Row.Values(c)
            End If
        Next
        Dim q As String = HostDatabase.QuoteName(Table)
        If Row.IsNew OrElse CInt(If(Row.Values("ID"), 0)) = 0 Then
            ' IDs are not given twice, even after the last record was deleted; documents of all
            ' types share one ID space (GDocument).
            Dim idSpace As String = If(SAFServFunctions.isDocument(mConnect, Me, Table), "GDocument", Table)
            Dim lastID As Integer = CInt(Database.Query("SELECT IfNull(Max(ID), 0) FROM " & HostDatabase.QuoteName(idSpace)).Rows(0)(0))
            If mLastIDs.ContainsKey(idSpace) Then lastID = Math.Max(lastID, mLastIDs(idSpace))
            mLastIDs(idSpace) = lastID + 1
            Row.Values("ID") = lastID + 1
            p.Add("ID").Value = Row.Values("ID")
            names.Add("ID")
            Database.Execute("INSERT INTO " & q & " (" & Join(names.ConvertAll(Function(n) HostDatabase.QuoteName(n)).ToArray(), ", ") & ") VALUES (" & Join(names.ConvertAll(Function(n) "@" & n).ToArray(), ", ") & ")", p, False)
            Row.IsNew = False
        Else
            p.Add("ID").Value = Row.Values("ID")
            Database.Execute("UPDATE " & q & " SET " & Join(names.ConvertAll(Function(n) HostDatabase.QuoteName(n) & " = @" & n).ToArray(), ", ") & " WHERE ID = @ID", p, False)
        End If
    End Sub

    ''' <summary>Removes a saved row from its table; a row never written has nothing to remove.</summary>
    Public Sub DeleteRow(Table As String, Row As HostRow)
        If Not Row.IsNew Then Database.Execute("DELETE FROM " & HostDatabase.QuoteName(Table) & " WHERE ID = @ID", Params("ID", Row.Values("ID")))
    End Sub

    ''' <summary>True for SQL text that reads (SELECT, in any case), as opposed to a table name.</summary>
    Public Shared Function IsQuery(Text As String) As Boolean
        Return Text.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) AndAlso Text.TrimStart().Length > 6 AndAlso Char.IsWhiteSpace(Text.TrimStart()(6))
    End Function

    ''' <summary>A SELECT, or a table name with an optional filter and order.</summary>
    Public Function InitObject(Source As Object, Optional Fields As String = "", Optional Filter As String = "", Optional Order As String = "", Optional RecordSetType As SAFRecordSetType = SAFRecordSetType.safSnapshot) As ISAFObject Implements ISAFServer.InitObject
        Dim src As String = Trim(CStr(Source))
        If Not IsQuery(src) Then
            Dim sql As String = "SELECT " & If(Fields = "", "*", Fields) & " FROM " & HostDatabase.QuoteName(src) & If(Filter = "", "", " WHERE " & Filter) & If(Order = "", "", " ORDER BY " & Order)
            Return New HostObject(Me, src, sql) With {.Immediate = True}
        End If
        Return New HostObject(Me, "", src)
    End Function

    ''' <summary>An empty object of a table (its fields, no rows), or an in-memory cache.</summary>
    Public Function NewObject(Name As String) As ISAFObject Implements ISAFServer.NewObject
        If Name = "SAFObjCache" Then Return New HostObject(Me, "", "")
        Return New HostObject(Me, Name, "") With {.Immediate = True}
    End Function

    ''' <summary>The key's text from SAFTranslation, or the key itself.</summary>
    Public Function Translate(Key As Object, Optional FromLanguage As SAFLanguageEnum = SAFLanguageEnum.saflangSystem, Optional ToLanguage As SAFLanguageEnum = SAFLanguageEnum.saflangSystem) As String Implements ISAFServer.Translate
        Dim t As DataTable = Database.Query("SELECT Text FROM SAFTranslation WHERE SAFKey = @Key", Params("Key", CStr(Key)))
        If t.Rows.Count > 0 Then Return CStr(t.Rows(0)(0))
        Return CStr(Key)
    End Function

    Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
        Return New SAFParams()
    End Function

    Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFServer.SAFConnect
        Get
            Return mConnect
        End Get
    End Property

    ''' <summary>No licence of any kind; the default language from the option SAF/Language, else English.</summary>
    Public ReadOnly Property Attributes(Attr As SAFServerAttributeEnum) As Object Implements ISAFServer.Attributes
        Get
            Select Case Attr
                Case SAFServerAttributeEnum.SAFServerAttribute_NoMCuLicense, SAFServerAttributeEnum.SAFServerAttribute_NoCuLicense
                    Return True
                Case SAFServerAttributeEnum.Sat_DefSAFLanguage
                    Return CInt(mConnect.GetOption(0, "SAF", "Language", SAFLanguageEnum.saflangEnglish))
            End Select
            Return False
        End Get
    End Property

    ''' <summary>One parameter a table (SAFTableInfo), with isDocument, isRegister and SystemTable.</summary>
    Public ReadOnly Property TableInfos As ISAFParams Implements ISAFServer.TableInfos
        Get
            Dim infos As New SAFParams()
            For Each r As DataRow In Database.Query("SELECT * FROM SAFTableInfo").Rows
                Dim ti As ISAFParams = infos.Add(CStr(r("TableName")))
                For Each c As DataColumn In r.Table.Columns
                    If c.ColumnName <> "TableName" Then ti.Add(c.ColumnName).Value = CBool(HostDatabase.FromDb(r(c)))
                Next
            Next
            Return infos
        End Get
    End Property
End Class

Public Class HostConnect
    Implements ISAFConnect

    Private ReadOnly mServer As HostServer

    Public Sub New(Server As HostServer)
        mServer = Server
    End Sub

    ''' <summary>The user's option from SAFUserOption, else the global one (user 0), else the default.</summary>
    Public Function GetUserOption(UserID As Integer, Section As String, Key As String, Optional DefaultValue As Object = Nothing, Optional UseCache As Boolean = True) As Object Implements ISAFConnect.GetUserOption
        Dim t As DataTable = mServer.Database.Query("SELECT OptValue FROM SAFUserOption WHERE Category = @Section AND Name = @Key AND IDSAFUser IN (0, @User) ORDER BY IDSAFUser DESC",
                                                     HostServer.Params("Section", Section, "Key", Key, "User", UserID))
        If t.Rows.Count = 0 Then Return DefaultValue
        Return HostDatabase.FromDb(t.Rows(0)(0))
    End Function

    Public Function GetOption(UserID As Integer, Section As String, Key As String, Optional DefaultValue As Object = Nothing, Optional UseCache As Boolean = True) As Object Implements ISAFConnect.GetOption
        Return GetUserOption(UserID, Section, Key, DefaultValue, UseCache)
    End Function

    Public Sub ExecuteSQL(SQL As String, Optional Options As Integer = 0) Implements ISAFConnect.ExecuteSQL
        mServer.Database.Execute(SQL)
    End Sub

    ''' <summary>
    ''' A SELECT with @parameters gives its rows. Lock takes the edit lock of a record (ID/1,
    ''' SAFType) unless another user holds it (SAFLock): then it answers False with that user's
    ''' IDSAFUser. UnLock gives the user's lock back.
    ''' </summary>
    Public Function Execute(Command As String, Params As ISAFParams) As Object Implements ISAFConnect.Execute
        If HostServer.IsQuery(Command) Then Return New HostObject(mServer, "", Command, Params)
        mServer.Show(LCase(Command) & " " & HostServer.Describe(Params))
        Dim record As ISAFParams = HostServer.Params("SAFType", SAFServFunctions.ParamsValue(Params, "SAFType"), "ID", SAFServFunctions.ParamsValue(Params, "ID", "1"), "User", UserID)
        Select Case LCase(Command)
            Case "lock"
                Dim holder As Integer = LockedBy(CStr(SAFServFunctions.ParamsValue(record, "SAFType")), CInt(SAFServFunctions.ParamsValue(record, "ID")))
                If holder <> 0 Then
                    SAFServFunctions.ParamsValue(Params, "IDSAFUser") = holder
                    Return False
                End If
                mServer.Database.Execute("INSERT INTO SAFLock (SAFType, RecID, IDSAFUser) VALUES (@SAFType, @ID, @User)", record)
            Case "unlock"
                mServer.Database.Execute("DELETE FROM SAFLock WHERE SAFType = @SAFType AND RecID = @ID AND IDSAFUser = @User", record)
        End Select
        Return True
    End Function

    ''' <summary>The other user who holds the edit lock of a record, or 0.</summary>
    Public Function LockedBy(SAFType As String, ID As Integer) As Integer
        Dim t As DataTable = mServer.Database.Query("SELECT IDSAFUser FROM SAFLock WHERE SAFType = @SAFType AND RecID = @ID AND IDSAFUser <> @User", HostServer.Params("SAFType", SAFType, "ID", ID, "User", UserID))
        Return If(t.Rows.Count = 0, 0, CInt(t.Rows(0)(0)))
    End Function

    Public Sub WriteLog(Action As LogActionEnum, ObjectName As String, ObjectID As Integer, Text As String, Info As String, Optional LogDate As Object = Nothing) Implements ISAFConnect.WriteLog
        mServer.Show("log " & ObjectName & " " & ObjectID & ": " & Text & " " & Info)
    End Sub

    ''' <summary>
    ''' The user's rights on an object from SAFAccess (the user's row, else the one for all users,
    ''' user 0): its Access holds the rights granted, as bits. No row is full access.
    ''' </summary>
    Public Function GetAccess(UserID As Integer, ObjectType As String, ObjectName As String, ObjectID As Integer, Access As SAFAccessEnum, Extra As String) As Boolean Implements ISAFConnect.GetAccess
        Dim t As DataTable = mServer.Database.Query("SELECT Access FROM SAFAccess WHERE ObjectType = @Type AND ObjectName = @Name AND IDSAFUser IN (0, @User) ORDER BY IDSAFUser DESC",
                                                     HostServer.Params("Type", ObjectType, "Name", ObjectName, "User", UserID))
        Return t.Rows.Count = 0 OrElse (CInt(t.Rows(0)(0)) And Access) = Access
    End Function

    Public Function GetAudit(UserID As Integer, ObjectType As String, ObjectName As String) As Object Implements ISAFConnect.GetAudit
        Return Nothing
    End Function

    Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property SAFUser As ISAFUser Implements ISAFConnect.SAFUser
        Get
            Return New HostUser(mServer)
        End Get
    End Property

    Public ReadOnly Property DBType As Integer Implements ISAFConnect.DBType
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
        Get
            Return mServer
        End Get
    End Property
End Class

Public Class HostUser
    Implements ISAFUser

    Private ReadOnly mServer As HostServer

    Public Sub New(Server As HostServer)
        mServer = Server
    End Sub

    ''' <summary>The record of the signed-in user (SAFUser); the name is not used.</summary>
    Public Function User(Name As String) As ISAFObject Implements ISAFUser.User
        Return New HostObject(mServer, "SAFUser", "SELECT * FROM SAFUser WHERE ID = @ID", HostServer.Params("ID", mServer.SAFConnect.UserID))
    End Function
End Class
