' Stand-in for the maker's expression evaluator (Mellaria.SAF.SAFParser): arithmetic on decimal
' numbers with + - * / ^, parentheses and function calls that the caller computes.
Namespace SAFParser

    Public Interface ISAFParserCallback
        Function ComputeFunction(name As String, ParamArray paramValues() As String) As Object
    End Interface

    Public Class Expression
        Private ReadOnly mCallback As ISAFParserCallback
        Private mText As String
        Private mPos As Integer

        Public Sub New(Callback As ISAFParserCallback)
            mCallback = Callback
        End Sub

        ''' <summary>True after the last Evaluate failed to parse or compute.</summary>
        Public ReadOnly Property IsError As Boolean

        ''' <summary>The value of the expression, or 0 with IsError set.</summary>
        Public Function Evaluate(Text As String) As Decimal
            _IsError = False
            mText = Text
            mPos = 0
            Try
                Dim result As Decimal = ParseSum()
                SkipBlanks()
                If mPos < mText.Length Then Throw New FormatException("Unexpected '" & mText(mPos) & "'")
                Return result
            Catch ex As Exception
                _IsError = True
                Return 0
            End Try
        End Function

        Private Function ParseSum() As Decimal
            Dim result As Decimal = ParseProduct()
            Do While Accept("+"c) OrElse Accept("-"c)
                If mText(mPos - 1) = "+"c Then result += ParseProduct() Else result -= ParseProduct()
            Loop
            Return result
        End Function

        Private Function ParseProduct() As Decimal
            Dim result As Decimal = ParsePower()
            Do While Accept("*"c) OrElse Accept("/"c)
                If mText(mPos - 1) = "*"c Then result *= ParsePower() Else result /= ParsePower()
            Loop
            Return result
        End Function

        Private Function ParsePower() As Decimal
            Dim result As Decimal = ParseUnary()
            If Accept("^"c) Then result = CDec(Math.Pow(CDbl(result), CDbl(ParsePower())))
            Return result
        End Function

        Private Function ParseUnary() As Decimal
            If Accept("-"c) Then Return -ParseUnary()
            If Accept("+"c) Then Return ParseUnary()
            Return ParseAtom()
        End Function

        Private Function ParseAtom() As Decimal
            SkipBlanks()
            If Accept("("c) Then
                Dim inner As Decimal = ParseSum()
                Expect(")"c)
                Return inner
            End If
            Dim start As Integer = mPos
            If mPos < mText.Length AndAlso Char.IsLetter(mText(mPos)) Then
                Do While mPos < mText.Length AndAlso (Char.IsLetterOrDigit(mText(mPos)) OrElse mText(mPos) = "_"c)
                    mPos += 1
                Loop
                Dim name As String = mText.Substring(start, mPos - start)
                Expect("("c)
                Dim args As New List(Of String)
                If Not Accept(")"c) Then
                    Do
                        args.Add(CStr(ParseSum()))
                    Loop While Accept(";"c)
                    Expect(")"c)
                End If
                Return CDec(mCallback.ComputeFunction(name, args.ToArray()))
            End If
            Do While mPos < mText.Length AndAlso (Char.IsDigit(mText(mPos)) OrElse mText(mPos) = "."c)
                mPos += 1
            Loop
            If mPos = start Then Throw New FormatException("Number expected at " & start)
            Return Decimal.Parse(mText.Substring(start, mPos - start), Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Sub SkipBlanks()
            Do While mPos < mText.Length AndAlso Char.IsWhiteSpace(mText(mPos))
                mPos += 1
            Loop
        End Sub

        Private Function Accept(c As Char) As Boolean
            SkipBlanks()
            If mPos < mText.Length AndAlso mText(mPos) = c Then
                mPos += 1
                Return True
            End If
            Return False
        End Function

        Private Sub Expect(c As Char)
            If Not Accept(c) Then Throw New FormatException("'" & c & "' expected at " & mPos)
        End Sub
    End Class

End Namespace
