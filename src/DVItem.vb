' Holds one COM-visible value item with a key, tag, category, state, checked flag and an optional
' nested `DVItems` collection. `DValue` returns `Value` but falls back to `DefaultValue` while
' `Value` is Nothing. `SubItems` is created on first read and copies this item's
' `UseCheckedAttribute` onto the collection on each read. `Clone` builds a new item from the
' fields and clones the sub-items only when they exist.
Imports System.Runtime.InteropServices

<Guid("803F20FA-5144-4441-A5E1-500344B56135")> <ClassInterface(ClassInterfaceType.AutoDual)> _
<ProgId("DVItem_NET.DVItem")> <ComVisible(True)> _
Public Class DVItem
    Private mValue As Object
    Private mDefaultValue As Object
    Private mSubItems As DVItems
    Public Category As String = "" 'Változnak
    Public State As String = ""
    Private bChecked As Boolean
    Private bUseCheckedAttribute As Boolean
    Private mKey As String = "" 'Nem változik
    Private mTag As Object      'Nem változik
    Private _test As String

    Property test() As String 'Ezek is a kliens kódból tűntek el
        Get
            test = _test
        End Get
        Set(ByVal value As String)
            _test = value
        End Set
    End Property

    'Previously used by XMLServer
    Public Property UseCheckedAttribute() As Boolean
        Get
            Return bUseCheckedAttribute
        End Get
        Set(ByVal value As Boolean)
            bUseCheckedAttribute = value
        End Set
    End Property

    Public Property Checked() As Boolean
        Get
            Return bChecked
        End Get
        Set(ByVal value As Boolean)
            bChecked = value
        End Set
    End Property

    ''' <summary>
    ''' `DispId(0)` makes `Value` the COM default member, so late-bound clients reading the item
    ''' without a member name get `Value`.
    ''' </summary>
    <DispId(0)> Public Property Value() As Object
        Get
            Return mValue
        End Get
        Set(ByVal value As Object)
            mValue = value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from COM; the argument is ignored, and both get and set go straight to `Value`.
    ''' </summary>
    <ComVisible(False)> _
    Default Public Property GetValue(ByVal rhs As Object) As Object
        Get
            Return Value
        End Get
        Set(value As Object)
            Me.Value = value
        End Set
    End Property

    ''' <summary>
    ''' With `Value` Nothing and `DefaultValue` 5, returns 5; once `Value` is set to 0, returns 0,
    ''' since only Nothing triggers the fallback.
    ''' </summary>
    Public ReadOnly Property DValue() As Object
        'Dolgok ezekkel vannak (megj. AFTER V1.85)
        Get
            If IsNothing(mValue) Then
                DValue = mDefaultValue
            Else
                DValue = mValue
            End If
        End Get
    End Property

    Public Property DefaultValue() As Object
        Get
            Return mDefaultValue
        End Get
        Set(ByVal value As Object)
            mDefaultValue = value
        End Set
    End Property

    ''' <summary>
    ''' Each read pushes the current `UseCheckedAttribute` onto the collection, so a later change to
    ''' the flag reaches the sub-items on their next read; the setter stores the collection without
    ''' pushing the flag.
    ''' </summary>
    Public Property SubItems() As DVItems
        Get
            If mSubItems Is Nothing Then
                mSubItems = New DVItems
            End If
            SubItems = mSubItems
            SubItems.UseCheckedAttribute = Me.bUseCheckedAttribute
        End Get
        Set(ByVal value As DVItems)
            mSubItems = value
        End Set
    End Property

    ''' <summary>
    ''' Both branches of the getter and the setter return or store the value unchanged.
    ''' </summary>
    Public Property Tag() As Object
        'Get the T&W out of the TAG VB-Object-Reference
        Get
            If IsReference(mTag) Then
                Tag = mTag
            Else
                Tag = mTag
            End If
        End Get
        Set(ByVal Value As Object)
            If IsReference(Value) AndAlso TypeOf Value IsNot String Then
                mTag = Value
            Else
                mTag = Value 'Ez mégis önmagától tenné... Mikor??? With T&W
            End If
        End Set
    End Property

    Public Property Key() As String
        Get
            Return mKey
        End Get
        Set(ByVal value As String)
            mKey = value
        End Set
    End Property

    ''' <summary>
    ''' `UseCheckedAttribute` is set before `SubItems` so the getter read on the next lines pushes
    ''' the same flag. Reading `mSubItems` rather than `SubItems` avoids creating an empty
    ''' collection, and `State` and `test` keep their defaults on the copy.
    ''' </summary>
    Friend Function Clone() As DVItem
        Clone = New DVItem
        With Clone
            .DefaultValue = Me.mDefaultValue
            .Value = Me.mValue
            .Key = Me.mKey
            .Tag = Me.mTag
            .Checked = Me.bChecked
            .Category = Me.Category
            .UseCheckedAttribute = Me.bUseCheckedAttribute
            If Me.mSubItems IsNot Nothing Then
                .SubItems = Me.mSubItems.Clone
                .SubItems.UseCheckedAttribute = Me.bUseCheckedAttribute
            End If
        End With
    End Function
End Class
