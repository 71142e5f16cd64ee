Imports System.Collections.Specialized
Imports CylaTia.Administration
Imports Xunit

' The test classes of this assembly share the machine-wide "Configuration Directory" value.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The settings engine saving a postoffice form as the web administration posts it, with its own
''' parameter list: the login country restriction is stored under the posted postoffice and read
''' back from there.
''' </summary>
Public Class SettingsTests

    Private Const RootKey As String = "SOFTWARE\CylaTia\CylaTia"

    <Fact>
    Public Sub PostofficeCountryRestrictionIsSavedUnderThePostedPostoffice()
        Dim sDirectory As String = IO.Path.Combine(IO.Path.GetTempPath(), "cylatia-settings-" & Guid.NewGuid().ToString("N"))
        Dim sOldConfiguration As String = RegistryAccess.GetRegistryString(RootKey, "Configuration Directory", "", "")
        IO.Directory.CreateDirectory(sDirectory)
        RegistryAccess.SetRegistryString(RootKey, "Configuration Directory", sDirectory)
        Try
            Dim Form As New NameValueCollection From {{"Postoffice", "example"}, {"poGeo-Login-RestrictionType", "Blacklist"},
                {"poGeo-Login-Restriction", "CN,RU"}, {"poGeo-Login-Restriction_1_Status", "on"}, {"poGeo-Login-Restriction_2_Status", "on"}}
            Dim Errors As New List(Of Settings.Setting)
            Call New Settings().SetFromKeyPairList(Form, Errors, New Dictionary(Of String, String))
            Assert.Empty(Errors)

            Assert.Equal("CN,RU", SystemOption.GetSystemOption("1", "example", "Geo-Login-Blacklist"))
            Dim Params As New Dictionary(Of String, String) From {{"Postoffice", "example"}, {"poGeo-Login-RestrictionType", "Blacklist"}}
            Assert.Equal("CN,RU", Settings.GetControl("poGeo-Login-Restriction").GetSettingValue(Params))
        Finally
            If String.IsNullOrEmpty(sOldConfiguration) Then
                RegistryAccess.DeleteRegistryValue(RootKey, "Configuration Directory")
            Else
                RegistryAccess.SetRegistryString(RootKey, "Configuration Directory", sOldConfiguration)
            End If
            IO.Directory.Delete(sDirectory, True)
        End Try
    End Sub
End Class
