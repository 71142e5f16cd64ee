''' <summary>
''' The host's part of the migration wizard: it owns the migration queue and opens the wizard on
''' it. Run under Mono: MONO_IOMAP=all xvfb-run -a mono MigrationWizardExample.exe
''' </summary>
Module Program

    <STAThread()>
    Sub Main()
        Application.EnableVisualStyles()

        Using Wizard As New CylaTia.Migration.Interface.MigrationWizard(New CylaTia.Migration.MigrationQueue())
            Wizard.ShowDialog()
        End Using
    End Sub

End Module
