Imports Xunit
Imports CylaTia.Administration
Imports CylaTia.Messages

''' <summary>
''' A message file put in a mailbox's Inbox under a temporary mail root is listed by MailMessages
''' and read back by MailMessage.
''' </summary>
Public Class MailStoreTests
    Implements IDisposable

    Private Const RootKey As String = "SOFTWARE\CylaTia\CylaTia"
    Private ReadOnly sDirectory As String = IO.Path.Combine(IO.Path.GetTempPath(), "cylatia-store-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly sOldMailRoot As String = RegistryAccess.GetRegistryString(RootKey, "Mail Root", "", "")
    Private ReadOnly lOldUseMIME As Long = RegistryAccess.GetRegistryLong(RootKey, "Use MIME Library", 0, "")

    Public Sub New()
        IO.Directory.CreateDirectory(sDirectory)
        RegistryAccess.SetRegistryString(RootKey, "Mail Root", sDirectory)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If String.IsNullOrEmpty(sOldMailRoot) Then
            RegistryAccess.DeleteRegistryValue(RootKey, "Mail Root")
        Else
            RegistryAccess.SetRegistryString(RootKey, "Mail Root", sOldMailRoot)
        End If
        If lOldUseMIME = 0 Then
            RegistryAccess.DeleteRegistryValue(RootKey, "Use MIME Library")
        Else
            RegistryAccess.SetRegistryLong(RootKey, "Use MIME Library", lOldUseMIME)
        End If
        IO.Directory.Delete(sDirectory, True)
    End Sub

    ''' <summary>Read back by the legacy reader (the default) and by the MIME library ("Use MIME Library" 1).</summary>
    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    Public Sub MessageInInboxIsListedAndReadBack(ByVal UseMIMELibrary As Integer)
        RegistryAccess.SetRegistryLong(RootKey, "Use MIME Library", UseMIMELibrary)
        Dim sInbox As String = IO.Path.Combine(sDirectory, "example", "MAILROOT", "bob", "Inbox")
        IO.Directory.CreateDirectory(sInbox)
        IO.File.WriteAllText(IO.Path.Combine(sInbox, "A1B2.MAI"),
            "From: Alice <alice@example.com>" & vbCrLf &
            "To: bob@example.com" & vbCrLf &
            "Subject: Quarterly figures" & vbCrLf &
            "Date: Tue, 1 Dec 2026 10:00:00 +0000" & vbCrLf &
            "Content-Type: text/plain; charset=us-ascii" & vbCrLf &
            vbCrLf &
            "The figures are attached in spirit." & vbCrLf)

        Dim oMessages As New MailMessages With {.Postoffice = "example", .UserName = "bob", .RelativeFolderPath = "\Inbox"}
        Dim oList As DataView = oMessages.ListMessages()
        Assert.Equal(1, oList.Count)
        Assert.Equal("A1B2.MAI", CStr(oList(0)("MessageID")))
        Assert.Contains("Quarterly figures", CStr(oList(0)("Subject")))

        Dim oMessage As New MailMessage With {.Postoffice = "example", .UserName = "bob", .RelativeFolderPath = "\Inbox", .MessageID = "A1B2.MAI"}
        Assert.True(oMessage.GetMessage())
        Assert.Equal("Quarterly figures", oMessage.Subject)
        Assert.Contains("alice@example.com", oMessage.FromRecipientsEmail)
        Assert.Contains("The figures are attached in spirit.", oMessage.Body)
    End Sub

    ''' <summary>A draft saved from the compose form is listed in Drafts and read back with its body.</summary>
    <Fact>
    Public Sub SavedDraftIsListedAndReadBack()
        Dim oDraft As New MailMessage With {.Postoffice = "example", .UserName = "bob", .RelativeFolderPath = "\Drafts", .MessageID = "D1.MAI",
            .Subject = "Draft subject", .ToRecipients = "carol@example.com", .Body = "Hello draft"}
        Assert.Equal(1, oDraft.Compose_SaveMessageDetails(False, False))

        Dim oList As DataView = New MailMessages With {.Postoffice = "example", .UserName = "bob", .RelativeFolderPath = "\Drafts"}.ListMessages()
        Assert.Equal(1, oList.Count)
        Dim oMessage As New MailMessage With {.Postoffice = "example", .UserName = "bob", .RelativeFolderPath = "\Drafts", .MessageID = "D1.MAI"}
        Assert.True(oMessage.GetMessage())
        Assert.Contains("Hello draft", oMessage.Body)
    End Sub

    ''' <summary>A folder created in the mailbox is renamed, listed under its new name, and deleted.</summary>
    <Fact>
    Public Sub FolderIsRenamedAndDeleted()
        Dim sMailbox As String = IO.Path.Combine(sDirectory, "example", "MAILROOT", "bob")
        IO.Directory.CreateDirectory(sMailbox)
        Assert.True(CylaTia.Folders.MailFolder.CreateFolder("example", "bob", "", "\", "Projects"))
        Assert.True(CylaTia.Folders.MailFolder.RenameFolder("example", "bob", "", "\Projects", "Work"))
        Dim oFolders As New List(Of CylaTia.Folders.MailFolder.FolderProperties)
        CylaTia.Folders.MailFolder.ListChildren(oFolders, sMailbox, "\")
        Assert.Equal("\Work", Assert.Single(oFolders).RelativePath)
        Assert.True(CylaTia.Folders.MailFolder.DeleteFolder("example", "bob", "", "\Work"))
        Assert.False(IO.Directory.Exists(IO.Path.Combine(sMailbox, "Work")))
    End Sub

End Class
