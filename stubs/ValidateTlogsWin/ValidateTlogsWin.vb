' Stand-in for ValidateTlogsWin.exe, the window program that ValidateTlogs starts when it is given
' no parameters. The real window program is another program, not in this repository; this one
' only says that it was started.
Module ValidateTlogsWin
    Public Sub Main()
        Console.WriteLine("ValidateTlogsWin started")
    End Sub
End Module
