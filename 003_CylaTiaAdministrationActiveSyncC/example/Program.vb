Imports CylaTia.Administration.ActiveSync.ConfigurationWizard

''' <summary>
''' Opens the ActiveSync Configuration Wizard, as the administration console does. An optional
''' argument names the mail domain to configure, which skips the domain selection page.
''' </summary>
Module Program

    <STAThread()>
    Sub Main(ByVal Args As String())
        Application.EnableVisualStyles()
        Application.Run(New ActiveSyncConfigurationWizard(If(Args.Length > 0, Args(0), "")))
    End Sub

End Module
