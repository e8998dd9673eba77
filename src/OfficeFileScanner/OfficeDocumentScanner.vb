Option Explicit On
#If DEBUG_On = False Then
#Disable Warning
#End If
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Namespace OfficeFileScanner
Partial Module OfficeDocumentScanner
    Const keep_debug_info As Boolean = True
    ''' <summary>
    ''' 80 * 1024 * 1024 = 83886080 bytes. Keep it within Integer range, because byte counts for
    ''' reads are passed as Integer.
    ''' </summary>
    Const MAX_OLE_STREAM_TO_READ As Integer = 83886080 'limit streams to 80MB
    ''' <summary>
    ''' 5 * 1024 = 5120 bytes.
    ''' </summary>
    Const MAX_DOC_FACTOIDS_STREAM_TO_READ As Integer = 5120 '5KB
    ''' <summary>
    ''' 10 * 1024 * 1024 = 10485760 bytes.
    ''' </summary>
    Const MAX_DATA_STREAM_TO_READ As Integer = 10 * 1024 * 1024 '10MB
    Const CNT_VALID_ITEMS As Integer = 10

    Const MaxNumExtText As Integer = 35
    Const MaxNumDepthForFolder As Integer = 5
    Const maxNumDepthForAll_Folders_Sum As Integer = 3

    ''' <summary>
    ''' Same value as RT_ShapeFOPT, and RT_TertiaryFOPT equals RT_ShapeTertiaryFOPT. A Select Case
    ''' that lists both names only ever runs the first matching branch.
    ''' </summary>
    Private Const RT_BStoreContainer As Integer = &HF001
    Private Const RT_FOPT As Integer = &HF00B
    Private Const RT_TertiaryFOPT As Integer = &HF122
    Private Const RT_ColorMRUContainer As Integer = &HF11A
    Private Const RT_SplitMenuColorContainer As Integer = &HF11E

#Region "PicStore"
    Private Const NO_STREAM As Byte = 0 'This is the status when a new instance of a private Pic. structure is created
    Private Const CT_STREAM As Byte = 1
    Private Const Data_Stream As Byte = 2
    Private Const WordDocument_Stream As Byte = 3
    Private Const SummaryInfo_Stream As Byte = 4
    Private Const Other_Stream As Byte = 5
    ''' <summary>
    ''' Equals &amp;HFFFFFFFF, the foDelay value a FBSE record carries when the blip has no image
    ''' data, so an offset equal to this must never be used for a seek or read.
    ''' </summary>
    Private Const NO_FO_OFFSET As UInt32 = UInt32.MaxValue

    Private Const cbChpfDataWithPadding As Long = 260 'bytes to be read from Stream to Structure ChpxFkp.
    Private Const DOCFootMark As Integer = 0 'relative to the multiple 512 mark 4 byte Validation code. Not used by current code
