Imports App.TextExtraction

Public Class DocumentTests
    Inherits LibraryTest

    ''' <summary>
    ''' Builds a minimal docx zip with the body text in word/document.xml, one PNG with the given
    ''' skin share, and a title in docProps/core.xml that is "plain" unless one is given.
    ''' </summary>
    Private Function Docx(ByVal name As String, ByVal text As String, ByVal skinShare As Double, Optional ByVal title As String = "plain") As String
        Return BuildPackage(Path.Combine(Dir, name), New Dictionary(Of String, Byte()) From {
            {"word/document.xml", WordXml(text)}, {"word/media/image1.png", ImageBytes(skinShare, ".png")}, {"docProps/core.xml", CoreXml(title)}})
    End Function

    <Fact>
    Public Sub DocxWithSkinPictureAndFlaggedWord()
        ' "scandal" has value 7, whole-word flag 1 and length 7.
        Lib_.AddKeyword("scandal", "", 0, 7, 1, 7, 0, 0, "")
        Dim err As String = ""
        Assert.Equal(100, Lib_.Test_SkinDoc64(Docx("a.docx", "A big Scandal here.", 1.0), err))
        ' A 0.3 share colours CInt(19.2) = 19 of 64 columns, 29.7%, rated 29; the capitalised
        ' "Scandal" still matches and adds its value 7.
        Assert.Equal(29 + 7, Lib_.Test_SkinDoc64(Docx("b.docx", "A big Scandal here.", 0.3), err))
        ' A second entry point gives 0 for a file with no skin and no flagged word.
        Assert.Equal(0, HyperTest_1.AnDocSkinVidLm.AnDocSkinDetOb32.Test_SKinDoc32(Docx("c.docx", "Nothing to see.", 0), err))
    End Sub

    <Fact>
    Public Sub TextFileWithFlaggedWord()
        Lib_.AddKeyword("scandal", "", 0, 7, 1, 7, 0, 0, "")
        Dim err As String = ""
        ' The 1,101-character filler keeps these files above the lower size limit that short.txt
        ' falls under.
        Dim filler As String = New String("x"c, 1100) & vbLf
        ' Two whole-word matches, one followed by a comma, give 2 × 7.
        Assert.Equal(14, Lib_.Test_SkinDoc64(Write("notes.txt", filler & "scandal, then another scandal" & vbLf), err))
        Assert.Equal(0, Lib_.Test_SkinDoc64(Write("clean.txt", filler & "nothing" & vbLf), err))
        ' Seven bytes fall below the lower limit, giving -5 and a message saying so.
        Assert.Equal(-5, Lib_.Test_SkinDoc64(Write("short.txt", "scandal"), err))
        Assert.Contains("lower limit", err)
        ' A picture handed to the document test gives -3.
        Assert.Equal(-3, Lib_.Test_SkinDoc64(DrawImage(Path.Combine(Dir, "pic.png"), 1), err))
    End Sub

    <Fact>
    Public Sub MetadataWithFlaggedTitle()
        Lib_.AddKeyword("scandal", "", 0, 7, 1, 7, 0, 0, "")
        Dim err As String = ""
        Assert.Equal(7, New HyperTest_1.Sn_SkinDoc().Test_MetaDoc32(Docx("m.docx", "text", 0, "The scandal"), err))
        ' With the word only in the body and the title "plain", metadata gives 0.
        Assert.Equal(0, Lib_.Test_MetaDoc32(Docx("n.docx", "scandal in the text only", 0), err))
        ' A docx that is not a zip gives a negative code.
        Assert.True(Lib_.Test_MetaDoc32(Write("broken.docx", New String("z"c, 2000)), err) < 0)
    End Sub

    <Fact>
    Public Sub TextContentOnlyTestsNothing()
        Lib_.AddKeyword("scandal", "", 0, 7, 1, 7, 0, 0, "")
        Dim f As String = Docx("t.docx", "The scandal text", 1.0)
        Dim contval As Integer, inds As String = "", enc, msg As Byte, text As String = ""
        Dim tp As Byte = App.MediaTypes.Get_Type_From_FileName(f)
        ' Only the text comes back: the result is 0, there is no rating, and the keyword's Found
        ' count stays 0.
        Assert.Equal(0, Test_Document(tp, f, New FileInfo(f).Length, contval, inds, enc, msg, GetTextContentOnly:=True, Ret_TextContent:=text))
        Assert.Equal("The scandal text", text.Trim())
        Assert.Equal({0, 0}, {contval, Keywords(0).Found})
    End Sub

    <Fact>
    Public Sub EncryptedPackageAndUpperLimit()
        Dim err As String = ""
        Dim ole As Byte() = New Byte(2047) {}
        ' Array.Copy's third argument is a length, so the eight compound-file signature bytes land
        ' at offset 0 of a 2048-byte file.
        Array.Copy(New Byte() {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1}, ole, 8)
        Dim secret As String = Path.Combine(Dir, "secret.docx")
        File.WriteAllBytes(secret, ole)
        ' A compound file under a .docx name is reported as encrypted and rated 0.
        Assert.Equal(0, Lib_.Test_SkinDoc64(secret, err))
        Assert.Contains("encrypted", err)
        Dim contval As Integer, inds As String = "", enc, msg As Byte
        ' 2048 bytes exceed an upper limit of 2000, giving ERR_OUTSIDE_LIMITS and the above-limit
        ' message code.
        Assert.Equal(ERR_OUTSIDE_LIMITS, Test_Document(App.MediaTypes.Get_Type_From_FileName(secret), secret, 2048, contval, inds, enc, msg, Extraction_Upper_Limmit:=2000))
        Assert.Equal(DOC_MSG_ABOVE_UPPER_LIMIT, msg)
    End Sub

    <Fact>
    Public Sub PdfTextThroughTheFilter()
        Lib_.AddKeyword("nude", "", 0, 5, 1, 4, 1, 0, "")
        Lib_.AddKeyword("sex", "", 0, 3, 1, 3, 2, 0, "")
        Dim err As String = ""
        ' With both keywords loaded, report.pdf rates 8 and weather.pdf 0.
        Assert.Equal(8, Lib_.Test_SkinDoc64(Data("report.pdf"), err))
        Assert.Equal(0, Lib_.Test_SkinDoc64(Data("weather.pdf"), err))
        ' A file PdfPig can't open is read as its own text.
        Assert.Equal(5, Lib_.Test_SkinDoc64(Write("plain.pdf", New String("x"c, 1100) & " nude"), err))
    End Sub
End Class
