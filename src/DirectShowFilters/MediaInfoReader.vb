Imports System.Runtime.InteropServices

Namespace DirectShowFilters
''' <summary>
''' A video's properties, read with the MediaInfo library (libmediainfo; the library's .config maps
''' MediaInfo.dll to libmediainfo.so.0 under Mono) or with the DirectShow graph.
''' </summary>
Friend Module MediaInfoReader
    ''' <summary>
    ''' MediaInfo stream kinds: 0 is the General stream, 1 the Video stream.
    ''' </summary>
    Private Const StreamGeneral As Integer = 0
    Private Const StreamVideo As Integer = 1
    ''' <summary>
    ''' InfoText asks for a field's value; InfoName, passed as the search kind, finds the field by
    ''' its name.
    ''' </summary>
    Private Const InfoText As Integer = 1
    Private Const InfoName As Integer = 0
    ''' <summary>
    ''' Read in this order; tags with an empty value are left out of the meta text.
    ''' </summary>
    Private ReadOnly GeneralTextTags As String() = {"Title", "Movie", "Album", "Performer", "Genre", "Comment", "Description", "Keywords"}

    Friend Const ERR_VIDEO_UNREADABLE As Integer = -4

    <DllImport("MediaInfo.dll")>
    Private Function MediaInfoA_New() As IntPtr
    End Function
    <DllImport("MediaInfo.dll", CharSet:=CharSet.Ansi)>
    Private Function MediaInfoA_Open(ByVal handle As IntPtr, ByVal fileName As String) As IntPtr
    End Function
    <DllImport("MediaInfo.dll", CharSet:=CharSet.Ansi)>
    Private Function MediaInfoA_Get(ByVal handle As IntPtr, ByVal streamKind As IntPtr, ByVal streamNumber As IntPtr, ByVal parameter As String, ByVal kindOfInfo As IntPtr, ByVal kindOfSearch As IntPtr) As IntPtr
    End Function
    <DllImport("MediaInfo.dll")>
    Private Sub MediaInfoA_Close(ByVal handle As IntPtr)
    End Sub
    <DllImport("MediaInfo.dll")>
    Private Sub MediaInfoA_Delete(ByVal handle As IntPtr)
    End Sub

    Private Function InfoGet(ByVal handle As IntPtr, ByVal streamKind As Integer, ByVal parameter As String) As String
        ' Stream number 0 is the first stream of the given kind. The native result is copied as an
        ' ANSI string.
        Return Marshal.PtrToStringAnsi(MediaInfoA_Get(handle, New IntPtr(streamKind), IntPtr.Zero, parameter, New IntPtr(InfoText), New IntPtr(InfoName)))
    End Function

    ''' <summary>
    ''' Width, height, file type and, with MediaInfo, the general text tags of a video;
    ''' SuspPropertyRating is the keyword value of the meta text and the file name. Returns 0, or a
    ''' negative code when the file can't be read.
    ''' </summary>
    Friend Function GetVideoProperties(ByVal UseMediaInfo As Boolean, ByVal filePath As String, ByRef ret_wd As Integer, ByRef ret_ht As Integer, ByRef ret_tp As Byte, ByRef Ret_metaText As String, ByRef SuspPropertyRating As Integer) As Integer
        If Not File.Exists(filePath) Then Return HyperTest_1.ZVidSkinImgLm.ERR_FILE_NOT_FOUND
        ' The type comes from the file name alone, before either reader runs.
        ret_tp = App.MediaTypes.Get_Type_From_FileName(filePath)
        If UseMediaInfo Then
            Dim handle As IntPtr
            Try
                ' P/Invoke loads the native library on the first call, so a missing MediaInfo
                ' shows up here. No handle exists yet, so the method returns without Delete.
                handle = MediaInfoA_New()
            Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
                Ret_metaText = "The MediaInfo library can't be loaded"
                Return ERR_VIDEO_UNREADABLE
            End Try
            Try
                ' A Return inside Try still runs the Finally block, so the handle is deleted even
                ' when Close is skipped.
                If MediaInfoA_Open(handle, filePath) = IntPtr.Zero Then Return ERR_VIDEO_UNREADABLE
                ' TryParse sets the output to 0 when the field is empty or not a number.
                Integer.TryParse(InfoGet(handle, StreamVideo, "Width"), ret_wd)
                Integer.TryParse(InfoGet(handle, StreamVideo, "Height"), ret_ht)
                ' A file with a title and a genre gives "Title: X", a line feed, then "Genre: Y".
                Ret_metaText = String.Join(vbLf, GeneralTextTags.Select(Function(tag) New With {tag, .value = InfoGet(handle, StreamGeneral, tag)}).Where(Function(t) Not String.IsNullOrEmpty(t.value)).Select(Function(t) t.tag & ": " & t.value))
                MediaInfoA_Close(handle)
            Finally
                MediaInfoA_Delete(handle)
            End Try
        Else
            Dim err As String = ""
            ' The DirectShow path reads only the size; the meta text holds the error text only on
            ' failure.
            If VidSkin_SampleGrabber(filePath, err, HyperTest_1.ComInterface.Frame_Mode.GET_SIZE_ONLY, ret_wd, ret_ht) < 0 Then
                Ret_metaText = err
                Return ERR_VIDEO_UNREADABLE
            End If
            Ret_metaText = ""
        End If
        Dim inds As String = ""
        ' Both tests share one inds string. On the DirectShow path the meta text is empty and
        ' scores 0, so only the file name counts. Each call also adds to the keywords' Found
        ' counters.
        SuspPropertyRating = App.TextExtraction.Test_Keywords(Ret_metaText, inds) + App.TextExtraction.Test_Keywords(Path.GetFileName(filePath), inds)
        Return 0
    End Function
End Module
End Namespace
