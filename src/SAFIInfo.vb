''' <summary>
''' Abstract base with an id, two flags, and a GetScript that subclasses must implement.
''' </summary>
Public MustInherit Class SAFIInfo
    Public lId As Integer
    Public bLocked As Boolean
    Public bBrowser As Boolean

    Public MustOverride Function GetScript(ByRef sc As String, Optional ByVal Tabs As Integer = Nothing) As String

End Class
