' Describes one item by height, width, a type code and an index. It gives a display name from the
' type and writes its non-zero size and type as script lines that start with ".".
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.VB6Helper

<ProgId("UFInfo_NET.UFInfo")> Public Class UFInfo
    Inherits SAFIInfo

    Public Height As Integer
    Public Width As Integer
    Public sType As ODTypes
    Public Index As Integer

    ''' <summary>
    ''' Copies only the four fields declared in this class; members of SAFIInfo are not copied.
    ''' </summary>
    Public Function Clone() As UFInfo
        Dim NewUF As New UFInfo
        With NewUF
            .Height = Me.Height
            .Index = Me.Index
            .sType = Me.sType
            .Width = Me.Width

        End With
        Return NewUF
    End Function

    Public ReadOnly Property Value() As String
        Get
            ' sFileSource and the unset value 0 have no label and return an empty string, which
            ' ToString passes on.
            Select Case Me.sType
                Case ODTypes.sTextEditor
                    Return UIStrings.SStr(UIStrings.safStrings.str_Text)
                Case ODTypes.sPicture
                    Return UIStrings.SStr(UIStrings.safStrings.str_Picture)
                Case Else
                    Return ""
            End Select
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Value
    End Function

    Public ReadOnly Property bIsEmpty() As Boolean
        Get
            ' Index is not checked, so an item that has only an Index still counts as empty.
            If Me.Height = 0 And
                Me.Width = 0 And
                Me.sType = 0 Then
                bIsEmpty = True
            Else
                bIsEmpty = False
            End If
        End Get
    End Property

    Public Overrides Function GetScript(ByRef sc As String, Optional ByVal Tabs As Integer = 0) As String

        If Me.Height <> 0 Then
            sc = sc & ML(".Height = " & CStr(Me.Height), Tabs)
        End If
        If Me.Width <> 0 Then
            sc = sc & ML(".Width = " & CStr(Me.Width), Tabs)
        End If
        ' CStr of the enum gives its number; for example, sPicture is written as ".sType = 2".
        ' Index is never written.
        If Me.sType <> 0 Then
            sc = sc & ML(".sType = " & CStr(Me.sType), Tabs)
        End If
        Return sc
    End Function

    Public Enum ODTypes
        sTextEditor = 1
        sPicture = 2
        sFileSource = 3
    End Enum

End Class
