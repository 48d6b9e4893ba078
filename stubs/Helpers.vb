' Stand-ins for the maker's small helper libraries: VB6Helper (parameter bags for old scripts),
' ParameterObjects.SAFUsers (the user's Windows language), and the account and wages formula
' parsers of SAFAccount and SAFWages, which the project only creates (plain stand-ins).
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace VB6Helper
    Public Module VB6Helper
        ''' <summary>A new empty parameter bag.</summary>
        Public Function CreateParams() As ISAFParams
            Return New SAFParams()
        End Function
    End Module
End Namespace

Namespace ParameterObjects
    Public Module SAFUsers
        ''' <summary>The language ID of the user's Windows user interface.</summary>
        Public ReadOnly Property WinLangID As Integer
            Get
                Return Globalization.CultureInfo.CurrentUICulture.LCID
            End Get
        End Property
    End Module
End Namespace

Namespace SAFAccount
    ''' <summary>Plain stand-in for the account-query formula parser; nothing calls its members.</summary>
    Public Class BQExprParser
    End Class
End Namespace

Namespace SAFWages
    ''' <summary>Plain stand-in for the wages formula parser; nothing calls its members.</summary>
    Public Class WQExprParser
    End Class
End Namespace
