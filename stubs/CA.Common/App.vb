' Stand-in for App of CA.Common, the maker's shared library, which can't be had here: only the
' member that ValidateTlogs calls.
Public NotInheritable Class App
    ''' <summary>
    ''' The folder that holds the running program, with no trailing separator.
    ''' </summary>
    Public Shared ReadOnly Property Path() As String
        Get
            Return IO.Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location)
        End Get
    End Property
End Class
