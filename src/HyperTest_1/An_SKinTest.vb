Imports HyperTest_1.ZVidSkinImgLm
Imports HyperTest_1.AnDocSkinImgLm

Namespace HyperTest_1
''' <summary>
''' These three GUIDs must stay identical to ClassId, InterfaceId and EventsId below. Registered COM
''' clients bind to these values, so changing either copy breaks them.
''' </summary>
<Global.Microsoft.VisualBasic.ComClass("287abb21-f2d0-4ebb-88c3-a5059664f219", "a9bcab94-977d-4632-adcf-e37504769199", "fdd53a2d-7a64-48a3-aed3-5404e2de7bfb")> Public Class An_SKinTest

#Region "COM GUIDs"
    Public Const ClassId As String = "287abb21-f2d0-4ebb-88c3-a5059664f219"
    Public Const InterfaceId As String = "a9bcab94-977d-4632-adcf-e37504769199"
    Public Const EventsId As String = "fdd53a2d-7a64-48a3-aed3-5404e2de7bfb"
#End Region

    ''' <summary>
    ''' COM clients can only create the class through a public constructor with no parameters, so
    ''' keep this one even if others are added.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Forwards to the video module, as Test_SkinVid32 does. Every argument is passed explicitly,
    ''' so the callee's own defaults never apply here, and ByRef outputs hold whatever the callee
    ''' leaves.
    ''' </summary>
    Public Function Test_SKin64(ByVal CompletePath As String, ByRef RetError As String, Optional ByRef ret_WD As Integer = 0, Optional ByRef ret_HT As Integer = 0, Optional ByVal start_fraction As Single = 0.1F, Optional ByVal target_frames As Integer = 1, Optional ByVal step_secs As Double = 2, Optional ByVal TempFolder As String = "", Optional ByRef ret_tmpName As String = "", Optional ByVal restrictVID_WD_smaller As Integer = 0, Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer
        Return HyperTest_1.ZVidSkinImgLm.VidSkinImgOb32.Test_SKinDoc32(CompletePath, RetError, ret_WD, ret_HT, start_fraction, target_frames, step_secs, TempFolder, ret_tmpName, restrictVID_WD_smaller, restrictVID_HT_smaller)
    End Function

    Public Function Test_SkinVid32(ByVal CompletePath As String, ByRef RetError As String, Optional ByRef ret_WD As Integer = 0, Optional ByRef ret_HT As Integer = 0, Optional ByVal start_fraction As Single = 0.1F, Optional ByVal target_frames As Integer = 1, Optional ByVal step_secs As Double = 2, Optional ByVal TempFolder As String = "", Optional ByRef ret_tmpName As String = "", Optional ByVal restrictVID_WD_smaller As Integer = 0, Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer
        Return HyperTest_1.ZVidSkinImgLm.VidSkinImgOb32.Test_SKinDoc32(CompletePath, RetError, ret_WD, ret_HT, start_fraction, target_frames, step_secs, TempFolder, ret_tmpName, restrictVID_WD_smaller, restrictVID_HT_smaller)
    End Function

    ''' <summary>
    ''' Same forwarding as the video entries, but to the document module.
    ''' </summary>
    Public Function Test_SkinDoc64(ByVal CompletePath As String, ByRef RetError As String, Optional ByRef ret_WD As Integer = 0, Optional ByRef ret_HT As Integer = 0, Optional ByVal start_fraction As Single = 0.1F, Optional ByVal target_frames As Integer = 1, Optional ByVal step_secs As Double = 2, Optional ByVal TempFolder As String = "", Optional ByRef ret_tmpName As String = "", Optional ByVal restrictVID_WD_smaller As Integer = 0, Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer
        Return HyperTest_1.AnDocSkinImgLm.AnDocSkinImgOb32.Test_SKinDoc32(CompletePath, RetError, ret_WD, ret_HT, start_fraction, target_frames, step_secs, TempFolder, ret_tmpName, restrictVID_WD_smaller, restrictVID_HT_smaller)
    End Function

    ''' <summary>
    ''' Returns True for any input, and the file is not opened.
    ''' </summary>
    Public Function ReadKeyWrdfile(ByVal FName As String, ByVal Char_OffSet As Integer, Optional ByVal append_from As Integer = 0, Optional ByVal preferred_word_group As Byte = 0) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns 0 and leaves every ByRef output as the caller passed it.
    ''' </summary>
    Public Function GetVideoProperties(ByVal UseMediaInfo As Boolean, ByVal filePath As String, ByRef ret_wd As Integer, ByRef ret_ht As Integer, ByRef ret_tp As Byte, ByRef Ret_metaText As String, ByRef SuspPropertyRating As Integer) As Integer
        Return 0
    End Function

    Public Function Unload_lib() As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Returns True and leaves errstr unchanged, whatever Unlock holds.
    ''' </summary>
    Public Function I_nitialiseLib(ByVal Unlock As String, ByRef errstr As String, Optional ByVal CustId As String = "", Optional ByVal AppPath As String = "") As Boolean
        Return True
    End Function

    Public Function Keywords_count() As Integer
        Return 0
    End Function

    Public Function AddKeyword(ByVal wrd As String, ByVal like_term As String, ByVal srch_pce_offset As Integer, ByVal val As Byte, ByVal whiteChar As Integer, ByVal keyLen As Integer, ByVal group_type As Byte, ByVal found As Integer, ByVal wrd_description As String) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Unlike the Test_Skin entries, this does not forward and returns 0 directly.
    ''' </summary>
    Public Function Test_MetaDoc32(ByVal CompletePath As String, ByRef RetError As String, Optional ByRef ret_WD As Integer = 0, Optional ByRef ret_HT As Integer = 0, Optional ByVal start_fraction As Single = 0.1F, Optional ByVal target_frames As Integer = 1, Optional ByVal step_secs As Double = 2, Optional ByVal TempFolder As String = "", Optional ByRef ret_tmpName As String = "", Optional ByVal restrictVID_WD_smaller As Integer = 0, Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer
        Return 0
    End Function


End Class
End Namespace
