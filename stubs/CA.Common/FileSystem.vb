' Stand-in for FileSystem of CA.Common, the maker's shared library, which can't be had here: only
' the members that ValidateTlogs calls.
Public NotInheritable Class FileSystem
    ''' <summary>
    ''' True when the folder part (the current folder when there is none) names a folder that exists
    ''' and the file-name part is not empty and holds only valid file-name characters or the
    ''' wildcards * and ?.
    ''' </summary>
    Public Shared Function IsValidFileSpec(ByVal spec As String) As Boolean
        Return isValidPath(spec) AndAlso Directory.Exists(Path.GetDirectoryName(Path.Combine(".", spec))) AndAlso _
            isValidName(Path.GetFileName(spec), True)
    End Function

    ''' <summary>
    ''' True when the name is not empty, holds no invalid path character, and its file-name part
    ''' is not empty and holds no invalid file-name character and no wildcard.
    ''' </summary>
    Public Shared Function IsValidFileName(ByVal name As String) As Boolean
        Return isValidPath(name) AndAlso isValidName(Path.GetFileName(name), False)
    End Function

    ''' <summary>
    ''' Moves the file into the folder (given ending in a separator) under its own name and returns
    ''' the new full name; a file of that name already there is an error.
    ''' </summary>
    Public Shared Function MoveFileToDir(ByVal fileName As String, ByVal dirName As String) As String
        Dim newName As String = Path.GetFullPath(dirName & Path.GetFileName(fileName))

        File.Move(fileName, newName)
        Return newName
    End Function

    Private Shared Function isValidPath(ByVal name As String) As Boolean
        Return name <> String.Empty AndAlso name.IndexOfAny(Path.GetInvalidPathChars) < 0
    End Function

    Private Shared Function isValidName(ByVal name As String, ByVal wildcards As Boolean) As Boolean
        If name = String.Empty OrElse name.IndexOfAny(Path.GetInvalidFileNameChars) >= 0 Then Return False
        Return wildcards OrElse name.IndexOfAny(New Char() {"*"c, "?"c}) < 0
    End Function
End Class
