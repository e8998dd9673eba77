' Defines by-value records for native data and runs three linked jobs: registering system IFilter
' DLLs, pulling text from documents, and mapping file extensions to numeric file types.
' Check_IFilters sets IsFilterRegistered for each document extension, based on a registry check
' and a DllRegisterServer call. Test_Document looks up a file type's extension through
' ExtensionTable and then hands the file to the Office XML, OLE compound or IFilter path.
' ExtensionTable stays Nothing until a caller assigns it, for example with the array built by
' fillExtArr; until then every type maps to "" and all documents fall to the IFilter branch.
Imports System.Runtime.InteropServices
Namespace App.NativeTypes
    ''' <summary>
    ''' Value record: Size and Origin are nested structures, so assigning a SearchResultRecord
    ''' copies them along with the scalar fields.
    ''' </summary>
    Friend Structure SearchResultRecord
        Public Handle As IntPtr
        Public Width As Integer
        Public Height As Integer
        Public Offset As Integer
        Public Scale As Single
        Public Size As App.NativeTypes.Geometry.Dimensions
        Public Origin As tLcSnus6NFFvW0OUZQJ.Vector2

    End Structure
End Namespace
Namespace App.NativeTypes.Geometry
    Friend Structure Dimensions
        Public Columns As Integer
        Public Rows As Integer
    End Structure
End Namespace
Namespace App.NativeTypes.FileData
    ''' <summary>
    ''' Sequential Unicode layout keeps fields in declaration order for marshaling; the ByValTStr
    ''' strings are inline UTF-16 buffers of 32 and 256 chars including the terminator, so longer
    ''' text is cut short.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=System.Runtime.InteropServices.CharSet.Unicode)> _
    Friend Structure NativeFindData
        ''' <summary>
        ''' Embedded inline as a pointer-sized Token followed by a 16-byte Guid, not as a pointer to
        ''' a separate block.
        ''' </summary>
        Public Identity As App.NativeTypes.Identity.ClassIdentity
        Public Created As UUUXr5skg5n5AoxxNrN.FileTime
        Public DataPointer As IntPtr
        Public Flags As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public ShortName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public FullName As String
        Public Size As Long
        Public Status As Integer
        Public Code As Integer
        Public Index As Integer
        Public Count As Integer
    End Structure
End Namespace
Namespace App.NativeTypes.Identity
    Friend Structure ClassIdentity
        Public Token As IntPtr
        Public ClassId As System.Guid
    End Structure
End Namespace
Namespace App.Filters
    Friend Module FilterRegistration
