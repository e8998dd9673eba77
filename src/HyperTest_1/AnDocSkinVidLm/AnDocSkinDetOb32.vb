' Passes a document skin test straight on to AnDocSkinImgOb32.Test_SKinDoc32, handing over every
' argument in the same order.
Namespace HyperTest_1.AnDocSkinVidLm
Public Module AnDocSkinDetOb32

    Public Function Test_SKinDoc32(CompletePath As String, _
                             ByRef RetError As String, _
                             Optional ByRef ret_WD As Integer = 0, _
                             Optional ByRef ret_HT As Integer = 0, _
                             Optional ByVal start_fraction As Single = 0.1, _
                             Optional ByVal target_frames As Integer = 1, _
                               Optional ByVal step_secs As Double = 2, _
                                Optional ByVal TempFolder As String = "", _
                                Optional ByRef ret_tmpName As String = "", _
                                                   Optional ByVal restrictVID_WD_smaller As Integer = 0, _
                                                              Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer
        ' The ByRef outputs (error text, width, height, temp name) are passed through, so the
        ' caller sees the values the callee sets, and the callee's integer result is returned
        ' unchanged.
        Return HyperTest_1.AnDocSkinImgLm.AnDocSkinImgOb32.Test_SKinDoc32(CompletePath, RetError, ret_WD, ret_HT, start_fraction, target_frames, step_secs, TempFolder, ret_tmpName, restrictVID_WD_smaller, restrictVID_HT_smaller)
    End Function

End Module
End Namespace
