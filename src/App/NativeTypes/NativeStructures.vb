Namespace tLcSnus6NFFvW0OUZQJ
    ''' <summary>
    ''' A point in a search result (SearchResultRecord.Origin).
    ''' </summary>
    Friend Structure Vector2
        Public X As Single
        Public Y As Single
    End Structure
End Namespace
Namespace UUUXr5skg5n5AoxxNrN
    ''' <summary>
    ''' The native FILETIME (NativeFindData.Created): two 32-bit halves of a count of 100-ns ticks.
    ''' </summary>
    Friend Structure FileTime
        Public LowDateTime As Integer
        Public HighDateTime As Integer
    End Structure
End Namespace
