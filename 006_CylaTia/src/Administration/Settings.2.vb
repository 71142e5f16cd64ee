' Builds the IMAP part of the administration settings catalogue by appending a fixed series of
' Setting records to a list passed in by the caller, through AddSetting. Each record gives a key,
' a group label ("IMAP General" or "IMAP Logging"), a storage kind ("dword" or "regsz"), the
' "imaproot" location, a display label, a default value as text and an input kind. Later arguments
' name other keys as strings, which links the entries into pairs and groups.
Namespace Administration
    Partial Public Class Settings

        ''' <summary>
        ''' Each line makes one AddSetting call with a newly built Setting. Its first argument is
        ''' the key that cross-reference strings on other lines point to, so renaming a key means
        ''' updating every string that names it.
        ''' </summary>
        Public Shared Sub AddIMAPSettings(ByRef lstSettings As List(Of KeyValuePair(Of String, Setting)))
            ' Defaults are always passed as strings, even for dword settings. For example, port
            ' 143 is passed as "143", and checkbox values as "0" or "1".
            AddSetting(lstSettings, New Setting("imapListenPort", "IMAP General", "dword", "imaproot", "Listen Port", "143", "text", "portsetting", "", "", "", ""))
            AddSetting(lstSettings, New Setting("imapListenPortSSLEnabled", "IMAP General", "dword", "imaproot", "Listen Port SSL Enabled", "0", "checkbox", "", "", "", "", ""))
            ' The eleventh argument holds a space-separated list of keys, here the two
            ' alternate-port entries below. Of those two, only imapAlternatePort names
            ' "imapAlternatePortEnabled" back in its twelfth argument.
            AddSetting(lstSettings, New Setting("imapAlternatePortEnabled", "IMAP General", "dword", "imaproot", "Alternate Port Enabled", "0", "checkbox", "", "", "", "imapAlternatePort imapAlternatePortSSLEnabled", ""))
            AddSetting(lstSettings, New Setting("imapAlternatePort", "IMAP General", "dword", "imaproot", "Alternate Port", "993", "text", "portsetting", "", "", "", "imapAlternatePortEnabled"))
            AddSetting(lstSettings, New Setting("imapAlternatePortSSLEnabled", "IMAP General", "dword", "imaproot", "Alternate Port SSL Enabled", "0", "checkbox", "", "", "", "", ""))
            ' A checklist default is one space-separated string of tokens. The eighth slot holds a
            ' name such as "imapextensions", the same slot that carries "portsetting" or
            ' "bindinglist" on other rows.
            AddSetting(lstSettings, New Setting("imapExtensions", "IMAP General", "regsz", "imaproot", "Extensions", "IMAP4 AUTH=LOGIN AUTH=CRAM-MD5 IDLE CHILDREN UIDPLUS", "checklist", "imapextensions", "", "", "", ""))
            AddSetting(lstSettings, New Setting("imapIdleTimeout", "IMAP General", "dword", "imaproot", "Idle Timeout", "3600", "seconds", "", "", "", "", ""))
            ' Same pattern as the alternate port: this checkbox lists imapMaximumRecvThreads, and
            ' that entry names this key back in its twelfth argument.
            AddSetting(lstSettings, New Setting("imapLimitThreads", "IMAP General", "dword", "imaproot", "Limit Receive Threads", "0", "checkbox", "", "", "", "imapMaximumRecvThreads", ""))
            AddSetting(lstSettings, New Setting("imapMaximumRecvThreads", "IMAP General", "dword", "imaproot", "Maximum Recv Threads", "20", "threads", "", "", "", "", "imapLimitThreads"))
            ' imapIPV6 and imapbinding refer to each other through the tenth and ninth arguments
            ' respectively, a different slot pair from the checkbox links above.
            AddSetting(lstSettings, New Setting("imapIPV6", "IMAP General", "dword", "imaproot", "IPv6 Status", "1", "checkbox", "", "", "imapbinding", "", ""))
            AddSetting(lstSettings, New Setting("imapbinding", "IMAP General", "regsz", "imaproot", "Inbound Server Bindings", "(All)", "checklist", "bindinglist", "imapIPV6", "", "", ""))
            AddSetting(lstSettings, New Setting("imapNonIdleTimeoutEnable", "IMAP General", "dword", "imaproot", "Non Idle Timeout Enabled", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("imapPublicFoldersEnabled", "IMAP General", "dword", "imaproot", "Public Folders Enabled", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("imapEnforceQuotas", "IMAP General", "dword", "imaproot", "Enforce quota", "1", "checkbox", "", "", "", "", ""))
            ' Three keys are listed here, and only imapPreLogInboundRequests names
            ' imapDebugEnabled back.
            AddSetting(lstSettings, New Setting("imapDebugEnabled", "IMAP Logging", "dword", "imaproot", "Debug Enabled", "0", "checkbox", "", "", "", "imapDebugLogFileDirectory imapDebugLogLevel imapPreLogInboundRequests", ""))
            AddSetting(lstSettings, New Setting("imapDebugLogLevel", "IMAP Logging", "dword", "imaproot", "Debug Logging Level", "5", "select", "logLevel", "", "", "", ""))
            ' Path settings pass sPathLock in the eighth slot instead of a literal, so all three
            ' directory entries share whatever value it holds.
            AddSetting(lstSettings, New Setting("imapDebugLogFileDirectory", "IMAP Logging", "regsz", "imaproot", "Debug Log File Directory", "", "path", sPathLock, "", "", "", ""))
            AddSetting(lstSettings, New Setting("imapPreLogInboundRequests", "IMAP General", "dword", "imaproot", "PreLog Inbound Requests", "0", "checkbox", "", "", "", "", "imapDebugEnabled"))
            ' Activity and W3C logging use a "select" input drawing on a named option list
            ' ("logSetting"), rather than a checkbox, so their value is picked from that list.
            AddSetting(lstSettings, New Setting("imapActivityLogEnabled", "IMAP Logging", "dword", "imaproot", "Activity Log Enabled", "1", "select", "logSetting", "", "", "", ""))
            AddSetting(lstSettings, New Setting("imapActivityLogDirectory", "IMAP Logging", "regsz", "imaproot", "Activity Log Directory", "", "path", sPathLock, "", "", "imapActivityLogDirectory", ""))
            AddSetting(lstSettings, New Setting("imapW3CLoggingEnabled", "IMAP Logging", "dword", "imaproot", "W3C Logging Enabled", "1", "select", "logSetting", "", "", "imapW3CLoggingDirectory imapW3CLoggingRolloverFrequency", ""))
            AddSetting(lstSettings, New Setting("imapW3CLoggingRolloverFrequency", "IMAP Logging", "dword", "imaproot", "W3C Logging Rollover Frequency", "1", "select", "logRollover", "", "", "", ""))
            AddSetting(lstSettings, New Setting("imapW3CLoggingDirectory", "IMAP Logging", "regsz", "imaproot", "W3C Logging Directory", "", "path", sPathLock, "", "", "", ""))
            ' The last three switches all default to "0" and name no other keys.
            AddSetting(lstSettings, New Setting("imapLoginDisabled", "IMAP General", "dword", "imaproot", "LoginDisabled", "0", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("imapStartTLS", "IMAP General", "dword", "imaproot", "StartTLS", "0", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("imapAllowPlainAuthentication", "IMAP General", "dword", "imaproot", "Allow Plain Authentication", "0", "checkbox", "", "", "", "", ""))
        End Sub

    End Class
End Namespace
