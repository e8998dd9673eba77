' STAND-IN for the PDF IFilter that query.dll loads on Windows, which this machine can't have. It
' hands on to PdfPig: Init reads the text of every page, and GetChunk and GetText hand it out a page
' a chunk, with filter.h's return codes. It implements the library's own IFilter, so it is compiled
' into src/App.vbproj. GetValue and BindRegion answer E_NOTIMPL.
Imports HyperTest_1.EPocalipse.IFilter

Namespace PdfFilt
    Friend Class PdfFilter
        Implements IFilter

        Private Const E_FAIL As Integer = &H80004005
        Private Const E_NOTIMPL As Integer = &H80004001
        Private Const FILTER_E_END_OF_CHUNKS As Integer = &H80041700
        Private Const FILTER_E_NO_MORE_TEXT As Integer = &H80041701
        Private Const FILTER_S_LAST_TEXT As Integer = &H41709

        Private ReadOnly _fileName As String
        Private _pages As New List(Of String)
        ''' <summary>
        ''' The page whose chunk is current (-1 before the first), and how much of its text is handed out.
        ''' </summary>
        Private _chunk As Integer = -1
        Private _taken As Integer

        Friend Sub New(ByVal fileName As String)
            _fileName = fileName
        End Sub

        ''' <summary>
        ''' Reads the text of every page, each ending in a line break; E_FAIL when PdfPig can't read the file.
        ''' </summary>
        Public Function Init(ByVal grfFlags As Integer, ByVal cAttributes As Integer, ByVal aAttributes As IntPtr, ByRef pdwFlags As Integer) As Integer Implements IFilter.Init
            Try
                Using doc As UglyToad.PdfPig.PdfDocument = UglyToad.PdfPig.PdfDocument.Open(_fileName)
                    _pages = doc.GetPages().Select(Function(page) page.Text & vbLf).ToList()
                End Using
            Catch ex As Exception When TypeOf ex Is UglyToad.PdfPig.Core.PdfDocumentFormatException OrElse TypeOf ex Is IOException
                Return E_FAIL
            End Try
            _chunk = -1
            pdwFlags = 0
            Return 0
        End Function

        ''' <summary>
        ''' The next page as a text chunk (CHUNK_TEXT, after an end-of-chapter break); FILTER_E_END_OF_CHUNKS after the last.
        ''' </summary>
        Public Function GetChunk(ByRef pStat As STAT_CHUNK) As Integer Implements IFilter.GetChunk
            If _chunk + 1 >= _pages.Count Then Return FILTER_E_END_OF_CHUNKS
            _chunk += 1
            _taken = 0
            pStat = New STAT_CHUNK With {.idChunk = _chunk + 1, .breakType = 4, .flags = 1}
            Return 0
        End Function

        ''' <summary>
        ''' Up to pcwcBuffer characters of the chunk's text, their count put in pcwcBuffer:
        ''' FILTER_S_LAST_TEXT when they end it, FILTER_E_NO_MORE_TEXT when nothing is left.
        ''' </summary>
        Public Function GetText(ByRef pcwcBuffer As Integer, ByVal awcBuffer() As Char) As Integer Implements IFilter.GetText
            If _chunk < 0 OrElse _taken >= _pages(_chunk).Length Then Return FILTER_E_NO_MORE_TEXT
            pcwcBuffer = Math.Min(pcwcBuffer, _pages(_chunk).Length - _taken)
            _pages(_chunk).CopyTo(_taken, awcBuffer, 0, pcwcBuffer)
            _taken += pcwcBuffer
            Return If(_taken = _pages(_chunk).Length, FILTER_S_LAST_TEXT, 0)
        End Function

        Public Function GetValue(ByRef ppPropValue As IntPtr) As Integer Implements IFilter.GetValue
            Return E_NOTIMPL
        End Function

        Public Function BindRegion(ByVal origPos As FILTERREGION, ByRef riid As Guid, ByRef ppunk As IntPtr) As Integer Implements IFilter.BindRegion
            Return E_NOTIMPL
        End Function
    End Class
End Namespace
