' Exposes a COM-visible object whose functions each pass their arguments, in whole or in part, to
' shared routines in other modules and return the result unchanged. The callees are the video and
' document image tests, keyword-list and library setup in App.TextExtraction, and video property
' reading in DirectShowFilters.MediaInfoReader. The class keeps no state of its own, so any state
' shared between calls lives in the modules it calls. Results other than the return value come
' back through ByRef parameters.
Imports HyperTest_1.ZVidSkinImgLm
Imports HyperTest_1.AnDocSkinImgLm

Namespace HyperTest_1
''' <summary>
''' The three GUIDs given to ComClass are, in order, the class, interface and events identifiers,
''' and they must stay identical to the constants below; COM clients bound to the old values would
''' no longer find the class if they changed.
''' </summary>
<Global.Microsoft.VisualBasic.ComClass("287abb21-f2d0-4ebb-88c3-a5059664f219", "a9bcab94-977d-4632-adcf-e37504769199", "fdd53a2d-7a64-48a3-aed3-5404e2de7bfb")> Public Class An_SKinTest

#Region "COM GUIDs"
    Public Const ClassId As String = "287abb21-f2d0-4ebb-88c3-a5059664f219"
    Public Const InterfaceId As String = "a9bcab94-977d-4632-adcf-e37504769199"
    Public Const EventsId As String = "fdd53a2d-7a64-48a3-aed3-5404e2de7bfb"
#End Region

    ''' <summary>
    ''' COM clients can only create a ComClass through a public constructor with no parameters, so
    ''' this one must stay parameterless.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' RetError, ret_WD, ret_HT and ret_tmpName are ByRef, so the callee's writes reach the caller;
    ''' a caller that omits one of the optional ByRef arguments gets nothing back for it. By default
    ''' the start fraction is 0.1, there is one target frame and the step is 2 seconds.
    ''' </summary>
    Public Function Test_SKin64(ByVal CompletePath As String, ByRef RetError As String, Optional ByRef ret_WD As Integer = 0, Optional ByRef ret_HT As Integer = 0, Optional ByVal start_fraction As Single = 0.1F, Optional ByVal target_frames As Integer = 1, Optional ByVal step_secs As Double = 2, Optional ByVal TempFolder As String = "", Optional ByRef ret_tmpName As String = "", Optional ByVal restrictVID_WD_smaller As Integer = 0, Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer
        Return HyperTest_1.ZVidSkinImgLm.VidSkinImgOb32.Test_SKinDoc32(CompletePath, RetError, ret_WD, ret_HT, start_fraction, target_frames, step_secs, TempFolder, ret_tmpName, restrictVID_WD_smaller, restrictVID_HT_smaller)
    End Function

    ''' <summary>
    ''' This goes to the same target with the same argument list as Test_SKin64, so both names give
    ''' the same result for the same input.
    ''' </summary>
    Public Function Test_SkinVid32(ByVal CompletePath As String, ByRef RetError As String, Optional ByRef ret_WD As Integer = 0, Optional ByRef ret_HT As Integer = 0, Optional ByVal start_fraction As Single = 0.1F, Optional ByVal target_frames As Integer = 1, Optional ByVal step_secs As Double = 2, Optional ByVal TempFolder As String = "", Optional ByRef ret_tmpName As String = "", Optional ByVal restrictVID_WD_smaller As Integer = 0, Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer
        Return HyperTest_1.ZVidSkinImgLm.VidSkinImgOb32.Test_SKinDoc32(CompletePath, RetError, ret_WD, ret_HT, start_fraction, target_frames, step_secs, TempFolder, ret_tmpName, restrictVID_WD_smaller, restrictVID_HT_smaller)
    End Function

    ''' <summary>
    ''' It has the same signature as the video tests but goes to AnDocSkinImgOb32, so callers pick
    ''' the module by picking the method.
    ''' </summary>
    Public Function Test_SkinDoc64(ByVal CompletePath As String, ByRef RetError As String, Optional ByRef ret_WD As Integer = 0, Optional ByRef ret_HT As Integer = 0, Optional ByVal start_fraction As Single = 0.1F, Optional ByVal target_frames As Integer = 1, Optional ByVal step_secs As Double = 2, Optional ByVal TempFolder As String = "", Optional ByRef ret_tmpName As String = "", Optional ByVal restrictVID_WD_smaller As Integer = 0, Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer
        Return HyperTest_1.AnDocSkinImgLm.AnDocSkinImgOb32.Test_SKinDoc32(CompletePath, RetError, ret_WD, ret_HT, start_fraction, target_frames, step_secs, TempFolder, ret_tmpName, restrictVID_WD_smaller, restrictVID_HT_smaller)
    End Function

    ''' <summary>
    ''' Loads the keyword file into the library's keyword list; False when it can't be read.
    ''' </summary>
    Public Function ReadKeyWrdfile(ByVal FName As String, ByVal Char_OffSet As Integer, Optional ByVal append_from As Integer = 0, Optional ByVal preferred_word_group As Byte = 0) As Boolean
        Return App.TextExtraction.ReadKeyWrdfile(FName, Char_OffSet, append_from, preferred_word_group)
    End Function

    ''' <summary>
    ''' Reads the video's size, type and meta text; 0, or a negative code when the file can't be read.
    ''' </summary>
    Public Function GetVideoProperties(ByVal UseMediaInfo As Boolean, ByVal filePath As String, ByRef ret_wd As Integer, ByRef ret_ht As Integer, ByRef ret_tp As Byte, ByRef Ret_metaText As String, ByRef SuspPropertyRating As Integer) As Integer
        Return DirectShowFilters.MediaInfoReader.GetVideoProperties(UseMediaInfo, filePath, ret_wd, ret_ht, ret_tp, Ret_metaText, SuspPropertyRating)
    End Function

    Public Function Unload_lib() As Integer
        Return App.TextExtraction.Unload_lib()
    End Function

    ''' <summary>
    ''' Sets up the library; errstr is left unchanged, and no unlock code is checked.
    ''' </summary>
    Public Function I_nitialiseLib(ByVal Unlock As String, ByRef errstr As String, Optional ByVal CustId As String = "", Optional ByVal AppPath As String = "") As Boolean
        ' CustId is not passed on either; AppPath is the only argument that reaches
        ' App.TextExtraction.
        Return App.TextExtraction.I_nitialiseLib(AppPath)
    End Function

    ''' <summary>
    ''' The count comes from App.TextExtraction, the same module that ReadKeyWrdfile and AddKeyword
    ''' call into.
    ''' </summary>
    Public Function Keywords_count() As Integer
        Return App.TextExtraction.Keywords_count()
    End Function

    Public Function AddKeyword(ByVal wrd As String, ByVal like_term As String, ByVal srch_pce_offset As Integer, ByVal val As Byte, ByVal whiteChar As Integer, ByVal keyLen As Integer, ByVal group_type As Byte, ByVal found As Integer, ByVal wrd_description As String) As Integer
        ' All nine keyword fields are passed by position, so their order here must match the
        ' parameter order of App.TextExtraction.AddKeyword.
        Return App.TextExtraction.AddKeyword(wrd, like_term, srch_pce_offset, val, whiteChar, keyLen, group_type, found, wrd_description)
    End Function

    ''' <summary>
    ''' Forwards to the document module's metadata test.
    ''' </summary>
    Public Function Test_MetaDoc32(ByVal CompletePath As String, ByRef RetError As String, Optional ByRef ret_WD As Integer = 0, Optional ByRef ret_HT As Integer = 0, Optional ByVal start_fraction As Single = 0.1F, Optional ByVal target_frames As Integer = 1, Optional ByVal step_secs As Double = 2, Optional ByVal TempFolder As String = "", Optional ByRef ret_tmpName As String = "", Optional ByVal restrictVID_WD_smaller As Integer = 0, Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer
        ' Only the path, the error and the size references are forwarded. start_fraction through
        ' restrictVID_HT_smaller are accepted to keep the shared signature but have no effect, and
        ' ret_tmpName is never written here.
        Return HyperTest_1.AnDocSkinImgLm.AnDocSkinImgOb32.Test_MetaDoc32(CompletePath, RetError, ret_WD, ret_HT)
    End Function


End Class
End Namespace
