' STAND-IN for ole32's structured storage (StgOpenStorageEx, IStorage, IStream, IPropertySetStorage
' and IPropertyStorage), which Mono can't load. It hands on to OpenMcdf: a compound file is opened
' read-only, its streams are read by name, and the string properties of a property set stream (such
' as "\005SummaryInformation") are decoded in the set's code page. It implements the library's own
' storage interfaces, so it is compiled into src/App.vbproj. Members the library doesn't call answer
' E_NOTIMPL.
Imports System.Runtime.InteropServices
Imports OfficeFileScanner

Namespace Ole32
    Friend Module StructuredStorage
        Friend Const E_NOTIMPL As Integer = &H80004001
        Friend Const STG_E_FILENOTFOUND As Integer = &H80030002
        ''' <summary>
        ''' What ole32 answers for a file that exists but is not a compound file.
        ''' </summary>
        Friend Const STG_E_FILEALREADYEXISTS As Integer = &H80030050
        Friend Const STG_E_INVALIDHEADER As Integer = &H800300FB

        ''' <summary>
        ''' Opens a compound file read-only: 0 and the storage, or a failure HRESULT. The file is read
        ''' into memory, so no handle stays open after the call.
        ''' </summary>
        Friend Function StgOpenStorageEx(ByVal pwcsName As String, ByRef ppObjectOpen As IStorage) As Integer
            Try
                ppObjectOpen = New CompoundStorage(OpenMcdf.RootStorage.Open(New MemoryStream(File.ReadAllBytes(pwcsName), False), OpenMcdf.StorageModeFlags.None))
                Return 0
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is EndOfStreamException
                Return STG_E_FILEALREADYEXISTS
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                Return ex.HResult
            End Try
        End Function
    End Module

    ''' <summary>
    ''' A compound file's root storage; its property sets are read through IPropertySetStorage.
    ''' </summary>
    Friend Class CompoundStorage
        Implements IStorage, IPropertySetStorage

        Private ReadOnly _root As OpenMcdf.RootStorage

        Friend Sub New(ByVal root As OpenMcdf.RootStorage)
            _root = root
        End Sub

        ''' <summary>
        ''' The named stream; a COMException with STG_E_FILENOTFOUND, as ole32 raises, when there is none.
        ''' </summary>
        Public Function OpenStream(ByVal pwcsName As String, ByVal reserved1 As IntPtr, ByVal grfMode As Integer, ByVal reserved2 As Integer, <Out()> ByRef ppstm As ComTypes.IStream) As Integer Implements IStorage.OpenStream
            Dim stream As OpenMcdf.CfbStream = Nothing
            If Not _root.TryOpenStream(pwcsName, stream) Then Throw New COMException("No stream " & pwcsName, STG_E_FILENOTFOUND)
            ppstm = New CompoundStream(stream)
            Return 0
        End Function

        ''' <summary>
        ''' The property set of that format ID in the "\005SummaryInformation" stream;
        ''' STG_E_FILENOTFOUND when the file has none, STG_E_INVALIDHEADER when it can't be read.
        ''' </summary>
        Public Function Open(ByRef rfmtid As Guid, ByVal grfMode As StorageMode, ByRef ppProgStg As IPropertyStorage) As Integer Implements IPropertySetStorage.Open
            Dim stream As OpenMcdf.CfbStream = Nothing
            If Not _root.TryOpenStream(ChrW(5) & "SummaryInformation", stream) Then Return STG_E_FILENOTFOUND
            Dim data(CInt(stream.Length) - 1) As Byte
            Call New CompoundStream(stream).Read(data, data.Length, IntPtr.Zero)
            Try
                ppProgStg = PropertySet.Read(data, rfmtid)
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
                Return STG_E_INVALIDHEADER
            End Try
            Return If(ppProgStg Is Nothing, STG_E_FILENOTFOUND, 0)
        End Function

        Public Function CreateStream(ByVal pwcsName As String, ByVal grfMode As Integer, ByVal reserved1 As Integer, ByVal reserved2 As Integer, <Out()> ByRef ppstm As ComTypes.IStream) As Integer Implements IStorage.CreateStream
            Throw New NotImplementedException()
        End Function
        Public Function CreateStorage(ByVal pwcsName As String, ByVal grfMode As Integer, ByVal reserved1 As Integer, ByVal reserved2 As Integer, <Out()> ByRef ppstg As IStorage) As Integer Implements IStorage.CreateStorage
            Throw New NotImplementedException()
        End Function
        Public Function OpenStorage(ByVal pwcsName As String, ByVal pstgPriority As IntPtr, ByVal grfMode As Integer, ByVal snbExclude As IntPtr, ByVal reserved As Integer, <Out()> ByRef ppstg As IStorage) As Integer Implements IStorage.OpenStorage
            Throw New NotImplementedException()
        End Function
        Public Function CopyTo(ByVal ciidExclude As Integer, ByRef rgiidExclude() As Guid, ByRef snbExclude As IntPtr, ByVal pstgDest As IStorage) As Integer Implements IStorage.CopyTo
            Throw New NotImplementedException()
        End Function
        Public Function MoveElementTo(ByVal pwcsName As String, ByVal pstgDest As IStorage, ByVal pwcsNewName As String, ByVal grfFlags As Integer) As Integer Implements IStorage.MoveElementTo
            Throw New NotImplementedException()
        End Function
        Public Function Commit(ByVal grfCommitFlags As Integer) As Integer Implements IStorage.Commit
            Throw New NotImplementedException()
        End Function
        Public Function Revert() As Integer Implements IStorage.Revert
            Throw New NotImplementedException()
        End Function
        Public Function EnumElements(ByVal reserved1 As Integer, ByVal reserved2 As IntPtr, ByVal reserved3 As Integer, <Out()> ByRef ppenum As IEnumStatStg) As Integer Implements IStorage.EnumElements
            Throw New NotImplementedException()
        End Function
        Public Function DestroyElement(ByVal pwcsName As String) As Integer Implements IStorage.DestroyElement
            Throw New NotImplementedException()
        End Function
        Public Function RenameElement(ByVal pwcsOldName As String, ByVal pwcsNewName As String) As Integer Implements IStorage.RenameElement
            Throw New NotImplementedException()
        End Function
        Public Function SetElementTimes(ByVal pwcsName As String, ByRef pctime As ComTypes.FILETIME, ByRef patime As ComTypes.FILETIME, ByRef pmtime As ComTypes.FILETIME) As Integer Implements IStorage.SetElementTimes
            Throw New NotImplementedException()
        End Function
        Public Function SetClass(ByRef clsid As Guid) As Integer Implements IStorage.SetClass
            Throw New NotImplementedException()
        End Function
        Public Function SetStateBits(ByVal grfStateBits As Integer, ByVal grfMask As Integer) As Integer Implements IStorage.SetStateBits
            Throw New NotImplementedException()
        End Function
        Public Function Stat(<Out()> ByRef pstatstg As ComTypes.STATSTG, ByVal grfStatFlag As Integer) As Integer Implements IStorage.Stat
            Throw New NotImplementedException()
        End Function
        Public Function Create(ByRef rfmtid As Guid, ByRef pclsid As Guid, ByVal grfFlags As Integer, ByVal grfMode As StorageMode, ByRef ppProgStg As IPropertyStorage) As Integer Implements IPropertySetStorage.Create
            Return E_NOTIMPL
        End Function
        Public Function Delete(ByRef rfmtid As Guid) As Integer Implements IPropertySetStorage.Delete
            Return E_NOTIMPL
        End Function
        Public Function [Enum](ByVal ppenum As IEnumPropStg) As Integer Implements IPropertySetStorage.Enum
            Return E_NOTIMPL
        End Function
    End Class

    ''' <summary>
    ''' A stream of the compound file.
    ''' </summary>
    Friend Class CompoundStream
        Implements ComTypes.IStream

        Private ReadOnly _stream As OpenMcdf.CfbStream

        Friend Sub New(ByVal stream As OpenMcdf.CfbStream)
            _stream = stream
        End Sub

        ''' <summary>
        ''' Reads up to cb bytes; the count read goes to pcbRead unless it is zero.
        ''' </summary>
        Public Sub Read(ByVal pv() As Byte, ByVal cb As Integer, ByVal pcbRead As IntPtr) Implements ComTypes.IStream.Read
            Dim total As Integer = 0, count As Integer
            Do
                count = _stream.Read(pv, total, cb - total)
                total += count
            Loop While count > 0 AndAlso total < cb
            If pcbRead <> IntPtr.Zero Then Marshal.WriteInt32(pcbRead, total)
        End Sub

        ''' <summary>
        ''' Moves from the start, the position or the end (STREAM_SEEK_SET, _CUR, _END); the new
        ''' position goes to plibNewPosition unless it is zero.
        ''' </summary>
        Public Sub Seek(ByVal dlibMove As Long, ByVal dwOrigin As Integer, ByVal plibNewPosition As IntPtr) Implements ComTypes.IStream.Seek
            Dim position As Long = _stream.Seek(dlibMove, CType(dwOrigin, SeekOrigin))
            If plibNewPosition <> IntPtr.Zero Then Marshal.WriteInt64(plibNewPosition, position)
        End Sub

        ''' <summary>
        ''' The stream's size and type, and its name unless STATFLAG_NONAME (1) is given.
        ''' </summary>
        Public Sub Stat(<Out()> ByRef pstatstg As ComTypes.STATSTG, ByVal grfStatFlag As Integer) Implements ComTypes.IStream.Stat
            pstatstg = New ComTypes.STATSTG With {.cbSize = _stream.Length, .type = 2, .pwcsName = If(grfStatFlag = 1, Nothing, _stream.EntryInfo.Name)}
        End Sub

        Public Sub Write(ByVal pv() As Byte, ByVal cb As Integer, ByVal pcbWritten As IntPtr) Implements ComTypes.IStream.Write
            Throw New NotImplementedException()
        End Sub
        Public Sub SetSize(ByVal libNewSize As Long) Implements ComTypes.IStream.SetSize
            Throw New NotImplementedException()
        End Sub
        Public Sub CopyTo(ByVal pstm As ComTypes.IStream, ByVal cb As Long, ByVal pcbRead As IntPtr, ByVal pcbWritten As IntPtr) Implements ComTypes.IStream.CopyTo
            Throw New NotImplementedException()
        End Sub
        Public Sub Commit(ByVal grfCommitFlags As Integer) Implements ComTypes.IStream.Commit
            Throw New NotImplementedException()
        End Sub
        Public Sub Revert() Implements ComTypes.IStream.Revert
            Throw New NotImplementedException()
        End Sub
        Public Sub LockRegion(ByVal libOffset As Long, ByVal cb As Long, ByVal dwLockType As Integer) Implements ComTypes.IStream.LockRegion
            Throw New NotImplementedException()
        End Sub
        Public Sub UnlockRegion(ByVal libOffset As Long, ByVal cb As Long, ByVal dwLockType As Integer) Implements ComTypes.IStream.UnlockRegion
            Throw New NotImplementedException()
        End Sub
        Public Sub Clone(<Out()> ByRef ppstm As ComTypes.IStream) Implements ComTypes.IStream.Clone
            Throw New NotImplementedException()
        End Sub
    End Class

    ''' <summary>
    ''' The string properties of one property set, read from its stream: a header, the format IDs of
    ''' the sets with their offsets, and for each set its size, its property count, the IDs and
    ''' offsets of its properties, and each property's type (VT_*) and value.
    ''' </summary>
    Friend Class PropertySet
        Implements IPropertyStorage

        Private ReadOnly _strings As New Dictionary(Of Integer, String)

        ''' <summary>
        ''' The set with that format ID in the stream's bytes; Nothing when the stream holds none.
        ''' </summary>
        Friend Shared Function Read(ByVal data As Byte(), ByVal fmtid As Guid) As PropertySet
            If data.Length < 28 OrElse BitConverter.ToUInt16(data, 0) <> &HFFFE Then Return Nothing
            For i As Integer = 0 To BitConverter.ToInt32(data, 24) - 1
                Dim entry As Integer = 28 + i * 20
                If entry + 20 > data.Length Then Exit For
                Dim id(15) As Byte
                Array.Copy(data, entry, id, 0, 16)
                If New Guid(id) = fmtid Then Return New PropertySet(data, BitConverter.ToInt32(data, entry + 16))
            Next
            Return Nothing
        End Function

        Private Sub New(ByVal data As Byte(), ByVal start As Integer)
            Dim count As Integer = BitConverter.ToInt32(data, start + 4)
            Dim offsets As New Dictionary(Of Integer, Integer)
            For i As Integer = 0 To count - 1
                offsets(BitConverter.ToInt32(data, start + 8 + i * 8)) = start + BitConverter.ToInt32(data, start + 12 + i * 8)
            Next
            ' PROPID 1 holds the code page (VT_I2) that VT_LPSTR values are written in.
            Dim codePage As Integer = 1252
            If offsets.ContainsKey(1) AndAlso BitConverter.ToUInt16(data, offsets(1)) = 2 Then codePage = BitConverter.ToUInt16(data, offsets(1) + 4)
            For Each prop As KeyValuePair(Of Integer, Integer) In offsets
                Dim size As Integer = BitConverter.ToInt32(data, prop.Value + 4)
                Select Case BitConverter.ToUInt16(data, prop.Value)
                    Case 30 ' VT_LPSTR: its size in bytes, then the bytes in the code page
                        _strings(prop.Key) = Text.Encoding.GetEncoding(codePage).GetString(data, prop.Value + 8, size).Split(ChrW(0))(0)
                    Case 31 ' VT_LPWSTR: its length in characters, then UTF-16
                        _strings(prop.Key) = Text.Encoding.Unicode.GetString(data, prop.Value + 8, size * 2).Split(ChrW(0))(0)
                End Select
            Next
        End Sub

        ''' <summary>
        ''' The string property a PROPID spec names, as a VT_LPWSTR variant; 1 (S_FALSE) when the set
        ''' has no such string.
        ''' </summary>
        Public Function ReadMultiple(ByVal cpspec As Integer, ByRef rgpspec As PropSpec, ByRef rgpropvar As PropVariant) As Integer Implements IPropertyStorage.ReadMultiple
            Dim value As String = Nothing
            If rgpspec.LowValue <> 1 OrElse Not _strings.TryGetValue(rgpspec.HighValue, value) Then Return 1
            ' A PROPVARIANT as ole32 lays it out: the type at 0, the string's pointer at 8.
            Dim native As IntPtr = Marshal.AllocCoTaskMem(16)
            Try
                Marshal.WriteInt16(native, 31)
                Marshal.WriteIntPtr(native, 8, Marshal.StringToCoTaskMemUni(value))
                rgpropvar = Marshal.PtrToStructure(Of PropVariant)(native)
            Finally
                Marshal.FreeCoTaskMem(native)
            End Try
            Return 0
        End Function

        Public Function WriteMultiple(ByVal cpspec As Integer, ByRef rgpspec As PropSpec, ByRef rgpropvar As Object, ByVal propidNameFirst As Integer) As Integer Implements IPropertyStorage.WriteMultiple
            Return E_NOTIMPL
        End Function
        Public Function DeleteMultiple(ByVal cpspec As Integer, ByVal rgpspec As PropSpec) As Integer Implements IPropertyStorage.DeleteMultiple
            Return E_NOTIMPL
        End Function
        Public Function ReadPropertyNames(ByVal cpropid As Integer, ByVal rgpropid As Integer, ByVal rglpwstrName As String) As Integer Implements IPropertyStorage.ReadPropertyNames
            Return E_NOTIMPL
        End Function
        Public Function WritePropertyNames(ByVal cpropid As Integer, ByVal rgpropid As Integer, ByVal rglpwstrName As String) As Integer Implements IPropertyStorage.WritePropertyNames
            Return E_NOTIMPL
        End Function
        Public Function DeletePropertyNames(ByVal cpropid As Integer, ByVal rgpropid As Integer) As Integer Implements IPropertyStorage.DeletePropertyNames
            Return E_NOTIMPL
        End Function
        Public Function Commit(ByVal grfCommitFlags As CommitFlags) As Integer Implements IPropertyStorage.Commit
            Return E_NOTIMPL
        End Function
        Public Function Revert() As Integer Implements IPropertyStorage.Revert
            Return E_NOTIMPL
        End Function
        Public Function [Enum](ByRef ppenum As IEnumPropSetStg) As Integer Implements IPropertyStorage.Enum
            Return E_NOTIMPL
        End Function
        Public Function SetTimes(ByVal pctime As ComTypes.FILETIME, ByVal patime As ComTypes.FILETIME, ByVal pmtime As ComTypes.FILETIME) As Integer Implements IPropertyStorage.SetTimes
            Return E_NOTIMPL
        End Function
        Public Function SetClass(ByVal clsid As Guid) As Integer Implements IPropertyStorage.SetClass
            Return E_NOTIMPL
        End Function
        Public Function Stat(ByVal pstatpsstg As StatStorageData) As Integer Implements IPropertyStorage.Stat
            Return E_NOTIMPL
        End Function
    End Class
End Namespace
