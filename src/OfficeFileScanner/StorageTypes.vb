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
End Module
End Namespace
