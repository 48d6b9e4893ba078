' Wraps the WinForms folder, open, save, color and font dialogs behind one object. Settings such
' as Filter, InitDir, title and file checks are pushed into both the open and the save dialog.
' Each Show method runs one dialog, records DialogCanceled and stores the result, which is read
' back through fileName, FileNames, Path, Folder, Color and Font. ShowSave copies the chosen name
' into the open dialog so those readers work after either dialog, and Dispose releases all five
' dialogs.
Option Compare Text
Option Explicit On
Option Strict Off
Imports Mellaria.SAF.SAFParser
Public Class clsFileDialog
    Implements System.IDisposable

    ''' <summary>
    ''' Reset to False just before each dialog opens, and set True on Cancel or on an error handled
    ''' at the Lerr label.
    ''' </summary>
    Dim mDialogCanceled As Boolean
    Dim mInitDir As String = ""
    Dim mDialogTitle As String = ""


    Dim mFolder As String = ""
    ''' <summary>
    ''' OLE color value; ShowColor converts it to and from System.Drawing.Color.
    ''' </summary>
    Dim mColor As Integer
    Private ReadOnly cdlFDOpenFolder As New FolderBrowserDialog
    Private ReadOnly cdlFDOpen As New OpenFileDialog
    Private ReadOnly cdlFDSave As New SaveFileDialog
    Private ReadOnly cdlFDColor As New ColorDialog
    Private ReadOnly cdlFDFont As New FontDialog

    Private mFont As System.Drawing.Font

    Public Property Font As System.Drawing.Font
        Get
            Return mFont
        End Get
        Set(ByVal Value As System.Drawing.Font)
            mFont = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies the open dialog's FileNames into a new list. With no selection the array is empty,
    ''' UBound is -1 and the loop adds nothing, so an empty list is returned; errors are skipped,
    ''' returning whatever was added.
    ''' </summary>
    Public ReadOnly Property FileNames() As List(Of String)
        Get
            Dim S() As String
            Dim oList As New List(Of String)
            Dim I As Integer
            On Error Resume Next
            S = cdlFDOpen.FileNames
            If UBound(cdlFDOpen.FileNames) = 0 Then
                oList.Add(S(0))
            Else
                For I = 0 To UBound(S)
                    oList.Add(S(I))
                Next
            End If
            FileNames = oList
        End Get
    End Property
    ''' <summary>
    ''' Splits on Chr(0): a single part is returned as is, otherwise the first part is the folder
    ''' and the second the first file. For example, "C:\dir" and "a.txt" give "C:\dir\a.txt", with
    ''' no extra backslash when the folder already ends in one.
    ''' </summary>
    Property fileName() As String
        'Returns Path + 1st file
        'Used if Multiple files selection is nor allowed
        Get
            Dim S() As String
            S = Split(cdlFDOpen.FileName, Chr(0))
            If UBound(S) = 0 Then
                fileName = S(0)
            Else
                If Right(S(0), 1) = "\" Then
                    fileName = S(0) & S(1)
                Else
                    fileName = S(0) & "\" & S(1)
                End If
            End If
        End Get
        Set(ByVal Value As String)
            ' Only the bare name is kept, e.g. "C:\x\a.txt" becomes "a.txt", so the folder must be
            ' given through InitDir.
            Value = System.IO.Path.GetFileName(Value)
            cdlFDOpen.FileName = Value
            cdlFDSave.FileName = Value
        End Set
    End Property

    Property Color() As Integer
        Get
            Color = mColor
        End Get
        Set(ByVal Value As Integer)
            mColor = Value
        End Set
    End Property

    Property Filter() As String
        Get
            ' Reads the open dialog only; the setter keeps both dialogs in step.
            Filter = cdlFDOpen.Filter
        End Get
        Set(ByVal Value As String)
            cdlFDOpen.Filter = Value
            cdlFDSave.Filter = Value
        End Set
    End Property
    Property CheckPathExists() As Boolean
        Get
            Return cdlFDOpen.CheckPathExists
        End Get
        Set(ByVal value As Boolean)
            cdlFDOpen.CheckPathExists = value
            cdlFDSave.CheckPathExists = value
        End Set
    End Property

    Property CheckFileExists() As Boolean
        Get
            Return cdlFDOpen.CheckFileExists
        End Get
        Set(ByVal value As Boolean)
            cdlFDOpen.CheckFileExists = value
            cdlFDSave.CheckFileExists = value
        End Set
    End Property


    Property MultiSelect() As Boolean
        Get
            MultiSelect = cdlFDOpen.Multiselect
        End Get
        Set(ByVal Value As Boolean)
            cdlFDOpen.Multiselect = Value
        End Set
    End Property
    Property FilterIndex() As Integer
        Get
            FilterIndex = cdlFDOpen.FilterIndex

        End Get
        Set(ByVal Value As Integer)
            cdlFDOpen.FilterIndex = Value
            cdlFDSave.FilterIndex = Value
        End Set
    End Property
    ''' <summary>
    ''' Kept in mInitDir because every Show method reassigns the initial directories from it before
    ''' opening.
    ''' </summary>
    Property InitDir() As String
        Get
            InitDir = mInitDir
        End Get
        Set(ByVal Value As String)
            cdlFDOpen.InitialDirectory = Value
            cdlFDSave.InitialDirectory = Value
            mInitDir = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the text before the first Chr(0) if there is one, otherwise the text before the last
    ''' backslash, e.g. "C:\dir\a.txt" gives "C:\dir".
    ''' </summary>
    ReadOnly Property Path() As String
        Get
            Dim P As String

            On Error Resume Next
            If InStr(cdlFDOpen.FileName, Chr(0)) > 0 Then
                P = Left(cdlFDOpen.FileName, InStr(cdlFDOpen.FileName, Chr(0)) - 1)
                Return P
            End If
            P = Left(cdlFDOpen.FileName, InStrRev(cdlFDOpen.FileName, "\") - 1)
            Return P
        End Get
    End Property
    Property DialogTitle() As String
        Get
            DialogTitle = mDialogTitle
        End Get
        Set(ByVal Value As String)
            ' The folder dialog has no title, so the text goes into its Description.
            cdlFDOpenFolder.Description = Value
            cdlFDOpen.Title = Value
            cdlFDSave.Title = Value
            mDialogTitle = Value
        End Set
    End Property

    Public ReadOnly Property DialogCanceled() As Boolean
        Get
            DialogCanceled = mDialogCanceled
        End Get
    End Property
    Public ReadOnly Property Folder() As String
        Get
            Return mFolder
        End Get
    End Property
    ''' <summary>
    ''' Returns 1 on OK and 0 on Cancel or error. File and path checks and the overwrite prompt are
    ''' switched off here, whatever CheckFileExists, CheckPathExists or FileMustExist set earlier.
    ''' </summary>
    Function ShowSave(ByVal Owner As System.Windows.Forms.IWin32Window) As Integer
        Dim L As Integer
        L = 1
        On Error GoTo Lerr
        cdlFDOpen.InitialDirectory = mInitDir
        cdlFDSave.InitialDirectory = mInitDir
        cdlFDSave.CheckFileExists = False
        cdlFDSave.CheckPathExists = False
        cdlFDSave.AutoUpgradeEnabled = True
        cdlFDSave.OverwritePrompt = False
        mDialogCanceled = False
        If cdlFDSave.ShowDialog(Owner) = DialogResult.Cancel Then
            GoTo Lerr
        End If
        ' Makes fileName and Path report the saved name, since they read the open dialog.
        cdlFDOpen.FileName = cdlFDSave.FileName
        Return L
Lerr:
        mDialogCanceled = True
        Return 0
    End Function 'True si se presiona OK

    ''' <summary>
    ''' Starts at InitDir and on OK stores the selection for Folder; Cancel returns False, which
    ''' converts to 0.
    ''' </summary>
    Function ShowOpenFolder(ByVal Owner As System.Windows.Forms.IWin32Window, Optional ByVal NewFolder As Boolean = False) As Integer
        On Error GoTo Lerr
        Dim L As Integer
        L = 1
        With cdlFDOpenFolder
            .SelectedPath = InitDir
            .ShowNewFolderButton = NewFolder
            mDialogCanceled = False
            If .ShowDialog(Owner) = DialogResult.Cancel Then GoTo Lerr

            mFolder = .SelectedPath
        End With
        ShowOpenFolder = L
        Exit Function
Lerr:
        ShowOpenFolder = False
        mDialogCanceled = True
    End Function

    Function ShowOpen(ByVal Owner As System.Windows.Forms.IWin32Window) As Integer
        Dim I As Integer, P As Integer, L As Integer
        cdlFDOpen.InitialDirectory = mInitDir
        cdlFDSave.InitialDirectory = mInitDir
        P = InStr(cdlFDOpen.FileName, "\")
        If P > 0 Then
            Do
                I = P
                P = InStr(I + 1, cdlFDOpen.FileName, "\")
            Loop Until P <= 0
        End If
        If I > 0 Then
            cdlFDOpen.InitialDirectory = Mid(cdlFDOpen.FileName, 1, I)
            cdlFDSave.InitialDirectory = Mid(cdlFDOpen.FileName, 1, I)
            cdlFDOpen.FileName = Mid(cdlFDOpen.FileName, I + 1)
            cdlFDSave.FileName = cdlFDOpen.FileName
        End If
        L = 1
        On Error GoTo Lerr
        mDialogCanceled = False
        If cdlFDOpen.ShowDialog(Owner) = DialogResult.Cancel Then GoTo Lerr
        'cdlFDOpen.FileName must point to selected file
        cdlFDSave.FileName = cdlFDOpen.FileName
        Return L
Lerr:
        ShowOpen = 0
        mDialogCanceled = True
    End Function

    ''' <summary>
    ''' Presets the dialog from mFont and limits sizes to the pMinSize to pMaxSize range; mFont
    ''' changes only when the user confirms.
    ''' </summary>
    Sub ShowFont(ByVal Owner As System.Windows.Forms.IWin32Window, Optional ByVal pMaxSize As Integer = 24, Optional ByVal pMinSize As Integer = 6, Optional ByVal pScriptsOnly As Boolean = True)
        On Error Resume Next

        With cdlFDFont
            .Font = mFont
            .ScriptsOnly = pScriptsOnly
            .MaxSize = pMaxSize
            .MinSize = pMinSize
            .ShowEffects = False
            .ShowColor = False

            mDialogCanceled = False
            If .ShowDialog(Owner) = DialogResult.Cancel Then
                GoTo Lerr
            End If

            mFont = .Font
        End With
        Exit Sub

Lerr:
        mDialogCanceled = True
    End Sub

    ''' <summary>
    ''' mColor is converted with FromOle for the preset and written back with ToOle only on OK, so
    ''' Cancel keeps the previous value.
    ''' </summary>
    Sub ShowColor(ByVal Owner As System.Windows.Forms.IWin32Window)
        On Error Resume Next

        cdlFDColor.FullOpen = True
        cdlFDColor.Color = System.Drawing.ColorTranslator.FromOle(mColor)
        On Error GoTo Lerr
        mDialogCanceled = False
        If cdlFDColor.ShowDialog(Owner) = DialogResult.Cancel Then GoTo Lerr
        mColor = System.Drawing.ColorTranslator.ToOle(cdlFDColor.Color)
        Exit Sub
Lerr:
        mDialogCanceled = True
    End Sub

    WriteOnly Property ShowReadOnly() As Boolean
        Set(ByVal Value As Boolean)
            cdlFDOpen.ShowReadOnly = Value
        End Set
    End Property
    ''' <summary>
    ''' Same effect as setting CheckFileExists.
    ''' </summary>
    WriteOnly Property FileMustExist() As Boolean
        Set(ByVal Value As Boolean)
            cdlFDOpen.CheckFileExists = Value
            cdlFDSave.CheckFileExists = Value
        End Set
    End Property
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' The dialogs are disposed only when called with disposing True, and disposedValue makes
    ''' repeat calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                cdlFDOpen.Dispose()
                cdlFDColor.Dispose()
                cdlFDFont.Dispose()
                cdlFDOpenFolder.Dispose()
                cdlFDSave.Dispose()
            End If

        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