#End Region

    Private Const MM_SHAPE As Integer = &H64
    Private Const MM_SHAPEFILE As Integer = &H66
    Private Const RT_FSPGR As Integer = &HF009
    Private Const RT_FSP As Integer = &HF00A
    Private Const RT_FPSPL As Integer = &HF11D
    Private Const RT_ShapeFOPT As Integer = &HF00B
    Private Const RT_SecondaryFOPT As Integer = &HF121
    Private Const RT_ShapeTertiaryFOPT As Integer = &HF122
    Private Const RT_SolverContainer As Integer = &HF005
    Private Const RT_ClientAnchor As Integer = &HF010
    Private Const RT_ClientData As Integer = &HF011
    Private Const RT_ClientTextbox As Integer = &HF00D

    Private Const msoblipERROR As Byte = 0
    Private Const msoblipUNKNOWN As Byte = 1
    Private Const msoblipEMF As Byte = 2
    Private Const msoblipWMF As Byte = 3
    Private Const msoblipPICT As Byte = 4
    Private Const msoblipJPEG As Byte = 5
    Private Const msoblipPNG As Byte = 6
    Private Const msoblipDIB As Byte = 7
    Private Const msoblipTIFF As Byte = 17
    Private Const msoblipCMYKJPEG As Byte = 18

    Private Const RT_FBSE As Integer = &HF007
    ''' <summary>
    ''' Each blip record type minus this value gives the matching msoblip code: &amp;HF01A -
    ''' &amp;HF018 = 2 (EMF), &amp;HF01F - &amp;HF018 = 7 (DIB), &amp;HF029 - &amp;HF018 = 17
    ''' (TIFF), &amp;HF02A - &amp;HF018 = 18 (CMYKJPEG). Keep the two lists in step if either
    ''' changes.
    ''' </summary>
    Private Const RT_BlipFirst As Integer = &HF018
    ''' <summary>
    ''' Typed UShort to match the UInt16 RecType returned by Read_OfficeArtRecordHeader, so
    ''' comparisons need no sign handling.
    ''' </summary>
    Private Const RT_BlipEMF As UShort = &HF01AUS
    Private Const RT_BlipWMF As UShort = &HF01BUS
    Private Const RT_BlipPICT As UShort = &HF01CUS
    Private Const RT_BlipJPEG As UShort = &HF01DUS
    Private Const RT_BlipPNG As UShort = &HF01EUS
    Private Const RT_BlipDIB As UShort = &HF01FUS
    Private Const RT_BlipTIFF As UShort = &HF029US
    Private Const RT_BlipJPEGCMYK As UShort = &HF02AUS

    ''' <summary>
    ''' &amp;H80000000 in an Integer is -2147483648, and the same holds for STG_E_FILENOTFOUND.
    ''' Compare them only with Integer HRESULTs, never after widening to an unsigned or Long value.
    ''' </summary>
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const STGM_CREATE As Integer = &H1000
    ''' <summary>
    ''' STGM_READ is 0, so Or-ing it into a mode adds nothing. A mode is read-only only because
    ''' STGM_WRITE and STGM_READWRITE are absent.
    ''' </summary>
    Private Const STGM_READ As Integer = 0
    Private Const STGM_WRITE As Integer = 1
    Private Const STGM_READWRITE As Integer = 2
    Private Const STGM_SHARE_EXCLUSIVE As Integer = 16
    Private Const STGM_SHARE_DENY_NONE As Integer = 64
    Private Const STGFMT_ANY As Integer = 4
    Private Const STGFMT_DOCFILE As Integer = 5
    Private Const STGFMT_STORAGE As Integer = 0
    Private Const STGFMT_FILE As Integer = 3
    ''' <summary>
    ''' Pass STATFLAG_NONAME to Stat when only sizes or times are needed, so that no name string is
    ''' allocated that would then have to be freed.
    ''' </summary>
    Private Const STATFLAG_NONAME As Integer = 1
    Private Const STATFLAG_DEFAULT As Integer = 0
    Private Const STREAM_SEEK_SET As Integer = 0
    Private Const STREAM_SEEK_CUR As Integer = 1
    Private Const STREAM_SEEK_END As Integer = 2
    Private Const S_FALSE As Integer = 1
    Private Const STG_E_FILENOTFOUND As Integer = &H80030002
    ''' <summary>
    ''' Declared Short while Read_Sprm takes a UInt16. The value is below &amp;H8000, so it converts
    ''' without a sign change.
    ''' </summary>
    Private Const sprmCPicLocation As Short = &H6A03S

    Private Const PIC_KIND_INLINE As Byte = 1
    Private Const PIC_KIND_FLOATING As Byte = 2
    Private Const PIC_KIND_OLE As Byte = 3
    Private Const PIC_KIND_LINKED As Byte = 4
    Private Const PIC_KIND_OTHER As Byte = 5

    ''' <summary>
    ''' Five count/array pairs, one per tier of blip offsets. Each count must be kept in step with
    ''' its own array, because the array length stays at least 1 even when nothing is stored.
    ''' </summary>
    Private Structure BlipOffsetTable
        Dim PrimaryCount As Integer
        Dim PrimaryOffsets() As UInt32
        Dim SecondaryCount As Integer
        Dim SecondaryOffsets() As UInt32
        Dim TertiaryCount As Integer
        Dim TertiaryOffsets() As UInt32
        Dim QuaternaryCount As Integer
        Dim QuaternaryOffsets() As UInt32
        Dim QuinaryCount As Integer
        Dim QuinaryOffsets() As UInt32
    End Structure

    ''' <summary>
    ''' ReDim (0) leaves each array with one slot at index 0, not an empty array, so the Count
    ''' fields, not the array lengths, say how many offsets are valid. After a reset every count is
    ''' 0 while every array still has length 1.
    ''' </summary>
    Private Sub ResetArraysAndCounters(ByRef aBlipOffsets As BlipOffsetTable)
        With aBlipOffsets
            .PrimaryCount = 0
            ReDim .PrimaryOffsets(0)
            .SecondaryCount = 0
            ReDim .SecondaryOffsets(0)
            .TertiaryCount = 0
            ReDim .TertiaryOffsets(0)
            .QuaternaryCount = 0
            ReDim .QuaternaryOffsets(0)
            .QuinaryCount = 0
            ReDim .QuinaryOffsets(0)
        End With
    End Sub

#Region "Test_OLeNativeCompound"

    ''' <summary>
    ''' PreserveSig defaults to True on DllImport, so the result is a raw HRESULT: 0 is success and
    ''' a negative value is failure, with no exception thrown. riid must be the IStorage IID for
    ''' ppObjectOpen to be typed as IStorage, and pStgOptions of 0 passes a null pointer.
    ''' </summary>
    <DllImport("ole32", CharSet:=CharSet.Unicode)>
    Friend Function StgOpenStorageEx(<MarshalAs(UnmanagedType.LPWStr)> pwcsName As String, grfMode As Integer, stgfmt As StorageFormat, grfAttrs As Integer, pStgOptions As Integer, reserved2 As Integer,
                                     ByRef riid As Guid, <MarshalAs(UnmanagedType.Interface)> ByRef ppObjectOpen As IStorage) As Integer
    End Function

    <DllImport("ole32.dll", CharSet:=CharSet.Auto, ExactSpelling:=False, SetLastError:=True,
     PreserveSig:=True, CallingConvention:=CallingConvention.StdCall)>
    Private Function StgOpenStorage(
     <MarshalAs(UnmanagedType.LPWStr)> ByVal pwcsName As String,
     ByVal pstgPriority As IntPtr,
     ByVal grfMode As StorageMode,
     ByVal snbExclude As IntPtr,
     ByVal reserved As Integer,
     ByRef ppstgOpen As IStorage
     ) As Integer
    End Function 'StgOpenStorage
    ''' <summary>
    ''' Returns 0 (S_OK) when the file is a compound file and 1 (S_FALSE) when it is not. Both are
    ''' success codes, so test for 0 rather than for a non-negative result.
    ''' </summary>
    Friend Declare Auto Function StgIsStorageFile Lib "ole32.dll" (
    <MarshalAs(UnmanagedType.LPWStr)> pwcsName As String) As Integer
    ''' <summary>
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <param name="tmp_area"></param>
    ''' <param name="SkinTestImages"></param>
    ''' <param name="SkinTestVids"></param>
    ''' <param name="test_fl_names"></param>
    ''' <param name="FL_TYPE"></param>
    ''' <param name="CATA_TYPE"></param>
    ''' <param name="RUDE_INDS">this is updated with 1 value, so it is not reset AT THE START of this function</param>
    ''' <param name="SUSP_META_VAL"></param>
    ''' <param name="ChangeFoundKey">
    ''' Only if ChangeFoundKey = False, it will write the result to the file, else this is a verification since 
    ''' we have already Foundfile FileIsEncrypted and we call this
    ''' function again to verify the result and add extra info about the nature of encryption
    ''' </param>
    ''' <returns> ERROR_SUCCESS: If successful return 0; 
    '''HFILE_ERROR: If the function fails open call fails , getLastError
    '''If successful return 0; 
    '''otherwise -1 </returns>
    ''' <remarks></remarks>
    Friend Function Test_OLeNativeCompound(ByVal FileName As String, ByVal tmp_area As String, ByVal SkinTestImages As Boolean, ByVal SkinTestVids As Boolean, ByVal test_fl_names As Boolean, ByRef FL_TYPE As Byte,
    ByRef CATA_TYPE As Byte, ByRef RUDE_INDS As String, ByRef SUSP_META_VAL As Integer, Optional ByVal ChangeFoundKey As Boolean = False) As Integer

    End Function

    Private Function DetectUni_orAscii_filename(ByRef tmpData() As Byte) As Integer

    End Function

    ''' <summary>
    ''' We replace all illegal chars for filename with empty string
    ''' </summary>
    ''' <param name="encString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Replace_Illegal_For_File(ByVal encString As String) As String

    End Function
