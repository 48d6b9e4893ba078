' Works as the same ISAFCallback bridge as SAFCBProxy, but has only the public ...Net events and
' no Friend events. Without a ComSourceInterfaces attribute, those events are not COM connection
' points, so they serve .NET subscribers. Public CallBack, InputBox, MsgBox and Notify methods
' forward to the private interface implementations. This lets callers drive the events through the
' class's own dual interface instead of casting to ISAFCallback.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

<ComVisible(True)> _
<ProgId("SAFCBProxy_NET.SAFCBProxy2")> _
<Guid("76D34797-20B2-4349-A871-7C265D742EBE")> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class SAFCBProxy2

    Implements ISAFCallback

    Public Delegate Sub CallBack_Delegate(ByVal callerID As Integer, ByVal sCommand As String, ByVal sMessage As String, ByVal vParam As Object, ByRef Result As Object)

    ''' <summary>
    ''' Holds the CallBackNet handlers in subscription order. Duplicates are allowed, and Remove
    ''' drops the first match.
    ''' </summary>
    Private EventHandlerList As New ArrayList()

    ''' <summary>
    ''' Parameterless so that COM clients can create it by ProgId.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Hidden from IntelliSense. Each non-Nothing handler is started with BeginInvoke and runs on a
    ''' pool thread, possibly after CallBack has returned.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Custom Event CallBackNet As CallBack_Delegate
        AddHandler(ByVal value As CallBack_Delegate)
            EventHandlerList.Add(value)
        End AddHandler
        RemoveHandler(ByVal value As CallBack_Delegate)
            EventHandlerList.Remove(value)
        End RemoveHandler
        RaiseEvent(ByVal callerID As Integer, ByVal sCommand As String, ByVal sMessage As String, ByVal vParam As Object, ByRef Result As Object)
            For Each handler As CallBack_Delegate In EventHandlerList
                If handler IsNot Nothing Then
                    ' Without EndInvoke, the handler's Result never flows back, so CallBack and
                    ' ISAFCallback.CallBack return Nothing.
                    handler.BeginInvoke(callerID, sCommand, sMessage, vParam, Result, Nothing, Nothing)
                End If
            Next
        End RaiseEvent
    End Event
    Public Event InputBoxNet(ByVal callerID As Integer, ByRef Params As ISAFParams, ByVal Buttons As SAFMsgBoxStyle, ByVal Title As String, ByRef Result As Boolean)
    Public Event MsgBoxNet(ByVal callerID As Integer, ByVal Prompt As String, ByVal Buttons As SAFMsgBoxStyle, ByVal Title As String, ByVal Helpfile As String, ByVal Context As Integer, ByRef Result As SAFMsgBoxResult)
    Public Event NotifyNet(ByVal callerID As Integer, ByVal eNotify As enuSAFNotifies, ByVal sMessage As String, ByVal vParam As Object, ByRef Result As Boolean)

    Public Function CallBack(ByVal callerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object
        CallBack = ISAFCallback_CallBack(callerID, sCommand, sMessage, vParam)
    End Function

    ''' <summary>
    ''' Params is passed on ByRef, so an InputBoxNet handler that replaces it changes the caller's
    ''' variable. The Boolean result is False unless a handler sets it.
    ''' </summary>
    Public Function InputBox(ByVal callerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.vbOKOnly, Optional ByVal Title As String = "") As Boolean
        InputBox = ISAFCallback_InputBox(callerID, Params, Buttons, Title)
    End Function

    ''' <summary>
    ''' The Buttons default here, vbDefaultButton1, differs from the vbOKOnly default of InputBox
    ''' and matches the interface method's default.
    ''' </summary>
    Public Function MsgBox(ByVal callerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.vbDefaultButton1, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = Nothing) As SAFMsgBoxResult
        MsgBox = ISAFCallback_MsgBox(callerID, Prompt, Buttons, Title, Helpfile, Context)
    End Function

    ''' <summary>
    ''' Returns False when no NotifyNet handler sets Result.
    ''' </summary>
    Public Function Notify(ByVal callerID As Integer, ByVal eNotify As enuSAFNotifies, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean
        Notify = ISAFCallback_Notify(callerID, eNotify, sMessage, vParam)
    End Function

    Private Function ISAFCallback_CallBack(ByVal callerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object Implements ISAFCallback.CallBack
        ISAFCallback_CallBack = Nothing
        RaiseEvent CallBackNet(callerID, sCommand, sMessage, vParam, ISAFCallback_CallBack)
    End Function
    Private Function ISAFCallback_InputBox(ByVal callerID As Integer, ByRef Params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams, Optional ByVal Buttons As Mellaria.SAF.SAFTypeLibNET.SAFMsgBoxStyle = Mellaria.SAF.SAFTypeLibNET.SAFMsgBoxStyle.vbOKOnly, Optional ByVal Title As String = "") As Boolean Implements SAFTypeLibNET.ISAFCallback.InputBox
        ' Each handler receives the function's return variable by reference, so the last handler
        ' to assign Result decides the value returned.
        RaiseEvent InputBoxNet(callerID, Params, Buttons, Title, ISAFCallback_InputBox)
    End Function
    Private Function ISAFCallback_MsgBox(ByVal callerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As Mellaria.SAF.SAFTypeLibNET.SAFMsgBoxStyle = Mellaria.SAF.SAFTypeLibNET.SAFMsgBoxStyle.vbDefaultButton1, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = Nothing) As SAFTypeLibNET.SAFMsgBoxResult Implements SAFTypeLibNET.ISAFCallback.MsgBox
        ' With no MsgBoxNet handler, the default value of SAFMsgBoxResult is returned.
        RaiseEvent MsgBoxNet(callerID, Prompt, Buttons, Title, Helpfile, Context, ISAFCallback_MsgBox)
    End Function
    Private Function ISAFCallback_Notify(ByVal callerID As Integer, ByVal eNotify As SAFTypeLibNET.enuSAFNotifies, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFCallback.Notify
        RaiseEvent NotifyNet(callerID, eNotify, sMessage, vParam, ISAFCallback_Notify)
    End Function

End Class
