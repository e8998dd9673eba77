' The host's part: creates the library's An_SKinTest as a COM client would, sets it up, and runs one
' command on the given files, printing every value that comes back.
' Usage: Example.exe image|video|doc|meta|props|add [--keywords FILE] [--temp FOLDER] FILE-OR-WORD...
Namespace Example
    Module Program
        Function Main(ByVal args As String()) As Integer
            Dim rest As New System.Collections.Generic.List(Of String)
            Dim keywordFile As String = "", tempFolder As String = ""
            ' Option parsing starts at index 1 because args(0) is the command. "--keywords" and
            ' "--temp" take the next argument only when one follows. So in "image a.jpg --temp"
            ' the trailing "--temp" becomes an item and is tested as a file name.
            For i As Integer = 1 To args.Length - 1
                If args(i) = "--keywords" AndAlso i + 1 < args.Length Then
                    i += 1 : keywordFile = args(i)
                ElseIf args(i) = "--temp" AndAlso i + 1 < args.Length Then
                    i += 1 : tempFolder = args(i)
                Else
                    rest.Add(args(i))
                End If
            Next
            ' The check comes after the loop because the loop is empty when there are no
            ' arguments: it runs from 1 to -1.
            If args.Length = 0 Then
                Console.WriteLine("usage: Example.exe image|video|doc|meta|props|add [--keywords FILE] [--temp FOLDER] FILE-OR-WORD...")
                Return 2
            End If

            ' The library is late-bound by ProgID, so every call below is resolved at run time.
            ' CreateObject throws when that ProgID is not registered.
            Dim lib_ As Object = CreateObject("HyperTest_1.An_SKinTest")
            Dim errstr As String = ""
            Console.WriteLine("I_nitialiseLib: " & lib_.I_nitialiseLib("", errstr, "", tempFolder) & " errstr=""" & errstr & """")
            If keywordFile <> "" Then
                ' The current Keywords_count is passed as the index to load from, so the file's
                ' entries follow the keywords already loaded. VB evaluates the concatenation left
                ' to right, so the count printed is the one after the load.
                Console.WriteLine("ReadKeyWrdfile: " & lib_.ReadKeyWrdfile(keywordFile, 0, lib_.Keywords_count(), 0) & " Keywords_count=" & lib_.Keywords_count())
            End If

            For Each item As String In rest
                ' Fresh ByRef outputs for each item, so a value never carries over from the
                ' previous file.
                Dim retError As String = "", wd As Integer = 0, ht As Integer = 0, tmpName As String = ""
                Dim result As Integer
                Select Case args(0)
                    Case "image"
                        result = lib_.Test_SKin64(item, retError, wd, ht, 0.1F, 1, 2, tempFolder, tmpName)
                    Case "video"
                        result = lib_.Test_SkinVid32(item, retError, wd, ht, 0.1F, 3, 1, tempFolder, tmpName)
                    Case "doc"
                        result = lib_.Test_SkinDoc64(item, retError, wd, ht, 0.1F, 1, 2, tempFolder, tmpName)
                    Case "meta"
                        result = lib_.Test_MetaDoc32(item, retError, wd, ht, 0.1F, 1, 2, tempFolder, tmpName)
                    Case "props"
                        ' Each item is read twice, first through MediaInfo and then through the
                        ' DirectShow path, and a line is printed after each pass.
                        For Each useMediaInfo As Boolean In {True, False}
                            Dim tp As Byte = 0, meta As String = "", rating As Integer = 0
                            result = lib_.GetVideoProperties(useMediaInfo, item, wd, ht, tp, meta, rating)
                            Console.WriteLine(item & " props(UseMediaInfo=" & useMediaInfo & "): return=" & result & " wd=" & wd & " ht=" & ht & " tp=" & tp & " meta=""" & meta & """ rating=" & rating)
                        Next
                        ' Skips the shared result line below, because this command prints its own
                        ' lines and leaves result unset.
                        Continue For
                    Case "add"
                        ' The word is added with value 1, no like term, offset 0 and its whole
                        ' length as key length. The first number printed is AddKeyword's return,
                        ' the list size after the add.
                        Console.WriteLine("AddKeyword(" & item & "): " & lib_.AddKeyword(item, "", 0, 1, 0, Len(item), 0, 0, "") & " Keywords_count=" & lib_.Keywords_count())
                        Continue For
                    Case Else
                        ' The command is only checked inside the item loop, so an unknown command
                        ' with no items ends with 0 and no message.
                        Console.WriteLine("unknown command " & args(0))
                        Return 2
                End Select
                Console.WriteLine(item & ": return=" & result & " RetError=""" & retError & """ ret_WD=" & wd & " ret_HT=" & ht & " ret_tmpName=""" & tmpName & """")
            Next
            ' The count is read before Unload_lib clears the list, because the concatenation is
            ' evaluated left to right.
            Console.WriteLine("Keywords_count=" & lib_.Keywords_count() & " Unload_lib=" & lib_.Unload_lib())
            Return 0
        End Function
    End Module
End Namespace
