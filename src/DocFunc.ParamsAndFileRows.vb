Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFWages

Partial Public Class DocFunc

   Private _rowName As String = ""

   ' Tipul Documentului
   Private _docType As String = ""

   ' Tipul Referintei
   Private _refType As String = ""

   ' Numele Documentului
   Private _docName As String = ""


   ' Parametrii de configurare a functiilor
   Private _priceListField As String = ""
   Private _priceListSuffix As String = ""
   Private _unitPriceField As String = ""
   Private _baseUnitPriceField As String = ""
   Private _priceField As String = ""
   Private _discountPercentField As String = ""
   Private _grossAmountField As String = ""
   Private _IDGRPriceListField As String = ""
   Private _IDGRCPriceListField As String = ""

   Private _DRStockResName As String = ""
   Private _costFieldName As String = ""
   Private _articleIDName As String = ""
   Private _storeIDName As String = ""
   Private _depIDName As String = ""
   Private _projIDName As String = ""
   Private _workerIDName As String = ""
   Private _GARegIDName As String = ""
   Private _GBRegIDName As String = ""
   Private _compTypeName As String = ""
   Private _defaultUnit As String = ""


   ' DRStockNode and DRWaste node FunctionState
   Private Structure FunctionState
      Public RowOB As ISAFObject
      Public DocRowOB As ISAFObject
      Public RowBkm As Object
      Public RowName As String
      Public StoreIDName As String
      Public IsCompletionRow As Boolean
      Public UseCompletionFill As Boolean
      Public FunctionName As String
   End Structure

   ''' <summary>
   ''' Indexes run from 0 to 10, which makes 11 slots.
   ''' </summary>
   Private _functionStates(10) As FunctionState

   ' Collection/Rows recordest

   'Price lists relationship

   Private _parentRowName As String = ""

   Private Enum RegisterFilterEnum
      SHOW_ALL = 0
      SHOW_IN = 1
      SHOW_OUT = 2
      SHOW_ACTIVE = 3
   End Enum

   ' Copiaza parametrii primiti prin ISAFParams
   Public Function SetParams(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Integer
      ' A parameter whose value cannot be converted is skipped without stopping the others.
      On Error Resume Next

      Dim aParam As SAFParamsTypeLib.ISAFParams
      Dim aValue As Object

      For Each aParam In pParams
         aValue = ParamsValue(pParams, aParam.Name)
         ' Names not listed here are ignored. The result is always 0.
         Select Case aParam.Name
            Case "RowName"
               _rowName = aValue
            Case "IsCompletionRow"
               _isCompletionRow = aValue
            Case "UseCompletionFill"
               _useCompletionFill = aValue
         End Select
      Next

      SetParams = 0
   End Function

   ' Umple aFiles cu structuri FileInfo continand fisierele atasate. True daca toate referintele au fost adaugate cu succes
   Private Function FillFileArray(ByRef aFiles() As Object, p As SAFParamsTypeLib.ISAFParams) As Boolean
      Dim aFileInfo As FileInfo
      ' This is an empty array, not Nothing, so with NoData set the length test fails and the
      ' entry is built from the file ID instead of the bytes.
      Dim mFileData(-1) As Byte
      Dim mOnlyStructure As Boolean
      Dim mNumFiles As Integer
      Dim mOK As Boolean
      Dim mFileName As String = ""
      Dim mLinkName As String = ""
      Dim mQ As String

      Dim mOb As ISAFObject
      Dim mBkm As Object

      Dim mstep As Integer = 1

      If (Not p Is Nothing) AndAlso p.Exists("NoData") Then
         mstep = 2
         mOnlyStructure = ParamsValue(p, "NoData")
         mstep = 3
      End If

      mstep = 4

      Try
         mstep = 5
         mNumFiles = 0

         mstep = 6
         ' SAFFile
         If DocData.Fields.Exists("IDSAFFile") Then
            mstep = 7
            aFileInfo = New FileInfo
            mstep = 8
            mFileName = Convert.ToString(DocData.Field("SAFFile.FileName"))
            mstep = 9
            If Not mOnlyStructure Then
               mstep = 10
               mFileData = TryCast(DocData.Field("SAFFile.FileData"), Byte())
               mstep = 11
            End If
            mstep = 12
            ' Empty or missing bytes fall through to the ID branch, where FileData holds the file
            ' ID as text, not bytes.
            If Not mFileData Is Nothing AndAlso mFileData.Length > 0 Then
               mstep = 13
               ' The array grows by one slot before each entry is written. Entries added before an
               ' exception stay in the caller's array.
               ReDim Preserve aFiles(mNumFiles)
               mstep = 14
               aFileInfo.FileData = mFileData
               mstep = 15
               aFileInfo.FileName = mFileName
               mstep = 16
               aFileInfo.IsDeletable = True
               mstep = 17
               aFileInfo.SourceTable = DocData.SAFType
               mstep = 18
               aFileInfo.SourceTableField = "IDSAFFile"
               mstep = 19
               aFileInfo.SourceTableID = DocData.Field("id")
               mstep = 20
               ' For example, id 12 and idsaffile 5 give the key "12_idsaffile5".
               aFileInfo.FileKey = aFileInfo.SourceTableID & "_idsaffile" & DocData.Field("idsaffile")
               mstep = 21
               aFiles(mNumFiles) = aFileInfo
               mstep = 22
               mNumFiles = mNumFiles + 1
               mstep = 23
            Else
               mstep = 24
               ' An ID of 0 means no stored file, so nothing is added.
               If CInt(DocData.Field("IDSAFFile")) <> 0 Then
                  mstep = 25
                  ReDim Preserve aFiles(mNumFiles)
                  mstep = 26
                  aFileInfo.FileData = CInt(DocData.Field("IDSAFFile")).ToString()
                  mstep = 27
                  aFileInfo.IsDeletable = True
                  mstep = 28
                  aFileInfo.FileName = mFileName
                  mstep = 29
                  aFileInfo.SourceTable = DocData.SAFType
                  mstep = 30
                  aFileInfo.SourceTableField = "IDSAFFile"
                  mstep = 31
                  aFileInfo.SourceTableID = DocData.Field("id")
                  mstep = 32
                  aFileInfo.FileKey = aFileInfo.SourceTableID & "_idsaffile" & DocData.Field("idsaffile")
                  mstep = 33
                  aFiles(mNumFiles) = aFileInfo
                  mstep = 34
                  mNumFiles = mNumFiles + 1
                  mstep = 35
               End If
               mstep = 36
            End If
            mstep = 37
         End If
         mstep = 38
         'Filesource
         If DocData.Fields.Exists("FileSource") Then
            mstep = 39
            If Convert.ToString(DocData.Field("FileSource")) <> "" Then
               mstep = 40
               aFileInfo = New FileInfo
               mstep = 41
               ReDim Preserve aFiles(mNumFiles)
               mstep = 42
               aFileInfo.FileName = DocData.Field("FileSource")
               mstep = 43
               aFileInfo.FilePath = aFileInfo.FileName
               mstep = 44
               aFileInfo.FileData = aFileInfo.FileName
               mstep = 45
               aFileInfo.IsDeletable = True
               mstep = 46
               aFileInfo.SourceTable = DocData.SAFType
               mstep = 47
               aFileInfo.SourceTableField = "Filesource"
               mstep = 48
               aFileInfo.SourceTableID = DocData.Field("id")
               mstep = 49
               aFileInfo.FileKey = aFileInfo.SourceTableID & "_filesource" & aFileInfo.FileName
               mstep = 50
               aFiles(mNumFiles) = aFileInfo
               mstep = 51
               mNumFiles = mNumFiles + 1
               mstep = 52
            End If
            mstep = 53
         End If

         mOb = Nothing
         mstep = 54
         ' A loaded GRCommentFiles collection is used first. Only documents without it read
         ' comment rows from the database.
         If Not (Doc("GRCommentFiles") Is Nothing) Then
            mstep = 55
            mOb = Doc("GRCommentFiles")
            mstep = 56
            mLinkName = "GRCommentFiles"
            mstep = 57
         Else
            mstep = 58
            If isDocument(_SAFConnect, Nothing, DocData.SAFType) Then
               mstep = 59
               ' Only rows of a file comment type that have a stored file or a link are returned.
               ' The document id is converted to a number before it goes into the SQL text.
               mQ = "select c.*,isnull(f.filename,'') as filename " & _
               " from grcomment c inner join grcommenttype t on c.idgrcommenttype=t.id left join saffile f on f.id=c.idsaffile" & _
               " where (f.id is not null or isnull(c.filelink,'')<>'') and t.isfile=1 and c.idgdocument=" & CLng(DocData.Field("id"))
               mstep = 60
               mOb = SAFServer.InitObject(mQ, "", "", "", SAFRecordSetType.safSnapshot)
               mstep = 61
               mLinkName = "GRComment"
               mstep = 62
            End If
            mstep = 63
         End If
         mstep = 64
         If Not mOb Is Nothing Then
            mstep = 65
            With mOb
               ' The current row is saved here and restored after the loop, so the caller's
               ' position in the collection is kept.
               mBkm = .Bookmark
               mstep = 66
               .FirstRec()
               mstep = 67
               Do While Not .EoF
                  mstep = 68
                  ' System rows are skipped.
                  If Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrSystem)) Then
                     mstep = 69
                     mFileName = ""
                     mstep = 70
                     If .Fields.Exists("SAFFile") Then
                        mstep = 71
                        mFileName = Convert.ToString(.Field("SAFFile.FileName"))
                        mstep = 72
                     ElseIf .Fields.Exists("Filename") Then
                        mstep = 73
                        mFileName = Convert.ToString(.Field("FileName"))
                        mstep = 74
                     End If

                     'saffile in grcomment
                     mstep = 75
                     ' Query rows have a Filename column but no SAFFile field, so they always take
                     ' the ID branch. With NoData set, collection rows take it too.
                     If .Fields.Exists("SAFFile") AndAlso (Not mOnlyStructure) Then
                        mstep = 76
                        mFileData = TryCast(.Field("SAFFile.FileData"), Byte())
                        mstep = 77
                        ' In this branch a row whose bytes are missing, or whose comment type is
                        ' not a file type, adds no stored-file entry.
                        If Not mFileData Is Nothing AndAlso CBool(.Field("grcommenttype.isfile")) Then
                           mstep = 78
                           ReDim Preserve aFiles(mNumFiles)
                           mstep = 79
                           aFileInfo = New FileInfo
                           mstep = 80
                           aFileInfo.FileData = mFileData
                           mstep = 81
                           aFileInfo.FileName = mFileName
                           mstep = 82
                           aFileInfo.FilePath = Convert.ToString(.Field("SAFFile.Filepath"))
                           mstep = 83
                           ' The key "b" plus the collection bookmark must match the key WFileRow
                           ' builds for the same row, or the active file is not found.
                           aFileInfo.FileKey = "b" & .Bookmark
                           mstep = 84
                           aFileInfo.SourceTable = "GRComment"
                           mstep = 85
                           aFileInfo.SourceTableField = "IDSAFFile"
                           mstep = 86
                           aFileInfo.SourceTableID = CInt(.Field("id"))
                           mstep = 87
                           aFileInfo.SourceTableLinkName = mLinkName
                           mstep = 88
                           aFileInfo.IsDeletable = True
                           mstep = 89
                           aFiles(mNumFiles) = aFileInfo
                           mstep = 90
                           mNumFiles = mNumFiles + 1
                           mstep = 91
                        End If
                        mstep = 92
                     Else
                        mstep = 93
                        If CInt(.Field("IDSAFFile")) <> 0 Then
                           mstep = 94
                           ReDim Preserve aFiles(mNumFiles)
                           mstep = 95
                           aFileInfo = New FileInfo
                           mstep = 96
                           aFileInfo.FileData = CInt(.Field("IDSAFFile")).ToString()
                           mstep = 97
                           aFileInfo.IsDeletable = True
                           mstep = 98
                           aFileInfo.FileName = mFileName
                           mstep = 99
                           aFileInfo.SourceTable = "GRComment"
                           mstep = 100
                           aFileInfo.SourceTableField = "IDSAFFile"
                           mstep = 101
                           aFileInfo.SourceTableID = .Field("id")
                           mstep = 102
                           aFileInfo.SourceTableLinkName = mLinkName
                           mstep = 103
                           aFileInfo.FileKey = aFileInfo.SourceTableID & "_idsaffile" & .Field("idsaffile")
                           mstep = 104
                           aFiles(mNumFiles) = aFileInfo
                           mstep = 105
                           mNumFiles = mNumFiles + 1
                           mstep = 106
                        End If
                        mstep = 107
                     End If

                     'filelink
                     mstep = 108
                     ' This is checked apart from the stored file, so one row can add two entries.
                     If Convert.ToString(.Field("FileLink")) <> "" Then
                        mstep = 109
                        aFileInfo = New FileInfo
                        mstep = 110
                        ReDim Preserve aFiles(mNumFiles)
                        mstep = 111
                        aFileInfo.FileName = Convert.ToString(.Field("FileLink"))
                        mstep = 112
                        aFileInfo.FilePath = aFileInfo.FileName
                        mstep = 113
                        aFileInfo.FileData = aFileInfo.FileName
                        mstep = 114
                        aFileInfo.IsDeletable = True
                        mstep = 115
                        aFileInfo.SourceTable = "GRComment"
                        mstep = 116
                        aFileInfo.SourceTableField = "FileLink"
                        mstep = 117
                        aFileInfo.SourceTableID = .Field("id")
                        aFileInfo.SourceTableLinkName = mLinkName
                        mstep = 118
                        ' "bs" marks the link entry of a row, so one comment row can hold both a
                        ' stored file ("b") and a link ("bs") under different keys.
                        aFileInfo.FileKey = "bs" & .Bookmark
                        mstep = 119
                        aFiles(mNumFiles) = aFileInfo
                        mstep = 120
                        mNumFiles = mNumFiles + 1
                        mstep = 121
                     End If
                     mstep = 122
                  End If
                  mstep = 123
                  .NextRec()
                  mstep = 124
               Loop
               mstep = 125
               .Bookmark = mBkm
               mstep = 126
               mOb = Nothing
               mstep = 127
            End With
         End If
         mstep = 128
         ' True only when no exception was raised. The NoData flag only decides whether bytes are
         ' read.
         mOK = True
      Catch
         mstep = 130
         mOK = False
      End Try
      Return mOK
   End Function

   ''' <summary>
   ''' Gives a new row of LinkName the comment type whose safindex is 'SAFFail'. If no such type
   ''' exists the field is left unchanged. Always returns True.
   ''' </summary>
   Public Function AddNewFileRow(LinkName As String) As Boolean
      FuncIn("AddNewFileRow")
      ' Errors jump to L0, so FuncOut always pairs with FuncIn.
      On Error GoTo L0

      If Doc(LinkName).Fields.Exists("idgrcommenttype") Then
         Dim mQ As String
         Dim mOB As ISAFObject
         Dim mIDGRCommentType As Integer
         mQ = "select id from grcommenttype where safindex='SAFFail'"
         mOB = SAFServer.InitObject(mQ, "", "", "", SAFRecordSetType.safSnapshot)
         If Not mOB.EoF Then
            mIDGRCommentType = CInt(mOB.Field("id"))
            Doc(LinkName).Field("idgrcommenttype") = mIDGRCommentType
         End If
      End If
L0:
      FuncOut("AddNewFileRow")

      AddNewFileRow = True
   End Function

   ''' <summary>
   ''' Marks the current GRCommentFiles row as the document's active file. mOK is never set to
   ''' False, so this returns True.
   ''' </summary>
   Public Function WFileRow() As Boolean
      FuncIn("WFileRow")
      On Error GoTo L0
      Dim mOK As Boolean = True
      Dim mFileRowKey As String

      mFileRowKey = ""
      If Not (Doc("GRCommentFiles") Is Nothing) Then
         ' This rebuilds the keys FillFileArray gives comment rows: "b" plus bookmark for a stored
         ' file, "bs" plus bookmark for a row that only has a link.
         mFileRowKey = "b" & Doc("GRCommentFiles").Bookmark
         ' A row with no stored file (idsaffile 0) and a non-empty link was listed under its "bs"
         ' key, so the key is switched to match.
         If CInt(Doc("GRCommentFiles").Field("idsaffile")) = 0 AndAlso Convert.ToString(Doc("GRCommentFiles").Field("FileLink")) <> "" Then
            mFileRowKey = "bs" & Doc("GRCommentFiles").Bookmark
         End If
      End If

      ' With no GRCommentFiles collection the key stays empty.
      Doc.SetActiveFile(mFileRowKey)
L0:
      FuncOut("WFileRow")
      WFileRow = mOK
   End Function

    ''' <summary>
    ''' Clears the references this instance holds, including Doc, DocData and SAFServer. Members
    ''' that use them cannot be called afterwards.
    ''' </summary>
    Public Sub Destroy()
        _exprParser = Nothing
        _exprOB = Nothing

        _GRPriceListRel = Nothing
        _GRCPriceListRel = Nothing

        _resOB = Nothing

        _rowOB = Nothing
        _docRowOB = Nothing
        _headerOB = Nothing
        _SAFConnect = Nothing

        Doc = Nothing
        DocData = Nothing
        SAFServer = Nothing
    End Sub
End Class
