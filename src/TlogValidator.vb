''' <summary>
''' Checks the structure of one tlog at a time: one record a line, the first field the record type,
''' a header first, a trailer last that holds the number of records, and detail records between.
''' </summary>
Public Class TlogValidator
    Private mSeparator As Char
    Private mHeaderType As String
    Private mTrailerType As String
    Private mRecordCount As Integer
    Private mErrorMessage As String

    Public Sub New(ByVal format As TlogFormat)
        ' Trovato fields are separated by commas, ARS/3 fields by bars
        If format = TlogFormat.Trovato Then
            mSeparator = ","c
            mHeaderType = "H"
            mTrailerType = "T"
        Else
            mSeparator = "|"c
            mHeaderType = "HDR"
            mTrailerType = "TRL"
        End If
    End Sub

    ''' <summary>
    ''' Number of records in the file last validated, good or bad.
    ''' </summary>
    Public ReadOnly Property RecordCount() As Integer
        Get
            Return mRecordCount
        End Get
    End Property

    ''' <summary>
    ''' Why the file last validated is bad; empty for a good tlog.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return mErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' Returns True for a good tlog. A file that can't be read throws.
    ''' </summary>
    Public Function Validate(ByVal fileName As String) As Boolean
        Dim records() As String = File.ReadAllLines(fileName)
        Dim fields() As String
        Dim recordType As String
        Dim countText As String
        Dim trailerCount As Integer
        Dim index As Integer

        mRecordCount = records.Length
        mErrorMessage = String.Empty
        If mRecordCount = 0 Then Return fail("File has no records.")

        For index = 1 To mRecordCount
            fields = records(index - 1).Split(mSeparator)
            recordType = fields(0)
            If recordType = String.Empty Then
                Return fail("Record " & index & ": empty record type.")
            ElseIf index = 1 AndAlso recordType <> mHeaderType Then
                Return fail("Record 1: header """ & mHeaderType & """ missing.")
            ElseIf index = mRecordCount AndAlso recordType <> mTrailerType Then
                Return fail("Record " & index & ": trailer """ & mTrailerType & """ missing.")
            ElseIf index > 1 AndAlso index < mRecordCount AndAlso _
                   (recordType = mHeaderType OrElse recordType = mTrailerType) Then
                Return fail("Record " & index & ": header or trailer """ & recordType & """ between the first and last records.")
            End If
        Next

        ' fields now holds the trailer's; its second field counts every record, header and trailer
        ' included
        countText = If(fields.Length < 2, String.Empty, fields(1))
        If Not Integer.TryParse(countText, trailerCount) OrElse trailerCount <> mRecordCount Then
            Return fail("Record " & mRecordCount & ": trailer count """ & countText & """ does not match " & _
                mRecordCount & " records.")
        End If
        Return True
    End Function

    Private Function fail(ByVal message As String) As Boolean
        mErrorMessage = message
        Return False
    End Function
End Class
