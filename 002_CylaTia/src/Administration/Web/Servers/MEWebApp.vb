' Describes one web application by virtual directory, application type and site number, and maps
' the type to a fixed IIS application name.
Imports Microsoft.Web.Administration

Namespace Administration.Web.Servers

    Class MEWebApp

        Public VirtualDirectory As String

        Public ApplicationType As CylaTiaApplication

        Public SiteID As Integer


        Public Function GetIISApplicationName() As String

            If ApplicationType = CylaTiaApplication.WebMail Then Return "MEWebMail"
            If ApplicationType = CylaTiaApplication.WebAdmin Then Return "MEAdmin"
            If ApplicationType = CylaTiaApplication.Mobile Then Return "MEMobile"

            ' Any other application type gets an empty string, so callers must check for it.
            Return ""

        End Function

    End Class

End Namespace
