' Holds display style settings (body colors, header colors and font attributes) in two layers:
' private stored values that are set explicitly, and public RT values applied at run time. Each
' property getter returns the stored value when it is set (non-zero, non-empty or not Nothing).
' Otherwise it falls back to the RT value. Clone copies both layers, but bIsEmpty tests only the
' stored layer and GetScript writes out only stored values. A setting that exists only in the RT
' fields is therefore neither counted nor serialized.
Option Compare Text
Option Explicit On
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib

<ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual) _
, ProgId("CIStyle_NET.CIStyle"), Guid("FCC54D53-D3D9-4A34-8904-6A272C169077")>
Public Class CIStyle
    Inherits SAFIInfo
    ''' <summary>
    ''' Zero means "not set" for these colors, and the getters then fall back to the matching RT
    ''' field.
    ''' </summary>
    Private mBackColor, mForeColor, mHeadBackColor, mHeadForeColor As Integer
    ''' <summary>
    ''' These are Object rather than Boolean so that Nothing can mean "not set"; CBool and If both
    ''' treat Nothing as False.
    ''' </summary>
    Private mFontBold, mFontItalic As Object
    Private mFontSize As Single
    Private mFontUnderline As Object
    Private mFontName As String
    ''' <summary>
    ''' An empty string and "0" both count as no modifier in bIsEmpty and GetScript.
    ''' </summary>
    Private mFontSizeModifier As String = ""
    'Run-time modification
    Public RTFontSizeModifier As String = ""
    Public RTBackColor As Integer
    Public RTForeColor As Integer
    Public RTFontBold As [Object]
    Public RTFontItalic As [Object]
    Public RTFontSize As Single
    Public RTFontUnderline As [Object]
    Public RTFontName As String = ""
    Public RTHeadBackColor As Integer
    Public RTHeadForeColor As Integer
    ''' <summary>
    ''' Colors and font name go through the property setters, while bold, italic and underline are
    ''' copied field to field so that Nothing stays Nothing instead of becoming False. The RT fields
    ''' are assigned last, so anything the color setters wrote into the clone's RT fields is
    ''' overwritten with the source's RT values.
    ''' </summary>
    Public Function Clone() As CIStyle
        Dim oNewClone As New CIStyle

        With oNewClone
            .BackColor = mBackColor
            .HeadBackColor = mHeadBackColor
            .mFontBold = mFontBold
            .mFontItalic = mFontItalic
            .FontName = mFontName
            .FontSize = mFontSize
            .mFontUnderline = mFontUnderline
            .ForeColor = mForeColor
            .HeadForeColor = mHeadForeColor
            .FontSizeModifier = mFontSizeModifier
            .RTFontSizeModifier = RTFontSizeModifier
            .RTBackColor = RTBackColor
            .RTFontBold = RTFontBold
            .RTFontItalic = RTFontItalic
            .RTFontName = RTFontName
            .RTFontSize = RTFontSize
            .RTFontUnderline = RTFontUnderline
            .RTForeColor = RTForeColor
            .RTHeadBackColor = RTHeadBackColor
            .RTHeadForeColor = RTHeadForeColor
        End With
        Return oNewClone
    End Function
    ''' <summary>
    ''' Looks only at stored values, so a style whose colors and font come entirely from RT fields
    ''' still reports True.
    ''' </summary>
    Public ReadOnly Property bIsEmpty() As Boolean
        Get
            If mBackColor = 0 AndAlso
                mForeColor = 0 AndAlso
                Not CBool(mFontBold) AndAlso
                Not CBool(mFontItalic) AndAlso
                Not CBool(mFontUnderline) AndAlso
                mFontName = "" AndAlso
                mFontSize = 0 AndAlso
                (mFontSizeModifier = "" OrElse mFontSizeModifier = "0") AndAlso
                mHeadBackColor = 0 AndAlso
                mHeadForeColor = 0 Then Return True
            Return False
        End Get
    End Property
    'The following function returns the Back color for a CIField style
    'within a Document
    Public Property BackColor() As Integer
        Get
            ' Example: with mBackColor 0 and RTBackColor 255 this returns 255; once mBackColor is
            ' 100 it returns 100 whatever RTBackColor holds.
            If (mBackColor = 0) Then
                Return RTBackColor
            Else
                Return mBackColor
            End If
        End Get
        Set(ByVal Value As Integer)
            ' Assigning the value the RT layer already supplies to an unset color is ignored, so
            ' mBackColor stays 0 and the style stays empty. Any other value is stored and also
            ' copied into RTBackColor.
            If (mBackColor = 0) And (Value = RTBackColor) Then Return
            mBackColor = Value
            RTBackColor = Value
        End Set
    End Property
    'Returns the Fore color for a CIField style within a Document
    Public Property ForeColor() As Integer
        Get
            If (mForeColor = 0) Then
                Return RTForeColor
            Else
                Return mForeColor
            End If
        End Get
        Set(ByVal Value As Integer)
            'Special (ugly) case to avoid null value
            If (mForeColor = 0) And (Value = RTForeColor) Then Return
            mForeColor = Value
            RTForeColor = Value
        End Set
    End Property
    Public Property HeadBackColor() As Integer
        Get
            If (mHeadBackColor = 0) Then
                Return RTHeadBackColor
            Else
                Return mHeadBackColor
            End If
        End Get
        Set(ByVal Value As Integer)
            'Special (ugly) case to avoid null value
            If (mHeadBackColor = 0) And (Value = RTHeadBackColor) Then Return
            mHeadBackColor = Value
            RTHeadBackColor = Value
        End Set
    End Property
    Public Property HeadForeColor() As Integer
        Get
            If (mHeadForeColor = 0) Then
                Return RTHeadForeColor
            Else
                Return mHeadForeColor
            End If
        End Get
        Set(ByVal Value As Integer)
            'Special (ugly) case to avoid null value
            If (mHeadForeColor = 0) And (Value = RTHeadForeColor) Then Return
            mHeadForeColor = Value
            RTHeadForeColor = Value
        End Set
    End Property
    Public Property FontSize() As Single
        Get
            If (mFontSize = 0) Then
                Return RTFontSize
            Else
                Return mFontSize
            End If
        End Get
        Set(ByVal Value As Single)
            ' Unlike the color setters, this writes only the stored value and leaves RTFontSize
            ' untouched; FontName, FontSizeModifier and FontUnderline behave the same way.
            mFontSize = Value
        End Set
    End Property
    Public Property FontBold() As Boolean
        Get
            If IsNothing([mFontBold]) Then
                Return RTFontBold
            Else
                Return [mFontBold]
            End If
        End Get
        Set(ByVal value As Boolean)
            ' Any assignment, even False, replaces Nothing with a real Boolean, so from then on
            ' the RT value is no longer consulted.
            [mFontBold] = value
            RTFontBold = value
        End Set
    End Property
    Public Property FontItalic() As Boolean
        Get
            If IsNothing([mFontItalic]) Then
                Return RTFontItalic
            Else
                Return [mFontItalic]
            End If
        End Get
        Set(ByVal value As Boolean)
            [mFontItalic] = value
            RTFontItalic = value
        End Set
    End Property
    Public Property FontUnderline() As Boolean
        Get
            If IsNothing([mFontUnderline]) Then
                Return RTFontUnderline
            Else
                Return [mFontUnderline]
            End If
        End Get
        Set(ByVal value As Boolean)
            [mFontUnderline] = value
        End Set
    End Property
    'Returns the font name of a CIField within a Document
    Public Property FontName() As String
        Get
            If (mFontName = "") Then
                Return RTFontName
            Else
                Return mFontName
            End If
        End Get
        Set(ByVal Value As String)
            mFontName = Value
        End Set
    End Property
    'Font size change as Modifier
    Public Property FontSizeModifier() As String
        Get
            If (mFontSizeModifier = "") Then
                Return RTFontSizeModifier
            Else
                Return mFontSizeModifier
            End If
        End Get
        Set(ByVal Value As String)
            mFontSizeModifier = Value
        End Set
    End Property
    ''' <summary>
    ''' Appends one ML line per stored setting that differs from its default and returns the grown
    ''' sc, which the caller also sees because it is ByRef.
    ''' </summary>
    Public Overrides Function GetScript(ByRef sc As String, Optional ByVal Tabs As Integer = 0) As String
        If mBackColor Then sc = sc & ML(".BackColor=" & mBackColor, Tabs)
        If mForeColor Then sc = sc & ML(".ForeColor=" & mForeColor, Tabs)
        If mHeadBackColor Then sc = sc & ML(".HeadBackColor=" & mHeadBackColor, Tabs)
        If mHeadForeColor Then sc = sc & ML(".HeadForeColor=" & mHeadForeColor, Tabs)
        If [mFontBold] Then sc = sc & ML(".FontBold=True", Tabs)
        If [mFontItalic] Then sc = sc & ML(".FontItalic=True", Tabs)
        If [mFontUnderline] Then sc = sc & ML(".FontUnderline=True", Tabs)
        If mFontName <> "" Then sc = sc & ML(".FontName=" & CHQ(mFontName), Tabs)
        ' CStr follows the current culture, so a comma is replaced to keep a dot as decimal
        ' separator, e.g. 10,5 becomes 10.5.
        If mFontSize Then sc = sc & ML(".FontSize=" & Replace(CStr(mFontSize), ",", "."), Tabs)
        If mFontSizeModifier <> "" And mFontSizeModifier <> "0" Then sc = sc & ML(".FontSizeModifier=" & CHQ(mFontSizeModifier), Tabs)
        Return sc
    End Function

End Class
