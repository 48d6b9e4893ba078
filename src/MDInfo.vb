' Emits VB script that rebuilds the sheet array. The two declarations are prepended once, then
' each non-empty aSI element becomes a With block filled by its own GetScript and stored in MDVar,
' which is finally assigned back to .aSI.
Option Compare Text

Imports System.Runtime.InteropServices
Imports System.Windows.Forms

<ComVisible(True)> _
<ProgId("MDInfo_NET.MDInfo")> _
<Guid("952EA40B-36D8-44BC-A7B7-43E7D7368284")> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class MDInfo
Inherits SAFIInfo

    Public aDS As Object
    Public aSI As Object

    Public Overrides Function GetScript(ByRef sc As String, Optional Tabs As Integer = Nothing) As String
        ' InStr returns 0 when the text is absent, and 0 equals Nothing for an Integer, so each
        ' declaration is added only once.
        If InStr(sc, "Dim SI As Object", vbTextCompare) = Nothing Then sc = ML("Dim SI As Object") & sc
        If InStr(sc, "Dim MDVar As Variant", vbTextCompare) = Nothing Then sc = ML("Dim MDVar As Variant") & sc
        sc = sc & ML("On Error Resume Next")

        If IsNothing(aSI) = False Then
            sc = sc & ML("")
            ' The array is sized by the upper bound, so 3 elements give ReDim MDVar(2). Empty
            ' slots are skipped below but still keep their index.
            sc = sc & ML("ReDim MDVar(" & UBound(aSI, 1) & ")", Tabs)
            sc = sc & ML("")

            For cnt As Integer = 0 To UBound(aSI, 1)
                If IsNothing(CType(aSI, Object())(cnt)) = False Then
                    Dim oSheet As SheetInfo = CType(aSI, Object())(cnt)

                    sc = sc & ML("Set SI = New SheetInfo", Tabs)
                    sc = sc & ML("With SI", Tabs)
                    sc = oSheet.GetScript(sc, Tabs + 1)
                    sc = sc & ML("End With", Tabs)
                    sc = sc & ML("Set MDVar(" & cnt & ") = SI", Tabs)
                    sc = sc & ML("")
                    oSheet = Nothing
                End If
            Next
            ' The leading dot needs an enclosing With block that the caller writes.
            sc = sc & ML(".aSI = MDVar", Tabs)
        End If

        GetScript = sc
    End Function
End Class
