' Wraps modCrypto's string encryption and decryption: callers set SourceString, call Encrypt or
' Decrypt, then read TargetString and the returned integer. Each call fills a null-padded buffer
' through modCrypto and keeps the text before its first null.
Namespace Administration

    Public Class Crypto

        ''' <summary>
        ''' Fixed key used by both Encrypt and Decrypt.
        ''' </summary>
        Const Key As String = "http://www"
        Public SourceString As String
        Public TargetString As String

        Public Function Encrypt() As Integer
            Try
                ' Output buffer of 2048 null characters; the result is cut at the first null, so a
                ' buffer with no null left yields an empty TargetString.
                Dim sTargetEncrypt As String = New [String](ControlChars.NullChar, 2048)
                Dim sKey As String
                Dim sSource As String

                Dim iReturnValue As Integer
                Dim iIndex As Integer

                sSource = SourceString + ControlChars.NullChar
                sKey = Key + ControlChars.NullChar

                iReturnValue = modCrypto.EncryptString(sKey, sSource, sTargetEncrypt)

                'Check for first null
                iIndex = InStr(sTargetEncrypt, ControlChars.NullChar)
                If iIndex > 0 Then
                    TargetString = Left(sTargetEncrypt, iIndex - 1)
                Else
                    TargetString = ""
                End If
                Return iReturnValue
            Catch ex As Exception
                ' On any exception TargetString is cleared and the function returns Integer's
                ' default of 0.
                TargetString = ""
            End Try
        End Function

        Public Function Decrypt() As Integer
            Try
                ' Uses the same 2048-null buffer and first-null truncation as Encrypt.
                Dim sTargetDecrypt As String = New [String](ControlChars.NullChar, 2048)
                Dim iReturnValue As Integer
                Dim iIndex As Integer
                Dim sKey As String
                Dim sSource As String
                sSource = SourceString + ControlChars.NullChar
                sKey = Key + ControlChars.NullChar
                iReturnValue = modCrypto.DecryptString(Key, sSource, sTargetDecrypt)

                'Check for first null
                iIndex = InStr(sTargetDecrypt, ControlChars.NullChar)
                If iIndex > 0 Then
                    TargetString = Left(sTargetDecrypt, iIndex - 1)
                Else
                    TargetString = ""
                End If
                Return iReturnValue
            Catch ex As Exception
                TargetString = ""
            End Try
        End Function

    End Class

End Namespace
