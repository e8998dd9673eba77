Namespace HyperTest_1


''' <summary>
''' ComClass exposes every public member below to COM under the three IDs declared in this class.
''' </summary>
<ComClass(bn_SkinVid.ClassId, bn_SkinVid.InterfaceId, bn_SkinVid.EventsId)> _
Public Class bn_SkinVid

    ''' <summary>
    ''' These GUIDs are the COM identity of the class, its interface and its events interface.
    ''' Changing any of them breaks clients registered against the old values.
    ''' </summary>
    Public Const ClassId As String = "e0050453-c381-4fa6-b72f-b7c3ef4e9aef"
    ''' <summary>
    ''' The ComClass attribute on the class reads this constant and EventsId by name, so the
    ''' constant names must stay as they are. Only the string values are the registered identity.
    ''' </summary>
    Public Const InterfaceId As String = "5a27c1a8-2868-42b9-acf2-61e5bde93c1d"
    Public Const EventsId As String = "b046cc15-ac7a-4ab9-b57e-c667ec583c29"


    ''' <summary>
    ''' COM creation needs a public constructor without parameters, so keep this one even though it
    ''' adds nothing.
    ''' </summary>
    Public Sub New()
        ' Neither class has instance fields, only shared constants. So nothing is set up here, and
        ' every instance forwards to the same targets with the same behaviour.
        MyBase.New()
    End Sub


    ''' <summary>
    ''' Calls what An_SKinTest.Test_SKin64 calls. Optional defaults are compiled into each calling
    ''' site, so editing them only affects callers that are rebuilt.
    ''' </summary>
    Public Function Test_SKin64(ByVal CompletePath As String, ByRef RetError As String, Optional ByRef ret_WD As Integer = 0, Optional ByRef ret_HT As Integer = 0, Optional ByVal start_fraction As Single = 0.1, Optional ByVal target_frames As Integer = 1, Optional ByVal step_secs As Double = 2, Optional ByVal TempFolder As String = "", Optional ByRef ret_tmpName As String = "", Optional ByVal restrictVID_WD_smaller As Integer = 0, Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer

        ' All eleven arguments go on in their declared order. RetError, ret_WD, ret_HT and
        ' ret_tmpName are ByRef here and are passed straight through, so whatever the callee
        ' writes to them reaches the COM caller. The Integer result is returned unchanged.
        Return HyperTest_1.ZVidSkinImgLm.VidSkinImgOb32.Test_SKinDoc32(CompletePath, RetError, ret_WD, ret_HT, start_fraction, target_frames, step_secs, TempFolder, ret_tmpName, restrictVID_WD_smaller, restrictVID_HT_smaller)
    End Function


    ''' <summary>
    ''' Calls what An_SKinTest.Test_SkinVid32 calls, as Test_SKin64 does.
    ''' </summary>
    Public Function Test_SkinVid32(ByVal CompletePath As String, ByRef RetError As String, Optional ByRef ret_WD As Integer = 0, Optional ByRef ret_HT As Integer = 0, Optional ByVal start_fraction As Single = 0.1, Optional ByVal target_frames As Integer = 1, Optional ByVal step_secs As Double = 2, Optional ByVal TempFolder As String = "", Optional ByRef ret_tmpName As String = "", Optional ByVal restrictVID_WD_smaller As Integer = 0, Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer

        ' This call is identical to the one in Test_SKin64, so the two methods give the same
        ' result and outputs for the same arguments. An edit to one target or argument list should
        ' be made to both to keep them equal.
        Return HyperTest_1.ZVidSkinImgLm.VidSkinImgOb32.Test_SKinDoc32(CompletePath, RetError, ret_WD, ret_HT, start_fraction, target_frames, step_secs, TempFolder, ret_tmpName, restrictVID_WD_smaller, restrictVID_HT_smaller)
    End Function


    ''' <summary>
    ''' This method has the same signature and defaults as the two methods above. The difference is
    ''' that it forwards to AnDocSkinImgOb32 in the AnDocSkinImgLm namespace rather than to
    ''' VidSkinImgOb32.
    ''' </summary>
    Public Function Test_SkinDoc64(ByVal CompletePath As String, ByRef RetError As String, Optional ByRef ret_WD As Integer = 0, Optional ByRef ret_HT As Integer = 0, Optional ByVal start_fraction As Single = 0.1, Optional ByVal target_frames As Integer = 1, Optional ByVal step_secs As Double = 2, Optional ByVal TempFolder As String = "", Optional ByRef ret_tmpName As String = "", Optional ByVal restrictVID_WD_smaller As Integer = 0, Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer

        ' Every parameter, including the four ByRef outputs, is handed over in order. A reordering
        ' of the callee's parameters would silently misroute same-typed arguments such as ret_WD
        ' and ret_HT.
        Return HyperTest_1.AnDocSkinImgLm.AnDocSkinImgOb32.Test_SKinDoc32(CompletePath, RetError, ret_WD, ret_HT, start_fraction, target_frames, step_secs, TempFolder, ret_tmpName, restrictVID_WD_smaller, restrictVID_HT_smaller)
    End Function


    ''' <summary>
    ''' Loads the keyword file, as An_SKinTest.ReadKeyWrdfile does.
    ''' </summary>
    Public Function ReadKeyWrdfile(ByVal FName As String, ByVal Char_OffSet As Integer, Optional ByVal append_from As Integer = 0, Optional ByVal preferred_word_group As Byte = 0) As Boolean

        ' When the caller omits append_from or preferred_word_group, the defaults of zero are what
        ' the library receives. The Boolean result is passed back as returned.
        Return App.TextExtraction.ReadKeyWrdfile(FName, Char_OffSet, append_from, preferred_word_group)
    End Function

    ''' <summary>
    ''' This class's name for An_SKinTest.GetVideoProperties.
    ''' </summary>
    Public Function ReadVideoProperties(ByVal UseMediaInfo As Boolean, ByVal filePath As String, ByRef ret_wd As Integer, ByRef ret_ht As Integer, ByRef ret_tp As Byte, ByRef Ret_metaText As String, ByRef SuspPropertyRating As Integer) As Integer
        ' The five ByRef outputs (width, height, type byte, metadata text and rating) are filled
        ' only by GetVideoProperties. This method adds no defaults or checks of its own.
        ' UseMediaInfo is passed on unchanged to choose the callee's behaviour.
        Return DirectShowFilters.MediaInfoReader.GetVideoProperties(UseMediaInfo, filePath, ret_wd, ret_ht, ret_tp, Ret_metaText, SuspPropertyRating)
    End Function

    ''' <summary>
    ''' This method has no summary. It releases whatever the library holds through
    ''' App.TextExtraction.
    ''' </summary>
    Public Function Unload_lib() As Integer
        ' The Integer status comes straight from TextExtraction.Unload_lib. Because both classes
        ' call the same member, unloading through one affects keyword calls made through the
        ' other.
        Return App.TextExtraction.Unload_lib()
    End Function

    ''' <summary>
    ''' Sets up the library, as An_SKinTest.I_nitialiseLib does; errstr is left as passed.
    ''' </summary>
    Public Function I_nitialiseLib(ByVal Unlock As String, ByRef errstr As String, Optional ByVal CustId As String = "", Optional ByVal AppPath As String = "") As Boolean
        ' TextExtraction.I_nitialiseLib receives AppPath alone. The Boolean it returns is this
        ' method's result.
        Return App.TextExtraction.I_nitialiseLib(AppPath)
    End Function

    ''' <summary>
    ''' The number of keywords in the library's list.
    ''' </summary>
    Public Function Keywords_count() As Integer
        ' Neither class stores keywords itself. The count therefore reflects every ReadKeyWrdfile
        ' and AddKeyword call that reached App.TextExtraction, whichever class made it.
        Return App.TextExtraction.Keywords_count()
    End Function

    ''' <summary>
    ''' Adds a keyword to the library's list and returns the new count.
    ''' </summary>
    Public Function AddKeyword(ByVal wrd As String, ByVal like_term As String, ByVal srch_pce_offset As Integer, ByVal val As Byte, ByVal whiteChar As Integer, ByVal keyLen As Integer, ByVal group_type As Byte, ByVal found As Integer, ByVal wrd_description As String) As Integer
        ' All nine values are forwarded positionally with no validation here. Range checks for the
        ' Byte and Integer fields, if any, happen in TextExtraction.AddKeyword.
        Return App.TextExtraction.AddKeyword(wrd, like_term, srch_pce_offset, val, whiteChar, keyLen, group_type, found, wrd_description)
    End Function

    ''' <summary>
    ''' The signature copies the Test_Skin methods so COM callers can use one argument list for all
    ''' of them.
    ''' </summary>
    Public Function Test_MetaDoc32(ByVal CompletePath As String, ByRef RetError As String, Optional ByRef ret_WD As Integer = 0, Optional ByRef ret_HT As Integer = 0, Optional ByVal start_fraction As Single = 0.1, Optional ByVal target_frames As Integer = 1, Optional ByVal step_secs As Double = 2, Optional ByVal TempFolder As String = "", Optional ByRef ret_tmpName As String = "", Optional ByVal restrictVID_WD_smaller As Integer = 0, Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer

        ' Only CompletePath, RetError, ret_WD and ret_HT are forwarded. The result and the three
        ' outputs depend on those four values alone, whatever is passed for the other seven
        ' parameters.
        Return HyperTest_1.AnDocSkinImgLm.AnDocSkinImgOb32.Test_MetaDoc32(CompletePath, RetError, ret_WD, ret_HT)
    End Function
End Class


''' <summary>
''' Same members as bn_SkinVid, calling what An_SKinTest calls, but registered under its own COM IDs.
''' </summary>
<ComClass(Sn_SkinDoc.ClassId, Sn_SkinDoc.InterfaceId, Sn_SkinDoc.EventsId)> _
Public Class Sn_SkinDoc

    ''' <summary>
    ''' These must stay distinct from the bn_SkinVid IDs, or two classes would claim the same
    ''' registration.
    ''' </summary>
    Public Const ClassId As String = "8b68c3b4-31ef-4125-9370-bd1371f3cbdc"
    ''' <summary>
    ''' Sn_SkinDoc uses these as its interface ID.
    ''' </summary>
    Public Const InterfaceId As String = "8f7569ce-322a-4366-854b-ba22b022d1d3"
    ''' <summary>
    ''' The events ID completes the three identifiers the ComClass attribute on Sn_SkinDoc reads.
    ''' </summary>
    Public Const EventsId As String = "318fc5f1-adc1-4050-9060-16a3bcf2cb63"


    ''' <summary>
    ''' Needed for COM creation, as in bn_SkinVid.
    ''' </summary>
    Public Sub New()
        ' As in bn_SkinVid, there are no fields to initialise, so construction only runs Object's
        ' constructor.
        MyBase.New()
    End Sub


    ''' <summary>
    ''' Sn_SkinDoc's Test_SKin64 uses the same signature and the same target as bn_SkinVid's
    ''' version.
    ''' </summary>
    Public Function Test_SKin64(ByVal CompletePath As String, ByRef RetError As String, Optional ByRef ret_WD As Integer = 0, Optional ByRef ret_HT As Integer = 0, Optional ByVal start_fraction As Single = 0.1, Optional ByVal target_frames As Integer = 1, Optional ByVal step_secs As Double = 2, Optional ByVal TempFolder As String = "", Optional ByRef ret_tmpName As String = "", Optional ByVal restrictVID_WD_smaller As Integer = 0, Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer

        ' All arguments go to ZVidSkinImgLm.VidSkinImgOb32.Test_SKinDoc32 exactly as in
        ' bn_SkinVid. Both classes therefore return the same result for the same file.
        Return HyperTest_1.ZVidSkinImgLm.VidSkinImgOb32.Test_SKinDoc32(CompletePath, RetError, ret_WD, ret_HT, start_fraction, target_frames, step_secs, TempFolder, ret_tmpName, restrictVID_WD_smaller, restrictVID_HT_smaller)
    End Function

    ''' <summary>
    ''' This method matches Test_SKin64 above, argument for argument.
    ''' </summary>
    Public Function Test_SkinVid32(ByVal CompletePath As String, ByRef RetError As String, Optional ByRef ret_WD As Integer = 0, Optional ByRef ret_HT As Integer = 0, Optional ByVal start_fraction As Single = 0.1, Optional ByVal target_frames As Integer = 1, Optional ByVal step_secs As Double = 2, Optional ByVal TempFolder As String = "", Optional ByRef ret_tmpName As String = "", Optional ByVal restrictVID_WD_smaller As Integer = 0, Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer

        Return HyperTest_1.ZVidSkinImgLm.VidSkinImgOb32.Test_SKinDoc32(CompletePath, RetError, ret_WD, ret_HT, start_fraction, target_frames, step_secs, TempFolder, ret_tmpName, restrictVID_WD_smaller, restrictVID_HT_smaller)
    End Function

    ''' <summary>
    ''' As in bn_SkinVid, this Doc variant goes to AnDocSkinImgOb32 rather than the video class.
    ''' </summary>
    Public Function Test_SkinDoc64(ByVal CompletePath As String, ByRef RetError As String, Optional ByRef ret_WD As Integer = 0, Optional ByRef ret_HT As Integer = 0, Optional ByVal start_fraction As Single = 0.1, Optional ByVal target_frames As Integer = 1, Optional ByVal step_secs As Double = 2, Optional ByVal TempFolder As String = "", Optional ByRef ret_tmpName As String = "", Optional ByVal restrictVID_WD_smaller As Integer = 0, Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer

        ' All eleven arguments are forwarded in order. The ByRef outputs and the Integer result
        ' come from the callee.
        Return HyperTest_1.AnDocSkinImgLm.AnDocSkinImgOb32.Test_SKinDoc32(CompletePath, RetError, ret_WD, ret_HT, start_fraction, target_frames, step_secs, TempFolder, ret_tmpName, restrictVID_WD_smaller, restrictVID_HT_smaller)
    End Function


    ''' <summary>
    ''' Same keyword-file loader as in bn_SkinVid.
    ''' </summary>
    Public Function ReadKeyWrdfile(ByVal FName As String, ByVal Char_OffSet As Integer, Optional ByVal append_from As Integer = 0, Optional ByVal preferred_word_group As Byte = 0) As Boolean

        ' This call shares the keyword list that bn_SkinVid's calls reach through
        ' App.TextExtraction.
        Return App.TextExtraction.ReadKeyWrdfile(FName, Char_OffSet, append_from, preferred_word_group)
    End Function

    ''' <summary>
    ''' Same property reader as bn_SkinVid's ReadVideoProperties.
    ''' </summary>
    Public Function ReadVideoProperties(ByVal UseMediaInfo As Boolean, ByVal filePath As String, ByRef ret_wd As Integer, ByRef ret_ht As Integer, ByRef ret_tp As Byte, ByRef Ret_metaText As String, ByRef SuspPropertyRating As Integer) As Integer
        ' The outputs and the Integer result come only from MediaInfoReader.GetVideoProperties.
        Return DirectShowFilters.MediaInfoReader.GetVideoProperties(UseMediaInfo, filePath, ret_wd, ret_ht, ret_tp, Ret_metaText, SuspPropertyRating)
    End Function

    ''' <summary>
    ''' Same unload call as in bn_SkinVid.
    ''' </summary>
    Public Function Unload_lib() As Integer
        ' Because the target is shared, unloading here also affects later keyword calls made
        ' through bn_SkinVid.
        Return App.TextExtraction.Unload_lib()
    End Function

    ''' <summary>
    ''' Same signature as bn_SkinVid's I_nitialiseLib, and errstr is likewise left as passed.
    ''' </summary>
    Public Function I_nitialiseLib(ByVal Unlock As String, ByRef errstr As String, Optional ByVal CustId As String = "", Optional ByVal AppPath As String = "") As Boolean
        ' AppPath is the only argument the library call receives.
        Return App.TextExtraction.I_nitialiseLib(AppPath)
    End Function

    ''' <summary>
    ''' Same count as bn_SkinVid.Keywords_count.
    ''' </summary>
    Public Function Keywords_count() As Integer
        ' The count comes from the same App.TextExtraction member, so both classes report the same
        ' number.
        Return App.TextExtraction.Keywords_count()
    End Function

    ''' <summary>
    ''' Same keyword adder as in bn_SkinVid.
    ''' </summary>
    Public Function AddKeyword(ByVal wrd As String, ByVal like_term As String, ByVal srch_pce_offset As Integer, ByVal val As Byte, ByVal whiteChar As Integer, ByVal keyLen As Integer, ByVal group_type As Byte, ByVal found As Integer, ByVal wrd_description As String) As Integer
        ' The nine values are passed through positionally, and the library's returned count is
        ' returned unchanged.
        Return App.TextExtraction.AddKeyword(wrd, like_term, srch_pce_offset, val, whiteChar, keyLen, group_type, found, wrd_description)
    End Function

    ''' <summary>
    ''' Same wide signature as the Test_Skin methods.
    ''' </summary>
    Public Function Test_MetaDoc32(ByVal CompletePath As String, ByRef RetError As String, Optional ByRef ret_WD As Integer = 0, Optional ByRef ret_HT As Integer = 0, Optional ByVal start_fraction As Single = 0.1, Optional ByVal target_frames As Integer = 1, Optional ByVal step_secs As Double = 2, Optional ByVal TempFolder As String = "", Optional ByRef ret_tmpName As String = "", Optional ByVal restrictVID_WD_smaller As Integer = 0, Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer

        ' As in bn_SkinVid, only the first four arguments reach AnDocSkinImgOb32.Test_MetaDoc32,
        ' and the result is what that method returns.
        Return HyperTest_1.AnDocSkinImgLm.AnDocSkinImgOb32.Test_MetaDoc32(CompletePath, RetError, ret_WD, ret_HT)
    End Function
End Class

End Namespace
