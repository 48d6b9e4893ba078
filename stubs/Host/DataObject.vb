' Plain stand-in for the host's data objects (ISAFObject): a record set over rows loaded from the
' database, with a cursor, fields by name, dotted paths that follow link fields, "@" fields kept
' in memory, and the rows of a form part that are written when the user saves.
Imports System.Data

''' <summary>One record: its values by field name, and the host's row flags.</summary>
Public Class HostRow
    Public ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Flags As New Dictionary(Of Integer, Object)
    Public IsNew As Boolean
    Public ReadOnly Key As Integer

    ''' <summary>True when the user deleted the row in the grid (it goes when the document is saved).</summary>
    Public ReadOnly Property IsDeleted As Boolean
        Get
            Return Flags.ContainsKey(ISAFObjectAttributeEnum.safAttrDeleted) AndAlso CBool(Flags(ISAFObjectAttributeEnum.safAttrDeleted))
        End Get
    End Property

    Private Shared mNextKey As Integer

    Public Sub New()
        mNextKey += 1
        Key = mNextKey
    End Sub
End Class

Public Class HostObject
    Implements ISAFObject

    Private ReadOnly mServer As HostServer
    Private ReadOnly mType As String
    Private ReadOnly mSQL As String
    Private ReadOnly mParams As ISAFParams
    Private mPos As Integer
    Private mParent As ISAFObject
    Private ReadOnly mMemory As New HostRow

    Public ReadOnly Rows As New List(Of HostRow)
    Public ReadOnly DeletedRows As New List(Of HostRow)
    Public ReadOnly Columns As New List(Of String)(0)
    ''' <summary>The field that links these rows to the parent's ID (IDDoc for a form's rows).</summary>
    Public LinkField As String = ""
    ''' <summary>True for a table object whose Update and Delete write to the database at once.</summary>
    Public Immediate As Boolean

    ''' <summary>A record set of a type (a table name, "" for an in-memory object) over the rows of a query.</summary>
    Public Sub New(Server As HostServer, SAFType As String, SQL As String, Optional Params As ISAFParams = Nothing)
        mServer = Server
        mType = SAFType
        mSQL = SQL
        mParams = Params
        Load()
    End Sub

    Private Sub Load()
        Rows.Clear()
        DeletedRows.Clear()
        Columns.Clear()
        If mSQL = "" Then
            Dim cols As List(Of String) = If(mType = "", Nothing, mServer.Database.Columns(mType))
            If cols IsNot Nothing Then Columns.AddRange(cols)
        Else
            Dim table As DataTable = mServer.Database.Query(mSQL, mParams)
            For Each c As DataColumn In table.Columns
                Columns.Add(c.ColumnName)
            Next
            For Each r As DataRow In table.Rows
                Dim row As New HostRow
                For Each c As DataColumn In table.Columns
                    row.Values(c.ColumnName) = HostDatabase.FromDb(r(c))
                Next
                Rows.Add(row)
            Next
        End If
        mPos = 0
    End Sub

    Public ReadOnly Property CurrentRow As HostRow
        Get
            If mPos >= 0 AndAlso mPos < Rows.Count Then Return Rows(mPos)
            Return Nothing
        End Get
    End Property

    ''' <summary>Moves to the row with that 0-based index.</summary>
    Public Sub MoveTo(Index As Integer)
        mPos = Index
    End Sub

    Public ReadOnly Property Position As Integer
        Get
            Return mPos
        End Get
    End Property

    Public ReadOnly Property Server As HostServer
        Get
            Return mServer
        End Get
    End Property

    Default Public Property Field(Name As Object) As Object Implements ISAFObject.Field
        Get
            Return GetField(CurrentRow, CStr(Name))
        End Get
        Set(value As Object)
            let_Field(Name, value)
        End Set
    End Property

    Public Sub let_Field(Name As Object, Value As Object) Implements ISAFObject.let_Field
        Dim n As String = CStr(Name)
        Dim row As HostRow = If(CurrentRow, mMemory)
        Dim dot As Integer = InStr(n, ".")
        If dot > 0 AndAlso HasColumn("ID" & Left(n, dot - 1)) Then
            ' A field of a linked record is kept with the row, and written to that record on save.
        ElseIf Not n.StartsWith("@") AndAlso Not HasColumn(n) Then
            If mType <> "" OrElse dot > 0 Then Throw New ArgumentException("Field '" & n & "' not found in " & mType)
            Columns.Add(n)
        End If
        row.Values(n) = Value
    End Sub

    Private Function HasColumn(Name As String) As Boolean
        Return Columns.Exists(Function(c) String.Equals(c, Name, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>A field of a row: its own value, an "@" value, or a dotted path through link fields.</summary>
    Private Function GetField(Row As HostRow, Name As String) As Object
        If Row Is Nothing Then Row = mMemory
        If Row.Values.ContainsKey(Name) Then Return Row.Values(Name)
        If Name.StartsWith("@") OrElse Row Is mMemory Then Return Nothing
        If InStr(Name, ".") > 0 Then Return mServer.PathValue(Row, Name)
        If HasColumn(Name) Then Return Nothing
        Throw New ArgumentException("Field '" & Name & "' not found in " & mType)
    End Function

    Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
        Get
            Return mPos >= Rows.Count OrElse mPos < 0
        End Get
    End Property

    Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
        Get
            Return mPos < 0 OrElse Rows.Count = 0
        End Get
    End Property

    Public Sub FirstRec() Implements ISAFObject.FirstRec
        mPos = 0
    End Sub

    Public Sub NextRec() Implements ISAFObject.NextRec
        If mPos < Rows.Count Then mPos += 1
    End Sub

    Public Sub PrevRec() Implements ISAFObject.PrevRec
        If mPos >= 0 Then mPos -= 1
    End Sub

    Public Sub LastRec() Implements ISAFObject.LastRec
        mPos = Rows.Count - 1
    End Sub

    ''' <summary>Row flags (deleted, new, hidden…) and what the object tells of itself.</summary>
    Public Property Attributes(Attr As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim row As HostRow = CurrentRow
            Select Case Attr
                Case ISAFObjectAttributeEnum.safAttrNew
                    Return row IsNot Nothing AndAlso row.IsNew
                Case ISAFObjectAttributeEnum.safAttrEmpty
                    Return Rows.Count = 0
                Case ISAFObjectAttributeEnum.safAttrNull
                    Return False
                Case ISAFObjectAttributeEnum.safAttrEOF
                    Return Rows.Count
                Case ISAFObjectAttributeEnum.safAttrSaved
                    Return row IsNot Nothing AndAlso Not row.IsNew
                Case ISAFObjectAttributeEnum.safAttrDBRowsInfo
                    Return mServer.RowsInfo(mType)
            End Select
            If row IsNot Nothing AndAlso row.Flags.ContainsKey(Attr) Then Return row.Flags(Attr)
            Return Nothing
        End Get
        Set(value As Object)
            If CurrentRow IsNot Nothing Then CurrentRow.Flags(Attr) = value
        End Set
    End Property

    ''' <summary>An empty in-memory object (a SAFObjCache) given a parent becomes a copy of its rows.</summary>
    Public Property Parent As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(value As ISAFObject)
            mParent = value
            If mType = "" AndAlso mSQL = "" AndAlso Rows.Count = 0 AndAlso TypeOf value Is HostObject Then
                Dim source As HostObject = DirectCast(value, HostObject)
                Columns.AddRange(source.Columns)
                For Each r As HostRow In source.Rows
                    Dim copy As New HostRow
                    For Each v As KeyValuePair(Of String, Object) In r.Values
                        copy.Values(v.Key) = v.Value
                    Next
                    Rows.Add(copy)
                Next
                mPos = 0
            End If
        End Set
    End Property

    Public Property Bookmark As Object Implements ISAFObject.Bookmark
        Get
            If CurrentRow Is Nothing Then Return Nothing
            Return CurrentRow.Key
        End Get
        Set(value As Object)
            mPos = Rows.FindIndex(Function(r) r.Key = CInt(value))
            If mPos < 0 Then mPos = Rows.Count
        End Set
    End Property

    Public ReadOnly Property Count As Integer Implements ISAFObject.Count
        Get
            Return Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' With Reload a query is read again from the database; without it the record keeps what the
    ''' user entered (linked fields are read through their link anyway), as a form's rows always do.
    ''' </summary>
    Public Sub Requery(Optional KeepPosition As Boolean = False, Optional KeepCache As Boolean = False, Optional Reload As Boolean = False) Implements ISAFObject.Requery
        If Reload AndAlso mSQL <> "" AndAlso LinkField = "" Then
            Dim pos As Integer = mPos
            Load()
            If KeepPosition Then mPos = pos
        End If
    End Sub

    Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
        Get
            Return mType
        End Get
    End Property

    Public Function Execute(Command As String, Optional Params As ISAFParams = Nothing, Optional Mode As Integer = 0) As Object Implements ISAFObject.Execute
        Select Case Command
            Case "ActualRowCount"
                Return Rows.FindAll(Function(r) Not r.IsDeleted).Count
            Case "RemoveAddedDeletedRows"
                Rows.RemoveAll(Function(r) r.IsNew AndAlso r.IsDeleted)
                Return True
            Case "MakeReport"
                If mType = "DPInventoryB" Then
                    MakeStockReport()
                    Return True
                End If
        End Select
        mServer.Show("execute " & mType & " " & Command & " " & HostServer.Describe(Params))
        Return True
    End Function

    ''' <summary>
    ''' The host's stock report of the current DPInventoryB record: for each of its articles
    ''' (GRArticleIDs) and store, the quantity on hand (less reservations with ReservedD) and the
    ''' pre-reserved quantity, as lines of DPInventoryBRow.
    ''' </summary>
    Private Sub MakeStockReport()
        Dim articles As New List(Of String)(Array.ConvertAll(Split(CStr(Field("GRArticleIDs")), ","), Function(a) Trim(a)))
        Dim reserved As Boolean = CBool(If(Field("ReservedD"), False))
        For Each r As DataRow In mServer.Database.Query("SELECT IDGRArticle, IDDRStore, Sum(Quantity) AS Q, Sum(RQuantity) AS R, Sum(PQuantity) AS P FROM DCurBalanceStore GROUP BY IDGRArticle, IDDRStore").Rows
            If articles.Contains(CStr(r("IDGRArticle"))) Then
                mServer.Database.Execute("INSERT INTO DPInventoryBRow (IDDPInventoryB, IDGRArticle, IDDRStore, TotalQuantity, PreReservedQuantity) VALUES (@ID, @Article, @Store, @Total, @Pre)",
                    HostServer.Params("ID", Field("ID"), "Article", r("IDGRArticle"), "Store", r("IDDRStore"), "Total", CDec(r("Q")) - If(reserved, CDec(r("R")), 0D), "Pre", -CDec(r("P"))))
            End If
        Next
    End Sub

    ''' <summary>Removes the current row; the next row becomes current.</summary>
    Public Sub Delete() Implements ISAFObject.Delete
        Dim row As HostRow = CurrentRow
        If row Is Nothing Then Exit Sub
        Rows.RemoveAt(mPos)
        If Not row.IsNew Then
            If Immediate Then
                mServer.DeleteRow(mType, row)
            Else
                DeletedRows.Add(row)
            End If
        End If
    End Sub

    ''' <summary>A new row at the end, linked to the parent, becomes current.</summary>
    Public Sub AddNew() Implements ISAFObject.AddNew
        Dim row As New HostRow With {.IsNew = True}
        For Each c As String In Columns
            row.Values(c) = Nothing
        Next
        If LinkField <> "" AndAlso mParent IsNot Nothing Then row.Values(LinkField) = mParent.Field("ID")
        If HasColumn("ID") Then row.Values("ID") = 0
        Rows.Add(row)
        mPos = Rows.Count - 1
    End Sub

    ''' <summary>A table object writes the current row now; a form's rows are written on save.</summary>
    Public Sub Update() Implements ISAFObject.Update
        If Immediate AndAlso CurrentRow IsNot Nothing Then mServer.WriteRow(mType, CurrentRow)
    End Sub

    Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
        Get
            Return New HostFields(Me)
        End Get
    End Property

    ''' <summary>Moves to the first row where "Field = value" holds, or past the last.</summary>
    Public Function Find(Criteria As Object, Optional Direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindForward) As Boolean Implements ISAFObject.Find
        Dim parts() As String = Split(CStr(Criteria), "=", 2)
        Dim name As String = Trim(parts(0))
        Dim wanted As String = Trim(Replace(parts(1), "'", ""))
        For i As Integer = 0 To Rows.Count - 1
            Dim v As Object = GetField(Rows(i), name)
            If String.Equals(CStr(v), wanted, StringComparison.OrdinalIgnoreCase) OrElse (IsNumeric(v) AndAlso IsNumeric(wanted) AndAlso CDec(v) = CDec(wanted)) Then
                mPos = i
                Return True
            End If
        Next
        mPos = Rows.Count
        Return False
    End Function

    Public Property Filter As String = "" Implements ISAFObject.Filter
    Private mOrder As String = ""

    ''' <summary>
    ''' Setting the order ("Field, Field DESC…") sorts the rows by it; no order is the order the rows
    ''' were read or added in. The current row stays current.
    ''' </summary>
    Public Property Order As String Implements ISAFObject.Order
        Get
            Return mOrder
        End Get
        Set(value As String)
            mOrder = value
            Dim current As HostRow = CurrentRow
            Dim sorted As IOrderedEnumerable(Of HostRow) = Rows.OrderBy(Function(r) 0)
            For Each part As String In Split(value, ",")
                Dim words() As String = Split(Trim(part), " ")
                Dim name As String = words(0)
                If name = "" Then Continue For
                Dim byField As Comparer(Of HostRow) = Comparer(Of HostRow).Create(Function(a, b) CompareValues(GetField(a, name), GetField(b, name)))
                sorted = If(UBound(words) > 0 AndAlso words(UBound(words)).Equals("DESC", StringComparison.OrdinalIgnoreCase), sorted.ThenByDescending(Function(r) r, byField), sorted.ThenBy(Function(r) r, byField))
            Next
            Dim list As List(Of HostRow) = sorted.ThenBy(Function(r) r.Key).ToList()
            Rows.Clear()
            Rows.AddRange(list)
            If current IsNot Nothing Then mPos = Rows.IndexOf(current)
        End Set
    End Property

    ''' <summary>Empty values first, numbers by value, other values as text without regard to case.</summary>
    Private Shared Function CompareValues(A As Object, B As Object) As Integer
        If A Is Nothing OrElse B Is Nothing Then Return If(A Is Nothing, 0, 1) - If(B Is Nothing, 0, 1)
        If IsNumeric(A) AndAlso IsNumeric(B) Then Return CDec(A).CompareTo(CDec(B))
        Return String.Compare(CStr(A), CStr(B), StringComparison.OrdinalIgnoreCase)
    End Function

    Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mServer.SAFConnect
        End Get
    End Property
End Class

''' <summary>The fields of a data object, as its columns.</summary>
Public Class HostFields
    Implements ISAFFields

    Private ReadOnly mObject As HostObject

    Public Sub New(OB As HostObject)
        mObject = OB
    End Sub

    ''' <summary>A column, or a link field named without its "ID" (SAFFile for IDSAFFile).</summary>
    Public Function Exists(Name As String) As Boolean Implements ISAFFields.Exists
        Return mObject.Columns.Exists(Function(c) String.Equals(c, Name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(c, "ID" & Name, StringComparison.OrdinalIgnoreCase))
    End Function

    Default Public ReadOnly Property Item(Name As Object) As ISAFField Implements ISAFFields.Item
        Get
            If Not Exists(CStr(Name)) Then Return Nothing
            Return New HostField(mObject, CStr(Name))
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Dim list As New List(Of ISAFField)
        For Each c As String In mObject.Columns
            list.Add(New HostField(mObject, c))
        Next
        Return list.GetEnumerator()
    End Function
End Class

''' <summary>A field: numeric when its value is a number; an ID… field links to its table.</summary>
Public Class HostField
    Implements ISAFField

    Private ReadOnly mObject As HostObject
    Private ReadOnly mName As String

    Public Sub New(OB As HostObject, Name As String)
        mObject = OB
        mName = Name
    End Sub

    Public ReadOnly Property Name As String Implements ISAFField.Name
        Get
            Return mName
        End Get
    End Property

    Public ReadOnly Property FType As SAFDataType Implements ISAFField.FType
        Get
            If mObject.CurrentRow IsNot Nothing AndAlso IsNumeric(mObject.Field(mName)) Then Return SAFDataType.safNumeric
            Return 0
        End Get
    End Property

    Public ReadOnly Property LinkObject As String Implements ISAFField.LinkObject
        Get
            If mName Like "ID?*" Then Return mObject.Server.LinkTable(Mid(mName, 3))
            Return ""
        End Get
    End Property

    Public ReadOnly Property LinkAttributes As Integer Implements ISAFField.LinkAttributes
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property LinkProperty As ISAFField Implements ISAFField.LinkProperty
        Get
            If LinkObject = "" Then Return Nothing
            Return New HostField(mObject, "ID")
        End Get
    End Property
End Class
