Namespace OfficeXml

    Friend Module OfficeXmlHelper

        Private Const ZipUnlockCode As String = "YOUR-CHILKAT-UNLOCK-CODE"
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

            Return 0
        End Function

    End Module

End Namespace
