' Plain stand-in for the host's SQL Server database: SQLite in memory, filled from a SQL file.
' The T-SQL forms that the project's SQL uses and SQLite lacks are rewritten just before a
' statement runs, or given to SQLite as functions (getdate, Year); the SQL in src stays as written.
Imports System.Data
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class HostDatabase
    Private ReadOnly mConnection As SqliteConnection

    Shared Sub New()
        SqliteFunction.RegisterFunction(GetType(SqlGetDate))
        SqliteFunction.RegisterFunction(GetType(SqlYear))
    End Sub

    Public Sub New(SQLFile As String)
        mConnection = New SqliteConnection("Data Source=:memory:;Version=3")
        mConnection.Open()
        If SQLFile <> "" Then Execute(IO.File.ReadAllText(SQLFile), Nothing, False)
    End Sub

    ''' <summary>
    ''' T-SQL forms rewritten for SQLite: TOP n, N'…', WITH (NOLOCK), IsNull(a, b), IF OBJECT_ID(…)
    ''' IS NOT NULL DROP TABLE, UPDATE alias … FROM table alias [INNER JOIN …], and a date cast to
    ''' int (days from 1900-01-01).
    ''' </summary>
    Public Shared Function Rewrite(SQL As String) As String
        SQL = Regex.Replace(SQL, "^\s*IF\s+OBJECT_ID\s*\(\s*N?'[^']*'\s*,\s*N?'U'\s*\)\s+IS\s+NOT\s+NULL\s+DROP\s+TABLE\s+", "DROP TABLE IF EXISTS ", RegexOptions.IgnoreCase)
        SQL = Regex.Replace(SQL, "\bCast\s*\(\s*([\w.]*Date)\s+as\s+int\s*\)", "Cast(julianday($1) - julianday('1900-01-01') AS int)", RegexOptions.IgnoreCase)
        ' SQLite's UPDATE … FROM names the target table after UPDATE; its join condition goes to WHERE.
        Dim upd As Match = Regex.Match(SQL, "^\s*UPDATE\s+(\w+)\s+SET\s+(.*?)\s+FROM\s+(\w+)\s+\1\s+(?:INNER\s+JOIN\s+(\w+\s+\w+)\s+ON\s+(.*?)\s+)?((?:INNER\s+JOIN|LEFT\s+JOIN|WHERE)\b.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If upd.Success Then
            Dim rest As String = upd.Groups(6).Value
            If upd.Groups(4).Success Then rest = "FROM " & upd.Groups(4).Value & " " & Regex.Replace(rest, "\bWHERE\b(.*)$", "WHERE (" & upd.Groups(5).Value.Replace("$", "$$") & ") AND ($1)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            SQL = "UPDATE " & upd.Groups(3).Value & " AS " & upd.Groups(1).Value & " SET " & upd.Groups(2).Value & " " & rest
        End If
        Dim top As Match = Regex.Match(SQL, "^\s*SELECT\s+(DISTINCT\s+)?TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
        If top.Success Then SQL = "SELECT " & top.Groups(1).Value & SQL.Substring(top.Length) & " LIMIT " & top.Groups(2).Value
        SQL = Regex.Replace(SQL, "\bN'", "'")
        SQL = Regex.Replace(SQL, "\s+WITH\s*\(\s*NOLOCK\s*\)", "", RegexOptions.IgnoreCase)
        SQL = Regex.Replace(SQL, "\bIsNull\s*\(", "IfNull(", RegexOptions.IgnoreCase)
        Return SQL
    End Function

    ''' <summary>The rows of a query, values by column name; @names are bound from Params.</summary>
    Public Function Query(SQL As String, Optional Params As ISAFParams = Nothing) As DataTable
        Using cmd As SqliteCommand = Command(SQL, Params, True)
            Dim table As New DataTable
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                For i As Integer = 0 To reader.FieldCount - 1
                    table.Columns.Add(reader.GetName(i), GetType(Object))
                Next
                Do While reader.Read()
                    Dim row As DataRow = table.NewRow()
                    For i As Integer = 0 To reader.FieldCount - 1
                        row(i) = reader.GetValue(i)
                    Next
                    table.Rows.Add(row)
                Loop
            End Using
            Return table
        End Using
    End Function

    Public Function Execute(SQL As String, Optional Params As ISAFParams = Nothing, Optional DoRewrite As Boolean = True) As Integer
        Using cmd As SqliteCommand = Command(SQL, Params, DoRewrite)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>The column names of a table, or Nothing when there is no such table.</summary>
    Public Function Columns(TableName As String) As List(Of String)
        Dim t As DataTable = Query("PRAGMA table_info(" & QuoteName(TableName) & ")")
        If t.Rows.Count = 0 Then Return Nothing
        Dim names As New List(Of String)
        For Each r As DataRow In t.Rows
            names.Add(CStr(r("name")))
        Next
        Return names
    End Function

    ''' <summary>True when the table exists and has that column.</summary>
    Public Function HasColumn(TableName As String, ColumnName As String) As Boolean
        Dim cols As List(Of String) = Columns(TableName)
        Return cols IsNot Nothing AndAlso cols.Exists(Function(c) c.Equals(ColumnName, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Shared Function QuoteName(Name As String) As String
        Return """" & Replace(Name, """", """""") & """"
    End Function

    ''' <summary>A value as the database stores it: dates as ISO text, decimals as doubles.</summary>
    Public Shared Function ToDb(Value As Object) As Object
        If Value Is Nothing Then Return DBNull.Value
        If TypeOf Value Is Date Then
            Dim d As Date = CDate(Value)
            Return d.ToString(If(d.TimeOfDay.Ticks = 0, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), Globalization.CultureInfo.InvariantCulture)
        End If
        If TypeOf Value Is Decimal Then Return CDbl(Value)
        If TypeOf Value Is Boolean Then Return If(CBool(Value), 1, 0)
        Return Value
    End Function

    ''' <summary>A value as the scripts see it: Null is Nothing, whole numbers are Integer, others Decimal.</summary>
    Public Shared Function FromDb(Value As Object) As Object
        If Value Is Nothing OrElse IsDBNull(Value) Then Return Nothing
        If TypeOf Value Is Long Then
            Dim l As Long = CLng(Value)
            If l >= Integer.MinValue AndAlso l <= Integer.MaxValue Then Return CInt(l)
            Return l
        End If
        If TypeOf Value Is Double OrElse TypeOf Value Is Single Then Return CDec(Value)
        Return Value
    End Function

    Private Function Command(SQL As String, Params As ISAFParams, DoRewrite As Boolean) As SqliteCommand
        Dim cmd As New SqliteCommand(If(DoRewrite, Rewrite(SQL), SQL), mConnection)
        If Params IsNot Nothing Then
            For Each p As ISAFParams In Params
                cmd.Parameters.AddWithValue("@" & p.Name, ToDb(p.Value))
            Next
        End If
        Return cmd
    End Function

    <SqliteFunction(Name:="GETDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Private Class SqlGetDate
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return ToDb(Now)
        End Function
    End Class

    <SqliteFunction(Name:="YEAR", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Private Class SqlYear
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If args(0) Is Nothing OrElse IsDBNull(args(0)) Then Return DBNull.Value
            Return CDate(args(0)).Year
        End Function
    End Class
End Class
