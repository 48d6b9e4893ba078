' Bridges the SAF ISAFCallback interface to .NET and COM event handlers. Each interface method
' raises two events with the same arguments plus a ByRef result: first a Friend event for code
' inside this assembly, then a public ...Net event, which the ComSourceInterfaces attribute
' exposes to COM clients. The method's own return variable is passed as that result, so handlers
' decide what the SAF caller gets back. With no handlers, it keeps its default. CallBackNet is the
' exception: its handlers are kept in a list and started asynchronously.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

<ComVisible(True), Guid("84AC59B7-48A5-416B-BD78-F7F52A94B8B3"), ProgId("SAFCBProxy_NET.SAFCBProxy"), ClassInterface(ClassInterfaceType.AutoDual), ComSourceInterfaces(GetType(_SAFCBProxyEvents))> _
Public Class SAFCBProxy


    Implements ISAFCallback

    ''' <summary>
    ''' Each delegate matches an ISAFCallback method, with the return value turned into a trailing
    ''' ByRef Result argument that handlers fill in.
    ''' </summary>
    Public Delegate Sub CallBack_Delegate(ByVal callerID As Integer, ByVal sCommand As String, ByVal sMessage As String, ByVal vParam As Object, ByRef Result As Object)
    Public Delegate Sub InputBox_Delegate(ByVal callerID As Integer, ByRef Params As ISAFParams, ByVal Buttons As SAFMsgBoxStyle, ByVal Title As String, ByRef Result As Boolean)
    Public Delegate Sub MsgBox_Delegate(ByVal callerID As Integer, ByVal Prompt As String, ByVal Buttons As SAFMsgBoxStyle, ByVal Title As String, ByVal Helpfile As String, ByVal Context As Integer, ByRef Result As SAFMsgBoxResult)
    Public Delegate Sub Notify_Delegate(ByVal callerID As Integer, ByVal eNotify As enuSAFNotifies, ByVal sMessage As String, ByVal vParam As Object, ByRef Result As Boolean)

    ''' <summary>
    ''' Holds the CallBackNet handlers in subscription order. The same delegate may be added more
    ''' than once, and Remove drops only its first occurrence.
    ''' </summary>
    Private EventHandlerList As New ArrayList()

    Protected Friend Event CallBack As CallBack_Delegate
    Protected Friend Event InputBox As InputBox_Delegate
    Protected Friend Event MsgBox As MsgBox_Delegate
    Protected Friend Event Notify As Notify_Delegate

    ''' <summary>
    ''' Hidden from IntelliSense. Handlers are started through BeginInvoke on pool threads, so they
    ''' may still be running after CallBack returns and can run at the same time as one another.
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
                    ' EndInvoke is never called, so a value a handler assigns to Result does not
                    ' reach the caller. Only CallBack event handlers can set the returned object.
                    handler.BeginInvoke(callerID, sCommand, sMessage, vParam, Result, Nothing, Nothing)
                End If
            Next
        End RaiseEvent
    End Event
    Public Event InputBoxNet(ByVal callerID As Integer, ByRef Params As ISAFParams, ByVal Buttons As SAFMsgBoxStyle, ByVal Title As String, ByRef Result As Boolean)
    Public Event MsgBoxNet(ByVal callerID As Integer, ByVal Prompt As String, ByVal Buttons As SAFMsgBoxStyle, ByVal Title As String, ByVal Helpfile As String, ByVal Context As Integer, ByRef Result As SAFMsgBoxResult)
    Public Event NotifyNet(ByVal callerID As Integer, ByVal eNotify As enuSAFNotifies, ByVal sMessage As String, ByVal vParam As Object, ByRef Result As Boolean)

    ''' <summary>
    ''' A public parameterless constructor lets COM clients create the class from its ProgId.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    Private Function ISAFCallback_CallBack(ByVal callerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object Implements ISAFCallback.CallBack
        ISAFCallback_CallBack = Nothing
        ' The Friend event runs first, so whatever its handlers put in the result is the value
        ' CallBackNet handlers receive.
        RaiseEvent CallBack(callerID, sCommand, sMessage, vParam, ISAFCallback_CallBack)
        RaiseEvent CallBackNet(callerID, sCommand, sMessage, vParam, ISAFCallback_CallBack)
    End Function
    Private Function ISAFCallback_InputBox(ByVal callerID As Integer, ByRef Params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams, Optional ByVal Buttons As Mellaria.SAF.SAFTypeLibNET.SAFMsgBoxStyle = Mellaria.SAF.SAFTypeLibNET.SAFMsgBoxStyle.vbOKOnly, Optional ByVal Title As String = "") As Boolean Implements SAFTypeLibNET.ISAFCallback.InputBox
        RaiseEvent InputBox(callerID, Params, Buttons, Title, ISAFCallback_InputBox)
        ' InputBoxNet handlers see, and may overwrite, the Result and Params left by InputBox
        ' handlers. With no handlers, the method returns False.
        RaiseEvent InputBoxNet(callerID, Params, Buttons, Title, ISAFCallback_InputBox)
    End Function
    Private Function ISAFCallback_MsgBox(ByVal callerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As Mellaria.SAF.SAFTypeLibNET.SAFMsgBoxStyle = Mellaria.SAF.SAFTypeLibNET.SAFMsgBoxStyle.vbDefaultButton1, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = Nothing) As SAFTypeLibNET.SAFMsgBoxResult Implements SAFTypeLibNET.ISAFCallback.MsgBox
        RaiseEvent MsgBox(callerID, Prompt, Buttons, Title, Helpfile, Context, ISAFCallback_MsgBox)
        RaiseEvent MsgBoxNet(callerID, Prompt, Buttons, Title, Helpfile, Context, ISAFCallback_MsgBox)
    End Function
    Private Function ISAFCallback_Notify(ByVal callerID As Integer, ByVal eNotify As Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFCallback.Notify
        RaiseEvent Notify(callerID, eNotify, sMessage, vParam, ISAFCallback_Notify)
        RaiseEvent NotifyNet(callerID, eNotify, sMessage, vParam, ISAFCallback_Notify)
    End Function


End Class
