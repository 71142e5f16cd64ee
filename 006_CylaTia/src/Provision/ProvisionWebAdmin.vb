' Provisions and removes a web admin site for the domains listed in the options, handing the work
' to CylaTiaHelper with a host prefix and a description as the site's identity. LoadConfiguration
' fills in defaults for an empty prefix or description. Provision and Remove first refresh
' domainDefaultIP and dnsServer from the passed options, then call the helper with the Domains
' list, then defer to the base class. Both turn any exception into a result of 0 instead of
' letting it propagate.
Imports CylaTia.Administration

Namespace Provision
Public Class ProvisionWebAdmin : Inherits ProvisionBase
  ''' <summary>
  ''' Both public fields are overwritten from the options at the start of each Provision and Remove
  ''' call; Provision passes both to the helper, while Remove passes only dnsServer.
  ''' </summary>
  Public domainDefaultIP As String = Nothing
  Public dnsServer As String = Nothing
  Private _ServiceHostPrefix As String = Nothing
  ''' <summary>
  ''' ServiceDescription is read-only, so outside this initializer only LoadConfiguration can change
  ''' this value, and only when it is empty.
  ''' </summary>
  Private _ServiceDescription As String = "CylaTia WebAdmin"

  Public Overrides ReadOnly Property Code() As String
    Get
      Return "WebAdmin"
    End Get
  End Property

  Public Overrides ReadOnly Property DisplayName() As String
    Get
      Return "WebAdmin Site (configures webadmin.domainname under IIS and DNS)"
    End Get
  End Property

  Public Overrides ReadOnly Property ShortName() As String
    Get
      Return "Web Admininistation"
    End Get
  End Property


  ''' <summary>
  ''' These attributes expose the value in a property grid under General as read-only.
  ''' </summary>
  <System.ComponentModel.Browsable(True), _
System.ComponentModel.DisplayName("Service Description"), _
System.ComponentModel.Description("The web site name of the service being provisioned"), _
 System.ComponentModel.Category("General")> _
  Public ReadOnly Property ServiceDescription() As String
    Get
      Return _ServiceDescription
    End Get
  End Property

  <System.ComponentModel.Description("Specifies the host (domain prefix) when creating web sites (eg:www)."), _
System.ComponentModel.Category("General"), _
System.ComponentModel.DisplayName("Service Host Prefix"), _
System.ComponentModel.Browsable(True)> _
  Public Property ServiceHostPrefix() As String
    Get
      Return _ServiceHostPrefix
    End Get
    Set(ByVal value As String)
      _ServiceHostPrefix = value
    End Set
  End Property


  Private Sub SetOverridableProperties(ByVal Options As ProvisionParameterManager)
    ' The option names match the field names, so each option can override the field of the same
    ' name.
    CylaTiaHelper.OverrideProperty(domainDefaultIP, Options, "domainDefaultIP", False, Nothing, True)
    CylaTiaHelper.OverrideProperty(dnsServer, Options, "dnsServer", False, Nothing, True)
  End Sub

  Public Overrides Function IsInstalled() As Boolean
    ' Installation is judged only by GetMailConfigDirectory returning a non-empty string.
    Return CylaTia.Administration.modConfig.GetMailConfigDirectory("") <> ""
  End Function

  Public Overrides Function Remove(ByVal Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing) As Long
    ' The result stays 1 on success and drops to 0 when any step throws.
    Dim result As Long = 1
    Try
      SetOverridableProperties(Options)
      Dim Domains As String() = Options.GetItemsArrayByName("Domains")
      CylaTiaHelper.RemoveCylaTiaService(Domains, _ServiceHostPrefix, _ServiceDescription, dnsServer, Progress)
      ' The base Remove runs only after the helper returns without throwing.
      MyBase.Remove(Options, Scope)
    Catch ex As Exception
      result = 0
    End Try
    Return result

  End Function

  Public Overrides Function Provision(ByVal Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing) As Long
    Dim result As Long = 1
    Try

      Dim Domains As String() = Options.GetItemsArrayByName("Domains")

      ' Here Domains is read before the overridable properties are applied, and a missing list is
      ' reported through RaisePropertyError.
      If Domains Is Nothing Then
        RaisePropertyError("Invalid Parameters", "")
      End If

      SetOverridableProperties(Options)

      CylaTiaHelper.ProvisionCylaTiaService(Domains, _ServiceHostPrefix, _ServiceDescription, domainDefaultIP, dnsServer, Progress)

      MyBase.Provision(Options, Scope)

    Catch ex As Exception
      result = 0
    End Try
    Return result

  End Function

  Public Overrides Function LoadConfiguration() As Long
    ' An unset prefix becomes "meadmin", so a prefix set earlier through ServiceHostPrefix
    ' survives this call.
    If String.IsNullOrEmpty(_ServiceHostPrefix) Then _ServiceHostPrefix = "meadmin"
    If String.IsNullOrEmpty(_ServiceDescription) Then _ServiceDescription = "CylaTia WebAdmin"
    Return 1
  End Function
End Class
End Namespace
