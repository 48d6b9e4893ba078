' Plain stand-in for the host application, and the project's start: it reads commands, one a
' line, from a script file or standard input, and does the host's part (opening forms, the user's
' typing and menu picks, the script engine's objects), printing what the host would show.
'
'   SAFHost.exe DATA.sql [SCRIPT]
'
' Commands: open TYPE [ID] | copy | back | sub LINK | row [PART] N | newrow | delete | files | drop FILE [SENDER] |
' delfile KEY | lookup FIELD CRITERION | set FIELD VALUE | call NAME [ARGS] | answer N |
' input KEY=VALUE | select N… | save | print FIELD… | show | sql STATEMENT | cell PROPERTY VALUE
' (of Doc.Cell, as the form defines the cell) | new NAME PROGID | new NAME OBJECT.MEMBER [ARGS] |
' call NAME.MEMBER [ARGS] | let NAME.MEMBER [ARGS] VALUE. "Row.FIELD" names a field of the
' current row. The open form's proxy is the object "Doc" and the server "SAFServer". "…" keeps
' spaces in one argument ("" is a quote), Nothing is no value, and an argument that names an
' object made with "new" passes that object.
Imports System.Globalization
Imports Microsoft.VisualBasic.CompilerServices

Public Class HostSession
    Public ReadOnly Server As HostServer
    Public Form As HostForm
    Public ReadOnly Objects As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mAnswers As New Queue(Of Integer)
    Private ReadOnly mInputs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mOutput As IO.TextWriter

    Public Sub New(SQLFile As String, Output As IO.TextWriter)
        mOutput = Output
        Server = New HostServer(New HostDatabase(SQLFile), Output)
    End Sub

    ''' <summary>Runs one command line; an error is printed, as the host shows it.</summary>
    Public Sub Run(Line As String)
        Line = Trim(Line)
        If Line = "" OrElse Line.StartsWith("#") Then Exit Sub
        mOutput.WriteLine("> " & Line)
        Dim words() As String = Split(Line, " ", 2)
        Dim rest As String = If(words.Length > 1, Trim(words(1)), "")
        Try
            Select Case LCase(words(0))
                Case "open"
                    Dim a() As String = Split(rest, " ")
                    Show(New HostForm(Server, a(0), If(a.Length > 1, CInt(a(1)), 0), mAnswers, mInputs))
                Case "copy"
                    Show(New HostForm(Server, Form.SAFType, 0, mAnswers, mInputs, CopyOf:=Form))
                Case "back"
                    Show(Form.ParentForm)
                Case "sub"
                    Show(Form.OpenSub(rest))
                Case "row"
                    Dim a() As String = Split(rest, " ")
                    If a.Length = 1 Then
                        Form.GoToRow(CInt(rest) - 1)
                    Else
                        DirectCast(Form.Proxy(a(0)), HostObject).MoveTo(CInt(a(1)) - 1)
                    End If
                Case "lookup"
                    Dim a() As String = Split(rest, " ")
                    Form.Lookup(a(0), a(1))
                Case "files"
                    Form.QueryFiles()
                Case "drop"
                    Dim a() As String = Tokens(rest)
                    Form.DropFile(a(0), If(a.Length > 1, a(1), "Grid"))
                Case "delfile"
                    Form.DeleteFile(rest)
                Case "newrow"
                    Form.GoToRow(Nothing)
                Case "set"
                    Dim a() As String = Split(rest, " ", 2)
                    Dim value As String = If(a.Length > 1, a(1), "")
                    Form.SetField(a(0), If(value Like """*""", Tokens(value)(0), ParseValue(value)))
                Case "cell"
                    Dim a() As String = Split(rest, " ", 2)
                    If Form.Proxy.Cell Is Nothing Then Form.Proxy.Cell = New Mellaria.SAF.ScriptProxy.Cellinfo
                    CallByName(Form.Proxy.Cell, a(0), CallType.Let, ParseValue(If(a.Length > 1, a(1), "")))
                Case "call", "let"
                    Dim a() As String = Split(rest, " ", 2)
                    Dim args() As Object = Arguments(If(a.Length > 1, a(1), ""))
                    Dim shownArgs() As Object = DirectCast(args.Clone(), Object())
                    Dim result As Object = Nothing
                    If InStr(a(0), ".") = 0 Then
                        result = Form.CallScript(a(0), args)
                    Else
                        Dim target As Object = Objects(Left(a(0), InStr(a(0), ".") - 1))
                        Dim member As String = Mid(a(0), InStr(a(0), ".") + 1)
                        If LCase(words(0)) = "let" Then
                            CallByName(target, member, CallType.Let, args)
                        Else
                            Using New DialogUser(mAnswers, mOutput)
                                result = NewLateBinding.LateGet(target, Nothing, member, args, Nothing, Nothing, Enumerable.Repeat(True, args.Length).ToArray())
                            End Using
                        End If
                    End If
                    If LCase(words(0)) = "call" Then mOutput.WriteLine(a(0) & " = " & Show(result))
                    For i As Integer = 0 To args.Length - 1
                        If Not Equals(args(i), shownArgs(i)) AndAlso Not Equals(args(i), result) Then mOutput.WriteLine("  argument " & (i + 1) & " = " & Show(args(i)))
                    Next
                Case "answer"
                    mAnswers.Enqueue(CInt(rest))
                Case "input"
                    Dim a() As String = Split(rest, "=", 2)
                    mInputs(a(0)) = a(1)
                Case "select"
                    Form.Selection = New List(Of Integer)(Array.ConvertAll(Split(rest, " "), Function(s) CInt(s)))
                Case "delete"
                    Form.DeleteRow()
                Case "save"
                    Form.Save()
                Case "print"
                    For Each name As String In Split(rest, " ")
                        Dim field As String = name
                        Dim ob As HostObject = Form.Target(field)
                        mOutput.WriteLine(name & " = " & Show(ob(field)))
                    Next
                Case "show"
                    Server.ShowRows(Form.SAFType, Form.DocData)
                    If Form.Rows IsNot Nothing Then Server.ShowRows(Form.RowName, Form.Rows)
                Case "sql"
                    If HostServer.IsQuery(rest) Then Server.ShowRows("", DirectCast(Server.InitObject(rest), HostObject)) Else Server.Database.Execute(rest)
                Case "new"
                    Dim a() As String = Split(rest, " ", 3)
                    Dim factory As String = Left(a(1), Math.Max(InStr(a(1), ".") - 1, 0))
                    If Objects.ContainsKey(factory) Then
                        Objects(a(0)) = CallByName(Objects(factory), Mid(a(1), Len(factory) + 2), CallType.Method, Arguments(If(a.Length > 2, a(2), "")))
                    Else
                        Objects(a(0)) = CreateObject(a(1))
                    End If
                    mOutput.WriteLine(a(0) & " = " & TypeName(Objects(a(0))))
                Case Else
                    mOutput.WriteLine("unknown command " & words(0))
            End Select
        Catch ex As Exception
            Dim inner As Exception = ex
            Do While inner.InnerException IsNot Nothing
                inner = inner.InnerException
            Loop
            mOutput.WriteLine("error: " & inner.Message)
        End Try
    End Sub

    ''' <summary>The form the user works in; forms it opens become the current form in turn.</summary>
    Private Sub Show(NewForm As HostForm)
        Form = NewForm
        Objects("Doc") = Form.Proxy
        Objects("SAFServer") = Server
        AddHandler Form.Opened, AddressOf Show
    End Sub

    ''' <summary>Numbers (with a dot) as Decimal, yyyy-MM-dd as a date, anything else as text.</summary>
    Public Shared Function ParseValue(Text As String) As Object
        Dim d As Decimal, dt As Date
        If Text = "Nothing" Then Return Nothing
        If Decimal.TryParse(Text, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, d) Then Return d
        If Date.TryParseExact(Text, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return dt
        Return Text
    End Function

    ''' <summary>Words of a command line; "…" keeps spaces inside one word.</summary>
    Public Shared Function Tokens(Text As String) As String()
        Dim list As New List(Of String)
        For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(Text, QuotedOrWord)
            list.Add(If(m.Groups(1).Success, m.Groups(1).Value.Replace("""""", """"), m.Value))
        Next
        Return list.ToArray()
    End Function

    ''' <summary>Arguments: "…" is text, a name made with "new" is that object, anything else a value.</summary>
    Private Function Arguments(Words As String) As Object()
        Dim list As New List(Of Object)
        For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(Words, QuotedOrWord)
            If m.Groups(1).Success Then
                list.Add(m.Groups(1).Value.Replace("""""", """"))
            ElseIf Objects.ContainsKey(m.Value) Then
                list.Add(Objects(m.Value))
            Else
                list.Add(ParseValue(m.Value))
            End If
        Next
        Return list.ToArray()
    End Function

    Private Const QuotedOrWord As String = """((?:[^""]|"""")*)""|\S+"

    Public Shared Function Show(Value As Object) As String
        If Value Is Nothing Then Return "(nothing)"
        If TypeOf Value Is Date Then Return CDate(Value).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        If TypeOf Value Is Decimal OrElse TypeOf Value Is Double Then Return CDec(Value).ToString(CultureInfo.InvariantCulture)
        If Value.GetType().IsEnum Then Return CStr(CInt(Value))
        If TypeOf Value Is String OrElse Value.GetType().IsPrimitive Then Return CStr(Value)
        Return TypeName(Value)
    End Function
End Class

''' <summary>
''' The user at a dialog that an object opens (a file, folder, colour or font dialog): the next
''' queued answer presses its OK button, or Cancel for answer 2.
''' </summary>
Public Class DialogUser
    Implements IDisposable

    Private WithEvents mTimer As Windows.Forms.Timer
    Private ReadOnly mAnswers As Queue(Of Integer)
    Private ReadOnly mOutput As IO.TextWriter

    Public Sub New(Answers As Queue(Of Integer), Output As IO.TextWriter)
        mAnswers = Answers
        mOutput = Output
        ' Without a display no dialog can open, so there is none to answer.
        If Answers.Count = 0 OrElse (Environment.OSVersion.Platform = PlatformID.Unix AndAlso Environment.GetEnvironmentVariable("DISPLAY") = "") Then Exit Sub
        mTimer = New Windows.Forms.Timer With {.Interval = 200}
        mTimer.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs) Handles mTimer.Tick
        For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms
            If f.Modal AndAlso mAnswers.Count > 0 Then
                Dim cancel As Boolean = mAnswers.Dequeue() = MsgBoxResult.Cancel
                Dim button As Windows.Forms.IButtonControl = If(If(cancel, f.CancelButton, f.AcceptButton), Find(f, If(cancel, "Cancel", "OK")))
                mOutput.WriteLine("dialog: " & f.Text & " -> " & If(cancel, "Cancel", "OK"))
                If button Is Nothing Then f.Close() Else button.PerformClick()
                Exit For
            End If
        Next
    End Sub

    Private Function Find(Parent As Windows.Forms.Control, Text As String) As Windows.Forms.Button
        For Each c As Windows.Forms.Control In Parent.Controls
            If TypeOf c Is Windows.Forms.Button AndAlso c.Text.Replace("&", "") = Text Then Return DirectCast(c, Windows.Forms.Button)
            Dim inner As Windows.Forms.Button = Find(c, Text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mTimer IsNot Nothing Then mTimer.Dispose()
    End Sub
End Class

Public Module Program
    Public Function Main(args() As String) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: SAFHost.exe DATA.sql [SCRIPT]")
            Return 2
        End If
        Dim session As New HostSession(args(0), Console.Out)
        Dim input As IO.TextReader = If(args.Length > 1, New IO.StreamReader(args(1)), Console.In)
        Dim line As String = input.ReadLine()
        Do While line IsNot Nothing
            session.Run(line)
            line = input.ReadLine()
        Loop
        Return 0
    End Function
End Module
