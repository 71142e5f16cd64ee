Imports Xunit
Imports CylaTia.Administration

''' <summary>
''' A postoffice and a mailbox added through the administration classes on the tab-file provider,
''' in a temporary configuration directory, then found again.
''' </summary>
Public Class PostofficeMailboxTests
    Implements IDisposable

    Private Const RootKey As String = "SOFTWARE\CylaTia\CylaTia"
    Private ReadOnly sDirectory As String = IO.Path.Combine(IO.Path.GetTempPath(), "cylatia-test-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly sOldConfiguration As String = RegistryAccess.GetRegistryString(RootKey, "Configuration Directory", "", "")
    Private ReadOnly sOldMailRoot As String = RegistryAccess.GetRegistryString(RootKey, "Mail Root", "", "")

    Public Sub New()
        IO.Directory.CreateDirectory(sDirectory)
        RegistryAccess.SetRegistryString(RootKey, "Configuration Directory", sDirectory)
        RegistryAccess.SetRegistryString(RootKey, "Mail Root", IO.Path.Combine(sDirectory, "mail"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Restore("Configuration Directory", sOldConfiguration)
        Restore("Mail Root", sOldMailRoot)
        IO.Directory.Delete(sDirectory, True)
    End Sub

    Private Shared Sub Restore(ByVal sValueName As String, ByVal sOldValue As String)
        If String.IsNullOrEmpty(sOldValue) Then
            RegistryAccess.DeleteRegistryValue(RootKey, sValueName)
        Else
            RegistryAccess.SetRegistryString(RootKey, sValueName, sOldValue)
        End If
    End Sub

    <Fact>
    Public Sub PostofficeAndMailboxAreFoundAgain()
        Using oPostoffice As New Postoffice
            oPostoffice.Name = "example"
            oPostoffice.Account = "example"
            oPostoffice.Status = 1
            Assert.Equal(1, oPostoffice.AddPostoffice())
        End Using

        Using oMailbox As New Mailbox
            oMailbox.Postoffice = "example"
            oMailbox.MailboxName = "jo"
            oMailbox.Status = 1
            oMailbox.Limit = 1024
            oMailbox.RedirectAddress = ""
            oMailbox.RedirectStatus = 0
            Assert.Equal(1, oMailbox.AddMailbox())
        End Using

        Using oPostoffice As New Postoffice
            oPostoffice.Name = "example"
            oPostoffice.Account = ""
            oPostoffice.Status = -1
            Assert.Equal(1, oPostoffice.FindFirstPostoffice())
            Assert.Equal("example", oPostoffice.Account)
        End Using

        Using oMailbox As New Mailbox
            oMailbox.Postoffice = "example"
            oMailbox.MailboxName = "jo"
            oMailbox.Status = -1
            oMailbox.Limit = -1
            oMailbox.RedirectAddress = ""
            oMailbox.RedirectStatus = -1
            oMailbox.Size = -1
            Assert.Equal(1, oMailbox.GetMailbox())
            Assert.Equal(1024, oMailbox.Limit)
            Assert.Equal(1, oMailbox.Status)
        End Using
    End Sub
End Class
