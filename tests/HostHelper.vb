Imports Mellaria.SAF.Host

' The scripts keep their language in a module-level variable, as the host runs one script at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Runs the host stand-in on the demo data, as a user runs it, and keeps what it printed.</summary>
Public Class HostRun
    Public ReadOnly Output As New IO.StringWriter
    Public ReadOnly Session As HostSession

    Public Sub New(ParamArray SQL() As String)
        Session = New HostSession(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "demo.sql"), Output)
        For Each statement As String In SQL
            Session.Server.Database.Execute(statement)
        Next
    End Sub

    ''' <summary>Runs command lines and returns what they printed.</summary>
    Public Function Run(ParamArray Lines() As String) As String
        Dim start As Integer = Output.GetStringBuilder().Length
        For Each line As String In Lines
            Session.Run(line)
        Next
        Return Output.ToString().Substring(start)
    End Function

    Public ReadOnly Property Form As HostForm
        Get
            Return Session.Form
        End Get
    End Property
End Class
