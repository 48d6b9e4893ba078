' Small text helpers for building generated script lines, plus a way to evaluate an expression
' with the SAF parser.
Option Compare Text

Imports Mellaria.SAF.SAFParser

Friend Module ProxyGlobals

    Function ML(ByVal Txt As String, Optional Tabs As Integer = Nothing) As String
        Dim cnt As Integer
        Dim indent As String = ""
        ' A Tabs value of 0, the default, or any negative value adds no indent.
        For cnt = 1 To Tabs
            indent = indent & vbTab
        Next
        ML = indent & Txt & vbCrLf
    End Function

    ''' <summary>
    ''' a"b becomes "a""b". A literal ends with its line, so a line break becomes " & vbCrLf & ".
    ''' </summary>
    Function CHQ(ByVal Txt As String) As String
        CHQ = Chr(34) & Replace(Txt, Chr(34), Chr(34) & Chr(34), , , vbTextCompare) & Chr(34)
        ' CRLF is replaced before CR or LF alone, so a pair becomes one vbCrLf and not two pieces.
        ' Quotes were doubled first, so the quotes inserted here stay single.
        CHQ = Replace(Replace(Replace(CHQ, vbCrLf, """ & vbCrLf & """), vbCr, """ & vbCr & """), vbLf, """ & vbLf & """)
    End Function


    Public Function TestParser(ByVal Expr As String)
        Dim ep As New ExprParser
        ep.Init(Nothing)
        Return ep.Evaluate(Expr)
    End Function

End Module
