''' <summary>
''' A new instance holds "" and Nothing, and Counter starts at 0.
''' </summary>
Friend Class ParserOB

    Private mLabel As String
    ''' <summary>
    ''' The setter stores any string, Nothing included, so callers may still read Nothing after the
    ''' constructor has run.
    ''' </summary>
    Friend Property Label() As String
        Get
            Return mLabel
        End Get
        Set(ByVal Value As String)
            mLabel = Value
        End Set
    End Property

    Private mValue As Object
    Friend Property Value() As Object
        Get
            Return mValue
        End Get
        Set(ByVal Value As Object)
            ' Inside this setter, Value means the setter's parameter, which hides the property of
            ' the same name, so the assignment does not recurse.
            mValue = Value
        End Set
    End Property

    Private mCounter As Integer
    Friend Property Counter() As Integer
        Get
            Return mCounter
        End Get
        Set(ByVal Value As Integer)
            ' Any Integer is stored unchecked, negatives included.
            mCounter = Value
        End Set
    End Property

    Public Sub New()
        mLabel = ""
        mValue = Nothing
    End Sub
End Class
