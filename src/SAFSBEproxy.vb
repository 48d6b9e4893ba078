' Gives COM scripts one object that either keeps state for them or forwards their requests to a
' host through events. The state is the current and active cell, a text and value pair, named
' values, value lists, and the data, cache-table and UI objects, all held in dictionaries with
' case-insensitive keys. Every forwarding member raises one event, and the host's handler answers
' by writing to the event's ByRef arguments, so an unhandled event leaves Nothing, False or "".
' New must run before any lookup. After Destroy the dictionaries are gone. Option Compare Text
' makes the = and InStr string comparisons here case-insensitive.
Option Compare Text
Option Explicit On
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

<Guid("4F23A4A2-1542-44ED-931F-D897B5E1EFF9"), ProgId("SAFSBEproxy_NET.SAFSBEproxy"), ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual)>
Public Class SAFSBEproxy

    ''' <summary>
    ''' Events cannot return values, so each result travels back through a ByRef parameter that the
    ''' handler fills. The public method that raises the event reads that variable afterwards.
    ''' </summary>
    Public Event DoDataChanged()
    Public Event DoReloadSheet(newID As Integer, ByRef RetVal As Boolean)
    Public Event DoRefreshData(sWhat As String)
    Public Event DoRefreshHeader(sWhat As String)
    Public Event DoRefreshBrowser(sWhat As String)
    Public Event DoRefreshCrosstab(sWhat As String)
    Public Event DoRefreshRow()
    Public Event DoMsgBox(Prompt As String, Buttons As SAFMsgBoxStyle, Title As String, ByRef RetVal As SAFMsgBoxResult)
    Public Event DoMsgBox2(Prompt As String, Buttons As SAFMsgBoxStyle, Title As String, ByRef RetVal As SAFMsgBoxResult, Params As ISAFParams)
    Public Event DoInputBox(Params As ISAFParams, Buttons As SAFMsgBoxStyle, Title As String, ByRef RetVal As Boolean)
    Public Event DoCheckCache(sData As String, sLink As String, ByRef bExists As Boolean)
    Public Event DoGetCache(sData As String, sLink As String, ByRef obCache As ISAFObject)
    Public Event DoReleaseCache(sData As String, sLink As String)
    Public Event DoOnNewRow(ByRef RetVal As Boolean)
    Public Event DoGetSettings(sKey As String, vDefault As Object, ByRef vRetVal As Object)
    Public Event DoSetSettings(sKey As String, vVal As String)
    Public Event DoAddMenuItem(sCaption As String, sFuncName As String, ByRef sCmdString As String, fForceEdit As Boolean, iShift As Short, iKeyCode As Short, sMode As String)
    Public Event DoAddCmdTarget(Cmd As String, FuncName As String, ProcessAfterSAF As Boolean, ByRef RetVal As Boolean)
    Public Event DoStatusMsg(Msg As String)
    Public Event DoWaitMsg(Msg As String)
    Public Event DoCmdExecute(Cmd As String, Posted As Boolean, Param As Object, ByRef Result As Boolean)
    Public Event DoFileDialog(Params As ISAFParams)
    Public Event DoInvokeFunc(FuncName As String, ByRef RetVal As Object)
    Public Event DoGetSelBookmarks(ByRef SelBookmarks As SelectedBookmarks)
    Public Event DoInitProccessForm(Params As ISAFParams)
    Public Event DoDestroyProccessForm(Params As ISAFParams)
    Public Event DoShowForm(FormID As Object, Filter As String, Order As String, Linked As Boolean, DataOB As ISAFObject, OpenMode As String)
    Public Event DoGetObject(Name As String, Mode As EnuObjectModes, ByRef DataOB As ISAFObject)
    Public Event DoGetCTObject(Name As String, Mode As EnuObjectModes, ByRef DataOB As ISAFObject)
    Public Event DoSAFExecuteCB(DataOB As ISAFObject, FuncName As String, FuncParms As ISAFParams, Caption As String, ByRef RetVal As Object)
    Public Event DoReloadLayout(Layout As Object, AreaName As String, ByRef RetVal As Boolean)
    Public Event DoPrintReport(ReportID As Integer, Selection As Object, ByRef RetVal As Object)
    Public Event DoPrintReport2(ReportID As Integer, Selection As Object, ByRef RetVal As Object, ByRef Params As ISAFParams)
    Public Event DoShowReport(ByRef Params As ISAFParams, ByRef RetVal As Object)
    Public Event DoSendReport(ReportID As Integer, Selection As Object, Address As String, AttachmentType As String, ByRef RetVal As Object)
    Public Event DoSendMail(ByRef Params As ISAFParams, ByRef RetVal As Object)
    Public Event DoProperties(Name As String, WriteEnabled As Boolean, ByRef Value As Object)
    Public Event DoExportReport(ReportID As Integer, Selection As Object, FileName As String, ByRef Params As ISAFParams, ByRef RetVal As Object)
    Public Event DoGetPassword(ByRef Params As ISAFParams)
    Public Event DoSetPassword(ByRef Params As ISAFParams)
    Public Event DoGetVersion(ByRef Params As ISAFParams)
    Public Event DoPluginImport(PluginName As String, Filename As String, Params As ISAFParams, Callback As ISAFCallback, ByRef RetVal As Object)
    Public Event DoPluginExport(PluginName As String, OB As ISAFObject, Selection As Object, Filename As String, Params As ISAFParams, Callback As ISAFCallback, ByRef RetVal As Object)
    Public Event DoCheckKMKR(CompanyRegNo As String, ByRef tResult As String, ByRef Status As Integer)
    Public Event DoGetRIKCompanyInfo(CompanyName As String, ByRef outResultXML As String, ByRef bResult As Boolean)
    Public Event DoGetRIKEInvoiceInfo(RegNo As String(), ReturnName As Boolean, Page As String, ByRef outResultXML As String, ByRef bResult As Boolean)
    Public Event DoExcelWagesImport(FormulasFileName As String, DataFileName As String, ByRef outResultOB As ISAFObject)
    Public Event DoExcelExcelTermTableImport(DataFileName As String, ByRef outResult As String)
    Public Event DoShowFile(FileSrc() As Object, ScreenNum As Integer, PanelPos As Integer)
    Public Event DoSetFileSource(FileSrc() As Object)
    Public Event DoSetActiveFile(FileKey As String)
    Public Event DoShowMailForm(ByRef pParams As ISAFParams, ByRef outErr As Object)
    Public Event DoGetExplanation(ByVal pParams As SAFParamsTypeLib.ISAFParams, ByRef outExplanation As String)
    Public Event DoExecute(pCommand As String, pParams As ISAFParams, ByRef outErr As String)
    Public Event DoCmdHide(pCommand As String, pParams As ISAFParams, ByRef outErr As String)


    ''' <summary>
    ''' Backs both Cell and ItemArray, so ItemArray reads and writes whatever cell was last assigned
    ''' through Cell.
    ''' </summary>
    Private mCell As Cellinfo
    Private mActiveCell As Cellinfo ' stores a reference to the active cell (via a Cellinfo object)

    Private mlinkIDList As String
    Private mText As String
    Private mValue As Object
    ''' <summary>
    ''' Backs Values and CValues. Keys ignore case, so "Total" and "TOTAL" name the same entry.
    ''' </summary>
    Private mValues As Dictionary(Of String, Object)

    ''' <summary>
    ''' Filled by AddDataOB and by DataObject when the host answers a miss. FileDialog reads its
    ''' "DocData" entry.
    ''' </summary>
    Private mDataOB As Dictionary(Of String, ISAFObject) ' stores a reference to the Data Object 

    Private mCTOB As Dictionary(Of String, ISAFObject) ' stores a reference to the Cashe Table Object
    ''' <summary>
    ''' Filled only by AddUIOB. UIObject reads it and never asks the host.
    ''' </summary>
    Private mUIOB As Dictionary(Of String, _ISAFUIObject)

    ''' <summary>
    ''' Created lazily by ValueLists or CValuelists, not by New, and keyed without regard to case.
    ''' </summary>
    Private mValueLists As Dictionary(Of String, ValueTexts) ' Dictionary of Valuetexts for fields
    Public CellType As Cellinfo.cellTypes


    Public Sub AppActivate(Optional Title As String = "")
        On Error Resume Next
        ' The request goes out as the host command "cmdAppActivate", not posted and with no
        ' parameter. Errors raised by a handler are swallowed.
        RaiseEvent DoCmdExecute("cmdAppActivate", False, Nothing, False)
    End Sub
    Public Property LinkIDList() As String
        Get
            LinkIDList = mlinkIDList
        End Get
        Set(ByVal value As String)
            mlinkIDList = value
        End Set
    End Property
    Public Property Text() As String
        Get
            Text = mText
        End Get
        Set(ByVal value As String)
            mText = value
        End Set
    End Property

    Public Property Value() As Object
        Get
            Value = mValue
        End Get
        Set(value As Object)
            mValue = value
        End Set
    End Property

    ''' <summary>
    ''' Passes straight through to the current cell. Without a cell, reading gives Nothing and a
    ''' write is dropped.
    ''' </summary>
    Public Property ItemArray() As Object
        Get
            If mCell IsNot Nothing Then
                ItemArray = mCell.ItemArray
            Else
                Return Nothing
            End If
        End Get
        Set(value As Object)
            If mCell IsNot Nothing Then
                mCell.ItemArray = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' The default property Item hands a script's call like proxy("Name") to this property. Cached objects come first. On a miss the host is asked through DoGetObject, and
    ''' a non-Nothing answer is cached through AddDataOB. A Nothing answer is not cached, so the
    ''' next call asks the host again.
    ''' </summary>
    Public ReadOnly Property DataObject(Optional Name As String = "DocData") As ISAFObject
        Get
            On Error Resume Next
            ' A hit returns the cached object without raising any event. Because keys ignore case,
            ' "docdata" finds an entry stored as "DocData".
            If mDataOB.ContainsKey(Name) Then
                DataObject = mDataOB.Item(Name)
                Exit Property
            End If
            Dim ob As ISAFObject = Nothing

            RaiseEvent DoGetObject(Name, EnuObjectModes.obmDefault, ob)
            If ob Is Nothing = False Then
                AddDataOB(Name, ob)
                DataObject = ob
            End If
        End Get
    End Property


    Default Public ReadOnly Property Item(Name As String) As ISAFObject
        Get
            Return DataObject(Name)
        End Get
    End Property

    ''' <summary>
    ''' Tells the host of an error in a script function, on its status line.
    ''' </summary>
    Public Sub RaiseError(FuncName As String, ErrObject As ErrObject)
        ' Only reports the error on the host's status line through the shared message format, with
        ' function name, error number and description. Nothing is thrown, and the script goes on.
        RaiseEvent DoStatusMsg(SStr(safStrings.str_ScriptError, FuncName, ErrObject.Number, ErrObject.Description))
    End Sub

    Public ReadOnly Property CTObject(Optional ByVal Name As String = "") As ISAFObject
        Get
            Dim ob As ISAFObject = Nothing
            ' Unlike DataObject, a host answer here is returned but not cached, so each miss
            ' raises DoGetCTObject again. After Destroy, mCTOB is Nothing and the host is not
            ' asked at all.
            If mCTOB IsNot Nothing Then
                If mCTOB.ContainsKey(Name) Then
                    CTObject = mCTOB.Item(Name)
                Else
                    RaiseEvent DoGetCTObject(Name, EnuObjectModes.obmDefault, ob)
                    If ob Is Nothing = False Then CTObject = ob
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reading a missing key, or reading after Destroy, gives Nothing.
    ''' </summary>
    Public Property Values(Key As String) As Object
        Get
            If mValues IsNot Nothing Then
                If mValues.ContainsKey(Key) Then
                    Values = mValues(Key)
                End If
            End If
        End Get
        Set(Value As Object)
            ' A params set is unwrapped when it carries a default value. If ParamsValue(param, "")
            ' is 5, the key stores 5. If it is Nothing, the whole set is stored, so a reader gets
            ' an ISAFParams back.
            If TypeOf Value Is ISAFParams Then
                On Error GoTo write
                ' Removing first turns the later Add into a replace, so assigning the same key
                ' twice keeps only the newer value.
                mValues.Remove(Key)
