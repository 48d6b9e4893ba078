' Stand-in for the maker's parameter bag type library (Mellaria.SAF.SAFParamsTypeLib): a named
' value with named sub-parameters, read and written through SAFServFunctions.ParamsValue.
Namespace SAFParamsTypeLib

    Public Interface ISAFParams
        Inherits IEnumerable
        ReadOnly Property Name As String
        Property Value As Object
        Function Exists(Name As String) As Boolean
        ''' <summary>The sub-parameter of that name, or Nothing.</summary>
        Function Item(Name As String) As ISAFParams
        ''' <summary>The sub-parameter of that name, added when it is missing.</summary>
        Function Add(Name As String) As ISAFParams
    End Interface

    ''' <summary>Sub-parameters keep their order; names ignore case.</summary>
    Public Class SAFParams
        Implements ISAFParams

        Private ReadOnly mName As String
        Private ReadOnly mItems As New List(Of ISAFParams)

        Public Sub New(Optional Name As String = "")
            mName = Name
        End Sub

        Public ReadOnly Property Name As String Implements ISAFParams.Name
            Get
                Return mName
            End Get
        End Property

        Public Property Value As Object Implements ISAFParams.Value

        Public Function Exists(Name As String) As Boolean Implements ISAFParams.Exists
            Return Item(Name) IsNot Nothing
        End Function

        Public Function Item(Name As String) As ISAFParams Implements ISAFParams.Item
            Return mItems.Find(Function(p) String.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function Add(Name As String) As ISAFParams Implements ISAFParams.Add
            Dim p As ISAFParams = Item(Name)
            If p Is Nothing Then
                p = New SAFParams(Name)
                mItems.Add(p)
            End If
            Return p
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function
    End Class

End Namespace
