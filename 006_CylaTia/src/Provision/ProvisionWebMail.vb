' Provisions and removes a web mail site for the domains listed in the options, handing the work
' to CylaTiaHelper with a host prefix and a description as the site's identity. The description
' starts as Nothing and the prefix is unset until LoadConfiguration fills in defaults for
' whichever is empty. That call needs to come before Provision or Remove, or the helper receives
' Nothing for them. Provision and Remove refresh domainDefaultIP and dnsServer from the options,
' call the helper, then defer to the base class, and report any exception as a result of 0.
Imports CylaTia.Administration

Namespace Provision
Public Class ProvisionWebMail : Inherits ProvisionBase
  ''' <summary>
  ''' Both public fields are replaced from the options on every Provision and Remove call; Remove
  ''' passes only dnsServer to the helper.
  ''' </summary>
  Public domainDefaultIP As String = Nothing
  Public dnsServer As String = Nothing
  Private _ServiceHostPrefix As String = Nothing
  ''' <summary>
  ''' This starts as Nothing, unlike the admin site's initializer, so ServiceDescription returns
  ''' Nothing until LoadConfiguration runs.
  ''' </summary>
  Private _ServiceDescription As String = Nothing

  Public Overrides ReadOnly Property Code() As String
    Get
      Return "WebMail"
    End Get
  End Property

  Public Overrides ReadOnly Property DisplayName() As String
    Get
      Return "WebMail Site (configures webmail.domainname under IIS and DNS)"
    End Get
  End Property

  Public Overrides ReadOnly Property ShortName() As String
    Get
      Return "Web Mail"
    End Get
  End Property

  <System.ComponentModel.Browsable(True), _
    System.ComponentModel.Category("General"), _
    System.ComponentModel.DisplayName("Service Description"), _
    System.ComponentModel.Description("The web site name of the service being provisioned")> _
  Public ReadOnly Property ServiceDescription() As String
    Get
      Return _ServiceDescription
    End Get
  End Property

  ''' <summary>
  ''' These attributes make the prefix editable in a property grid under General.
  ''' </summary>
  <System.ComponentModel.Category("General"), _
      System.ComponentModel.Browsable(True), _
      System.ComponentModel.Description("Specifies the host (domain prefix) when creating web sites (eg:www)."), _
      System.ComponentModel.DisplayName("Service Host Prefix")> _
  Public Property ServiceHostPrefix() As String
    Get
      Return _ServiceHostPrefix
    End Get
    Set(ByVal value As String)
      _ServiceHostPrefix = value
    End Set
  End Property

  Private Sub SetOverridableProperties(ByVal Options As ProvisionParameterManager)
    CylaTiaHelper.OverrideProperty(domainDefaultIP, Options, "domainDefaultIP", False, Nothing, True)
    CylaTiaHelper.OverrideProperty(dnsServer, Options, "dnsServer", False, Nothing, True)
  End Sub

  Public Overrides Function IsInstalled() As Boolean
    ' This uses the same mail configuration check as the admin site, so both report the same
    ' installed state.
    Return CylaTia.Administration.modConfig.GetMailConfigDirectory("") <> ""
  End Function

  Public Overrides Function Remove(ByVal Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing) As Long
    ' The result stays 1 unless any step throws, in which case it becomes 0 and the exception is
    ' discarded.
    Dim result As Long = 1
    Try
      'Grab the settings from the options (incase something has changed).
      SetOverridableProperties(Options)
      Dim Domains As String() = Options.GetItemsArrayByName("Domains")

      'Remove CylaTia hosting, restores public to pre-CylaTia
      CylaTiaHelper.RemoveCylaTiaService(Domains, _ServiceHostPrefix, _ServiceDescription, dnsServer, Progress)

      ' The base Remove is reached only if the helper call completed without an exception.
      MyBase.Remove(Options, Scope)
    Catch ex As Exception
      result = 0
    End Try
    Return result

  End Function

  Public Overrides Function Provision(ByVal Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing) As Long
    Dim result As Long = 1
    Try
      'Grab the settings from the options (incase something has changed).
      SetOverridableProperties(Options)
        ' Unlike the admin site, Domains is not checked for Nothing and is passed to the helper as
        ' returned.
        Dim Domains As String() = Options.GetItemsArrayByName("Domains")

        CylaTiaHelper.ProvisionCylaTiaService(Domains, _ServiceHostPrefix, _ServiceDescription, domainDefaultIP, dnsServer, Progress)

        ' The base Provision runs only after the helper has returned without throwing.
        MyBase.Provision(Options, Scope)

    Catch ex As Exception
      result = 0
    End Try
    Return result
  End Function

  Public Overrides Function LoadConfiguration() As Long
    ' Defaults apply only to empty values: "mewebmail" for the prefix and "CylaTia WebMail" for
    ' the description.
    If String.IsNullOrEmpty(_ServiceHostPrefix) Then _ServiceHostPrefix = "mewebmail"
    If String.IsNullOrEmpty(_ServiceDescription) Then _ServiceDescription = "CylaTia WebMail"
    Return 1
  End Function
End Class
End Namespace
