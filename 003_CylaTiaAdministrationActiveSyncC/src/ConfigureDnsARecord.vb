' Wizard page that lets the user request DNS A records for ActiveSync and for AutoDiscover, with
' one shared public IP for both. The page applies only when at least one record is required and
' DNS can be managed. When shown, it hides the checkbox of any record that is not required and
' prefills the IP. Validation requires an IP whenever any box is checked. On advance, the choices
' and the IP are written back to the configuration for later pages to use.
Imports CylaTia.Forms

Public Class ConfigureDnsARecord
    Inherits ActiveSyncConfigurationWizardPage

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Configure DNS"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Do you wish to create a DNS A record?"
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As WizardPagePosition
        Get
            Return WizardPagePosition.Single
        End Get
    End Property

    Protected Overrides Function ValidatePage() As Boolean
        Dim Valid As Boolean = True

        ' With no box checked, Valid stays True, so an empty IP box does not block the user.
        If CreateActiveSyncDnsARecordCheckBox.Checked OrElse CreateAutoDiscoverDnsARecordCheckBox.Checked Then
            Valid = Not String.IsNullOrEmpty(IPAddressInput.Text)
        End If

        If Not Valid Then
            ProvideErrorFeedback(IPAddressInput, "You must enter the public IP address you wish to use for the DNS A record before you can continue.")
        End If

        Return Valid
    End Function

    Public Overrides Function IsCurrentlyRelevant() As Boolean
        Return (Config.ActiveSyncDnsARecordRequired OrElse Config.AutoDiscoverDnsARecordRequired) AndAlso Config.CanMangeDns
    End Function

    Public Overrides Sub OnPageShown()
        CreateActiveSyncDnsARecordCheckBox.Visible = Config.ActiveSyncDnsARecordRequired
        CreateAutoDiscoverDnsARecordCheckBox.Visible = Config.AutoDiscoverDnsARecordRequired

        Dim IP As String = String.Empty
        ' An explicit AutoDiscover binding IP wins. Only without one is the address of the "www"
        ' subdomain of the domain looked up, for example www under the configured domain name.
        If String.IsNullOrEmpty(Config.AutoDiscoverBindingIP) Then
            Dim PublicIP As System.Net.IPAddress = Config.FindSubDomainIPAddress("www", Config.DomainName)
            If PublicIP IsNot Nothing Then
                IP = PublicIP.ToString
            End If
        Else
            IP = Config.AutoDiscoverBindingIP
        End If

        ' If neither source gives an address, the instructions change to ask for one, and the
        ' input is left empty.
        If String.IsNullOrEmpty(IP) Then
            CreateDnsARecordInstructions.Text = "The ActiveSync Configuration Wizard was unable to detect a suitable IP address for the DNS A record. Please provide a suitable public IP address to be used for the DNS A record."
        End If

        IPAddressInput.Text = IP
    End Sub

    Public Overrides Sub OnPageAdvance()
        Config.CreateActiveSyncDnsARecord = CreateActiveSyncDnsARecordCheckBox.Checked
        If CreateActiveSyncDnsARecordCheckBox.Checked Then
            ' The IP is stored only for a checked record, so an unchecked record keeps whatever
            ' address the configuration already held.
            Config.ActiveSyncDnsARecordIPAddress = IPAddressInput.Text
        End If

        Config.CreateAutoDiscoverDnsARecord = CreateAutoDiscoverDnsARecordCheckBox.Checked
        If CreateAutoDiscoverDnsARecordCheckBox.Checked Then
            Config.AutoDiscoverDnsARecordIPAddress = IPAddressInput.Text
        End If
    End Sub

    Private Sub UpdateControls()
        ' The input is enabled only while some record is selected. Both checkbox handlers call
        ' this so it stays in step with either box.
        IPAddressInput.Enabled = CreateActiveSyncDnsARecordCheckBox.Checked OrElse CreateAutoDiscoverDnsARecordCheckBox.Checked
    End Sub

    Private Sub CreateActiveSyncDnsARecordCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CreateActiveSyncDnsARecordCheckBox.CheckedChanged
        UpdateControls()
    End Sub

    Private Sub CreateDnsARecordCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CreateAutoDiscoverDnsARecordCheckBox.CheckedChanged
        UpdateControls()
    End Sub
End Class
