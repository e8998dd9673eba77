' Exposes a file's text as a TextReader. When the constructor gets a filter for the file, Read
' pulls text from it chunk by chunk; otherwise every Read goes to a NativeRecord over the opened
' file stream. _init tells Read whether a new text chunk must be fetched before the next GetText
' call. Dispose releases the COM filter and the reader once.
Namespace DocumentTextReading
Friend Class FilterTextReader
    Inherits System.IO.TextReader

    Private _filter As HyperTest_1.EPocalipse.IFilter.IFilter
    Private _disposed As Boolean
    Private _reader As NativeRecord
    Private _init As Boolean
    Private _chunk As Char()

    Public Overrides Sub Close()
        Me.Dispose(True)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not Me._disposed Then
            If Me._filter IsNot Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(Me._filter) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Me._filter)
                Me._filter = Nothing
                GC.SuppressFinalize(Me)
            End If
            If Me._reader IsNot Nothing Then
                Me._reader.Dispose()
            End If
            Me._disposed = True
        End If

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' The text chunks of the IFilter where there is one, else the file's own text. _init is True
    ''' while the next chunk is still to be fetched.
    ''' </summary>
    Public Overrides Function Read(ByVal buffer As Char(), ByVal offset As Integer, ByVal count As Integer) As Integer
        ' With no filter, each read goes to the stream-backed record.
        If Me._filter Is Nothing Then Return Me._reader.Read(buffer, offset, count)
        Const CHUNK_TEXT As Integer = 1
        Const FILTER_S_LAST_TEXT As Integer = &H41709
        Dim total As Integer = 0
        ' Each GetText asks for at most the space left and at most 1024 chars, so a count of 3000
        ' from one long chunk arrives as 1024, 1024 and 952.
        Do While total < count
            If Me._init Then
                Dim stat As New HyperTest_1.EPocalipse.IFilter.STAT_CHUNK()
                ' A nonzero GetChunk result ends the loop and returns the partial total.
                If Me._filter.GetChunk(stat) <> 0 Then Exit Do
                ' Chunks without the text flag are skipped, and the next one is fetched.
                If (stat.flags And CHUNK_TEXT) = 0 Then Continue Do
                Me._init = False
            End If
            Dim length As Integer = Math.Min(count - total, Me._chunk.Length)
            Dim hr As Integer = Me._filter.GetText(length, Me._chunk)
            ' A failed GetText marks the chunk as used up, so the loop moves on to the next chunk.
            If hr < 0 Then
                Me._init = True
                Continue Do
            End If
            System.Array.Copy(Me._chunk, 0, buffer, offset + total, length)
            total += length
            ' On the last-text status, the next pass fetches a new chunk before reading again.
            If hr = FILTER_S_LAST_TEXT Then Me._init = True
        Loop
        Return total
    End Function

    Public Sub New(ByVal fileName As String)
        Me._filter = FilterLoading.FilterLoader.LoadFilter(fileName)

        Me._disposed = False
        Dim infile As System.IO.FileStream
        Try
            infile = New System.IO.FileStream(fileName, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
        Catch
            ' The filter already loaded is released before the failure goes on to the caller.
            Me.Dispose(True)
            Throw
        End Try
        Me._reader = New NativeRecord(infile)
        Me._init = True
        Me._chunk = New Char(1023) {}
    End Sub
End Class
End Namespace
