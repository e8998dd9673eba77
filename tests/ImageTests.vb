''' <summary>
''' Draws one-colour pictures whose left share is skin-toned and checks that Test_SKin64 rates them
''' by that share: 1.0, 0.5 and 0 give 100, 50 and 0, and the 64 by 48 size comes back. Failures
''' give negative codes with a reason: -2 for a missing file, -150 for one that doesn't decode, -3
''' for an unknown extension and -1 under a width limit. A file name matching a keyword of value 2
''' adds 20. Generic_scale fits a size within a pixel budget, keeping the aspect and never
''' enlarging: 2000 by 1000 within 20000 gives 200 by 100.
''' </summary>
Public Class ImageTests
    Inherits LibraryTest

    <Fact>
    Public Sub SkinImageRatesByItsSkinShare()
        Dim err As String = "", wd, ht As Integer
        Assert.Equal(100, Lib_.Test_SKin64(DrawImage(Path.Combine(Dir, "a.png"), 1.0), err, wd, ht))
        Assert.Equal({64, 48}, {wd, ht})
        Assert.Equal(50, Lib_.Test_SKin64(DrawImage(Path.Combine(Dir, "b.png"), 0.5), err))
        Assert.Equal(0, Lib_.Test_SKin64(DrawImage(Path.Combine(Dir, "c.png"), 0), err))
        Assert.Equal(100, HyperTest_1.Skinlm32.SkinDetOb.Test_SKin23(Path.Combine(Dir, "a.png"), err))
    End Sub

    <Fact>
    Public Sub FailuresGiveNegativeCodesAndSayWhy()
        Dim err As String = ""
        Assert.Equal(-2, Lib_.Test_SKin64(Path.Combine(Dir, "missing.png"), err))
        Assert.Contains("not found", err)
        Assert.Equal(-150, Lib_.Test_SKin64(Write("broken.jpg", "not a picture"), err))
        Assert.Contains("does not decode", err)
        Assert.Equal(-3, Lib_.Test_SKin64(Write("notes.xyz", "text"), err))
        Assert.Equal(-1, Lib_.Test_SKin64(DrawImage(Path.Combine(Dir, "small.png"), 1.0), err, restrictVID_WD_smaller:=100))
        Assert.Contains("too small", err)
    End Sub

    <Fact>
    Public Sub FlaggedNameRaisesTheRating()
        Lib_.AddKeyword("naughty", "", 0, 2, 0, 7, 0, 0, "")
        Dim err As String = ""
        Assert.Equal(20, Lib_.Test_SKin64(DrawImage(Path.Combine(Dir, "naughty.png"), 0), err))
        Assert.Equal(60, Lib_.Test_SKin64(DrawImage(Path.Combine(Dir, "naughty2.png"), 0.4), err))
    End Sub

    <Theory>
    <InlineData(200, 100, 20000, 200, 100)>
    <InlineData(2000, 1000, 20000, 200, 100)>
    <InlineData(1, 100000, 500, 1, 500)>
    Public Sub GenericScaleKeepsAspectWithinBudgetNeverEnlarging(ByVal wd As Integer, ByVal ht As Integer, ByVal budget As Integer, ByVal expWd As Integer, ByVal expHt As Integer)
        Dim sw, sh As Integer
        SkinScanning.Generic_scale(wd, ht, budget, sw, sh)
        Assert.Equal({expWd, expHt}, {sw, sh})
    End Sub
End Class
