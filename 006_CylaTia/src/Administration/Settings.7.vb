' Builds the list of postoffice-level settings by creating a Setting for each option and handing
' it, with the caller's list, to AddSetting in one fixed order. Every Setting takes the same
' positional arguments: a "po"-prefixed id, a group label, a storage kind such as "dword" or
' "regsz", a scope, a stored name, a default value, a control kind and an option-list name, then
' optional trailing arguments. Settings are linked by id: a parent lists its children
' space-separated in the eleventh argument, and each of those children names its parent or
' parents, comma-separated, in the twelfth. Two entries are added only when GetProductVersion
' returns 10 or more.
Imports CylaTia.Provision

Namespace Administration
Partial Public Class Settings

#Region " Postoffice Settings "

    ''' <summary>
    ''' Add the postoffice-level settings to the settings list
    ''' </summary>
    ''' <param name="lstSettings">List of settings that will be defined</param>
    Public Shared Sub AddPostofficeSettings(ByRef lstSettings As List(Of KeyValuePair(Of String, Setting)))

        ' Uses the full pattern: scope "postoffice", stored name "Enabled", default "1" and
        ' control kind "checkbox", with an empty option-list name.
        AddSetting(lstSettings, New Setting("poEnabled", "Postoffice", "dword", "postoffice", "Enabled", "1", "checkbox", ""))

        ' The eleventh argument is a space-separated list of dependent ids. The five settings that
        ' follow each name this id in their twelfth argument, so renaming it means editing both
        ' sides. poMappedDomain appears twice in the list.
        AddSetting(lstSettings, New Setting("poWindowsAuthenticationEnabled", "Postoffice", "dword", "postoffice", "WindowsAuthenticationEnabled", "0", "checkbox", "", "", "", "poMappedDomainEnabled poMappedDomain poMappedDomain poUPNEnabled poWindowsAccountAutoCreation poForceValidWindowsCredentials"))

        ' Both a parent and a child. It names poMappedDomain as its own dependent, and in its
        ' twelfth argument names poWindowsAuthenticationEnabled as its parent.
        AddSetting(lstSettings, New Setting("poMappedDomainEnabled", "Postoffice", "dword", "postoffice", "MappedDomainEnabled", "0", "checkbox", "", "", "", "poMappedDomain", "poWindowsAuthenticationEnabled"))
        ' The twelfth argument names two comma-separated parents, poWindowsAuthenticationEnabled
        ' and poMappedDomainEnabled, because the parent chain is two levels deep. The default is
        ' empty, and the eighth argument is "domainname" rather than an option list.
        AddSetting(lstSettings, New Setting("poMappedDomain", "Postoffice", "dword", "postoffice", "MappedDomain", "", "text", "domainname", "", "", "", "poWindowsAuthenticationEnabled,poMappedDomainEnabled"))

        ' These three checkboxes default to "0". Each names only poWindowsAuthenticationEnabled as
        ' its parent and has no children of its own.
        AddSetting(lstSettings, New Setting("poUPNEnabled", "Postoffice", "dword", "postoffice", "UPNEnabled", "0", "checkbox", "", "", "", "", "poWindowsAuthenticationEnabled"))
        AddSetting(lstSettings, New Setting("poWindowsAccountAutoCreation", "Postoffice", "dword", "postoffice", "WindowsAccountAutoCreation", "0", "checkbox", "", "", "", "", "poWindowsAuthenticationEnabled"))
        AddSetting(lstSettings, New Setting("poForceValidWindowsCredentials", "Postoffice", "dword", "postoffice", "ForceValidWindowsCredentials", "0", "checkbox", "", "", "", "", "poWindowsAuthenticationEnabled"))

        ' A "select" control draws its choices from the option-list name in the eighth argument,
        ' here "locationauditingmode". The default is left empty.
        AddSetting(lstSettings, New Setting("poLocationReportingMode", "Postoffice", "dword", "postoffice", "LocationReportingMode", "", "select", "locationauditingmode"))

        ' Short form: only the first seven arguments are given, with an empty default, so no
        ' option list or links are set.
        AddSetting(lstSettings, New Setting("poRDNS", "Postoffice", "dword", "postoffice", "RDNS", "", "checkbox"))
        AddSetting(lstSettings, New Setting("poAntivirus", "Postoffice", "dword", "postoffice", "Antivirus", "", "checkbox"))

        AddSetting(lstSettings, New Setting("poDelivery-DeliverToStatus", "Postoffice", "dword", "postoffice", "Delivery-DeliverToStatus", "", "checkbox"))

        ' The twelfth argument links to an id that none of the calls in this method add.
        AddSetting(lstSettings, New Setting("poSMTP-GreyListing", "Postoffice", "dword", "postoffice", "SMTP-GreyListing", "", "select", "delegatedmailboxscope", "", "", "", "smtpGreylistIPAddresses"))

        AddSetting(lstSettings, New Setting("poMailbox-JunkReport-Status", "Postoffice", "dword", "postoffice", "Mailbox-JunkReport-Status", "", "checkbox"))

        ' Several webmail entries share the "delegatedmailboxscope" option list and leave the
        ' default empty.
        AddSetting(lstSettings, New Setting("poWebMail-Shares", "Postoffice", "dword", "postoffice", "WebMail-Shares", "", "select", "delegatedmailboxscope"))
        ' Arguments nine to eleven are skipped with bare commas, so only the twelfth link argument
        ' is set. This is equivalent in position to passing "" for each, as other lines do.
        AddSetting(lstSettings, New Setting("poWebMail-Public-Folders-Modification-Permitted", "Postoffice", "dword", "postoffice", "WebMail-Public-Folders-Modification-Permitted", "", "select", "delegatedmailboxscope", , , , "webmailPublicFoldersModificationPermitted"))
        AddSetting(lstSettings, New Setting("poWebMail-FileStoreEnabled", "Postoffice", "dword", "postoffice", "WebMail-FileStoreEnabled", "", "select", "delegatedmailboxscope"))

        AddSetting(lstSettings, New Setting("poWebMail-SessionTimeOutStatus", "Postoffice", "dword", "postoffice", "WebMail-SessionTimeOutStatus", "", "select", "delegatedmailboxscope"))
        ' Only added when GetProductVersion returns 10 or more. With 9, for example, the list gets
        ' no poWebMail-SmallButtons entry.
        If (GetProductVersion("") >= 10) Then
            ' Unlike the delegated entries around it, this one uses the "mailboxscope" option list
            ' and a default of "1".
            AddSetting(lstSettings, New Setting("poWebMail-SmallButtons", "Postoffice", "dword", "postoffice", "WebMail-SmallButtons", "1", "select", "mailboxscope", "", "", "", "webmailSmallButtons"))
        End If

        ' The stored name contains a space ("Public Folders"). It is not the id with the prefix
        ' removed, so the two must not be assumed to match.
        AddSetting(lstSettings, New Setting("poPublicFolders", "Postoffice", "dword", "postoffice", "Public Folders", "0", "checkbox", "", , , , ""))

        ' Uses the "rostersources" option list with a default of "0". The empty twelfth argument
        ' gives it no parent link.
        AddSetting(lstSettings, New Setting("poRosterSource", "Postoffice", "dword", "postoffice", "RosterSource", "0", "select", "rostersources", , , , ""))

        AddSetting(lstSettings, New Setting("poWebMail-SpellcheckEmailsBeforeSending", "Postoffice", "dword", "postoffice", "WebMail-SpellcheckEmailsBeforeSending", "", "select", "delegatedmailboxscope", , , , "webmailAutoSpellcheck"))
        ' The twelfth argument links two comma-separated ids that none of the calls in this method
        ' add.
        AddSetting(lstSettings, New Setting("poWebMail-MessageSpamAction", "Postoffice", "dword", "postoffice", "WebMail-MessageSpamAction", "", "select", "delegatedmailboxspamactions", "", "", "", "webmailMessageReportAsSpam,webmailMessageSpamAction"))
        AddSetting(lstSettings, New Setting("poPostoffice-PostofficeRulesStatus", "Postoffice", "dword", "postoffice", "Postoffice-PostofficeRulesStatus", "", "checkbox", "", , , , ""))

        ' The WebAdmin-* group mixes checkbox permissions with numeric "text" limits. The limits
        ' have no default and no parent, so they are not tied to the checkboxes by the link
        ' arguments.
        AddSetting(lstSettings, New Setting("poWebAdmin-CanEditMailboxes", "Postoffice", "dword", "postoffice", "WebAdmin-CanEditMailboxes", "", "checkbox", "", , , , ""))
        AddSetting(lstSettings, New Setting("poWebAdmin-CanEditLists", "Postoffice", "dword", "postoffice", "WebAdmin-CanEditLists", "", "checkbox", "", , , , ""))
        AddSetting(lstSettings, New Setting("poWebAdmin-MaxLists", "Postoffice", "dword", "postoffice", "WebAdmin-MaxLists", "", "text", "", , , , ""))
        AddSetting(lstSettings, New Setting("poWebAdmin-MaxListMembers", "Postoffice", "dword", "postoffice", "WebAdmin-MaxListMembers", "", "text", "", , , , ""))
        AddSetting(lstSettings, New Setting("poWebAdmin-CanEditDomains", "Postoffice", "dword", "postoffice", "WebAdmin-CanEditDomains", "", "checkbox", "", , , , ""))
        AddSetting(lstSettings, New Setting("poWebAdmin-CanEditDirectoryEntries", "Postoffice", "dword", "postoffice", "WebAdmin-CanEditDirectoryEntries", "", "checkbox", "", , , , ""))

        AddSetting(lstSettings, New Setting("poWebAdmin-Branding", "Postoffice", "dword", "postoffice", "WebAdmin-Branding", "", "checkbox", "", , , , ""))

        ' Among the WebAdmin text limits, only MaxMailboxes has a default, "10". MaxLists and
        ' MaxListMembers default to empty.
        AddSetting(lstSettings, New Setting("poWebAdmin-MaxMailboxes", "Postoffice", "dword", "postoffice", "WebAdmin-MaxMailboxes", "10", "text", "", , , , ""))
        ' The control kind is "unlimitedval" rather than "text" or "checkbox".
        AddSetting(lstSettings, New Setting("poWebAdmin-DefaultMailboxSize", "Postoffice", "dword", "postoffice", "WebAdmin-DefaultMailboxSize", "", "unlimitedval", "", , , , ""))

        AddSetting(lstSettings, New Setting("poWebAdmin-CanEditMailboxSize", "Postoffice", "dword", "postoffice", "WebAdmin-CanEditMailboxSize", "", "checkbox", "", , , , ""))

        ' Version-gated like the webmail SmallButtons entry: it is added only when
        ' GetProductVersion returns 10 or more.
        If (GetProductVersion("") >= 10) Then
            AddSetting(lstSettings, New Setting("poWebAdmin-SmallButtons", "Postoffice", "dword", "postoffice", "WebAdmin-SmallButtons", "1", "select", "mailboxscope", "", "", "", "webadminSmallButtons"))
        End If

        ' WebAdmin-Enabled and the protocol entries below share "mailboxscope" and a default of
        ' "1".
        AddSetting(lstSettings, New Setting("poWebAdmin-Enabled", "Postoffice", "dword", "postoffice", "WebAdmin-Enabled", "1", "select", "mailboxscope"))

        AddSetting(lstSettings, New Setting("poSMTP", "Postoffice", "dword", "postoffice", "SMTP", "1", "select", "mailboxscope"))
        AddSetting(lstSettings, New Setting("poPOP", "Postoffice", "dword", "postoffice", "POP", "1", "select", "mailboxscope"))
        AddSetting(lstSettings, New Setting("poHTTPMail", "Postoffice", "dword", "postoffice", "HTTPMail", "1", "select", "mailboxscope"))
        AddSetting(lstSettings, New Setting("poWebMail", "Postoffice", "dword", "postoffice", "WebMail", "1", "select", "mailboxscope"))
        AddSetting(lstSettings, New Setting("poIMAP", "Postoffice", "dword", "postoffice", "IMAP", "1", "select", "mailboxscope"))

        AddSetting(lstSettings, New Setting("poMAPI", "Postoffice", "dword", "postoffice", "MAPI", "1", "select", "mailboxscope"))

        ' Unlike its neighbours, ActiveSync also sets the ninth argument to an id, and repeats
        ' that id as its twelfth argument.
        AddSetting(lstSettings, New Setting("poActiveSync", "Postoffice", "dword", "postoffice", "ActiveSync", "1", "select", "mailboxscope", "sysActiveSync", , , "sysActiveSync"))

        ' The quota switch defaults to "1" and the quota value to "5". The two are not joined
        ' through the link arguments.
        AddSetting(lstSettings, New Setting("poMailbox-Quota-Status", "Postoffice", "dword", "postoffice", "Mailbox-Quota-Status", "1", "checkbox", "", , , , ""))
        AddSetting(lstSettings, New Setting("poMailbox-Quota", "Postoffice", "dword", "postoffice", "Mailbox-Quota", "5", "text", "", , , , ""))

        ' The purge entries come in threes: an Enabled checkbox, a Value with control kind "days",
        ' and a DeleteUnread checkbox, all defaulting to "0".
        AddSetting(lstSettings, New Setting("poAgent-Purge-Postmaster-Inbox-Enabled", "Postoffice", "dword", "postoffice", "Agent-Purge-Postmaster-Inbox-Enabled", "0", "checkbox"))
        AddSetting(lstSettings, New Setting("poAgent-Purge-Postmaster-Inbox-Value", "Postoffice", "dword", "postoffice", "Agent-Purge-Postmaster-Inbox-Value", "0", "days"))
        AddSetting(lstSettings, New Setting("poAgent-Purge-Postmaster-Inbox-DeleteUnread", "Postoffice", "dword", "postoffice", "Agent-Purge-Postmaster-Inbox-DeleteUnread", "0", "checkbox"))

        ' Parent of five smarthost settings listed in the eleventh argument. Each of them names
        ' this id in its twelfth argument. poSmarthostOutboundIP also names it there but is not in
        ' the list.
        AddSetting(lstSettings, New Setting("poSmarthostOutboundEnabled", "Postoffice", "dword", "postoffice", "Smarthost Outbound", "0", "checkbox", "", , , "poSmarthostOutboundAuthenticationStatus poSmarthostOutboundHost poSmarthostOutboundUsername poSmarthostOutboundPassword poSmarthostRouteBiasMode"))
        ' Child of poSmarthostOutboundEnabled, and also lists Host, Username and Password as its
        ' own children. Those three name only poSmarthostOutboundEnabled as their parent.
        AddSetting(lstSettings, New Setting("poSmarthostOutboundAuthenticationStatus", "Postoffice", "dword", "postoffice", "Smarthost Outbound Authentication", "", "checkbox", , , , "poSmarthostOutboundHost poSmarthostOutboundUsername poSmarthostOutboundPassword", "poSmarthostOutboundEnabled"))
        AddSetting(lstSettings, New Setting("poSmarthostOutboundHost", "Postoffice", "dword", "postoffice", "Smarthost Outbound Host", "", "text", , , , , "poSmarthostOutboundEnabled"))
        ' The username and password use storage kind "regsz" and their own group labels, while the
        ' host beside them uses "dword" and the group "Postoffice". The password uses the
        ' "password" control kind.
        AddSetting(lstSettings, New Setting("poSmarthostOutboundUsername", "Postoffice Outbound Username", "regsz", "postoffice", "Smarthost Outbound Username", "", "text", , , , , "poSmarthostOutboundEnabled"))
        AddSetting(lstSettings, New Setting("poSmarthostOutboundPassword", "Postoffice Outbound Password", "regsz", "postoffice", "Smarthost Outbound Password", "", "password", , , , , "poSmarthostOutboundEnabled"))
        AddSetting(lstSettings, New Setting("poSmarthostRouteBiasMode", "Postoffice", "dword", "postoffice", "RouteBiasMode", "0", "select", "routebiasmodes", , , , "poSmarthostOutboundEnabled"))
        ' Uses the "bindinglist" option list. The group label is "Outbound IP".
        AddSetting(lstSettings, New Setting("poSmarthostOutboundIP", "Outbound IP", "regsz", "postoffice", "Smarthost Outbound IP", "", "select", "bindinglist", , , , "poSmarthostOutboundEnabled"))


        ' The footer entries pass an empty storage kind. Their scope is "pofooterstatus" or
        ' "footer" instead of "postoffice". This entry lists poFooterText and poFooterHTML as
        ' children, and both name it as their parent.
        AddSetting(lstSettings, New Setting("poFooterStatus", "Postoffice", "", "pofooterstatus", "Footer Status", "", "checkbox", "", , , "poFooterText poFooterHTML"))
        AddSetting(lstSettings, New Setting("poFooterText", "Postoffice", "", "footer", "Footer Text", "", "textarea", "", , , , "poFooterStatus"))
        AddSetting(lstSettings, New Setting("poFooterHTML", "Postoffice", "", "footer", "Footer HTML", "", "html", "", , , , "poFooterStatus"))

        ' The ids contain "Inbox", but the stored names repeat those of the three Postmaster-Inbox
        ' entries above. So two ids share each stored name.
        AddSetting(lstSettings, New Setting("poAgent-Purge-Inbox-Enabled", "Postoffice", "dword", "postoffice", "Agent-Purge-Postmaster-Inbox-Enabled", "0", "checkbox"))
        AddSetting(lstSettings, New Setting("poAgent-Purge-Inbox-Value", "Postoffice", "dword", "postoffice", "Agent-Purge-Postmaster-Inbox-Value", "0", "days"))
        AddSetting(lstSettings, New Setting("poAgent-Purge-Inbox-DeleteUnread", "Postoffice", "dword", "postoffice", "Agent-Purge-Postmaster-Inbox-DeleteUnread", "0", "checkbox"))

        ' The Deleted, Sent and Junk triples follow the same three-part pattern. In these, the
        ' stored name matches the id with "po" removed.
        AddSetting(lstSettings, New Setting("poAgent-Purge-Deleted-Enabled", "Postoffice", "dword", "postoffice", "Agent-Purge-Deleted-Enabled", "0", "checkbox"))
        AddSetting(lstSettings, New Setting("poAgent-Purge-Deleted-Value", "Postoffice", "dword", "postoffice", "Agent-Purge-Deleted-Value", "0", "days"))
        AddSetting(lstSettings, New Setting("poAgent-Purge-Deleted-DeleteUnread", "Postoffice", "dword", "postoffice", "Agent-Purge-Deleted-DeleteUnread", "0", "checkbox"))

        AddSetting(lstSettings, New Setting("poAgent-Purge-Sent-Enabled", "Postoffice", "dword", "postoffice", "Agent-Purge-Sent-Enabled", "0", "checkbox"))
        AddSetting(lstSettings, New Setting("poAgent-Purge-Sent-Value", "Postoffice", "dword", "postoffice", "Agent-Purge-Sent-Value", "0", "days"))
        AddSetting(lstSettings, New Setting("poAgent-Purge-Sent-DeleteUnread", "Postoffice", "dword", "postoffice", "Agent-Purge-Sent-DeleteUnread", "0", "checkbox"))

        AddSetting(lstSettings, New Setting("poAgent-Purge-Junk-Enabled", "Postoffice", "dword", "postoffice", "Agent-Purge-Junk-Enabled", "0", "checkbox"))
        AddSetting(lstSettings, New Setting("poAgent-Purge-Junk-Value", "Postoffice", "dword", "postoffice", "Agent-Purge-Junk-Value", "0", "days"))
        AddSetting(lstSettings, New Setting("poAgent-Purge-Junk-DeleteUnread", "Postoffice", "dword", "postoffice", "Agent-Purge-Junk-DeleteUnread", "0", "checkbox"))

        ' Parent of the usage-restriction value listed in its eleventh argument. Its own twelfth
        ' argument is empty.
        AddSetting(lstSettings, New Setting("poSMTP-Inbound-Message-UsageRestrictionEnabled", "Postoffice", "dword", "postoffice", "SMTP-Inbound-Message-UsageRestrictionEnabled", "0", "checkbox", "", , , "poSMTP-Inbound-Message-UsageRestriction", ""))
        ' Defaults to "300" and uses the "recipientsperhour" control kind. It is shown only as a
        ' child of the enabled flag.
        AddSetting(lstSettings, New Setting("poSMTP-Inbound-Message-UsageRestriction", "Postoffice", "dword", "postoffice", "SMTP-Inbound-Message-UsageRestriction", "300", "recipientsperhour", "", , , , "poSMTP-Inbound-Message-UsageRestrictionEnabled"))
        AddSetting(lstSettings, New Setting("poLocalDeliveryRequiresAuthentication", "Postoffice", "dword", "postoffice", "LocalDeliveryRequiresAuthentication", "", "checkbox", "", , , , ""))

        ' The eleventh argument lists three children, with the Threshold id written twice.
        ' LimitMB, Threshold and Mailbox each name this id as their parent.
        AddSetting(lstSettings, New Setting("poPostoffice-Quota-Limit-Enabled", "Postoffice", "dword", "postoffice", "Postoffice-Quota-Limit-Enabled", "", "checkbox", "", , , "poPostoffice-Quota-LimitMB poPostoffice-Quota-Notification-Threshold poPostoffice-Quota-Notification-Threshold poPostoffice-Quota-Notification-Mailbox", ""))
        ' Defaults are 90 with control kind "megabytes" for the limit, and 100 with control kind
        ' "percent" for the threshold. The notification mailbox chooses from the "mailboxes"
        ' option list.
        AddSetting(lstSettings, New Setting("poPostoffice-Quota-LimitMB", "Postoffice", "dword", "postoffice", "Postoffice-Quota-LimitMB", "90", "megabytes", , , , , "poPostoffice-Quota-Limit-Enabled"))
        AddSetting(lstSettings, New Setting("poPostoffice-Quota-Notification-Threshold", "Postoffice", "dword", "postoffice", "Postoffice-Quota-Notification-Threshold", "100", "percent", , , , , "poPostoffice-Quota-Limit-Enabled"))
        AddSetting(lstSettings, New Setting("poPostoffice-Quota-Notification-Mailbox", "Postoffice", "dword", "postoffice", "Postoffice-Quota-Notification-Mailbox", "", "select", "mailboxes", , , , "poPostoffice-Quota-Limit-Enabled"))

        ' Both geo-login entries name the same two comma-separated ids in their twelfth argument.
        ' Neither id is added by this method.
        AddSetting(lstSettings, New Setting("poGeo-Login-RestrictionType", "Postoffice", "dword", "postoffice", "Geo-Login-RestrictionType", "", "select", "countryauthpolicymode", , , , "sysValidateCountry,sysGeo-Login-Mode"))
        ' The ninth argument refers to poGeo-Login-RestrictionType, the select added just before
        ' it. The control kind is "checklist" over the "countries" list, and the storage kind is
        ' empty.
        AddSetting(lstSettings, New Setting("poGeo-Login-Restriction", "Postoffice", "", "postoffice", "Geo-Login-Restriction", "", "checklist", "countries", "poGeo-Login-RestrictionType", , , "sysValidateCountry,sysGeo-Login-Mode"))

        ' Links to "TwoFactorStatus", an id with no prefix that no call in this method adds.
        AddSetting(lstSettings, New Setting("poTwoFactorStatus", "Postoffice", "dword", "postoffice", "Two Factor Status", "0", "checkbox", "", , , , "TwoFactorStatus"))

        ' The migration entries use the group "Migration". Their URLs and server are "regsz" text,
        ' while the port and SSL flag are "dword".
        AddSetting(lstSettings, New Setting("poMigrationCalDAVURL", "Migration", "regsz", "postoffice", "Migration-CalDAVURL", "", "text"))
        AddSetting(lstSettings, New Setting("poMigrationCardDAVURL", "Migration", "regsz", "postoffice", "Migration-CardDAVURL", "", "text"))
        AddSetting(lstSettings, New Setting("poMigrationIMAPServer", "Migration", "regsz", "postoffice", "Migration-IMAPServer", "", "text"))
        ' Defaults to "143", and the eighth argument is "portsetting".
        AddSetting(lstSettings, New Setting("poMigrationIMAPPort", "Migration", "dword", "postoffice", "Migration-IMAPPort", "143", "text", "portsetting"))
        AddSetting(lstSettings, New Setting("poMigrationIMAPSSL", "Migration", "dword", "postoffice", "Migration-IMAPSSL", "0", "checkbox", ""))

        ' Stored as "regsz" even though it is a checkbox defaulting to "0". It lists the app id
        ' and secret as children and names sysFacebookStatus as its parent.
        AddSetting(lstSettings, New Setting("poFacebookStatus", "Login", "regsz", "postoffice", "FacebookStatus", "0", "checkbox", "", , , "poFacebookAppID poFacebookAppSecret", "sysFacebookStatus"))
        ' Names both poFacebookStatus and sysFacebookStatus, comma-separated, as parents.
        AddSetting(lstSettings, New Setting("poFacebookAppID", "Login", "regsz", "postoffice", "FacebookAppID", "", "text", , , , , "poFacebookStatus,sysFacebookStatus"))
        ' The app secret uses the "password" control kind, like the smarthost password, and has
        ' the same two parents as the app id.
        AddSetting(lstSettings, New Setting("poFacebookAppSecret", "Login", "regsz", "postoffice", "FacebookAppSecret", "", "password", "", , , , "poFacebookStatus,sysFacebookStatus"))

    End Sub

#End Region

End Class
End Namespace