#End Region
#Region "TestWordDOC"

    ''' <summary>
    ''' Tests a Word document stored in OLE compound format.
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <param name="test_Content"></param>
    ''' <param name="SkinTestImages"></param>
    ''' <param name="Tot_RUDE_INDS"></param>
    ''' <param name="ContentWRDVal"></param>
    ''' <param name="IsEncrypted"></param>
    ''' <param name="Msg"></param>
    ''' <param name="GetTextContentOnly">In this mode the function only gets the content and exit. If we are tying to get the content through this,
    ''' we don't want "IsEncrypted" condition to stop us from geting the content. So when GetTextContentOnly =true we supress the condition </param>
    ''' <param name="Ret_TextContent"></param>
    ''' <param name="CharLimmit">If this has a value from General, we get extra info which we could then add to the Machine learning content
    ''' when we create it from content of another file</param>
    ''' <returns>0 - No document, 1 = It is document, file is TOO SHORT/EMPTY or some other error when More_info is not provided
    ''' 20 - We got the Name of the file (More_info provided), but file is TOO SHORT/EMPTY or some other error
    ''' 22 - We got the Name of the file (More_info provided), extensions ok
    ''' 23 - We got the Name of the file (More_info provided), extensions MISMATCH
    ''' 222 - File has a flagged author's name
    ''' 221 - File has a flagged author's name and no description
    ''' 224 File name hints at It being a CV or CV shaped words are inside and Filename includes a download source</returns>
    ''' <remarks></remarks>
    ''' 
    Friend Function TestWordDOC(ByVal FileName As String, ByVal test_Content As Boolean, ByVal SkinTestImages As Boolean, ByRef Tot_RUDE_INDS As String, ByRef ContentWRDVal As Integer, ByRef IsEncrypted As Byte, ByRef Msg As Byte,
                           Optional ByVal GetTextContentOnly As Boolean = False, Optional ByRef Ret_TextContent As String = "", Optional ByVal CharLimmit As Integer = Integer.MaxValue,
                           Optional ByVal ParsedFlNameRating As Integer = 0) As Integer

    End Function
#Region "Blip stuff within PAP FKP"

    Private Function read_OfficeArtDggContainer_b(ByRef tmpBytes() As Byte, ByRef ret_foDelayArr() As Int64, ByRef aPicRate() As PicEntry, ByVal OfficeArtDggContainerOffset As Int64,
    ByVal SOURCE_STREAM As Byte, ByRef aBlipOffset As BlipOffsetTable) As Int32

    End Function

    Private Function read_OfficeArtDggContainer_stream(ByRef delayStream As IStream, ByVal currSeekPos As Int64, ByRef aPicRate() As PicEntry, ByVal SOURCE_STREAM As Byte,
                                                         ByRef ret_foDelayArr() As Int64, ByRef aBlipOffset As BlipOffsetTable) As Int32

    End Function
    ''' <summary>
    '''  It is possible for an OfficeArtFBSE record to exist for a BLIP that has no actual image data. In this case, the BLIP is not written as an OfficeArtBStoreContainer item, and the foDelay member is 0xFFFFFFFF.
    ''' </summary>
    ''' <param name="aStream"></param>
    ''' <param name="StopWhenEnufSusp"></param>
    ''' <param name="s_Offset"></param>
    ''' <param name="aPicRate"></param>
    ''' <param name="ret_foDelayArr"></param>
    ''' <param name="aBlipOffset"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Read_BlipStore(ByVal StopWhenEnufSusp As Boolean, ByVal NumBlipsToRead As Integer, ByRef aStream As IStream, ByVal s_Offset As Long, ByRef aPicRate() As PicEntry, ByVal SOURCE_STREAM As Byte,
                                    ByRef ret_foDelayArr() As Int64, ByRef aBlipOffset As BlipOffsetTable) As Int32

    End Function

    Private Sub ProccessTextArray(ByRef tmpBytes() As Byte, ByVal stepNum As Integer, ByRef inlinePicCnt As Integer, ByRef floatingPicCnt As Integer, ByRef OLEobjectCnt As Integer, ByVal RemoveFieldText As Boolean)

    End Sub

    Private Function read_Clx(ByRef tmpBytes() As Byte, ByRef FIBB As FibData, ByRef Pcdt As ClxData, ByVal RgPrc As PrlGroup) As Int32

    End Function

    Private Function Read_Sprm(ByVal Sprm As UInt16) As Int32

    End Function

    Private Function Read_PlcBteChpx(ByRef tmpBytes() As Byte, ByRef aPlcBteChpx As PlcBteChpxTable) As Int32

    End Function

    Private Function Read_ChpxFkp(ByRef aChpxFkp As ChpxFkpTable, ByRef tmpBytes() As Byte) As Int32

    End Function

    Private Function read_PrlElements(ByRef aPRL() As PrlElement, ByRef tmpBytes() As Byte, ByVal StartPos As Integer, ByVal StopPos As Integer) As Int32

    End Function

    Private Function ReadFIB(ByVal pStream As IStream, ByRef fibb As FibData) As Int32

    End Function

    Private Function read_FibRgFcLcb97(ByRef pStream As IStream, ByRef fibb As FibData) As Int32

    End Function

    Private Function lookFor_PICFAndOfficeArtData_structure(ByRef pStream As IStream, ByRef lcb As Integer) As Int32

    End Function

    Private Function Get_OfficeArtFBSE(ByRef tmpBytes() As Byte, ByVal StarPos As Integer, ByRef ret_foDelay As UInt32, ByVal OfficeArtFBSE_recLen As UInt32, ByRef aPicRate() As PicEntry,
    ByVal OfficeArtFBSEOffset As UInt32, ByVal SOURCE_STREAM As Byte, ByRef aBlipOffset As BlipOffsetTable) As Int32

    End Function

    Private Function HasBeenTested(ByRef aBlipOffset As BlipOffsetTable, ByVal SOURCE_STREAM As Byte, ByVal BlipOffset As UInt32) As Boolean
        Return True
    End Function

    Private Function Test_OfficeArtBlip(ByRef tmpBytes() As Byte, ByVal startPos As Integer, ByVal recInstance As UInt16, ByVal recLen As UInt32, ByVal RecType As UInt16, ByVal BlipOffset As UInt32,
    ByRef APicRate() As PicEntry, ByVal SOURCE_STREAM As Byte, ByRef aBlipOffset As BlipOffsetTable) As Int32

    End Function

    Private Function Read_PICandOfficeArt(ByRef pStreamb() As Byte, ByVal PICandOfficeArtOffset As UInt32, ByRef ret_fodelay As UInt32, ByRef APicRate() As PicEntry, ByVal SOURCE_STREAM As Byte,
    ByRef aBlipOffset As BlipOffsetTable) As Int32

    End Function

    Private Function ReadBytesFrom_IStream(ByRef pStream As IStream, ByRef tmpData() As Byte, ByVal NumBytesToRead As Integer) As Int32

    End Function

    Private Function Read_OfficeArtRecordHeader(ByRef pStreamb() As Byte, ByVal startByte As Integer, ByRef recVer As UInt16, ByRef recInstance As UInt16, ByRef recLen As UInt32, ByRef RecType As UInt16) As Int32

    End Function

