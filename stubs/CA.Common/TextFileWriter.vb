' Stand-in for Logging.TextFileWriter of CA.Common, the maker's shared library, which can't be had
' here: only the members that ValidateTlogs calls.
Namespace Logging
    Public Class TextFileWriter
        Private mWriter As StreamWriter

        ''' <summary>
        ''' Creates the file, or empties it when append is False.
        ''' </summary>
        Public Sub New(ByVal fileName As String, ByVal append As Boolean)
            mWriter = New StreamWriter(fileName, append)
            ' the program never closes the writer, so every entry goes to the file at once
            mWriter.AutoFlush = True
        End Sub

        ''' <summary>
        ''' Writes one line: the date and time, a space and the text.
        ''' </summary>
        Public Sub WriteEntry(ByVal text As String)
            mWriter.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & text)
        End Sub
    End Class
End Namespace
