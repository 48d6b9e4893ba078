' Holds the destination of an object link and a late-bound property bag for the host's
' user-interface objects. The UI object turns every read or write of its default Properties member
' into an event, so the event handler does the real storage. LinkInfo keeps the destination in
' public fields and reduces them to one string through Value, which ToString and the String
' conversion both return. GetScript writes some of those fields back as script lines, and Clone
' copies them into a new instance.
Option Compare Text

Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' A user-interface object of the host; Properties is the default member.
''' </summary>
<ComVisible(True)>
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _ISAFUIObject
    Event PropertiesSet(pName As String, ByRef value As Object)
    Event PropertiesGet(pName As String, ByRef value As Object)
    Default Property Properties(name As String) As Object
End Interface

<Guid("27DDCCBA-2E69-4140-8510-215AC1DC9D07")> _
Public Class ISAFUIObject
    Implements _ISAFUIObject

    Public Event PropertiesSet(pName As String, ByRef value As Object) Implements _ISAFUIObject.PropertiesSet
    Public Event PropertiesGet(pName As String, ByRef value As Object) Implements _ISAFUIObject.PropertiesGet

    Public Property Properties(name As String) As Object Implements _ISAFUIObject.Properties
        Get
            ' Starts as Nothing, so a read with no PropertiesGet handler, or with a handler that
            ' leaves value alone, returns Nothing.
            Dim value As Object = Nothing
            RaiseEvent PropertiesGet(name, value)
            Return value
        End Get
        Set(value As Object)
            ' Nothing is stored here, so with no PropertiesSet handler the assignment is lost.
            RaiseEvent PropertiesSet(name, value)
        End Set
    End Property


End Class

''' <summary>
''' This class contains information to define an ObjectLink. It is used at form or collumn level.
''' </summary>

<ComVisible(True)>
<Guid("0D782360-4A51-4ED3-90FC-9304A10B0E3F")>
<ClassInterface(ClassInterfaceType.AutoDual)>
<DefaultProperty("Value")>
<ProgId("LinkInfo_NET.LinkInfo")>
Public Class LinkInfo
    Inherits SAFIInfo

    ''' <summary>Destination Form ID</summary>
    Public FormID As Integer
    ''' <summary>Destination Form Dictionary Index</summary>
    Public FormDXCode As String = ""
    ''' <summary>Destination Form Dictionary Index</summary>
    Public FormSAFIndex As String = ""

    ''' <summary>Destination Form Type</summary>
    Public FormType As formTypes

    ''' <summary>Destination Space ID</summary>
    Public SCID As Integer
    ''' <summary>Destination Space Dictionary Index</summary>
    Public SCDXCode As String = ""
    ''' <summary>Destination Space Dictionary Index</summary>
    Public SCSAFIndex As String = ""

    ''' <summary>Link internal name</summary>
    Public LinkName As String = ""

    Public LinkOrder As String = ""
    Public LinkFilter As String = ""
    Public LinkQuery As String = ""

    Public RTFormID As Integer
    Public ShowAsDocument As Boolean
    Public ForceSetFilter As Boolean
   
    ''' <summary>
    ''' Appends one script line per set field to the ByRef sc and returns that same text. Only
    ''' LinkName, FormSAFIndex, FormDXCode, FormType and SCSAFIndex are written, each skipped when
    ''' it is empty or ftNone.
    ''' </summary>
    Public Overloads Overrides Function GetScript(ByRef sc As String, Optional ByVal Tabs As Integer = 0) As String
        If LinkName <> "" Then sc &= ML(".LinkName=" & CHQ(LinkName), Tabs)
        If FormSAFIndex <> "" Then sc &= ML(".FormSAFIndex=" & CHQ(FormSAFIndex), Tabs)
        If FormDXCode <> "" Then sc &= ML(".FormDXCode=" & CHQ(FormDXCode), Tabs)
        If FormType <> formTypes.ftNone Then sc &= ML(".FormType=" & FormType, Tabs)
        If SCSAFIndex <> "" Then sc &= ML(".SCSAFIndex=" & CHQ(SCSAFIndex), Tabs)
        Return sc
    End Function

    ''' <summary>
    ''' Returns the first match in this order: a nonzero RTFormID gives an empty string, then
    ''' LinkName, SCSAFIndex, FormSAFIndex and FormDXCode. For example, with RTFormID 0, an empty
    ''' LinkName and both SCSAFIndex and FormSAFIndex set, the SCSAFIndex text wins.
    ''' </summary>
    Public ReadOnly Property Value As String
        Get
            If RTFormID <> 0 Then
                Return ""
            ElseIf LinkName <> "" Then
                'FLook pareat per buscar el destí a partir d'un camp d'un formulari
                Return LinkName
            ElseIf SCSAFIndex <> "" Then
                'RecordSet desktop
                Return SCSAFIndex
            ElseIf FormSAFIndex <> "" Then
                Return FormSAFIndex
            ElseIf FormDXCode <> "" Then
                Return FormDXCode
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Each member is a separate bit, so types can be combined with Or, and the ftNone test in
    ''' GetScript treats any combination as set.
    ''' </summary>
    <Flags()>
    <Guid("BBDE4EC0-276F-4AE7-8DCC-06D86880DDED")>
    Public Enum formTypes
        ftNone = 0
        ftList = 1
        ftSheet = 2
        ftDoc = 4
        ftReport = 8
        ftDesktop = 16
        ftInfoSheet = 32
        '7.8 Qlik
        ftQlik = 64
        '7.8.27 Output in Report
        ftReportOutput = 128
        '7.8.46.2 Excel link
        ftExcel = 256
    End Enum

    Public Overrides Function ToString() As String
        Return Value
    End Function

    ''' <summary>
    ''' Widening, so a LinkInfo can be assigned to a String without a cast and gives Value.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal o As LinkInfo) As String
        Return o.Value
    End Operator

    ''' <summary>
    ''' Copies the eleven destination and filter fields. RTFormID, ShowAsDocument and ForceSetFilter
    ''' keep their defaults in the copy, so the copy's Value can differ from the source's when the
    ''' source had a nonzero RTFormID.
    ''' </summary>
    Public Function [Clone]() As LinkInfo
        Dim Rtn As New LinkInfo()
        With Rtn
            .FormDXCode = FormDXCode
            .FormID = FormID
            .FormSAFIndex = FormSAFIndex
            .FormType = FormType
            .LinkFilter = LinkFilter
            .LinkName = LinkName
            .LinkOrder = LinkOrder
            .LinkQuery = LinkQuery
            .SCDXCode = SCDXCode
            .SCID = SCID
            .SCSAFIndex = SCSAFIndex
        End With
        Return Rtn
    End Function

End Class
