' Lists certificate friendly names from a native library's tagged text output, and grants a user
' full control over the private-key file of each local-machine certificate whose subject names a
' given domain. ConfigureCert walks the LocalMachine personal store, AddAccessToCertificate
' resolves the RSA key container's folder through FindKeyLocation, and then appends an allow rule
' to that key file's ACL. FindKeyLocation checks the machine key folder first, then each subfolder
' of the current account's RSA key folder. GetSSLCertificateList is independent of the other three
' methods.
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Namespace Administration
Public Module Certificates

    Private Declare Function SSL_ListCertificates Lib "MESSL.DLL" (ByVal StoreType As String, ByVal ReturnBuffer As String, ByRef StoreAlg As Integer) As Integer
    Public Function GetSSLCertificateList() As List(Of Settings.SettingKeyValuePair)
        Dim lstReturnList As New List(Of Settings.SettingKeyValuePair)
        Dim sResult As String
        Dim sBuffer As String
        Dim i As Integer
        Dim sSearchBuffer As String
        Dim sReturnBuffer As String
        Dim sReturnValue As String
        Try

            ' The buffer is preallocated to 16384 spaces for the native call to fill, and the same
            ' size is passed as the third argument.
            sReturnBuffer = Space(16384)
            sResult = CStr(SSL_ListCertificates("", sReturnBuffer, 16384))
            ' Only IDs 1 to 200 are probed, each by its exact opening tag; for ID 3 the search is
            ' for <CERTIFICATE ID="3">. A missing ID is skipped without ending the loop.
            For i = 1 To 200
                sSearchBuffer = "<CERTIFICATE ID=""" & i & """>"
                sBuffer = GetSubString(sReturnBuffer, sSearchBuffer, "</CERTIFICATE>")
                If sBuffer <> "" Then
                    sSearchBuffer = "<FRIENDLY-NAME>"
                    sReturnValue = GetSubString(sBuffer, sSearchBuffer, "</FRIENDLY-NAME>")
                    ' The friendly name is both key and value, so duplicate names give duplicate
                    ' pairs and an empty name still adds a pair.
                    lstReturnList.Add(New Settings.SettingKeyValuePair(sReturnValue, sReturnValue))
                End If
            Next i
        Catch ex As Exception
            ' Pairs gathered before the failure are kept, and a "Problem" pair carrying the error
            ' text is appended.
            lstReturnList.Add(New Settings.SettingKeyValuePair("Problem", "Problem: " & Err.Description))
            Return lstReturnList
        End Try
        Return lstReturnList
    End Function


    ''' <summary>
    ''' This method configures the certificate for use with the given domain/user.
    ''' </summary>
    ''' <returns>Returns TRUE IF a valid certificate for the given domain was found. False otherwise.</returns>
    Public Function ConfigureCert(ByVal sDomain As String, ByVal sUser As String) As Boolean

        Dim oStore As New System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreName.My, System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
        Dim oCert As System.Security.Cryptography.X509Certificates.X509Certificate2
        Dim sSubject As String = ""
        Dim bCertApplied As Boolean = False

        Try
            oStore.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadWrite)

            Dim oEnumerator As System.Security.Cryptography.X509Certificates.X509Certificate2Enumerator
            oEnumerator = oStore.Certificates.GetEnumerator()
            While oEnumerator.MoveNext()
                oCert = oEnumerator.Current
                ' The test below is a case-insensitive substring search for cn= followed by the
                ' domain, either bare or wrapped in double quotes.
                sSubject = oCert.Subject
                ' cn="sdcsdcsdc" or CN=sdcsdcsdc on same certificate
                If InStr(sSubject, "cn=" & sDomain, CompareMethod.Text) > 0 Or InStr(sSubject, "cn=" & Chr(34) & sDomain & Chr(34), CompareMethod.Text) > 0 Then

                    ' A leading ".\" is removed, so ".\svc" becomes "svc". Every matching
                    ' certificate is processed, not just the first.
                    AddAccessToCertificate(oCert, sUser.Replace(".\", ""))
                    bCertApplied = True

                End If
            End While
        Catch
        Finally
            ' Errors are swallowed, so the result reflects only certificates handled before any
            ' failure. The store is still closed.
            oStore.Close()
        End Try
        Return bCertApplied
    End Function

    Private Sub AddAccessToCertificate(ByVal cert As System.Security.Cryptography.X509Certificates.X509Certificate2, ByVal sUser As String)

        Dim myRSA As System.Security.Cryptography.RSACryptoServiceProvider
        ' A key that is not an RSACryptoServiceProvider yields Nothing, and then no ACL is
        ' changed.
        myRSA = TryCast(cert.PrivateKey, System.Security.Cryptography.RSACryptoServiceProvider)

        ' assume the certificate has an RSACryptoServiceProvider
        If Not (myRSA Is Nothing) Then
            Dim keyfilepath As String = FindKeyLocation(myRSA.CspKeyContainerInfo.UniqueKeyContainerName)
            ' An empty path is FindKeyLocation's not-found result.
            If (keyfilepath.Length > 0) Then
                ' get the file info for the key file

                Dim fileinfo As New System.IO.FileInfo(keyfilepath & "\" & myRSA.CspKeyContainerInfo.UniqueKeyContainerName)

                ' get the file's current ACL
                Dim filesecurity As FileSecurity = fileinfo.GetAccessControl()

                ' add the new ACE, preserving the old ACL entries
                filesecurity.AddAccessRule(New FileSystemAccessRule(sUser, FileSystemRights.FullControl, AccessControlType.Allow))
                ' The existing entries are preserved alongside the added allow rule, and the
                ' merged ACL is written back to the file.
                fileinfo.SetAccessControl(filesecurity)
            End If
        End If

    End Sub


    Private Function FindKeyLocation(ByVal keyFileName As String) As String
        Dim allUserSettingsPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)

        ' look for machine keys
        Dim keyPath As String = allUserSettingsPath & "\Microsoft\Crypto\RSA\MachineKeys"
        Dim keyFiles() As String = System.IO.Directory.GetFiles(keyPath, keyFileName)

        If keyFiles.Length > 0 Then
            ' The folder is returned rather than the file path; the caller appends the container
            ' name.
            Return keyPath
        End If

        ' look for a service's user profile keys
        Dim userSettingsPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        Dim serviceKeyPath As String = userSettingsPath & "\Microsoft\Crypto\RSA\"
        ' Subfolders of the current account's RSA key folder are searched in order, and the first
        ' one holding the file wins.
        Dim serviceKeyDirs() As String = System.IO.Directory.GetDirectories(serviceKeyPath)

        ' enumerate the directories and look for the file
        If serviceKeyDirs.Length > 0 Then
            Dim subdir As String
            For Each subdir In serviceKeyDirs
                keyFiles = System.IO.Directory.GetFiles(subdir, keyFileName)
                If keyFiles.Length <> 0 Then
                    Return subdir
                End If
            Next
        End If

        Return ""
    End Function
End Module
End Namespace
