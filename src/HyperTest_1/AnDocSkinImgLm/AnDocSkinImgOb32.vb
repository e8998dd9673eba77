Namespace HyperTest_1.AnDocSkinImgLm
Public Module AnDocSkinImgOb32
    ''' <summary>
    ''' Holds the same value, -3, as ERR_NOT_IMAGE_OR_VIDEO in the video module, so a caller that
    ''' gets -3 can only tell the two cases apart by the text in RetError.
    ''' </summary>
    Friend Const ERR_NOT_A_DOCUMENT As Integer = -3

    ''' <summary>
    ''' Tests a document for flagged words and skin-coloured pictures and returns its rating; on
    ''' failure a negative code, and RetError says why. The sizes and ret_tmpName are not written.
    ''' </summary>
    Public Function Test_SKinDoc32(ByVal CompletePath As String, ByRef RetError As String, Optional ByRef ret_WD As Integer = 0, Optional ByRef ret_HT As Integer = 0, Optional ByVal start_fraction As Single = 0.1F, Optional ByVal target_frames As Integer = 1, Optional ByVal step_secs As Double = 2, Optional ByVal TempFolder As String = "", Optional ByRef ret_tmpName As String = "", Optional ByVal restrictVID_WD_smaller As Integer = 0, Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer
        ' CheckDocument fills this in, and it picks the extraction route used by Test_Document.
        Dim fileType As Byte
        Dim checked As Integer = CheckDocument(CompletePath, RetError, fileType)
        ' A negative code from CheckDocument is passed straight back, with RetError already set by
        ' it.
        If checked < 0 Then Return checked
        ' The first non-empty choice wins: the caller's TempFolder, then the extraction default,
        ' then the system temp path.
        Dim tmpArea As String = If(TempFolder <> "", TempFolder, If(App.TextExtraction.DefaultTempFolder <> "", App.TextExtraction.DefaultTempFolder, Path.GetTempPath()))
        Dim inds As String = "", rudeInds As String = ""
        ' The flagged-word value of the bare file name is kept apart from the content value, and
        ' it is also given to Test_Document.
        Dim nameVal As Integer = App.TextExtraction.Test_Keywords(Path.GetFileName(CompletePath), inds)
        Dim contVal As Integer, encrypted, msg As Byte
        ' This returns the skin percentage and fills in contVal, rudeInds, encrypted and msg
        ' through its arguments.
        Dim skinPerc As Integer = App.TextExtraction.Test_Document(fileType, CompletePath, New FileInfo(CompletePath).Length, contVal, rudeInds, encrypted, msg, nameVal, tmp_area:=tmpArea)
        ' An encrypted document only sets RetError here and does not stop the run, so it can still
        ' be rated when skinPerc is not negative.
        If encrypted <> 0 Then RetError = "The document is encrypted: " & CompletePath
        If skinPerc < 0 Then
            Select Case msg
                Case App.TextExtraction.DOC_MSG_BELOW_LOWER_LIMIT : RetError = "The file is smaller than the extraction lower limit"
                Case App.TextExtraction.DOC_MSG_ABOVE_UPPER_LIMIT : RetError = "The file is larger than the extraction upper limit"
                Case Else : RetError = "The document can't be read: " & CompletePath
            End Select
            Return skinPerc
        End If
        ' The folder name is scored as well, taken from the full path so that a relative path
        ' still has a folder, and the same inds string is used again for it.
        Return MediaSuspicion.GetSuspRating(DirectShowFilters.MediaKind.HT_MEDIA_TYPE_DOC, skinPerc, nameVal, contVal, App.TextExtraction.Test_Keywords(Path.GetDirectoryName(Path.GetFullPath(CompletePath)), inds))
    End Function

    ''' <summary>
    ''' Tests a document's properties for flagged words: GetSuspRating(document, 0, 0, their value, 0);
    ''' a negative code and RetError when the file can't be read.
    ''' </summary>
    Friend Function Test_MetaDoc32(ByVal CompletePath As String, ByRef RetError As String, ByRef ret_WD As Integer, ByRef ret_HT As Integer) As Integer
        Dim fileType As Byte
        ' The same guard as Test_SKinDoc32 is used, so a missing file or one that is not a
        ' document fails here with the same codes.
        Dim checked As Integer = CheckDocument(CompletePath, RetError, fileType)
        If checked < 0 Then Return checked
        Dim metaVal As Integer = 0, inds As String = ""
        Try
            ' Any other document extension leaves metaVal at 0, which still gives a rating rather
            ' than an error.
            Select Case App.MediaTypes.getExtFromType(fileType)
                Case "docx", "xlsx", "pptx"
                    ' The core properties of the Office XML package are read as text and scored
                    ' for flagged words.
                    metaVal = App.TextExtraction.Test_Keywords(OfficeXml.Read_Core_Properties(CompletePath), inds)
                Case "doc", "xls", "ppt"
                    Dim flType, cataType As Byte
                    Dim kind As Integer = OfficeFileScanner.Test_OLeNativeCompound(CompletePath, Path.GetTempPath(), False, False, False, flType, cataType, inds, metaVal)
                    ' An encrypted compound file is not treated as a failure, so it goes on to be
                    ' rated with whatever metaVal the scanner left.
                    If kind < 0 AndAlso kind <> OfficeFileScanner.ERR_ENCRYPTED Then RetError = "The document's properties can't be read: " & CompletePath : Return kind
            End Select
        Catch ex As Exception When TypeOf ex Is InvalidDataException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is Xml.XmlException
            RetError = "The document's properties can't be read: " & ex.Message
            Return App.TextExtraction.ERR_UNREADABLE
        End Try
        ' The skin, name and folder inputs are 0 here, so the rating depends only on the
        ' properties value.
        Return MediaSuspicion.GetSuspRating(DirectShowFilters.MediaKind.HT_MEDIA_TYPE_DOC, 0, 0, metaVal, 0)
    End Function

    ''' <summary>
    ''' 0 for an existing file of a document type, whose file type it gives; else a negative code,
    ''' and RetError says why.
    ''' </summary>
    Private Function CheckDocument(ByVal CompletePath As String, ByRef RetError As String, ByRef fileType As Byte) As Integer
        If Not File.Exists(CompletePath) Then
            RetError = "File not found: " & CompletePath
            Return HyperTest_1.ZVidSkinImgLm.ERR_FILE_NOT_FOUND
        End If
        ' fileType is written before the type test, so the caller gets it even when the file is
        ' not a document.
        fileType = App.MediaTypes.Get_Type_From_FileName(CompletePath)
        If App.MediaTypes.mediaTypeConst(fileType) = DirectShowFilters.MediaKind.HT_MEDIA_TYPE_DOC Then Return 0
        RetError = "Not a document: " & CompletePath
        Return ERR_NOT_A_DOCUMENT
    End Function
End Module
End Namespace
