' Builds the shared catalogue of setting definitions and provides helpers that work over it.
' GetSettingList fills one shared list on its first call, under mtxSettingLoad, by running the
' Add*Settings methods and inline AddSetting calls in a fixed order. AddHTTPMailSettings and
' AddWebAdminSettings, defined here, are two of those steps. Later calls return that same list.
' ResetSettings walks the list and writes each default back when the current value differs, apart
' from excluded keys, sources and controls. RenderLabels and RenderSettings turn space-separated
' name lists into HTML through GetLabel and GetControl.
Imports System.IO
Imports System.Threading
Imports CylaTia.Administration
Imports PriraTo.Library
Imports CylaTia.Administration.Certificates
Imports CylaTia.Platform
Imports System.Security.Cryptography.X509Certificates

Namespace Administration
Partial Public Class Settings

#Region " Setting definitions "

    ''' <summary>
    ''' Adds the sync/DAV and LDAP entries to the caller's list, one AddSetting call per entry, in
    ''' the order written.
    ''' </summary>
    Public Shared Sub AddHTTPMailSettings(ByRef lstSettings As List(Of KeyValuePair(Of String, Setting)))
        ' Every default is passed as a string, including numeric ones such as "8080" or "2000",
        ' next to a "dword" or "regsz" type string.
        AddSetting(lstSettings, New Setting("syncPublicFoldersEnabled", "Public Folders Enabled", "dword", "syncroot", "Public Folders Enabled", "0", "checkbox"))
        AddSetting(lstSettings, New Setting("syncListenPort", "Listen Port", "dword", "syncroot", "Listen Port", "8080", "text"))
        AddSetting(lstSettings, New Setting("syncCommandTimeOut", "Command TimeOut", "dword", "syncroot", "Command TimeOut", "2000", "seconds"))
        ' This entry and the next point at each other: this one names syncInboundServerBindings in
        ' its tenth argument, and that one names syncIPv6Status in its ninth. The archive
        ' postoffice and mailbox pair below uses the same pattern.
        AddSetting(lstSettings, New Setting("syncIPv6Status", "IMAP General", "dword", "syncroot", "IPv6 Status", "0", "checkbox", String.Empty, String.Empty, "syncInboundServerBindings"))
        AddSetting(lstSettings, New Setting("syncInboundServerBindings", "IMAP General", "regsz", "syncroot", "Inbound Server Bindings", "(All)", "checklist", "bindinglist", "syncIPv6Status"))
        AddSetting(lstSettings, New Setting("syncActivityLogEnabled", "Activity Log Enabled", "dword", "syncroot", "Activity Log Enabled", "1", "checkbox"))
        ' Each entry whose control string is "path" also passes sPathLock as its eighth argument.
        AddSetting(lstSettings, New Setting("syncActivityLogDirectory", "Activity Log Directory", "regsz", "syncroot", "Activity Log Directory", String.Empty, "path", sPathLock))
        AddSetting(lstSettings, New Setting("syncDebugEnabled", "Debug Enabled", "dword", "syncroot", "Debug Enabled", "1", "checkbox"))
        AddSetting(lstSettings, New Setting("syncDebugLogFileDirectory", "Debug Log File Directory", "regsz", "syncroot", "Debug Log File Directory", String.Empty, "path", sPathLock))
        ' The eleventh argument holds a space-separated list of keys defined in this list, which
        ' is the same format RenderSettings splits. It is entered in a different position from the
        ' mutual pairs above.
        AddSetting(lstSettings, New Setting("syncW3CLoggingEnabled", "W3C Logging Enabled", "dword", "syncroot", "W3C Logging Enabled", "1", "checkbox", String.Empty, String.Empty, String.Empty, "syncW3CLoggingDirectory syncW3CLoggingRolloverFrequency syncDebugLoggingLevel"))
        AddSetting(lstSettings, New Setting("syncW3CLoggingDirectory", "W3C Logging Directory", "regsz", "syncroot", "W3C Logging Directory", String.Empty, "path", sPathLock))
        ' The eighth argument names a lookup list for the "select" control. The next entry and
        ' AuditingLevel both use "logLevel" with a default of "5".
        AddSetting(lstSettings, New Setting("syncW3CLoggingRolloverFrequency", "W3C Logging Rollover Frequency", "dword", "syncroot", "W3C Logging Rollover Frequency", "1", "select", "logRollover", String.Empty, String.Empty, String.Empty, String.Empty))
        AddSetting(lstSettings, New Setting("syncDebugLoggingLevel", "Debug Logging Level", "dword", "syncroot", "Debug Logging Level", "5", "select", "logLevel", String.Empty, String.Empty, String.Empty, String.Empty))
        AddSetting(lstSettings, New Setting("syncSyncMLStatus", "SyncML Status", "dword", "syncroot", "SyncML Status", "1", "checkbox"))
        AddSetting(lstSettings, New Setting("syncIndexingEnabled", "Indexing Enabled", "dword", "syncroot", "Indexing Enabled", "1", "checkbox"))
        AddSetting(lstSettings, New Setting("syncCardDAVStatus", "CardDAV Status", "dword", "syncroot", "CardDAV Status", "1", "checkbox"))
        AddSetting(lstSettings, New Setting("syncFileRootEnabled", "File Root Enabled", "dword", "syncroot", "File Root Enabled", "1", "checkbox"))
        AddSetting(lstSettings, New Setting("syncCalDAVStatus", "CALDAV Status", "dword", "syncroot", "CALDAV Status", "1", "checkbox"))
        AddSetting(lstSettings, New Setting("syncAlternatePort", "Alternate Port", "dword", "syncroot", "Alternate Port", "8443", "text"))
        ' Unlike its neighbours, this entry passes "root" instead of "syncroot" in the fourth
        ' position.
        AddSetting(lstSettings, New Setting("syncDAVDebug", "DAV Debug", "dword", "root", "DAV Debug", "0", "checkbox"))
        AddSetting(lstSettings, New Setting("syncDAVDebugPath", "DAV Debug Path", "regsz", "syncroot", "DAV Debug Path", String.Empty, "path", sPathLock))
        AddSetting(lstSettings, New Setting("syncAlternatePortEnabled", "Alternate Port Enabled", "dword", "syncroot", "Alternate Port Enabled", "0", "checkbox"))
        AddSetting(lstSettings, New Setting("syncListenPortSSLEnabled", "Listen Port SSL Enabled", "dword", "syncroot", "Listen Port SSL Enabled", "0", "checkbox"))
        AddSetting(lstSettings, New Setting("syncAlternatePortSSLEnabled", "Alternate Port SSL Enabled", "dword", "syncroot", "Alternate Port SSL Enabled", "0", "checkbox"))
        AddSetting(lstSettings, New Setting("syncStartupAndShutdownLoggingEnabled", "Startup And Shutdown Logging Enabled", "dword", "syncroot", "Startup And Shutdown Logging Enabled", "0", "checkbox"))
        AddSetting(lstSettings, New Setting("syncAllowBasicAuthentication", "Allow Basic Authentication", "dword", "syncroot", "Allow Basic Authentication", "1", "checkbox"))
        AddSetting(lstSettings, New Setting("syncAllowDigestAuthentication", "Allow Digest Authentication", "dword", "syncroot", "Allow Digest Authentication", "1", "checkbox"))

        ' These three share one source string with a subpath after the "root:" prefix, and their
        ' value names differ only by protocol. Their second argument is empty where most entries
        ' above give a label.
        AddSetting(lstSettings, New Setting("syncCalDAVViaIIS", String.Empty, "dword", "root:\Services\Protocol", "CalDAV", "0", "checkbox"))
        AddSetting(lstSettings, New Setting("syncCardDAVViaIIS", String.Empty, "dword", "root:\Services\Protocol", "CardDAV", "0", "checkbox"))
        AddSetting(lstSettings, New Setting("syncSyncMLViaIIS", String.Empty, "dword", "root:\Services\Protocol", "SyncML", "0", "checkbox"))

        'start ldap settings
        AddSetting(lstSettings, New Setting("ldapAllowPersonalContacts", "Allow Personal Contacts", "dword", "ldaproot", "Allow Personal Contacts", "1", "checkbox"))
        ' The default "0" picks an item from the "ldapsources" list named in the eighth argument.
        AddSetting(lstSettings, New Setting("ldapSourceMode", "Source Mode", "dword", "ldaproot", "Source Mode", "0", "select", "ldapsources"))
        'end ldap settings

    End Sub


