' Stand-in for the maker's JSON library (Mellaria.SAF.SAFJsonParser2); the work is handed on to
' Newtonsoft.Json.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace SAFJsonParser2

    Public Class JSONParser
        ''' <summary>The JSON as XML text under an element named Root; bad JSON throws.</summary>
        Public Function JSON2XML(JSON As String, Root As String) As String
            Return JsonConvert.DeserializeXmlNode(JSON, Root).OuterXml
        End Function

        ''' <summary>The parsed JSON; bad JSON throws.</summary>
        Public Function JSON2Obj(JSON As String) As SAFJObject
            Return New SAFJObject(JToken.Parse(JSON))
        End Function
    End Class

    ''' <summary>A parsed JSON value.</summary>
    Public Class SAFJObject
        Public ReadOnly Property Token As JToken

        Public Sub New(Token As JToken)
            _Token = Token
        End Sub
    End Class

End Namespace
