Imports DirectShowFilters.FilterGraphHelper
Namespace MediaSuspicion
Partial Friend Module SuspicionRater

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

        ' The rating is 0 for any inputs.
        Return 0

    End Function 'GetSuspRating

End Module
End Namespace