#Region "IFilter_Registration"
        ''' <summary>
        ''' Each import calls the named DLL's own DllRegisterServer export and returns its HRESULT,
        ''' where a negative value means failure. The DLL is loaded on first call, so a missing or
        ''' wrong-bitness DLL raises an exception there.
        ''' </summary>
        <DllImport("offfilt.dll", EntryPoint:="DllRegisterServer", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi,  _
        SetLastError:=True)> _
        Private Function Reg_offfilt() As Int32
        End Function
        <DllImport("PDFFILT.dll", EntryPoint:="DllRegisterServer", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi,  _
         SetLastError:=True)> _
         Private Function Reg_PDFFILT() As Int32
        End Function

        <DllImport("rtffilt.dll", EntryPoint:="DllRegisterServer", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi,  _
         SetLastError:=True)> _
         Private Function Reg_rtffilt() As Int32
        End Function

        <DllImport("nlhtml.dll", EntryPoint:="DllRegisterServer", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi,  _
         SetLastError:=True)> _
         Private Function Reg_nlhtml() As Int32
        End Function


        <DllImport("htmfilt.dll", EntryPoint:="DllRegisterServer", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi,  _
         SetLastError:=True)> _
         Private Function Reg_htmfilt() As Int32
        End Function

#End Region

#Region "IFilter_Find"

        ''' <summary>
        ''' Registers the filter DLL of each document type that has no IFilter yet; a DLL that can't
        ''' be loaded is skipped. IsFilterRegistered tells whether every type has its filter.
        ''' </summary>
        Friend Sub Check_IFilters()
            ' Each document extension is paired with the registrar of the DLL expected to supply
            ' its filter.
            Dim registrations As New Dictionary(Of String, Func(Of Int32)) From {
                {"doc", AddressOf Reg_offfilt}, {"pdf", AddressOf Reg_PDFFILT}, {"rtf", AddressOf Reg_rtffilt}, {"html", AddressOf Reg_nlhtml}, {"htm", AddressOf Reg_htmfilt}}
            ' Starts True and is only ever set False, so one failed type marks the whole set
            ' unregistered; if every type already has a handler it stays True.
            App.TextExtraction.IsFilterRegistered = True
            For Each reg As KeyValuePair(Of String, Func(Of Int32)) In registrations
                ' Types with a working handler are never re-registered.
                If IsIFilterAvailable(reg.Key) Then Continue For
                Try
                    ' A registration fails if its HRESULT is negative or if the registry still
                    ' shows no handler afterwards; OrElse skips the recheck after a negative
                    ' result.
                    If reg.Value.Invoke() < 0 OrElse Not IsIFilterAvailable(reg.Key) Then App.TextExtraction.IsFilterRegistered = False
                Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is BadImageFormatException
                    App.TextExtraction.IsFilterRegistered = False
                End Try
            Next
        End Sub
        ''' <summary>
        ''' True when Windows knows an IFilter for the extension: a persistent handler under its registry key.
        ''' </summary>
        Friend Function IsIFilterAvailable(ByVal ext As String) As Boolean
            Try
                ' "pdf" and ".pdf" both open ".pdf\PersistentHandler"; GetValue("") reads the
                ' key's default value.
                Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("." & ext.TrimStart("."c) & "\PersistentHandler")
                    ' A missing key, a non-string default value or an empty one all count as no
                    ' filter.
                    Return key IsNot Nothing AndAlso Not String.IsNullOrEmpty(TryCast(key.GetValue(""), String))
                End Using
            Catch ex As Exception When TypeOf ex Is System.Security.SecurityException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                ' Registry access or IO errors are reported as no filter rather than thrown.
                Return False
            End Try
        End Function

#End Region
    End Module
