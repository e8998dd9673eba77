Imports System.Diagnostics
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

    ''' <summary>
    ''' A file kept under tests/data, made once with LibreOffice.
    ''' </summary>
    Protected Shared Function Data(ByVal name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Lib_.Unload_lib()
        Directory.Delete(Dir, True)
    End Sub
End Class

Public Module Pictures
    ''' <summary>
    ''' A PNG (or the format the name asks for) of one colour, the left part of it skin-coloured.
    ''' </summary>
    Public Function DrawImage(ByVal file As String, ByVal skinShare As Double, Optional ByVal width As Integer = 64, Optional ByVal height As Integer = 48) As String
        Using bmp As New System.Drawing.Bitmap(width, height)
            ' Colours vary by up to 10 a channel, so that pictures don't compress to nothing.
            Dim rnd As New Random(1)
            For x As Integer = 0 To width - 1
                For y As Integer = 0 To height - 1
                    Dim c As Integer() = If(x < CInt(width * skinShare), {224, 172, 140}, {40, 90, 200})
                    bmp.SetPixel(x, y, System.Drawing.Color.FromArgb(c(0) + rnd.Next(-10, 11), c(1) + rnd.Next(-10, 11), c(2) + rnd.Next(-10, 11)))
                Next
            Next
            bmp.Save(file, If(file.EndsWith(".jpg"), System.Drawing.Imaging.ImageFormat.Jpeg, System.Drawing.Imaging.ImageFormat.Png))
        End Using
        Return file
    End Function

    Public Function ImageBytes(ByVal skinShare As Double, ByVal ext As String) As Byte()
        Dim f As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ext)
        DrawImage(f, skinShare)
        Dim bytes As Byte() = File.ReadAllBytes(f)
        File.Delete(f)
        Return bytes
    End Function
End Module

Public Module Videos
    ''' <summary>
    ''' A four-second video made with ffmpeg from one of its lavfi sources, such as color=c=0xE0AC8C.
    ''' </summary>
    Public Function MakeVideo(ByVal file As String, ByVal lavfiSource As String, Optional ByVal title As String = "") As String
        Dim args As String = "-v error -y -f lavfi -i " & lavfiSource & ":s=160x120:d=4 -pix_fmt yuv420p " & If(title = "", "", "-metadata title=""" & title & """ ") & """" & file & """"
        Using p As Process = Process.Start(New ProcessStartInfo("ffmpeg", args) With {.UseShellExecute = False})
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
        Return file
    End Function
End Module

Public Module Packages
    ''' <summary>
    ''' A zip package holding the given parts.
    ''' </summary>
    Public Function BuildPackage(ByVal file As String, ByVal parts As Dictionary(Of String, Byte())) As String
        Using zip As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.Open(file, System.IO.Compression.ZipArchiveMode.Create)
            For Each part As KeyValuePair(Of String, Byte()) In parts
                Using st As Stream = zip.CreateEntry(part.Key).Open()
                    st.Write(part.Value, 0, part.Value.Length)
                End Using
            Next
        End Using
        Return file
    End Function

    Public Function Utf8(ByVal text As String) As Byte()
        Return System.Text.Encoding.UTF8.GetBytes(text)
    End Function

    Public Function WordXml(ByVal text As String) As Byte()
        Return Utf8("<w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body><w:p><w:r><w:t>" & text & "</w:t></w:r></w:p></w:body></w:document>")
    End Function

    Public Function CoreXml(ByVal title As String) As Byte()
        Return Utf8("<cp:coreProperties xmlns:cp=""http://schemas.openxmlformats.org/package/2006/metadata/core-properties"" xmlns:dc=""http://purl.org/dc/elements/1.1/""><dc:title>" & title & "</dc:title><dc:creator>someone</dc:creator></cp:coreProperties>")
    End Function
End Module
