Imports System.IO
Imports System.Xml.Serialization

Namespace EWSLicensing

    ''' <summary>
    ''' The licences of the EWS product, each stored as an XML file in ConfigurationRoot. A
    ''' licence counts as valid only after the licence server has confirmed it (see
    ''' LicenseValidationServer in stubs/), and only until its expiry.
    ''' </summary>
    Public Class ProductLicenseManager

        Public ConfigurationRoot As String = ""

        Public Licenses As New List(Of ProductLicense)

        ''' <summary>
        ''' Reads every licence file of ConfigurationRoot; a file that does not read as a licence
        ''' is skipped.
        ''' </summary>
        Public Sub Load()
            Licenses.Clear()
            If Not System.IO.Directory.Exists(ConfigurationRoot) Then Exit Sub

            Dim serializer As New XmlSerializer(GetType(ProductLicense))
            For Each sFile As String In System.IO.Directory.GetFiles(ConfigurationRoot, "*.xml")
                Try
                    Using oStream As New FileStream(sFile, FileMode.Open, FileAccess.Read)
                        Licenses.Add(CType(serializer.Deserialize(oStream), ProductLicense))
                    End Using
                Catch ex As Exception
                End Try
            Next
        End Sub

        ''' <summary>
        ''' The unexpired licence with the latest expiry; a full licence is preferred to an
        ''' evaluation one, which is only returned when bAllowEvaluation is True. Nothing when
        ''' there is none.
        ''' </summary>
        Public Function GetActiveLicense(ByVal bAllowEvaluation As Boolean) As ProductLicense
            Dim active As ProductLicense = Nothing
            For Each license As ProductLicense In Licenses
                If license.Expiry <= Now Then Continue For
                If license.IsEvaluation AndAlso Not bAllowEvaluation Then Continue For
                If active Is Nothing OrElse (active.IsEvaluation AndAlso Not license.IsEvaluation) OrElse _
                   (active.IsEvaluation = license.IsEvaluation AndAlso license.Expiry > active.Expiry) Then
                    active = license
                End If
            Next
            Return active
        End Function

        ''' <summary>
        ''' Asks the licence server at EWSConfig.ValidationURL to confirm the licence once its
        ''' NextValidationTime has come; the answer is kept until the next validation time.
        ''' </summary>
        Public Sub ValidateLicenseState(ByVal license As ProductLicense)
            If license Is Nothing Then Exit Sub
            If license.IsValidated AndAlso license.NextValidationTime > Now Then Exit Sub

            Dim sMessage As String = ""
            license.IsValidated = LicenseValidationServer.Validate(EWSConfig.ValidationURL.Value, license, sMessage)
            license.LastValidationRequestMessage = sMessage
            license.NextValidationTime = Now.AddHours(1)
        End Sub

        Public Function GetLicenseState(ByVal license As ProductLicense) As LicenseStatus
            Dim state As New LicenseStatus
            If Not license Is Nothing Then
                state.Expiry = license.Expiry
                state.ProductName = license.ProductName
                state.IsValid = license.IsValidated AndAlso license.Expiry > Now
            End If
            Return state
        End Function

    End Class

    Public Class ProductLicense
        Public LicenseId As String = ""
        Public ProductName As String = ""
        Public IsEvaluation As Boolean = False
        Public Expiry As DateTime = DateTime.MinValue
        Public NextValidationTime As DateTime = DateTime.MinValue

        <XmlIgnore()> Public IsValidated As Boolean = False
        <XmlIgnore()> Public LastValidationRequestMessage As String = ""
    End Class

    Public Class LicenseStatus
        Public IsValid As Boolean = False
        Public Expiry As DateTime = DateTime.MinValue
        Public ProductName As String = ""
    End Class

End Namespace
