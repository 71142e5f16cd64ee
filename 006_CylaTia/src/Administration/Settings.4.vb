' Builds the default setting definitions for the POP service and for webmail, handing each one to
' AddSetting in a fixed order with the caller's list. Every Setting is built from twelve
' positional strings. They are a key, a category string, a storage kind (dword, regsz or empty), a
' location, a caption, a default value and an input kind, followed by five optional fields that
' often hold list names or other settings' keys. Because some entries refer to others by key in
' those later fields, keys and references must change together. The webmail set also depends on
' the number returned by modConfig.GetProductVersion.
Imports CylaTia.Administration.Tools.Utility
Imports System.IO

Namespace Administration
Partial Public Class Settings

    ''' <summary>
    ''' Every POP entry uses the poproot location except popIPAccessAddresses, which has no storage
    ''' kind and the location unbound. The calls run in a fixed order, so AddSetting receives the
    ''' entries in the order written here.
    ''' </summary>
    Shared Sub AddPOPSettings(ByRef lstSettings As List(Of KeyValuePair(Of String, Setting)))
        ' The default 110 is a numeric string stored as a dword, like every dword default here.
        ' The eighth argument portsetting is shared with popAlternatePort, whose default is 995.
        AddSetting(lstSettings, New Setting("popListenPort", "pop General", "dword", "poproot", "Listen Port", "110", "text", "portsetting", "", "", "", ""))
        AddSetting(lstSettings, New Setting("popListenPortSSLEnabled", "pop General", "dword", "poproot", "Listen Port SSL Enabled", "0", "checkbox", "", "", "", "", ""))
        ' The eleventh argument holds the space-separated keys popAlternatePort and
        ' popAlternatePortSSLEnabled. popAlternatePort names this key back in its twelfth
        ' argument, but popAlternatePortSSLEnabled does not, so the link is one-sided for that
        ' key. Renaming any of them means editing these strings too.
        AddSetting(lstSettings, New Setting("popAlternatePortEnabled", "pop General", "dword", "poproot", "Alternate Port Enabled", "0", "checkbox", "", "", "", "popAlternatePort popAlternatePortSSLEnabled", ""))
        AddSetting(lstSettings, New Setting("popAlternatePort", "pop General", "dword", "poproot", "Alternate Port", "995", "text", "portsetting", "", "", "", "popAlternatePortEnabled"))
        AddSetting(lstSettings, New Setting("popAlternatePortSSLEnabled", "pop General", "dword", "poproot", "Alternate Port SSL Enabled", "0", "checkbox", "", "", "", "", ""))

        ' popIPV6 and popbinding reference each other. popIPV6 names popbinding in its tenth
        ' argument, and popbinding names popIPV6 in its ninth. A rename must update both entries.
        AddSetting(lstSettings, New Setting("popIPV6", "pop General", "dword", "poproot", "IPv6 Status", "0", "checkbox", "", "", "popbinding", "", ""))
        ' The default "(All)" is text, so this entry uses regsz where the toggles around it use
        ' dword. Its input kind is checklist over bindinglist.
        AddSetting(lstSettings, New Setting("popbinding", "pop General", "regsz", "poproot", "Inbound Server Bindings", "(All)", "checklist", "bindinglist", "popIPV6", "", "", ""))

        ' Lists popDebugLogFileDirectory and popDebugLogLevel, separated by a space, in the
        ' eleventh argument. That is the same shape as popAlternatePortEnabled, but neither listed
        ' entry refers back in its twelfth argument.
        AddSetting(lstSettings, New Setting("popDebugEnabled", "pop Logging", "dword", "poproot", "Debug Enabled", "1", "checkbox", "", "", "", "popDebugLogFileDirectory popDebugLogLevel", ""))
        ' A select over logLevel with default 5. The stored value must be one of the numbers that
        ' list offers.
        AddSetting(lstSettings, New Setting("popDebugLogLevel", "pop Logging", "dword", "poproot", "Debug Logging Level", "5", "select", "logLevel", "", "", "", ""))
        ' Path entries pass sPathLock in the eighth argument where other entries pass a list name.
        ' The default directory is the empty string.
        AddSetting(lstSettings, New Setting("popDebugLogFileDirectory", "pop Logging", "regsz", "poproot", "Debug Log File Directory", "", "path", sPathLock, "", "", "", ""))
        ' Unlike popDebugEnabled, this on/off style entry is a select over logSetting rather than
        ' a checkbox, with default 1.
        AddSetting(lstSettings, New Setting("popActivityLogEnabled", "pop Logging", "dword", "poproot", "Activity Log Enabled", "1", "select", "logSetting", "", "", "", ""))
        AddSetting(lstSettings, New Setting("popActivityLogDirectory", "pop Logging", "regsz", "poproot", "Activity Log Directory", "", "path", sPathLock, "", "", "popActivityLogDirectory", ""))

        AddSetting(lstSettings, New Setting("popAPOPEnabled", "pop General", "dword", "poproot", "APOP Enabled", "0", "checkbox", "", "", "", "", ""))
        ' A regsz text entry with an empty default, so nothing is set unless an administrator
        ' enters characters.
        AddSetting(lstSettings, New Setting("popAlternateLoginChars", "pop General", "regsz", "poproot", "Alternate @ Characters", "", "text", "", "", "", "", ""))

        AddSetting(lstSettings, New Setting("popClientTimeout", "pop General", "dword", "poproot", "Client Timeout", "1000", "seconds", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("popConcurrentAccessEnabled", "pop General", "dword", "poproot", "Concurrent Access Enabled", "1", "checkbox", "", "", "", "", ""))
        ' A regsz checklist over popextensions with an empty default, so no extension is selected
        ' by default.
        AddSetting(lstSettings, New Setting("popExtensions", "pop General", "regsz", "poproot", "Extensions", "", "checklist", "popextensions", "", "", "", ""))

        AddSetting(lstSettings, New Setting("popInboundMaximumHeaderLength", "pop General", "dword", "poproot", "Inbound Maximum Header Length", "16", "text", "", "", "", "", ""))
        ' Uses the dedicated input kind threads rather than text, with default 32.
        AddSetting(lstSettings, New Setting("popMaximumThreads", "pop General", "dword", "poproot", "Maximum Threads", "32", "threads", "", "", "", "", ""))
        ' A select over scrambleoptions with default 0. It names popWelcomeMessage in its eleventh
        ' argument, and popWelcomeMessage names this key in its twelfth, making the two a linked
        ' pair.
        AddSetting(lstSettings, New Setting("popScrambleWelcomeEnabled", "pop General", "dword", "poproot", "Scramble Welcome Enabled", "0", "select", "scrambleoptions", "", "", "popWelcomeMessage", ""))
        AddSetting(lstSettings, New Setting("popWelcomeMessage", "pop General", "regsz", "poproot", "Welcome Message", "", "text", "", "", "", "", "popScrambleWelcomeEnabled"))

        AddSetting(lstSettings, New Setting("popAddReceivedHeader", "pop Received Header", "dword", "poproot", "Add Received Header", "0", "checkbox", "", "", "", "", ""))

        ' The category repeats the caption instead of using "pop General". The tenth argument
        ' names popIPAccessAddresses, the way popIPV6 names popbinding.
        AddSetting(lstSettings, New Setting("popIPAccess", "Default Access Authorization", "dword", "poproot", "Default Access Authorization", "1", "select", "accesstoggle", "", "popIPAccessAddresses", "", ""))
        ' It has no storage kind and the location unbound, and its category "pop Access" differs
        ' from the entry that refers to it. Its input kind is multiselect over popaccesslist.
        AddSetting(lstSettings, New Setting("popIPAccessAddresses", "pop Access", "", "unbound", "POP Access Exceptions", "", "multiselect", "popaccesslist", "", "", "", ""))
    End Sub

    ''' <summary>
    ''' Most webmail entries are dword checkboxes under the webmail location with default 1. The
    ''' entries that differ in default, input kind, storage kind or location are noted where they
    ''' occur. Four entries are added only when the product version check passes.
    ''' </summary>
    Shared Sub AddWebMailSettings(ByRef lstSettings As List(Of KeyValuePair(Of String, Setting)))
        AddSetting(lstSettings, New Setting("webmailPOPRetrieval", "System", "dword", "webmail", "POP Retrieval", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailPreviewHTML", "System", "dword", "webmail", "PreviewHTML", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailMailboxRedirection", "System", "dword", "webmail", "Mailbox Redirection", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailAutoResponse", "System", "dword", "webmail", "Auto Response", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailDisplayImagesInline", "System", "dword", "webmail", "DisplayImagesInline", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailCanEditDisplayName", "System", "dword", "webmail", "CanEditDisplayName", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailLoginDetails", "System", "dword", "webmail", "Login Details", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailAutoComplete", "System", "dword", "webmail", "AutoComplete", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailPasswordRecoveryEnabled", "System", "dword", "webmail", "Password Recovery Enabled", "0", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailActivityViewEnabled", "System", "dword", "webmail", "ActivityView Enabled", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailPublicFoldersEnabled", "System", "dword", "webmail", "Public Folders Enabled", "1", "checkbox", "", "", "", "", ""))
        ' The default 30000 uses the milliseconds input kind, which works out to thirty seconds.
        AddSetting(lstSettings, New Setting("webmailPollFrequency", "System", "dword", "webmail", "PollFrequency", "30000", "milliseconds", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailShowUsage", "System", "dword", "webmail", "Show Usage", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailDirectory", "System", "dword", "webmail", "Directory", "1", "checkbox", "", "", "", "", ""))
        ' When GetProductVersion returns less than 10, the four entries inside are never added.
        ' For example, a value of 9 skips them, while 10 or 11 includes them. Code that looks
        ' these keys up must allow for their absence.
        If modConfig.GetProductVersion("") >= 10 Then
            AddSetting(lstSettings, New Setting("webmailBrowserNotifications", "System", "dword", "webmail", "Browser Notifications", "0", "checkbox", "", "", "", "", ""))
            ' Despite its checkbox-like name, this is a dword select over delegatedscope with
            ' default 1, like webmailShares and webmailFileStoreEnabled below.
            AddSetting(lstSettings, New Setting("webmailSmallButtons", "System", "dword", "webmail", "SmallButtons", "1", "select", "delegatedscope", "", "", "", ""))
            AddSetting(lstSettings, New Setting("webmailShowLoginWallpaper", "System", "dword", "webmail", "Show Login Wallpaper", "0", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("webmailSMS", "System", "dword", "webmail", "SMS", "1", "checkbox", "", "", "", "", ""))
        End If

        ' Names webmailFilterLimit in its eleventh argument, and webmailFilterLimit names this key
        ' in its twelfth, making the two a linked pair.
        AddSetting(lstSettings, New Setting("webmailFiltering", "System", "dword", "webmail", "Filtering", "1", "checkbox", "", "", "", "webmailFilterLimit", ""))
        ' A dword entered as text with default 10. Nothing here limits the range.
        AddSetting(lstSettings, New Setting("webmailFilterLimit", "System", "dword", "webmail", "Filter Limit", "10", "text", "", "", "", "", "webmailFiltering"))
        AddSetting(lstSettings, New Setting("webmailHyperlinks", "System", "dword", "webmail", "Hyperlinks", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailCalendaringEnabled", "System", "dword", "webmail", "Calendaring Enabled", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailTasksEnabled", "System", "dword", "webmail", "Tasks Enabled", "1", "checkbox", "", "", "", "", ""))
        ' Both maximum counts are dwords entered as text with default 300. Nothing here constrains
        ' their range.
        AddSetting(lstSettings, New Setting("webmailMaxDirectoryEntries", "System", "dword", "webmail", "Max Directory Entries", "300", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailMaxContacts", "System", "dword", "webmail", "Max Contacts", "300", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailFolderCaching", "System", "dword", "webmail", "Folder Caching", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailPersonalisationEnabled", "System", "dword", "webmail", "Personalisation Enabled", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailMessageDeletionMode", "System", "dword", "webmail", "Message Deletion Mode", "1", "checkbox", "", "", "", "", ""))


        AddSetting(lstSettings, New Setting("webmailMessagePreviewPane", "System", "dword", "webmail", "MessagePreviewPane", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailMessagePopUpMenu", "System", "dword", "webmail", "MessagePopUpMenu", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailSpamFiltering", "System", "dword", "webmail", "SpamFiltering", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailWhitelist", "System", "dword", "webmail", "Whitelist", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailBlacklist", "System", "dword", "webmail", "Blacklist", "1", "checkbox", "", "", "", "", ""))

        AddSetting(lstSettings, New Setting("webmailDownloadAll", "System", "dword", "webmail", "DownloadAll", "1", "checkbox", "", "", "", "", ""))

        AddSetting(lstSettings, New Setting("webmailMobileWebmailAssociationMode", "System", "dword", "webmail", "Mobile Webmail Association Mode", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailSyncML", "System", "dword", "webmail", "SyncML", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailListHeaderCommandsEnabled", "System", "dword", "webmail", "List Header Commands Enabled", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailNotes", "System", "dword", "webmail", "Notes", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailEmbedVideoLinks", "System", "dword", "webmail", "Embed Video Links", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailMediaPlayerEnabled", "System", "dword", "webmail", "Media Player Enabled", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailAddNewRecipientsEnabled", "System", "dword", "webmail", "Add New Recipients Enabled", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailIdentitiesEnabled", "System", "dword", "webmail", "Identities Enabled", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailMailboxSearchEnabled", "System", "dword", "webmail", "Mailbox Search Enabled", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailBannerStatus", "System", "dword", "webmail", "BannerStatus", "0", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailFilterHTML", "System", "dword", "webmail", "Filter HTML", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailBlockRemoteImages", "System", "dword", "webmail", "Block remote images", "0", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailHideClientIP", "System", "dword", "webmail", "Hide Client IP", "0", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailPromptForMobile", "System", "dword", "webmail", "Prompt For Mobile", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailServices", "System", "dword", "webmail", "Services", "0", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailMultipleFileUpload", "System", "dword", "webmail", "MultipleFileUpload", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailPublishAccessStatus", "System", "dword", "webmail", "Publish Access Status", "0", "checkbox", "", "", "", "", ""))

        AddSetting(lstSettings, New Setting("webmailImportStatus", "System", "dword", "webmail", "Import Status", "1", "checkbox", "", "", "", "", ""))

        ' Names webmailHelpBase in its eleventh argument, and webmailHelpBase names this key back
        ' in its twelfth.
        AddSetting(lstSettings, New Setting("webmailHelpStatus", "System", "dword", "webmail", "Help Status", "1", "checkbox", "", "", "", "webmailHelpBase", ""))
        ' The only url input kind in this file. It is stored as regsz because the default is a
        ' text address.
        AddSetting(lstSettings, New Setting("webmailHelpBase", "System", "regsz", "webmail", "Help Base", "http://www.product.example/Help", "url", "", "", "", "", "webmailHelpStatus"))


        ' It has an empty category string, unlike the surrounding System entries. It is a regsz
        ' select over webmailbases with the text default "Mondo".
        AddSetting(lstSettings, New Setting("webmailDefaultBase", "", "regsz", "webmail", "DefaultBase", "Mondo", "select", "webmailbases", "", "", "", ""))
        ' The delegatedscope selects in this block default to 1, while webmailAutoSpellcheck
        ' further down defaults to 0.
        AddSetting(lstSettings, New Setting("webmailShares", "System", "dword", "webmail", "Shares", "1", "select", "delegatedscope", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailPublicFoldersModificationPermitted", "System", "dword", "webmail", "Public Folders Modification Permitted", "1", "select", "delegatedscope", "", "", "", ""))

        AddSetting(lstSettings, New Setting("webmailFileStoreEnabled", "System", "dword", "webmail", "FileStoreEnabled", "1", "select", "delegatedscope", "", "", "", ""))

        AddSetting(lstSettings, New Setting("webmailSessionTimeOutStatus", "System", "dword", "webmail", "SessionTimeOutStatus", "1", "select", "delegatedscope", "", "", "", ""))
        ' The three import permissions are plain dword checkboxes defaulting to 1, unlike the
        ' delegatedscope selects around them.
        AddSetting(lstSettings, New Setting("webmailCardDAVImportPermitted", "System", "dword", "webmail", "CardDAV Import Permitted", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailCalDAVImportPermitted", "System", "dword", "webmail", "CalDAV Import Permitted", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailIMAPImportPermitted", "System", "dword", "webmail", "IMAP Import Permitted", "1", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("webmailAutoSpellcheck", "System", "dword", "webmail", "Auto Spellcheck", "0", "select", "delegatedscope", "", "", "", ""))

        ' It uses the location root and an empty category rather than webmail and System, so it is
        ' stored apart from the webmail entries despite sitting in this method.
        AddSetting(lstSettings, New Setting("mobilewebmailAllowPersistentLogins", "", "dword", "root", "Mobile-Allow Persistent Logins", "0", "checkbox", "", "", "", "", ""))

        ' Both binding entries have no storage kind and the location unbound, like
        ' popIPAccessAddresses. They use the datatable input kind, with the table name in the
        ' eighth argument.
        AddSetting(lstSettings, New Setting("webmailBindings", "General", "", "unbound", "Webmail Bindings", "", "datatable", "webmailbindingtable", "", "", "", ""))
        AddSetting(lstSettings, New Setting("protocolBindings", "General", "", "unbound", "Protocol Bindings", "", "datatable", "syncbindingtable", "", "", "", ""))

        ' Names webmailMessageSpamAction in its eleventh argument, and that entry names this key
        ' in its twelfth. Both default to 0.
        AddSetting(lstSettings, New Setting("webmailMessageReportAsSpam", "System", "dword", "webmail", "MessageReportAsSpam", "0", "checkbox", "", "", "", "webmailMessageSpamAction", ""))
        ' A select over spamactionscope, a different list from the delegatedscope selects above.
        AddSetting(lstSettings, New Setting("webmailMessageSpamAction", "System", "dword", "webmail", "MessageSpamAction", "0", "select", "spamactionscope", "", "", "", "webmailMessageReportAsSpam"))
    End Sub
End Class
End Namespace
