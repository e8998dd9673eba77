Namespace HyperTest_1.ZVidSkinImgLm
Public Module VidSkinImgOb32
    ''' <summary>
    ''' Also returned by the document module when a file is missing.
    ''' </summary>
    Friend Const ERR_FILE_NOT_FOUND As Integer = -2
    Friend Const ERR_NOT_IMAGE_OR_VIDEO As Integer = -3

    ''' <summary>
    ''' Test_SKin64 and Test_SkinVid32 both end here: the skin scan of an image or a video, then its
    ''' rating. On failure a negative code, and RetError says why.
    ''' </summary>
    Public Function Test_SKinDoc32(ByVal CompletePath As String, ByRef RetError As String, Optional ByRef ret_WD As Integer = 0, Optional ByRef ret_HT As Integer = 0, Optional ByVal start_fraction As Single = 0.1F, Optional ByVal target_frames As Integer = 1, Optional ByVal step_secs As Double = 2, Optional ByVal TempFolder As String = "", Optional ByRef ret_tmpName As String = "", Optional ByVal restrictVID_WD_smaller As Integer = 0, Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer
        If Not File.Exists(CompletePath) Then
            RetError = "File not found: " & CompletePath
            Return ERR_FILE_NOT_FOUND
        End If
        ' The media kind comes only from the file name, so a file with the wrong name is routed
        ' down the wrong branch or turned away.
        Dim kind As DirectShowFilters.MediaKind = CType(App.MediaTypes.mediaTypeConst(App.MediaTypes.Get_Type_From_FileName(CompletePath)), DirectShowFilters.MediaKind)
        Dim skinPerc As Integer
        Select Case kind
            Case DirectShowFilters.MediaKind.HT_MEDIA_TYPE_IMG
                Dim tp As Byte, meta As String = ""
                ' The caller's video size limits also act as the image limits, and the type and
                ' metadata this call returns are thrown away.
                skinPerc = SkinScanning.SkinScan_via_dotnet_GdiPlus(CompletePath, ret_WD, ret_HT, tp, False, meta, restrictIMG_WD_small:=restrictVID_WD_smaller, restrictIMG_HT_small:=restrictVID_HT_smaller)
                If skinPerc = SkinScanning.ErrorDecodeFailed Then RetError = "The image does not decode: " & CompletePath
                ' ret_WD and ret_HT were filled in by the scan, so the message shows the size that
                ' was measured.
                If skinPerc = SkinScanning.StatusFailed Then RetError = "The image is too small or too large: " & ret_WD & "x" & ret_HT
            Case DirectShowFilters.MediaKind.HT_MEDIA_TYPE_VID
                ' RetError is handed to the grabber, which writes its own message; only this
                ' branch fills in ret_tmpName and uses the frame-sampling arguments.
                skinPerc = DirectShowFilters.VidSkin_SampleGrabber(CompletePath, RetError, HyperTest_1.ComInterface.Frame_Mode.DO_SKINTEST, ret_WD, ret_HT, start_fraction, target_frames, step_secs, TempFolder, ret_tmpName, restrictVID_WD_smaller, restrictVID_HT_smaller)
            Case Else
                RetError = "Not an image or video: " & CompletePath
                Return ERR_NOT_IMAGE_OR_VIDEO
        End Select
        ' Any negative scan result is returned unchanged, with whatever RetError the branch set.
        If skinPerc < 0 Then Return skinPerc
        Dim inds As String = ""
        ' The content value is always 0 for images and videos; the file name and the full-path
        ' folder are scored with the same inds string.
        Return MediaSuspicion.GetSuspRating(kind, skinPerc, App.TextExtraction.Test_Keywords(Path.GetFileName(CompletePath), inds), 0, App.TextExtraction.Test_Keywords(Path.GetDirectoryName(Path.GetFullPath(CompletePath)), inds))
    End Function
End Module
End Namespace
