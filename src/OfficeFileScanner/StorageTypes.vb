Imports System.Runtime.InteropServices

Namespace OfficeFileScanner
Partial Module OfficeDocumentScanner
    ''' <summary>
    ''' STGFMT_* values of the Windows structured-storage API.
    ''' </summary>
    Friend Enum StorageFormat
        Storage = 0
        File = 3
        Any = 4
        DocFile = 5
    End Enum

    ''' <summary>
    ''' STGM_* values of the Windows structured-storage API.
    ''' </summary>
    <Flags()>
    Friend Enum StorageMode
        Read = 0
        Write = 1
        ReadWrite = 2
        ShareExclusive = &H10
        ShareDenyWrite = &H20
        ShareDenyNone = &H40
    End Enum

    ''' <summary>
    ''' STGC_* values of the Windows structured-storage API.
    ''' </summary>
    Friend Enum CommitFlags
        [Default] = 0
        Overwrite = 1
        OnlyIfCurrent = 2
    End Enum

    ''' <summary>
    ''' Reads the null-terminated native Unicode string at ptr; Nothing for a null pointer.
    ''' </summary>
    Friend Function GetStringByIntPtr(ByVal ptr As IntPtr) As String
        If ptr = IntPtr.Zero Then Return Nothing
        Return Marshal.PtrToStringUni(ptr)
    End Function

    Private ReadOnly IID_IStorage As New Guid("0000000b-0000-0000-c000-000000000046")
    Private ReadOnly FMTID_SummaryInformation As New Guid("F29F85E0-4FF9-1068-AB91-08002B27B3D9")
    ''' <summary>
    ''' The failure code of an encrypted package.
    ''' </summary>
    Friend Const ERR_ENCRYPTED As Integer = -8

    ''' <summary>
    ''' Opens a compound file read-only through ole32, or through the OpenMcdf stand-in where ole32
    ''' can't be loaded. Returns 0, or ERR_UNREADABLE with Msg set when it is not a compound file.
    ''' </summary>
    Private Function OpenCompound(ByVal FileName As String, ByRef Msg As Byte, ByRef stg As IStorage) As Integer
        Dim hr As Integer
        Try
            Dim iid As Guid = IID_IStorage
            hr = StgOpenStorageEx(FileName, StorageMode.Read Or StorageMode.ShareDenyWrite, StorageFormat.Any, 0, 0, 0, iid, stg)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            hr = Ole32.StgOpenStorageEx(FileName, stg)
        End Try
        If hr = 0 AndAlso stg IsNot Nothing Then Return 0
        Msg = App.TextExtraction.DOC_MSG_UNREADABLE
        Return App.TextExtraction.ERR_UNREADABLE
    End Function

    ''' <summary>
    ''' Releases a COM object; the stand-in's managed objects need no release.
    ''' </summary>
    Private Sub ReleaseCom(ByVal o As Object)
        If o IsNot Nothing AndAlso Marshal.IsComObject(o) Then Marshal.ReleaseComObject(o)
    End Sub

    ''' <summary>
    ''' The named stream of the storage; Nothing when there is none.
    ''' </summary>
    Private Function OpenStreamOf(ByVal stg As IStorage, ByVal name As String) As ComTypes.IStream
        Dim stream As ComTypes.IStream = Nothing
        Try
            stg.OpenStream(name, IntPtr.Zero, StorageMode.Read Or StorageMode.ShareExclusive, 0, stream)
        Catch ex As COMException
            Return Nothing
        End Try
        Return stream
    End Function

    ''' <summary>
    ''' Up to maxBytes of the named stream; Nothing when there is no such stream.
    ''' </summary>
    Private Function ReadStream(ByVal stg As IStorage, ByVal name As String, ByVal maxBytes As Integer) As Byte()
        Dim stream As ComTypes.IStream = OpenStreamOf(stg, name)
        If stream Is Nothing Then Return Nothing
        Dim data As Byte() = Nothing
        ReadBytesFrom_IStream(stream, data, maxBytes)
        ReleaseCom(stream)
        Return data
    End Function

    ''' <summary>
    ''' The title, subject, author, keywords and comments of the SummaryInformation property set, one a line.
    ''' </summary>
    Private Function Read_SummaryInformation(ByVal stg As IStorage) As String
        Dim sets As IPropertySetStorage = TryCast(stg, IPropertySetStorage)
        Dim props As IPropertyStorage = Nothing
        Dim fmtid As Guid = FMTID_SummaryInformation
        If sets Is Nothing OrElse sets.Open(fmtid, StorageMode.Read Or StorageMode.ShareExclusive, props) <> 0 OrElse props Is Nothing Then Return ""
        Dim values As New List(Of String)
        For Each propId As Integer In {2, 3, 4, 5, 6}
            Dim spec As New PropSpec With {.LowValue = 1, .HighValue = propId}
            Dim value As New PropVariant()
            If props.ReadMultiple(1, spec, value) = 0 Then values.Add(value.GetString())
        Next
        ReleaseCom(props)
        Return String.Join(vbLf, values)
    End Function
End Module
End Namespace
