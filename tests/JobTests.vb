' Runs the built ValidateTlogs.exe under mono as a user does, in a new folder of tlogs.
Public Class JobTests
    ''' <summary>
    ''' Each instance gets its own random folder under the temp folder, and xUnit makes a new
    ''' instance for every test, so no two tests share tlogs, logs or exit codes.
    ''' </summary>
    Private mDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Set by run only after the program has exited, so a test reads it after its call to run.
    ''' </summary>
    Private mExitCode As Integer

    ''' <summary>
    ''' Makes the files in the test's folder: names and contents in turn.
    ''' </summary>
    Friend Shared Function MakeFiles(ByVal dir As String, ByVal ParamArray namesAndTexts() As String) As String
        ' Arguments pair up as name then text, so the count must be even; a name may hold
        ' subfolders, such as "in/a.tlg".
        Dim index As Integer

        For index = 0 To namesAndTexts.Length - 1 Step 2
            ' Creating the parent folder first lets a pair such as "good/.keep" with empty text
            ' make a folder that exists before the program runs.
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(dir, namesAndTexts(index))))
            File.WriteAllText(Path.Combine(dir, namesAndTexts(index)), namesAndTexts(index + 1))
        Next
        Return dir
    End Function

    Private Function run(ByVal arguments As String) As String
        ' The exe is taken from beside the test assembly and its path is quoted, so a folder with
        ' spaces stays one argument; the test's arguments follow as one command line.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ValidateTlogs.exe") & """ " & arguments)
        Dim output As String

        ' The folder must exist before it can be the working directory, even for tests that make
        ' no files.
        Directory.CreateDirectory(mDir)
        info.WorkingDirectory = mDir
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        ' Asks mono to map Windows-style paths and letter case onto the file system.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using program As Process = Process.Start(info)
            ' Reading all output before WaitForExit keeps the program from blocking on a full
            ' output pipe while the test waits for it to exit.
            output = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            mExitCode = program.ExitCode
        End Using
        Return output
    End Function

    <Fact>
    Public Sub HelpShowsUsage()
        ' Each spelling of help, the keyword form help=true included, must print the usage line
        ' and exit with 0.
        For Each arguments As String In New String() {"/?", "-?", "-help", "--HELP", "help=true"}
            Assert.Contains("ValidateTlogs KEYWORD=value (KEYWORD=value)...", run(arguments))
            Assert.Equal(0, mExitCode)
        Next
    End Sub

    <Fact>
    Public Sub NoParametersStartsWindowProgram()
        ' With no arguments the exe starts the window program, whose only output is this line;
        ' Trim drops the line end.
        Assert.Equal("ValidateTlogsWin started", run("").Trim())
        Assert.Equal(0, mExitCode)
    End Sub

    <Fact>
    Public Sub ParameterFileSuppliesKeywords()
        ' Comments stand on their own line and after a keyword; the tlog is good because its
        ' trailer count 2 matches its two records.
        MakeFiles(mDir, "in/a.tlg", "HDR|1" & vbLf & "TRL|2" & vbLf, _
            "run.par", "// tlogs to check" & vbLf & "TLOGS=in/*.tlg  // all of them" & vbLf & "FORMAT=ARS" & vbLf)
        Assert.Contains("Good Tlogs:    1", run("PARFILE=run.par"))
        Assert.Equal(0, mExitCode)
    End Sub

    <Fact>
    Public Sub LogGetsTheRunsEntries()
        Dim logText As String

        ' good.tlg has 2 records and trailer count 2; bad.tlg ends in a detail record, so record 2
        ' is not the trailer; 2 + 2 gives the 4 records processed.
        MakeFiles(mDir, "in/good.tlg", "H" & vbLf & "T,2" & vbLf, "in/bad.tlg", "H" & vbLf & "D" & vbLf)
        run("TLOGS=in/*.tlg FORMAT=T LOG=run.log")
        logText = File.ReadAllText(Path.Combine(mDir, "run.log"))
        ' Each log line starts with the date and time, then " - "; the number in brackets is the
        ' tlog's record count.
        Assert.Matches("\d{4}-\d\d-\d\d \d\d:\d\d:\d\d - \*\*\* Good tlog "".*good.tlg"" \(2\)", logText)
        Assert.Contains("bad.tlg"" Record 2: trailer ""T"" missing.", logText)
        Assert.Contains("- Bad Tlogs:     1", logText)
        Assert.Contains("- Records Processed: 4", logText)
        Assert.Contains("- Program completed", logText)
    End Sub

    <Fact>
    Public Sub WrongInputIsRejected()
        ' The empty tlog only gives the spec something to match; each case below is rejected for
        ' its parameters.
        MakeFiles(mDir, "in/a.tlg", "")
        For Each argumentsAndMessage As String() In New String()() { _
            New String() {"FORMAT=T", "Required parameter TLOGS is missing."}, _
            New String() {"TLOGS=in/*.tlg", "Required parameter FORMAT is missing."}, _
            New String() {"TLOGS=in/*.tlg FORMAT=X", "Invalid tlog format ""X""."}, _
            New String() {"TLOGS=in/*.tlg FORMAT=T stray", "Unrecognized parameter ""stray""."}, _
            New String() {"TLOGS=in/*.tlg FORMAT=T color=red", "Unrecognized parameter ""COLOR""."}}
            ' The reason follows on a later line and is escaped because it holds quotes; the
            ' keyword given as color comes back as COLOR, while the unnamed item keeps its case.
            Assert.Matches("^Error validating parameter\(s\)\..*\n" & Text.RegularExpressions.Regex.Escape(argumentsAndMessage(1)), _
                run(argumentsAndMessage(0)))
            Assert.Equal(1, mExitCode)
        Next
    End Sub

    <Fact>
    Public Sub TrovatoTlogsAreCounted()
        Dim output As String

        ' one.tlg has 3 records and count 3, two.tlg has 2 and 2, three.tlg has 3 but count 2; bad
        ' tlogs still count, giving 3 + 2 + 3 = 8. here.tlg lies outside in/, so only the second
        ' run sees it.
        MakeFiles(mDir, "in/one.tlg", "H,1" & vbLf & "D,a" & vbLf & "T,3" & vbLf, "in/two.tlg", "H,2" & vbLf & "T,2" & vbLf, _
            "in/three.tlg", "H,3" & vbLf & "D,a" & vbLf & "T,2" & vbLf, "here.tlg", "H,4" & vbLf & "T,2" & vbLf)
        output = run("TLOGS=in/*.tlg FORMAT=T FEEDBACK=2")
        Assert.Matches("\*\*\* Good tlog "".*one.tlg"" \(3\)", output)
        Assert.Matches("\*\*\* Good tlog "".*two.tlg"" \(2\)", output)
        Assert.Matches("\*\*\* Bad tlog "".*three.tlg"" Record 3: trailer count ""2"" does not match 3 records.", output)
        Assert.Contains("Good Tlogs:    2" & vbLf & "Bad Tlogs:     1" & vbLf & "Records Processed: 8", output)
        ' a spec with no folder part names the tlogs in the current folder
        Assert.Contains("Good Tlogs:    1" & vbLf & "Bad Tlogs:     0" & vbLf & "Records Processed: 2", run("TLOGS=*.tlg FORMAT=T"))
    End Sub

    <Fact>
    Public Sub ArsTlogsAreCounted()
        Dim output As String

        ' bad.tlg's trailer is record 2 of 3, so it fails there as a trailer between the first and
        ' last records; 3 + 3 gives 6 records processed.
        MakeFiles(mDir, "in/good.tlg", "HDR|1" & vbLf & "SAL|a" & vbLf & "TRL|3" & vbLf, "in/bad.tlg", "HDR|1" & vbLf & "TRL|2" & vbLf & "SAL|a" & vbLf)
        output = run("TLOGS=in/*.tlg FORMAT=A FEEDBACK=2")
        Assert.Matches("\*\*\* Good tlog "".*good.tlg"" \(3\)", output)
        Assert.Matches("\*\*\* Bad tlog "".*bad.tlg"" Record 2: header or trailer ""TRL""", output)
        Assert.Contains("Good Tlogs:    1" & vbLf & "Bad Tlogs:     1" & vbLf & "Records Processed: 6", output)
        ' Split at commas, "HDR|1" is one whole field that is not H, so both files fail as
        ' Trovato.
        Assert.Contains("Good Tlogs:    0" & vbLf & "Bad Tlogs:     2", run("TLOGS=in/*.tlg FORMAT=T"))
    End Sub

    <Fact>
    Public Sub TlogsAreMovedToTheirFolders()
        ' bad.tlg's single header is also its last record, so it fails as a missing trailer; the
        ' .keep files make both target folders exist.
        MakeFiles(mDir, "in/good.tlg", "H" & vbLf & "T,2" & vbLf, "in/bad.tlg", "H" & vbLf, "good/.keep", "", "bad/.keep", "")
        run("TLOGS=in/*.tlg FORMAT=T MOVEGOOD=good MOVEBAD=bad")
        Assert.Equal(0, mExitCode)
        Assert.True(File.Exists(Path.Combine(mDir, "good/good.tlg")))
        Assert.True(File.Exists(Path.Combine(mDir, "bad/bad.tlg")))
        ' Both tlogs have left in/, so nothing stays behind in the input folder.
        Assert.Empty(Directory.GetFiles(Path.Combine(mDir, "in")))
    End Sub
End Class
