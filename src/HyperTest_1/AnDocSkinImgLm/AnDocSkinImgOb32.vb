Namespace HyperTest_1.AnDocSkinImgLm
Public Module AnDocSkinImgOb32
    ''' <summary>
    ''' Returns 0 and assigns no ByRef output, so RetError, the sizes and ret_tmpName keep the
    ''' caller's values.
    ''' </summary>
    Public Function Test_SKinDoc32(ByVal CompletePath As String, ByRef RetError As String, Optional ByRef ret_WD As Integer = 0, Optional ByRef ret_HT As Integer = 0, Optional ByVal start_fraction As Single = 0.1F, Optional ByVal target_frames As Integer = 1, Optional ByVal step_secs As Double = 2, Optional ByVal TempFolder As String = "", Optional ByRef ret_tmpName As String = "", Optional ByVal restrictVID_WD_smaller As Integer = 0, Optional ByVal restrictVID_HT_smaller As Integer = 0) As Integer
        Return 0
    End Function
End Module
End Namespace
