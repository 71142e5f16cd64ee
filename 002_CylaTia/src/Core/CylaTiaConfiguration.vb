Imports System.IO

Namespace Core
    ''' <summary>
    ''' The folders of this installation, read from HKLM\SOFTWARE\CylaTia\CylaTia.
    ''' </summary>
    Public Class CylaTiaConfiguration

        ''' <summary>The "Configuration Directory" value, or "" when it is not set.</summary>
        Public Shared ReadOnly Property ConfigurationDirectory() As String
            Get
                Return Administration.modConfig.GetMailConfigDirectory()
            End Get
        End Property

        ''' <summary>
        ''' Where the plug-ins of one area (such as "Provision") are kept:
        ''' &lt;application directory&gt;\Extensions\&lt;name&gt;. The folder need not exist.
        ''' </summary>
        Public Shared Function GetExtensionsDirectory(ByVal Name As String) As DirectoryInfo
            Return New DirectoryInfo(Path.Combine(Path.Combine(Administration.modLibrary.GetApplicationDirectory(), "Extensions"), Name))
        End Function

    End Class
End Namespace