End Namespace
#Region "IFilterTest"
Namespace App.TextExtraction
    Friend Module TextExtractor
        ''' <summary>
        ''' 10 * 1024 * 1024.
        ''' </summary>
        Friend Const MaxExtractionBytes As Integer = 10485760  '''10mb
        ''' <summary>
        ''' 4 * 1024 * 1024 characters; it also caps the initial StringBuilder capacity in
        ''' Get_IFilterText.
        ''' </summary>
        Friend Const DefaultCharLimit As Integer = 4194304
        ''' <summary>
        ''' 2 * 1024 * 1024 characters.
        ''' </summary>
        Friend Const SmallCharLimit As Integer = 2097152
        Friend IsInitialized As Boolean
        Friend IsTextExtractionEnabled As Boolean
        Friend IsFilterRegistered As Boolean
        Friend IsLoggingEnabled As Boolean
        Friend IsCacheEnabled As Boolean

        ''' <summary>
        ''' ret_Msg codes of Test_Document, and its failure codes.
        ''' </summary>
        Friend Const DOC_MSG_OK As Byte = 0
        ''' <summary>
        ''' Values reported through ret_Msg; the negative constants below are return values.
        ''' </summary>
        Friend Const DOC_MSG_BELOW_LOWER_LIMIT As Byte = 1
        Friend Const DOC_MSG_ABOVE_UPPER_LIMIT As Byte = 2
        Friend Const DOC_MSG_UNREADABLE As Byte = 3
        Friend Const ERR_OUTSIDE_LIMITS As Integer = -5
        Friend Const ERR_UNREADABLE As Integer = -6
#Region "IFilterTest"

        ''' <summary>
        ''' Returns the skin percentage from the chosen test, a negative error code, or 0 for an
        ''' encrypted compound file. Size limits are in bytes and inclusive: with the defaults, a
        ''' 512-byte file sets ret_Msg 1 and returns -5, while exactly 1024 bytes passes.
        ''' </summary>
        Friend Function Test_Document(ByVal File_Type As Byte, ByVal CompletePath As String, ByVal FileSize As Long, ByRef ret_contval As Int32,  _
                                      ByRef ret_rudeInds As String, ByRef ret_encrypted As Byte, ByRef ret_Msg As Byte, _
                                      Optional ByVal ParsedFlNameRating As Int32 = 0, Optional ByVal TestTextContent As Boolean = True,  _
                                      Optional ByVal SkinTestImages As Boolean = True, Optional ByVal SkinTestVids As Boolean = True,  _
                                      Optional ByVal CharLimmit As Integer = DefaultCharLimit, Optional ByVal tmp_area As String = "",  _
                                      Optional ByVal Extraction_Upper_Limmit As Integer = 50 * 1024 * 1024,  _
                                      Optional ByVal Extraction_Lower_Limmit As Integer = 1 * 1024, _
                                      Optional ByVal GetTextContentOnly As Boolean = False, Optional ByRef Ret_TextContent As String = "") As Int32
            ' All outputs are reset first so every early return leaves defined values.
            ret_contval = 0 : ret_rudeInds = "" : ret_encrypted = 0 : ret_Msg = DOC_MSG_OK
            If FileSize < Extraction_Lower_Limmit Then ret_Msg = DOC_MSG_BELOW_LOWER_LIMIT : Return ERR_OUTSIDE_LIMITS
            If FileSize > Extraction_Upper_Limmit Then ret_Msg = DOC_MSG_ABOVE_UPPER_LIMIT : Return ERR_OUTSIDE_LIMITS
            Dim skinPerc As Integer = 0
            ' Depends on ExtensionTable; an unknown type yields "" and takes the Case Else branch.
            Dim ext As String = App.MediaTypes.getExtFromType(File_Type)
            Select Case ext
                Case "docx", "xlsx", "pptx"
                    ' Picks the Office XML part from the extension: docx to Word, xlsx to Excel,
                    ' anything else here to PowerPoint.
                    Dim part As HyperTest_1.ComInterface.Office_xml_select = If(ext = "docx", HyperTest_1.ComInterface.Office_xml_select.XML_WORD, If(ext = "xlsx", HyperTest_1.ComInterface.Office_xml_select.XML_EXCEL, HyperTest_1.ComInterface.Office_xml_select.XML_POWERPOINT))
                    skinPerc = OfficeXml.Test_Office_XML(part, CompletePath, ParsedFlNameRating, SkinTestImages, SkinTestVids, TestTextContent, TestTextContent, GetTextContentOnly, tmp_area,
                                                         ret_contval, ret_rudeInds, ret_encrypted, ret_Msg, Ret_TextContent:=Ret_TextContent, CharLimmit:=CharLimmit)
                Case "doc", "xls", "ppt"
                    Dim flType, cataType As Byte, metaVal As Integer
                    ' The second Select dispatches on flType as it stands after this call, not on
                    ' ext; if flType is still 0, getExtFromType returns "" and the Case Else below
                    ' runs.
                    Dim kind As Integer = OfficeFileScanner.Test_OLeNativeCompound(CompletePath, tmp_area, SkinTestImages, SkinTestVids, TestTextContent, flType, cataType, ret_rudeInds, metaVal)
                    ' Tested before the generic kind < 0 check, so an encrypted file returns 0
                    ' with ret_encrypted 1 and ret_Msg still OK rather than being reported
                    ' unreadable.
                    If kind = OfficeFileScanner.ERR_ENCRYPTED Then ret_encrypted = 1 : Return 0
                    If kind < 0 Then ret_Msg = DOC_MSG_UNREADABLE : Return kind
                    ' metaVal is added before the DOC test, which receives ret_contval and may
                    ' change it further.
                    ret_contval += metaVal
                    Select Case App.MediaTypes.getExtFromType(flType)
                        Case "doc" : skinPerc = OfficeFileScanner.TestWordDOC(CompletePath, TestTextContent, SkinTestImages, ret_rudeInds, ret_contval, ret_encrypted, ret_Msg, GetTextContentOnly, Ret_TextContent, CharLimmit, ParsedFlNameRating)
                        Case "xls" : skinPerc = OfficeFileScanner.TestExcelPictures(CompletePath, TestTextContent, SkinTestImages, ret_rudeInds, ret_encrypted, ret_Msg)
                        Case "ppt" : skinPerc = OfficeFileScanner.TestPowerpointPictures(CompletePath, TestTextContent, SkinTestImages, ret_rudeInds, ret_encrypted, ret_Msg)
                        Case Else : skinPerc = kind ' an embedded file, already tested as a file of its own type
                    End Select
                Case Else
                    ' pdf, rtf, htm, html, txt and types without a table entry read their text
                    ' through the IFilter reader; skinPerc stays 0 on this path.
                    Dim count As Integer = Get_IFilterText(CompletePath, Ret_TextContent, CharLimmit, FileSize)
                    If count < 0 Then ret_Msg = DOC_MSG_UNREADABLE : Return ERR_UNREADABLE
                    ' The keyword score replaces ret_contval instead of adding to it; the text is
                    ' still returned in Ret_TextContent when scoring is skipped.
                    If TestTextContent AndAlso Not GetTextContentOnly Then ret_contval = Test_Keywords(Ret_TextContent, ret_rudeInds)
            End Select
            ' Applied on every successful path, including the OLE branches that fill ret_rudeInds.
            ret_rudeInds = rem_rudeInds_duplcates(ret_rudeInds)
            Return skinPerc

        End Function


