''' <summary>
''' Checks whether the wizard can change web server settings itself, which it can only do when the
''' configuration holds a server manager factory. The check reports itself as not ignorable. Its
''' implications text tells the user to set up ActiveSync and AutoDiscover by hand if the check
''' fails.
''' </summary>
Public Class ConfigurableWebServerPrerequisite
    Inherits EnvironmentPrerequisite

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Configurable Web Server"
        End Get
    End Property

    Public Overrides ReadOnly Property Ignorable() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Implications() As String
        Get
            Return "This wizard is unable to make necessary configuration changes to your web server. You will need to following the ActiveSync Deployment Guide to configure ActiveSync and AutoDiscover yourself."
        End Get
    End Property

    Public Overrides Function Verify() As Boolean
        Return Config.ServerManagerFactory IsNot Nothing
    End Function

    Public Sub New(ByVal Config As ActiveSyncConfiguration)
        MyBase.New(Config)
    End Sub

End Class