#End Region
#Region "Structs for formatted disk pages"
    Public Structure FibData 'FIB variables
        Public Identifier As UInt16
        Public Version As UInt16
        Public Language As UInt16
        Public IsEncrypted As Boolean
        Public HasPictures As Boolean
        Public IsTableStream As Boolean
        Public HasFormatting As Boolean
        Public IsComplex As Boolean
        Public IsFastSaved As Boolean
        Public IsExtended As Boolean
        Public TextStartOffset As Integer 'textstart
        Public FootnoteOffset As Integer 'ftntstart
        Public HdrStartOffset As Integer 'hdrstart
        Public HeaderOffset As Integer
        Public MacroOffset As Integer 'macrostart
        Public AnnotationOffset As Integer 'atnstart
        Public FieldOffset As Integer
        Public BookmarkOffset As Integer
        Public ChpxOffset As UInt32
        Public ChpxLength As UInt32
        Public PapxOffset As UInt32
        Public PapxLength As UInt32
        Public ClxOffset As UInt32
        Public ClxLength As UInt32
        Public PicOffset As UInt32
        Public PicLength As UInt32
    End Structure

    ''' <summary>
    ''' Dim inside a Structure declares a Public field. FileName is Nothing, not "", in a new entry.
    ''' </summary>
    Public Structure PicEntry 'Pic Store variables
        Dim Width As Int32
        Dim Height As Int32
        Dim FileName As String ' Arbitrary name to uniquely identify the Obj from others
        Dim DataSize As UInt32
        Dim BlipType As Byte
        Dim Compression As Byte
    End Structure


#End Region

#Region "May be useful"
#Region "Read the pictures (The funtion is slow)"

    Public Structure BlipStoreTable
        Public StreamOffsets() As UInt32 'holds the Offsets of the streams
        Public Entries() As BlipStoreEntry  'Array that holds information about Blip elements
    End Structure
    Public Structure BlipStoreEntry
        Public BlipOffset As UInt32
    End Structure
    Public Structure ShapeIdentity
        Public ShapeId As UInt32 'It is unique to the image specified by the BLIP
        Public IsValid As Boolean
    End Structure
    Public Structure ShapeProperty
        Public IsHeaderRecord As Boolean
        Public Spid As ShapeIdentity
        Public Version As Short
    End Structure

#Region "Libraries"
    Public Structure PrlGroup 'Generic prl group in an SPRM
        Dim Flags As Byte
        Dim Sections() As PrlSection 'the properties themselves PrlElement 
    End Structure

    Public Structure PrlSection 'Generic Property element in a Papx ie a PapxInFkp
        Dim Sprm As Int16
        Dim Elements() As PrlElement
    End Structure

    Public Structure PrlElement
        Dim SprmCode As UInt16 ' Identifies the SPRM ie operation 
        Dim Operand As UInt16
        Dim Value As UInt32
    End Structure
    Public Structure ChpxFkpTable
        Dim FkpOffsets() As UInt32 ' Offsets to element in the FKP 
        Dim Fkps() As ChpxFkpEntry
    End Structure

    Public Structure ChpxFkpEntry
        Dim RunCount As Byte
        Dim Runs() As PrlElement
    End Structure

    Public Structure PlcBteChpxTable
        Dim CpOffsets() As UInt32 ' Character positions in the Range of this Stream
        Dim BteEntries() As BteEntry
    End Structure
    Public Structure BteEntry
        Dim PageNumber As UInt32
    End Structure

    Public Structure ClxData
        Dim PieceOffsets() As UInt32 'character positions of text
        Dim PieceDescriptors() As ShapeProperty
    End Structure

#End Region

    ''' <summary>
    ''' Tries to check if the file is in OLE format. It uses IStorage interface to read the file
    ''' </summary>
    ''' <returns>
    ''' 0 When can not read file
    ''' -2 when the structure of the file is as expected, but it has no pictures,
    ''' -1 the file is as expected contains pictures but no office art files that we can analyse;
    ''' >0 When it has pictures</returns>
    ''' <remarks></remarks>
    Friend Function TestPowerpointPictures(ByVal FileName As String, ByVal test_Content As Boolean, ByVal SkinTestImages As Boolean, ByRef Tot_RUDE_INDS As String, ByRef IsEncrypted As Byte, ByRef Msg As Byte,
    Optional ByVal ParsedContentRating As Integer = 0, Optional ByVal ParsedFlNameRating As Integer = 0) As Integer

    End Function


    Friend Function TestExcelPictures(ByVal FileName As String, ByVal test_Content As Boolean, ByVal SkinTestImages As Boolean, ByRef Tot_RUDE_INDS As String, ByRef IsEncrypted As Byte, ByRef Msg As Byte,
    Optional ByVal ParsedContentRating As Integer = 0, Optional ByVal ParsedFlNameRating As Integer = 0) As Integer

    End Function