#End Region

        ''' <summary>
        ''' Drops empty entries and case-insensitive repeats and keeps the first spelling:
        ''' "a,,B,b,c" gives "a,B,c". Spaces are not trimmed, so "a, a" keeps both entries.
        ''' </summary>
        Public Function rem_rudeInds_duplcates(ByVal rdInds As String) As String
            If String.IsNullOrEmpty(rdInds) Then Return ""
            Return String.Join(",", rdInds.Split(","c).Where(Function(w) w <> "").Distinct(StringComparer.OrdinalIgnoreCase))
        End Function

#Region "InnerTest"

        Private Function Get_IFilterText(ByVal CompletePath As String, ByRef Ret_TextContent As String, Optional ByVal ChrLimmit As Integer = DefaultCharLimit, Optional ByVal FileSize As Long = 0) As Integer
            ' The initial capacity is the smallest of FileSize, ChrLimmit and DefaultCharLimit,
            ' floored at 0: a 3000-byte file with the default limit starts at 3000, and FileSize 0
            ' starts empty and grows as needed.
            Dim content As New System.Text.StringBuilder(CInt(Math.Max(0, Math.Min(FileSize, Math.Min(ChrLimmit, DefaultCharLimit)))))
            Dim chunk(4095) As Char
            Try
                Using reader As New DocumentTextReading.FilterTextReader(CompletePath)
                    Do While content.Length < ChrLimmit
                        ' Each read is capped so the total never passes ChrLimmit. With 5000, the
                        ' first read asks for 4096, the second for 904, and the loop then stops.
                        Dim count As Integer = reader.Read(chunk, 0, Math.Min(chunk.Length, ChrLimmit - content.Length))
                        ' A read of zero or fewer characters means the filter has no more text.
                        If count <= 0 Then Exit Do
                        content.Append(chunk, 0, count)
                    Loop
                End Using
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is COMException
                ' Ret_TextContent is left as it was on failure; Test_Document maps this negative
                ' count to DOC_MSG_UNREADABLE.
                Return ERR_UNREADABLE
            End Try
            Ret_TextContent = content.ToString()
            ' An empty document returns 0, which Test_Document treats as success.
            Return content.Length

        End Function
#End Region
    End Module
End Namespace
#End Region
Namespace App.Security
    Friend Module StringCipher
        Friend Const DefaultKey As String = "REPLACE_WITH_ENCRYPTION_KEY"
        Friend Function EncryptString128Bit(ByVal vstrTextToBeEncrypted As String, ByVal vstrEncryptionKey As String) As String
            Return Nothing
        End Function
        'Function used to decrypt
        Friend Function DecryptString128Bit(ByVal vstrStringToBeDecrypted As String, ByVal vstrDecryptionKey As String) As String
            Return Nothing
        End Function


        Private Function StripNullCharacters(ByVal vstrStringWithNulls As String) As String



            Return Nothing
        End Function
        Private Function Replace_Illgeal_chars(ByVal encString As String) As String
            Return Nothing
        End Function
        Private Function Restore_Illgeal_chars(ByVal encString As String) As String
            Return Nothing
        End Function

    End Module
