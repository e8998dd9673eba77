Namespace OfficeXml

    Friend Module OfficeXmlHelper

        Private Const ZipUnlockCode As String = "YOUR-CHILKAT-UNLOCK-CODE"
        ''' <summary>
        ''' Compared against the lower-cased entry name only, so a part called document.xml in any
        ''' folder of the package counts as Word body text.
        ''' </summary>
        Friend Const DocumentPartName As String = "document.xml"
        ''' <summary>
        ''' The package part is named sharedStrings.xml, so any match against this lower-case form
        ''' has to ignore case.
        ''' </summary>
        Friend Const SharedStringsPartName As String = "sharedstrings.xml"
        Friend Const WorkbookPartName As String = "workbook.xml"
        Friend Const PresentationPartName As String = "presentation.xml"
        ''' <summary>
        ''' Slide parts are numbered (slide1.xml, slide2.xml and so on), so they are matched by this
        ''' prefix rather than by a full name.
        ''' </summary>
        Friend Const SlidePrefix As String = "slide"

        Private Const SmallSizeShift As Integer = 10
        Private Const LargeSizeShift As Integer = 35
        Private Const HugeSizeShift As Integer = 45
        Private Const NestingLimit As Integer = 5
        Private Const PassCount As Integer = 3
        Private Const ParseSkipThreshold As Integer = 0

        ''' <summary>
        ''' The default upper extraction limit is 4 &lt;&lt; 28 = 1,073,741,824 bytes (1 GiB), and
        ''' the lower one is 1024 bytes. CharLimmit defaults to Integer.MaxValue, so text length is
        ''' effectively unbounded.
        ''' </summary>
        Friend Function Test_Office_XML( _
                                     ByVal test_type As HyperTest_1.ComInterface.Office_xml_select, _
                                     ByRef XPath As String, _
                                     ByVal ParsedFlNameRating As Integer, _
                                     ByVal skin_test_images As Boolean, _
                                     ByVal skin_test_Vids As Boolean, _
                                     ByVal test_doc_text_content As Boolean, _
                                     ByVal test_fl_names As Boolean, _
                                     ByVal GetTextContentOnly As Boolean, _
                                     ByVal tmp_Space_path As String, _
                                     ByRef ret_RudeVal As Integer, ByRef ret_rudeInds As String, _
                                     ByRef encrypted_fl As Byte, ByRef ret_msg As Byte, _
                                     Optional ByVal ExtractRestrictSzUpper As Integer = 4 << 28, _
                                     Optional ByVal ExtractRestrictSzLower As Integer = 1024, _
                                     Optional ByRef Ret_TextContent As String = "", _
                                     Optional ByVal CharLimmit As Integer = Integer.MaxValue _
                                     ) As Integer
            ' Both status outputs are reset first. ret_msg changes again only if the archive
            ' cannot be read.
            encrypted_fl = 0
            ret_msg = App.TextExtraction.DOC_MSG_OK
            ' Only the first eight bytes are read, which is enough to tell a compound file from a
            ' zip. FileShare.ReadWrite lets the file open while another process has it open for
            ' writing.
            Dim head(7) As Byte
            Using fs As New FileStream(XPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                fs.Read(head, 0, head.Length)
            End Using
            ' An encrypted package is an OLE compound file, not a zip.
            If head.SequenceEqual(New Byte() {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1}) Then
                ' The zip is never opened in this case. The call returns 0 with ret_msg still OK,
                ' so callers must check encrypted_fl to tell this apart from a clean result.
                encrypted_fl = 1
                Return 0
            End If
            ' Holds the highest skin score from any single picture or video, not a sum. It stays 0
            ' when nothing is scored.
            Dim best As Integer = 0
            Dim text As New System.Text.StringBuilder()
            Try
                Using zip As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.OpenRead(XPath)
                    For Each entry As System.IO.Compression.ZipArchiveEntry In zip.Entries
                        Dim lowName As String = entry.Name.ToLowerInvariant(), lowPath As String = entry.FullName.ToLowerInvariant()
                        ' For slides, "ppt/slides/slide12.xml" passes because Like reads # as one
                        ' digit and * as the rest. "ppt/slides/_rels/slide1.xml.rels" fails
                        ' because it does not end in .xml. "slidelayout1.xml" fails because no
                        ' digit follows "slide".
                        Dim isTextPart As Boolean = (test_type = HyperTest_1.ComInterface.Office_xml_select.XML_WORD AndAlso lowName = DocumentPartName) OrElse
                            (test_type = HyperTest_1.ComInterface.Office_xml_select.XML_EXCEL AndAlso lowName = SharedStringsPartName) OrElse
                            (test_type = HyperTest_1.ComInterface.Office_xml_select.XML_POWERPOINT AndAlso lowPath.Contains("/slides/") AndAlso lowName Like SlidePrefix & "#*.xml")
                        If isTextPart Then
                            If text.Length >= CharLimmit OrElse Not (test_doc_text_content OrElse GetTextContentOnly) Then Continue For
                            Using part As Stream = entry.Open()
                                ' Every text node of the part is joined with spaces, so a word
                                ' split across several runs comes out with spaces inside it. The
                                ' trailing space keeps one part's last word apart from the next
                                ' part's first word.
                                text.Append(String.Join(" ", XDocument.Load(part).DescendantNodes().OfType(Of XText)().Select(Function(t) t.Value))).Append(" "c)
                            End Using
                        ElseIf GetTextContentOnly Then
                            Continue For
                        ElseIf lowPath.Contains("/embeddings/") Then
                            ' Only the file names of embedded objects are tested. Their contents
                            ' are never opened.
                            If test_fl_names Then ret_RudeVal += App.TextExtraction.Test_Keywords(entry.Name, ret_rudeInds)
                        ElseIf lowPath.Contains("/media/") Then
                            Dim kind As Byte = App.MediaTypes.mediaTypeConst(App.MediaTypes.Get_Type_From_FileName(entry.Name))
                            ' The size window applies to pictures only. With the defaults, a
                            ' 512-byte picture is skipped and a 2 KB one is scanned.
                            If kind = DirectShowFilters.MediaKind.HT_MEDIA_TYPE_IMG AndAlso skin_test_images AndAlso entry.Length >= ExtractRestrictSzLower AndAlso entry.Length <= ExtractRestrictSzUpper Then
                                best = Math.Max(best, SkinTestPicture(entry))
                            ElseIf kind = DirectShowFilters.MediaKind.HT_MEDIA_TYPE_VID AndAlso skin_test_Vids Then
                                ' The GUID prefix keeps two videos with the same name in different
                                ' folders from colliding. ExtractToFile does not overwrite an
                                ' existing file.
                                Dim tmpFile As String = Path.Combine(tmp_Space_path, Guid.NewGuid().ToString("N") & "_" & entry.Name)
                                System.IO.Compression.ZipFileExtensions.ExtractToFile(entry, tmpFile)
                                Try
                                    Dim err As String = ""
                                    best = Math.Max(best, DirectShowFilters.VidSkin_SampleGrabber(tmpFile, err))
                                Finally
                                    ' The temporary copy is removed even when the video scan
                                    ' throws.
                                    File.Delete(tmpFile)
                                End Try
                            End If
                        End If
                    Next
                End Using
            Catch ex As InvalidDataException
                ' Only InvalidDataException is caught, which ZipFile.OpenRead raises for a file
                ' that is not a valid zip. Any other exception reaches the caller.
                ret_msg = App.TextExtraction.DOC_MSG_UNREADABLE
                Return App.TextExtraction.ERR_UNREADABLE
            End Try
            ' With CharLimmit 100, a first part of 80 characters and a second of 50 give 130,
            ' which is cut back to 100 here.
            If text.Length > CharLimmit Then text.Length = CharLimmit
            ' Text-only mode takes precedence, and then no keyword score is added.
            If GetTextContentOnly Then
                Ret_TextContent = text.ToString()
            ElseIf test_doc_text_content Then
                ret_RudeVal += App.TextExtraction.Test_Keywords(text.ToString(), ret_rudeInds)
            End If
            Return best
        End Function

        ''' <summary>
        ''' The skin percentage of a picture in the package, decoded from memory; 0 when it does not decode.
        ''' </summary>
        Private Function SkinTestPicture(ByVal entry As System.IO.Compression.ZipArchiveEntry) As Integer
            ' The picture is copied into memory first because Image.FromStream needs a seekable
            ' stream, and the zip entry stream is not seekable. The copy must also stay open for
            ' as long as the image is in use.
            Using data As New MemoryStream()
                Using part As Stream = entry.Open()
                    part.CopyTo(data)
                End Using
                Try
                    Using img As System.Drawing.Image = System.Drawing.Image.FromStream(data), bm As New System.Drawing.Bitmap(img)
                        ' These locals exist only to satisfy the scan call's signature, and their
                        ' values are not used afterward.
                        Dim wd, ht As Integer, tp As Byte, meta As String = ""
                        ' Any negative result from the scan is reported as 0.
                        Return Math.Max(0, SkinScanning.SkinScan_via_dotnet_GdiPlus(entry.Name, wd, ht, tp, False, meta, bm))
                    End Using
                Catch ex As ArgumentException
                    Return 0
                End Try
            End Using
        End Function

        ''' <summary>
        ''' The package's core properties (title, subject, creator, keywords, description), one a line.
        ''' </summary>
        Friend Function Read_Core_Properties(ByVal XPath As String) As String
            Using zip As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.OpenRead(XPath)
                ' GetEntry matches the path exactly, including case.
                Dim core As System.IO.Compression.ZipArchiveEntry = zip.GetEntry("docProps/core.xml")
                If core Is Nothing Then Return ""
                Using part As Stream = core.Open()
                    Dim wanted As String() = {"title", "subject", "creator", "keywords", "description"}
                    ' Only direct children of the root are matched, and only by local name, so the
                    ' namespace prefix is ignored. Lines follow the order of the elements in the
                    ' file, not the order of the wanted list. An absent property produces no line
                    ' at all.
                    Return String.Join(vbLf, XDocument.Load(part).Root.Elements().Where(Function(e) wanted.Contains(e.Name.LocalName)).Select(Function(e) e.Value))
                End Using
            End Using
        End Function

    End Module

End Namespace
