' Wizard page that asks whether to create the AutoDiscover DNS SRV and/or CNAME record, reading
' which records are needed from the shared Config and writing the user's choices back to it.
' IsCurrentlyRelevant keeps the page out unless AutoDiscover is being configured, at least one
' record is required and CanMangeDns holds. OnPageShown shows only the check boxes and
' explanations for required records, and OnPageAdvance stores the choices.
Imports System.Windows.Forms
Imports CylaTia.Forms

Public Class ConfigureDnsSrvAndCnameRecords

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "Configure DNS"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            ' Builds the record wording: with both required it reads "Do you wish to create a DNS
            ' SRV or CNAME record?", with only CNAME "Do you wish to create a DNS CNAME record?".
            Dim LineOne As String = String.Empty
            If Config.AutoDiscoverDnsSrvRecordRequired Then
                LineOne &= "SRV"
                If Config.AutoDiscoverDnsCnameRecordRequired Then
                    LineOne &= " or "
                End If
            End If
            If Config.AutoDiscoverDnsCnameRecordRequired Then LineOne &= "CNAME"
            Return String.Format("Do you wish to create a DNS {0} record?", LineOne)
        End Get
    End Property

    Public Overrides ReadOnly Property Position() As CylaTia.Forms.WizardPagePosition
        Get
            Return WizardPagePosition.Middle
        End Get
    End Property

    Public Overrides Function IsCurrentlyRelevant() As Boolean
        Return Config.ConfigureAutoDiscover _
            AndAlso (Config.AutoDiscoverDnsSrvRecordRequired OrElse Config.AutoDiscoverDnsCnameRecordRequired) _
            AndAlso Config.CanMangeDns
    End Function

    Public Overrides Sub OnPageShown()
        CreateDnsSrvRecordCheckBox.Visible = Config.AutoDiscoverDnsSrvRecordRequired
        SrvExplanation.Visible = Config.AutoDiscoverDnsSrvRecordRequired


        CreateDnsCnameRecordCheckBox.Visible = Config.AutoDiscoverDnsCnameRecordRequired
        CnameExplanation.Visible = Config.AutoDiscoverDnsCnameRecordRequired
    End Sub

    Public Overrides Sub OnPageAdvance()
        ' ANDing with the required flag means a hidden check box for an unrequired record can
        ' never request that record.
        Config.CreateAutoDiscoverDnsSrvRecord = Config.AutoDiscoverDnsSrvRecordRequired AndAlso CreateDnsSrvRecordCheckBox.Checked
        Config.CreateAutoDiscoverDnsCnameRecord = Config.AutoDiscoverDnsCnameRecordRequired AndAlso CreateDnsCnameRecordCheckBox.Checked
    End Sub

End Class