End Namespace
Namespace App.MediaTypes
    Friend Module MediaTypeResolver
        ''' <summary>
        ''' Shared lookup table; while it is Nothing, every lookup below returns 0 or "".
        ''' </summary>
        Friend ExtensionTable As ExtensionEntry()

        ''' <summary>
        ''' The file's extension, lower case and without the dot.
        ''' </summary>
        Friend Function getExtension(ByVal Path As String) As String
            ' A Nothing path or a name without an extension gives ""; "Photo.JPG" gives "jpg".
            Return System.IO.Path.GetExtension(If(Path, "")).TrimStart("."c).ToLowerInvariant()
        End Function

        ''' <summary>
        ''' The category (a MediaKind) of a file type; 0 for an unknown type.
        ''' </summary>
        Friend Function mediaTypeConst(ByVal tp As Byte) As Byte
            If tp = 0 OrElse ExtensionTable Is Nothing Then Return 0
            ' FirstOrDefault on a structure array yields a default entry when nothing matches, so
            ' an unknown type gives Category 0.
            Return ExtensionTable.FirstOrDefault(Function(e) e.MediaType = tp).Category
        End Function
        'func for determing the category of a file
        Friend Function Get_Type_From_FileName(ByVal Path As String) As Byte
            Return Get_Type_From_Extension(getExtension(Path))
        End Function
        ''' <summary>
        ''' The file type of an extension; 0 for an unknown or inactive one.
        ''' </summary>
        Friend Function Get_Type_From_Extension(ByVal Ext As String) As Byte
            If ExtensionTable Is Nothing OrElse Ext Is Nothing Then Return 0
            ' "JPG" and ".jpg" both become "jpg".
            Dim lowExt As String = Ext.TrimStart("."c).ToLowerInvariant()
            ' Inactive entries are skipped; the first active match wins, and no match gives the
            ' default entry's MediaType 0.
            Return ExtensionTable.FirstOrDefault(Function(e) e.IsActive AndAlso e.Extension = lowExt).MediaType
        End Function
        ''' <summary>
        ''' Fills the table with the types the scans handle, numbered from 1; returns how many.
        ''' </summary>
        Friend Function fillExtArr(ByRef Any_Arr As ExtensionEntry()) As Integer
            ' Numbers each type as the current length plus one: bmp 1 to tiff 7, avi 8 to mkv 14,
            ' doc 15 to txt 25, returning 25. The result goes to the caller's array and is not
            ' stored in ExtensionTable here.
            Any_Arr = New ExtensionEntry() {}
            For Each ext As String In {"bmp", "jpg", "jpeg", "png", "gif", "tif", "tiff"}
                add_to_ExtArr(Any_Arr, ext, DirectShowFilters.MediaKind.HT_MEDIA_TYPE_IMG, CByte(Any_Arr.Length + 1), True)
            Next
            For Each ext As String In {"avi", "mpg", "mpeg", "wmv", "mp4", "mov", "mkv"}
                add_to_ExtArr(Any_Arr, ext, DirectShowFilters.MediaKind.HT_MEDIA_TYPE_VID, CByte(Any_Arr.Length + 1), True)
            Next
            For Each ext As String In {"doc", "xls", "ppt", "docx", "xlsx", "pptx", "pdf", "rtf", "htm", "html", "txt"}
                add_to_ExtArr(Any_Arr, ext, DirectShowFilters.MediaKind.HT_MEDIA_TYPE_DOC, CByte(Any_Arr.Length + 1), True)
            Next
            Return Any_Arr.Length
        End Function
        Private Sub add_to_ExtArr(ByRef arr As ExtensionEntry(), ByVal ext As String, ByVal cata As Byte, ByVal tp As Byte, ByVal act_state As Boolean)
            ' ReDim to the old length as the upper bound grows the array by exactly one, so an
            ' empty array becomes one slot.
            ReDim Preserve arr(arr.Length)
            arr(arr.Length - 1) = New ExtensionEntry With {.Extension = ext, .Category = cata, .MediaType = tp, .IsActive = act_state}
        End Sub
        Friend Function getExtFromType(ByVal tp As Byte) As String
            If tp = 0 OrElse ExtensionTable Is Nothing Then Return ""
            ' Unlike Get_Type_From_Extension, IsActive is not checked here; If turns the default
            ' entry's Nothing extension into "".
            Return If(ExtensionTable.FirstOrDefault(Function(e) e.MediaType = tp).Extension, "")
        End Function
        ''' <summary>
        ''' Category holds a MediaKind value; MediaType is the numeric file type used throughout
        ''' these lookups.
        ''' </summary>
        Friend Structure ExtensionEntry
            Public Extension As String
            Public Category As Byte
            Public MediaType As Byte
            Public IsActive As Boolean

        End Structure
    End Module
End Namespace
