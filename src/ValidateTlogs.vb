' Validates a set of tlog files from the command line and optionally sorts them into "good" and
' "bad" folders. Main first checks for a help request and for an empty command line, which
' launches a separate window program instead. It then reads the keyword parameters into one shared
' collection, checks them into module fields, and validates every matching file. Finally it
' reports counts and elapsed time. Every step writes through writeLogEntry, which stays silent
' until a LOG parameter opens the file, and every failure is wrapped in an ApplicationException
' that Main unwinds and reports.
Option Explicit On
Option Strict On

Imports System.IO
Imports CA.Common
Imports CA.Common.Logging

Module ValidateTlogs
    ''' <summary>
    ''' Starts as an empty collection so the key loops still run when the command line yields
    ''' nothing to parse; a parsed command line replaces it.
    ''' </summary>
    Private mParams As New Specialized.NameValueCollection
    ''' <summary>
    ''' The default of 1 shows summary statistics but not per-file results; only the tests "&gt; 0"
    ''' and "&gt; 1" read it.
    ''' </summary>
    Private mFeedbackLevel As Integer = 1
    Private mTlogFileSpec As String
    Private mBadDir As String
    Private mGoodDir As String
    ''' <summary>
    ''' Left at 0 until FORMAT is seen; since the enum starts at 1, 0 means "not given".
    ''' </summary>
    Private mTlogFormat As TlogFormat
    Private mGoodTlogCount As Integer
    Private mGoodRecordCount As Integer
    Private mBadTlogCount As Integer
    Private mBadRecordCount As Integer
    Private mElapsed As New TimeSpan
    Private mLogWriter As TextFileWriter

    <STAThread()> _
    Public Sub Main()
        Dim beginTime As DateTime
        Dim endTime As DateTime

        ' Help is checked before the UI launch, so "/?" prints usage rather than opening the
        ' window program. The clock starts before parameter parsing, so the reported time includes
        ' setup and logging.
        Try
            ' check and show usage instructions
            If showUsage() Then Exit Sub

            If showUI() Then Exit Sub

            beginTime = Now()
            getCommandLineParameters()
            validateCommandLineParameters()

            validateTlogFiles()

            endTime = Now()
            mElapsed = endTime - beginTime

            showStatistics()
            writeLogEntry("- Program completed")
        Catch ex As Exception
            ' Any failure ends with exit code 1; a normal return gives 0.
            showExceptions(ex)
            Environment.Exit(1)
        End Try
    End Sub

    Private Sub getCommandLineParameters()
        Dim paramString As String
        Dim paramCollection As Specialized.NameValueCollection
        Dim paramFileName As String
        Dim keyString As String

        ' get command-line parameters
        ' - use the NameValueParser to create a parameter collection
        ' - the parameter collection functions are not case-sensitive
        paramString = Command()
        paramString = paramString.Trim
        ' The collection's keys are compared without regard to case, so "tlogs=..." and
        ' "TLOGS=..." reach the same entry.
        If paramString <> String.Empty Then mParams = NameValueParser.ParseString(paramString)

        ' check for parameter file
        For Each keyString In mParams.Keys
            If keyString.ToUpper = "PARFILE" Then
                ' Only the first value is used if PARFILE is repeated.
                paramFileName = mParams.GetValues(keyString)(0)
            End If
        Next

        ' if a parameter file was specified, add it to the collection
        ' - note that the parameter file parameters are not case-sensitive, either
        If paramFileName <> String.Empty Then
            Try
                paramCollection = NameValueParser.ParseFile(paramFileName, New String() {"//"})
                ' the existing collection is updated with any parameters
                ' read from the parameter file
                mParams.Add(paramCollection)
            Catch ex As Exception
                Throw New ApplicationException _
                    ("Error reading parameter file """ & paramFileName & """.", ex)
            End Try
        End If
    End Sub

    Private Sub validateCommandLineParameters()
        Dim paramValue As String
        Dim paramKey As String

        ' validate parameters
        Try
            ' validate parameters
            For Each paramKey In mParams.Keys
                ' Keys are visited in collection order and each is checked as it comes. The first
                ' invalid one throws and stops the loop, so later keys are never examined.
                Select Case paramKey.ToUpper
                    ' tlogs keyword
                    ' - validate filespec
                    Case "TLOGS"
                        paramValue = mParams.GetValues(paramKey)(0) ' command-line parameter can only have one value
                        If FileSystem.IsValidFileSpec(paramValue) = True Then
                            mTlogFileSpec = paramValue
                        Else
                            Throw New ApplicationException("Invalid tlog filespec """ & paramValue & """.")
                        End If

                    ' log keyword
                    ' - validate filename
                    Case "LOG"
                        paramValue = mParams.GetValues(paramKey)(0) ' command-line parameter can only have one value
                        If FileSystem.IsValidFileName(paramValue) = True Then
                            ' The log opens here, partway through the key loop, so any failure on a
                            ' key handled before LOG is never written to the file.
                            mLogWriter = New TextFileWriter(paramValue, True)
                            writeLogEntry(String.Empty)
                            writeLogEntry("- Program started")
                        Else
                            Throw New ApplicationException("Invalid log filename """ & paramValue & """.")
                        End If

                    ' movebad keyword
                    ' - validate folder name
                    Case "MOVEBAD"
                        paramValue = mParams.GetValues(paramKey)(0) ' command-line parameter can only have one value
                        If Directory.Exists(paramValue) = True Then
                            ' The path is made absolute and given a trailing backslash, e.g. "bad"
                            ' in C:\run becomes "C:\run\bad\", so it can serve as a plain folder
                            ' prefix.
                            mBadDir = Path.GetFullPath(paramValue)
                            If mBadDir.EndsWith("\") = False Then
                                mBadDir = mBadDir & "\"
                            End If
                        Else
                            Throw New ApplicationException("Invalid bad directory """ & paramValue & """.")
                        End If

                    ' movegood keyword
                    ' - validate folder name
                    Case "MOVEGOOD"
                        paramValue = mParams.GetValues(paramKey)(0) ' command-line parameter can only have one value
                        If Directory.Exists(paramValue) = True Then
                            mGoodDir = Path.GetFullPath(paramValue)
                            If mGoodDir.EndsWith("\") = False Then
                                mGoodDir = mGoodDir & "\"
                            End If
                        Else
                            Throw New ApplicationException("Invalid good directory """ & paramValue & """.")
                        End If

                    ' format keyword
                    ' - validate tlog format
                    Case "FORMAT"
                        paramValue = mParams.GetValues(paramKey)(0) ' command-line parameter can only have one value
                        Select Case paramValue.ToUpper
                            Case "TROVATO", "T"
                                mTlogFormat = TlogFormat.Trovato
                            Case "ARS", "A"
                                mTlogFormat = TlogFormat.ARS
                            Case Else
                                Throw New ApplicationException("Invalid tlog format """ & paramValue & """.")
                        End Select

                    ' feedback keyword
                    ' - validate feedback level
                    Case "FEEDBACK"
                        paramValue = mParams.GetValues(paramKey)(0) ' command-line parameter can only have one value
                        Select Case paramValue
                            ' Level 3 is accepted but behaves like 2, because output only tests ">
                            ' 0" and "> 1".
                            Case "0", "1", "2", "3"
                                mFeedbackLevel = CInt(paramValue)
                            Case Else
                                Throw New ApplicationException("Invalid feedback level """ & paramValue & """.")
                        End Select

                    ' parfile keyword - skip
                    Case "PARFILE"
                        ' do nothing

                    ' unnamed parameter
                    Case "UNNAMED"
                        paramValue = mParams.GetValues(paramKey)(0) ' command-line parameter can only have one value
                        Throw New ApplicationException("Unrecognized parameter """ & paramValue & """.")

                    ' unrecognized keywords
                    Case Else
                        Throw New ApplicationException("Unrecognized parameter """ & paramKey.ToUpper & """.")
                End Select
            Next

            ' check for required parameters
            ' - filespec set in parameter loop
            If mTlogFileSpec = String.Empty Then
                Throw New ApplicationException("Required parameter TLOGS is missing.")
            End If

            ' With the enum starting at 1, a field still at 0 fails both comparisons, e.g. when
            ' FORMAT never appeared.
            If mTlogFormat <> TlogFormat.ARS AndAlso _
               mTlogFormat <> TlogFormat.Trovato Then
                Throw New ApplicationException("Required parameter FORMAT is missing.")
            End If

        Catch ex As Exception
            ' Wrapping adds an outer message; showExceptions later prints both layers, outer
            ' first.
            Throw New ApplicationException _
                ("Error validating parameter(s).", ex)
        End Try
    End Sub

    Private Sub validateTlogFiles()
        Dim badFilename As String
        Dim goodFilename As String
        Dim dirInfo As DirectoryInfo
        Dim dirFiles() As FileInfo
        ' One validator is reused for every file. RecordCount and ErrorMessage are read right
        ' after each Validate call, so they describe that file only.
        Dim validator As TlogValidator = New TlogValidator(mTlogFormat)
        Dim fileInfo As FileInfo

        Try
            ' find files matching the specified file spec
            ' - a spec with no folder part names files in the current folder
            dirInfo = New DirectoryInfo(Path.GetDirectoryName(Path.Combine(".", mTlogFileSpec)))
            ' Only the file-name part is used as the search pattern, so wildcards are honoured
            ' there but not in the folder part.
            dirFiles = dirInfo.GetFiles(Path.GetFileName(mTlogFileSpec))

            ' validate them
            For Each fileInfo In dirFiles
                If validator.Validate(fileInfo.FullName) Then
                    ' this is a good tlog
                    mGoodTlogCount = mGoodTlogCount + 1
                    mGoodRecordCount = mGoodRecordCount + validator.RecordCount
                    If mFeedbackLevel > 1 Then
                        Console.WriteLine("*** Good tlog """ & _
                            fileInfo.FullName & """ (" & _
                            validator.RecordCount & ")")
                    End If
                    writeLogEntry("- *** Good tlog """ & _
                        fileInfo.FullName & """ (" & _
                        validator.RecordCount & ")")

                    ' if specifed, move it to the good folder
                    If mGoodDir <> String.Empty Then
                        ' The name returned by MoveFileToDir, not a recomputed one, is what gets
                        ' reported as the destination.
                        goodFilename = FileSystem.MoveFileToDir(fileInfo.FullName, mGoodDir)
                        If mFeedbackLevel > 1 Then
                            Console.WriteLine("    Moved """ & _
                                fileInfo.FullName & """ to """ & _
                                goodFilename & """")
                        End If
                        writeLogEntry("-     Moved """ & _
                            fileInfo.FullName & """ to """ & _
                            goodFilename & """")
                    End If

                Else
                    ' this is a bad tlog
                    mBadTlogCount = mBadTlogCount + 1
                    ' Records of bad tlogs are counted too, so the later "Records Processed" total
                    ' covers both outcomes.
                    mBadRecordCount = mBadRecordCount + validator.RecordCount
                    If mFeedbackLevel > 1 Then
                        Console.WriteLine("*** Bad tlog """ & _
                            fileInfo.FullName & """ " & validator.ErrorMessage)
                    End If
                    ' Log lines start with a marker: "+" flags a bad tlog, "-" ordinary progress,
                    ' and "!" an exception, which makes bad results easy to pick out of the file.
                    writeLogEntry("+ *** Bad tlog """ & _
                        fileInfo.FullName & """ " & validator.ErrorMessage)

                    ' if specified, move it to the bad folder
                    If mBadDir <> String.Empty Then
                        badFilename = FileSystem.MoveFileToDir(fileInfo.FullName, mBadDir)
                        If mFeedbackLevel > 1 Then
                            Console.WriteLine("    Moved """ & _
                                fileInfo.FullName & """ to """ & _
                                badFilename & """")
                        End If
                        writeLogEntry("-     Moved """ & _
                            fileInfo.FullName & """ to """ & _
                            badFilename & """")
                    End If

                End If

            Next
        Catch ex As Exception
            Throw New ApplicationException _
                ("Error checking tlogs.", ex)
        End Try
    End Sub

    Private Sub showStatistics()
        ' Console output is gated by feedback level, but the same lines always go to the log if
        ' one is open.
        If mFeedbackLevel > 0 Then
            ' Counts are right-aligned in four characters, e.g. 7 becomes "   7", so the two lines
            ' line up.
            Console.WriteLine("Good Tlogs: " & mGoodTlogCount.ToString.PadLeft(4, " "c))
            Console.WriteLine("Bad Tlogs:  " & mBadTlogCount.ToString.PadLeft(4, " "c))
            Console.WriteLine("Records Processed: " & (mGoodRecordCount + mBadRecordCount).ToString)
            ' Whole seconds come from TotalSeconds and the fraction from the Milliseconds
            ' component. An elapsed time of 75.042 s prints "75.042"; with 5 ms it prints "75.005"
            ' because of the "000" format.
            Console.WriteLine("Elapsed Time (s): " & CLng(Math.Floor(mElapsed.TotalSeconds)).ToString & "." & mElapsed.Milliseconds.ToString("000"))
        End If
        writeLogEntry("- Good Tlogs: " & mGoodTlogCount.ToString.PadLeft(4, " "c))
        writeLogEntry("- Bad Tlogs:  " & mBadTlogCount.ToString.PadLeft(4, " "c))
        writeLogEntry("- Records Processed: " & (mGoodRecordCount + mBadRecordCount).ToString)
        writeLogEntry("- Elapsed Time (s): " & CLng(Math.Floor(mElapsed.TotalSeconds)).ToString & "." & mElapsed.Milliseconds.ToString("000"))
    End Sub

    Private Function showUsage() As Boolean
        Dim paramString As String

        ' The whole command line is upper-cased and only its start is tested, so "help=true
        ' tlogs=x" shows usage, but the same words in another order do not.
        paramString = Command.Trim.ToUpper
        If paramString.StartsWith("/?") OrElse _
           paramString.StartsWith("-?") OrElse _
           paramString.StartsWith("-HELP") OrElse _
           paramString.StartsWith("--HELP") OrElse _
           paramString.StartsWith("HELP=TRUE") Then
            Console.WriteLine("Validates tlog files.")
            Console.WriteLine()
            Console.WriteLine("Usage:")
            Console.WriteLine("ValidateTlogs KEYWORD=value (KEYWORD=value)...")
            Console.WriteLine()
            Console.WriteLine("Keyword           Description (Default)")
            Console.WriteLine("---------------------------------------------------")
            Console.WriteLine("TLOGS             filespec of tlogs to be validated")
            Console.WriteLine("FORMAT            tlog format:")
            Console.WriteLine("                    [T]ROVATO  Trovato")
            Console.WriteLine("                    [A]RS      ARS/3")
            Console.WriteLine("LOG               log file")
            Console.WriteLine("MOVEGOOD          folder to move good tlogs")
            Console.WriteLine("MOVEBAD           folder to move bad tlogs")
            Console.WriteLine("FEEDBACK          feedback level for display (1):")
            Console.WriteLine("                    0  error messages")
            Console.WriteLine("                    1  + summary statistics")
            Console.WriteLine("                    2  + results of each validation")
            Console.WriteLine("PARFILE           parameter file")
            ' True tells Main to stop without parsing or validating anything.
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub showExceptions(ByVal ex As Exception)
        ' The exception chain is walked outermost first. A bad format therefore prints "Error
        ' validating parameter(s)." followed by the inner "Invalid tlog format ..." line, each
        ' with its source and method.
        While Not ex Is Nothing
            Console.WriteLine(ex.Message & " (" & ex.Source & "->" & ex.TargetSite.Name & ")")
            writeLogEntry("! " & ex.Message & " (" & ex.Source & "->" & ex.TargetSite.Name & ")")
            ex = ex.InnerException
        End While
    End Sub

    Private Sub writeLogEntry(ByVal entryText As String)
        ' Static keeps this flag across calls, so after one failed write every later entry is
        ' dropped for the rest of the run.
        Static disabled As Boolean

        Try
            ' if the log is disabled or never opened, we won't write to it
            If disabled Then Exit Sub
            ' Entries made before LOG is processed, or when no LOG is given, are silently
            ' discarded.
            If mLogWriter Is Nothing Then Exit Sub

            ' otherwise, write the entry to the log file
            mLogWriter.WriteEntry(entryText)
        Catch
            ' if we get an error writing to the file, turn off logging
            disabled = True
            ' Errors while logging are swallowed here so that logging can never turn a successful
            ' run into a failure.
            mLogWriter = Nothing
        End Try
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Handles UI startup
    '''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function showUI() As Boolean
        ' With no arguments at all the window program is started and this one stops. Otherwise the
        ' function ends without a Return, so it yields the default False and Main carries on.
        If Command.Trim = String.Empty Then
            ' start interface here
            Process.Start(App.Path & "\ValidateTlogsWin.exe")
            Return True
        End If
    End Function
End Module

Public Enum TlogFormat
    ''' <summary>
    ''' Numbering starts at 1 so that an unset field (0) matches neither member.
    ''' </summary>
    Trovato = 1
    ARS = 2
End Enum
