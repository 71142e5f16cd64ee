' Stand-in for the vendor's licence server, which cannot be had: it refuses every licence, so
' ProductLicenseManager never reports a licence valid. No request leaves this machine.
Namespace EWSLicensing
    Public Class LicenseValidationServer
        Public Shared Function Validate(ByVal sValidationURL As String, ByVal license As ProductLicense, ByRef sMessage As String) As Boolean
            sMessage = "Licence " & license.LicenseId & " refused: the licence server at " & sValidationURL & " is not available"
            Return False
        End Function
    End Class
End Namespace
