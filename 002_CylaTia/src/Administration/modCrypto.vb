' Imports native encrypt and decrypt routines that take a key, an input string and an output
' string, all by reference, and return an Integer.
Option Strict On 
Option Explicit On


Namespace Administration
Friend Module modCrypto
    Public Declare Function EncryptString Lib "MEAISO.DLL" (ByRef CryptoKey As String, ByRef InSting As String, ByRef OutString As String) As Integer
    Public Declare Function DecryptString Lib "MEAISO.DLL" (ByRef CryptoKey As String, ByRef InSting As String, ByRef OutString As String) As Integer
End Module
End Namespace
