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
    ''' <returns>0 for a Word, Excel or PowerPoint file (FL_TYPE tells which); for an embedded
    ''' file (Ole10Native), the rating of its own test; ERR_ENCRYPTED for an encrypted package;
    ''' otherwise ERR_UNREADABLE</returns>
    ''' <remarks></remarks>
    Friend Function Test_OLeNativeCompound(ByVal FileName As String, ByVal tmp_area As String, ByVal SkinTestImages As Boolean, ByVal SkinTestVids As Boolean, ByVal test_fl_names As Boolean, ByRef FL_TYPE As Byte,
    ByRef CATA_TYPE As Byte, ByRef RUDE_INDS As String, ByRef SUSP_META_VAL As Integer, Optional ByVal ChangeFoundKey As Boolean = False) As Integer
        Dim stg As IStorage = Nothing, msg As Byte
        Dim opened As Integer = OpenCompound(FileName, msg, stg)
        If opened < 0 Then Return opened
        Try
            SUSP_META_VAL = App.TextExtraction.Test_Keywords(Read_SummaryInformation(stg), RUDE_INDS)
            If ReadStream(stg, "EncryptedPackage", 8) IsNot Nothing Then Return ERR_ENCRYPTED
            For Each kind As String() In New String()() {New String() {"WordDocument", "doc"}, New String() {"Workbook", "xls"}, New String() {"Book", "xls"}, New String() {"PowerPoint Document", "ppt"}}
                If ReadStream(stg, kind(0), 8) Is Nothing Then Continue For
                FL_TYPE = App.MediaTypes.Get_Type_From_Extension(kind(1))
                CATA_TYPE = App.MediaTypes.mediaTypeConst(FL_TYPE)
                Return 0
            Next
            ' An embedded file: total size (4), flags (2), its name, its source path, 4 more bytes,
            ' a temp path with its length (4), then the data with its length (4).
            Dim native As Byte() = ReadStream(stg, ChrW(1) & "Ole10Native", MAX_OLE_STREAM_TO_READ)
            If native Is Nothing OrElse native.Length < 8 Then Return App.TextExtraction.ERR_UNREADABLE
            Dim nameStart As Byte() = native.Skip(6).Take(2).ToArray()
            Dim charSize As Integer = DetectUni_orAscii_filename(nameStart)
            Dim name As String = ReadZeroTerminated(native, 6, charSize)
            Dim pos As Integer = 6 + (name.Length + 1) * charSize
            pos += (ReadZeroTerminated(native, pos, charSize).Length + 1) * charSize + 4
            If pos + 4 > native.Length Then Return App.TextExtraction.ERR_UNREADABLE
            pos += 4 + BitConverter.ToInt32(native, pos)
            If pos < 0 OrElse pos + 4 > native.Length Then Return App.TextExtraction.ERR_UNREADABLE
            Dim dataLen As Integer = Math.Min(BitConverter.ToInt32(native, pos), native.Length - pos - 4)
            name = Replace_Illegal_For_File(Path.GetFileName(name.Replace("\"c, "/"c)))
            If test_fl_names Then SUSP_META_VAL += App.TextExtraction.Test_Keywords(name, RUDE_INDS)
            FL_TYPE = App.MediaTypes.Get_Type_From_FileName(name)
            CATA_TYPE = App.MediaTypes.mediaTypeConst(FL_TYPE)
            Dim tmpFile As String = Path.Combine(tmp_area, Guid.NewGuid().ToString("N") & "_" & name)
            File.WriteAllBytes(tmpFile, native.Skip(pos + 4).Take(Math.Max(0, dataLen)).ToArray())
            Try
                Dim err As String = ""
                Select Case CATA_TYPE
                    Case DirectShowFilters.MediaKind.HT_MEDIA_TYPE_IMG
                        If SkinTestImages Then Return Math.Max(0, HyperTest_1.ZVidSkinImgLm.VidSkinImgOb32.Test_SKinDoc32(tmpFile, err))
                    Case DirectShowFilters.MediaKind.HT_MEDIA_TYPE_VID
                        If SkinTestVids Then Return Math.Max(0, HyperTest_1.ZVidSkinImgLm.VidSkinImgOb32.Test_SKinDoc32(tmpFile, err))
                    Case DirectShowFilters.MediaKind.HT_MEDIA_TYPE_DOC
                        Return Math.Max(0, HyperTest_1.AnDocSkinImgLm.AnDocSkinImgOb32.Test_SKinDoc32(tmpFile, err))
                End Select
                Return 0
            Finally
                File.Delete(tmpFile)
            End Try
        Finally
            ReleaseCom(stg)
        End Try

    End Function

    Private Function DetectUni_orAscii_filename(ByRef tmpData() As Byte) As Integer
        ' 2 when the name is UTF-16 (a character, then a zero byte), else 1.
        If tmpData IsNot Nothing AndAlso tmpData.Length >= 2 AndAlso tmpData(0) <> 0 AndAlso tmpData(1) = 0 Then Return 2
        Return 1

    End Function

    ''' <summary>
    ''' We replace all illegal chars for filename with empty string
    ''' </summary>
    ''' <param name="encString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Replace_Illegal_For_File(ByVal encString As String) As String
        Return String.Concat(If(encString, "").Where(Function(c) Not Path.GetInvalidFileNameChars().Contains(c) AndAlso c <> "\"c AndAlso c <> ":"c))

    End Function

    ''' <summary>
    ''' The zero-terminated string at pos, of one-byte (ANSI) or two-byte (UTF-16) characters.
    ''' </summary>
    Private Function ReadZeroTerminated(ByRef tmpData() As Byte, ByVal pos As Integer, ByVal charSize As Integer) As String
        Dim endPos As Integer = pos
        Do While endPos + charSize <= tmpData.Length AndAlso (tmpData(endPos) <> 0 OrElse (charSize = 2 AndAlso tmpData(endPos + 1) <> 0))
            endPos += charSize
        Loop
        Return If(charSize = 2, System.Text.Encoding.Unicode, System.Text.Encoding.Default).GetString(tmpData, pos, endPos - pos)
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
        Dim stg As IStorage = Nothing
        Dim opened As Integer = OpenCompound(FileName, Msg, stg)
        If opened < 0 Then Return opened
        Try
            Dim wordStream As IStream = OpenStreamOf(stg, "WordDocument")
            Dim fibb As New FibData()
            If wordStream Is Nothing OrElse ReadFIB(wordStream, fibb) < 0 Then
                Msg = App.TextExtraction.DOC_MSG_UNREADABLE
                Return App.TextExtraction.ERR_UNREADABLE
            End If
            If fibb.IsEncrypted Then
                IsEncrypted = 1
                If Not GetTextContentOnly Then Return 0
            End If
            Dim docBytes As Byte() = Nothing
            SeekIstream(wordStream, 0)
            ReadBytesFrom_IStream(wordStream, docBytes, MAX_OLE_STREAM_TO_READ)
            Dim tableBytes As Byte() = ReadStream(stg, If(fibb.IsTableStream, "1Table", "0Table"), MAX_OLE_STREAM_TO_READ)
            Dim pieces As New ClxData()
            If tableBytes IsNot Nothing AndAlso read_Clx(tableBytes, fibb, pieces, New PrlGroup()) > 0 Then
                Dim text As String = Read_PieceText(docBytes, pieces, CharLimmit)
                If GetTextContentOnly Then
                    Ret_TextContent = text
                    Return 0
                End If
                If test_Content Then ContentWRDVal += App.TextExtraction.Test_Keywords(text, Tot_RUDE_INDS)
            End If
            If Not SkinTestImages OrElse GetTextContentOnly Then Return 0

            ' The blip store of the table stream's OfficeArt content, its blips in the WordDocument
            ' stream at their foDelay, then the PICF blocks of the Data stream.
            Dim blips As New BlipOffsetTable()
            ResetArraysAndCounters(blips)
            Dim picRate As PicEntry() = {}
            Dim best As Integer = 0
            If tableBytes IsNot Nothing AndAlso fibb.PicLength > 0 Then
                Dim foDelays As Int64() = {}
                best = Math.Max(best, read_OfficeArtDggContainer_b(tableBytes, foDelays, picRate, fibb.PicOffset, CT_STREAM, blips))
                For Each foDelay As Int64 In foDelays
                    If foDelay < docBytes.Length Then best = Math.Max(best, Test_BlipAt(docBytes, CInt(foDelay), picRate, WordDocument_Stream, blips))
                Next
            End If
            Dim dataStream As IStream = OpenStreamOf(stg, "Data")
            If dataStream IsNot Nothing Then
                Dim dataBytes As Byte() = Nothing
                ReadBytesFrom_IStream(dataStream, dataBytes, MAX_DATA_STREAM_TO_READ)
                SeekIstream(dataStream, 0)
                Dim lcb As Integer
                Do
                    Dim picfPos As Integer = lookFor_PICFAndOfficeArtData_structure(dataStream, lcb)
                    If picfPos < 0 Then Exit Do
                    Dim foDelay As UInt32
                    best = Math.Max(best, Read_PICandOfficeArt(dataBytes, CUInt(picfPos), foDelay, picRate, Data_Stream, blips))
                    If foDelay <> NO_FO_OFFSET AndAlso foDelay < docBytes.Length Then best = Math.Max(best, Test_BlipAt(docBytes, CInt(foDelay), picRate, WordDocument_Stream, blips))
                    SeekIstream(dataStream, CLng(picfPos) + lcb)
                Loop
                ReleaseCom(dataStream)
            End If
            ReleaseCom(wordStream)
            Return best
        Finally
            ReleaseCom(stg)
        End Try

    End Function
#Region "Blip stuff within PAP FKP"

    Private Function read_OfficeArtDggContainer_b(ByRef tmpBytes() As Byte, ByRef ret_foDelayArr() As Int64, ByRef aPicRate() As PicEntry, ByVal OfficeArtDggContainerOffset As Int64,
    ByVal SOURCE_STREAM As Byte, ByRef aBlipOffset As BlipOffsetTable) As Int32
        ' The highest skin percentage of the blips in the container's blip store (-1 for none);
        ' ret_foDelayArr gets the foDelay of each FBSE whose blip lies in the delay stream.
        Dim recVer, recInstance, recType As UInt16, recLen As UInt32
        Dim pos As Long = OfficeArtDggContainerOffset
        If Read_OfficeArtRecordHeader(tmpBytes, CInt(pos), recVer, recInstance, recLen, recType) < 0 OrElse recType <> &HF000 Then Return -1
        Dim containerEnd As Long = Math.Min(tmpBytes.Length, pos + 8 + recLen)
        Dim foDelays As New List(Of Int64)
        Dim best As Integer = -1
        pos += 8
        Do While pos + 8 <= containerEnd AndAlso Read_OfficeArtRecordHeader(tmpBytes, CInt(pos), recVer, recInstance, recLen, recType) > 0
            If recType = RT_BStoreContainer Then best = Math.Max(best, Test_FileBlocks(tmpBytes, pos + 8, Math.Min(containerEnd, pos + 8 + recLen), foDelays, aPicRate, SOURCE_STREAM, aBlipOffset))
            pos += 8 + recLen
        Loop
        ret_foDelayArr = foDelays.ToArray()
        Return best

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
        ' Drops the special characters (picture anchors are counted) and, with RemoveFieldText,
        ' the field codes between a field's begin (0x13) and its separator (0x14).
        Dim kept As New List(Of Byte)(tmpBytes.Length)
        Dim fields As New Stack(Of Boolean) ' True while in a field's code
        For i As Integer = 0 To tmpBytes.Length - stepNum Step stepNum
            Dim ch As Integer = If(stepNum = 2, BitConverter.ToUInt16(tmpBytes, i), tmpBytes(i))
            Select Case ch
                Case &H13
                    fields.Push(True)
                Case &H14
                    If fields.Count > 0 Then fields.Pop() : fields.Push(False)
                Case &H15
                    If fields.Count > 0 Then fields.Pop()
                Case &H1
                    inlinePicCnt += 1
                Case &H8
                    floatingPicCnt += 1
                Case Else
                    If RemoveFieldText AndAlso fields.Contains(True) Then Continue For
                    If ch = &H7 OrElse ch = &HB OrElse ch = &HC Then ch = &H20
                    kept.Add(CByte(ch And &HFF))
                    If stepNum = 2 Then kept.Add(CByte(ch >> 8))
            End Select
        Next
        tmpBytes = kept.ToArray()

    End Sub

    Private Function read_Clx(ByRef tmpBytes() As Byte, ByRef FIBB As FibData, ByRef Pcdt As ClxData, ByVal RgPrc As PrlGroup) As Int32
        ' Skips the Prc records (0x01) to the Pcdt (0x02): its PlcPcd gives the pieces' character
        ' positions, and each Pcd's fc (bit 30: compressed) is kept in PieceDescriptors().Spid.ShapeId.
        Dim pos As Long = FIBB.ClxOffset
        Dim clxEnd As Long = Math.Min(tmpBytes.Length, pos + FIBB.ClxLength)
        Do While pos + 3 <= clxEnd AndAlso tmpBytes(CInt(pos)) = 1
            pos += 3 + BitConverter.ToInt16(tmpBytes, CInt(pos + 1))
        Loop
        If pos + 5 > clxEnd OrElse tmpBytes(CInt(pos)) <> 2 Then Return -1
        Dim lcb As Integer = BitConverter.ToInt32(tmpBytes, CInt(pos + 1))
        Dim count As Integer = (lcb - 4) \ 12
        If count <= 0 OrElse pos + 5 + lcb > tmpBytes.Length Then Return -1
        ReDim Pcdt.PieceOffsets(count)
        ReDim Pcdt.PieceDescriptors(count - 1)
        For i As Integer = 0 To count
            Pcdt.PieceOffsets(i) = BitConverter.ToUInt32(tmpBytes, CInt(pos + 5 + i * 4))
        Next
        For i As Integer = 0 To count - 1
            Pcdt.PieceDescriptors(i).Spid.ShapeId = BitConverter.ToUInt32(tmpBytes, CInt(pos + 5 + (count + 1) * 4 + i * 8 + 2))
            Pcdt.PieceDescriptors(i).Spid.IsValid = True
        Next
        Return count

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
        ' The FibBase: identifier, nFib, lid and the flags (fComplex, fHasPic, fEncrypted, fWhichTblStm).
        Dim fibBase As Byte() = Nothing
        SeekIstream(pStream, 0)
        If ReadBytesFrom_IStream(pStream, fibBase, 32) < 32 Then Return -1
        fibb.Identifier = BitConverter.ToUInt16(fibBase, 0)
        fibb.Version = BitConverter.ToUInt16(fibBase, 2)
        fibb.Language = BitConverter.ToUInt16(fibBase, 6)
        Dim flags As UInt16 = BitConverter.ToUInt16(fibBase, 10)
        fibb.IsComplex = (flags And &H4) <> 0
        fibb.HasPictures = (flags And &H8) <> 0
        fibb.IsEncrypted = (flags And &H100) <> 0
        fibb.IsTableStream = (flags And &H200) <> 0
        If fibb.Identifier <> &HA5EC Then Return -1
        Return read_FibRgFcLcb97(pStream, fibb)

    End Function

    Private Function read_FibRgFcLcb97(ByRef pStream As IStream, ByRef fibb As FibData) As Int32
        ' After the FibBase come csw and fibRgW, cslw and fibRgLw, then cbRgFcLcb and the fc/lcb
        ' pairs: PlcfBteChpx is pair 12, PlcfBtePapx 13, Clx 33 and DggInfo 50.
        Dim count As Byte() = Nothing
        Dim pos As Long = 32
        For Each itemSize As Integer In {2, 4}
            SeekIstream(pStream, pos)
            If ReadBytesFrom_IStream(pStream, count, 2) < 2 Then Return -1
            pos += 2 + BitConverter.ToUInt16(count, 0) * itemSize
        Next
        SeekIstream(pStream, pos)
        If ReadBytesFrom_IStream(pStream, count, 2) < 2 OrElse BitConverter.ToUInt16(count, 0) < 51 Then Return -1
        Dim pairs As Byte() = Nothing
        If ReadBytesFrom_IStream(pStream, pairs, 51 * 8) < 51 * 8 Then Return -1
        fibb.ChpxOffset = BitConverter.ToUInt32(pairs, 12 * 8) : fibb.ChpxLength = BitConverter.ToUInt32(pairs, 12 * 8 + 4)
        fibb.PapxOffset = BitConverter.ToUInt32(pairs, 13 * 8) : fibb.PapxLength = BitConverter.ToUInt32(pairs, 13 * 8 + 4)
        fibb.ClxOffset = BitConverter.ToUInt32(pairs, 33 * 8) : fibb.ClxLength = BitConverter.ToUInt32(pairs, 33 * 8 + 4)
        fibb.PicOffset = BitConverter.ToUInt32(pairs, 50 * 8) : fibb.PicLength = BitConverter.ToUInt32(pairs, 50 * 8 + 4)
        Return 0

    End Function

    Private Function lookFor_PICFAndOfficeArtData_structure(ByRef pStream As IStream, ByRef lcb As Integer) As Int32
        ' The offset of the next PICF block from the stream's position (lcb its size), or -1.
        Dim posPtr As IntPtr = Marshal.AllocCoTaskMem(8)
        Dim start As Long
        Try
            pStream.Seek(0, STREAM_SEEK_CUR, posPtr)
            start = Marshal.ReadInt64(posPtr)
        Finally
            Marshal.FreeCoTaskMem(posPtr)
        End Try
        Dim rest As Byte() = Nothing
        ReadBytesFrom_IStream(pStream, rest, CInt(Math.Max(0, MAX_DATA_STREAM_TO_READ - start)))
        For i As Integer = 0 To rest.Length - &H44
            Dim size As Integer = BitConverter.ToInt32(rest, i), mm As Int16 = BitConverter.ToInt16(rest, i + 6)
            If BitConverter.ToUInt16(rest, i + 4) = &H44 AndAlso size >= &H44 AndAlso size <= rest.Length - i AndAlso (mm = MM_SHAPE OrElse mm = MM_SHAPEFILE) Then
                lcb = size
                Return CInt(start + i)
            End If
        Next
        Return -1

    End Function

    Private Function Get_OfficeArtFBSE(ByRef tmpBytes() As Byte, ByVal StarPos As Integer, ByRef ret_foDelay As UInt32, ByVal OfficeArtFBSE_recLen As UInt32, ByRef aPicRate() As PicEntry,
    ByVal OfficeArtFBSEOffset As UInt32, ByVal SOURCE_STREAM As Byte, ByRef aBlipOffset As BlipOffsetTable) As Int32
        ' The FBSE's blip when it is embedded after the name; else its foDelay goes to ret_foDelay.
        ret_foDelay = NO_FO_OFFSET
        If StarPos < 0 OrElse StarPos + 36 > tmpBytes.Length Then Return -1
        Dim embedded As Long = StarPos + 36 + tmpBytes(StarPos + 33)
        If BitConverter.ToUInt32(tmpBytes, StarPos + 20) > 0 AndAlso embedded + 8 <= StarPos + OfficeArtFBSE_recLen Then Return Test_BlipAt(tmpBytes, CInt(embedded), aPicRate, SOURCE_STREAM, aBlipOffset)
        ret_foDelay = BitConverter.ToUInt32(tmpBytes, StarPos + 28)
        Return -1

    End Function

    ''' <summary>
    ''' True when the blip at this offset of this stream was tested before; else it is recorded as tested.
    ''' </summary>
    Private Function HasBeenTested(ByRef aBlipOffset As BlipOffsetTable, ByVal SOURCE_STREAM As Byte, ByVal BlipOffset As UInt32) As Boolean
        With aBlipOffset
            Select Case SOURCE_STREAM
                Case CT_STREAM : Return SeenBefore(.PrimaryCount, .PrimaryOffsets, BlipOffset)
                Case Data_Stream : Return SeenBefore(.SecondaryCount, .SecondaryOffsets, BlipOffset)
                Case WordDocument_Stream : Return SeenBefore(.TertiaryCount, .TertiaryOffsets, BlipOffset)
                Case SummaryInfo_Stream : Return SeenBefore(.QuaternaryCount, .QuaternaryOffsets, BlipOffset)
                Case Else : Return SeenBefore(.QuinaryCount, .QuinaryOffsets, BlipOffset)
            End Select
        End With
    End Function

    Private Function Test_OfficeArtBlip(ByRef tmpBytes() As Byte, ByVal startPos As Integer, ByVal recInstance As UInt16, ByVal recLen As UInt32, ByVal RecType As UInt16, ByVal BlipOffset As UInt32,
    ByRef APicRate() As PicEntry, ByVal SOURCE_STREAM As Byte, ByRef aBlipOffset As BlipOffsetTable) As Int32
        ' A blip is tested once per stream and offset. JPEG, PNG, DIB and TIFF blips are decoded
        ' from memory and skin-tested; metafiles are only counted. Returns the skin percentage, or -1.
        If HasBeenTested(aBlipOffset, SOURCE_STREAM, BlipOffset) Then Return -1
        Dim entry As New PicEntry With {.FileName = "blip" & SOURCE_STREAM & "_" & BlipOffset, .DataSize = recLen, .BlipType = CByte(Math.Max(0, CInt(RecType) - RT_BlipFirst))}
        If APicRate Is Nothing Then APicRate = {}
        ReDim Preserve APicRate(APicRate.Length)
        Dim skinPerc As Integer = -1
        Select Case RecType
            Case RT_BlipJPEG, RT_BlipJPEGCMYK, RT_BlipPNG, RT_BlipDIB, RT_BlipTIFF
                ' One or two 16-byte UIDs (two for the odd instance), then a tag byte, then the picture.
                Dim headerLen As Integer = If((recInstance And 1) = 1, 33, 17)
                Dim dataLen As Long = Math.Min(CLng(recLen) - headerLen, tmpBytes.Length - CLng(startPos) - headerLen)
                If dataLen <= 0 Then Exit Select
                Dim picture As Byte() = tmpBytes.Skip(startPos + headerLen).Take(CInt(dataLen)).ToArray()
                If RecType = RT_BlipDIB AndAlso dataLen >= 40 Then
                    ' A DIB has no file header: BM, the size, 4 reserved bytes, the offset of the pixels.
                    Dim bitCount As Integer = BitConverter.ToUInt16(picture, 14), colours As Integer = BitConverter.ToInt32(picture, 32)
                    If colours = 0 AndAlso bitCount <= 8 Then colours = 1 << bitCount
                    Dim pixelsAt As Integer = 14 + BitConverter.ToInt32(picture, 0) + colours * 4 + If(BitConverter.ToInt32(picture, 16) = 3 AndAlso BitConverter.ToInt32(picture, 0) = 40, 12, 0)
                    picture = {CByte(AscW("B"c)), CByte(AscW("M"c))}.Concat(BitConverter.GetBytes(picture.Length + 14)).Concat(New Byte(3) {}).Concat(BitConverter.GetBytes(pixelsAt)).Concat(picture).ToArray()
                End If
                Try
                    Using img As System.Drawing.Image = System.Drawing.Image.FromStream(New MemoryStream(picture)), bm As New System.Drawing.Bitmap(img)
                        Dim tp As Byte, meta As String = ""
                        skinPerc = SkinScanning.SkinScan_via_dotnet_GdiPlus(entry.FileName, entry.Width, entry.Height, tp, False, meta, bm)
                    End Using
                Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is ExternalException
                    skinPerc = -1
                End Try
        End Select
        APicRate(APicRate.Length - 1) = entry
        Return skinPerc

    End Function

    Private Function Read_PICandOfficeArt(ByRef pStreamb() As Byte, ByVal PICandOfficeArtOffset As UInt32, ByRef ret_fodelay As UInt32, ByRef APicRate() As PicEntry, ByVal SOURCE_STREAM As Byte,
    ByRef aBlipOffset As BlipOffsetTable) As Int32
        ' A PICF (lcb, cbHeader 0x44, mfpf.mm 0x64 or 0x66), the picture's name for MM_SHAPEFILE,
        ' the shape container, then the FBSE records or blips of the picture. ret_fodelay gets the
        ' foDelay of an FBSE whose blip lies in the WordDocument stream.
        ret_fodelay = NO_FO_OFFSET
        Dim pos As Long = PICandOfficeArtOffset
        If pos + &H44 > pStreamb.Length Then Return -1
        Dim lcb As Integer = BitConverter.ToInt32(pStreamb, CInt(pos)), mm As Int16 = BitConverter.ToInt16(pStreamb, CInt(pos + 6))
        If BitConverter.ToUInt16(pStreamb, CInt(pos + 4)) <> &H44 OrElse lcb < &H44 OrElse (mm <> MM_SHAPE AndAlso mm <> MM_SHAPEFILE) Then Return -1
        Dim blockEnd As Long = Math.Min(pStreamb.Length, pos + lcb)
        pos += &H44
        If mm = MM_SHAPEFILE AndAlso pos < blockEnd Then pos += 1 + pStreamb(CInt(pos))
        Dim recVer, recInstance, recType As UInt16, recLen As UInt32
        If Read_OfficeArtRecordHeader(pStreamb, CInt(pos), recVer, recInstance, recLen, recType) < 0 OrElse recType <> &HF004 Then Return -1
        Dim foDelays As New List(Of Int64)
        Dim best As Integer = Test_FileBlocks(pStreamb, pos + 8 + recLen, blockEnd, foDelays, APicRate, SOURCE_STREAM, aBlipOffset)
        If foDelays.Count > 0 Then ret_fodelay = CUInt(foDelays.Last())
        Return best

    End Function

    Private Function ReadBytesFrom_IStream(ByRef pStream As IStream, ByRef tmpData() As Byte, ByVal NumBytesToRead As Integer) As Int32
        ' Reads up to NumBytesToRead bytes (no more than the stream holds) from the stream's
        ' position; tmpData holds what was read.
        Dim stat As ComTypes.STATSTG
        pStream.Stat(stat, STATFLAG_NONAME)
        NumBytesToRead = CInt(Math.Min(NumBytesToRead, stat.cbSize))
        If NumBytesToRead <= 0 Then
            tmpData = {}
            Return 0
        End If
        ReDim tmpData(NumBytesToRead - 1)
        Dim readPtr As IntPtr = Marshal.AllocCoTaskMem(4)
        Try
            pStream.Read(tmpData, NumBytesToRead, readPtr)
            Dim count As Integer = Marshal.ReadInt32(readPtr)
            If count < NumBytesToRead Then ReDim Preserve tmpData(count - 1)
            Return count
        Finally
            Marshal.FreeCoTaskMem(readPtr)
        End Try

    End Function

    Private Function Read_OfficeArtRecordHeader(ByRef pStreamb() As Byte, ByVal startByte As Integer, ByRef recVer As UInt16, ByRef recInstance As UInt16, ByRef recLen As UInt32, ByRef RecType As UInt16) As Int32
        ' The 8-byte OfficeArt record header: recVer (4 bits), recInstance (12 bits), recType, recLen.
        If startByte < 0 OrElse startByte + 8 > pStreamb.Length Then Return -1
        Dim verInstance As UInt16 = BitConverter.ToUInt16(pStreamb, startByte)
        recVer = CUShort(verInstance And &HF)
        recInstance = CUShort(verInstance >> 4)
        RecType = BitConverter.ToUInt16(pStreamb, startByte + 2)
        recLen = BitConverter.ToUInt32(pStreamb, startByte + 4)
        Return 8

    End Function


    ''' <summary>
    ''' True when the offset is in the list already; else it is added.
    ''' </summary>
    Private Function SeenBefore(ByRef count As Integer, ByRef offsets() As UInt32, ByVal offset As UInt32) As Boolean
        If offsets Is Nothing Then ReDim offsets(0)
        For i As Integer = 0 To count - 1
            If offsets(i) = offset Then Return True
        Next
        If count >= offsets.Length Then ReDim Preserve offsets(count * 2)
        offsets(count) = offset
        count += 1
        Return False
    End Function

    ''' <summary>
    ''' Tests the FBSE records and blips from pos to blockEnd; the foDelay of each FBSE whose blip
    ''' lies in the delay stream goes to foDelays. Returns the highest skin percentage, or -1.
    ''' </summary>
    Private Function Test_FileBlocks(ByRef tmpBytes() As Byte, ByVal pos As Long, ByVal blockEnd As Long, ByVal foDelays As List(Of Int64), ByRef aPicRate() As PicEntry, ByVal SOURCE_STREAM As Byte, ByRef aBlipOffset As BlipOffsetTable) As Integer
        Dim recVer, recInstance, recType As UInt16, recLen As UInt32
        Dim best As Integer = -1
        Do While pos + 8 <= blockEnd AndAlso Read_OfficeArtRecordHeader(tmpBytes, CInt(pos), recVer, recInstance, recLen, recType) > 0
            If recType = RT_FBSE Then
                Dim foDelay As UInt32
                best = Math.Max(best, Get_OfficeArtFBSE(tmpBytes, CInt(pos + 8), foDelay, recLen, aPicRate, CUInt(pos), SOURCE_STREAM, aBlipOffset))
                If foDelay <> NO_FO_OFFSET Then foDelays.Add(foDelay)
            Else
                best = Math.Max(best, Test_BlipAt(tmpBytes, CInt(pos), aPicRate, SOURCE_STREAM, aBlipOffset))
            End If
            pos += 8 + recLen
        Loop
        Return best
    End Function

    ''' <summary>
    ''' Tests the blip record at pos (its header included); -1 when no blip stands there.
    ''' </summary>
    Private Function Test_BlipAt(ByRef tmpBytes() As Byte, ByVal pos As Integer, ByRef aPicRate() As PicEntry, ByVal SOURCE_STREAM As Byte, ByRef aBlipOffset As BlipOffsetTable) As Integer
        Dim recVer, recInstance, recType As UInt16, recLen As UInt32
        If Read_OfficeArtRecordHeader(tmpBytes, pos, recVer, recInstance, recLen, recType) < 0 OrElse recType < RT_BlipFirst OrElse recType > &HF117 Then Return -1
        Return Test_OfficeArtBlip(tmpBytes, pos + 8, recInstance, recLen, recType, CUInt(pos), aPicRate, SOURCE_STREAM, aBlipOffset)
    End Function

    ''' <summary>
    ''' The document's text from its pieces (compressed pieces hold 8-bit characters at fc / 2),
    ''' field codes and special characters left out, up to CharLimmit characters.
    ''' </summary>
    Private Function Read_PieceText(ByRef docBytes() As Byte, ByRef Pcdt As ClxData, ByVal CharLimmit As Integer) As String
        Dim text As New System.Text.StringBuilder()
        Dim inlinePics, floatingPics, oleObjects As Integer
        For i As Integer = 0 To Pcdt.PieceDescriptors.Length - 1
            Dim fc As UInt32 = Pcdt.PieceDescriptors(i).Spid.ShapeId
            Dim compressed As Boolean = (fc And &H40000000UI) <> 0
            Dim stepNum As Integer = If(compressed, 1, 2)
            Dim start As Long = If(compressed, (fc And &H3FFFFFFFUI) \ 2, fc)
            Dim byteCount As Long = Math.Min((CLng(Pcdt.PieceOffsets(i + 1)) - Pcdt.PieceOffsets(i)) * stepNum, docBytes.Length - start)
            If byteCount <= 0 Then Continue For
            Dim piece As Byte() = docBytes.Skip(CInt(start)).Take(CInt(byteCount)).ToArray()
            ProccessTextArray(piece, stepNum, inlinePics, floatingPics, oleObjects, True)
            text.Append(If(compressed, System.Text.Encoding.GetEncoding(28591), System.Text.Encoding.Unicode).GetString(piece))
            If text.Length >= CharLimmit Then Exit For
        Next
        If text.Length > CharLimmit Then text.Length = CharLimmit
        Return text.ToString()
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
    ''' The highest skin percentage of the pictures (0 when there are none or the file is
    ''' encrypted); a negative code when the file can't be opened</returns>
    ''' <remarks></remarks>
    Friend Function TestPowerpointPictures(ByVal FileName As String, ByVal test_Content As Boolean, ByVal SkinTestImages As Boolean, ByRef Tot_RUDE_INDS As String, ByRef IsEncrypted As Byte, ByRef Msg As Byte,
    Optional ByVal ParsedContentRating As Integer = 0, Optional ByVal ParsedFlNameRating As Integer = 0) As Integer
        Dim stg As IStorage = Nothing
        Dim opened As Integer = OpenCompound(FileName, Msg, stg)
        If opened < 0 Then Return opened
        Try
            If ReadStream(stg, "EncryptedSummary", 8) IsNot Nothing Then IsEncrypted = 1 : Return 0
            Dim pictures As Byte() = ReadStream(stg, "Pictures", MAX_OLE_STREAM_TO_READ)
            If pictures Is Nothing OrElse Not SkinTestImages Then Return 0
            Dim blips As New BlipOffsetTable()
            ResetArraysAndCounters(blips)
            Dim picRate As PicEntry() = {}
            Dim best As Integer = 0, pos As Long = 0
            Dim recVer, recInstance, recType As UInt16, recLen As UInt32
            Do While Read_OfficeArtRecordHeader(pictures, CInt(pos), recVer, recInstance, recLen, recType) > 0
                best = Math.Max(best, Test_BlipAt(pictures, CInt(pos), picRate, Other_Stream, blips))
                pos += 8 + recLen
            Loop
            Return best
        Finally
            ReleaseCom(stg)
        End Try

    End Function


    Friend Function TestExcelPictures(ByVal FileName As String, ByVal test_Content As Boolean, ByVal SkinTestImages As Boolean, ByRef Tot_RUDE_INDS As String, ByRef IsEncrypted As Byte, ByRef Msg As Byte,
    Optional ByVal ParsedContentRating As Integer = 0, Optional ByVal ParsedFlNameRating As Integer = 0) As Integer
        Dim stg As IStorage = Nothing
        Dim opened As Integer = OpenCompound(FileName, Msg, stg)
        If opened < 0 Then Return opened
        Try
            Dim book As IStream = If(OpenStreamOf(stg, "Workbook"), OpenStreamOf(stg, "Book"))
            If book Is Nothing Then Msg = App.TextExtraction.DOC_MSG_UNREADABLE : Return App.TextExtraction.ERR_UNREADABLE
            ' The MsoDrawingGroup records (0x00EB) and their Continue records (0x003C) hold one OfficeArtDggContainer.
            Dim drawingGroup As New List(Of Byte)
            Dim identifier, size As UInt16, inGroup As Boolean
            SeekIstream(book, 0)
            Do While Read_Biff_record_header(book, identifier, size) = 4
                Dim body As Byte() = Nothing
                If ReadBytesFrom_IStream(book, body, size) < size Then Exit Do
                If identifier = &H2F Then IsEncrypted = 1 ' FILEPASS
                inGroup = identifier = &HEB OrElse (inGroup AndAlso identifier = &H3C)
                If inGroup Then drawingGroup.AddRange(body)
            Loop
            ReleaseCom(book)
            If IsEncrypted = 1 OrElse drawingGroup.Count = 0 OrElse Not SkinTestImages Then Return 0
            Dim blips As New BlipOffsetTable()
            ResetArraysAndCounters(blips)
            Dim picRate As PicEntry() = {}, foDelays As Int64() = {}
            Return Math.Max(0, read_OfficeArtDggContainer_b(drawingGroup.ToArray(), foDelays, picRate, 0, Other_Stream, blips))
        Finally
            ReleaseCom(stg)
        End Try

    End Function


#End Region
#Region "Experimental Code"


    Private Function AddToByteArray(ByRef next_DestOffset As Int32, ByRef DestArr() As Byte, ByRef SorceArr() As Byte) As Int32

    End Function

    Private Function OfficeArtDgContainer(ByRef delayStream As IStream, ByVal currSeekPos As Int64, ByRef aPicRate() As PicEntry, ByVal SOURCE_STREAM As Byte) As Int32

    End Function

    Private Function SeekIstream(ByRef aIStream As IStream, ByVal Pos As Int64) As Int64
        ' Seeks to Pos from the start; returns the new position.
        Dim posPtr As IntPtr = Marshal.AllocCoTaskMem(8)
        Try
            aIStream.Seek(Pos, STREAM_SEEK_SET, posPtr)
            Return Marshal.ReadInt64(posPtr)
        Finally
            Marshal.FreeCoTaskMem(posPtr)
        End Try

    End Function

    Private Function Read_Biff_record_header(ByRef pStream As IStream, ByRef Identifier As UInt16, ByRef sz As UInt16) As Int32
        ' A BIFF record header: the record's identifier and its size; 4 when read, else -1.
        Dim header As Byte() = Nothing
        If ReadBytesFrom_IStream(pStream, header, 4) < 4 Then Return -1
        Identifier = BitConverter.ToUInt16(header, 0)
        sz = BitConverter.ToUInt16(header, 2)
        Return 4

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
            If VariantType = 30 Then Return Marshal.PtrToStringAnsi(StringPointer) ' VT_LPSTR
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
        Friend Signature As Guid
        Friend ClassId As Guid
        Friend Attributes As Integer
        Friend ModifiedTime As Long 'Date and time when this property set was last modified FILETIME 8 bytes
        Friend CreationTime As Long 'Date and time when this property set was created  FILETIME 8 bytes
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
