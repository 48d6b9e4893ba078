' Stand-in for the maker's COM type library (Mellaria.SAF.SAFTypeLibNET): the interfaces the
' host hands to scripts (data objects, server, connection, callbacks) and the enums the files
' name. Only the members the project calls are declared; the host stand-in implements them.
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace SAFTypeLibNET

    ''' <summary>A data object: a record set with a cursor, fields by name (the default property).</summary>
    Public Interface ISAFObject
        Default Property Field(Name As Object) As Object
        Sub let_Field(Name As Object, Value As Object)
        ReadOnly Property EOF As Boolean
        ReadOnly Property BOF As Boolean
        Sub FirstRec()
        Sub NextRec()
        Sub PrevRec()
        Sub LastRec()
        Property Attributes(Attr As ISAFObjectAttributeEnum) As Object
        Property Parent As ISAFObject
        Property Bookmark As Object
        ReadOnly Property Count As Integer
        Sub Requery(Optional KeepPosition As Boolean = False, Optional KeepCache As Boolean = False, Optional Reload As Boolean = False)
        ReadOnly Property SAFType As String
        Function Execute(Command As String, Optional Params As ISAFParams = Nothing, Optional Mode As Integer = 0) As Object
        Sub Delete()
        Sub AddNew()
        Sub Update()
        ReadOnly Property Fields As ISAFFields
        Function Find(Criteria As Object, Optional Direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindForward) As Boolean
        Property Filter As String
        Property Order As String
        ReadOnly Property SAFConnect As ISAFConnect
    End Interface

    ''' <summary>The fields of a data object.</summary>
    Public Interface ISAFFields
        Inherits IEnumerable
        Function Exists(Name As String) As Boolean
        Default ReadOnly Property Item(Name As Object) As ISAFField
    End Interface

    Public Interface ISAFField
        ReadOnly Property Name As String
        ReadOnly Property FType As SAFDataType
        ReadOnly Property LinkObject As String
        ReadOnly Property LinkAttributes As Integer
        ReadOnly Property LinkProperty As ISAFField
    End Interface

    Public Interface ISAFServer
        Function InitObject(Source As Object, Optional Fields As String = "", Optional Filter As String = "", Optional Order As String = "", Optional RecordSetType As SAFRecordSetType = SAFRecordSetType.safSnapshot) As ISAFObject
        Function NewObject(Name As String) As ISAFObject
        Function Translate(Key As Object, Optional FromLanguage As SAFLanguageEnum = SAFLanguageEnum.saflangSystem, Optional ToLanguage As SAFLanguageEnum = SAFLanguageEnum.saflangSystem) As String
        Function newISAFParams() As ISAFParams
        ReadOnly Property SAFConnect As ISAFConnect
        ReadOnly Property Attributes(Attr As SAFServerAttributeEnum) As Object
        ReadOnly Property TableInfos As ISAFParams
    End Interface

    Public Interface ISAFConnect
        Function GetUserOption(UserID As Integer, Section As String, Key As String, Optional DefaultValue As Object = Nothing, Optional UseCache As Boolean = True) As Object
        Function GetOption(UserID As Integer, Section As String, Key As String, Optional DefaultValue As Object = Nothing, Optional UseCache As Boolean = True) As Object
        Sub ExecuteSQL(SQL As String, Optional Options As Integer = 0)
        Function Execute(Command As String, Params As ISAFParams) As Object
        Sub WriteLog(Action As LogActionEnum, ObjectName As String, ObjectID As Integer, Text As String, Info As String, Optional LogDate As Object = Nothing)
        Function GetAccess(UserID As Integer, ObjectType As String, ObjectName As String, ObjectID As Integer, Access As SAFAccessEnum, Extra As String) As Boolean
        Function GetAudit(UserID As Integer, ObjectType As String, ObjectName As String) As Object
        ReadOnly Property UserID As Integer
        ReadOnly Property SAFUser As ISAFUser
        ReadOnly Property DBType As Integer
        ReadOnly Property Parent As ISAFServer
    End Interface

    Public Interface ISAFUser
        Function User(Name As String) As ISAFObject
    End Interface

    ''' <summary>The rows the user selected in a browser.</summary>
    Public Interface SelectedBookmarks
        Inherits IEnumerable
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(Index As Integer) As Object
    End Interface

    Public Interface ISAFCallback
        Function CallBack(callerID As Integer, sCommand As String, Optional sMessage As String = "", Optional vParam As Object = Nothing) As Object
        Function InputBox(callerID As Integer, ByRef Params As ISAFParams, Optional Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.vbOKOnly, Optional Title As String = "") As Boolean
        Function MsgBox(callerID As Integer, Prompt As String, Optional Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.vbDefaultButton1, Optional Title As String = "", Optional Helpfile As String = "", Optional Context As Integer = 0) As SAFMsgBoxResult
        Function Notify(callerID As Integer, eNotify As enuSAFNotifies, Optional sMessage As String = "", Optional vParam As Object = Nothing) As Boolean
    End Interface

    ''' <summary>The numbers of Visual Basic's MsgBoxStyle.</summary>
    Public Enum SAFMsgBoxStyle
        vbOKOnly = 0
        vbDefaultButton1 = 0
        vbOKCancel = 1
        vbYesNo = 4
        vbCritical = 16
        vbQuestion = 32
        vbExclamation = 48
        vbInformation = 64
        vbDefaultButton2 = 256
    End Enum

    ''' <summary>The numbers of Visual Basic's MsgBoxResult.</summary>
    Public Enum SAFMsgBoxResult
        vbCancel = 2
        vbYes = 6
        vbNo = 7
    End Enum

    Public Enum enuSAFNotifies
        safNotifyNone = 0
    End Enum

    Public Enum SAFLanguageEnum
        saflangSystem = 0
        saflangLocal = 1
        saflangEnglish = 2
        saflangEstonian = 3
        saflangRussian = 4
    End Enum

    Public Enum SAFRecordSetType
        safForwardOnly = 0
        safDynaset = 1
        safDynamic = 2
        safSnapshot = 3
        safRecordSet = 4
        safSingleRec = 5
        safDetail = 6
        safSavedCollection = 7
    End Enum

    Public Enum ISAFObjectAttributeEnum
        safAttrDeleted = 1
        safAttrNew = 2
        safAttrEmpty = 3
        safAttrNull = 4
        safAttrEOF = 5
        safAttrDBRowsInfo = 6
        safAttrInternal = 7
        safAttrServerReadOnly = 8
        safAttrSystem = 9
        safAttrSaved = 10
        safAttrHidden = 11
        safAttrJumpMode = 12
        safAttrExtra = 13
    End Enum

    Public Enum SAFServerAttributeEnum
        SAFServerAttribute_NoMCuLicense = 1
        SAFServerAttribute_NoCuLicense = 2
        Sat_DefSAFLanguage = 3
        saDBDeveloper = 4
        saDBOwner = 5
        saDBTest = 6
    End Enum

    Public Enum LogActionEnum
        logChange = 2
    End Enum

    Public Enum SAFFindDirectionEnum
        safFindForward = 0
    End Enum

    Public Enum SAFAccessEnum
        SAFAccess_Modify = 2
    End Enum

    Public Enum SAFDataType
        safNumeric = 3
    End Enum

End Namespace
