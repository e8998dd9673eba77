Imports DirectShowFilters.FilterGraphHelper
Namespace MediaSuspicion
Partial Friend Module SuspicionRater

    ''' <summary>
    ''' Each point of file-name or folder-name suspicion adds this weight, 10, to the rating.
    ''' </summary>
    Friend Const DefaultWeight As Integer = 10


    ''' <summary>
    ''' Every argument is optional. Omitted scores count as 0 and an omitted type counts as
    ''' HT_MEDIA_TYPE_UNK.
    ''' </summary>
    Friend Function GetSuspRating(Optional ByVal media_type As MediaKind = MediaKind.HT_MEDIA_TYPE_UNK, _
                                  Optional ByVal SkinPerc As Integer = 0, _
                                  Optional ByVal FileNam_SuspVal As Integer = 0, _
                                  Optional ByVal txt_cont_val As Integer = 0, _
                                  Optional ByVal FolderName_SuspVal As Integer = 0) As Integer

        Dim rating As Integer
        Select Case media_type
            Case MediaKind.HT_MEDIA_TYPE_IMG, MediaKind.HT_MEDIA_TYPE_VID
                ' With SkinPerc 45, FileNam_SuspVal 2 and FolderName_SuspVal 1, the rating is 45 +
                ' 10 × 3 = 75.
                rating = SkinPerc + DefaultWeight * (FileNam_SuspVal + FolderName_SuspVal)
            Case MediaKind.HT_MEDIA_TYPE_DOC
                ' Documents also add txt_cont_val on top of the image and video formula.
                rating = SkinPerc + DefaultWeight * (FileNam_SuspVal + FolderName_SuspVal) + txt_cont_val
            Case Else
                ' Here SkinPerc and txt_cont_val are ignored.
                rating = DefaultWeight * (FileNam_SuspVal + FolderName_SuspVal)
        End Select
        ' The result is clamped to 0 through 100, so 95 + 10 × 2 = 115 returns 100, and a negative
        ' sum returns 0.
        Return Math.Max(0, Math.Min(100, rating))

    End Function 'GetSuspRating

End Module
End Namespace
