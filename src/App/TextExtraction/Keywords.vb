Namespace App.TextExtraction
    ''' <summary>
    ''' The keyword list, the keyword test that every scan uses, and the library's set-up.
    ''' </summary>
    Partial Friend Module TextExtractor
        ''' <summary>
        ''' One keyword: AddKeyword's nine arguments. Found counts the hits since it was added.
        ''' </summary>
        Friend Structure KeywordEntry
            Public Word As String
            ''' <summary>
            ''' A non-empty LikeTerm switches Test_Keywords to matching whole words against this VB
            ''' Like pattern; Word, SearchOffset, KeyLen and WhiteChar are then ignored.
            ''' </summary>
            Public LikeTerm As String
            ''' <summary>
            ''' The start index within Word of the piece that is searched for; it is clamped to
            ''' 0..Word.Length.
            ''' </summary>
            Public SearchOffset As Integer
            Public Value As Byte
            ''' <summary>
            ''' When non-zero, a hit counts only if neither neighbouring character is a letter or
            ''' digit.
            ''' </summary>
            Public WhiteChar As Integer
            ''' <summary>
            ''' The number of characters of Word, from SearchOffset on, that are searched for; 0 or
            ''' less means the rest of the word.
            ''' </summary>
            Public KeyLen As Integer
            Public GroupType As Byte
            Public Found As Integer
            Public Description As String
        End Structure

        ''' <summary>
        ''' Shared by every scan; Test_Keywords writes updated Found counts back into it.
        ''' </summary>
        Friend ReadOnly Keywords As New List(Of KeywordEntry)
        ''' <summary>
        ''' The AppPath given to I_nitialiseLib: the scans' temp folder when the caller names none.
        ''' </summary>
        Friend DefaultTempFolder As String = ""

        Friend Function I_nitialiseLib(ByVal AppPath As String) As Boolean
            App.MediaTypes.fillExtArr(App.MediaTypes.ExtensionTable)
            App.Filters.Check_IFilters()
            ' An empty AppPath keeps whatever folder an earlier call set.
            If Not String.IsNullOrEmpty(AppPath) Then DefaultTempFolder = AppPath
            IsInitialized = True
            Return True
        End Function

        Friend Function Unload_lib() As Integer
            ' The list is emptied, so the next I_nitialiseLib starts with no keywords until some
            ' are added or read.
            Keywords.Clear()
            IsInitialized = False
            Return 0
        End Function

        Friend Function AddKeyword(ByVal wrd As String, ByVal like_term As String, ByVal srch_pce_offset As Integer, ByVal val As Byte, ByVal whiteChar As Integer, ByVal keyLen As Integer, ByVal group_type As Byte, ByVal found As Integer, ByVal wrd_description As String) As Integer
            ' Nothing for the like term or description is stored as "". The count returned equals
            ' the new entry's index plus one.
            Keywords.Add(New KeywordEntry With {.Word = wrd, .LikeTerm = If(like_term, ""), .SearchOffset = srch_pce_offset, .Value = val, .WhiteChar = whiteChar,
                                                .KeyLen = keyLen, .GroupType = group_type, .Found = found, .Description = If(wrd_description, "")})
            Return Keywords.Count
        End Function

        Friend Function Keywords_count() As Integer
            Return Keywords.Count
        End Function

        ''' <summary>
        ''' Loads a keyword file (one keyword a line, AddKeyword's fields separated by tabs) from
        ''' character Char_OffSet on, replacing the entries from index append_from on. False, with the
        ''' list unchanged, when the file is missing or unreadable.
        ''' </summary>
        Friend Function ReadKeyWrdfile(ByVal FName As String, ByVal Char_OffSet As Integer, ByVal append_from As Integer, ByVal preferred_word_group As Byte) As Boolean
            Dim loaded As New List(Of KeywordEntry)
            Try
                Dim content As String = File.ReadAllText(FName)
                ' The offset is clamped. A negative offset reads the whole file. An offset past
                ' the end leaves no text, so nothing is loaded and the list is only cut back to
                ' append_from.
                content = content.Substring(Math.Min(Math.Max(Char_OffSet, 0), content.Length))
                ' vbCrLf is listed first so a CR LF pair splits as one break. Blank lines are
                ' dropped.
                For Each line As String In content.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
                    Dim f As String() = line.Split(ControlChars.Tab)
                    If f(0).Trim() = "" Then Continue For
                    ' A missing or empty column gives its default. A line holding only "bad"
                    ' yields Value 1, KeyLen 3 and GroupType 0.
                    Dim field As Func(Of Integer, String, String) = Function(i, dflt) If(i < f.Length AndAlso f(i) <> "", f(i), dflt)
                    ' A non-numeric or out-of-range column throws. The Catch below then returns
                    ' False before the list is touched.
                    Dim entry As New KeywordEntry With {.Word = f(0), .LikeTerm = field(1, ""), .SearchOffset = CInt(field(2, "0")), .Value = CByte(field(3, "1")),
                        .WhiteChar = CInt(field(4, "0")), .KeyLen = CInt(field(5, CStr(f(0).Length))), .GroupType = CByte(field(6, "0")),
                        .Found = CInt(field(7, "0")), .Description = field(8, "")}
                    ' A preferred group of 0 takes every line; otherwise only lines of that group
                    ' are loaded.
                    If preferred_word_group = 0 OrElse entry.GroupType = preferred_word_group Then loaded.Add(entry)
                Next
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is ArgumentException
                Return False
            End Try
            ' With 5 entries and append_from 3, entries 3 and 4 are replaced by the loaded ones.
            ' An append_from of 5 or more only appends.
            Dim keepCount As Integer = Math.Min(Math.Max(append_from, 0), Keywords.Count)
            Keywords.RemoveRange(keepCount, Keywords.Count - keepCount)
            Keywords.AddRange(loaded)
            Return True
        End Function

        ''' <summary>
        ''' The keyword test of a text, case-insensitive: each hit adds the keyword's value to the
        ''' result and one to its Found counter, and the words found are appended to rudeInds.
        ''' </summary>
        Friend Function Test_Keywords(ByVal txt As String, ByRef rudeInds As String) As Integer
            ' Empty text scores 0 and leaves rudeInds and all Found counters unchanged.
            If String.IsNullOrEmpty(txt) Then Return 0
            Dim lowTxt As String = txt.ToLowerInvariant()
            Dim words As String() = Nothing
            Dim total As Integer = 0
            For i As Integer = 0 To Keywords.Count - 1
                Dim k As KeywordEntry = Keywords(i)
                Dim hits As Integer = 0
                If k.LikeTerm <> "" Then
                    ' The text is split once, and only when some keyword has a like term. The
                    ' split is on runs of characters that are not letters or digits; empty pieces
                    ' from leading or trailing separators are skipped below.
                    If words Is Nothing Then words = Text.RegularExpressions.Regex.Split(lowTxt, "[^\p{L}\p{N}]+")
                    Dim pattern As String = k.LikeTerm.ToLowerInvariant()
                    ' Both text and pattern are lower-cased, so the match ignores case whatever
                    ' Option Compare is in force.
                    hits = words.Count(Function(w) w <> "" AndAlso w Like pattern)
                Else
                    Dim wrd As String = If(k.Word, "").ToLowerInvariant()
                    Dim start As Integer = Math.Min(Math.Max(k.SearchOffset, 0), wrd.Length)
                    ' Word "badword" with SearchOffset 3 and KeyLen 2 searches for "wo"; with
                    ' KeyLen 0 it searches for "word".
                    Dim piece As String = wrd.Substring(start, If(k.KeyLen > 0, Math.Min(k.KeyLen, wrd.Length - start), wrd.Length - start))
                    ' An empty piece is not searched for, since IndexOf("") would match at every
                    ' position and never end the loop.
                    Dim pos As Integer = If(piece = "", -1, lowTxt.IndexOf(piece, StringComparison.Ordinal))
                    Do While pos >= 0
                        Dim endPos As Integer = pos + piece.Length
                        ' With WhiteChar set, "ass" is found in "a class act" but not counted,
                        ' because "l" precedes it.
                        If k.WhiteChar = 0 OrElse ((pos = 0 OrElse Not Char.IsLetterOrDigit(lowTxt(pos - 1))) AndAlso (endPos = lowTxt.Length OrElse Not Char.IsLetterOrDigit(lowTxt(endPos)))) Then hits += 1
                        ' The search resumes after the hit, so hits never overlap: "aa" counts 2
                        ' in "aaaa", not 3.
                        pos = lowTxt.IndexOf(piece, endPos, StringComparison.Ordinal)
                    Loop
                End If
                If hits > 0 Then
                    ' Three hits of a keyword with value 2 add 6.
                    total += hits * k.Value
                    k.Found += hits
                    ' KeywordEntry is a value type, so the changed copy must be stored back or
                    ' Found would be lost.
                    Keywords(i) = k
                    ' The keyword is named once for each scan that hits it, whatever the hit
                    ' count, in the case it was stored with.
                    rudeInds = If(String.IsNullOrEmpty(rudeInds), "", rudeInds & ",") & k.Word
                End If
            Next
            Return total
        End Function
    End Module
End Namespace
