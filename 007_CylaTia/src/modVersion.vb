''' <summary>
''' Reports the product edition and version from licensing and registry data. IsEnterpriseInstalled
''' is true for the Enterprise and Hosted editions returned by Licensing.GetEdition.
''' IsProfessionalInstalled checks whether the "Professional Version" registry value is non-empty.
''' GetVersionString returns the "Enterprise Version" value, else the "Professional Version" value,
''' else "2.0" when both are empty.
''' </summary>
Module modVersion
    Public Function IsEnterpriseInstalled() As Boolean

        Dim enEdition As Administration.Licensing.ProductEdition

        enEdition = Administration.Licensing.GetEdition("")
        If enEdition = Administration.Licensing.ProductEdition.Enterprise Or enEdition = Administration.Licensing.ProductEdition.Hosted Then
            Return True
        End If
        Return False
    End Function
    Public Function IsProfessionalInstalled() As String

        Dim sVersion As String
        sVersion = Administration.RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia", "Professional Version", "", "")
        If Len(sVersion) = 0 Then
            Return False
        Else
            Return True
        End If

    End Function
    Public Function GetVersionString() As String

        Dim sVersion As String

            ' Get the version for the local machine
            sVersion = Administration.RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia", "Enterprise Version", "", "")
            If Len(sVersion) = 0 Then

                sVersion = Administration.RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia", "Professional Version", "", "")
                If Len(sVersion) = 0 Then
                    sVersion = "2.0"
                End If


            End If

        Return sVersion

    End Function
End Module
