''' <summary>
''' What the wizard migrates: every postoffice of the server, or the one named in
''' MigrationWizardData.PostofficeName.
''' </summary>
Public Enum MigrationScope
    Server
    Postoffice
End Enum
