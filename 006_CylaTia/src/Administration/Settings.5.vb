' Registers administration setting definitions into a shared list of key/Setting pairs, grouped by
' area: password policy, the XMPP chat server, the list server and per-mailbox values. Each
' definition is a Setting built from twelve positional arguments and passed to AddSetting. Judging
' by the values passed, these arguments are a unique key, a label, a storage type ("dword" or
' "regsz"), a storage root, the stored value name, a default, a control kind and an option source.
' Later arguments link entries: a comma-separated list of higher-level keys and one nearest parent
' key form a system → postoffice → mailbox chain, and some entries name related keys.
' AddDelegatedMailBoxSetting builds that three-tier chain from a single name, while the other
' methods write out each tier by hand.
Imports System.Management
Imports CylaTia.Administration.Providers
Imports System.IO
Imports CylaTia.Administration.Web.Providers
Imports CylaTia.Administration.Web.Servers
Imports System.DirectoryServices
Imports CylaTia.Administration.Web

Namespace Administration
Partial Public Class Settings

    ''' <summary>
    ''' Add delegated mailbox settings where the value is inherited from a system value, but delegation at system level is optional
    ''' If no system value provided, the define value for SettingName is used in it's place
    ''' </summary>
    ''' <param name="SettingName"></param>
    ''' <param name="Description"></param>
    ''' <param name="SystemRoot"></param>
    ''' <param name="sRootValueName"></param>
    ''' <remarks></remarks>
    Public Shared Sub AddDelegatedMailBoxSetting(ByVal SettingName As String, Optional ByVal Description As String = "", Optional ByVal SystemRoot As String = "root", Optional ByVal sRootValueName As String = Nothing)
        ' An empty or missing Description and sRootValueName both fall back to SettingName, so a
        ' call that gives only a name still yields labelled entries whose system value name equals
        ' that name.
        If String.IsNullOrEmpty(Description) Then Description = SettingName
        If String.IsNullOrEmpty(sRootValueName) Then sRootValueName = SettingName

        ' lstSettings is not a parameter of this method, so all three calls add to the list
        ' visible at class level. Keys are made by prefixing SettingName with sys, po and mailbox.
        ' For the call in AddPolicySettings this step registers sysPasswordChangePolicy under
        ' securityroot, reading value PasswordChangePolicy, with default "0" and the
        ' delegatedscope options.
        AddSetting(lstSettings, New Setting("sys" & SettingName, Description, "dword", SystemRoot, sRootValueName, "0", "select", "delegatedscope", "", "", "", ""))
        ' The postoffice tier has an empty default and names the sys key both as its upper-key
        ' list and as its parent. With PasswordChangePolicy, that key is sysPasswordChangePolicy.
        AddSetting(lstSettings, New Setting("po" & SettingName, Description, "dword", "postoffice", SettingName, "", "select", "delegatedmailboxscope", "sys" & SettingName, "", "", "sys" & SettingName))
        ' The mailbox tier defaults to "1". Its upper-key list runs system then postoffice, for
        ' example "sysPasswordChangePolicy,poPasswordChangePolicy", and its parent is the
        ' postoffice key. The hand-written mailbox entries in AddMailboxSettings use the same
        ' order.
        AddSetting(lstSettings, New Setting("mailbox" & SettingName, Description, "dword", "mailbox", SettingName, "1", "select", "mailboxscope", "sys" & SettingName & ",po" & SettingName, "", "", "po" & SettingName))
    End Sub

    ''' <summary>
    ''' The list argument is not read here. AddDelegatedMailBoxSetting adds the three
    ''' PasswordChangePolicy entries to the lstSettings it resolves at class level.
    ''' </summary>
    Public Shared Sub AddPolicySettings(ByRef lstSettings As List(Of KeyValuePair(Of String, Setting)))
        AddDelegatedMailBoxSetting("PasswordChangePolicy", "Password Change Policy", "securityroot", "PasswordChangePolicy")
    End Sub

    ''' <summary>
    ''' Every system chat entry is stored under xmpproot. The main status, Allow Guests and Allow
    ''' Invites use a select with delegatedscope, like the system tier of a delegated chain. The
    ''' rest are checkboxes, where "1" means on, or text fields. The last entry, poChatStatus,
    ''' points back to sysChatStatus, and mailboxChatStatus in AddMailboxSettings completes that
    ''' chain.
    ''' </summary>
    Public Shared Sub AddChatServerSettings(ByRef lstSettings As List(Of KeyValuePair(Of String, Setting)))

        '---------------------------------------------------------
        'Xmpp Server
        '---------------------------------------------------------
        AddSetting(lstSettings, New Setting("sysChatStatus", "XMPP Chat", "dword", "xmpproot", "Status", "0", "select", "delegatedscope", "", "", "", ""))

        ' Many entries share the label "System webmail chat". Only the key and the stored value
        ' name tell them apart.
        AddSetting(lstSettings, New Setting("sysChatBOSHStatus", "System webmail chat", "dword", "xmpproot", "BOSH", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysChatXMPPStatus", "System webmail chat", "dword", "xmpproot", "XMPP Status", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysProxyStatus", "System webmail chat", "dword", "xmpproot", "SOCKS5 Status", "1", "checkbox", "", "", "", "", ""))

        AddSetting(lstSettings, New Setting("sysChatAdvertiseTLS", "System webmail chat", "dword", "xmpproot", "Advertise TLS", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysChatRequireTLS", "System webmail chat", "dword", "xmpproot", "Require TLS", "1", "checkbox", "", "", "", "", ""))

        ' Host values are stored as regsz strings with an empty default. The matching port entries
        ' are dword.
        AddSetting(lstSettings, New Setting("sysHTTPUploadHost", "System webmail chat", "regsz", "xmpproot", "HTTP Upload Host", "", "text", "", "", "", "", ""))
        ' Port entries take their options from portsetting. Their defaults are 8841 for HTTP
        ' upload, 443 for external user chat, 1080 for SOCKS5 and 25 for SMTP, each entered
        ' through a text control.
        AddSetting(lstSettings, New Setting("sysHTTPUploadPort", "System webmail chat", "dword", "xmpproot", "HTTP Upload Port", "8841", "text", "portsetting", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysHTTPUploadSSL", "System webmail chat", "dword", "xmpproot", "HTTP Upload SSL", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysChatGuestHost", "System webmail chat", "regsz", "xmpproot", "External User Chat Host", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysChatGuestPort", "System webmail chat port", "dword", "xmpproot", "External User Chat Port", "443", "text", "portsetting", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysChatGuestSSL", "System webmail chat ssl", "dword", "xmpproot", "External User Chat SSL", "1", "checkbox", "", "", "", "", ""))

        AddSetting(lstSettings, New Setting("sysSOCKS5Host", "System webmail chat", "dword", "xmpproot", "SOCKS5 Host", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysSOCKS5HostPort", "System webmail chat", "dword", "xmpproot", "SOCKS5 Host Port", "1080", "text", "portsetting", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysChatMUCStatus", "System webmail chat", "dword", "xmpproot", "MUC Status", "0", "checkbox", "", "", "", "", ""))
        ' Guests and invites default to "1" but, unlike the feature checkboxes, are chosen from
        ' the delegatedscope select used by the system chat status.
        AddSetting(lstSettings, New Setting("sysChatAllowGuests", "XMPP Chat", "dword", "xmpproot", "Allow Guests", "1", "select", "delegatedscope", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysChatAllowInvites", "XMPP Chat", "dword", "xmpproot", "Allow Invites", "1", "select", "delegatedscope", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysChatBOSHBinding", "System webmail chat", "regsz", "xmpproot", "BOSH Binding", "http: //*:8801/http-bind/", "text", "", "", "", "", ""))
        ' The default 5242880 is 5 × 1024 × 1024, so uploads are capped at 5 MiB, shown with the
        ' bytes control.
        AddSetting(lstSettings, New Setting("sysChatHTTPUploadMaxFileSize", "System webmail chat", "dword", "xmpproot", "HTTP Upload Max File Size", "5242880", "bytes", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysChatSMTPHost", "System chat smtp", "regsz", "xmpproot", "SMTP Host", "localhost", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysChatSMTPPort", "System chat smtp port", "dword", "xmpproot", "SMTP Host Port", "25", "text", "portsetting", "", "", "", ""))

        ' XMPP feature switches all default to on ("1") except CSI and PubSub, which default to
        ' "0", as does MUC above.
        AddSetting(lstSettings, New Setting("sysChatCarbons", "System chat carbons", "dword", "xmpproot", "Carbons", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysChatTime", "System chat time", "dword", "xmpproot", "Time", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysChatStreamManagement", "System chat stream management", "dword", "xmpproot", "Stream Management", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysChatCSIStatus", "System chat client state indication", "dword", "xmpproot", "CSI Status", "0", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysChatMAMStatus", "System chat archive search", "dword", "xmpproot", "Archive Search Status", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysChatBlockingStatus", "System chat blocking", "dword", "xmpproot", "Blocking", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysChatPubSubStatus", "System chat pub sub", "dword", "xmpproot", "PubSub Status", "0", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysChatPEPStatus", "System chat PEP Enabled", "dword", "xmpproot", "PEP Status", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysChatPEPNotifyPresence", "System chat notify presense", "dword", "xmpproot", "PEP Notify Presence", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("sysChatAdvertiseOMEMO", "System chat OMEMO", "dword", "xmpproot", "OMEMO Status", "1", "checkbox", "", "", "", "", ""))
        ' The key says MaxRosterSize, but the stored value name is "Postoffice Roster Size
        ' Threshold", defaulting to 100 with rosteritems as its option source.
        AddSetting(lstSettings, New Setting("sysChatMaxRosterSize", "System chat max roster size", "dword", "xmpproot", "Postoffice Roster Size Threshold", "100", "text", "rosteritems", "", "", "", ""))

        'Postoffice
        AddSetting(lstSettings, New Setting("poChatStatus", "XMPP Postoffice", "dword", "postoffice", "XMPP", "", "select", "delegatedmailboxscope", "sysChatStatus", "", "", "sysChatStatus"))

    End Sub

    ''' <summary>
    ''' List server entries are all stored under listroot. The three feature checkboxes default to
    ''' off ("0"), while the logging entries default to enabled.
    ''' </summary>
    Public Shared Sub AddListServerSettings(ByRef lstSettings As List(Of KeyValuePair(Of String, Setting)))

        AddSetting(lstSettings, New Setting("listAddListUnsubscribe", "List", "dword", "listroot", "Add List Unsubscribe", "0", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listBadMailBulkMessages", "List", "dword", "listroot", "Bad Mail Bulk Messages", "0", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listDeniedPostingNotificationStatus", "List", "dword", "listroot", "Denied Posting Notification Status", "0", "checkbox", "", "", "", "", ""))
        ' The eleventh argument here holds the space-separated keys of the debug level and
        ' directory entries, which ties them to this switch. This differs from the comma-separated
        ' upper-key list used by delegated entries.
        AddSetting(lstSettings, New Setting("listDebugEnabled", "list Logging", "dword", "listroot", "Debug Enabled", "1", "checkbox", "", "", "", "listDebugLogFileDirectory listDebugLogLevel", ""))
        ' Debug logging defaults to level 5, picked from the logLevel options.
        AddSetting(lstSettings, New Setting("listDebugLogLevel", "list Logging", "dword", "listroot", "Debug Logging Level", "5", "select", "logLevel", "", "", "", ""))
        ' Path entries pass the shared sPathLock value as their option argument instead of a
        ' literal, and start with an empty directory.
        AddSetting(lstSettings, New Setting("listDebugLogFileDirectory", "list Logging", "regsz", "listroot", "Debug Log File Directory", "", "path", sPathLock, "", "", "", ""))
        AddSetting(lstSettings, New Setting("listActivityLogEnabled", "list Logging", "dword", "listroot", "Activity Log Enabled", "1", "select", "logSetting", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listActivityLogDirectory", "list Logging", "regsz", "listroot", "Activity Log Directory", "", "path", sPathLock, "", "", "listActivityLogDirectory", ""))

    End Sub

    ''' <summary>
    ''' Mailbox entries are stored under the mailbox root. Most have an empty default and no upper
    ''' keys; only the protocol, chat and some later entries link to higher-level keys.
    ''' </summary>
    Public Shared Sub AddMailboxSettings(ByRef lstSettings As List(Of KeyValuePair(Of String, Setting)))

        AddSetting(lstSettings, New Setting("mailboxRedirectionStatus", "Mailbox", "dword", "mailbox", "RedirectionStatus", "", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxRedirectionAddress", "Mailbox", "regsz", "mailbox", "RedirectionAddress", "", "sysaddresslist", "", "", "", "", ""))

        ' The quota and current size are both in kilobytes. The size entry carries "locked" in its
        ' option slot, unlike the editable limit.
        AddSetting(lstSettings, New Setting("mailboxLimit", "Mailbox Quota", "dword", "mailbox", "Limit", "", "kilobytes", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxSizeUsage", "Mailbox Size", "dword", "mailbox", "Size", "", "kilobytes", "locked", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxStatus", "Mailbox", "dword", "mailbox", "Status", "", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxPublish", "Mailbox", "dword", "mailbox", "Publish", "", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxPassword", "Mailbox", "regsz", "mailbox", "Password", "", "password", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxRights", "Mailbox", "regsz", "mailbox", "Rights", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxLoginStatus", "Mailbox", "dword", "mailbox", "LoginStatus", "", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxLastLogin", "Mailbox", "dword", "mailbox", "LastLogin", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxPriority", "Mailbox", "dword", "mailbox", "Priority", "", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxDisplayName", "Mailbox", "regsz", "mailbox", "DisplayName", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxTimeZone", "Mailbox", "regsz", "mailbox", "TimeZone", "", "text", "", "", "", "", ""))
        ' Webmail defaults are an AccountSummary start page, a relative watermark path and an
        ' opacity of 0.8. The opacity is stored as regsz because a dword cannot hold a fraction.
        AddSetting(lstSettings, New Setting("mailboxWebMailStartupPage", "Mailbox", "regsz", "mailbox", "WebMail-StartupPage", "AccountSummary", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxGroups", "Mailbox Groups", "regsz", "mailbox", "Groups", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxWebMailWatermarkURL", "Mailbox", "regsz", "mailbox", "WebMail-WatermarkURL", "Watermarks/Sky.jpg", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxWebMailInterfaceOpacity", "Mailbox", "regsz", "mailbox", "WebMail-InterfaceOpacity", "0.8", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxTimeZone", "Mailbox", "regsz", "mailbox", "TimeZone", "", "text", "", "", "", "", ""))

        'Two Factor
        AddSetting(lstSettings, New Setting("mailboxTwoFactorModel", "Mailbox Login", "dword", "mailbox", "TwoFactorModel", "", "select", "twofactormodels", "", "", "", ""))
        ' Two-factor entries: the model comes from twofactormodels, and the address type comes
        ' from mailboxtwofactorproviders, defaulting to TOTP.
        AddSetting(lstSettings, New Setting("mailboxTwoFactorAddress", "Mailbox Login", "regsz", "mailbox", "TwoFactorAddress", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxTwoFactorAddressType", "Mailbox Login", "regsz", "mailbox", "TwoFactorAddressType", "TOTP", "select", "mailboxtwofactorproviders", "", "", "", ""))
        ' The key says QRCode, but the stored value name is TwoFactorOTPSecretKey, paired with the
        ' QRCode control kind.
        AddSetting(lstSettings, New Setting("mailboxTwoFactorQRCode", "Mailbox Login", "regsz", "mailbox", "TwoFactorOTPSecretKey", "", "QRCode", "", "", "", "", ""))

        ' The work week defaults to Monday through Friday, chosen from the weekdays options.
        AddSetting(lstSettings, New Setting("mailboxStartWorkDay", "Mailbox Start Of Work Day", "dword", "mailbox", "StartWorkDay", "Monday", "select", "weekdays", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxEndWorkDay", "Mailbox End Of Work Day", "dword", "mailbox", "EndWorkDay", "Friday", "select", "weekdays", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxWorkDaysOnly", "Mailbox", "dword", "mailbox", "WorkDaysOnly", "0", "checkbox", "", "", "", "", ""))
        ' The day spans hours 0 to 24 by default, and the working window defaults to 9 to 17, an
        ' eight-hour day.
        AddSetting(lstSettings, New Setting("mailboxStartDayHour", "Mailbox", "dword", "mailbox", "StartDayHour", "0", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxEndDayHour", "Mailbox", "dword", "mailbox", "EndDayHour", "24", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxStartWorkTime", "Mailbox", "dword", "mailbox", "StartWorkTime", "9", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxEndWorkTime", "Mailbox", "dword", "mailbox", "EndWorkTime", "17", "text", "", "", "", "", ""))


        ' Protocol toggles default to "1" and use mailboxtoggle. Each lists only its matching po
        ' key as both upper key and parent, except ActiveSync, which also puts sysActiveSync
        ' first.
        AddSetting(lstSettings, New Setting("mailboxSMTP", "Postoffice", "dword", "mailbox", "SMTP", "1", "select", "mailboxtoggle", "poSMTP", "", "", "poSMTP"))
        AddSetting(lstSettings, New Setting("mailboxPOP", "Postoffice", "dword", "mailbox", "POP", "1", "select", "mailboxtoggle", "poPOP", "", "", "poPOP"))
        AddSetting(lstSettings, New Setting("mailboxHTTPMail", "Postoffice", "dword", "mailbox", "HTTPMail", "1", "select", "mailboxtoggle", "poHTTPMail", "", "", "poHTTPMail"))
        AddSetting(lstSettings, New Setting("mailboxWebMail", "Postoffice", "dword", "mailbox", "WebMail", "1", "select", "mailboxtoggle", "poWebMail", "", "", "poWebMail"))
        AddSetting(lstSettings, New Setting("mailboxIMAP", "Postoffice", "dword", "mailbox", "IMAP", "1", "select", "mailboxtoggle", "poIMAP", "", "", "poIMAP"))
        AddSetting(lstSettings, New Setting("mailboxMAPI", "Postoffice", "dword", "mailbox", "MAPI", "1", "select", "mailboxtoggle", "poMAPI", "", "", "poMAPI"))
        AddSetting(lstSettings, New Setting("mailboxActiveSync", "Postoffice", "dword", "mailbox", "ActiveSync", "1", "select", "mailboxtoggle", "sysActiveSync,poActiveSync", "", "", "poActiveSync"))
        ' Chat uses mailboxscope rather than mailboxtoggle, matching the mailbox tier
        ' AddDelegatedMailBoxSetting builds. Its upper keys sysChatStatus and poChatStatus are
        ' registered in AddChatServerSettings.
        AddSetting(lstSettings, New Setting("mailboxChatStatus", "Postoffice", "dword", "mailbox", "XMPP", "1", "select", "mailboxscope", "sysChatStatus,poChatStatus", "", "", "poChatStatus"))

        AddSetting(lstSettings, New Setting("mailboxMustChangePassword", "Mailbox", "dword", "mailbox", "MustChangePassword", "0", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxWebMail-Public-Folders-Modification-Permitted", "Postoffice", "dword", "mailbox", "WebMail-Public-Folders-Modification-Permitted", "", "select", "delegatedmailboxscope", "", "", "", "webmailPublicFoldersModificationPermitted"))

        AddSetting(lstSettings, New Setting("mailboxReplyAddress", "Mailbox", "regsz", "mailbox", "ReplyAddress", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("mailboxDefaultAddress", "Mailbox", "regsz", "mailbox", "DefaultAddress", "", "text", "", "", "", "", ""))

        ' Inbound settings
        AddSetting(lstSettings, New Setting("mailboxSMTP-Inbound-Message-UsageRestrictionEnabled", "Postoffice", "dword", "mailbox", "SMTP-Inbound-Message-UsageRestrictionEnabled", "0", "checkbox", "", "", "", "mailboxSMTP-Inbound-Message-UsageRestriction", ""))
        ' The enabled flag names this entry as its related key, and this entry names the flag as
        ' its parent, so the two are linked both ways. The limit defaults to 300 and uses the
        ' recipientsperhour control.
        AddSetting(lstSettings, New Setting("mailboxSMTP-Inbound-Message-UsageRestriction", "Postoffice", "dword", "mailbox", "SMTP-Inbound-Message-UsageRestriction", "300", "recipientsperhour", "", "", "", "", "mailboxSMTP-Inbound-Message-UsageRestrictionEnabled"))

    End Sub
End Class
End Namespace
