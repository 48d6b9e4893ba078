' Holds a sheet's caption, expression, filter, order, script and link data, and writes them back
' out as script text. The caption can have one text per language: the sCaption setter,
' AddLangString and the sCaption getter share the mVTexts collection and choose a text by LangID.
' GetScript turns the stored values, including the nested LinkInfo, into script lines.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.VB6Helper

<ComVisible(True)> <ClassInterface(ClassInterfaceType.AutoDual), Guid("258C39A6-EC29-4082-8939-30E0321A8AE9"), ProgId("SheetInfo_NET.SheetInfo")> Public Class SheetInfo
    Inherits SAFIInfo
    Private mCaption As String
    Public sExpr As String
    Public sClone As String
    Private me_LinkInfo As LinkInfo
    ''' <summary>
    ''' The LinkInfo is created on first read, so reading SAFFormIndex or lIDSAFForms also makes
    ''' GetScript write a LnkInfo block.
    ''' </summary>
    Public Property LnkInfo() As LinkInfo
        Get
            If Me.me_LinkInfo Is Nothing Then
                Me.me_LinkInfo = New LinkInfo
            End If
            Return Me.me_LinkInfo
        End Get
        Set(ByVal value As LinkInfo)
            Me.me_LinkInfo = value
        End Set
    End Property
    Public Property SAFFormIndex() As String
        Get
            Return LnkInfo.FormSAFIndex
        End Get
        Set(ByVal Value As String)
            LnkInfo.FormSAFIndex = Value
        End Set
    End Property
    Public Property lIDSAFForms() As Integer
        Get
            Return LnkInfo.FormID
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property


    Public isLoaded As Boolean
    Public needRefresh As Boolean
    Public isSingle As Boolean
    Public sScript As String

    Public sFilter As String
    Public sOrder As String
    Public aDS As Object
    Public LangID As Integer

    '' Multi Language support
    Private mVTexts As ValueTexts


    Public Overloads Property sCaption() As String
        Get
            Dim captionText As String  '' pentru caption
            Dim res As String = ""
            captionText = mCaption
            ' The text stored under "_" plus LangID is used first. If it is missing and LangID is
            ' not 4, the "_3" text is used. An empty result, or LangID 0, falls back to mCaption.
            If Me.LangID <> 0 And Me.mVTexts IsNot Nothing Then
                If Me.mVTexts.Exists("_" & Me.LangID) Then
                    res = Me.mVTexts.Item("_" & Me.LangID).Item(0)
                Else
                    '' daca nu avem caption pentru engleza -> romana
                    If Me.LangID <> 4 AndAlso Me.mVTexts.Exists("_" & 3) Then
                        res = Me.mVTexts.Item("_" & 3).Item(0)
                    End If
                End If
                If res <> "" Then
                    captionText = res
                End If
            End If
            Return captionText
        End Get
        Set(value As String)
            ' With a language set, the first caption fills the empty mCaption and later ones are
            ' stored per language, so this setter never overwrites a non-empty mCaption while
            ' LangID is non-zero.
            If Me.LangID <> 0 Then
                If Me.mCaption = "" Then
                    Me.mCaption = value
                Else
                    Me.AddLangString(value, Me.LangID)
                End If
            Else
                Me.mCaption = value
            End If
        End Set
    End Property
    Public Function AddLangString(ByVal Text As String, ByVal LangID As Integer) As Boolean
        If Me.mVTexts Is Nothing Then
            Me.mVTexts = New ValueTexts
        End If
        ' An existing key has its first text replaced rather than being added a second time.
        If Me.mVTexts.Exists("_" & LangID) Then
            Me.mVTexts.Item("_" & LangID).Item(0) = Text
        Else
            Me.mVTexts.Add("_" & LangID, Text, LangID)
        End If

    End Function

    ''' <summary>
    ''' Appends script lines to sc that start with "." and so set the members again inside a With
    ''' block. Only non-empty values are written. The Dim line is put in front only if sc, searched
    ''' without regard to case, does not already contain it.
    ''' </summary>
    Public Overrides Function GetScript(ByRef sc As String, Optional ByVal Tabs As Integer = 0) As String
        If InStr(sc, "Dim SIVar As Variant", vbTextCompare) = 0 Then
            sc = ML("Dim SIVar As Variant") & sc
        End If
        sc = sc & ML("On Error Resume Next")
        If Me.mCaption <> "" Then
            sc = sc & ML(".sCaption = " & CHQ(Me.mCaption), Tabs)
        End If
        If Not (Me.mVTexts Is Nothing) Then
            Dim NowV As ValueText
            For Each NowV In Me.mVTexts
                ' Mid drops the leading "_", turning the key back into the language number passed
                ' to AddLangString.
                sc = sc & ML(".AddLangString " & CHQ(NowV.Item(0)) & ", " & Mid(NowV.Key, 2), Tabs)
            Next
        End If
        If bLocked = True Then sc = sc & ML(".bLocked = True", Tabs)
        If Me.sExpr <> "" Then
            sc = sc & ML(".sExpr = " & CHQ(Me.sExpr), Tabs)
        End If
        If Me.sFilter <> "" Then
            sc = sc & ML(".sFilter = " & CHQ(Me.sFilter), Tabs)
        End If
        If Me.sOrder <> "" Then
            sc = sc & ML(".sOrder = " & CHQ(Me.sOrder), Tabs)
        End If
        If Me.sScript <> "" Then
            sc = sc & ML(".sScript = " & CHQ(Me.sScript), Tabs)
        End If
        ' Checks the field rather than LnkInfo, so writing the script does not create an empty
        ' LinkInfo. Its lines are nested one tab deeper.
        If Not (Me.me_LinkInfo Is Nothing) Then
            sc = sc & ML("With .LnkInfo", Tabs)
            sc = Me.me_LinkInfo.GetScript(sc, Tabs + 1)
            sc = sc & ML("End With", Tabs)
        End If
        Return sc
    End Function

End Class
