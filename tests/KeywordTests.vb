Imports App.TextExtraction

Public Class KeywordTests
    Inherits LibraryTest

    <Fact>
    Public Sub AddKeywordReturnsTheNewCount()
        ' AddKeyword returns the list's count after adding.
        Assert.Equal(1, Lib_.AddKeyword("alpha", "", 0, 1, 0, 5, 0, 0, ""))
        Assert.Equal(2, Lib_.AddKeyword("beta", "", 0, 1, 0, 4, 0, 0, ""))
        Assert.Equal(2, Lib_.Keywords_count())
    End Sub

    <Fact>
    Public Sub ReadKeyWrdfileSkipsHeaderChoosesGroupAndAppends()
        Dim header As String = "HEADER LINE" & vbLf
        ' Lines are tab-separated in AddKeyword's field order; "red" is in group 1, "green" is in
        ' group 2, and "blue" gives only a word.
        Dim f As String = Write("kw.txt", header & "red" & vbTab & "" & vbTab & "0" & vbTab & "3" & vbTab & "0" & vbTab & "3" & vbTab & "1" & vbLf &
                                "green" & vbTab & "" & vbTab & "0" & vbTab & "2" & vbTab & "0" & vbTab & "5" & vbTab & "2" & vbLf & "blue" & vbLf)
        Lib_.AddKeyword("kept", "", 0, 1, 0, 4, 0, 0, "")
        Lib_.AddKeyword("replaced", "", 0, 1, 0, 8, 0, 0, "")
        ' Passing header.Length as the start skips the header; index 1 keeps "kept" and replaces
        ' from there, and group 2 loads only "green", whose value is 2.
        Assert.True(Lib_.ReadKeyWrdfile(f, header.Length, 1, 2))
        Assert.Equal(2, Lib_.Keywords_count())
        Assert.Equal({"kept", "green"}, Keywords.Select(Function(k) k.Word).ToArray())
        Assert.Equal(CByte(2), Keywords(1).Value)

        ' Starting at the current count with group 0 appends all three lines, giving 5.
        Assert.True(Lib_.ReadKeyWrdfile(f, header.Length, Lib_.Keywords_count(), 0))
        Assert.Equal(5, Lib_.Keywords_count())
        ' A bare word takes value 1 and length 4, its own length, with zero or empty for the other
        ' fields.
        Dim blue As KeywordEntry = Keywords(4)
        Assert.Equal({"blue", "", "0", "1", "0", "4", "0", "0", ""}, {blue.Word, blue.LikeTerm, CStr(blue.SearchOffset), CStr(blue.Value), CStr(blue.WhiteChar), CStr(blue.KeyLen), CStr(blue.GroupType), CStr(blue.Found), blue.Description})
        Assert.DoesNotContain(Keywords, Function(k) k.Word.StartsWith("HEADER"))
    End Sub

    <Fact>
    Public Sub MissingOrMalformedKeywordFileLeavesTheListUnchanged()
        Lib_.AddKeyword("kept", "", 0, 1, 0, 4, 0, 0, "")
        ' A missing file and a line whose third field is not a number both return False and leave
        ' the list as it was.
        Assert.False(Lib_.ReadKeyWrdfile(Path.Combine(Dir, "none.txt"), 0, 0, 0))
        Assert.False(Lib_.ReadKeyWrdfile(Write("bad.txt", "word" & vbTab & "" & vbTab & "notanumber"), 0, 0, 0))
        Assert.Equal(1, Lib_.Keywords_count())
    End Sub

    <Fact>
    Public Sub InitialiseThenUnload()
        Lib_.AddKeyword("alpha", "", 0, 1, 0, 5, 0, 0, "")
        Assert.True(IsInitialized)
        Assert.NotEmpty(App.MediaTypes.ExtensionTable)
        Assert.Equal(Dir, DefaultTempFolder)
        ' Unload returns 0, clears the initialised flag and empties the list.
        Assert.Equal(0, Lib_.Unload_lib())
        Assert.False(IsInitialized)
        Assert.Equal(0, Lib_.Keywords_count())
    End Sub

    <Fact>
    Public Sub OtherComIdentitiesShareTheList()
        ' Keywords added through the video and document classes land in one shared list, so the
        ' counts run 1, 2.
        Dim vid As New HyperTest_1.bn_SkinVid(), doc As New HyperTest_1.Sn_SkinDoc()
        Assert.Equal(1, vid.AddKeyword("alpha", "", 0, 1, 0, 5, 0, 0, ""))
        Assert.Equal(2, doc.AddKeyword("beta", "", 0, 1, 0, 4, 0, 0, ""))
        Assert.Equal(2, Lib_.Keywords_count())
    End Sub

    <Fact>
    Public Sub WholeWordPieceOffsetAndLikeTerm()
        Lib_.AddKeyword("cat", "", 0, 2, 1, 3, 0, 0, "")       ' whole word only
        Lib_.AddKeyword("xxdogxx", "", 2, 5, 0, 3, 0, 0, "")   ' piece "dog" from offset 2
        Lib_.AddKeyword("bird", "b?rd*", 0, 7, 0, 4, 0, 0, "") ' Like term
        Dim inds As String = ""
        ' "cat" inside "concatenate" is not a whole word, so nothing matches.
        Assert.Equal(0, Test_Keywords("concatenate", inds))
        ' "CAT" matches as a whole word in any case for 2, "hotdog" holds the three letters "dog"
        ' taken from offset 2 of "xxdogxx" for 5, and "b?rd*" matches both "Bard" and "birds" for
        ' 7 each, 23 in all.
        Assert.Equal(2 + 5 + 7 * 2, Test_Keywords("A CAT, a hotdog, a Bard and birds.", inds))
        ' Matched words are listed once each, in keyword order.
        Assert.Equal("cat,xxdogxx,bird", inds)
        ' Found counts every match, so "bird" has 2.
        Assert.Equal({1, 1, 2}, Keywords.Select(Function(k) k.Found).ToArray())
    End Sub

    <Fact>
    Public Sub RepeatsAreRemovedInOrder()
        ' Later repeats are dropped, and first occurrences keep their order.
        Assert.Equal("cat,dog,bird", rem_rudeInds_duplcates("cat,dog,cat,bird,dog"))
    End Sub
End Class
