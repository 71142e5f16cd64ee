''' <summary>
''' Declares MEAISO.DLL entry points that encrypt or decrypt a string with a key, writing the result
''' into a string the caller passes in.
''' </summary>
Module modCrypto

    Declare Function EncryptString Lib "MEAISO.DLL" ( _
                    ByVal CryptoKey As String, _
                    ByVal InSting As String, _
                    ByVal OutString As String) As Integer

    Declare Function DecryptString Lib "MEAISO.DLL" ( _
                    ByVal CryptoKey As String, _
                    ByVal InSting As String, _
                    ByVal OutString As String) As Integer

End Module
