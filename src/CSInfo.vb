' Holds public settings for one info item: caption, type, expression, width, validation and when
' text, position, flags, script and link references. GetScript turns them into text by emitting
' one line for each setting that differs from its default.
Option Compare Text
Option Explicit On
Option Strict Off
Imports System.Runtime.InteropServices
<Guid("D7AEF5E8-5BC2-41CB-997B-866630D1B288"), ComVisible(True) _
, ClassInterface(ClassInterfaceType.AutoDual) _
, ProgId("CSInfo_NET.CSInfo")>
Partial Public Class CSInfo
    Inherits SAFIInfo
    Public sCaption As String = "" 'Caption same as aibHead(index)
    Public lType As Integer
    Public sExpr As String = ""
    Public iWidth As Integer 'For Formatted values
    Public sValid As String = ""
    Public sWhen As String = ""
    Public iPos As Integer
    Public bSkip As Boolean
    Public bRefresh As Boolean
    Public sScript As String = ""
    'Used for Linked FType Option Code in Receivables
    Public lLinkFType As Integer
    Public lIDLinkForm As Integer 'Referencia a TForms.ID
    'Used for Linked FType Option Sub_Code in Receivables
    Public LinkSAFIndex As String = ""

    ''' <summary>
    ''' Zero, empty and False values are skipped, so a new instance appends nothing and returns sc
    ''' unchanged. Because sc is ByRef, the caller's string grows too. bLocked is written along with
    ''' the fields declared here, and lIDLinkForm is emitted after LinkSAFIndex.
    ''' </summary>
    Public Overrides Function GetScript(ByRef sc As String, Optional ByVal Tabs As Integer = 0) As String
        If sCaption <> "" Then sc = sc & ML(".sCaption = " & CHQ(sCaption), Tabs)
        If lType Then sc = sc & ML(".lType = " & lType, Tabs)
        If sExpr <> "" Then sc = sc & ML(".sExpr = " & CHQ(sExpr), Tabs)
        If iWidth Then sc = sc & ML(".iWidth = " & iWidth, Tabs)
        If bLocked Then sc = sc & ML(".bLocked = True", Tabs)
        If sValid <> "" Then sc = sc & ML(".sValid = " & CHQ(sValid), Tabs)
        If sWhen <> "" Then sc = sc & ML(".sWhen = " & CHQ(sWhen), Tabs)
        If iPos Then sc = sc & ML(".iPos = " & iPos, Tabs)
        If bSkip Then sc = sc & ML(".bSkip = True", Tabs)
        If bRefresh Then sc = sc & ML(".bRefresh = True", Tabs)
        If sScript <> "" Then sc = sc & ML(".sScript = " & CHQ(sScript), Tabs)
        If lLinkFType <> 0 Then sc = sc & ML(".lLinkFType = " & lLinkFType, Tabs)
        If LinkSAFIndex <> "" Then sc = sc & ML(".LinkSAFIndex = " & CHQ(LinkSAFIndex), Tabs)
        If lIDLinkForm <> 0 Then sc = sc & ML(".lIDLinkForm = " & lIDLinkForm, Tabs)
        Return sc
    End Function

End Class
