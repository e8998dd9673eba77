' Scores an image by the share of skin-coloured pixels in it. SkinScan_via_dotnet_GdiPlus decodes
' the image or takes a caller's bitmap, checks its size limits and shrinks it through
' ConstAreaScale and Generic_scale. It then counts the pixels IsSkin accepts. ReadMetaText
' supplies optional ASCII metadata.
Namespace SkinScanning
Module ImageScanner
   
    Friend Const ErrorDecodeFailed As Integer = -150
    Friend Const StatusFailed As Integer = -1
    Friend Const StatusOk As Integer = 1
   
    Const MaxImageSize As Integer = 10000
   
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
        ' A bitmap is loaded only when the caller gives none, and only a loaded one is disposed at
        ' the end.
        Dim loaded As Boolean = BM Is Nothing
        Try
            If loaded Then
                ' Reading all bytes first means the image decodes from memory instead of holding
                ' the file open.
                Using img As System.Drawing.Image = System.Drawing.Image.FromStream(New MemoryStream(File.ReadAllBytes(PathToImage)))
                    BM = New System.Drawing.Bitmap(img)
                    If get_meta Then MetaText = ReadMetaText(img)
                End Using
            ElseIf get_meta Then
                MetaText = ReadMetaText(BM)
            End If
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is OutOfMemoryException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is Runtime.InteropServices.ExternalException
            Return ErrorDecodeFailed
        End Try
        Try
            RetWD = BM.Width
            RetHT = BM.Height
            RetTp = App.MediaTypes.Get_Type_From_FileName(PathToImage)
            ' Size limits are checked on the unscaled dimensions, and failing them returns
            ' StatusFailed before any scan.
            If RetWD > restrictIMG_WD_large OrElse RetWD < restrictIMG_WD_small OrElse RetHT > restrictIMG_HT_large OrElse RetHT < restrictIMG_HT_small Then Return StatusFailed
            If MetaOnly Then Return StatusOk

            Dim scHt, scWd As Integer
            ConstAreaScale(RetHT, RetWD, scHt, scWd)
            Dim skinCount As Integer = 0
            Using scaled As New System.Drawing.Bitmap(BM, scWd, scHt)
                ' In 24bpp data each pixel's bytes run blue, green, red, so x+2 is red.
                Dim data As System.Drawing.Imaging.BitmapData = scaled.LockBits(New System.Drawing.Rectangle(0, 0, scWd, scHt), System.Drawing.Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
                Dim pixels(data.Stride * scHt - 1) As Byte
                Runtime.InteropServices.Marshal.Copy(data.Scan0, pixels, 0, pixels.Length)
                scaled.UnlockBits(data)
                For y As Integer = 0 To scHt - 1
                    ' Rows may be padded past scWd*3 bytes, so each row starts at y*Stride and
                    ' skips the padding.
                    For x As Integer = y * data.Stride To y * data.Stride + scWd * 3 - 1 Step 3
                        If IsSkin(pixels(x + 2), pixels(x + 1), pixels(x)) Then skinCount += 1
                    Next
                Next
            End Using
            ' Integer percentage, truncated; the Long keeps 100*count from overflowing. For
            ' example, 30000 skin pixels of 65522 give 45.
            Return CInt(100L * skinCount \ (scWd * scHt))
        Finally
            ' A bitmap this function loaded is its own to release.
            If loaded Then BM.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The per-pixel RGB skin rule.
    ''' </summary>
    Private Function IsSkin(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer) As Boolean
        ' For example, (200,120,90) passes every test, while (100,95,90) fails because red and
        ' green differ by only 5.
        Return r > 95 AndAlso g > 40 AndAlso b > 20 AndAlso Math.Max(r, Math.Max(g, b)) - Math.Min(r, Math.Min(g, b)) > 15 AndAlso Math.Abs(r - g) > 15 AndAlso r > g AndAlso r > b
    End Function

    ''' <summary>
    ''' The image's ASCII text properties, one a line.
    ''' </summary>
    Private Function ReadMetaText(ByVal img As System.Drawing.Image) As String
        ' Only properties of type 2 (ASCII) with a value are kept. Trailing NULs and spaces are
        ' trimmed, empty results dropped, and the rest joined with line feeds.
        Return String.Join(vbLf, img.PropertyItems.Where(Function(p) p.Type = 2 AndAlso p.Value IsNot Nothing).Select(Function(p) System.Text.Encoding.ASCII.GetString(p.Value).TrimEnd(ChrW(0)).Trim()).Where(Function(t) t <> ""))
    End Function

    ''' <summary>
    ''' The number of pixels every image is judged on: larger images are scaled down to it.
    ''' </summary>
    Friend Const ScanPixelBudget As Integer = 65536

    Friend Sub ConstAreaScale(ByRef org_Ht As Integer, _
                                ByRef org_Wd As Integer, _
                                ByRef sc_Ht As Integer, _
                                ByRef sc_WD As Integer)
        ' Argument order changes here: height and width come in, and Generic_scale takes width
        ' first.
        Generic_scale(org_Wd, org_Ht, ScanPixelBudget, sc_WD, sc_Ht)
    End Sub

    Friend Sub Generic_scale(ByVal actWd As Integer, ByVal actHt As Integer, _
                            ByVal maxPixels As Integer, _
                            ByRef ScaledWD As Integer, _
                            ByRef ScaledHT As Integer)
        ScaledWD = actWd
        ScaledHT = actHt
        ' Images at or under the budget keep their size, so 200x100 is scanned as is.
        If CLng(actWd) * actHt <= maxPixels Then Return
        ' One shared factor keeps the aspect ratio. For 1000x500 the factor is sqrt(65536/500000),
        ' about 0.362, giving 362x181.
        Dim factor As Double = Math.Sqrt(maxPixels / (CDbl(actWd) * actHt))
        ScaledWD = Math.Max(1, CInt(Math.Floor(actWd * factor)))
        ' Each side is clamped so the product stays within maxPixels and neither side falls below
        ' 1. For 362 wide, 65536\362 = 181 allows the 181 height.
        ScaledHT = Math.Max(1, Math.Min(CInt(Math.Floor(actHt * factor)), maxPixels \ ScaledWD))
        ScaledWD = Math.Max(1, Math.Min(ScaledWD, maxPixels \ ScaledHT))
    End Sub

End Module
End Namespace
