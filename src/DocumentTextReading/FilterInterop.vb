Imports System.Runtime.InteropServices

Namespace HyperTest_1.EPocalipse.IFilter
    ''' <summary>
    ''' The Windows IFilter COM interface (filter.h). COM maps members by slot, so the order is that
    ''' of the native vtable: Init, GetChunk, GetText, GetValue, BindRegion.
    ''' </summary>
    <ComImport(), Guid("89BCB740-6119-101A-BCB7-00DD010655AF"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IFilter
        <PreserveSig()>
        Function Init(ByVal grfFlags As Integer, ByVal cAttributes As Integer, ByVal aAttributes As IntPtr, ByRef pdwFlags As Integer) As Integer
        <PreserveSig()>
        Function GetChunk(ByRef pStat As STAT_CHUNK) As Integer
        <PreserveSig()>
        Function GetText(ByRef pcwcBuffer As Integer, <Out(), MarshalAs(UnmanagedType.LPArray)> ByVal awcBuffer As Char()) As Integer
        <PreserveSig()>
        Function GetValue(ByRef ppPropValue As IntPtr) As Integer
        <PreserveSig()>
        Function BindRegion(ByVal origPos As FILTERREGION, ByRef riid As Guid, ByRef ppunk As IntPtr) As Integer
    End Interface

    Friend Structure FILTERREGION
        Public idChunk As Integer
        Public cwcStart As Integer
        Public cwcExtent As Integer
    End Structure

    ''' <summary>
    ''' STAT_CHUNK of filter.h; flags is 1 (CHUNK_TEXT) for a text chunk.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure STAT_CHUNK
        Public idChunk As Integer
        Public breakType As Integer
        Public flags As Integer
        Public locale As Integer
        Public attrGuid As Guid
        Public attrKind As Integer
        Public attrPropId As IntPtr
        Public idChunkSource As Integer
        Public cwcStartSource As Integer
        Public cwcLenSource As Integer
    End Structure
End Namespace

Namespace FilterLoading
    Friend Module FilterLoader
        <DllImport("query.dll", CharSet:=CharSet.Unicode)>
        Private Function LoadIFilter(ByVal pwcsPath As String, ByVal pUnkOuter As IntPtr, <MarshalAs(UnmanagedType.IUnknown)> ByRef ppIUnk As Object) As Integer
        End Function

        ''' <summary>
        ''' IFILTER_INIT flags: canonical paragraphs, hyphens and spaces, and chunks with no attributes.
        ''' </summary>
        Private Const IFILTER_INIT_FLAGS As Integer = &H1 Or &H2 Or &H4 Or &H10

        ''' <summary>
        ''' The file's IFilter, initialised; where query.dll can't be loaded, the PdfPig stand-in for a
        ''' PDF. Nothing when there is none for the file, or it fails to initialise.
        ''' </summary>
        Friend Function LoadFilter(ByVal fileName As String) As HyperTest_1.EPocalipse.IFilter.IFilter
            Dim unk As Object = Nothing
            Try
                If LoadIFilter(fileName, IntPtr.Zero, unk) <> 0 Then Return Nothing
            Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
                If App.MediaTypes.getExtension(fileName) = "pdf" Then unk = New PdfFilt.PdfFilter(fileName)
            End Try
            Dim filter As HyperTest_1.EPocalipse.IFilter.IFilter = TryCast(unk, HyperTest_1.EPocalipse.IFilter.IFilter)
            Dim flags As Integer
            If filter IsNot Nothing AndAlso filter.Init(IFILTER_INIT_FLAGS, 0, IntPtr.Zero, flags) = 0 Then Return filter
            If unk IsNot Nothing AndAlso Marshal.IsComObject(unk) Then Marshal.ReleaseComObject(unk)
            Return Nothing
        End Function
    End Module
End Namespace

Namespace DocumentTextReading
    ''' <summary>
    ''' Reads the file's own text (encoding from its byte-order mark, else UTF-8) where no IFilter serves it.
    ''' </summary>
    Friend Class NativeRecord
        Inherits System.IO.StreamReader

        Public Sub New(ByVal infile As System.IO.Stream)
            MyBase.New(infile, System.Text.Encoding.UTF8, True)
        End Sub
    End Class
End Namespace
