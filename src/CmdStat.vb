' Forwards status messages, executed commands and posted commands to the Doc proxy, which must be
' assigned first. Every call runs under On Error Resume Next, so any failure, including an unset
' Doc, is skipped silently.
Option Compare Text
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF
Imports System.Runtime.InteropServices

<Guid("67BBE172-DD2A-4048-BB41-C301C8CD0E12"), ProgId("CmdStat_NET.CmdStat")> <ClassInterface(ClassInterfaceType.AutoDual)> <ComVisible(True)> Public Class CmdStat
    Public Doc As SAFSBEproxy

    Public Sub Message(ByVal Msg As String, Optional ByVal MsgType As Integer = 0)
        On Error Resume Next
        Doc.StatusMsg(Msg)
    End Sub

    Public Sub Execute(ByVal Cmd As String, Optional ByRef Param As Object = Nothing)
        On Error Resume Next
        Doc.CmdExecute(Cmd, Param, False)
    End Sub

    Public Sub Post(ByVal Cmd As String)
        On Error Resume Next
        Doc.CmdPost(Cmd, False)
    End Sub
End Class
