Namespace HyperTest_1.ComInterface
    ''' <summary>
    ''' What FilterGraphHelper's grabbers do with a video: test its frames for skin, or read its size alone.
    ''' </summary>
    Friend Enum Frame_Mode
        DO_SKINTEST = 0
        GET_SIZE_ONLY = 1
    End Enum

    ''' <summary>
    ''' Which Office Open XML package OfficeXmlHelper.Test_Office_XML reads.
    ''' </summary>
    Friend Enum Office_xml_select
        XML_WORD = 1
        XML_EXCEL = 2
        XML_POWERPOINT = 3
    End Enum
End Namespace
