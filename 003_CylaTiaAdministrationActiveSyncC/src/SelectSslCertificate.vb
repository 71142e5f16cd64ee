' Lets the user pick, import or create an X.509 certificate for AutoDiscover, using the local
' machine's personal (My) store. OnPageShown fills the list from that store. AddCertificateToList
' is the one path by which the page, the import handler and the self-signed creator add rows, and
' each row carries its certificate in Tag. OnPageAdvance reads that Tag back and records the store
' name and certificate hash in Config. The relevance test is the same as on the IP address page,
' but without its side effect.
Imports CylaTia.Administration.Web.Servers
Imports CylaTia.Forms
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports CylaTia.Installation

Public Class SelectSslCertificate
    Inherits ActiveSyncConfigurationWizardPage

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Select SSL Certificate"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Which certificate do you wish to use?"
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As CylaTia.Forms.WizardPagePosition
        Get
            Return WizardPagePosition.Interior
        End Get
    End Property

    Protected Overrides Function ValidatePage() As Boolean
        ' As on the IP address page, an empty list is accepted; otherwise exactly one certificate
        ' must be selected.
        Dim valid As Boolean = CertificatesList.Items.Count = 0 OrElse CertificatesList.SelectedItems.Count = 1

        If (Not valid) Then
            ProvideErrorFeedback(CertificatesList, "You must select the certificate which you wish " & _
                                "to use for AutoDiscover before you can continue.")
        End If

        Return valid
    End Function

    Public Overrides Function IsCurrentlyRelevant() As Boolean
        Dim relevant As Boolean = (Config.ConfigureAutoDiscover AndAlso Config.AutoDiscoverDeploymentMode >= AutoDiscoverDeploymentMode.CylaTiaProtocolsSite)

        If (relevant) Then
            relevant = ((String.IsNullOrEmpty(Config.SelectedAutoDiscoverSiteId) OrElse _
                        Config.ProtocolsSiteIsSelectedForAutoDiscover) AndAlso Not _
                        Config.IsProtocolsSiteAlreadyConfiguredForSsl)
        End If

        Return relevant
    End Function

    Private Sub CreateSelfSignedCertificate()
        ' The subject is CN= plus the machine name, and validity runs from one month back to five
        ' years ahead, so the certificate is already in force when created.
        Dim Certificate As X509Certificate2 = _
                CertificateCreator.CreateSelfSignCertificate(New X500DistinguishedName("CN=" & Environment.MachineName), _
                                                             Now.AddMonths(-1), Now.AddYears(5))
        Dim ListItem As ListViewItem = AddCertificateToList(Certificate)
        ' Selecting the new row makes it the one OnPageAdvance records. Hiding the button stops a
        ' second certificate from being created during this showing of the page.
        ListItem.Selected = True
        CreateSelfSignedCertificateButton.Visible = False
    End Sub

    Private Function AddCertificateToList(ByVal Certificate As X509Certificate2) As ListViewItem
        ' Rows show the friendly name and fall back to the subject when the friendly name is
        ' empty.
        Dim ItemText As String = IIf(String.IsNullOrEmpty(Certificate.FriendlyName), Certificate.Subject, Certificate.FriendlyName)
        Dim NewItem As ListViewItem = CertificatesList.Items.Add(ItemText)
        NewItem.Tag = Certificate

        NewItem.SubItems.Add(Certificate.Subject)
        NewItem.SubItems.Add(Certificate.Issuer)
        ' A self-issued certificate, such as subject CN=HOST with issuer CN=HOST, shows "No"
        ' without Verify being called; any other certificate is checked by Verify.
        Dim Verified As Boolean = (Certificate.Subject <> Certificate.Issuer _
                                   AndAlso Certificate.Verify())
        NewItem.SubItems.Add(IIf(Verified, "Yes", "No"))

        Return NewItem
    End Function

    Private Sub ImportCertificate(ByVal CertificateFilePath As String)
        Dim Certificate As New X509Certificate2(CertificateFilePath)
        Dim Store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
        ' ReadWrite is needed to add the certificate to the local machine store, which OnPageShown
        ' reads again on later showings.
        Store.Open(OpenFlags.ReadWrite)
        Store.Add(Certificate)
        Dim ListItem As ListViewItem = AddCertificateToList(Certificate)
        ListItem.Selected = True
        Store.Close()
    End Sub

    Public Overrides Sub OnPageShown()
        CertificatesList.Items.Clear()

        'add any certs that already exist..
        Dim my_cert_store As X509Store = Nothing
        my_cert_store = New X509Store(StoreName.My, StoreLocation.LocalMachine)
        ' OpenExistingOnly opens the store without creating it.
        my_cert_store.Open(OpenFlags.OpenExistingOnly)
        For Each cc As X509Certificate2 In my_cert_store.Certificates
            AddCertificateToList(cc)
        Next
        my_cert_store.Close()

        ' The create button is offered only when the store held no certificates.
        CreateSelfSignedCertificateButton.Visible = (CertificatesList.Items.Count = 0)

    End Sub

    Public Overrides Sub OnPageAdvance()
        If CertificatesList.SelectedItems.Count = 1 Then
            Dim SelectedCertificate As X509Certificate2 = _
                        CertificatesList.SelectedItems(0).Tag

            ' "My" names the LocalMachine store that OnPageShown and ImportCertificate use;
            ' GetCertHash gives the SHA-1 hash that identifies the certificate in it.
            Config.AutoDiscoverCertificateStoreName = "My"
            Config.AutoDiscoverCertificateHash = SelectedCertificate.GetCertHash()
        End If
    End Sub

    Private Sub ImportCertificateButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ImportCertificateButton.Click
        Dim Browser As New OpenFileDialog()
        ' Only .cer files are offered, and cancelling the dialog does nothing.
        Browser.Filter = "Certificate File|*.cer"
        If (Browser.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            ImportCertificate(Browser.FileName)
        End If
    End Sub

    Private Sub CreateSelfSignedCertificateButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CreateSelfSignedCertificateButton.Click
        CreateSelfSignedCertificate()
    End Sub
End Class
