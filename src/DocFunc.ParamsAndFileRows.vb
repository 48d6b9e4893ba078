' Keeps the setup fields and per-function state for document functions, copies incoming parameters
' into them, and collects the files attached to the current document. FillFileArray gathers
' entries from the document's own stored file, its FileSource path, and comment rows. Those rows
' come from the loaded GRCommentFiles collection or, when it is absent, from a snapshot query.
' WFileRow rebuilds a "b"/"bs" bookmark key for the current collection row and passes it to
' Doc.SetActiveFile, so it relies on the key shapes that FillFileArray gives those rows. Option
' Compare Text makes string comparisons here, including Select Case on parameter names,
' case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFWages

Partial Public Class DocFunc

   ''' <summary>
   ''' Row name set by SetParams from the "RowName" parameter; stays empty if that parameter is not
   ''' passed.
   ''' </summary>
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
      ''' <summary>
      ''' One saved slot per function: the row objects, a bookmark into the row, the row and store
      ''' field names, and the completion flags.
      ''' </summary>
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
   ''' VB array bounds are inclusive, so (10) gives 11 slots, indexes 0 through 10.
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
      ' A failed assignment, such as a value that cannot convert to Boolean, is skipped and the
      ' loop goes on with the next parameter; the old field value is kept.
      On Error Resume Next

      Dim aParam As SAFParamsTypeLib.ISAFParams
      Dim aValue As Object

      For Each aParam In pParams
         aValue = ParamsValue(pParams, aParam.Name)
         ' Because of Option Compare Text, "rowname" or "ROWNAME" also match; names not listed are
         ' ignored.
         Select Case aParam.Name
            Case "RowName"
               _rowName = aValue
            Case "IsCompletionRow"
               _isCompletionRow = aValue
            Case "UseCompletionFill"
               _useCompletionFill = aValue
         End Select
      Next

      ' Always 0, whatever the parameters held.
      SetParams = 0
   End Function

   ' Umple aFiles cu structuri FileInfo continand fisierele atasate. True daca toate referintele au fost adaugate cu succes
   Private Function FillFileArray(ByRef aFiles() As Object, p As SAFParamsTypeLib.ISAFParams) As Boolean
      Dim aFileInfo As FileInfo
      ' Starts as an empty array, so when NoData skips reading the bytes, the Length check below
      ' sends the document's file to the ID branch.
      Dim mFileData(-1) As Byte
      Dim mOnlyStructure As Boolean
      Dim mNumFiles As Integer
      Dim mOK As Boolean
      Dim mFileName As String = ""
      Dim mLinkName As String = ""
      Dim mQ As String

      Dim mOb As ISAFObject
      Dim mBkm As Object

      ' NoData is read only when a params object is passed and contains it; otherwise bytes are
      ' loaded.
      If (Not p Is Nothing) AndAlso p.Exists("NoData") Then
         mOnlyStructure = ParamsValue(p, "NoData")
      End If

      ' Any exception makes the function return False, but entries added before the failure stay
      ' in aFiles.
      Try
         mNumFiles = 0

         ' SAFFile
         If DocData.Fields.Exists("IDSAFFile") Then
            aFileInfo = New FileInfo
            mFileName = Convert.ToString(DocData.Field("SAFFile.FileName"))
            If Not mOnlyStructure Then
               mFileData = TryCast(DocData.Field("SAFFile.FileData"), Byte())
            End If
            ' Each entry grows aFiles by one from index 0, e.g. the first add gives ReDim
            ' aFiles(0), length 1. Any earlier contents the caller passed are overwritten and
            ' trimmed, but aFiles is left untouched when nothing is added.
            If Not mFileData Is Nothing AndAlso mFileData.Length > 0 Then
               ReDim Preserve aFiles(mNumFiles)
               aFileInfo.FileData = mFileData
               aFileInfo.FileName = mFileName
               aFileInfo.IsDeletable = True
               aFileInfo.SourceTable = DocData.SAFType
               aFileInfo.SourceTableField = "IDSAFFile"
               aFileInfo.SourceTableID = DocData.Field("id")
               ' Key joins record id and file id, e.g. id 15 with idsaffile 7 gives
               ' "15_idsaffile7".
               aFileInfo.FileKey = aFileInfo.SourceTableID & "_idsaffile" & DocData.Field("idsaffile")
               aFiles(mNumFiles) = aFileInfo
               mNumFiles = mNumFiles + 1
            Else
               ' Without bytes, the file id itself is stored as text in FileData. A consumer must
               ' tell this apart from a byte array. An id of 0 means no file and adds nothing.
               If CInt(DocData.Field("IDSAFFile")) <> 0 Then
                  ReDim Preserve aFiles(mNumFiles)
                  aFileInfo.FileData = CInt(DocData.Field("IDSAFFile")).ToString()
                  aFileInfo.IsDeletable = True
                  aFileInfo.FileName = mFileName
                  aFileInfo.SourceTable = DocData.SAFType
                  aFileInfo.SourceTableField = "IDSAFFile"
                  aFileInfo.SourceTableID = DocData.Field("id")
                  aFileInfo.FileKey = aFileInfo.SourceTableID & "_idsaffile" & DocData.Field("idsaffile")
                  aFiles(mNumFiles) = aFileInfo
                  mNumFiles = mNumFiles + 1
               End If
            End If
         End If
         'Filesource
         If DocData.Fields.Exists("FileSource") Then
            ' A non-empty FileSource is used as name, path and data at once, keyed as id &
            ' "_filesource" & name.
            If Convert.ToString(DocData.Field("FileSource")) <> "" Then
               aFileInfo = New FileInfo
               ReDim Preserve aFiles(mNumFiles)
               aFileInfo.FileName = DocData.Field("FileSource")
               aFileInfo.FilePath = aFileInfo.FileName
               aFileInfo.FileData = aFileInfo.FileName
               aFileInfo.IsDeletable = True
               aFileInfo.SourceTable = DocData.SAFType
               aFileInfo.SourceTableField = "Filesource"
               aFileInfo.SourceTableID = DocData.Field("id")
               aFileInfo.FileKey = aFileInfo.SourceTableID & "_filesource" & aFileInfo.FileName
               aFiles(mNumFiles) = aFileInfo
               mNumFiles = mNumFiles + 1
            End If
         End If

         mOb = Nothing
         ' The loaded comment collection wins. Only when it is absent and the type is a document
         ' are comment rows queried, limited to file-type comments with a stored file or a
         ' non-empty link.
         If Not (Doc("GRCommentFiles") Is Nothing) Then
            mOb = Doc("GRCommentFiles")
            mLinkName = "GRCommentFiles"
         Else
            If isDocument(_SAFConnect, Nothing, DocData.SAFType) Then
               ' The id is forced through CLng before being joined into the SQL text, so only a
               ' number reaches the query.
               mQ = "select c.*,isnull(f.filename,'') as filename " & _
               " from grcomment c inner join grcommenttype t on c.idgrcommenttype=t.id left join saffile f on f.id=c.idsaffile" & _
               " where (f.id is not null or isnull(c.filelink,'')<>'') and t.isfile=1 and c.idgdocument=" & CLng(DocData.Field("id"))
               mOb = SAFServer.InitObject(mQ, "", "", "", SAFRecordSetType.safSnapshot)
               mLinkName = "GRComment"
            End If
         End If
         If Not mOb Is Nothing Then
            With mOb
               ' The current row is saved here and restored after the loop, so scanning does not
               ' move the caller's position in a shared collection.
               mBkm = .Bookmark
               .FirstRec()
               Do While Not .EoF
                  ' System-flagged rows are skipped entirely, including their links.
                  If Not CBool(.Attributes(ISAFObjectAttributeEnum.safAttrSystem)) Then
                     mFileName = ""
                     If .Fields.Exists("SAFFile") Then
                        mFileName = Convert.ToString(.Field("SAFFile.FileName"))
                     ElseIf .Fields.Exists("Filename") Then
                        mFileName = Convert.ToString(.Field("FileName"))
                     End If

                     'saffile in grcomment
                     ' Query rows have a Filename column but no SAFFile field, so they always take
                     ' the ID branch. With NoData set, collection rows take it too.
                     If .Fields.Exists("SAFFile") AndAlso (Not mOnlyStructure) Then
                        mFileData = TryCast(.Field("SAFFile.FileData"), Byte())
                        ' A stored file also needs its comment type flagged as a file. Such rows
                        ' are keyed "b" & bookmark, the key WFileRow builds for them.
                        If Not mFileData Is Nothing AndAlso CBool(.Field("grcommenttype.isfile")) Then
                           ReDim Preserve aFiles(mNumFiles)
                           aFileInfo = New FileInfo
                           aFileInfo.FileData = mFileData
                           aFileInfo.FileName = mFileName
                           aFileInfo.FilePath = Convert.ToString(.Field("SAFFile.Filepath"))
                           aFileInfo.FileKey = "b" & .Bookmark
                           aFileInfo.SourceTable = "GRComment"
                           aFileInfo.SourceTableField = "IDSAFFile"
                           aFileInfo.SourceTableID = CInt(.Field("id"))
                           aFileInfo.SourceTableLinkName = mLinkName
                           aFileInfo.IsDeletable = True
                           aFiles(mNumFiles) = aFileInfo
                           mNumFiles = mNumFiles + 1
                        End If
                     Else
                        ' Rows reaching here add an entry only when IDSAFFile is non-zero, with
                        ' the id as text in FileData, as for the document's own file.
                        If CInt(.Field("IDSAFFile")) <> 0 Then
                           ReDim Preserve aFiles(mNumFiles)
                           aFileInfo = New FileInfo
                           aFileInfo.FileData = CInt(.Field("IDSAFFile")).ToString()
                           aFileInfo.IsDeletable = True
                           aFileInfo.FileName = mFileName
                           aFileInfo.SourceTable = "GRComment"
                           aFileInfo.SourceTableField = "IDSAFFile"
                           aFileInfo.SourceTableID = .Field("id")
                           aFileInfo.SourceTableLinkName = mLinkName
                           aFileInfo.FileKey = aFileInfo.SourceTableID & "_idsaffile" & .Field("idsaffile")
                           aFiles(mNumFiles) = aFileInfo
                           mNumFiles = mNumFiles + 1
                        End If
                     End If

                     'filelink
                     ' This is checked apart from the stored file, so one row can add two entries.
                     If Convert.ToString(.Field("FileLink")) <> "" Then
                        aFileInfo = New FileInfo
                        ReDim Preserve aFiles(mNumFiles)
                        aFileInfo.FileName = Convert.ToString(.Field("FileLink"))
                        aFileInfo.FilePath = aFileInfo.FileName
                        aFileInfo.FileData = aFileInfo.FileName
                        aFileInfo.IsDeletable = True
                        aFileInfo.SourceTable = "GRComment"
                        aFileInfo.SourceTableField = "FileLink"
                        aFileInfo.SourceTableID = .Field("id")
                        aFileInfo.SourceTableLinkName = mLinkName
                        ' Link entries use "bs" & bookmark, which WFileRow picks when the row has
                        ' no stored file id but has a link.
                        aFileInfo.FileKey = "bs" & .Bookmark
                        aFiles(mNumFiles) = aFileInfo
                        mNumFiles = mNumFiles + 1
                     End If
                  End If
                  .NextRec()
               Loop
               .Bookmark = mBkm
               mOb = Nothing
            End With
         End If
         mOK = True
      Catch
         mOK = False
      End Try
      Return mOK
   End Function

   Public Function AddNewFileRow(LinkName As String) As Boolean
      FuncIn("AddNewFileRow")
      ' Any error jumps to L0, so FuncOut still runs and the result is still True.
      On Error GoTo L0

      ' Only rows that have a comment-type column get a default type.
      If Doc(LinkName).Fields.Exists("idgrcommenttype") Then
         Dim mQ As String
         Dim mOB As ISAFObject
         Dim mIDGRCommentType As Integer
         mQ = "select id from grcommenttype where safindex='SAFFail'"
         mOB = SAFServer.InitObject(mQ, "", "", "", SAFRecordSetType.safSnapshot)
         ' If no comment type has that index, the field is left as it was.
         If Not mOB.EoF Then
            mIDGRCommentType = CInt(mOB.Field("id"))
            Doc(LinkName).Field("idgrcommenttype") = mIDGRCommentType
         End If
      End If
L0:
      FuncOut("AddNewFileRow")

      ' True in every case, including after an error.
      AddNewFileRow = True
   End Function

   Public Function WFileRow() As Boolean
      FuncIn("WFileRow")
      On Error GoTo L0
      Dim mOK As Boolean = True
      Dim mFileRowKey As String

      mFileRowKey = ""
      ' With no comment collection the key stays empty, and an empty key is passed on.
      If Not (Doc("GRCommentFiles") Is Nothing) Then
         mFileRowKey = "b" & Doc("GRCommentFiles").Bookmark
         ' A row with file id 0 and a non-empty link gets the link key "bs"; any other row gets
         ' "b". For bookmark 3 that is "bs3" or "b3".
         If CInt(Doc("GRCommentFiles").Field("idsaffile")) = 0 AndAlso Convert.ToString(Doc("GRCommentFiles").Field("FileLink")) <> "" Then
            mFileRowKey = "bs" & Doc("GRCommentFiles").Bookmark
         End If
      End If

      ' The key only finds an entry built by FillFileArray with the same prefix and bookmark.
      Doc.SetActiveFile(mFileRowKey)
L0:
      FuncOut("WFileRow")
      WFileRow = mOK
   End Function

    ''' <summary>
    ''' Drops every reference the class holds so the objects can be released. After this, Doc,
    ''' DocData and SAFServer are Nothing, and the other methods here would fail on them.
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
