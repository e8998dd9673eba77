''' <summary>
''' Makes four-second 160 by 120 clips with ffmpeg, which must run by name, and checks the video
''' scanner against them. A skin-coloured clip rates 100, reports its size and saves a best frame of
''' that size under tmpName, while a blue one rates 0. A width limit of 200 gives -1 with "too
''' small", a missing file -2 and a text file -1. Properties read both ways return the size, the mp4
''' media type and the title, whose keyword "beach" lifts the rating to at least 4; a missing file
''' gives a negative code.
''' </summary>
Public Class VideoTests
    Inherits LibraryTest

    <Fact>
    Public Sub SkinVideoRatesHighAndSavesItsBestFrame()
        Dim err As String = "", wd, ht As Integer, tmpName As String = ""
        Dim skin As String = MakeVideo(Path.Combine(Dir, "skin.mp4"), "color=c=0xE0AC8C")
        Assert.Equal(100, Lib_.Test_SkinVid32(skin, err, wd, ht, 0.1F, 3, 1, Dir, tmpName))
        Assert.Equal({160, 120}, {wd, ht})
        Assert.True(File.Exists(tmpName), err)
        Using frame As New System.Drawing.Bitmap(tmpName)
            Assert.Equal({160, 120}, {frame.Width, frame.Height})
        End Using
        Assert.Equal(0, Lib_.Test_SKin64(MakeVideo(Path.Combine(Dir, "blue.avi"), "color=c=0x2850C8"), err))
    End Sub

    <Fact>
    Public Sub SmallOrMissingVideoFails()
        Dim err As String = ""
        Assert.Equal(-1, Lib_.Test_SkinVid32(MakeVideo(Path.Combine(Dir, "skin.mp4"), "color=c=0xE0AC8C"), err, restrictVID_WD_smaller:=200))
        Assert.Contains("too small", err)
        Assert.Equal(-2, Lib_.Test_SkinVid32(Path.Combine(Dir, "none.mp4"), err))
        Assert.Equal(-1, Lib_.Test_SkinVid32(Write("fake.mp4", "not a video"), err))
    End Sub

    <Fact>
    Public Sub PropertiesBothWays()
        Lib_.AddKeyword("beach", "", 0, 4, 1, 5, 0, 0, "")
        Dim video As String = MakeVideo(Path.Combine(Dir, "clip.mp4"), "testsrc=r=25", "beach party")
        Dim wd, ht, rating As Integer, tp As Byte, meta As String = ""
        Assert.Equal(0, Lib_.GetVideoProperties(True, video, wd, ht, tp, meta, rating))
        Assert.Equal({160, 120}, {wd, ht})
        Assert.Equal(App.MediaTypes.Get_Type_From_Extension("mp4"), tp)
        Assert.Contains("Title: beach party", meta)
        Assert.True(rating >= 4)
        wd = 0 : ht = 0
        Assert.Equal(0, New HyperTest_1.bn_SkinVid().ReadVideoProperties(False, video, wd, ht, tp, meta, rating))
        Assert.Equal({160, 120}, {wd, ht})
        Assert.True(Lib_.GetVideoProperties(False, Path.Combine(Dir, "none.mp4"), wd, ht, tp, meta, rating) < 0)
    End Sub
End Class
