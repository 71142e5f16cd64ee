' Builds and caches two token-to-text tables for the administration screens: help sentences
' describing individual settings, and labels or explanatory paragraphs for controls whose names
' match the tokens. It also decides whether a setting is available from the product version and
' edition. Each table is a shared list that starts as Nothing and is filled on the first request
' while its own mutex is held, so that concurrent first callers cannot both build it. Later calls
' return that same list. AddTranslation is the helper that appends one token/text pair for both
' tables, keeping the order of the calls.
Imports System.Xml
Imports System.Net

Namespace Administration
    Partial Public Class Settings

        ''' <summary>
        ''' Shared by every user of the class and Nothing until something assigns it, so any code
        ''' reading it must handle the Nothing case first.
        ''' </summary>
        Public Shared xmlSettings As XmlDocument = Nothing

        ''' <summary>
        ''' An unnamed Mutex is local to this process and only serializes threads within it. It
        ''' guards the check-and-fill of lstTranslations in GetTranslations. A Mutex is owned by the
        ''' thread that acquired it, so ReleaseMutex must run on that same thread. That holds here
        ''' because both calls sit in one synchronous method.
        ''' </summary>
        Private Shared mtxTranslationLoad As New System.Threading.Mutex
        ''' <summary>
        ''' Separate from the translation mutex, so a thread building the help table never waits on
        ''' one building the translation table, and the reverse.
        ''' </summary>
        Private Shared mtxHelpLoad As New System.Threading.Mutex
        Private Shared mtxSettingLoad As New System.Threading.Mutex
        ''' <summary>
        ''' Nothing is the marker for "not built yet". GetTranslations tests exactly this before
        ''' filling, so the list is built once and then reused.
        ''' </summary>
        Private Shared lstTranslations As List(Of KeyValuePair(Of String, String)) = Nothing
        ''' <summary>
        ''' Keyed by string like the other two tables, but the values are Setting objects rather
        ''' than display text. It stays Nothing until populated.
        ''' </summary>
        Private Shared lstSettings As List(Of KeyValuePair(Of String, Setting)) = Nothing
        ''' <summary>
        ''' Nothing means the help table has not been built. GetHelp tests this under mtxHelpLoad to
        ''' decide whether to fill it.
        ''' </summary>
        Private Shared lstHelp As List(Of KeyValuePair(Of String, String)) = Nothing

        Private Shared sPathLock As String = "locked"

        ''' <summary>
        ''' Appends to the end of the list, so entries keep the order of the calls. Nothing is
        ''' checked for duplicates: adding the same token twice leaves two entries, and which one a
        ''' caller finds depends on how it searches. Passing Nothing for lst fails with a
        ''' NullReferenceException. Because List is a reference type, the Add would reach the
        ''' caller's list even ByVal. ByRef additionally lets the argument variable itself be
        ''' replaced, which this body does not do.
        ''' </summary>
        Public Shared Sub AddTranslation(ByRef lst As List(Of KeyValuePair(Of String, String)), ByVal sToken As String, ByVal sText As String)
            lst.Add(New KeyValuePair(Of String, String)(sToken, sText))
        End Sub

        ''' <summary>
        ''' Takes the help mutex, builds the list only if it is still Nothing, releases the mutex,
        ''' and returns the shared instance. Every caller therefore gets the same list object, and
        ''' any change a caller makes to it is seen by all later callers.
        ''' </summary>
        Public Shared Function GetHelp() As List(Of KeyValuePair(Of String, String))
            ' The wait happens on every call, not just the first. This makes the Nothing test and
            ' the fill one atomic step. A second thread arriving mid-fill blocks here and then
            ' finds a complete list, instead of seeing a partly filled one or starting a second
            ' build.
            mtxHelpLoad.WaitOne()

            If lstHelp Is Nothing Then
                ' The empty list is assigned before it is filled. This is harmless only because
                ' other callers of this method are held at WaitOne until the fill finishes.
                lstHelp = New List(Of KeyValuePair(Of String, String))

                'Note that the tokens must match the relevant setting.

                'System

                AddTranslation(lstHelp, "sysCreateEmailsforAllDomains", "Publishes a mailbox address for each domain associated with the postoffice")
                ' Tokens in this table carry the same names as settings, so a screen can pair a
                ' setting with its help sentence by token alone.
                AddTranslation(lstHelp, "sysProvisioningStatus", "Enables Provisioning - which allows additional actions to be performed when new organizations/domains/mailboxes are created")
                ' sysIPv6Status also appears in the translation table. The two lists are
                ' independent, so one token can carry both a help sentence and a control label.
                AddTranslation(lstHelp, "sysIPv6Status", "Enables IPv6 options for this server")
                AddTranslation(lstHelp, "sysSkinCatalogueEnabled", "Determines whether the Management Console shows an online skin catalogue")
                AddTranslation(lstHelp, "sysSpamStatsEnabled", "Determines whether Spam Stats are shown in the CylaTia Tray Utility")
                AddTranslation(lstHelp, "sysSystemMessagesEnabled", "Determines whether the System Messages list is shown in the Management Console")
                ' The text is free-form, and only the token identifies the entry, so two tokens
                ' may carry identical wording.
                AddTranslation(lstHelp, "sysWebServices", "Determines whether the System Messages list is shown in the Management Console")

                AddTranslation(lstHelp, "sysIOSAutoDetectEnabled", "Determines whether webmail detects IOS devices and presents advanced connectivity options")
                AddTranslation(lstHelp, "sysIOSAutoConfigEnabled", "System will attempt to automatically detect domain/DNS settings for users connecting via iOS devices")

                ' Help text may be a full sentence with trailing punctuation; nothing here trims
                ' or normalizes it.
                AddTranslation(lstHelp, "sysDefaultPostofficeEnabled", "If you enable the default postoffice, any username supplied without an @ symbol will be assumed to belong to the default postoffice.")

                ' Postoffice Settings
                AddTranslation(lstHelp, "webmailImportStatus", "This enables users to configure the import of their mailbox from another server.")

                ' Mailbox Settings
                AddTranslation(lstHelp, "mailboxStatus", "Determines whether a mailbox can receive e-mail (and can be accessed).")
                ' mailboxPublish is also given a short label in the translation table; this entry
                ' is the longer description.
                AddTranslation(lstHelp, "mailboxPublish", "Determines whether a mailbox is advertised in the directory.")
                AddTranslation(lstHelp, "mailboxRedirectionAddress", "Provides a list of e-mail addresses that a mailbox is redirecting to.")
                AddTranslation(lstHelp, "mailboxRedirectionStatus", "Enables or disables mailbox redirection.")
                ' The -1 sentinel lives only in the help text; this table does not enforce the
                ' quota range.
                AddTranslation(lstHelp, "mailboxLimit", "Specifies the quota for the mailbox in kilobytes (or -1 is unlimited).")
                AddTranslation(lstHelp, "mailboxLoginStatus", "Determines whether a mailbox can be accessed via login.")
                AddTranslation(lstHelp, "mailboxLastLogin", "Unix epoch time of last successful login.")
                AddTranslation(lstHelp, "mailboxPriority", "Determines whether a mailbox receives message delivery priority over other mailboxes.")
                AddTranslation(lstHelp, "mailboxWebMailWatermarkURL", "Provides a relative path to background skins for webmail. Example: Watermarks/Sky.jpg.")
                AddTranslation(lstHelp, "mailboxTimeZone", "Provides a string representing the mailbox time zone. Example: Mountain Standard Time")

                ' poLocationReportingMode also has the label "Login Location Reporting" in the
                ' translation table.
                AddTranslation(lstHelp, "poLocationReportingMode", "If enabled, configures whether we record details of mailbox access at a postoffice or mailbox level")

                ' SMTP Settings
                AddTranslation(lstHelp, "smtpInboundMessageRestriction", "Global limit for maximum number of SMTP recipients per hour.")

                ' IP Settings
                AddTranslation(lstHelp, "smtpIPAccess", "Access control list for SMTP. Determines which IP addresses are permitted access.")
                ' Help entries are grouped by comments only. The list itself is flat and holds no
                ' section structure.
                AddTranslation(lstHelp, "popIPAccess", "Access control list for POP. Determines which IP addresses are permitted access.")

                ' IMAP Settings
                AddTranslation(lstHelp, "imapListenPort", "The port the IMAP service will listen on.")
                ' Port tokens come in groups (port, SSL flag, alternate enable, alternate port,
                ' alternate SSL). A new port option needs each of its tokens added to match the
                ' setting names.
                AddTranslation(lstHelp, "imapListenPortSSLEnabled", "Whether the IMAP listening port is using SSL.")
                AddTranslation(lstHelp, "imapAlternatePortEnabled", "Whether the IMAP service is listening on another port.")
                AddTranslation(lstHelp, "imapAlternatePort", "The alternate port the IMAP service will listen on.")
                AddTranslation(lstHelp, "imapAlternatePortSSLEnabled", "Whether the alternate IMAP listening port is using SSL.")

            End If

            ' Released only after the fill completes, so any thread that passes WaitOne after this
            ' point sees the whole table.
            mtxHelpLoad.ReleaseMutex()
            ' Returns the field itself rather than a copy.
            Return lstHelp
        End Function

        ' Returns translations used for non-standard text
        ' The checkboxes/textboxes etc should have a "name" which must match the first token here
        Public Shared Function GetTranslations() As List(Of KeyValuePair(Of String, String))
            ' Same lock, test, fill, release pattern as GetHelp, but on its own mutex and list, so
            ' the two tables load independently.
            mtxTranslationLoad.WaitOne()

            ' Building happens once. Later calls still take and release the mutex but skip
            ' straight to the return.
            If lstTranslations Is Nothing Then
                lstTranslations = New List(Of KeyValuePair(Of String, String))

                ' GeoIP Translations
                AddTranslation(lstTranslations, "sysGeo-Login-Mode", "Restriction scope")

                ' SMTP Translations
                AddTranslation(lstTranslations, "smtpTLSStatus", "Enable Inbound TLS")
                ' Each entry is a label for one control. The order here is the order callers will
                ' see when they enumerate the list.
                AddTranslation(lstTranslations, "smtpAuditOutbound", "SMTP Dispatched messages are reported in user activity log")
                AddTranslation(lstTranslations, "smtpNTLMAuthStatus", "Allow clients to login using NTLMv1 authentication")
                AddTranslation(lstTranslations, "smtpCRAMMD5AuthStatus", "Allow clients to login using CRAM-MD5 authentication")
                AddTranslation(lstTranslations, "smtpPLAINAuthStatus", "Allow clients to login using PLAIN authentication")
                AddTranslation(lstTranslations, "smtpSMTPInboundMessageSize", "Maximum advertised message size")
                AddTranslation(lstTranslations, "smtpSPFAction", "Reject emails from connections which fail SPF")
                AddTranslation(lstTranslations, "smtpConcurrentOutboundLimit", "Maximum connections to the same outbound host")
                AddTranslation(lstTranslations, "smtpListenPortRelayMode", "Require authentication before relay")
                ' Two different tokens share one label, because each port has its own control with
                ' the same meaning.
                AddTranslation(lstTranslations, "smtpAlternatePortRelayMode", "Require authentication before relay")
                AddTranslation(lstTranslations, "smtpSmartHostProcessingMode", "Domain smart hosting takes priority")
                ' A label may simply repeat the command name when no fuller wording is given.
                AddTranslation(lstTranslations, "smtpCommandXCLIENT", "XCLIENT")
                AddTranslation(lstTranslations, "sysChatStatus", "Chat Status")
                AddTranslation(lstTranslations, "sysPasswordChangePolicy", "Password Change Policy")

                AddTranslation(lstTranslations, "popScrambleWelcomeEnabled", "Use an alternate welcome message")
                ' The POP and SMTP variants are separate tokens with the same text, one per
                ' protocol's control.
                AddTranslation(lstTranslations, "smtpScrambleWelcomeEnabled", "Use an alternate welcome message")

                AddTranslation(lstTranslations, "smtpResolveSenderDomain", "Sender email domain must be local or resolvable through DNS")
                AddTranslation(lstTranslations, "smtpSenderMustBeValid", "Authenticated senders must use address from their postoffice")

                AddTranslation(lstTranslations, "smtpBypassGreylistingOnSPF", "Bypass greylisting if sender host has valid SPF")
                ' Consecutive related options are kept adjacent so the enumeration order groups
                ' them.
                AddTranslation(lstTranslations, "smtpBypassGreylistingOnIPv6", "Bypass greylisting if sender was from IPv6 address")

                ' IMAP Translations

                AddTranslation(lstTranslations, "imapAllowPlainAuthentication", "Allow clients to login using PLAIN authentication")
                AddTranslation(lstTranslations, "imapLoginDisabled", "Force clients to login securely (over SSL)")
                ' IMAP tokens are prefixed with imap, like the smtp, po, sys and webmail prefixes
                ' elsewhere. The prefix is part of the token and must match the control name.
                AddTranslation(lstTranslations, "imapStartTLS", "Enable SSL/TLS support")


                ' System Translations
                AddTranslation(lstTranslations, "sysGeoIPEnabled", "Enable location services for filtering and authentication")
                ' This token also appears in the help table, with a different, descriptive text.
                AddTranslation(lstTranslations, "sysIPv6Status", "IP Version 6 Enabled")
                AddTranslation(lstTranslations, "sysWebServices", "Enable Web Services")

                ' System password policy/ lockout
                AddTranslation(lstTranslations, "sysAuthPolicyStatus", "Enforce password policy")
                AddTranslation(lstTranslations, "sysAuthLockoutMode", "Lock out user after consecutive failed login attempts")
                AddTranslation(lstTranslations, "sysAuthLockoutValue", "Number of failed login attempts")
                ' The lockout entries form a group: mode, attempt count and lock time are three
                ' separate controls, each with its own label.
                AddTranslation(lstTranslations, "sysAuthLockoutTime", "Time a mailbox will be locked")

                AddTranslation(lstTranslations, "sysValidateCountry", "Enable country authentication restrictions")
                AddTranslation(lstTranslations, "sysGeo-Login-RestrictionType", "Country Restriction Type")
                ' The system-wide geo restriction tokens have postoffice counterparts further down
                ' with the po prefix and identical labels.
                AddTranslation(lstTranslations, "sysGeo-Login-Restriction", "Countries")

                ' Postoffice Translations
                AddTranslation(lstTranslations, "poWindowsAuthenticationEnabled", "Use Integrated Windows Authentication")
                AddTranslation(lstTranslations, "poUPNEnabled", "Authenticate against Active Directory")
                AddTranslation(lstTranslations, "poWindowsAccountAutoCreation", "Automatically create mailbox if it does not exist")
                AddTranslation(lstTranslations, "poForceValidWindowsCredentials", "Users must authenticate against Windows and not fall back to CylaTia configured password")
                AddTranslation(lstTranslations, "poPostoffice-PostofficeRulesStatus", "Enable filters for this postoffice")
                AddTranslation(lstTranslations, "poSMTP-Inbound-Message-UsageRestrictionEnabled", "Restrict Message Send Rate for Mailboxes")
                ' A postoffice setting can come as an Enabled flag plus a value token. Both need
                ' entries for both controls to be labelled.
                AddTranslation(lstTranslations, "poSMTP-Inbound-Message-UsageRestriction", "Mailbox Message Send Rate Restriction")

                AddTranslation(lstTranslations, "poLocalDeliveryRequiresAuthentication", "Local Delivery Requires Authentication")

                AddTranslation(lstTranslations, "poSmarthostRouteBiasMode", "Smarthost Routing")
                ' Mirrors sysGeo-Login-RestrictionType at postoffice level. Different token, same
                ' text.
                AddTranslation(lstTranslations, "poGeo-Login-RestrictionType", "Country Restriction Type")
                AddTranslation(lstTranslations, "poGeo-Login-Restriction", "Countries")

                AddTranslation(lstTranslations, "poAgent-Purge-Postmaster-Inbox-Enabled", "Enable Postmaster Inbox Purge")
                AddTranslation(lstTranslations, "poAgent-Purge-Postmaster-Inbox-Value", "Postmaster Inbox Purge Older Than")
                ' Each purge target uses three tokens (Enabled, Value, DeleteUnread). The pattern
                ' repeats for every folder below, so a new folder needs all three added.
                AddTranslation(lstTranslations, "poAgent-Purge-Postmaster-Inbox-DeleteUnread", "Postmaster Inbox (Purge Unread)")

                AddTranslation(lstTranslations, "poAgent-Purge-Inbox-Enabled", "Enable Mailbox Inbox Purge")
                ' The label is whatever text is given here; nothing ties the wording to the folder
                ' name in the token.
                AddTranslation(lstTranslations, "poAgent-Purge-Inbox-Value", "Postmaster Mailbox Purge Older Than")
                AddTranslation(lstTranslations, "poAgent-Purge-Inbox-DeleteUnread", "Mailbox Inbox (Purge Unread)")

                AddTranslation(lstTranslations, "poAgent-Purge-Deleted-Enabled", "Enable Deleted Purge")
                AddTranslation(lstTranslations, "poAgent-Purge-Deleted-Value", "Deleted Purge Older Than")
                AddTranslation(lstTranslations, "poAgent-Purge-Deleted-DeleteUnread", "Deleted (Purge Unread)")

                AddTranslation(lstTranslations, "poAgent-Purge-Sent-Enabled", "Enable Sent Purge")
                AddTranslation(lstTranslations, "poAgent-Purge-Sent-Value", "Sent Purge Older Than")
                AddTranslation(lstTranslations, "poAgent-Purge-Sent-DeleteUnread", "Sent (Purge Unread)")

                AddTranslation(lstTranslations, "poAgent-Purge-Junk-Enabled", "Enable Junk Purge")
                AddTranslation(lstTranslations, "poAgent-Purge-Junk-Value", "Junk Purge Older Than")
                AddTranslation(lstTranslations, "poAgent-Purge-Junk-DeleteUnread", "Junk (Purge Unread)")

                AddTranslation(lstTranslations, "poChatStatus", "Chat Status")
                ' These postoffice tokens have system and mailbox equivalents with the same
                ' labels, one per scope.
                AddTranslation(lstTranslations, "poPasswordChangePolicy", "Password Change Policy")

                'Webadmin 
                AddTranslation(lstTranslations, "poWebAdmin-Enabled", "Web Administration")
                AddTranslation(lstTranslations, "poWebAdmin-CanEditMailboxes", "Can Edit Mailboxes")
                AddTranslation(lstTranslations, "poWebAdmin-CanEditLists", "Can Edit Lists")
                AddTranslation(lstTranslations, "poWebAdmin-MaxLists", "Maximum Number of Lists")
                AddTranslation(lstTranslations, "poWebAdmin-MaxListMembers", "Maximum Number of List Members")
                AddTranslation(lstTranslations, "poWebAdmin-CanEditDomains", "Can Edit Domains")
                AddTranslation(lstTranslations, "poWebAdmin-CanEditDirectoryEntries", "Can Edit Directory Entries")
                AddTranslation(lstTranslations, "poWebAdmin-Branding", "Can Brand WebMail")
                AddTranslation(lstTranslations, "poWebAdmin-MaxMailboxes", "Maximum Number of Mailboxes")
                AddTranslation(lstTranslations, "poWebAdmin-DefaultMailboxSize", "Default Mailbox Quota (in kB)")
                ' Web administration limits are separate tokens per capability, each needing its
                ' own entry to get a label.
                AddTranslation(lstTranslations, "poWebAdmin-CanEditMailboxSize", "Can Change Mailbox Quotas")

                'Webmail
                AddTranslation(lstTranslations, "poWebMail-Shares", "Enable Sharing")
                AddTranslation(lstTranslations, "poWebMail-Public-Folders-Modification-Permitted", "Allow Modification of Public Folders")
                AddTranslation(lstTranslations, "poWebMail-FileStoreEnabled", "Enable MyFile File Storage")
                AddTranslation(lstTranslations, "poWebMail-SpellcheckEmailsBeforeSending", "Spell Check Emails Before Sending")
                AddTranslation(lstTranslations, "webmailMessageReportAsSpam", "Enable Report as Spam menu option")
                ' webmailMessageSpamAction and poWebMail-MessageSpamAction share this label at
                ' system and postoffice scope.
                AddTranslation(lstTranslations, "webmailMessageSpamAction", "Report as Spam Action")


                AddTranslation(lstTranslations, "poRDNS", "Enable Reverse DNS Blacklisting")
                AddTranslation(lstTranslations, "poAntivirus", "Enable Antivirus Checking")
                AddTranslation(lstTranslations, "poDelivery-DeliverToStatus", "Enable Deliver to Junk")
                AddTranslation(lstTranslations, "poSMTP-GreyListing", "Enable SMTP GreyListing")

                AddTranslation(lstTranslations, "poMailbox-JunkReport-Status", "Enable Mailbox Junk Mail Report")
                AddTranslation(lstTranslations, "poWebMail-MessageSpamAction", "Report as Spam Action")
                AddTranslation(lstTranslations, "poWebMail-SessionTimeOutStatus", "Session Timeout Status")
                AddTranslation(lstTranslations, "poMappedDomainEnabled", "Mapped Domain Enabled")
                AddTranslation(lstTranslations, "poMappedDomain", "Mapped Domain")
                AddTranslation(lstTranslations, "poDeliveryEventAlways", "Execute Delivery Event for System/Bulk Messages")
                AddTranslation(lstTranslations, "poForceRemailing", "Redirection Handling")
                AddTranslation(lstTranslations, "poNoNDRGeneration", "Non Delivery Receipt (NDR) generation")
                AddTranslation(lstTranslations, "poTwoFactorStatus", "Enable Two-Factor Authentication")
                ' A sys-prefixed token placed among postoffice entries. Position in the list does
                ' not affect lookup by token, only enumeration order.
                AddTranslation(lstTranslations, "sysAccountBindingMode", "Enable Postoffice Bindings")

                AddTranslation(lstTranslations, "poPostoffice-Quota-Limit-Enabled", "Postoffice Quota Limit Enabled")
                AddTranslation(lstTranslations, "poPostoffice-Quota-LimitMB", "Postoffice Quota Limit MB")
                AddTranslation(lstTranslations, "poPostoffice-Quota-Notification-Threshold", "Postoffice Quota Notification Threshold")
                ' The quota entries form a group of four controls: enable flag, limit, threshold
                ' and notification mailbox.
                AddTranslation(lstTranslations, "poPostoffice-Quota-Notification-Mailbox", "Postoffice Quota Notification Mailbox")

                AddTranslation(lstTranslations, "poLocationReportingMode", "Login Location Reporting")

                ' Mailbox translations
                AddTranslation(lstTranslations, "poMailbox-Quota-Status", "Mailbox Quota Status")
                ' Mailbox quota tokens use the po prefix, so they name postoffice-level defaults
                ' rather than sys ones.
                AddTranslation(lstTranslations, "poMailbox-Quota", "Mailbox Quota")

                ' Two factor authentication provider types
                AddTranslation(lstTranslations, "TwoFactorAddressTypesConfigured", "Two Factor Providers")

                ' Webmail Translations
                AddTranslation(lstTranslations, "webmailPollFrequency", "Poll Interval")
                AddTranslation(lstTranslations, "webmailListHeaderCommandsEnabled", "Enable List unsubscribe command")
                AddTranslation(lstTranslations, "webmailDefaultBase", "Default Base")
                AddTranslation(lstTranslations, "webmailImportStatus", "Users can Import Mailboxes")
                AddTranslation(lstTranslations, "webmailSMS", "Allow SMS via EAS devices")
                AddTranslation(lstTranslations, "sysSignUpStatus", "Allow Anonymous Account Creation via WebMail /SignUp")
                AddTranslation(lstTranslations, "webmailSessionTimeOutStatus", "Session Timeout Status")
                ' mailboxPublish also has a help entry. Here it gets a short label instead.
                AddTranslation(lstTranslations, "mailboxPublish", "Publish to directory")

                AddTranslation(lstTranslations, "webadminDefaultBase", "Default Base")
                AddTranslation(lstTranslations, "webmailSmallButtons", "Use Small Menu Buttons")
                AddTranslation(lstTranslations, "poWebMail-SmallButtons", "Use Small Menu Buttons")
                AddTranslation(lstTranslations, "webadminSmallButtons", "Use Small Menu Buttons")
                ' Four tokens for webmail and webadmin at system and postoffice scope all share
                ' one label.
                AddTranslation(lstTranslations, "poWebAdmin-SmallButtons", "Use Small Menu Buttons")

                ' Service/Help statements
                AddTranslation(lstTranslations, "labelWebServices", "Web Services allows external programs to connect and manage CylaTia's configuration. You should only enable web services if custom or third party software require it for administration.")
                AddTranslation(lstTranslations, "labelWebServicesEx", "If you enable web services, anyone who authenticates with System Admin (SYSADMIN) privilege can remotely manage CylaTia's configuration.")
                AddTranslation(lstTranslations, "labelPostofficeMigrationDefaults", "The settings below are used to specify the default values webmail users see under the webmail import/migration menu.")
                AddTranslation(lstTranslations, "labelAbuseDetection", "Temporarily block IP addresses if they attempt to abuse the server (eg: password dictionary attacks). Whitelisted SMTP IP addresses are excluded.")
                AddTranslation(lstTranslations, "labeliOSPublishing", "Enabling iOS publishing will create links on the webmail and webadmin login pages for iOS devices to automatically configure mail accounts.")
                AddTranslation(lstTranslations, "labeliOSDetection", "Enabling automatic detection of Autodiscovery settings will result in an attempt to guess the settings when an iOS device uses the automatic account configuration feature if the domain has not had Autodiscover customisation configured.")

                AddTranslation(lstTranslations, "labelPasswordPolicys", "Password policies allow you to enforce minimum constains on the complexity of user passwords.")
                AddTranslation(lstTranslations, "labelAuditing", "Event auditing allows web mail users to view recent major activity related to their account.")
                AddTranslation(lstTranslations, "labelGeoAuthPolicy", "Location authentication policy allows you to restrict access via country/IP location.")

                AddTranslation(lstTranslations, "labelSSL", "CylaTia services can be configured to provide secure communications via SSL. SSL requires that you have registered previously registered SSL certificates on the server that is running CylaTia.")
                AddTranslation(lstTranslations, "labelSSLEx", "Note: For more information on registering SSL certificates on your server, please refer to the CylaTia user manual.")
                AddTranslation(lstTranslations, "labelSSLEx2", "The certificate selected below will be used as the default SSL certificate for any CylaTia services.")

                AddTranslation(lstTranslations, "labelFooters", "Message footers can be appended to the bottom of all messages. You can configure whether this is done globally or per postoffice/domain.")

                ' Visual Basic string literals have no escape sequences, so the
                ' backslash-r-backslash-n sequences here are stored as ordinary characters.
                ' Whether they show as line breaks depends on how the text is rendered.
                AddTranslation(lstTranslations, "labelPaths", "CylaTia has been configured to use the following paths.\r\n\r\nYou should only change these paths if you are migrating your storage locations (and should refer to the manual or knowledge base before doing so).")
                AddTranslation(lstTranslations, "labelDefaultPostoffice", "The default account allows users to login using only their mailbox name")
                AddTranslation(lstTranslations, "labelSMTPRelay", "SMTP Relay options determine how users need to authenticate in order to send email to non-local addresses. These settings do not affect any emails addressed to a local user. Users only need to match one of the settings below in order to be able to relay email through the mail server.")
                AddTranslation(lstTranslations, "labelGreylisting", "Greylisting IP addresses allows spam to be reduced by forcing the sender server to resend emails after an initial delay.")
                AddTranslation(lstTranslations, "labelRDNSBlacklisting", "Reverse DNS Blacklisting inspects the originating IP address against online blacklists")
                AddTranslation(lstTranslations, "labelURLBlacklisting", "URL Blacklisting scans the contents of messages and inspects any URLs within messages against known pam links")
                AddTranslation(lstTranslations, "labelSPF", "Sender Policy Framework detects email spoofing by validating the IP address against the domains authorized list of IP addresses")
                AddTranslation(lstTranslations, "labelProvisioning", "Provisioning allows additional actions to be performed when new organizations/domains/mailboxes are created")
                AddTranslation(lstTranslations, "labelDropFolder", "A drop folder can be configured to allow parsing and sending of formatted RFC822/MIME messages. This is typically used by developers so that programs can place messages in the folder for delivery.")
                AddTranslation(lstTranslations, "labelPostofficeServicesEnabled", "The following services are enabled for this postoffice:")
                AddTranslation(lstTranslations, "labelMultiFactor", "Multi Factor Authentication can be used to force users to supply an additional token when authenticating.")

                ' Tokens without a scope prefix, such as auth and list, sit in the same flat list,
                ' so each must still be unique to be found reliably.
                AddTranslation(lstTranslations, "authDomainAliasStatus", "Allow valid postoffice domain aliases in usernames")

                AddTranslation(lstTranslations, "listDeniedPostingNotificationStatus", "Generate posting failure notifications")
                AddTranslation(lstTranslations, "listAddListUnsubscribe", "Add List-Unsubscribe header")
                AddTranslation(lstTranslations, "listBadMailBulkMessages", "Send bulk email and spam messages to Bad Mail")

                AddTranslation(lstTranslations, "poMigrationCalDAVURL", "CalDAV URL")
                AddTranslation(lstTranslations, "poMigrationCardDAVURL", "CardDAV URL")

                AddTranslation(lstTranslations, "poMigrationIMAPServer", "IMAP Server")
                AddTranslation(lstTranslations, "poMigrationIMAPPort", "IMAP Port")
                ' The migration tokens supply labels for the default import settings described by
                ' labelPostofficeMigrationDefaults.
                AddTranslation(lstTranslations, "poMigrationIMAPSSL", "IMAP SSL")

                ' Facebook translations
                AddTranslation(lstTranslations, "labelFaceBookPostoffice", "To allow Facebook logins, you should configure an application under Facebook and specify the settings below:")
                AddTranslation(lstTranslations, "poFacebookStatus", "Facebook Status")
                AddTranslation(lstTranslations, "poFacebookAppID", "Facebook Application Id")
                ' The Facebook settings exist at both postoffice and system scope, with matching
                ' labels.
                AddTranslation(lstTranslations, "poFacebookAppSecret", "Facebook Application Secret")

                AddTranslation(lstTranslations, "sysFacebookStatus", "Facebook Status")
                AddTranslation(lstTranslations, "sysFacebookAppID", "Facebook Application Id")
                AddTranslation(lstTranslations, "sysFacebookAppSecret", "Facebook Application Secret")

                AddTranslation(lstTranslations, "sysLoginAuditing", "Record times for last login activity")
                AddTranslation(lstTranslations, "sysMailboxAuditing", "Audit changes to postoffice mailboxes")
                AddTranslation(lstTranslations, "mailboxChatStatus", "Chat Status")
                AddTranslation(lstTranslations, "mailboxPasswordChangePolicy", "Password Change Policy")
                ' Mailbox-scope entries reuse the Chat Status and Password Change Policy labels of
                ' the system and postoffice scopes.
                AddTranslation(lstTranslations, "mailboxMustChangePassword", "User must change password at next login")

                AddTranslation(lstTranslations, "sysChatSMTPHost", "SMTP host used for dispatching chat invitations")
                ' Host and port are separate controls and need separate tokens.
                AddTranslation(lstTranslations, "sysChatSMTPPort", "SMTP host port used for dispatching chat invitations")
                AddTranslation(lstTranslations, "sysChatCarbons", "Synchronize conversations at other locations (XEP-0280)")
                AddTranslation(lstTranslations, "sysChatTime", "Allow entities to query time information (XEP-0202)")
                AddTranslation(lstTranslations, "sysChatStreamManagement", "Enable enhanced stream management (XEP-0198)")
                AddTranslation(lstTranslations, "sysChatCSIStatus", "Allow Client State Indication (XEP-0352)")
                AddTranslation(lstTranslations, "sysChatMAMStatus", "Allow clients to access chat history/archive (XEP-0313)")
                AddTranslation(lstTranslations, "sysChatBlockingStatus", "Enable Blocking Feature (XEP-0191)")
                AddTranslation(lstTranslations, "sysChatPubSubStatus", "Enable PubSub Feature (XEP-0060)")
                AddTranslation(lstTranslations, "sysChatPEPStatus", "Enable PEP (XEP-0163)")
                AddTranslation(lstTranslations, "sysChatPEPNotifyPresence", "PEP Notify on Presence")
                AddTranslation(lstTranslations, "sysChatAdvertiseOMEMO", "Advertise OMEMO Support (XEP-0384)")
                ' Last entry of the table. New tokens appended here appear last when callers
                ' enumerate the list.
                AddTranslation(lstTranslations, "sysChatMaxRosterSize", "Maximum Roster Size")

            End If

            mtxTranslationLoad.ReleaseMutex()
            Return lstTranslations
        End Function

        ''' <summary>
        ''' Returns True only when both checks pass: the product version is at least 9, and the
        ''' edition is one of the four listed. The result depends on the installation, not on the
        ''' particular key passed in. For example, version 8 gives False whatever the edition, while
        ''' version 9 with Professional gives True.
        ''' </summary>
        Public Shared Function SettingIsAvailable(ByVal sKey As String) As Boolean
            ' Starts False, so every path that doesn't reach one of the Case branches below
            ' returns False.
            Dim bAvailable As Boolean = False

            ' The version test comes first. Below 9, the edition is never looked up and the result
            ' stays False.
            If modConfig.GetProductVersion("") >= 9 Then
                ' There is no Case Else. An edition value outside the four listed leaves
                ' bAvailable False even on version 9 or later.
                Select Case Licensing.GetEdition("")
                    Case Licensing.ProductEdition.Free
                        bAvailable = True
                    Case Licensing.ProductEdition.Standard
                        bAvailable = True
                    Case Licensing.ProductEdition.Professional
                        bAvailable = True
                    Case Licensing.ProductEdition.Enterprise
                        bAvailable = True
                End Select
            End If

            ' The single return point, so the default-False rule applies to every path.
            Return bAvailable
        End Function

    End Class

End Namespace
