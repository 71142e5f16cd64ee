Imports Xunit
Imports CylaTia.Administration
Imports CylaTia.Administration.Web.Servers

' The test classes of this assembly share the machine-wide "Configuration Directory" value.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The IIS 7 routines on the Microsoft.Web.Administration stand-in, the time-zone module, and the
''' blocked-address list kept as address maps of a local domain.
''' </summary>
Public Class SharedClassesTests
    Implements IDisposable

    Private Const RootKey As String = "SOFTWARE\CylaTia\CylaTia"
    Private ReadOnly sDirectory As String = IO.Path.Combine(IO.Path.GetTempPath(), "cylatia-shared-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly sOldConfiguration As String = RegistryAccess.GetRegistryString(RootKey, "Configuration Directory", "", "")
    Private ReadOnly sOldServerFile As String = Environment.GetEnvironmentVariable("MWA_APPLICATIONHOST_CONFIG")

    Public Sub New()
        IO.Directory.CreateDirectory(sDirectory)
        RegistryAccess.SetRegistryString(RootKey, "Configuration Directory", sDirectory)
        Environment.SetEnvironmentVariable("MWA_APPLICATIONHOST_CONFIG", IO.Path.Combine(sDirectory, "applicationHost.xml"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If String.IsNullOrEmpty(sOldConfiguration) Then
            RegistryAccess.DeleteRegistryValue(RootKey, "Configuration Directory")
        Else
            RegistryAccess.SetRegistryString(RootKey, "Configuration Directory", sOldConfiguration)
        End If
        Environment.SetEnvironmentVariable("MWA_APPLICATIONHOST_CONFIG", sOldServerFile)
        IO.Directory.Delete(sDirectory, True)
    End Sub

    <Fact>
    Public Sub IIS7SiteBindingsAreAddedListedAndRemoved()
        Dim IIS As New IIS7
        Dim lSiteId As Long = IIS.GetCylaTiaAppSite("NetWebMail")
        Assert.NotEqual(0L, lSiteId)
        Assert.Equal(CStr(lSiteId), IIS.GetMEAppSiteID("WebMail"))

        Dim sSite As String = "IIS://localhost/w3svc/" & lSiteId
        Assert.Equal(1L, IIS.WebSite_AddBinding(sSite, "*", "80", "mail.example.test"))
        Assert.Equal(0L, IIS.WebSite_AddBinding(sSite, "*", "80", "MAIL.example.test"))
        Assert.Contains("*:80:mail.example.test", IIS.GetSiteHostHeaders(CStr(lSiteId)))

        Assert.Equal(1L, IIS.WebSite_RemoveBinding(sSite, "*", "80", "mail.example.test"))
        Assert.DoesNotContain("*:80:mail.example.test", IIS.GetSiteHostHeaders(CStr(lSiteId)))
        Assert.Equal(0L, IIS.WebSite_RemoveBinding(sSite, "*", "80", "mail.example.test"))
    End Sub

    <Fact>
    Public Sub TimeZoneBiasAndVTimeZoneFollowDaylightSaving()
        Assert.Equal(-60L, modTimeZone.GetTimeZoneBias("Europe/London", New Date(2024, 7, 1)))
        Assert.Equal(0L, modTimeZone.GetTimeZoneBias("Europe/London", New Date(2024, 1, 15)))
        Assert.Equal(0L, modTimeZone.GetTimeZoneBias("No/Such_Zone", New Date(2024, 7, 1)))

        Dim sVTimeZone As String = modTimeZone.GenerateVTimeZone("Europe/London", modTimeZone.GetTimeZonebyID("Europe/London"), 2024)
        Assert.Contains("BEGIN:DAYLIGHT", sVTimeZone)
        Assert.Contains("RRULE:FREQ=YEARLY;BYDAY=-1SU;BYMONTH=3", sVTimeZone)
        Assert.Contains("RRULE:FREQ=YEARLY;BYDAY=-1SU;BYMONTH=10", sVTimeZone)
        Assert.Contains("TZOFFSETTO:+0100", sVTimeZone)
    End Sub

    <Fact>
    Public Sub BlockedAddressesNeedALocalDomainAndAreListedUntilDeleted()
        Dim sAddress As String = "spam@example.test"
        Assert.False(SMTPAccess.AddSMTPBlockedAddress(sAddress))

        Using oDomain As New Domain
            oDomain.DomainName = "example.test"
            oDomain.AccountName = "example"
            oDomain.Status = 1
            oDomain.DomainRedirectionStatus = 0
            oDomain.RetainMode = 0
            oDomain.PollForMessages = 0
            oDomain.PollInterval = 0
            oDomain.AliasMode = 0
            Assert.Equal(1, oDomain.AddDomain())
        End Using

        Assert.True(SMTPAccess.AddSMTPBlockedAddress(sAddress))
        Assert.Equal({sAddress}, SMTPAccess.GetSMTPBlockedAddressList(""))
        Assert.True(SMTPAccess.DeleteSMTPBlockedAddress(sAddress))
        Assert.Empty(SMTPAccess.GetSMTPBlockedAddressList(""))
    End Sub
End Class
