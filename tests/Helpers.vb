<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh library (keyword list emptied, set up with a temp folder) and a folder for the test's files.
''' </summary>
Public MustInherit Class LibraryTest
    Implements IDisposable
    Protected ReadOnly Lib_ As New HyperTest_1.An_SKinTest()
    Protected ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "apptest_" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        Directory.CreateDirectory(Dir)
        Lib_.Unload_lib()
        Assert.True(Lib_.I_nitialiseLib("", "", "", Dir))
    End Sub

    Protected Function Write(ByVal name As String, ByVal content As String) As String
        Dim p As String = Path.Combine(Dir, name)
        File.WriteAllText(p, content)
        Return p
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Lib_.Unload_lib()
        Directory.Delete(Dir, True)
    End Sub
End Class
