' Configures ActiveSync autodiscovery for mail domains. For each domain it adds an SRV record,
' delegated to the provisioner registered under the code "DNS", and an autodiscover service
' binding made through CylaTiaHelper. Whether it applies at all depends on the ActiveSync registry
' value. LoadConfiguration reads the AutoDiscover flag and host name from the same registry key
' into the two switches and the host property that Provision consults. Remove takes the
' autodiscover service down before the base removal runs.
Imports CylaTia.Core
Imports System.ComponentModel
Imports CylaTia.Administration

Namespace Provision
Public Class ProvisionEAS
    Inherits ProvisionBase

    Public Overrides ReadOnly Property Code As String
        Get
            Return "EAS"
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return "EAS (ActiveSync, Configure DNS, SRV records and IIS bindings)"
        End Get
    End Property

    Public Overrides ReadOnly Property ShortName As String
        Get
            Return "ActiveSync (EAS)"
        End Get
    End Property

    ''' <summary>
    ''' Each SRV record targets this host, and Provision skips the SRV step when it is blank.
    ''' </summary>
    Private _AutoDiscoveryHost As String

    <Browsable(True),
    Category("AutoDiscovery"),
    DisplayName("Autodiscovery Host"),
    Description("Specifies the autodiscovery host that should be returned when EAS clients query SRV lookups for domains")
    >
    Public Property AutoDiscoveryHost() As String
        Get
            Return _AutoDiscoveryHost
        End Get
        Set(value As String)
            _AutoDiscoveryHost = value
        End Set
    End Property

    Private _ConfigureSRVAutoDiscovery As Boolean
    <Browsable(True),
    Category("AutoDiscovery"),
    DisplayName("Configure SRV AutoDiscovery"),
    Description("Specifies whether autodiscovery should be configured for new postoffices")>
    Public Property ConfigureSRVAutoDiscovery() As Boolean
        Get
            Return _ConfigureSRVAutoDiscovery
        End Get
        Set(value As Boolean)
            _ConfigureSRVAutoDiscovery = value
        End Set
    End Property

    ''' <summary>
    ''' Backs ConfigureSRVAutoDiscoveryHost. In Provision it gates the ProvisionCylaTiaService call
    ''' for "autodiscover", not the SRV records.
    ''' </summary>
    Private _ConfigureAutoDiscoveryHost As Boolean
    <Browsable(True),
    Category("AutoDiscovery"),
    DisplayName("Configure AutoDiscovery Host"),
    Description("Specifies whether to configure autodiscover.domainname (DNS A Record) for when creating a new postoffice/domain. It will also create the autodiscover binding under IIS")>
    Public Property ConfigureSRVAutoDiscoveryHost() As Boolean
        Get
            Return _ConfigureAutoDiscoveryHost
        End Get
        Set(value As Boolean)
            _ConfigureAutoDiscoveryHost = value
        End Set
    End Property

    Public Overrides Function IsProvisionable() As Boolean
        Dim Provisionable As Boolean = True
        ' Only a value of exactly 1 makes the service provisionable; any other value, including 0,
        ' does not.
        Dim _VersionInfo As Long = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "ActiveSync", 0, "")
        If (_VersionInfo = 1) Then
            Provisionable = True
        Else
            Provisionable = False
        End If
        Return Provisionable
    End Function

    Public Overrides Function IsInstalled() As Boolean
        'Configuring EAS for when MEE is installed 
        Dim _VersionInfo As Long = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "ActiveSync", 0, "")
        ' Same key and test as IsProvisionable, so both give the same answer for the same registry
        ' state.
        Dim isConfiguredForCylaTia As Boolean = (_VersionInfo = 1)
        Return isConfiguredForCylaTia
    End Function


    Public Overrides Function LoadConfiguration() As Long
        Dim Successful As Long = 1
        ' One registry flag drives both switches, so on load the SRV records and the autodiscover
        ' binding are enabled or disabled together.
        Dim isAutoDiscoveryEnabled As Boolean = (RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "AutoDiscover", 0, "") = 1)

        ConfigureSRVAutoDiscovery = isAutoDiscoveryEnabled
        ConfigureSRVAutoDiscoveryHost = isAutoDiscoveryEnabled

        ' A host that is already set is kept. Otherwise the registry value is used: an empty value
        ' becomes Nothing, and a found value makes the result 2 instead of 1.
        If String.IsNullOrEmpty(AutoDiscoveryHost) Then
            Me.AutoDiscoveryHost = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "AutoDiscover Domain Value", "", "")

            If String.IsNullOrEmpty(AutoDiscoveryHost) Then
                Me.AutoDiscoveryHost = Nothing
            Else
                Successful = 2
            End If
        End If
        Return Successful
    End Function

    Public Overrides Function Remove(Options As ProvisionParameterManager, Optional Scope As String = Nothing) As Long
        ' The Domains list decides which domains lose the autodiscover service before the base
        ' removal runs.
        Dim arrDomains() As String = Options.GetItemsArrayByName("Domains")
       
        'remove Autodiscovery
        CylaTiaHelper.RemoveCylaTiaService(arrDomains, "autodiscover", "CylaTia Protocols", Nothing, Progress)
        'base.remove includes the logging. the previous 'remove' do not include the logging, they are only the provisioners...
        'so we need to include these informations as well..
        MyBase.Remove(Options, Scope)

    End Function

    Public Overrides Function Provision(Options As ProvisionParameterManager, Optional Scope As String = Nothing) As Long
        'Provision EAS
        Dim Successful As Long = 1

        ' Found through the code "DNS" that ProvisionDNS returns. If no provisioner is registered
        ' under it, nothing is configured, including the autodiscover binding.
        Dim DnsProvisioner As IProvision = CylaTia.Provision.ServiceList.GetServiceProvisionerByCode("DNS")
        Dim arrDomains() As String = Options.GetItemsArrayByName("Domains")

        If Not DnsProvisioner Is Nothing Then

            Dim dnsServer As String = Options.GetItemByName("dnsServer")
            ' If ConfigureSRVAutoDiscovery is true then configure SRV Record
            If ConfigureSRVAutoDiscovery Then

                If Not String.IsNullOrEmpty(AutoDiscoveryHost) Then
                    ' A fresh parameter set carries only what ProvisionDNS.Execute reads for SRV
                    ' records. Domains and DNS_A are not set, so no zone or A record work is
                    ' requested. The port goes in as the text "443", which Execute converts.
                    Dim ProvisionParameterManager As New ProvisionParameterManager

                    ProvisionParameterManager.SetItemsFromStringArray("DNS_SRV", arrDomains)
                    ProvisionParameterManager.SetItem("SRVHostPrefix", "_autodiscover._tcp", True)
                    ProvisionParameterManager.SetItem("SRVPortNumber", "443", True)
                    ProvisionParameterManager.SetItem("SRVHostName", AutoDiscoveryHost, True)

                    ProvisionParameterManager.SetItem("dnsServer", dnsServer, True)
                    ' Execute is called rather than Provision, so the DNS provisioner's base
                    ' Provision step does not run. Its result is not checked, and Successful here
                    ' stays 1.
                    DnsProvisioner.Execute(ProvisionParameterManager, Nothing)
                Else
                    Log("Skipped configuring SRV AutoDiscovery because the AutoDiscoveryHost was not specified")
                End If
            End If
            If ConfigureSRVAutoDiscoveryHost Then
                CylaTia.Provision.CylaTiaHelper.ProvisionCylaTiaService(arrDomains, "autodiscover", "CylaTia Protocols", Nothing, Nothing, Progress)
            End If

            ' Base provisioning runs only when the DNS provisioner was found.
            MyBase.Provision(Options, Scope)
        Else
            Log("Skipped configuring DNS since no DNS Server was found")
        End If
        Return Successful
    End Function

End Class
End Namespace
