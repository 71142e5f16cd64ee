Imports System.Collections.Generic
Imports System
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports CylaTia.Administration.Providers

Imports PriraTo.Core.Helper
Imports PriraTo.Core.Helper.Networking

Namespace Administration
    'DO NOT EDIT BELOW THIS LINE
    '<DO_NOT_GENERATE>

    Partial Public Class Settings

        Public Shared Function GetLanguageList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            For Each sLanguage As String In Web.WebApplication.Settings.GetLanguageList("")
                oList.Add(New SettingKeyValuePair(sLanguage))
            Next
            If oList.Count = 0 Then oList.Add(New SettingKeyValuePair("English"))
            Return oList
        End Function

        Public Shared Function GetSkinList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("Mondo"))
            Return oList
        End Function

        Public Shared Function GetBaseList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            For Each sBase As String In Web.WebApplication.Settings.GetBases()
                oList.Add(New SettingKeyValuePair(sBase))
            Next
            If oList.Count = 0 Then oList.Add(New SettingKeyValuePair("Mondo"))
            Return oList
        End Function

        Public Shared Function GetIMAPExtensionsList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("IMAP4"))
            oList.Add(New SettingKeyValuePair("AUTH=LOGIN"))
            oList.Add(New SettingKeyValuePair("AUTH=CRAM-MD5"))
            oList.Add(New SettingKeyValuePair("AUTH=NTLM"))
            oList.Add(New SettingKeyValuePair("IDLE"))
            oList.Add(New SettingKeyValuePair("CHILDREN"))
            oList.Add(New SettingKeyValuePair("NAMESPACE"))
            oList.Add(New SettingKeyValuePair("UIDPLUS"))
            oList.Add(New SettingKeyValuePair("XLIST"))
            If modConfig.GetProductVersion("") > 9 Then
                Select Case Licensing.GetEdition("")
                    Case Licensing.ProductEdition.Enterprise, Licensing.ProductEdition.Professional, Licensing.ProductEdition.Standard
                        oList.Add(New SettingKeyValuePair("QUOTA"))
                    Case Else
                End Select
            End If
            Return oList
        End Function

        Public Shared Function GetLocationAuditingMode(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("1", "Report by IP Address"))
            oList.Add(New SettingKeyValuePair("2", "Report by Country"))
            oList.Add(New SettingKeyValuePair("3", "Take No Action"))
            Return oList
        End Function

        Public Shared Function GetCountryAuthPolicyMode(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("Blacklist", "Selected countries cannot authenticate (Blacklist)"))
            oList.Add(New SettingKeyValuePair("Whitelist", "Only selected countries can authenticate (Whitelist)"))
            Return oList
        End Function

        Public Shared Function GetPostofficeList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            Using oPostoffice As New Postoffice
                oPostoffice.Account = ""
                oPostoffice.Name = ""
                oPostoffice.Status = -1
                oPostoffice.Host = ""

                If oPostoffice.FindFirstPostoffice() = 1 Then
                    Do
                        oList.Add(New SettingKeyValuePair(oPostoffice.Account, oPostoffice.Account))
                        oPostoffice.Account = ""
                        oPostoffice.Name = ""
                        oPostoffice.Status = -1
                    Loop While oPostoffice.FindNextPostoffice() = 1
                End If
                DirectCast(oPostoffice, ProviderAdapterBase).FindClose()
            End Using
            Return oList
        End Function

        Public Shared Function GetMailboxList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            Dim sPostoffice As String = ""
            Try
                If dicParams IsNot Nothing Then
                    dicParams.TryGetValue("Postoffice", sPostoffice)
                End If
                If String.IsNullOrEmpty(sPostoffice) Then
                    dicParams.TryGetValue("archivePostoffice", sPostoffice)
                End If
                If Not String.IsNullOrEmpty(sPostoffice) Then
                    Dim oMailboxes As List(Of Mailbox) = Mailbox.ListMailboxes(sPostoffice, -1)
                    For Each oMailbox As Mailbox In oMailboxes
                        oList.Add(New SettingKeyValuePair(oMailbox.MailboxName, oMailbox.MailboxName))
                    Next
                End If
            Catch ex As Exception
            End Try
            Return oList
        End Function

        Public Shared Function GetGreylistingExceptionsList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)

            Dim oDirectory As New IO.DirectoryInfo(IO.Path.Combine(modConfig.GetMailConfigDirectory(""), "Connections\Greylist\Exceptions"))
            If oDirectory.Exists Then
                For Each oFile As IO.FileInfo In oDirectory.GetFiles("*.tab")
                    Dim sException As String = IO.Path.GetFileNameWithoutExtension(oFile.Name)
                    oList.Add(New SettingKeyValuePair(sException, sException))
                Next
            End If
            Return oList
        End Function

        Public Shared Function GetLogSettingList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("0", "Disabled"))
            oList.Add(New SettingKeyValuePair("1", "Enabled"))
            oList.Add(New SettingKeyValuePair("2", "Screen"))
            Return oList
        End Function

        Public Shared Function GetLogArchiveOptions(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("0", "Disabled"))
            oList.Add(New SettingKeyValuePair("1", "Enabled after Antivirus Scanning"))
            oList.Add(New SettingKeyValuePair("2", "Enabled before Antivirus Scanning"))
            Return oList
        End Function

        Public Shared Function GetEASDebugFilters(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("0", "Disabled"))
            oList.Add(New SettingKeyValuePair("1", "Device Identifier"))
            oList.Add(New SettingKeyValuePair("2", "Mailbox"))
            oList.Add(New SettingKeyValuePair("3", "Postoffice"))
            oList.Add(New SettingKeyValuePair("4", "Login"))
            Return oList
        End Function

        Public Shared Function GetLogLevelList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("0", "Disabled"))
            oList.Add(New SettingKeyValuePair("1", "Low Detail"))
            oList.Add(New SettingKeyValuePair("5", "Medium Detail"))
            oList.Add(New SettingKeyValuePair("10", "High Detail"))
            oList.Add(New SettingKeyValuePair("16", "Extra High"))
            Return oList
        End Function

        Public Shared Function GetTemplateList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("SAMPLE", "SAMPLE"))
            Return oList
        End Function

        Public Shared Function GetBlockHandlingList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("0", "Do not accept the e-mail"))
            oList.Add(New SettingKeyValuePair("1", "Mark the e-mail as spam"))
            Return oList
        End Function

        Public Shared Function GetSBLHandlingList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("1", "Do not accept the e-mail"))
            oList.Add(New SettingKeyValuePair("2", "Replace the link"))
            oList.Add(New SettingKeyValuePair("3", "Mark the e-mail as spam"))
            Return oList
        End Function

        Public Shared Function GetNDROptions(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("0", "No NDR Notifications"))
            oList.Add(New SettingKeyValuePair("1", "Send NDR Notifications for Authenticated Senders"))
            Return oList
        End Function

        Public Shared Function GetDelayNotificationOptions(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("0", "Send Delay Notifications for each Delayed Delivery Attempt"))
            oList.Add(New SettingKeyValuePair("1", "No Delay Notifications"))
            oList.Add(New SettingKeyValuePair("2", "Send One Delay Notification"))
            Return oList
        End Function

        Public Shared Function GetSMTPOutboundAuthenticationMode(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("0", "CylaTia/Integration Authentication"))
            oList.Add(New SettingKeyValuePair("1", "Authenticate against the following credentials"))
            oList.Add(New SettingKeyValuePair("2", "Windows Authentication"))
            Return oList
        End Function

        Public Shared Function GetLogRolloverList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("0", "Hourly"))
            oList.Add(New SettingKeyValuePair("1", "Daily"))
            oList.Add(New SettingKeyValuePair("2", "Weekly"))
            oList.Add(New SettingKeyValuePair("3", "Monthly"))
            Return oList
        End Function


        Public Shared Function GetRestrictionScopeList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("0", "System Wide (Global)"))
            oList.Add(New SettingKeyValuePair("1", "Managed at a Postoffice level"))
            Return oList
        End Function
        Public Shared Function GetWebMailBaseList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            If IO.Directory.Exists(GetApplicationDirectory() & "\NetWebMail\Mondo") Then
                oList.Add(New SettingKeyValuePair("Mondo", "Mondo"))
            End If
            If IO.Directory.Exists(GetApplicationDirectory() & "\NetWebMail\HooDoo") Then
                oList.Add(New SettingKeyValuePair("Hoodoo", "Hoodoo"))
            End If
            Return oList
        End Function
        Public Shared Function GetScrambleOptions(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("0", "Disabled"))
            oList.Add(New SettingKeyValuePair("2", "Scramble Welcome Message"))
            Return oList
        End Function

        Public Shared Function ConvertListToSettings(ByRef oProviders As List(Of KeyValuePair(Of Integer, String))) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            For Each oProvider As KeyValuePair(Of Integer, String) In oProviders
                oList.Add(New SettingKeyValuePair(CStr(oProvider.Key), oProvider.Value))
            Next
            Return oList
        End Function

        Public Shared Function ConvertListToSettings(ByRef oProviders As List(Of KeyValuePair(Of String, String))) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            For Each oProvider As KeyValuePair(Of String, String) In oProviders
                oList.Add(New SettingKeyValuePair(oProvider.Key, oProvider.Value))
            Next
            Return oList
        End Function

        Public Shared Function GetDelegatedMailboxSpamActionList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("0", "Move spam to postoffice reported folder"))
            oList.Add(New SettingKeyValuePair("1", "Mark the sender IP as spam source"))
            oList.Add(New SettingKeyValuePair("2", "Option is configured Globally"))
            Return oList
        End Function

        Public Shared Function GetToggleScope(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("0", "Disabled"))
            oList.Add(New SettingKeyValuePair("1", "Enabled"))
            Return oList
        End Function

        Public Shared Function GetDelegatedMailboxScopeList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("0", "Disabled"))
            oList.Add(New SettingKeyValuePair("1", "Enabled"))
            oList.Add(New SettingKeyValuePair("2", "Managed at a mailbox level"))
            Return oList
        End Function

        Public Shared Function GetRosterSources(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("0", "Auto Detect"))
            oList.Add(New SettingKeyValuePair("1", "Postoffice Roster"))
            oList.Add(New SettingKeyValuePair("2", "Private Roster"))
            Return oList
        End Function

        Public Shared Function GetSpamActionScopeList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            If Licensing.IsEnterpriseInstalled("") Then
                oList.Add(New SettingKeyValuePair("2", "Use postoffice settings"))
                oList.Add(New SettingKeyValuePair("1", "Move spam to postoffice reported folder"))
            End If
            oList.Add(New SettingKeyValuePair("3", "Move spam to global spam folder"))
            oList.Add(New SettingKeyValuePair("4", "Delete message"))
            oList.Add(New SettingKeyValuePair("0", "Mark the sender IP as spam source"))
            Return oList
        End Function

        Public Shared Function GetDelegatedScopeList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("0", "Disabled"))
            oList.Add(New SettingKeyValuePair("1", "Enabled System Wide (Global)"))
            oList.Add(New SettingKeyValuePair("2", "Managed at a Postoffice level"))
            Return oList
        End Function

        Public Shared Function GetCalendarViewList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("Daily", "Daily"))
            oList.Add(New SettingKeyValuePair("Weekly", "Weekly"))
            oList.Add(New SettingKeyValuePair("Monthly", "Monthly"))
            oList.Add(New SettingKeyValuePair("Yearly", "Yearly"))
            Return oList
        End Function

        Public Shared Function GetDayOfWeekList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("Monday", "Monday"))
            oList.Add(New SettingKeyValuePair("Tuesday", "Tuesday"))
            oList.Add(New SettingKeyValuePair("Wednesday", "Wednesday"))
            oList.Add(New SettingKeyValuePair("Thursday", "Thursday"))
            oList.Add(New SettingKeyValuePair("Friday", "Friday"))
            oList.Add(New SettingKeyValuePair("Saturday", "Saturday"))
            oList.Add(New SettingKeyValuePair("Sunday", "Sunday"))
            Return oList
        End Function

        Public Shared Function GetGreylistModeList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("1", "Lowest - Class A Mask (192.*)"))
            oList.Add(New SettingKeyValuePair("2", "Low - Class B Mask (192.168.*)"))
            oList.Add(New SettingKeyValuePair("3", "Medium - Class C Mask (192.168.1.*)"))
            oList.Add(New SettingKeyValuePair("4", "High - Class D Mask (192.168.1.1)"))
            Return oList
        End Function

        Public Shared Sub SetForceAuthenticationForLocalDelivery(ByVal iValue As Integer, Optional ByVal sHost As String = "")
            'Admin-Enforced Authentication
            Dim iIgnoreLocal = 0
            Dim iRecipientValidation = 0

            Select Case iValue
                Case 1
                    iIgnoreLocal = 1   'Force Authentication
                    iRecipientValidation = 0
                Case 2
                    iIgnoreLocal = 0
                    iRecipientValidation = 1
                Case Else
                    iIgnoreLocal = 0
                    iRecipientValidation = 0
            End Select
            RegistryAccess.SetRemoteRegistryLong("SOFTWARE\cylatia\cylatia\connectors\smtp", "Ignore Local Addresses", iIgnoreLocal, sHost)
            RegistryAccess.SetRemoteRegistryLong("SOFTWARE\cylatia\cylatia\connectors\smtp", "Recipient Validation Mode", iRecipientValidation, sHost)
        End Sub

        Public Shared Function GetForceAuthenticationForLocalDelivery(Optional ByVal msHost As String = "") As Integer
            'Admin-Enforced Authentication
            Dim iIgnoreLocal As Integer = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\connectors\smtp", "Ignore Local Addresses", 0L, msHost)
            Dim iRecipientValidation As Integer = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\connectors\smtp", "Recipient Validation Mode", 0L, msHost)
            If iIgnoreLocal = 1 And iRecipientValidation = 0 Then
                GetForceAuthenticationForLocalDelivery = 1
            ElseIf iIgnoreLocal = 0 And iRecipientValidation = 1 Then
                GetForceAuthenticationForLocalDelivery = 2
            Else
                GetForceAuthenticationForLocalDelivery = 0
            End If
        End Function

        Public Shared Function GetSMTPRelayList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)

            Dim sProfile As String = "RELAY"
            Dim iAccess As Integer = 0
            If dicParams IsNot Nothing Then
                If dicParams.Item("smtpRelayAccess").Contains("0") Then
                    iAccess = 0
                Else : iAccess = 1
                End If
            Else : iAccess = modConfig.GetDefaultAccessAuthorization(sProfile, "")
            End If

            For Each sAuth As String In SMTPAccess.GetAccessList(sProfile, iAccess, "")
                oList.Add(New SettingKeyValuePair(sAuth, sAuth))
            Next
            Return oList
        End Function

        Public Shared Function GetCriteriaTypes(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("Standard", _
                                               "Standard Criteria"))
            oList.Add(New SettingKeyValuePair("VBScript", _
                                              "Scripted"))
            Return oList
        End Function

        Public Shared Function GetConnectorList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("SMTP", "SMTP connector"))
            oList.Add(New SettingKeyValuePair("LS", "List connector"))
            oList.Add(New SettingKeyValuePair("POP", "POP Retrieval connector"))
            oList.Add(New SettingKeyValuePair("SF", "Postoffice connector"))
            Return oList
        End Function

        Public Shared Function GetDKIMList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
            Dim oList As New List(Of SettingKeyValuePair)
            oList.Add(New SettingKeyValuePair("Fail"))
            oList.Add(New SettingKeyValuePair("Pass"))
            oList.Add(New SettingKeyValuePair("Indeterminate"))
            Return oList
        End Function

        '</DO_NOT_GENERATE>
    End Class
End Namespace
