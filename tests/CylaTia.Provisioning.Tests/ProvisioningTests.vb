Imports System.IO
Imports Microsoft.Win32
Imports CylaTia.Administration
Imports CylaTia.Provision
Imports Xunit

''' <summary>
''' The provisioning engine over a temporary tab-file configuration: the service list loads the
''' core provisioner, which creates a postoffice with one domain, its Postmaster and one user
''' mailbox, each with an address book entry; RemoveMailbox deletes the user's entry, and the list's
''' Remove takes the rest away again.
''' </summary>
Public Class ProvisioningTests

    ' RegistryAccess reads the 32-bit view from a 64-bit process.
    Private Shared ReadOnly ProductKey As String = If(IntPtr.Size > 4, "SOFTWARE\Wow6432Node\CylaTia\CylaTia", "SOFTWARE\CylaTia\CylaTia")

    <Fact>
    Public Sub ProvisionsAndRemovesAPostofficeWithOneDomainAndMailbox()
        Dim Root = Path.Combine(Path.GetTempPath(), "CylaTiaProvisioningTest-" & Guid.NewGuid().ToString("N"))
        Dim ConfigurationDirectory = Path.Combine(Root, "config")
        Dim MailRoot = Path.Combine(Root, "mail")
        IO.Directory.CreateDirectory(ConfigurationDirectory)
        Dim Saved = SaveValues({ProductKey, "Configuration Directory"}, {ProductKey, "Mail Root"})
        Try
            Using Key = Registry.LocalMachine.CreateSubKey(ProductKey)
                Key.SetValue("Configuration Directory", ConfigurationDirectory)
                Key.SetValue("Mail Root", MailRoot)
            End Using

            ServiceList.Load(0, Nothing, "CylaTia")
            Dim Provisioner = ServiceList.GetServiceProvisionerByCode("CylaTia")
            Assert.NotNull(Provisioner)

            Dim Options As New ProvisionParameterManager
            Options.SetItem("Domains", "example.test")
            Options.SetItem("Postoffice", "example.test")
            Options.SetItem("Users", "jo")
            Assert.Equal(1L, Provisioner.Provision(Options))

            Assert.True(Postoffice.PostofficeExists("example.test"))
            Assert.Equal({"example.test"}, GetAccountDomains("example.test"))
            Assert.True(IO.Directory.Exists(Path.Combine(ConfigurationDirectory, "postoffices", "example.test", "groups")))
            Assert.True(IO.Directory.Exists(Path.Combine(MailRoot, "example.test", "mailroot", "Postmaster", "Inbox")))
            Assert.True(IO.Directory.Exists(Path.Combine(MailRoot, "example.test", "mailroot", "jo", "Inbox")))
            ' The reply address comes from the address map made for the mailbox.
            Assert.Equal("Postmaster@example.test", SystemOption.GetSystemOption("2", "example.test/Postmaster", "ReplyAddress"))
            Assert.Equal(1L, Provisioner.GetState(Options))

            ' The address book is the postoffice's VCFROOT folder.
            Assert.True(File.Exists(Path.Combine(MailRoot, "example.test", "VCFROOT", "_index.xml")))
            Administration.Directory.Directory_ClearFilter()
            Administration.Directory.Directory_SetFilterProperty("POSTOFFICE", "example.test")
            Assert.Equal(2, Administration.Directory.Directory_GetEntry())
            Administration.Directory.Directory_SetFilterProperty("DLID", Mailbox.GetMailboxDLI("example.test", "jo"))
            Assert.Equal(1, Administration.Directory.Directory_GetEntry())
            Assert.Equal("[SMTP:jo@example.test]", Administration.Directory.VB_DirectoryEntry_GetProperty("", "EMAIL"))

            Assert.Equal(1L, ProvisionCylaTia.RemoveMailbox("jo", "example.test"))
            Administration.Directory.Directory_ClearFilter()
            Administration.Directory.Directory_SetFilterProperty("POSTOFFICE", "example.test")
            Assert.Equal(1, Administration.Directory.Directory_GetEntry())
            Assert.Equal("Postmaster", Administration.Directory.VB_DirectoryEntry_GetProperty("", "MAILBOX"))

            ServiceList.Remove("example.test")

            Assert.False(Postoffice.PostofficeExists("example.test"))
            Assert.False(IO.Directory.Exists(Path.Combine(MailRoot, "example.test")))
            Assert.False(IO.Directory.Exists(Path.Combine(ConfigurationDirectory, "postoffices", "example.test")))
        Finally
            RestoreValues(Saved)
            IO.Directory.Delete(Root, True)
        End Try
    End Sub

    Private Shared Function SaveValues(ParamArray Values As String()()) As List(Of Tuple(Of String, String, Object))
        Return Values.Select(Function(V) Tuple.Create(V(0), V(1), Registry.LocalMachine.OpenSubKey(V(0))?.GetValue(V(1)))).ToList()
    End Function

    Private Shared Sub RestoreValues(ByVal Saved As List(Of Tuple(Of String, String, Object)))
        For Each Value In Saved
            Using Key = Registry.LocalMachine.CreateSubKey(Value.Item1)
                If Value.Item3 Is Nothing Then
                    Key.DeleteValue(Value.Item2, False)
                Else
                    Key.SetValue(Value.Item2, Value.Item3)
                End If
            End Using
        Next
    End Sub

End Class