#End Region
#Region "Experimental Code"


    Private Function AddToByteArray(ByRef next_DestOffset As Int32, ByRef DestArr() As Byte, ByRef SorceArr() As Byte) As Int32

    End Function

    Private Function OfficeArtDgContainer(ByRef delayStream As IStream, ByVal currSeekPos As Int64, ByRef aPicRate() As PicEntry, ByVal SOURCE_STREAM As Byte) As Int32

    End Function

    Private Function SeekIstream(ByRef aIStream As IStream, ByVal Pos As Int64) As Int64

    End Function

    Private Function Read_Biff_record_header(ByRef pStream As IStream, ByRef Identifier As UInt16, ByRef sz As UInt16) As Int32

    End Function

#End Region

#End Region

#Region "Used for Read Reading PICture and office art"
    ''' <summary>
    ''' Field order follows the native STATPROPSTG: name pointer, PROPID, then a 16-bit VARTYPE in
    ''' PropertyType.
    ''' </summary>
    Friend Structure StatPropStorage
        <MarshalAs(UnmanagedType.LPWStr)> Friend PropertyName As String
        Friend PropertyId As Integer
        Friend PropertyType As Int16
    End Structure

    ''' <summary>
    ''' Overlays the native PROPVARIANT: a 2-byte type tag at 0 and a union at 8. StringPointer and
    ''' FileTimeValue share those bytes, so only the getter that matches VariantType gives a
    ''' meaningful value.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Size:=16)>
    Friend Structure PropVariant
        <FieldOffset(0)> Private VariantType As Int16
        <FieldOffset(8)> Private StringPointer As IntPtr
        <FieldOffset(8)> Private FileTimeValue As Int64

        ''' <summary>
        ''' Meaningful only when VariantType marks a string-pointer variant. For any other type the
        ''' bytes at offset 8 are not a string address.
        ''' </summary>
        Friend Function GetString() As String
            Return GetStringByIntPtr(StringPointer)
        End Function 'GetString

        ''' <summary>
        ''' FileTimeValue is a count of 100-ns FILETIME ticks. A negative or out-of-range count
        ''' throws ArgumentOutOfRangeException, while an empty variant (0) returns the FILETIME
        ''' epoch with no error.
        ''' </summary>
        Friend Function GetDate() As DateTime
            Return DateTime.FromFileTimeUtc(FileTimeValue)
        End Function 'GetDate

        Friend Function GetInteger() As Integer
        End Function 'GetInteger

    End Structure

#Region "Read UnStructured Stream"

#End Region

    <Guid("0000000D-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IEnumStatStg
        Function [Next](ByVal celt As Integer,
          ByRef rgelt As System.Runtime.InteropServices.ComTypes.STATSTG,
          ByRef pceltFetched As Integer) _
          As Integer  'We have to manually declare it as we   have also a method Next() used in sTG
        Function Skip(ByVal celt As Integer) As Integer

        Function Reset() As Integer
        Function Clone(ByRef ppenum As IEnumStatStg) As Integer
    End Interface 'IEnumStatStg

    ''' <summary>
    ''' COM maps these members by slot order, not by name, so never reorder, insert or drop one.
    ''' None of them has PreserveSig, so a failing HRESULT is raised as a COMException rather than
    ''' handed back, and calls need a Try block.
    ''' </summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), ComConversionLoss(),
    Guid("0000000b-0000-0000-c000-000000000046")>
    Public Interface IStorage
        Function CreateStream(ByVal pwcsName As String, ByVal grfMode As Integer, ByVal reserved1 As Integer, ByVal reserved2 As Integer,
                              <Out()> ByRef ppstm As IStream) As Integer
        ''' <summary>
        ''' reserved1 must be IntPtr.Zero and reserved2 must be 0. grfMode for a stream must include
        ''' STGM_SHARE_EXCLUSIVE, or the open fails.
        ''' </summary>
        Function OpenStream(ByVal pwcsName As String, ByVal reserved1 As IntPtr, ByVal grfMode As Integer, ByVal reserved2 As Integer,
                            <Out()> ByRef ppstm As IStream) As Integer
        Function CreateStorage(ByVal pwcsName As String, ByVal grfMode As Integer, ByVal reserved1 As Integer, ByVal reserved2 As Integer,
                               <Out()> ByRef ppstg As IStorage) As Integer
        Function OpenStorage(ByVal pwcsName As String, ByVal pstgPriority As IntPtr, ByVal grfMode As Integer, ByVal snbExclude As IntPtr, ByVal reserved As Integer,
                             <Out()> ByRef ppstg As IStorage) As Integer
        Function CopyTo(ByVal ciidExclude As Integer, ByRef rgiidExclude() As Guid, ByRef snbExclude As IntPtr, ByVal pstgDest As IStorage) As Integer
        Function MoveElementTo(ByVal pwcsName As String, ByVal pstgDest As IStorage, ByVal pwcsNewName As String, ByVal grfFlags As Integer) As Integer
        Function Commit(ByVal grfCommitFlags As Integer) As Integer
        Function Revert() As Integer
        ''' <summary>
        ''' reserved1 and reserved3 must be 0 and reserved2 must be IntPtr.Zero.
        ''' </summary>
        Function EnumElements(ByVal reserved1 As Integer, ByVal reserved2 As IntPtr, ByVal reserved3 As Integer, <Out()> ByRef ppenum As IEnumStatStg) As Integer
        Function DestroyElement(ByVal pwcsName As String) As Integer
        Function RenameElement(ByVal pwcsOldName As String, ByVal pwcsNewName As String) As Integer
        Function SetElementTimes(ByVal pwcsName As String,
                                 ByRef pctime As System.Runtime.InteropServices.ComTypes.FILETIME,
                                 ByRef patime As System.Runtime.InteropServices.ComTypes.FILETIME,
                                 ByRef pmtime As System.Runtime.InteropServices.ComTypes.FILETIME) As Integer
        Function SetClass(ByRef clsid As Guid) As Integer
        Function SetStateBits(ByVal grfStateBits As Integer, ByVal grfMask As Integer) As Integer
        ''' <summary>
        ''' With STATFLAG_DEFAULT the returned pwcsName is allocated by COM and must be freed with
        ''' Marshal.FreeCoTaskMem. STATFLAG_NONAME skips that allocation when the name is not
        ''' needed.
        ''' </summary>
        Function Stat(<Out()> ByRef pstatstg As System.Runtime.InteropServices.ComTypes.STATSTG, ByVal grfStatFlag As Integer) As Integer
    End Interface 'IStorage

    <Guid("0000013B-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
    ComImport()>
    Friend Interface IEnumPropStg 'can not define it private
        <PreserveSig()>
        Function [Next](
            <[In]> ByVal celt As Int32,
            <[Out]> ByVal rgelt As StatStorageData,
            <Out> ByVal pceltFetched As Int32) _
            As Int32 'For Storages with millions files can make this more efficient by reducing number of passes
        <PreserveSig()>
        Function Skip(
            <[In]> ByVal celt As Int32 _
            ) As Int32
        <PreserveSig()>
        Function Reset() As Int32
        <PreserveSig()>
        Function Clone(
            <MarshalAs(UnmanagedType.Interface), Out()> ByVal ppenum As IEnumPropStg _
            ) As Int32
    End Interface 'IEnumPropStg

    <Guid("0000010A-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
ComImport()>
    Public Interface IPersistStorage

        ''' <summary>
        ''' Without PreserveSig, a failing HRESULT from this Sub and from the other Subs here is
        ''' raised as a COMException.
        ''' </summary>
        Sub GetClassID(<Out>
  ByRef pClassID As Guid)

        ''' <summary>
        ''' PreserveSig keeps the HRESULT: 0 means the object changed since it was last saved and 1
        ''' (S_FALSE) means it did not.
        ''' </summary>
        <PreserveSig()>
        Function IsDirty() As Integer

        Sub InitNew(ByVal pstg As IntPtr)

        ''' <summary>
        ''' PreserveSig is set, so a load failure comes back as a negative return value and no
        ''' exception is raised.
        ''' </summary>
        <PreserveSig()>
        Function Load(ByVal pstg As IStorage) As Integer

        Sub Save(ByVal pStgSave As IntPtr,
  ByVal fSameAsLoad As Boolean)

        Sub SaveCompleted(ByVal pStgNew As IntPtr)

        Sub HandsOffStorage()

    End Interface 'IPersistStorage
#End Region

    'They're PROPIDs and PROPVARIANT structures, the former enumerated in propkey.h and the latter defined in propidl.h

    <Guid("00000138-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
    ComImport()>
    Friend Interface IPropertyStorage
        ''' <summary>
        ''' rgpspec and rgpropvar each marshal a single element, so cpspec must be 1. A return of 1
        ''' (S_FALSE) means the property is absent, not that the call failed, and string or blob
        ''' data the call allocates in the PROPVARIANT must be freed with PropVariantClear.
        ''' </summary>
        <PreserveSig()>
        Function ReadMultiple(<[In]> ByVal cpspec As Integer,
                              <[In], Out, MarshalAs(UnmanagedType.Struct)> ByRef rgpspec As PropSpec,
                              <[In], Out, MarshalAs(UnmanagedType.Struct)> ByRef rgpropvar As PropVariant) As Integer

        <PreserveSig()>
        Function WriteMultiple(<[In]> ByVal cpspec As Integer,
                               <[In], Out, MarshalAs(UnmanagedType.Struct)> ByRef rgpspec As PropSpec,
                               <[In], Out>
                               ByRef rgpropvar As Object,
                               <[In]> ByVal propidNameFirst As Integer) As Integer

        <PreserveSig()>
        Function DeleteMultiple(<[In]> ByVal cpspec As Integer,
                                <[In]> ByVal rgpspec As PropSpec) As Integer

        <PreserveSig()>
        Function ReadPropertyNames(<[In]> ByVal cpropid As Integer,
                                   <[In]> ByVal rgpropid As Integer,
                                   <Out, MarshalAs(UnmanagedType.LPWStr)> ByVal rglpwstrName As String) As Integer

        <PreserveSig()>
        Function WritePropertyNames(<[In]> ByVal cpropid As Integer,
                                    <[In]> ByVal rgpropid As Integer,
                                    <[In], MarshalAs(UnmanagedType.LPWStr)> ByVal rglpwstrName As String) As Integer

        <PreserveSig()>
        Function DeletePropertyNames(<[In]> ByVal cpropid As Integer,
                                     <[In]> ByVal rgpropid As Integer) As Integer

        <PreserveSig()>
        Function Commit(<[In]> ByVal grfCommitFlags As CommitFlags) As Integer

        <PreserveSig()>
        Function Revert() As Integer

        <PreserveSig()>
        Function [Enum](<Out, MarshalAs(UnmanagedType.Interface)> ByRef ppenum As IEnumPropSetStg) As Integer

        <PreserveSig()>
        Function SetTimes(<[In]> ByVal pctime As System.Runtime.InteropServices.ComTypes.FILETIME,
                          <[In]> ByVal patime As System.Runtime.InteropServices.ComTypes.FILETIME,
                          <[In]> ByVal pmtime As System.Runtime.InteropServices.ComTypes.FILETIME) As Integer

        <PreserveSig()>
        Function SetClass(<[In]> ByVal clsid As Guid) As Integer

        <PreserveSig()>
        Function Stat(<Out()> ByVal pstatpsstg As StatStorageData) As Integer

    End Interface 'IPropertyStorage

    ''' <summary>
    ''' Marshaled in declared order, so each field takes its native bytes by position and reordering
    ''' fields changes what lands in each one.
    ''' </summary>
    Friend Structure StatStorageData
        Friend ClassId As Guid
        Friend Signature As Guid
        Friend Attributes As Integer
        Friend CreationTime As Long 'Date and time when this property set was created  FILETIME 8 bytes
        Friend ModifiedTime As Long 'Date and time when this property set was last modified FILETIME 8 bytes
        Friend AccessedTime As Long
        Friend StreamSize As Int32
    End Structure

    ''' <summary>
    ''' LowValue is the kind selector for the two fields that overlap at offset 4. 1 means HighValue
    ''' holds a PROPID and 0 means PointerValue holds a string pointer.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Friend Structure PropSpec
        <FieldOffset(0)>
        Friend LowValue As Integer
        <FieldOffset(4)>
        Friend HighValue As Integer
        <FieldOffset(4)>
        Friend PointerValue As IntPtr
    End Structure
    <Guid("00000139-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
    ComImport()>
    Friend Interface IEnumPropSetStg
        ''' <summary>
        ''' Returns 1 (S_FALSE) when fewer than celt items were fetched, which marks the end of the
        ''' enumeration. Only one ByRef element slot is marshaled, so celt must be 1.
        ''' </summary>
        <PreserveSig()>
        Function [Next](<[In]> ByVal celt As Integer, <Out()> ByRef rgelt As StatPropStorage,
                       <Out()> ByRef pceltFetched As Integer) As Integer
        <PreserveSig()>
        Function Skip(<[In]> ByVal celt As Integer) As Integer
        <PreserveSig()>
        Function Reset() As Integer
        <PreserveSig()>
        Function Clone(<Out(), MarshalAs(UnmanagedType.Interface)> ByRef ppenum As IEnumPropSetStg) As Integer
    End Interface 'IEnumPropSetStg

    <Guid("0000013A-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
    ComImport()>
    Friend Interface IPropertySetStorage
        <PreserveSig()>
        Function Create(
            <[In], MarshalAs(UnmanagedType.Struct)>
            ByRef rfmtid As Guid,
            <[In], MarshalAs(UnmanagedType.Struct)>
            ByRef pclsid As Guid,
            <[In]>
            ByVal grfFlags As Integer,
            <[In]>
            ByVal grfMode As StorageMode,
            <Out(), MarshalAs(UnmanagedType.Interface)>
            ByRef ppProgStg As IPropertyStorage) _
            As Integer

        ''' <summary>
        ''' Returns STG_E_FILENOTFOUND when the storage holds no property set with this format ID.
        ''' That is the normal result for a document without that section and should not be treated
        ''' as a corrupt file.
        ''' </summary>
        <PreserveSig()>
        Function Open(<[In], MarshalAs(UnmanagedType.Struct)> ByRef rfmtid As Guid, <[In]> ByVal grfMode As StorageMode,
        <Out(), MarshalAs(UnmanagedType.Interface)> ByRef ppProgStg As IPropertyStorage) As Integer

        <PreserveSig()>
        Function Delete(<[In]> ByRef rfmtid As Guid) As Integer

        <PreserveSig()>
        Function [Enum](<Out(), MarshalAs(UnmanagedType.Interface)> ByVal ppenum As IEnumPropStg) As Integer

    End Interface 'IPropertySetStorage
#End Region

End Module
End Namespace