write:
                Dim param As ISAFParams = Value
                If SAFServFunctions.ParamsValue(param, "") Is Nothing Then
                    ' Assign complex parameter set
                    mValues.Add(Key, param)
                Else
                    ' Assign value
                    mValues.Add(Key, SAFServFunctions.ParamsValue(param, ""))
                End If
            Else
                On Error GoTo write2
                mValues.Remove(Key)
write2:
                mValues.Add(Key, Value)
            End If
        End Set
    End Property

    <ComVisible(False)>
    Public ReadOnly Property CValues As Dictionary(Of String, Object)
        Get
            Return mValues
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for an empty field name. On a miss it creates an empty ValueTexts named
    ''' after the field and stores it, so every later call for that field, in any letter case,
    ''' returns that same instance.
    ''' </summary>
    Public ReadOnly Property ValueLists(FieldName As String) As ValueTexts
        Get
            On Error GoTo exi
            Dim valueList As ValueTexts = Nothing
            If Len(FieldName) = 0 Then
                Exit Property
            End If
            If mValueLists Is Nothing Then
                ' The dictionary is created on first use here and in CValuelists. Both paths use
                ' the same comparer, so either one may come first.
                mValueLists = New Dictionary(Of String, ValueTexts)(StringComparer.OrdinalIgnoreCase)
            End If
            On Error Resume Next
            If mValueLists.ContainsKey(FieldName) Then
                valueList = mValueLists.Item(FieldName)
            End If
            On Error GoTo exi
            If valueList Is Nothing Then

                valueList = New ValueTexts
                valueList.Name = FieldName
                mValueLists.Add(FieldName, valueList)
            End If
            Return valueList
exi:
        End Get
    End Property

    ''' <summary>
    ''' Not visible to COM. It shares the dictionary behind ValueLists, so entries added here are
    ''' found there and the other way round.
    ''' </summary>
    <ComVisible(False)>
    Public ReadOnly Property CValuelists As Dictionary(Of String, ValueTexts)
        Get
            If mValueLists Is Nothing Then
                mValueLists = New Dictionary(Of String, ValueTexts)(StringComparer.OrdinalIgnoreCase)
            End If
            Return mValueLists
        End Get
    End Property

    Public ReadOnly Property UIObject(Name As String) As _ISAFUIObject
        Get
            On Error Resume Next
            Dim ob As _ISAFUIObject = Nothing
            If mUIOB IsNot Nothing Then
                If mUIOB.ContainsKey(Name) Then
                    ob = mUIOB.Item(Name)
                End If
            End If
            Return ob
        End Get
    End Property


    ''' <summary>
    ''' Asks the host on every read. Nothing is cached, so each read reflects the current selection.
    ''' </summary>
    Public ReadOnly Property SelBookmarks() As SelectedBookmarks
        Get
            On Error Resume Next
            Dim objSelBookm As SelectedBookmarks = Nothing
            RaiseEvent DoGetSelBookmarks(objSelBookm)
            Return objSelBookm
        End Get
    End Property
    Public Property ActiveCell() As Cellinfo
        Get
            ActiveCell = mActiveCell
        End Get
        Set(ByVal value As Cellinfo)
            mActiveCell = value
        End Set
    End Property


    Public Property Cell() As Cellinfo
        Get
            Cell = mCell
        End Get
        Set(ByVal value As Cellinfo)
            mCell = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only by design of the call: WriteEnabled goes out as False, and the host's answer in v
    ''' is returned.
    ''' </summary>
    Public ReadOnly Property Properties(Name As String) As Object
        Get
            Dim v As Object = Nothing
            RaiseEvent DoProperties(Name, False, v)
            Return v
        End Get
    End Property

    ''' <summary>
    ''' The row cache lives in the host. This method, CheckCachedRows and FreeCachedRows all address
    ''' it by the pair of data object name and link name. Errors are suppressed, so a failing
    ''' handler yields Nothing or False.
    ''' </summary>
    Public Overridable Function CachedRows(DataObName As String, LinkName As String) As ISAFObject
        Dim obCache As ISAFObject = Nothing
        On Error Resume Next
        RaiseEvent DoGetCache(DataObName, LinkName, obCache)
        CachedRows = obCache
    End Function

    Public Function CheckCachedRows(DataObName As String, LinkName As String) As Boolean
        Dim bExists As Boolean
        On Error Resume Next
        RaiseEvent DoCheckCache(DataObName, LinkName, bExists)
        CheckCachedRows = bExists
    End Function

    Public Sub FreeCachedRows(DataObName As String, LinkName As String)
        On Error Resume Next
        RaiseEvent DoReleaseCache(DataObName, LinkName)
    End Sub

    Public Function ReloadLayout(Layout As Object, Optional Name As String = "") As Boolean
        On Error Resume Next

        Dim retVal As Boolean
        RaiseEvent DoReloadLayout(Layout, Name, retVal)
        ReloadLayout = retVal
    End Function
    ''' <summary>
    ''' Returns False unless a handler sets RetVal.
    ''' </summary>
    Public Function ReloadSheet(newID As Integer) As Boolean
        Dim RetVal As Boolean
        RaiseEvent DoReloadSheet(newID, RetVal)
        ReloadSheet = RetVal
    End Function

    Public Function GetISDObject() As Object
        ' Always returns Nothing.
        GetISDObject = Nothing
    End Function

    Public Sub DataChanged()
        RaiseEvent DoDataChanged()
    End Sub

    Public Sub RefreshData(Optional sWhat As String = "")
        RaiseEvent DoRefreshData(sWhat)
    End Sub

    Public Sub RefreshHeader(Optional sWhat As String = "")
        RaiseEvent DoRefreshHeader(sWhat)
    End Sub

    Public Sub RefreshBrowser(Optional sWhat As String = "")
        RaiseEvent DoRefreshBrowser(sWhat)
    End Sub

    Public Sub RefreshCrosstab(Optional sWhat As String = "")
        RaiseEvent DoRefreshCrosstab(sWhat)
    End Sub

    Public Sub RefreshRow()
        RaiseEvent DoRefreshRow()
    End Sub

    Public Function OnNewRow() As Boolean
        Dim RetVal As Boolean
        RaiseEvent DoOnNewRow(RetVal)
        OnNewRow = RetVal
    End Function
    <ComVisible(True)>
    Public Function MsgBox(Prompt As String, Optional Buttons As SAFMsgBoxStyle = Nothing, Optional Title As String = "", Optional Params As ISAFParams = Nothing) As SAFMsgBoxResult
        ' The function's own return variable is passed as the ByRef RetVal, so whatever result the
        ' handler assigns becomes MsgBox's result. Buttons defaults to the zero value of
        ' SAFMsgBoxStyle.
        RaiseEvent DoMsgBox2(Prompt, Buttons, Title, MsgBox, Params)
    End Function
    <ComVisible(True)>
    Public Function InputBox(ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.vbOKCancel, Optional Title As String = "") As Boolean
        ' Same return mechanism as MsgBox. Params is ByRef so the host can fill in the answers the
        ' script reads after the call.
        RaiseEvent DoInputBox(Params, Buttons, Title, InputBox)
    End Function

    ''' <summary>
    ''' Reading passes the caller's default to the host, which decides what to return. Writing
    ''' converts the value with CStr before raising DoSetSettings, so a number such as 3 is stored
    ''' as the text "3".
    ''' </summary>
    Public Property Settings(Key As String, Optional Default_Renamed As Object = Nothing) As Object
        Get
            Dim vRetVal As Object = Nothing
            RaiseEvent DoGetSettings(Key, Default_Renamed, vRetVal)
            Settings = vRetVal
        End Get
        Set(ByVal value As Object)
            RaiseEvent DoSetSettings(Key, CStr(value))
        End Set
    End Property

    Public Function AddMenuItem(Caption As String, FuncName As String, Optional ForceEdit As Boolean = False, Optional Shift As Short = Nothing, Optional KeyCode As Short = Nothing, Optional Mode As String = "") As String
        Dim sCmdString As String = Nothing

        ' The command string the host assigns becomes the result. It stays Nothing when no handler
        ' answers.
        RaiseEvent DoAddMenuItem(Caption, FuncName, sCmdString, ForceEdit, Shift, KeyCode, Mode)
        AddMenuItem = sCmdString
    End Function

    Public Function AddCmdTarget(Cmd As String, FuncName As String, Optional ProcessAfterSAF As Boolean = False) As Boolean
        ' Uses the same mechanism as MsgBox: the function's return variable is the ByRef argument
        ' the host sets.
        RaiseEvent DoAddCmdTarget(Cmd, FuncName, ProcessAfterSAF, AddCmdTarget)
    End Function


    Public Sub StatusMsg(Msg As String)
        RaiseEvent DoStatusMsg(Msg)
    End Sub

    Public Sub WaitMsg(Msg As String)
        RaiseEvent DoWaitMsg(Msg)
    End Sub

    Public Sub CmdExecute(Cmd As String, Optional ByVal Param As Object = Nothing, Optional ByRef Result As Boolean = Nothing)
        ' Runs the command immediately (Posted is False). Result is ByRef, so the caller sees what
        ' the handler writes.
        RaiseEvent DoCmdExecute(Cmd, False, Param, Result)
    End Sub

    Public Sub CmdPost(Cmd As String, Optional ByVal Result As Boolean = Nothing)
        ' Posted is True and no parameter is sent. Result is ByVal, so it is only an input here.
        RaiseEvent DoCmdExecute(Cmd, True, Nothing, Result)

    End Sub
    Public Function InvokeFunc(FuncName As String) As Object
        Dim vRetVal As Object = Nothing
        RaiseEvent DoInvokeFunc(FuncName, vRetVal)
        InvokeFunc = vRetVal
    End Function

    ''' <summary>
    ''' Forwards every argument unchanged. Filter_Renamed travels as the event's Filter argument.
    ''' </summary>
    Public Sub ShowForm(FormID As Object, Optional Filter_Renamed As String = "", Optional Order As String = "", Optional Linked As Boolean = Nothing, Optional DataOB As ISAFObject = Nothing, Optional OpenMode As String = "")
        RaiseEvent DoShowForm(FormID, Filter_Renamed, Order, Linked, DataOB, OpenMode)
    End Sub
    Public Function SAFExecuteCB(DataOB As ISAFObject, FuncName As String, FuncParms As ISAFParams, Caption As String) As Object
        Dim outRetVal As Object = Nothing
        RaiseEvent DoSAFExecuteCB(DataOB, FuncName, FuncParms, Caption, outRetVal)
        SAFExecuteCB = outRetVal
    End Function

    Public Function PrintReport(ReportID As Integer, Optional Selection As Object = Nothing, Optional ByRef Params As ISAFParams = Nothing) As Object
        Dim outObj As Object = Nothing

        ' Raises DoPrintReport2, the variant that also carries Params, so the host may return data
        ' in Params to the caller.
        RaiseEvent DoPrintReport2(ReportID, Selection, outObj, Params)
        Return outObj
    End Function

    Public Function ShowReport(ByRef Params As ISAFParams) As Object
        Dim outObj As Object = Nothing

        RaiseEvent DoShowReport(Params, outObj)
        Return outObj
    End Function

    Public Function SendReport(ReportID As Integer, Selection As Object, Address As String, AttachmentType As String) As Object
        Dim outObj As Object = Nothing

        RaiseEvent DoSendReport(ReportID, Selection, Address, AttachmentType, outObj)
        Return outObj
    End Function

    Public Function ExportReport(ReportID As Integer, Selection As Object, FileName As String, Optional ByRef Params As ISAFParams = Nothing) As Object
        Dim outObj As Object = Nothing

        RaiseEvent DoExportReport(ReportID, Selection, FileName, Params, outObj)
        Return outObj
    End Function

    Public Function SendMail(ByRef Params As ISAFParams) As Object
        Dim outObj As Object = Nothing

        RaiseEvent DoSendMail(Params, outObj)
        Return outObj
    End Function
    Public Function ShowMailForm(ByRef Params As ISAFParams) As Object
        Dim outObj As Object = Nothing

        RaiseEvent DoShowMailForm(Params, outObj)
        Return outObj
    End Function

    ''' <summary>
    ''' Replaces any entry with the same name, in any letter case. DataObject uses this to cache
    ''' host answers, and callers may use it to register objects ahead of time.
    ''' </summary>
    Public Sub AddDataOB(ByRef Name As String, ByRef OB As ISAFObject)
        If mDataOB.ContainsKey(Name) Then
            mDataOB.Remove(Name)
        End If
        mDataOB.Add(Name, OB)
    End Sub

    ''' <summary>
    ''' Does nothing after Destroy, since mCTOB is then Nothing.
    ''' </summary>
    Public Sub AddCTOB(ByRef Name As String, ByRef OB As ISAFObject)
        If mCTOB IsNot Nothing Then
            If mCTOB.ContainsKey(Name) Then
                mCTOB.Remove(Name)
            End If
            mCTOB.Add(Name, OB)
        End If
    End Sub

    ''' <summary>
    ''' Remove then Add makes this a replace. Errors are suppressed, so after Destroy the call
    ''' silently does nothing.
    ''' </summary>
    Public Sub AddUIOB(Name As String, OB As _ISAFUIObject)
        On Error Resume Next
        mUIOB.Remove(Name)
        mUIOB.Add(Name, OB)
    End Sub

    ''' <summary>
    ''' Drops every held reference, including Parent. Later lookups through the dictionaries find
    ''' nothing, so the proxy should not be reused afterwards.
    ''' </summary>
    Public Sub Destroy()
        mCell = Nothing
        mActiveCell = Nothing
        mDataOB = Nothing
        mUIOB = Nothing
        mValues = Nothing
        mValueLists = Nothing
        Parent = Nothing
        mCTOB = Nothing
    End Sub

    Public Sub InitProccessForm(Params As ISAFParams)
        RaiseEvent DoInitProccessForm(Params)
    End Sub

    Public Sub DestroyProccessForm(Params As ISAFParams)
        RaiseEvent DoDestroyProccessForm(Params)
    End Sub

    ''' <summary>
    ''' Needs a "DocData" object already in mDataOB. Without it the lookup fails under Resume Next,
    ''' ob stays Nothing, and FileName is returned unchanged. That object's connection supplies the
    ''' params set sent to the host.
    ''' </summary>
    Public Sub FileDialog(Optional ByRef FileName As String = "", Optional ByVal InitDir As String = "", Optional Filter_Renamed As String = "", Optional ByVal ShowSave As Boolean = False, Optional ByVal AskFolder As Boolean = False, Optional Params As ISAFParams = Nothing)
        On Error Resume Next
        Dim ob As ISAFObject = mDataOB.Item("DocData")
        If ob Is Nothing = False Then
            Dim prms As ISAFParams = ob.SAFConnect.Parent.newISAFParams()
            SAFServFunctions.ParamsValue(prms, "FileName") = FileName
            SAFServFunctions.ParamsValue(prms, "InitDir") = InitDir
            SAFServFunctions.ParamsValue(prms, "Filter") = Filter_Renamed
            SAFServFunctions.ParamsValue(prms, "ShowSave") = ShowSave
            SAFServFunctions.ParamsValue(prms, "AskFolder") = AskFolder
            ' Cleared before the event so that a cancelled dialog leaves FileName empty. If the
            ' host sets "Cancelled" to True, FileName ends as "". Otherwise it becomes the
            ' "FileName" the host wrote back.
            FileName = ""
            RaiseEvent DoFileDialog(prms)
            If Not CBool(SAFServFunctions.ParamsValue(prms, "Cancelled")) Then
                FileName = CStr(SAFServFunctions.ParamsValue(prms, "FileName"))
            End If
        End If
    End Sub

    Public Sub GetPassword(ByRef Params As ISAFParams)
        RaiseEvent DoGetPassword(Params)
    End Sub

    Public Sub SetPassword(ByRef Params As ISAFParams)
        RaiseEvent DoSetPassword(Params)
    End Sub

    Public Function GetVersion() As String
        Dim prms As ISAFParams = VB6Helper.VB6Helper.CreateParams()

        RaiseEvent DoGetVersion(prms)

        ' If the host does not set "SAFVersion", the function ends without a Return and gives
        ' Nothing.
        If prms.Exists("SAFVersion") Then
            Return CStr(SAFServFunctions.ParamsValue(prms, "SAFVersion"))
        End If
    End Function

    Public Function PluginImport(PluginName As String, FileName As String, Params As ISAFParams, Callback As ISAFCallback) As Object

        Dim retVal As Object = Nothing
        RaiseEvent DoPluginImport(PluginName, FileName, Params, Callback, retVal)
        Return retVal
    End Function

    Public Function PluginExport(PluginName As String, OB As ISAFObject, Selection As Object, FileName As String, Params As ISAFParams, Callback As ISAFCallback) As Object

        Dim retVal As Object = Nothing
        RaiseEvent DoPluginExport(PluginName, OB, Selection, FileName, Params, Callback, retVal)
        Return retVal
    End Function
    Public Function CreateObject(ProgID As String) As Object
        On Error Resume Next

        ' Matching is by substring, ignoring case, so a ProgID such as "SAF.BQExprParser.1" builds
        ' the in-process parser. Any other ID goes to late-bound COM creation on the local
        ' machine. A failure there is swallowed and the caller gets Nothing.
        If InStr(ProgID, "BQExprParser", CompareMethod.Text) > 0 Then
            Return New Mellaria.SAF.SAFAccount.BQExprParser()
        End If
        If InStr(ProgID, "WQExprParser", CompareMethod.Text) > 0 Then
            Return New Mellaria.SAF.SAFWages.WQExprParser()
        End If
        Return Interaction.CreateObject(ProgID, "")
    End Function

    Public Function CheckKMKR(CompanyRegNo As String, ByRef outStatus As Integer) As String

        Dim tResult As String = ""
        ' The status code goes straight through the caller's ByRef outStatus. The host's text
        ' result is returned as the function value, and it is "" if no handler sets it.
        RaiseEvent DoCheckKMKR(CompanyRegNo, tResult, outStatus)
        CheckKMKR = tResult
    End Function
    Public Function GetRIKCompanyInfo(CompanyName As String, ByRef outResultXML As String) As Boolean
        ' The Boolean result is the function's return variable, set by the host through the ByRef
        ' bResult argument, as in MsgBox.
        RaiseEvent DoGetRIKCompanyInfo(CompanyName, outResultXML, GetRIKCompanyInfo)
    End Function
    Public Function GetRIKEInvoiceInfo(RegNo As String(), ReturnNames As Boolean, Page As String, ByRef outResultXML As String) As Boolean
        RaiseEvent DoGetRIKEInvoiceInfo(RegNo, ReturnNames, Page, outResultXML, GetRIKEInvoiceInfo)
    End Function
    Public Function ExcelWagesImport(FormulasFileName As String, DataFileName As String) As ISAFObject
        Dim outResultOB As ISAFObject = Nothing
        RaiseEvent DoExcelWagesImport(FormulasFileName, DataFileName, outResultOB)
        Return outResultOB
    End Function
    Public Function ExcelTermTableImport(DataFileName As String) As String
        Dim outResult As String = ""
        ' A handler exception is rethrown unchanged. Only a normal return yields outResult, which
        ' defaults to "".
        Try
            RaiseEvent DoExcelExcelTermTableImport(DataFileName, outResult)
        Catch ex As Exception
            Throw
        Finally
        End Try
        Return outResult

    End Function

    Public Function ShowFile(ByRef FileSrc() As Object, Optional ScreenNum As Integer = Nothing, Optional PanelPos As Integer = -1) As Boolean
        RaiseEvent DoShowFile(FileSrc, ScreenNum, PanelPos)
    End Function

    Public Function SetFileSource(ByRef FileSrc() As Object) As Boolean
        RaiseEvent DoSetFileSource(FileSrc)
    End Function

    Public Function SetActiveFile(FileKey As String) As Boolean
        RaiseEvent DoSetActiveFile(FileKey)
    End Function

    ''' <summary>
    ''' Success means the handler left outErr empty or set it to "OK". Under Option Compare Text,
    ''' "ok" also counts. Any other text, such as "Missing ID", gives False with that text still in
    ''' outErr.
    ''' </summary>
    Public Function Execute(pCommand As String, pParams As ISAFParams, Optional ByRef outErr As String = "") As Boolean

        Try
            RaiseEvent DoExecute(pCommand, pParams, outErr)

            If (outErr = "" OrElse outErr = "OK") Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            outErr = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Uses the same success rule and exception handling as Execute, for the DoCmdHide event.
    ''' </summary>
    Public Function CmdHide(pCommand As String, Optional pParams As ISAFParams = Nothing, Optional ByRef outErr As String = "") As Boolean
        Try
            RaiseEvent DoCmdHide(pCommand, pParams, outErr)
            If (outErr = "" OrElse outErr = "OK") Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            outErr = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A fresh parser is created per call. Any parse failure is turned into "" rather than thrown,
    ''' so callers cannot tell bad JSON from an empty conversion.
    ''' </summary>
    Function JSON2XML(pJSON As String, Optional root As String = "root") As String
        Dim JSON As New SAFJsonParser2.JSONParser
        Try
            JSON2XML = JSON.JSON2XML(pJSON, root)
        Catch
            JSON2XML = ""
        End Try

    End Function
    ''' <summary>
    ''' As with JSON2XML, a parse failure yields Nothing instead of an exception.
    ''' </summary>
    Function JSON2Object(pJSON As String) As SAFJsonParser2.SAFJObject
        Dim JSON As New SAFJsonParser2.JSONParser
        Try
            JSON2Object = JSON.JSON2Obj(pJSON)
        Catch
            JSON2Object = Nothing
        End Try

    End Function

    Public Function GetExplanation(pParams As ISAFParams) As String
        Dim Ret As String = ""
        RaiseEvent DoGetExplanation(pParams, Ret)
        Return Ret
    End Function
    ''' <summary>
    ''' Creates four of the five dictionaries with case-insensitive keys. The value-list dictionary
    ''' is left for ValueLists or CValuelists to create on first use.
    ''' </summary>
    Public Sub New()
        mDataOB = New Dictionary(Of String, ISAFObject)(StringComparer.OrdinalIgnoreCase)
        mUIOB = New Dictionary(Of String, _ISAFUIObject)(StringComparer.OrdinalIgnoreCase)
        mValues = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        mCTOB = New Dictionary(Of String, ISAFObject)(StringComparer.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' Cleared by Destroy together with the other references.
    ''' </summary>
    Public Parent As SAFSBEproxy
    <Guid("3867FCBC-05C1-478A-8280-2F51B400F104")>
    Public Enum EnuObjectModes
        obmDefault
        obmCached
        obmNotCached
    End Enum
End Class
