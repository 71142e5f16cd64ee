''' <summary>
''' Converts between NUL-terminated strings used by native calls and ordinary strings.
''' </summary>
Module modLibrary

    Function NonCString(ByVal InString As String) As String
        Dim RetVal As String
        Dim Eos As Integer
        ' InStr is 1-based: for "ab" & Chr(0) & "cd", Eos is 3 and the result is "ab". With no NUL
        ' the input is returned unchanged.
        Eos = InStr(1, InString, Chr(0))
        If (Eos > 0) Then
            RetVal = Left(InString, Eos - 1)
        Else
            RetVal = InString
        End If
        NonCString = RetVal
    End Function

    Function CString(ByVal InString As String) As String
        CString = InString & vbNullChar
    End Function

End Module
