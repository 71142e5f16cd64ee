Imports System.IO
Imports CylaTia.Installation
Imports Xunit

''' <summary>
''' The installer run through its start (modStart.Main) as the command line would run it.
''' </summary>
Public Class InstallerCommandTests

    Private Const ProductKey As String = "SOFTWARE\CylaTia\CylaTia"

    <Fact>
    Public Sub GreylistWritesTheExceptionFilesIntoTheConfigurationDirectory()
        Dim ConfigurationDirectory = Path.Combine(Path.GetTempPath(), "CylaTiaInstallTest-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(ConfigurationDirectory)
        Dim Saved As String = modRegistry.GetRegistryString(ProductKey, "Configuration Directory")
        Try
            modRegistry.SetRegistryString(ProductKey, "Configuration Directory", ConfigurationDirectory)

            Assert.Equal(0, modStart.Main({"greylist"}))

            Dim Exceptions = Path.Combine(ConfigurationDirectory, "Connections", "Greylist", "Exceptions")
            Assert.Equal("#Local loop back address", File.ReadAllText(Path.Combine(Exceptions, "127.0.0.1.tab")).Trim())
            Assert.Equal("", File.ReadAllText(Path.Combine(Exceptions, "172.31.tab")))
            Assert.Equal(70, IO.Directory.GetFiles(Exceptions, "*.tab").Length)
        Finally
            If String.IsNullOrEmpty(Saved) Then
                modRegistry.DeleteRegistryValue(ProductKey, "Configuration Directory")
            Else
                modRegistry.SetRegistryString(ProductKey, "Configuration Directory", Saved)
            End If
            IO.Directory.Delete(ConfigurationDirectory, True)
        End Try
    End Sub

    <Fact>
    Public Sub UnknownOrMissingCommandExitsNonZero()
        Assert.Equal(1, modStart.Main({"no-such-command"}))
        Assert.Equal(1, modStart.Main({}))
    End Sub

End Class