#End Region

    ''' <summary>
    ''' Adds the web administration entries. Most are checkboxes defaulting to "1" under the
    ''' "webadmin" source.
    ''' </summary>
    Public Shared Sub AddWebAdminSettings(ByRef lstSettings As List(Of KeyValuePair(Of String, Setting)))
        AddSetting(lstSettings, New Setting("webadminCampaignManagementEnabled", String.Empty, "dword", "webadmin", "Campaign Management Enabled", "1", "checkbox"))
        AddSetting(lstSettings, New Setting("webadminCampaignSubscriptionEnabled", String.Empty, "dword", "webadmin", "Campaign Subscription Enabled", "1", "checkbox"))
        AddSetting(lstSettings, New Setting("webadminDistributionsEnabled", String.Empty, "dword", "webadmin", "Distributions Enabled", "1", "checkbox"))
        AddSetting(lstSettings, New Setting("webadminDKIMManagementEnabled", String.Empty, "dword", "webadmin", "DKIM Management Enabled", "1", "checkbox"))
        AddSetting(lstSettings, New Setting("webadminMobileAssociationMode", String.Empty, "dword", "webadmin", "Mobile Association Mode", "1", "checkbox"))
        AddSetting(lstSettings, New Setting("webadminSMSListEnabled", String.Empty, "dword", "webadmin", "SMS List Enabled", "1", "checkbox"))
        ' A select whose default "Mondo" is expected to be one of the items in the "webmailbases"
        ' list.
        AddSetting(lstSettings, New Setting("webadminDefaultBase", String.Empty, "regsz", "webadmin", "DefaultBase", "Mondo", "select", "webmailbases"))
        ' Passes an empty type and "unbound" where other entries pass a root name. "unbound" is
        ' one of the strings ResetSettings checks before resetting.
        AddSetting(lstSettings, New Setting("webadminBindings", "General", String.Empty, "unbound", "WebAdmin Bindings", String.Empty, "datatable", "webadminbindingtable"))
        ' Uses the same "delegatedscope" list as sysFacebookStatus, with default "1".
        AddSetting(lstSettings, New Setting("webadminSmallButtons", "General", "dword", "webadmin", "SmallButtons", "1", "select", "delegatedscope"))
    End Sub

    ''' <summary>
    ''' Reads the "Host" entry from the parameters and never returns Nothing. A missing dictionary
    ''' gives String.Empty.
    ''' </summary>
    Public Shared Function GetSettingsHost(ByVal arrParams As Dictionary(Of String, String)) As String
        Dim sHost As String = String.Empty

        ' TryGetValue leaves sHost as Nothing when the key is absent, so it is reset to
        ' String.Empty. For example, {"User": "x"} returns "", while {"Host": "mail"} returns
        ' "mail".
        If arrParams IsNot Nothing AndAlso
            arrParams.TryGetValue("Host", sHost) = False Then
            sHost = String.Empty
        End If

        Return sHost
    End Function


    ''' <summary>
    ''' get the settings list
    ''' </summary>
    ''' <param name="arrParams">
    ''' host version of the setting list has an additional parameter for the host name
    ''' call GetSettingsHost to get it
    ''' </param>
    ''' <returns></returns>
    Public Shared Function GetSettingList(Optional ByVal arrParams As Dictionary(Of String, String) = Nothing) As List(Of KeyValuePair(Of String, Setting))
        ' The check and the fill run while this mutex is held, so concurrent first callers build
        ' the list once. ReleaseMutex must then be called on this same thread.
        mtxSettingLoad.WaitOne()

        ' The list is built only while the shared field is Nothing. Every later call skips the
        ' block and returns the same instance, so changes made to its entries are seen by all
        ' callers.
        If lstSettings Is Nothing Then
            lstSettings = New List(Of KeyValuePair(Of String, Setting))

            ' General server
            AddIMAPSettings(lstSettings)
            ' The list's order follows the order of these calls and the inline AddSetting lines
            ' between them.
            AddSMTPSettings(lstSettings)

            AddWebMailSettings(lstSettings)
            ' MIS separate address list
            AddListServerSettings(lstSettings)
            AddChatServerSettings(lstSettings)

            AddPolicySettings(lstSettings)

            ' The default certificate is a select over the "certificates" list with an empty
            ' default.
            AddSetting(lstSettings, New Setting("sysDefaultCertificate", "System", "regsz", "securityroot", "Default SSL Certificate", String.Empty, "select", "certificates"))
            AddSetting(lstSettings, New Setting("sysSNI", "System", "dword", "root", "Use SNI", "0", "checkbox"))
            AddSetting(lstSettings, New Setting("sysAbuseDetectionStatus", "System", "dword", "securityroot", "Abuse Detection Status", "0", "checkbox"))

            ' Status and level reference each other: the status names AuditingLevel in its
            ' eleventh argument, and the level names AuditingStatus in its twelfth. The
            ' two-factor, Facebook and archive groups below use the same two positions.
            AddSetting(lstSettings, New Setting("AuditingStatus", "Auditing", "dword", "auditroot", "Status", "1", "checkbox", String.Empty, String.Empty, String.Empty, "AuditingLevel"))
            AddSetting(lstSettings, New Setting("AuditingLevel", "Auditing", "dword", "auditroot", "Level", "5", "select", "logLevel", String.Empty, String.Empty, String.Empty, "AuditingStatus"))

            ' The three footer entries pass an empty type string. ResetSettings skips FooterHTML
            ' and FooterText by key.
            AddSetting(lstSettings, New Setting("FooterPrecedence", "System", "", "global", "Footer", "0", "select", "footeroptionslist"))
            AddSetting(lstSettings, New Setting("FooterText", "System", "", "footer", "Footer Text", String.Empty, "textarea"))
            AddSetting(lstSettings, New Setting("FooterHTML", "System", "", "footer", "Footer HTML", String.Empty, "html"))

            AddSetting(lstSettings, New Setting("sysLoginAuditing", "Login Auditing", "dword", "authroot", "Auth Track Events", "0", "checkbox"))
            AddSetting(lstSettings, New Setting("sysMailboxAuditing", "Mailbox Auditing", "dword", "providerroot", "Audit Changes", "0", "checkbox"))

            AddSetting(lstSettings, New Setting("TwoFactorStatus", "Authentication", "dword", "authroot", "Two Factor Status", "1", "checkbox", String.Empty, String.Empty, String.Empty, "TwoFactorAddressTypesConfigured"))
            ' The default "TOTP SMTP" is itself a space-separated selection for the "checklist"
            ' control over "twofactorproviders".
            AddSetting(lstSettings, New Setting("TwoFactorAddressTypesConfigured", "Authentication", "regsz", "authroot", "TwoFactorAddressTypes", "TOTP SMTP", "checklist", "twofactorproviders", String.Empty, String.Empty, String.Empty, "TwoFactorStatus"))

            ' The status entry lists the keys that depend on it. The app ID and secret below each
            ' name sysFacebookStatus back in their twelfth argument.
            AddSetting(lstSettings, New Setting("sysFacebookStatus", "Login Facebook", "regsz", "authroot", "Facebook Status", "0", "select", "delegatedscope", String.Empty, String.Empty, "sysFacebookAppID sysFacebookAppSecret poFacebookStatus"))
            AddSetting(lstSettings, New Setting("sysFacebookAppID", "Login Facebook", "regsz", "authroot", "FacebookAppID", String.Empty, "text", String.Empty, String.Empty, String.Empty, String.Empty, "sysFacebookStatus"))
            AddSetting(lstSettings, New Setting("sysFacebookAppSecret", "Login Facebook", "regsz", "authroot", "FacebookAppSecret", String.Empty, "password", String.Empty, String.Empty, String.Empty, String.Empty, "sysFacebookStatus"))

            ' Both concurrency limits are typed "regsz", with a default of "2" entered as a text
            ' field.
            AddSetting(lstSettings, New Setting("misInitialisationConcurrencyLimit", "Initialisation Concurrency Limit", "regsz", "indexroot", "Initialisation Concurrency Limit", "2", "text"))
            AddSetting(lstSettings, New Setting("misUpdateConcurrencyLimit", "Update Concurrency Limit", "regsz", "indexroot", "Update Concurrency Limit", "2", "text"))

            ' for GetSettingList smartconf
            ' build teh Setting lists

            ' POP3 add the settings
            AddPOPSettings(lstSettings)

            ' add the settings
            AddHTTPMailSettings(lstSettings)

            ' add the settings
            AddEASSettings(lstSettings)

            ' Added inline after the EAS group rather than inside one of the Add* methods.
            AddSetting(lstSettings, New Setting("syncAutodiscoverCustomisationEnabled", "Autodiscover Customisation Enabled", "dword", "syncroot", "Autodiscover Customisation Enabled", "1", "checkbox"))

            ' MTA settings
            AddMTASettings(lstSettings)

            ' Queue Campaigns sits in the plain "root" source, like sysSNI.
            AddSetting(lstSettings, New Setting("sysQueueCampaigns", "Queue Campaigns", "dword", "root", "Queue Campaigns", "1", "checkbox"))


            '--------------------------------------------------------------------------------------------------------------------------------------------
            ' Address to be archived

            AddSetting(lstSettings, New Setting("archiveStatus", "Archive Status", "dword", "mtaroot:\Archiving", "Archive Status", "0", "select", "archiveOptions", String.Empty, String.Empty, "archivePostoffice archiveMailbox archiveFolder"))
            ' Every entry in the archive group uses the "mtaroot:\Archiving" source. Each
            ' dependent names archiveStatus in its twelfth argument, matching the three keys
            ' archiveStatus lists.
            AddSetting(lstSettings, New Setting("archiveFolder", "Archive Folder", "regsz", "mtaroot:\Archiving", "Archive Folder", "Archive", "text", String.Empty, String.Empty, String.Empty, String.Empty, "archiveStatus"))
            ' The postoffice and mailbox selects cross-reference each other in the ninth and tenth
            ' positions. This ties the mailbox choice to the chosen postoffice.
            AddSetting(lstSettings, New Setting("archivePostoffice", "System", "regsz", "mtaroot:\Archiving", "Archive Postoffice", String.Empty, "select", "postoffices", String.Empty, "archiveMailbox", String.Empty, "archiveStatus"))
            AddSetting(lstSettings, New Setting("archiveMailbox", "System", "regsz", "mtaroot:\Archiving", "Archive Mailbox", String.Empty, "select", "mailboxes", "archivePostoffice", String.Empty, String.Empty, "archiveStatus"))

            AddPostofficeConnectorSettings(lstSettings)

            AddWebAdminSettings(lstSettings)

            ' hostheaders
            AddSetting(lstSettings, New Setting("hostheaderHostName", String.Empty, String.Empty, "unbound", "Host Name", String.Empty, "text"))
            ' Every hostheader entry has an empty type and the "unbound" source, so ResetSettings
            ' never resets them. Port defaults to "80".
            AddSetting(lstSettings, New Setting("hostheaderIPAddress", String.Empty, String.Empty, "unbound", "Host IP Address", String.Empty, "select", "bindinglist"))
            AddSetting(lstSettings, New Setting("hostheaderPort", String.Empty, String.Empty, "unbound", "Port", "80", "text", "portsetting"))
            AddSetting(lstSettings, New Setting("hostheaderDefaultPostoffice", String.Empty, String.Empty, "unbound", "Default Postoffice", String.Empty, "select", "postoffices"))
            AddSetting(lstSettings, New Setting("hostheaderBase", String.Empty, String.Empty, "unbound", "Base", String.Empty, "select", "bases"))
            AddSetting(lstSettings, New Setting("hostheaderSkin", String.Empty, String.Empty, "unbound", "Skin", String.Empty, "select", "skins"))
            AddSetting(lstSettings, New Setting("hostheaderLanguage", String.Empty, String.Empty, "unbound", "Language", String.Empty, "select", "languages"))

            ' The filter, postoffice, mailbox, list and domain groups are added last, after the
            ' hostheader entries.
            AddFilterSettings(lstSettings)
            AddPostofficeSettings(lstSettings)
            AddMailboxSettings(lstSettings)
            AddListSettings(lstSettings)
            AddDomainSettings(lstSettings)
        End If
        ' Released only after the list is complete. The shared reference is then returned outside
        ' the lock.
        mtxSettingLoad.ReleaseMutex()

        Return lstSettings
    End Function

    ''' <summary>
    ''' reset all the setting values to their defaults
    ''' </summary>
    ''' <param name="arrParams"></param>
    ''' <remarks></remarks>
    Private Shared Sub ResetSettings(Optional ByVal arrParams As Dictionary(Of String, String) = Nothing)
        ' Works on the shared cached list, so the values written here are stored on the same
        ' Setting objects that other callers receive.
        Dim lstSettings As List(Of KeyValuePair(Of String, Setting)) = GetSettingList(arrParams)
        Dim setting As KeyValuePair(Of String, Setting)
        Dim sCurrent As String

        For Each setting In lstSettings
            Select Case setting.Key
                ' These keys are never reset. They are skipped before any source expansion or
                ' value read.
                Case "smtpBadMailNotificationSenderAddress", "smtpLocalDomainName", "smtpLocalDNSServerList", "smtpConnectorUsername", "smtpConnectorPassword", "retrievalPostRetrieveMessageWait"
                    Continue For
                Case "FooterHTML", "FooterText", "poFooterHTML", "poFooterText"
                    Continue For
            End Select

            ' Skips entries whose source is per-host, per-postoffice or per-mailbox. Those entries
            ' hold no single global value to reset.
            Select Case setting.Value.source
                Case "unbound", "postoffice", "mailbox"
                    Continue For
            End Select

            ' Expands the source at most once per entry. The SourceExpanded flag keeps later
            ' passes from expanding it again.
            If setting.Value.SourceExpanded = False Then
                ExpandSettingSource(setting.Value)
            End If

            ' Reads the current global value, with Nothing as the context. The "path" and
            ' "unbound" control checks below come after this read, so those entries are still
            ' read.
            sCurrent = setting.Value.GetSettingValue(Nothing)

            ' Writes only when the value differs. For example, syncListenPort set to "8081" is set
            ' back to "8080", and one already at "8080" is left as it is.
            If sCurrent = setting.Value.DefaultValue Then
                Continue For
            End If

            ' dont play with these settings when browsing the global settings list
            ' (they change as the hosts change)
            If setting.Value.control = "path" Then
                Continue For
            End If

            If setting.Value.control = "unbound" Then
                Continue For
            End If

            ' The default is assigned to value before SetValue(Nothing) is called, so the call
            ' runs with the default already on the entry.
            setting.Value.value = setting.Value.DefaultValue
            setting.Value.SetValue(Nothing)
        Next
    End Sub


    ''' <summary>
    ''' a space separated list of label ids
    ''' </summary>
    ''' <param name="sNameList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RenderLabels(ByVal sNameList As String) As String
        ' Builds one HTML block from label ids. A Nothing argument throws from Split, outside the
        ' Try.
        Dim sMarkup As String = ""
        Dim sThisLabel As String
        ' Splits on single spaces, so doubled spaces pass empty ids to GetLabel.
        For Each sThisLabel In sNameList.Split(" "c)
            Try
                ' A separator goes in only once some markup exists, so an empty label produces no
                ' leading break.
                If Not String.IsNullOrEmpty(sMarkup) Then sMarkup &= "<br/><br/>"
                sMarkup &= GetLabel(sThisLabel, "", OutputFormat.HTML)
            Catch exError As Exception
                ' A failing label clears everything gathered so far, and the loop goes on. For "a
                ' b c" where b throws, the result is only c's label, since the markup is empty
                ' again when c is added.
                sMarkup = ""
            End Try
        Next
        If Not String.IsNullOrEmpty(sMarkup) Then
            ' The combined labels are wrapped in a single h4. An all-empty result stays "" with no
            ' tags.
            sMarkup = sMarkup.Insert(0, "<h4>")
            sMarkup &= "</h4>"
        End If
        Return sMarkup
    End Function

    ''' <summary>
    ''' a space separated list of setting names
    ''' </summary>
    ''' <param name="sNameList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RenderSettings(ByVal sNameList As String) As String
        ' Joins the HTML of each named setting's control with no separator between them.
        Dim sMarkup As String = ""
        Dim sThisName As String
        For Each sThisName In sNameList.Split(" "c)
            Try
                ' Writes each control with "en" and True. If GetControl returns Nothing, calling
                ' Write throws and is caught below.
                sMarkup &= GetControl(sThisName, Nothing).Write("en", True, Nothing)
            Catch exError As Exception
                ' As in RenderLabels, an error drops all the markup built so far. For "a b c"
                ' where b fails, only c's control is returned.
                sMarkup = ""
            End Try
        Next

        Return sMarkup

    End Function
End Class
End Namespace
