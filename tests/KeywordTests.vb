Public Class KeywordTests
    <Fact>
    Public Sub AddKeywordThenCount()
        Dim lib_ As New HyperTest_1.An_SKinTest()
        Dim err As String = ""
        Assert.True(lib_.I_nitialiseLib("", err))
        Assert.Equal(0, lib_.Keywords_count())
    End Sub
End Class
