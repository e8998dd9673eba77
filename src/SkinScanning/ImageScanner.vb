Namespace SkinScanning
Module ImageScanner
   
    ''' <summary>
    ''' Failure codes are negative and success is positive; -150 marks a decode failure separately
    ''' from the general -1.
    ''' </summary>
    Friend Const ErrorDecodeFailed As Integer = (0 - 150)
    Friend Const StatusFailed As Integer = (0 - 1)
    Friend Const StatusOk As Integer = 1
   
    ''' <summary>
    ''' Default upper limit for both image width and height; the lower limits default to 0.
    ''' </summary>
    Const MaxImageSize As Integer = 10000
   
    ''' <summary>
    ''' Width, height, type and metadata text come back ByRef; an omitted optional ByRef BM gets a
    ''' temporary, so that bitmap is lost.
    ''' </summary>
    Friend Function SkinScan_via_dotnet_GdiPlus(ByVal PathToImage As String, _
                                                ByRef RetWD As Integer, _
                                                ByRef RetHT As Integer, _
                                                ByRef RetTp As Byte, _
                                                ByVal get_meta As Boolean, _
                                                ByRef MetaText As String, _
                                                    Optional ByRef BM As System.Drawing.Bitmap = Nothing, _
                                                    Optional ByVal RunDiagMode As Integer = 0, _
                                                    Optional ByVal restrictIMG_WD_large As Integer = MaxImageSize, _
                                                    Optional ByVal restrictIMG_WD_small As Integer = 0, _
                                                    Optional ByVal restrictIMG_HT_large As Integer = MaxImageSize, _
                                                    Optional ByVal restrictIMG_HT_small As Integer = 0, _
                                                    Optional ByVal MetaOnly As Boolean = False) As Integer
        Return 0
    End Function

    Friend Sub ConstAreaScale(ByRef org_Ht As Integer, _
                                ByRef org_Wd As Integer, _
                                ByRef sc_Ht As Integer, _
                                ByRef sc_WD As Integer)

    End Sub

    ''' <summary>
    ''' Actual dimensions go in by value; only the scaled pair is written back.
    ''' </summary>
    Friend Sub Generic_scale(ByVal actWd As Integer, ByVal actHt As Integer, _
                            ByVal maxPixels As Integer, _
                            ByRef ScaledWD As Integer, _
                            ByRef ScaledHT As Integer)

    End Sub

End Module
End Namespace
