' Keeps a list of text lines in a String array that grows in steps of ten, so mCount, not the
' array length, tells how many lines are real. Lines can be appended, read or written one at a
' time by a 1-based number, or read and replaced all at once as one CrLf-joined text.
Option Compare Text
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.VB6Helper

<ComVisible(True)> <ClassInterface(ClassInterfaceType.AutoDual), Guid("759B6690-145D-4457-973C-9C9C142B0EF9"), ProgId("StringArray_NET.StringArray")> Public Class StringArray
    'THE SIZE INCREASE
    Private mArr() As String, mCount As Integer

    Public Function Add(ByRef Text As String) As Integer
        ' The array grows only when mCount reaches a multiple of ten. For example, at 10 the
        ' bounds become 0..20.
        If mCount Mod 10 = 0 Then ReDim Preserve mArr(mCount + 10)
        mArr(mCount) = Text
        mCount = mCount + 1
    End Function

    Public Property Text(Optional ByVal Line As Integer = -1) As String
        Get
            'WRITEOUT ALL
            If mCount = 0 Then
                Text = ""
            ElseIf Line = -1 Then
                Text = Join(mArr, vbCrLf)
                ' Join also writes a CrLf for each unused padding slot, so cutting two characters
                ' per slot leaves only the real lines. For example, with 3 lines in slots 0..9,
                ' seven extra CrLf (14 chars) are cut, and then one CrLf closes the text.
                Text = Left(Text, Len(Text) - 2 * (UBound(mArr) + 1 - mCount)) & vbCrLf
            ElseIf Line >= 1 And Line <= mCount Then
                Text = mArr(Line - 1)
            Else
                Text = ""
            End If
        End Get

        Set(ByVal value As String)
            If Line = -1 Then
                'READIN ALL
                mArr = Split(value, vbCrLf)
                mCount = UBound(mArr) + 1
                ' A text ends with a CrLf, after which Split finds one more, empty part: no line.
                If mArr(mCount - 1) = "" Then mCount = mCount - 1
                ReDim Preserve mArr(mCount + 10 - mCount Mod 10)
            ElseIf Line >= 1 Then
                If Line > mCount Then
                    ReDim Preserve mArr(Line + 10 - Line Mod 10)
                    mCount = Line
                End If
                mArr(Line - 1) = value
            End If
        End Set
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Count = mCount
        End Get
    End Property

End Class
