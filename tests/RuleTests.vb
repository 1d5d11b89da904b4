Imports CA.Common
Imports ValidateTlogs

' The rules under the jobs: tlog structure, parameter parsing and the file checks.
Public Class RuleTests
    ''' <summary>
    ''' A random folder per instance, filled through JobTests.MakeFiles.
    ''' </summary>
    Private mDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    <Fact>
    Public Sub ValidatorFindsEachFault()
        Dim validator As New TlogValidator(TlogFormat.Trovato)

        ' In notrailer.tlg the T of "D,T" is a second field, not a record type; blank.tlg's empty
        ' middle line fails before the count is checked.
        JobTests.MakeFiles(mDir, "empty.tlg", "", "noheader.tlg", "D" & vbLf & "T,2", "notrailer.tlg", "H" & vbLf & "D,T", _
            "header.tlg", "H" & vbLf & "H" & vbLf & "T,3", "trailer.tlg", "H" & vbLf & "T,3" & vbLf & "T,3", _
            "count.tlg", "H" & vbLf & "T,3", "text.tlg", "H" & vbLf & "T,x", "blank.tlg", "H" & vbLf & vbLf & "T,3", "nocount.tlg", "H" & vbLf & "T")
        For Each fileAndMessage As String() In New String()() { _
            New String() {"empty.tlg", "File has no records."}, _
            New String() {"noheader.tlg", "Record 1: header ""H"" missing."}, _
            New String() {"notrailer.tlg", "Record 2: trailer ""T"" missing."}, _
            New String() {"header.tlg", "Record 2: header or trailer ""H"" between the first and last records."}, _
            New String() {"trailer.tlg", "Record 2: header or trailer ""T"" between the first and last records."}, _
            New String() {"count.tlg", "Record 2: trailer count ""3"" does not match 2 records."}, _
            New String() {"text.tlg", "Record 2: trailer count ""x"" does not match 2 records."}, _
            New String() {"nocount.tlg", "Record 2: trailer count """" does not match 2 records."}, _
            New String() {"blank.tlg", "Record 2: empty record type."}}
            ' One validator serves every file: each Validate sets the count and clears the message
            ' before checking, so each assertion sees only its own file.
            Assert.False(validator.Validate(Path.Combine(mDir, fileAndMessage(0))))
            Assert.Equal(fileAndMessage(1), validator.ErrorMessage)
        Next
        ' The count is blank.tlg's, the last file validated: H, an empty line and T,3 make three
        ' records even though the file is bad.
        Assert.Equal(3, validator.RecordCount)
        ' The exception comes from reading the file, before the count and message are reset, so
        ' both still hold blank.tlg's values.
        Assert.Throws(Of FileNotFoundException)(Function() validator.Validate(Path.Combine(mDir, "missing.tlg")))
    End Sub

    <Fact>
    Public Sub ParserSplitsItems()
        ' Quotes keep a whole item with its space, and NameValueCollection keys ignore case, so
        ' log is found as LOG; A==1 splits at its first "=", and a=2 adds a second value under A.
        Dim params As Specialized.NameValueCollection = NameValueParser.ParseString("""TLOGS=/a b/*.tlg"" log=""x y""  stray A==1 a=2")

        Assert.Equal("/a b/*.tlg", params("TLOGS"))
        Assert.Equal("x y", params("LOG"))
        Assert.Equal("stray", params("UNNAMED"))
        Assert.Equal(New String() {"=1", "2"}, params.GetValues("A"))
    End Sub

    <Fact>
    Public Sub ParserDropsComments()
        ' Each line is cut at its first marker: "#x" goes from FORMAT=T, the note from TLOGS, and
        ' the comment-only line leaves nothing.
        JobTests.MakeFiles(mDir, "p.par", "// header" & vbLf & "TLOGS=a.tlg // note" & vbLf & "FORMAT=T#x" & vbLf)
        Dim params As Specialized.NameValueCollection = NameValueParser.ParseFile(Path.Combine(mDir, "p.par"), New String() {"//", "#"})

        ' Only two keys, in the order added: lines cut down to nothing add no UNNAMED entry.
        Assert.Equal(New String() {"TLOGS", "FORMAT"}, params.AllKeys)
        Assert.Equal("a.tlg", params("TLOGS"))
        Assert.Equal("T", params("FORMAT"))
    End Sub

    <Fact>
    Public Sub FileChecksKeepTheirRules()
        JobTests.MakeFiles(mDir, "a.tlg", "", "to/a.tlg", "")
        ' A wildcard spec passes when its folder exists; one under a missing folder fails, and one
        ' ending in a separator has an empty name part.
        Assert.True(FileSystem.IsValidFileSpec(Path.Combine(mDir, "*.t?g")))
        Assert.False(FileSystem.IsValidFileSpec(Path.Combine(mDir, "none/*.tlg")))
        Assert.False(FileSystem.IsValidFileSpec(mDir & "/"))
        Assert.True(FileSystem.IsValidFileName("run.log"))
        ' Wildcards are allowed in a spec but not in a file name.
        Assert.False(FileSystem.IsValidFileName("run*.log"))
        Assert.False(FileSystem.IsValidFileName(mDir & "/"))
        ' to/a.tlg already exists, so File.Move throws and the source file stays where it was.
        Assert.Throws(Of IOException)(Function() FileSystem.MoveFileToDir(Path.Combine(mDir, "a.tlg"), Path.Combine(mDir, "to/")))
        Assert.True(File.Exists(Path.Combine(mDir, "a.tlg")))
    End Sub
End Class
