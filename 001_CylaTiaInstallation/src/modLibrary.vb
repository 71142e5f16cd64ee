''' <summary>
''' Converts between null-terminated and plain strings: one cuts text at the first null character,
''' the other appends one.
''' </summary>
Module modLibrary
    Public Function NonCString(ByVal InString As String) As String

        Dim intPosition As Integer
        intPosition = InStr(1, InString, vbNullChar)
        If intPosition > 0 Then
            ' InStr is 1-based, so a null at position 4 keeps the first three characters.
            NonCString = Microsoft.VisualBasic.Left(InString, intPosition - 1)
        Else
            NonCString = (InString)
        End If
    End Function

    Public Function CString(ByVal InString As String) As String
        CString = InString & vbNullChar
    End Function

End Module
