' Stores signature text as files in a per-mailbox Identities directory below the configuration
' directory read from the registry. GetText and SetText both resolve their file through
' GetSignatureFilePath, which chooses HTMLFileName or TextFileName and builds the directory with
' GetIdentitiesConfigPath. Postoffice and Mailbox must be set first, because otherwise no path
' results. The display name is only held in memory.
Imports System
Imports System.IO

Partial Public Class ManagedSignature
    Inherits Signature

    Public Overrides Function GetDisplayName() As String
        Return Me.DisplayName
    End Function

    Public Overrides Function SetDisplayName(ByVal DisplayName As String) As Long
        Me.DisplayName = DisplayName
        Return 1
    End Function

    Public Overrides Function GetText(Optional ByVal IsHTML As Boolean = False) As String
        Dim strReturn As String = ""
        Dim strFile As String = ""

        strFile = GetSignatureFilePath(IsHTML)

        ' If there is no path or no file, or if reading fails, the result is an empty string.
        If System.IO.File.Exists(strFile) Then
            Try
                Dim FS As FileStream = New FileStream(strFile, FileMode.Open)
                Dim SR As StreamReader = New StreamReader(FS)
                strReturn = SR.ReadToEnd()
                SR.Close()
                FS.Close()
            Catch ex As Exception

            End Try
        End If

        Return strReturn
    End Function

    Public Overrides Function SetText(ByVal Text As String, Optional ByVal IsHTML As Boolean = False) As Long
        Dim lngReturn As Long = 0
        Dim strFile = GetSignatureFilePath(IsHTML)
        Dim FS As FileStream

        ' An empty path means Postoffice or Mailbox is unset, and 0 is returned without writing
        ' anything.
        If strFile <> "" Then
            Try
                Dim DirectoryInfo As DirectoryInfo
                DirectoryInfo = New DirectoryInfo(Path.GetDirectoryName(strFile))
                ' Creates the whole missing directory chain, so the first save for a new mailbox
                ' succeeds.
                If DirectoryInfo.Exists = False Then
                    DirectoryInfo.Create()
                End If

                ' FileMode.Create truncates an existing file, so the new text replaces the old
                ' signature entirely.
                FS = New FileStream(strFile, FileMode.Create)
                Dim SR As StreamWriter = New StreamWriter(FS)
                SR.Write(Text)
                SR.Close()
                FS.Close()
                lngReturn = 1
            Catch ex As Exception
                lngReturn = 0
            End Try
        End If

        Return lngReturn
    End Function

    Private Function GetIdentitiesConfigPath() As String
        Dim strPath As String = ""
        Dim strConfigPath As String

        If Postoffice = "" Or Mailbox = "" Then
            Return ""
        End If

        strConfigPath = CylaTia.Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Configuration Directory", "", "")
        ' For example, with configuration directory C:\Cfg, postoffice PO1 and mailbox bob, this
        ' gives C:\Cfg\Postoffices\PO1\Mailboxes\bob\Identities\; the trailing backslash lets the
        ' file name be appended directly.
        strPath = strConfigPath & "\Postoffices\" & Postoffice & "\Mailboxes\" & Mailbox & "\Identities\"

        Return strPath
    End Function

    Private Function GetSignatureFilePath(Optional ByVal IsHTML As Boolean = False) As String
        Dim strPath As String = ""
        Dim strConfigPath As String = ""
        Dim strFile As String = ""

        strConfigPath = GetIdentitiesConfigPath()
        If strConfigPath <> "" Then
            'Tries to get the config directory, no point trying if not set.
            strFile = IIf(IsHTML, HTMLFileName, TextFileName)
            strPath = strConfigPath & strFile
        End If
        Return strPath
    End Function
End Class
