' Stand-in for NameValueParser of CA.Common, the maker's shared library, which can't be had here:
' only the members that ValidateTlogs calls.
Public NotInheritable Class NameValueParser
    ''' <summary>
    ''' Splits the text into items at white space outside double quotes, dropping the quotes; an
    ''' item KEY=value adds value under KEY, an item with no "=" goes under the key UNNAMED.
    ''' </summary>
    Public Shared Function ParseString(ByVal text As String) As NameValueCollection
        Dim result As New NameValueCollection
        addItems(result, text)
        Return result
    End Function

    ''' <summary>
    ''' Parses every line of the file as ParseString does, after dropping the text from the first
    ''' comment marker on.
    ''' </summary>
    Public Shared Function ParseFile(ByVal fileName As String, ByVal commentMarkers() As String) As NameValueCollection
        Dim result As New NameValueCollection
        Dim lineText As String
        Dim marker As String
        Dim markerAt As Integer

        For Each lineText In File.ReadAllLines(fileName)
            For Each marker In commentMarkers
                markerAt = lineText.IndexOf(marker)
                If markerAt >= 0 Then lineText = lineText.Substring(0, markerAt)
            Next
            addItems(result, lineText)
        Next
        Return result
    End Function

    Private Shared Sub addItems(ByVal result As NameValueCollection, ByVal text As String)
        Dim item As New Text.StringBuilder
        Dim quoted As Boolean
        Dim c As Char

        ' a space at the end closes the last item
        For Each c In text & " "
            If c = """"c Then
                quoted = Not quoted
            ElseIf Char.IsWhiteSpace(c) AndAlso Not quoted Then
                If item.Length > 0 Then addItem(result, item.ToString)
                item.Length = 0
            Else
                item.Append(c)
            End If
        Next
    End Sub

    Private Shared Sub addItem(ByVal result As NameValueCollection, ByVal item As String)
        Dim equalsAt As Integer = item.IndexOf("="c)

        If equalsAt < 0 Then
            result.Add("UNNAMED", item)
        Else
            result.Add(item.Substring(0, equalsAt), item.Substring(equalsAt + 1))
        End If
    End Sub
End Class
