' Builds and checks session keys from the post office and mailbox names. GenerateSessionKey passes
' "Postoffice-Mailbox" and the registry install key to the native EncryptBuffer. ValidateSession
' regenerates the key and compares it with the one supplied.
Imports CylaTia.Administration

Module modOption

    Private Declare Function EncryptBuffer Lib "MEAISO.DLL" (ByVal Hash As String, ByVal InputValue As String, ByVal OutputValue As String, ByVal OutputBufferLen As Integer) As Integer

    Function ValidateSession(ByVal SessionKey As String, ByVal Postoffice As String, ByVal Mailbox As String) As Boolean
        Dim ValidSession As Boolean
        Dim GenSessionKey As String
        ValidSession = False
        GenSessionKey = GenerateSessionKey(Postoffice, Mailbox)
        If (GenSessionKey = SessionKey) Then
            ValidSession = True
        End If
        ValidateSession = ValidSession
    End Function

    Public Function GenerateSessionKey(ByVal Postoffice As String, ByVal Mailbox As String) As String
        Dim RetVal As Long
        Dim sKey As String
        Dim sBuffer As String
        Dim sReturn As String
        Dim HashStr As String
        sReturn = ""

        sKey = ""
        sBuffer = ""
        On Error Resume Next

        ' The buffer length matches the 1024 passed to EncryptBuffer, which fills it in place. The
        ' text before the first NUL becomes the key.
        sBuffer = Space(1024)

        sKey = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Registration", "Install Key", "", "")

        HashStr = Postoffice & "-" & Mailbox
        RetVal = EncryptBuffer(sKey, HashStr, sBuffer, 1024)
        ' Any result other than 1, or any runtime error suppressed by On Error Resume Next, leaves
        ' the returned key empty.
        If (RetVal = 1) Then
            'SUCCESS
            sReturn = NonCString(sBuffer)
        End If
        Err.Clear()
        GenerateSessionKey = sReturn
    End Function

End Module
