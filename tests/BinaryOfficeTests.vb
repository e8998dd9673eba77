Imports System.Reflection
Imports OfficeFileScanner

''' <summary>
''' Word, Excel and PowerPoint binary files that LibreOffice saved, and the parsing below the
''' compound-file storage on bytes the tests build.
''' </summary>
Public Class BinaryOfficeTests
    Inherits LibraryTest

    ''' <summary>
    ''' Reaches the scanner's non-public shared methods by name through reflection; Invoke writes
    ''' ByRef results back into the same array, so tests keep args and read its slots after the
    ''' call.
    ''' </summary>
    Private Shared Function CallScanner(ByVal name As String, ByVal args As Object()) As Object
        Return GetType(OfficeDocumentScanner).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, args)
    End Function

    ''' <summary>
    ''' Makes a BlipOffsetTable with its parameterless constructor and runs it through
    ''' ResetArraysAndCounters before use; args(0) is returned so that whatever the reset leaves in
    ''' that slot is what the tests pass on.
    ''' </summary>
    Private Shared Function NewBlipTable() As Object
        Dim args As Object() = {Activator.CreateInstance(GetType(OfficeDocumentScanner).GetNestedType("BlipOffsetTable", BindingFlags.NonPublic))}
        CallScanner("ResetArraysAndCounters", args)
        Return args(0)
    End Function

    ''' <summary>
    ''' Puts an 8-byte little-endian header before the body: a 16-bit word with ver in the low 4
    ''' bits and inst above them, the 16-bit type, then the body length as 32 bits. Record(0,
    ''' &amp;H46A, &amp;HF01D, b) starts A0 46 1D F0, and an inst above &amp;HFFF overflows CUShort
    ''' and throws.
    ''' </summary>
    Private Shared Function Record(ByVal ver As Integer, ByVal inst As Integer, ByVal type As Integer, ByVal body As Byte()) As Byte()
        Return BitConverter.GetBytes(CUShort(ver Or (inst << 4))).Concat(BitConverter.GetBytes(CUShort(type))).Concat(BitConverter.GetBytes(body.Length)).Concat(body).ToArray()
    End Function

    ''' <summary>
    ''' An FBSE record holding a JPEG blip of a picture with that share of skin.
    ''' </summary>
    Private Shared Function FbseWithJpeg(ByVal skinShare As Double) As Byte()
        ' The 17 zero bytes come before the JPEG data, where a blip with this instance keeps its
        ' 16-byte UID and one-byte tag.
        Dim blip As Byte() = Record(0, &H46A, &HF01D, New Byte(16) {}.Concat(ImageBytes(skinShare, ".jpg")).ToArray())
        ' Both blip-type bytes are 5, the value the DGG test reads back as BlipType.
        Dim fbse As New List(Of Byte) From {5, 5}
        fbse.AddRange(New Byte(17) {})                    ' rgbUid, tag
        ' The size counts the whole blip record, its 8-byte header included.
        fbse.AddRange(BitConverter.GetBytes(blip.Length)) ' size
        fbse.AddRange(BitConverter.GetBytes(1))           ' cRef
        fbse.AddRange(BitConverter.GetBytes(0))           ' foDelay
        fbse.AddRange(New Byte(3) {})                     ' unused1, cbName, unused2, unused3
        ' The fixed FBSE part is 36 bytes (2+18+4+4+4+4) and the blip follows it inside the same
        ' record; inst 5 repeats the blip type.
        Return Record(2, 5, &HF007, fbse.Concat(blip).ToArray())
    End Function

    <Fact>
    Public Sub DggContainerWithEmbeddedJpegGivesItsSkin()
        ' A container record (ver &HF) whose inst of 1 counts its one entry, the FBSE.
        Dim store As Byte() = Record(&HF, 1, &HF001, FbseWithJpeg(1.0))
        ' Ten zero bytes come first so that the container starts at offset 10; inside it a 16-byte
        ' &HF006 record comes before the store.
        Dim dgg As Byte() = New Byte(9) {}.Concat(Record(&HF, 0, &HF000, Record(0, 0, &HF006, New Byte(15) {}).Concat(store).ToArray())).ToArray()
        Dim args As Object() = {dgg, New Int64() {}, New OfficeDocumentScanner.PicEntry() {}, 10L, CByte(1), NewBlipTable()}
        ' A picture drawn all in skin colours rates 100.
        Assert.Equal(100, CallScanner("read_OfficeArtDggContainer_b", args))
        Dim pics As OfficeDocumentScanner.PicEntry() = args(2)
        ' DrawImage's default 64 by 48 size and the JPEG blip type come back in the single entry.
        Assert.Equal({64, 48, 5}, {pics.Single().Width, pics.Single().Height, CInt(pics.Single().BlipType)})
        Assert.Empty(CType(args(1), Int64()))
        ' From offset 0 the reader lands on the padding instead of the container and returns -1.
        Assert.Equal(-1, CallScanner("read_OfficeArtDggContainer_b", {dgg, New Int64() {}, New OfficeDocumentScanner.PicEntry() {}, 0L, CByte(1), NewBlipTable()}))
    End Sub

    <Fact>
    Public Sub SameBlipOffsetIsTestedOnce()
        Dim blip As Byte() = Record(0, &H46A, &HF01D, New Byte(16) {}.Concat(ImageBytes(0.5, ".jpg")).ToArray())
        ' The blip body starts at 8, after its header, and its length is the record length less
        ' those 8 bytes; slot 5 holds the value that the second call repeats.
        Dim args As Object() = {blip, 8, CUShort(&H46A), CUInt(blip.Length - 8), CUShort(&HF01D), 77UI, New OfficeDocumentScanner.PicEntry() {}, CByte(2), NewBlipTable()}
        Assert.Equal(50, CallScanner("Test_OfficeArtBlip", args))
        ' The same value in slot 5 gives -1 and adds no entry.
        Assert.Equal(-1, CallScanner("Test_OfficeArtBlip", args))
        args(5) = 78UI
        ' A new value there is tested again, so three calls leave two entries.
        Assert.Equal(50, CallScanner("Test_OfficeArtBlip", args))
        Assert.Equal(2, CType(args(6), OfficeDocumentScanner.PicEntry()).Length)
    End Sub

    <Fact>
    Public Sub PicfBlockWithItsInlinePicture()
        Dim shape As Byte() = Record(&HF, 0, &HF004, New Byte() {})
        Dim fbse As Byte() = FbseWithJpeg(1.0)
        ' A 68-byte (&H44) header whose first 4 bytes hold the whole block length: header plus the
        ' shape and FBSE records after it.
        Dim picf As Byte() = New Byte(&H43) {}
        BitConverter.GetBytes(&H44 + shape.Length + fbse.Length).CopyTo(picf, 0)
        ' Offset 4 repeats the header size and offset 6 holds &H64.
        BitConverter.GetBytes(CUShort(&H44)).CopyTo(picf, 4)
        BitConverter.GetBytes(CUShort(&H64)).CopyTo(picf, 6)
        ' Five bytes of padding put the block at offset 5, the position passed in args.
        Dim data As Byte() = New Byte(4) {}.Concat(picf).Concat(shape).Concat(fbse).ToArray()
        Dim args As Object() = {data, 5UI, 0UI, New OfficeDocumentScanner.PicEntry() {}, CByte(2), NewBlipTable()}
        Assert.Equal(100, CallScanner("Read_PICandOfficeArt", args))
        ' The test expects slot 2 to hold UInt32.MaxValue after the call.
        Assert.Equal(UInt32.MaxValue, CUInt(args(2)))
        ' Read from offset 0, where the block does not start, the call gives -1.
        Assert.Equal(-1, CallScanner("Read_PICandOfficeArt", {data, 0UI, 0UI, New OfficeDocumentScanner.PicEntry() {}, CByte(2), NewBlipTable()}))
    End Sub

    <Fact>
    Public Sub PieceTableWithCompressedAndUnicodePiecesGivesTheText()
        Dim doc As Byte() = New Byte(299) {}
        System.Text.Encoding.ASCII.GetBytes("Hello ").CopyTo(doc, 100)
        Dim second As String = "world " & ChrW(&H13) & " HYPERLINK x " & ChrW(&H14) & "link" & ChrW(&H15) & "!"
        System.Text.Encoding.Unicode.GetBytes(second).CopyTo(doc, 200)
        Dim plc As New List(Of Byte)
        ' Character positions 0, 6 and 33 bound two pieces: "Hello " and the 27-character second
        ' string.
        For Each cp As Integer In {0, 6, 6 + second.Length}
            plc.AddRange(BitConverter.GetBytes(cp))
        Next
        ' Each 8-byte piece descriptor has its file offset in the middle; bit &H40000000 marks the
        ' first piece as 8-bit text whose offset is halved, so 200 points at "Hello " at 100,
        ' while the second piece is read as UTF-16 at 200.
        For Each fc As UInt32 In {200UI Or &H40000000UI, 200UI}
            plc.AddRange(New Byte(1) {}.Concat(BitConverter.GetBytes(fc)).Concat(New Byte(1) {}))
        Next
        ' The 1 with 16-bit size 2 and two filler bytes form a property block ahead of the piece
        ' table, which starts with 2 and its 32-bit length.
        Dim clx As Byte() = New Byte() {1, 2, 0, 9, 9, 2}.Concat(BitConverter.GetBytes(plc.Count)).Concat(plc).ToArray()
        Dim fib As New OfficeDocumentScanner.FibData With {.ClxOffset = 0, .ClxLength = CUInt(clx.Length)}
        Dim args As Object() = {clx, fib, New OfficeDocumentScanner.ClxData(), New OfficeDocumentScanner.PrlGroup()}
        ' The result is the piece count, 2.
        Assert.Equal(2, CallScanner("read_Clx", args))
        ' The field instruction between &H13 and &H14 is dropped along with all three marks, while
        ' the result "link" stays, giving "Hello world link!".
        Assert.Equal("Hello world link!", CallScanner("Read_PieceText", {doc, args(2), 1000}))
        ' A limit of 9 cuts the text at nine characters.
        Assert.Equal("Hello wor", CallScanner("Read_PieceText", {doc, args(2), 9}))
    End Sub

    <Fact>
    Public Sub RecordHeaderFields()
        ' Reading starts at 2: the word &H46AF gives ver &HF and inst &H46A, bytes 1D F0 give the
        ' type &HF01D, and 04 03 02 01 give the length &H01020304.
        Dim args As Object() = {New Byte() {0, &HF1, &HAF, &H46, &H1D, &HF0, 4, 3, 2, 1}, 2, 0US, 0US, 0UI, 0US}
        ' The result is 8, the header size, not the new position 10.
        Assert.Equal(8, CallScanner("Read_OfficeArtRecordHeader", args))
        Assert.Equal({&HF, &H46A, &HF01D, &H1020304L}, {CLng(args(2)), CLng(args(3)), CLng(args(5)), CLng(args(4))})
        ' Seven bytes can't hold an 8-byte header, so the result is -1.
        Assert.Equal(-1, CallScanner("Read_OfficeArtRecordHeader", {New Byte(6) {}, 0, 0US, 0US, 0UI, 0US}))
    End Sub

    <Fact>
    Public Sub BinaryDocumentsGiveTheirPicturesAndWords()
        ' "nude" has value 5 and "sex" value 3, in the field order that KeywordTests reads back.
        Lib_.AddKeyword("nude", "", 0, 5, 1, 4, 1, 0, "")
        Lib_.AddKeyword("sex", "", 0, 3, 1, 3, 2, 0, "")
        Dim err As String = ""
        ' Each stored file maps to one expected rating; the skin files in all three binary formats
        ' reach 100.
        Assert.Equal({100, 6, 0, 100, 100}, {"skin.doc", "text.doc", "clean.doc", "skin.xls", "skin.ppt"}.Select(Function(f) Lib_.Test_SkinDoc64(Data(f), err)).ToArray())
        ' 2000 x's saved as text.doc are not a compound file, so the call returns ERR_UNREADABLE
        ' and the message says it can't be read.
        Assert.Equal(App.TextExtraction.ERR_UNREADABLE, Lib_.Test_SkinDoc64(Write("text.doc", New String("x"c, 2000)), err))
        Assert.Contains("can't be read", err)
    End Sub

    <Fact>
    Public Sub BinaryDocumentTitleGivesItsKeyword()
        Lib_.AddKeyword("nude", "", 0, 5, 1, 4, 1, 0, "")
        Dim err As String = ""
        ' Only "nude" is loaded, and the metadata test returns its value 5.
        Assert.Equal(5, Lib_.Test_MetaDoc32(Data("skin.doc"), err))
    End Sub
End Class
