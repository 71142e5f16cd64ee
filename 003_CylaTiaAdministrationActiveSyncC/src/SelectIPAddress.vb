' Lists this machine's IPv4 addresses that no web site already uses for an HTTPS binding, so that
' one can be picked for AutoDiscover. IsCurrentlyRelevant decides whether the wizard shows the
' page, and it can select the protocols site as a side effect. OnPageShown rebuilds the list each
' time the page appears. If no address qualifies, it ends the wizard on a message page.
' ValidatePage requires one selection, and OnPageAdvance writes that address into the shared
' Config.
Imports CylaTia.Administration.Web.Servers
Imports CylaTia.Forms
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Public Class SelectIPAddress
    Inherits ActiveSyncConfigurationWizardPage

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Select IP Address"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Which IP address do you wish to use?"
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As CylaTia.Forms.WizardPagePosition
        Get
            Return WizardPagePosition.Interior
        End Get
    End Property

    Protected Overrides Function ValidatePage() As Boolean
        ' An empty list passes, because in that case OnPageShown has already sent the wizard to
        ' its closing message page; otherwise exactly one address must be selected.
        Dim valid As Boolean = (IPAddressesList.Items.Count = 0 OrElse IPAddressesList.SelectedItems.Count = 1)

        If (Not valid) Then
            ProvideErrorFeedback(IPAddressesList, "You must select the IP address which you wish to use " & _
                                "for AutoDiscover before you can continue.")
        End If

        Return valid
    End Function

    Public Overrides Function IsCurrentlyRelevant() As Boolean
        ' The page applies only when AutoDiscover is being configured with a deployment mode at or
        ' beyond the protocols site value.
        Dim relevant As Boolean = (Config.ConfigureAutoDiscover AndAlso Config.AutoDiscoverDeploymentMode >= AutoDiscoverDeploymentMode.CylaTiaProtocolsSite)

        If (relevant) Then
            ' It also requires that either no site is chosen yet or the protocols site is, and
            ' that the protocols site has no SSL configuration already.
            relevant = ((String.IsNullOrEmpty(Config.SelectedAutoDiscoverSiteId) OrElse _
                        Config.ProtocolsSiteIsSelectedForAutoDiscover) AndAlso Not _
                        Config.IsProtocolsSiteAlreadyConfiguredForSsl)

            ' This runs even when relevant has just become False, so a skipped page still leaves
            ' the protocols site selected whenever no site had been chosen.
            If (String.IsNullOrEmpty(Config.SelectedAutoDiscoverSiteId)) Then
                Config.SelectProtocolsSiteForAutoDiscover()
            End If
        End If

        Return relevant
    End Function

    Public Overrides Sub OnPageShown()
        IPAddressesList.Items.Clear()

        Using manager As IWebServerManager = Config.ServerManagerFactory.InstantiateManager()
            ' Get the list of all the IP addresses managed by this machine
            Dim NetworkInterfaces() As NetworkInterface = _
                        NetworkInterface.GetAllNetworkInterfaces()

            For Each [Interface] As NetworkInterface In NetworkInterfaces
                ' Interfaces that are down or report no speed add no addresses, and neither do
                ' loopback or tunnel adapters.
                If ([Interface].OperationalStatus <> OperationalStatus.Up OrElse [Interface].Speed <= 0 _
                    OrElse [Interface].NetworkInterfaceType = NetworkInterfaceType.Loopback _
                    OrElse [Interface].NetworkInterfaceType = NetworkInterfaceType.Tunnel) Then
                    Continue For
                End If

                For Each Address As UnicastIPAddressInformation In [Interface].GetIPProperties.UnicastAddresses
                    Dim IP As IPAddress = Address.Address

                    ' Only IPv4 addresses are offered; IPv6 unicast addresses are skipped.
                    If (IP.AddressFamily = AddressFamily.InterNetwork) Then
                        ' Don't include IP address that are already assigned to a secure binding
                        Dim IsAvailable As Boolean = True

                        For Each Site As IWebSite In manager.Sites.Values
                            ' One site with an https binding for this address, looked up with port
                            ' 0 and an empty host, is enough to leave the address out.
                            If Not Site.GetHttpBinding("https", 0, IP.ToString(), "") Is Nothing Then
                                IsAvailable = False
                                Exit For
                            End If
                        Next

                        If (IsAvailable) Then IPAddressesList.Items.Add(IP.ToString)
                    End If
                Next
            Next
        End Using

        'validate that we have at least one IP available
        If IPAddressesList.Items.Count = 0 Then
            Dim completePage As WizardMessagePage

            completePage = _
                New WizardMessagePage("Unassigned IP Address Required", _
                                      "There are no unassigned IP addresses to use for AutoDiscover.", _
                                      "Configuring AutoDiscover requires an IP address that is not already assigned to a SSL binding. " & _
                                      "There are no such IP addresses available. " & vbCrLf & vbCrLf & _
                                      "To configure AutoDiscover, you must release an existing IP address, or acquire a new one.", _
                                      WizardPagePosition.Interior, False)

            ' Removing the later pages before appending makes the message page the only page after
            ' this one, and Finished then ends the wizard on it.
            Wizard.RemoveAllSubsequentPages()
            Wizard.AppendPage(completePage)
            Wizard.Navigate(WizardNavigation.Finished)
        End If
    End Sub

    Public Overrides Sub OnPageAdvance()
        ' Config stays unchanged when nothing is selected, which validation allows only when the
        ' list is empty.
        If IPAddressesList.SelectedItems.Count = 1 Then
            Config.SelectProtocolsSiteForAutoDiscover()
            Config.AutoDiscoverBindingIP = IPAddressesList.SelectedItems(0).Text
        End If
    End Sub
End Class
