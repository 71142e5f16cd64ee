' Builds a fixed catalogue of SMTP, authentication, system and retrieval setting definitions. It
' constructs one Setting per key and passes each one, with the caller's list, to AddSetting. Each
' definition is positional: a key, a heading string, a type tag ("dword", "regsz" or empty), a
' location name, a readable title, the default as text and a control or unit word. Later slots
' hold option-list names, paired keys and key lists. Entries refer to each other only by key
' string. In the SPF group, smtpSPFEnabled lists eight keys in its eleventh argument, and each of
' them names smtpSPFEnabled in its twelfth. The method has no branches, and its only input besides
' the list is sPathLock, so every call offers the same definitions.
Namespace Administration
    Partial Public Class Settings
        ''' <summary>
        ''' The list grows only through the AddSetting calls below. The parameter is ByRef, so this
        ''' method could replace the caller's list, but it only passes the variable on. A List of
        ''' KeyValuePair does not reject a repeated key by itself, so any handling of a key that is
        ''' added twice rests with AddSetting.
        ''' </summary>
        Public Shared Sub AddSMTPSettings(ByRef lstSettings As List(Of KeyValuePair(Of String, Setting)))
            ' These general text entries have empty defaults, and instead of the generic "text"
            ' word they carry a format word in the seventh slot. The host name and the local
            ' domain name share "domainname", and the notification sender uses "emailaddress".
            AddSetting(lstSettings, New Setting("smtpLocalDomainName", "SMTP General", "regsz", "smtproot", "Local Domain Name", "", "domainname", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpLocalDNSServerList", "SMTP General", "regsz", "smtproot", "Local DNS Server List", "", "dnsserverlist", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpBadMailNotificationSenderAddress", "SMTP General", "regsz", "smtproot", "Bad Mail Notification Sender Address", "", "emailaddress", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpHostName", "SMTP General", "regsz", "smtproot", "Host Name", "", "domainname", "", "", "", "", ""))
            ' This entry is numeric with a default of "1" and a checkbox control, and its heading
            ' string is its own title rather than "SMTP General".
            AddSetting(lstSettings, New Setting("smtpDomainKeysStatus", "Domain Keys Status", "dword", "smtproot", "Domain Keys Status", "1", "checkbox", "", "", "", "", ""))

            ' Defaults are written as strings even for "dword" entries, so "32" here is text that
            ' becomes a number only wherever the Setting is read. The seventh slot carries a unit
            ' word (threads, seconds, minutes, hours) in place of a control name.
            AddSetting(lstSettings, New Setting("smtpMaximumSendThreads", "SMTP Outbound", "dword", "smtproot", "Maximum Send Threads", "32", "threads", "", "", "", "", ""))
            ' The poll interval defaults to 1 second and the command timeout to 1000 seconds. Both
            ' use the "seconds" unit word, so they share a scale despite the large gap between
            ' them.
            AddSetting(lstSettings, New Setting("smtpOutgoingPollInterval", "SMTP Outbound", "dword", "smtproot", "Outgoing Poll Interval", "1", "seconds", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpCommandTimeout", "SMTP Outbound", "dword", "smtproot", "Command Timeout", "1000", "seconds", "", "", "", "", ""))
            ' The four retry defaults step from 10 to 30 to 60 minutes, and the subsequent
            ' interval is 240 minutes, four times the third. Changing one step does not adjust the
            ' others, because each is a separate key.
            AddSetting(lstSettings, New Setting("smtpFirstMessageRetryInterval", "SMTP Outbound", "dword", "smtproot", "First Message Retry Interval", "10", "minutes", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpSecondMessageRetryInterval", "SMTP Outbound", "dword", "smtproot", "Second Message Retry Interval", "30", "minutes", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpThirdMessageRetryInterval", "SMTP Outbound", "dword", "smtproot", "Third Message Retry Interval", "60", "minutes", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpSubsequentMessageRetryInterval", "SMTP Outbound", "dword", "smtproot", "Subsequent Message Retry Interval", "240", "minutes", "", "", "", "", ""))
            ' The failed-message lifetime is given in hours. Its default of 30 hours equals 1800
            ' minutes, far longer than the sum of the first three retry defaults (10 + 30 + 60 =
            ' 100 minutes).
            AddSetting(lstSettings, New Setting("smtpOutboundFailedMessageLifetime", "SMTP Outbound", "dword", "smtproot", "Outbound Failed Message Lifetime", "30", "hours", "", "", "", "", ""))

            ' Select entries name their option source in the eighth slot, here "ndroptions". The
            ' default "0" must be a value that this option source offers.
            AddSetting(lstSettings, New Setting("smtpNoNDRGeneration", "SMTP NDR", "dword", "smtproot", "No NDR Generation", "0", "select", "ndroptions", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpNDRininbound", "SMTP NDR", "dword", "smtproot", "NDR in inbound", "0", "checkbox", "", "", "", "", ""))
            ' Unlike smtpBadMailNotificationSenderAddress, which puts "emailaddress" in the
            ' seventh slot, this entry uses the "text" control and places "emailaddress" in the
            ' ninth slot.
            AddSetting(lstSettings, New Setting("smtpNDRCopyTo", "SMTP NDR", "regsz", "smtproot", "NDR copy to", "", "text", "", "emailaddress", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpNoDelayNotificationGeneration", "SMTP NDR", "dword", "smtproot", "No Delay Notification Generation", "2", "select", "delaynotificationoptions", "", "", "", ""))

            ' This checkbox and the limit below do not name each other in the trailing key slots,
            ' so no key link ties them together. The limit defaults to 5.
            AddSetting(lstSettings, New Setting("smtpRestrictConcurrentOutbound", "SMTP Outbound", "dword", "smtproot", "Restrict Concurrent Outbound", "0", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpConcurrentOutboundLimit", "SMTP Outbound", "dword", "smtproot", "Concurrent Outbound Limit", "5", "text", "", "", "", "", ""))

            AddSetting(lstSettings, New Setting("smtpNoDelayNotificationGeneration", "SMTP Outbound", "dword", "smtproot", "No Delay Notification Generation", "2", "checkbox", "", "", "", "", ""))
            ' The delay notification time defaults to 5 minutes under the "SMTP Outbound" heading,
            ' and no other entry names it in a key slot.
            AddSetting(lstSettings, New Setting("smtpDelayNotificationTime", "SMTP Outbound", "dword", "smtproot", "Delay Notification Time", "5", "minutes", "", "", "", "", ""))

            AddSetting(lstSettings, New Setting("smtpDropFolderStatus", "SMTP Outbound", "dword", "smtproot", "Drop Folder Status", "0", "checkbox", "", "", "", "", ""))
            ' This path default starts with a {:Queues:} token rather than an absolute path. The
            ' eighth slot holds the literal "locked", whereas the log and system directory entries
            ' pass the shared sPathLock value there.
            AddSetting(lstSettings, New Setting("smtpDropFolderPath", "SMTP Outbound", "regsz", "smtproot", "Drop Folder Path", "{:Queues:}\SMTP\Inbound\Drop", "path", "locked", "", "", "", ""))


            ' This select draws its choices from "outboundAuthenticationMode" and lists the
            ' username and password keys, and each of those names this key back in its last slot.
            ' All three use the "smtpauthroot" location instead of "smtproot". The password entry
            ' uses the "password" control rather than "text".
            AddSetting(lstSettings, New Setting("smtpConnectorAuthenticationSource", "SMTP Auth", "dword", "smtpauthroot", "Authentication Source", "0", "select", "outboundAuthenticationMode", "", "", "smtpConnectorUsername smtpConnectorPassword", ""))
            AddSetting(lstSettings, New Setting("smtpConnectorUsername", "SMTP Auth", "regsz", "smtpauthroot", "SMTP Connector Username", "", "text", "", "", "", "", "smtpConnectorAuthenticationSource"))
            AddSetting(lstSettings, New Setting("smtpConnectorPassword", "SMTP Auth", "regsz", "smtpauthroot", "SMTP Connector Password", "", "password", "", "", "", "", "smtpConnectorAuthenticationSource"))

            ' The default of 25 is the standard SMTP port. "portsetting" sits in the eighth slot
            ' here and on the alternate port, so both ports share that option value.
            AddSetting(lstSettings, New Setting("smtpListenPort", "SMTP General", "dword", "smtproot", "Listen Port", "25", "text", "portsetting", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpListenPortSSLEnabled", "SMTP General", "dword", "smtproot", "Listen Port SSL Enabled", "0", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpListenPortRelayMode", "SMTP General", "dword", "smtproot", "Listen Port Relay Mode", "0", "checkbox", "", "", "", "", ""))
            ' Both authentication-mode selects on the listen and alternate ports draw from the
            ' same "smtpauthmodes" list with a default of "0".
            AddSetting(lstSettings, New Setting("smtpListenPortAuthenticationMode", "SMTP General", "dword", "smtproot", "Listen Port Authentication Mode", "0", "select", "smtpauthmodes", "", "", "", ""))

            ' This entry is enabled by default ("1") and lists two keys. smtpAlternatePort names
            ' it back, and it defaults to 587, the standard message submission port.
            AddSetting(lstSettings, New Setting("smtpAlternatePortEnabled", "SMTP General", "dword", "smtproot", "Alternate Port Enabled", "1", "checkbox", "", "", "", "smtpAlternatePort smtpAlternatePortSSLEnabled", ""))
            AddSetting(lstSettings, New Setting("smtpAlternatePort", "SMTP General", "dword", "smtproot", "Alternate Port", "587", "text", "portsetting", "", "", "", "smtpAlternatePortEnabled"))
            AddSetting(lstSettings, New Setting("smtpAlternatePortSSLEnabled", "SMTP General", "dword", "smtproot", "Alternate Port SSL Enabled", "0", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpAlternatePortRelayMode", "SMTP General", "dword", "smtproot", "Alternate Port Relay Mode", "0", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpAlternatePortAuthenticationMode", "SMTP General", "dword", "smtproot", "Alternate Port Authentication Mode", "0", "select", "smtpauthmodes", "", "", "", ""))

            ' Additional ports are stored as a "regsz" text value with an empty default and edited
            ' through a "datatable" control, unlike the single numeric port entries above.
            AddSetting(lstSettings, New Setting("smtpAdditionalPorts", "SMTP General", "regsz", "smtproot", "Additional Ports", "", "datatable", "", "", "", "", ""))

            ' This pair is linked through the ninth and tenth slots rather than the last two. The
            ' IPv6 entry names "smtpbinding" in its tenth slot, and the binding entry names
            ' "smtpIPV6" in its ninth. The binding defaults to "(All)" and draws from
            ' "bindinglist", as smtpOutboundInterface does further down.
            AddSetting(lstSettings, New Setting("smtpIPV6", "smtp General", "dword", "smtproot", "IPv6 Status", "1", "checkbox", "", "", "smtpbinding", "", ""))
            AddSetting(lstSettings, New Setting("smtpbinding", "smtp General", "regsz", "smtproot", "Inbound Server Bindings", "(All)", "checklist", "bindinglist", "smtpIPV6", "", "", ""))

            ' Debug, activity and W3C logging each pair an enable entry with a directory entry.
            ' The directory has an empty default and passes sPathLock in the eighth slot. The
            ' debug level defaults to 5 from the "logLevel" list. The same layout appears again
            ' for the retrieval service under "retrievalroot".
            AddSetting(lstSettings, New Setting("smtpDebugEnabled", "SMTP Logging", "dword", "smtproot", "Debug Enabled", "1", "checkbox", "", "", "", "smtpDebugLogFileDirectory smtpDebugLogLevel", ""))
            AddSetting(lstSettings, New Setting("smtpDebugLogLevel", "SMTP Logging", "dword", "smtproot", "Debug Logging Level", "5", "select", "logLevel", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpDebugLogFileDirectory", "SMTP Logging", "regsz", "smtproot", "Debug Log File Directory", "", "path", sPathLock, "", "", "", ""))

            ' Activity logging is switched by a select over "logSetting" with default "1", not by
            ' a checkbox like debug logging.
            AddSetting(lstSettings, New Setting("smtpActivityLogEnabled", "SMTP Logging", "dword", "smtproot", "Activity Log Enabled", "1", "select", "logSetting", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpActivityLogDirectory", "SMTP Logging", "regsz", "smtproot", "Activity Log Directory", "", "path", sPathLock, "", "", "smtpActivityLogDirectory", ""))

            ' W3C logging also uses the "logSetting" select. It lists its directory and rollover
            ' keys, and the rollover frequency defaults to "1" from the "logRollover" list.
            AddSetting(lstSettings, New Setting("smtpW3CLoggingEnabled", "SMTP Logging", "dword", "smtproot", "W3C Logging Enabled", "1", "select", "logSetting", "", "", "smtpW3CLoggingDirectory smtpW3CLoggingRolloverFrequency", ""))
            AddSetting(lstSettings, New Setting("smtpW3CLoggingRolloverFrequency", "SMTP Logging", "dword", "smtproot", "W3C Logging Rollover Frequency", "1", "select", "logRollover", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpW3CLoggingDirectory", "SMTP Logging", "regsz", "smtproot", "W3C Logging Directory", "", "path", sPathLock, "", "", "", ""))

            ' The greylist select draws from "delegatedscope" with default "0" and lists six keys.
            ' Each of the six names smtpGreylistIPAddresses in its last slot, so renaming this key
            ' means editing seven strings.
            AddSetting(lstSettings, New Setting("smtpGreylistIPAddresses", "smtp Greylist", "dword", "smtproot", "Greylist IPAddresses", "0", "select", "delegatedscope", "", "", "smtpGreylistEntryExpirationTime smtpGreylistEntryRetryDelay smtpGreylistIPAddressMode smtpAllowGreylistExceptions smtpBypassGreylistingOnSPF smtpBypassGreylistingOnIPv6", ""))
            ' The expiration default of 1440 minutes is 24 hours. The retry delay defaults to 4
            ' minutes, and the mode to "4" from the "greylistmodes" list.
            AddSetting(lstSettings, New Setting("smtpGreylistEntryExpirationTime", "smtp Greylist", "dword", "smtproot", "Greylist Entry Expiration Time", "1440", "minutes", "", "", "", "", "smtpGreylistIPAddresses"))
            AddSetting(lstSettings, New Setting("smtpGreylistEntryRetryDelay", "smtp Greylist", "dword", "smtproot", "Greylist Entry Retry Delay", "4", "minutes", "", "", "", "", "smtpGreylistIPAddresses"))
            AddSetting(lstSettings, New Setting("smtpGreylistIPAddressMode", "smtp Greylist", "dword", "smtproot", "Greylist IPAddress Mode", "4", "select", "greylistmodes", "", "", "", "smtpGreylistIPAddresses"))
            ' This entry sits in the greylist key list yet carries the "System" heading, and it
            ' also lists smtpGreylistingExceptions. That gives a two-level chain:
            ' smtpGreylistIPAddresses, then this checkbox, then the exception list, which names
            ' this checkbox in its last slot.
            AddSetting(lstSettings, New Setting("smtpAllowGreylistExceptions", "System", "dword", "smtproot", "Allow Greylist Exceptions", "1", "checkbox", "", "", "", "smtpGreylistingExceptions", "smtpGreylistIPAddresses"))
            ' Four entries share this "unbound" location, an empty type tag and a "multiselect"
            ' control: this one, smtpIPRelay, smtpIPAccessAddresses and smtpBlockedAddresses. Each
            ' names its own list source in the eighth slot.
            AddSetting(lstSettings, New Setting("smtpGreylistingExceptions", "SMTP Relay", "", "unbound", "Greylisting Exceptions", "", "multiselect", "GreylistingException", "", "", "", "smtpAllowGreylistExceptions"))
            AddSetting(lstSettings, New Setting("smtpBypassGreylistingOnSPF", "smtp Greylist", "dword", "smtproot", "Greylist SPF bypass", "0", "checkbox", "", "", "", "", "smtpGreylistIPAddresses"))
            AddSetting(lstSettings, New Setting("smtpBypassGreylistingOnIPv6", "smtp Greylist", "dword", "smtproot", "Greylist IPv6 bypass", "0", "checkbox", "", "", "", "", "smtpGreylistIPAddresses"))

            ' The outbound size limit is off by default. The maximum of 10484736 bytes is 10239 ×
            ' 1024, which is 1024 bytes short of 10 × 1048576.
            AddSetting(lstSettings, New Setting("smtpLimitOutboundMessageSize", "SMTP General", "dword", "smtproot", "Limit Outbound Message Size", "0", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpMaximumOutboundMessageSize", "SMTP General", "dword", "smtproot", "Maximum Outbound Message Size", "10484736", "bytes", "", "", "", "", ""))

            ' The force checkbox lists smtpOutboundInterface, and that entry names the checkbox
            ' back. The interface select reuses the "bindinglist" source of the inbound bindings,
            ' with an empty default.
            AddSetting(lstSettings, New Setting("smtpForceOutboundInterface", "SMTP General", "dword", "smtproot", "Force Outbound Interface", "0", "checkbox", "", "", "", "smtpOutboundInterface", ""))
            AddSetting(lstSettings, New Setting("smtpOutboundInterface", "SMTP General", "regsz", "smtproot", "Outbound Interface", "", "select", "bindinglist", "", "", "", "smtpForceOutboundInterface"))
            ' Outbound TLS mode and the no-fallback flag both default to "0". They are separate
            ' keys with different headings and no key link between them.
            AddSetting(lstSettings, New Setting("smtpOutboundTLSMode", "SMTP General", "dword", "smtproot", "Outbound TLS Mode", "0", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpNoTLSFallback", "SMTP TLS", "dword", "smtproot", "No TLS fallback", "0", "checkbox", "", "", "", "", ""))

            ' This enable checkbox lives under "smtpRDNSroot" and lists the processing-order key.
            ' The order entry uses "rdnsblacklists" as both its location and its option source.
            ' Its default is a comma-separated string, whereas the key lists in the eleventh slot
            ' are separated by spaces.
            AddSetting(lstSettings, New Setting("smtpBlacklistEnabled", "SMTP RDNS", "dword", "smtpRDNSroot", "Enabled", "0", "checkbox", "", "", "", "smtpBlacklistProcessingOrder", ""))
            AddSetting(lstSettings, New Setting("smtpBlacklistProcessingOrder", "SMTP RDNS", "regsz", "rdnsblacklists", "Processing Order", "BarracudaBRBL,Spamcop,SpamhausZEN", "checklist", "rdnsblacklists", "", "", "", "smtpBlacklistEnabled"))
            ' The handling mode is a select over "inboundblockactions" with default "0", and no
            ' key slot links it to the enable checkbox above.
            AddSetting(lstSettings, New Setting("smtpRDNSHandlingMode", "RDNS Handling Mode", "dword", "smtproot", "RDNS Handling Mode", "0", "select", "inboundblockactions", "", "", "", ""))

            ' The URI block mirrors the RDNS block with "urlblacklists" as location and option
            ' source. It uses the same comma-separated default order string, but its enable
            ' checkbox defaults to "1" where the RDNS one defaults to "0".
            AddSetting(lstSettings, New Setting("smtpSBLEnabled", "SMTP SURBL", "dword", "smtproot", "URI SBL Status", "1", "checkbox", "", "", "", "smtpSBLProcessingOrder", ""))
            AddSetting(lstSettings, New Setting("smtpSBLProcessingOrder", "SMTP RDNS", "regsz", "urlblacklists", "Processing Order", "BarracudaBRBL,Spamcop,SpamhausZEN", "checklist", "urlblacklists", "", "", "", "smtpSBLEnabled"))
            AddSetting(lstSettings, New Setting("smtpURISBLMode", "URI SBL Mode", "dword", "smtproot", "URI SBL Mode", "0", "select", "inboundslactions", "", "", "", ""))

            ' Relaying is on by default, and this entry lists four keys that each name it back.
            ' One of them, authPOPBeforeSMTP, is added much further down, so a key can be
            ' referenced before its own definition is added.
            AddSetting(lstSettings, New Setting("smtpAllowSMTPRelay", "SMTP Relay", "dword", "smtproot", "Allow SMTP Relay", "1", "checkbox", "", "", "", "smtpAllowRelayForAuthenticatedSenders smtpAllowRelayForLocalSenderAddresses smtpAllowRelayForPrivilegedIPRanges authPOPBeforeSMTP", ""))
            AddSetting(lstSettings, New Setting("smtpAllowRelayForAuthenticatedSenders", "SMTP Relay", "dword", "smtproot", "Allow Relay For Authenticated Senders", "1", "checkbox", "", "", "", "", "smtpAllowSMTPRelay"))
            AddSetting(lstSettings, New Setting("smtpAllowRelayForLocalSenderAddresses", "SMTP Relay", "dword", "smtproot", "Allow Relay For Local Sender Addresses", "0", "checkbox", "", "", "", "", "smtpAllowSMTPRelay"))
            ' This checkbox is in the relay list and also lists smtpIPRelay, which names it back.
            ' That makes a second level beneath smtpAllowSMTPRelay.
            AddSetting(lstSettings, New Setting("smtpAllowRelayForPrivilegedIPRanges", "SMTP Relay", "dword", "smtproot", "Allow Relay For Privileged IP Ranges", "0", "checkbox", "", "", "", "smtpIPRelay", "smtpAllowSMTPRelay"))

            ' smtpRelayAccess and smtpIPRelay are paired through the tenth and ninth slots.
            ' smtpIPRelay is therefore tied to two keys: smtpRelayAccess in its ninth slot and
            ' smtpAllowRelayForPrivilegedIPRanges in its last. Relay access defaults to "1" from
            ' "accesstoggle".
            AddSetting(lstSettings, New Setting("smtpRelayAccess", "SMTP Relay", "dword", "smtproot", "Default Relay Access Authorization", "1", "select", "accesstoggle", "", "smtpIPRelay", "", ""))
            AddSetting(lstSettings, New Setting("smtpIPRelay", "SMTP Relay", "", "unbound", "SMTP Relay IP Addresses", "", "multiselect", "relaylist", "smtpRelayAccess", "", "", "smtpAllowRelayForPrivilegedIPRanges"))

            ' All three reported-address entries have an empty heading and default to "0": the
            ' block checkbox, the threshold and the expiration time in hours.
            AddSetting(lstSettings, New Setting("smtpBlockReportedIPAddresses", "", "dword", "smtproot", "Block Reported IPAddresses", "0", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpReportedIPAddressThreshold", "", "dword", "smtproot", "Reported IPAddress Threshold", "0", "text", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpReportedIPAddressExpiration", "", "dword", "smtproot", "Reported IPAddress Expiration Time", "0", "hours", "", "", "", "", ""))

            ' Instead of a root name, the location slot holds "SMTPLocalAuthSettingHandler". The
            ' value comes from the "inboundauthtoggle" select with default "0".
            AddSetting(lstSettings, New Setting("smtpRequireAuthenticationForLocalDelivery", "", "dword", "SMTPLocalAuthSettingHandler", "Require Authentication for Local Delivery", "0", "select", "inboundauthtoggle", "", "", "", ""))

            ' Each SMTP verb has its own checkbox under the "smtpcommands" location, with the verb
            ' itself as the title. Every verb from AUTH to QUIT defaults to "1".
            AddSetting(lstSettings, New Setting("smtpCommandAUTH", "SMTP Command", "dword", "smtpcommands", "AUTH", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpCommandHELO", "SMTP Command", "dword", "smtpcommands", "HELO", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpCommandEHLO", "SMTP Command", "dword", "smtpcommands", "EHLO", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpCommandMAIL", "SMTP Command", "dword", "smtpcommands", "MAIL", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpCommandRCPT", "SMTP Command", "dword", "smtpcommands", "RCPT", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpCommandNOOP", "SMTP Command", "dword", "smtpcommands", "NOOP", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpCommandTURN", "SMTP Command", "dword", "smtpcommands", "TURN", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpCommandEXPN", "SMTP Command", "dword", "smtpcommands", "EXPN", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpCommandVRFY", "SMTP Command", "dword", "smtpcommands", "VRFY", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpCommandSOML", "SMTP Command", "dword", "smtpcommands", "SOML", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpCommandSAML", "SMTP Command", "dword", "smtpcommands", "SAML", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpCommandSEND", "SMTP Command", "dword", "smtpcommands", "SEND", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpCommandRSET", "SMTP Command", "dword", "smtpcommands", "RSET", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpCommandHELP", "SMTP Command", "dword", "smtpcommands", "HELP", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpCommandDATA", "SMTP Command", "dword", "smtpcommands", "DATA", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpCommandQUIT", "SMTP Command", "dword", "smtpcommands", "QUIT", "1", "checkbox", "", "", "", "", ""))
            ' XCLIENT breaks the pattern of the verbs above. Its location is the smtproot prefix
            ' followed by the sub-path \Extensions\XCLIENT, its title is "Status", and it defaults
            ' to "0".
            AddSetting(lstSettings, New Setting("smtpCommandXCLIENT", "SMTP Command", "dword", "smtproot:\Extensions\XCLIENT", "Status", "0", "checkbox", "", "", "", "", ""))

            ' POP before SMTP is off by default under "authroot". It lists authPOPBeforeSMTPTime,
            ' which names it back and defaults to 30 with a plain "text" control and no unit word.
            AddSetting(lstSettings, New Setting("authPOPBeforeSMTP", "SMTP Relay", "dword", "authroot", "POP Before SMTP", "0", "checkbox", "", "", "", "authPOPBeforeSMTPTime", "smtpAllowSMTPRelay"))
            AddSetting(lstSettings, New Setting("authPOPBeforeSMTPTime", "System", "dword", "authroot", "POP Before SMTP Time", "30", "text", "", "", "", "", "authPOPBeforeSMTP"))

            AddSetting(lstSettings, New Setting("authDomainAliasStatus", "Authentication Domain Alias Status", "dword", "authroot", "Domain Aliases", "0", "checkbox", "", "", "", "", ""))

            ' Default access is "1" from "accesstoggle", and the tenth slot names
            ' smtpIPAccessAddresses. That list draws from "smtpaccesslist".
            AddSetting(lstSettings, New Setting("smtpIPAccess", "Default Access Authorization", "dword", "smtproot", "Default Access Authorization", "1", "select", "accesstoggle", "", "smtpIPAccessAddresses", "", ""))
            AddSetting(lstSettings, New Setting("smtpIPAccessAddresses", "SMTP Access", "", "unbound", "SMTP Access Exceptions", "", "multiselect", "smtpaccesslist", "", "", "", ""))

            ' TLS status has a location of its own, "smtpexttls", and defaults to "0".
            AddSetting(lstSettings, New Setting("smtpTLSStatus", "SMTP TLS", "dword", "smtpexttls", "Status", "0", "checkbox", "", "", "", "", ""))

            ' The three mechanism toggles share the "SMTPAuthProtocolEnabler" location, use the
            ' mechanism names as titles, and all default to "0".
            AddSetting(lstSettings, New Setting("smtpNTLMAuthStatus", "SMTP NTLM", "dword", "SMTPAuthProtocolEnabler", "NTLM", "0", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpCRAMMD5AuthStatus", "SMTP CRAM", "dword", "SMTPAuthProtocolEnabler", "CRAM-MD5", "0", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpPLAINAuthStatus", "SMTP CRAM", "dword", "SMTPAuthProtocolEnabler", "PLAIN", "0", "checkbox", "", "", "", "", ""))

            AddSetting(lstSettings, New Setting("smtpAuditOutbound", "Audit Outbound", "dword", "smtproot", "Audit Outbound", "0", "checkbox", "", "", "", "", ""))
            ' Forward-all is off by default and lists three keys, each naming it in its last slot.
            ' The outbound username and password entries also name smtpForwardAllOutboundEnabled
            ' in their last slot, so five entries point at this key.
            AddSetting(lstSettings, New Setting("smtpForwardAllOutboundEnabled", "SMTP Relay", "dword", "smtproot", "Forward All Outbound Enabled", "0", "checkbox", "", "", "", "smtpOutboundAuthenticationStatus smtpSmartHostProcessingMode smtpForwardAllOutboundHost", ""))
            AddSetting(lstSettings, New Setting("smtpOutboundAuthenticationStatus", "SMTP Relay", "dword", "smtproot", "Outbound Authentication Status", "0", "checkbox", "", "", "", "smtpOutboundUsername smtpOutboundPassword", "smtpForwardAllOutboundEnabled"))
            AddSetting(lstSettings, New Setting("smtpOutboundUsername", "SMTP Outbound Username", "regsz", "smtproot", "Outbound Username", "", "text", "", "", "", "", "smtpForwardAllOutboundEnabled"))
            AddSetting(lstSettings, New Setting("smtpOutboundPassword", "SMTP Outbound Password", "regsz", "smtproot", "Outbound Password", "", "password", "", "", "", "", "smtpForwardAllOutboundEnabled"))
            AddSetting(lstSettings, New Setting("smtpSmartHostProcessingMode", "SMTP Relay", "dword", "smtproot", "SmartHost Processing Mode", "0", "checkbox", "", "", "", "", "smtpForwardAllOutboundEnabled"))
            AddSetting(lstSettings, New Setting("smtpForwardAllOutboundHost", "SMTP Outbound Host", "regsz", "smtproot", "Forward All Outbound Host", "", "text", "", "", "", "", "smtpForwardAllOutboundEnabled"))

            ' Blocked addresses use the "unbound" multiselect shape with the
            ' "smtpblockedaddresslist" source and an empty default.
            AddSetting(lstSettings, New Setting("smtpBlockedAddresses", "SMTP Blocked Addresses", "", "unbound", "SMTP Blocked Addresses", "", "multiselect", "smtpblockedaddresslist", "", "", "", ""))
            ' The catch-all header checkbox lists the header-name entry, which names it back. The
            ' header name defaults to the literal "X-RCPT-TO".
            AddSetting(lstSettings, New Setting("smtpAlternateCatchAllHeaderEnabled", "SMTP Relay", "dword", "smtproot", "Alternate CatchAll Header Enabled", "0", "checkbox", "", "", "", "smtpAlternateCatchAllHeader", ""))
            AddSetting(lstSettings, New Setting("smtpAlternateCatchAllHeader", "SMTP Relay", "regsz", "smtproot", "Alternate CatchAll Header", "X-RCPT-TO", "text", "", "", "", "", "smtpAlternateCatchAllHeaderEnabled"))

            AddSetting(lstSettings, New Setting("smtpFixAuthenticatedSenderHeaders", "SMTP Relay", "dword", "smtproot", "Fix Authenticated Sender Headers", "1", "checkbox", "", "", "", "", ""))

            ' The receive-thread default of 32 matches the send-thread default of
            ' smtpMaximumSendThreads.
            AddSetting(lstSettings, New Setting("smtpMaximumRecvThreads", "SMTP Recv Threads", "dword", "smtproot", "Maximum Recv Threads", "32", "threads", "", "", "", "", ""))
            ' The inbound size is typed "regsz" under the smtproot\Extensions\DATA sub-path, while
            ' the outbound maximum is a "dword". Its default of 40960000 bytes is 40000 × 1024.
            AddSetting(lstSettings, New Setting("smtpSMTPInboundMessageSize", "SMTP Inbound Message Size", "regsz", "smtproot:\Extensions\DATA", "Data", "40960000", "bytes", "", "", "", "", ""))

            AddSetting(lstSettings, New Setting("smtpEnforceInboundMessageSize", "SMTP Relay", "dword", "smtproot", "Enforce Inbound Message Size", "0", "checkbox", "", "", "", "", ""))
            ' This restriction defaults to 300 and uses the "recipientsperhour" unit word. The
            ' same 300 appears as the default of smtpMaximumInboundRecipients and
            ' smtpInboundRecipientLimitThreshold.
            AddSetting(lstSettings, New Setting("smtpInboundMessageRestriction", "SMTP Inbound Message Restriction", "dword", "smtproot", "Inbound Message Restriction", "300", "recipientsperhour", "", "", "", "", ""))

            ' SPF is off by default and lists eight keys, and every one of them names
            ' smtpSPFEnabled in its last slot. The local policy and best-guess policy are empty
            ' "regsz" text entries, each placed beside its own status checkbox.
            AddSetting(lstSettings, New Setting("smtpSPFEnabled", "SPF Enabled", "dword", "smtproot", "SPF Enabled", "0", "checkbox", "", "", "", "smtpSPFAction smtpSPFUseTrustedForwarders smtpSPFAllowBackupMX smtpSPFPassLocalIPs smtpSPFLocalPolicyStatus smtpSPFLocalPolicy smtpSPFBestGuessStatus smtpSPFBestGuessPolicy", ""))
            AddSetting(lstSettings, New Setting("smtpSPFAction", "SPF Action", "dword", "smtproot", "SPF Action", "0", "checkbox", "", "", "", "", "smtpSPFEnabled"))
            AddSetting(lstSettings, New Setting("smtpSPFUseTrustedForwarders", "SPF Use Trusted Forwarders", "dword", "smtproot", "SPF Use Trusted Forwarders", "0", "checkbox", "", "", "", "", "smtpSPFEnabled"))
            AddSetting(lstSettings, New Setting("smtpSPFAllowBackupMX", "SPF Allow Backup MX", "dword", "smtproot", "SPF Allow Backup MX", "0", "checkbox", "", "", "", "", "smtpSPFEnabled"))
            ' Among the SPF entries, only this one defaults to "1". All the other SPF checkboxes
            ' default to "0".
            AddSetting(lstSettings, New Setting("smtpSPFPassLocalIPs", "SPF Pass Local IPs", "dword", "smtproot", "SPF Pass Local IPs", "1", "checkbox", "", "", "", "", "smtpSPFEnabled"))
            AddSetting(lstSettings, New Setting("smtpSPFLocalPolicyStatus", "SPF Local Policy Status", "dword", "smtproot", "SPF Local Policy Status", "0", "checkbox", "", "", "", "", "smtpSPFEnabled"))
            AddSetting(lstSettings, New Setting("smtpSPFLocalPolicy", "SPF Local Policy", "regsz", "smtproot", "SPF Local Policy", "", "text", "", "", "", "", "smtpSPFEnabled"))
            AddSetting(lstSettings, New Setting("smtpSPFBestGuessStatus", "SPF Best Guess Status", "dword", "smtproot", "SPF Best Guess Status", "0", "checkbox", "", "", "", "", "smtpSPFEnabled"))
            AddSetting(lstSettings, New Setting("smtpSPFBestGuessPolicy", "SPF Best Guess Policy", "regsz", "smtproot", "SPF Best Guess Policy", "", "text", "", "", "", "", "smtpSPFEnabled"))

            ' Every entry from here through the outbound failed-recipient threshold has an empty
            ' heading string. The anti-spoofing choice comes from the "spoofingtoggle" select with
            ' default "0".
            AddSetting(lstSettings, New Setting("smtpLocalSendersMustAuthenticate", "", "dword", "smtproot", "Local Senders Must Authenticate", "0", "select", "spoofingtoggle", "", "", "", ""))

            AddSetting(lstSettings, New Setting("smtpHideHeaderAddresses", "", "dword", "smtproot", "Hide Header Addresses", "0", "checkbox", "", "", "", "", ""))
            ' The scramble select draws from "scrambleoptions" and lists smtpWelcomeMessage, which
            ' names it back. The welcome text defaults to empty.
            AddSetting(lstSettings, New Setting("smtpScrambleWelcomeEnabled", "", "dword", "smtproot", "Scramble Welcome Enabled", "0", "select", "scrambleoptions", "", "", "smtpWelcomeMessage", ""))
            AddSetting(lstSettings, New Setting("smtpWelcomeMessage", "", "regsz", "smtproot", "Welcome Message", "", "text", "", "", "", "", "smtpScrambleWelcomeEnabled"))
            AddSetting(lstSettings, New Setting("smtpResolveSenderDomain", "", "dword", "smtproot", "Resolve Sender Domain", "0", "checkbox", "", "", "", "", ""))

            AddSetting(lstSettings, New Setting("smtpSenderMustBeValid", "", "dword", "smtproot", "Sender must be valid", "0", "checkbox", "", "", "", "", ""))

            AddSetting(lstSettings, New Setting("smtpAllowDomainLiterals", "", "dword", "smtproot", "Allow Domain Literals", "0", "checkbox", "", "", "", "", ""))

            AddSetting(lstSettings, New Setting("smtpDisableCatchAlls", "", "dword", "smtproot", "Disable CatchAlls", "0", "checkbox", "", "", "", "", ""))
            ' The maximum number of conversation errors defaults to 15 and uses a plain "text"
            ' control with no unit word.
            AddSetting(lstSettings, New Setting("smtpMaximumConversationErrors", "", "dword", "smtproot", "Maximum Conversation Errors", "15", "text", "", "", "", "", ""))

            AddSetting(lstSettings, New Setting("smtpAutobanIPAddressesEnabled", "", "dword", "smtproot", "Autoban IP Addresses Enabled", "0", "checkbox", "", "", "", "", ""))
            ' Requiring PTR is a select over "ptrtoggle" rather than a checkbox, and it defaults
            ' to "0".
            AddSetting(lstSettings, New Setting("smtpRequirePTR", "", "dword", "smtproot", "Require PTR", "0", "select", "ptrtoggle", "", "", "", ""))

            ' Recipient limits are enforced by default ("1"). This entry lists
            ' smtpMaximumInboundRecipients, which names it back and defaults to 300.
            AddSetting(lstSettings, New Setting("smtpEnforceInboundRecipientLimits", "", "dword", "smtproot", "Enforce Inbound Recipient Limits", "1", "checkbox", "", "", "", "smtpMaximumInboundRecipients", ""))
            AddSetting(lstSettings, New Setting("smtpMaximumInboundRecipients", "", "dword", "smtproot", "Maximum Inbound Recipients", "300", "text", "", "", "", "", "smtpEnforceInboundRecipientLimits"))

            AddSetting(lstSettings, New Setting("smtpWhitelistOutboundIPAddresses", "", "dword", "smtproot", "Whitelist Outbound IPAddresses", "0", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpIPWhiteListingStatus", "", "dword", "smtproot", "IP White Listing Status", "0", "checkbox", "", "", "", "", ""))

            ' Each threshold names its enabling checkbox in its last slot. Both checkboxes default
            ' to "0", and the thresholds default to 300 inbound and 20 outbound failed.
            AddSetting(lstSettings, New Setting("smtpInboundRecipientLimitThresholdEnabled", "", "dword", "smtproot", "Restrict Inbound Message", "0", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpInboundRecipientLimitThreshold", "", "dword", "smtproot", "Inbound Message Restriction", "300", "text", "", "", "", "", "smtpInboundRecipientLimitThresholdEnabled"))
            AddSetting(lstSettings, New Setting("smtpOutboundFailedRecipientLimitThresholdEnabled", "", "dword", "smtproot", "Restrict Outbound Failed Recipient", "0", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("smtpOutboundFailedRecipientLimitThreshold", "", "dword", "smtproot", "Outbound Failed Recipient Restriction", "20", "text", "", "", "", "", "smtpOutboundFailedRecipientLimitThresholdEnabled"))

            ' The five system directories share the "root" location, an empty default, the "path"
            ' control and sPathLock in the eighth slot.
            AddSetting(lstSettings, New Setting("sysBadMailDirectory", "System", "regsz", "root", "Bad Mail Directory", "", "path", sPathLock, "", "", "", ""))
            AddSetting(lstSettings, New Setting("sysConfigurationDirectory", "System", "regsz", "root", "Configuration Directory", "", "path", sPathLock, "", "", "", ""))
            AddSetting(lstSettings, New Setting("sysSpamDirectory", "System", "regsz", "root", "Spam Directory", "", "path", sPathLock, "", "", "", ""))
            AddSetting(lstSettings, New Setting("sysDataDirectory", "System", "regsz", "root", "Data Directory", "", "path", sPathLock, "", "", "", ""))
            AddSetting(lstSettings, New Setting("sysMailRoot", "System", "regsz", "root", "Mail Root", "", "path", sPathLock, "", "", "", ""))

            AddSetting(lstSettings, New Setting("sysCreateEmailsforAllDomains", "System", "dword", "root", "Create Emails for All Domains", "1", "checkbox", "", "", "", "", ""))

            ' GeoIP is off by default and lists three keys containing hyphens, each of which names
            ' it back. Those three use the "global" location. The restriction checklist draws from
            ' "countries" and names sysGeo-Login-RestrictionType in its ninth slot.
            AddSetting(lstSettings, New Setting("sysGeoIPEnabled", "System", "dword", "root", "GeoIP Enabled", "0", "checkbox", "", "", "", "sysGeo-Login-Mode sysGeo-Login-RestrictionType sysGeo-Login-Restriction", ""))
            AddSetting(lstSettings, New Setting("sysGeo-Login-Mode", "System", "dword", "global", "Geo-Login-Mode", "1", "select", "globalscoperestiction", "", "", "", "sysGeoIPEnabled"))
            ' This "dword" entry has the word "Blacklist" as its default rather than a digit, and
            ' it draws from the "countryauthpolicymode" select.
            AddSetting(lstSettings, New Setting("sysGeo-Login-RestrictionType", "System", "dword", "global", "Geo-Login-RestrictionType", "Blacklist", "select", "countryauthpolicymode", "", "", "", "sysGeoIPEnabled"))
            AddSetting(lstSettings, New Setting("sysGeo-Login-Restriction", "System", "", "global", "Geo-Login-Restriction", "", "checklist", "countries", "sysGeo-Login-RestrictionType", "", "", "sysGeoIPEnabled"))
            AddSetting(lstSettings, New Setting("sysIPv6Status", "System", "dword", "root", "IPv6 Status", "1", "checkbox", "", "", "", "", ""))

            AddSetting(lstSettings, New Setting("sysProvisioningStatus", "System", "dword", "root", "Provisioning Status", "0", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("sysDefaultTarpitPeriod", "System", "dword", "root", "DefaultTarpitPeriod", "3600", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("sysSkinCatalogueEnabled", "System", "dword", "root", "Skin Catalogue Enabled", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("sysSpamStatsEnabled", "System", "dword", "root", "Spam Stats Enabled", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("sysSystemMessagesEnabled", "System", "dword", "root", "System Messages Enabled", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("sysWebServices", "System", "dword", "root", "Web Services", "0", "checkbox", "", "", "", "", ""))

            ' Both iOS configuration toggles default to "1" under "root", and they have no key
            ' link between them.
            AddSetting(lstSettings, New Setting("sysIOSAutoDetectEnabled", "System", "dword", "root", "iPhone Automatic Configuration AutoDetection Enabled", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("sysIOSAutoConfigEnabled", "System", "dword", "root", "iPhone Automatic Configuration Enabled", "1", "checkbox", "", "", "", "", ""))
            ' The default post office checkbox lists sysDefaultPostoffice, which names it back,
            ' draws from "postoffices" and has an empty default.
            AddSetting(lstSettings, New Setting("sysDefaultPostofficeEnabled", "System", "dword", "authroot", "Default Account Enabled", "0", "checkbox", "", "", "", "sysDefaultPostoffice", ""))
            AddSetting(lstSettings, New Setting("sysDefaultPostoffice", "System", "regsz", "authroot", "Default Account", "", "select", "postoffices", "", "", "", "sysDefaultPostofficeEnabled"))

            AddSetting(lstSettings, New Setting("sysSignUpStatus", "System Signup", "dword", "root", "SignUp Status", "0", "checkbox", "", "", "", "", ""))

            ' Both binding modes use the "root:\Bindings" sub-path and default to "0".
            AddSetting(lstSettings, New Setting("sysAccountBindingMode", "System", "dword", "root:\Bindings", "Account Binding Mode", "0", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("sysOutboundBindingMode", "System", "dword", "root:\Bindings", "Outbound Binding Mode", "0", "checkbox", "", "", "", "", ""))

            ' The lockout mode lists sysAuthLockoutValue. The value (default 3) and the time
            ' (default 3600) both name the mode in their last slot.
            AddSetting(lstSettings, New Setting("sysAuthLockoutMode", "System", "dword", "authroot", "Auth Lockout Mode", "0", "checkbox", "", "", "", "sysAuthLockoutValue", ""))
            AddSetting(lstSettings, New Setting("sysAuthLockoutValue", "System", "dword", "authroot", "Auth Lockout Value", "3", "text", "", "", "", "", "sysAuthLockoutMode"))
            AddSetting(lstSettings, New Setting("sysAuthLockoutTime", "System", "dword", "authroot", "Auth Lockout Time", "3600", "text", "", "", "", "", "sysAuthLockoutMode"))

            ' The policy status is off by default. The five policy entries below each name it
            ' back, and the minimum password length defaults to 6.
            AddSetting(lstSettings, New Setting("sysAuthPolicyStatus", "System", "dword", "authroot", "Auth Policy Status", "0", "checkbox", "", "", "", "sysPasswordPolicyContainsLetter sysPasswordPolicyContainsNumeric sysPasswordPolicyContainsSymbol sysPasswordPolicyMixedCase, sysMinimumPasswordLength", ""))
            AddSetting(lstSettings, New Setting("sysPasswordPolicyContainsLetter", "System", "dword", "authroot", "Password Policy Contains Letter", "0", "checkbox", "", "", "", "", "sysAuthPolicyStatus"))
            AddSetting(lstSettings, New Setting("sysPasswordPolicyContainsNumeric", "System", "dword", "authroot", "Password Policy Contains Numeric", "0", "checkbox", "", "", "", "", "sysAuthPolicyStatus"))
            AddSetting(lstSettings, New Setting("sysPasswordPolicyContainsSymbol", "System", "dword", "authroot", "Password Policy Contains Symbol", "0", "checkbox", "", "", "", "", "sysAuthPolicyStatus"))
            AddSetting(lstSettings, New Setting("sysPasswordPolicyMixedCase", "System", "dword", "authroot", "Password Policy Mixed Case", "0", "checkbox", "", "", "", "", "sysAuthPolicyStatus"))
            AddSetting(lstSettings, New Setting("sysMinimumPasswordLength", "System", "dword", "authroot", "Minimum Password Length", "6", "text", "", "", "", "", "sysAuthPolicyStatus"))
            AddSetting(lstSettings, New Setting("sysValidateCountry", "System", "dword", "authroot", "Validate Country", "0", "checkbox", "", "", "", "", ""))

            ' Retrieval logging repeats the SMTP logging layout under "retrievalroot", with the
            ' same defaults: debug level 5, activity and W3C logging "1", and rollover "1". The
            ' debug checkbox lists three keys.
            AddSetting(lstSettings, New Setting("retrievalDebugEnabled", "retrieval Logging", "dword", "retrievalroot", "Debug Enabled", "1", "checkbox", "", "", "", "retrievalDebugLogFileDirectory retrievalDebugLogLevel retrievalPreLogInboundRequests", ""))
            AddSetting(lstSettings, New Setting("retrievalDebugLogLevel", "retrieval Logging", "dword", "retrievalroot", "Debug Logging Level", "5", "select", "logLevel", "", "", "", ""))
            AddSetting(lstSettings, New Setting("retrievalDebugLogFileDirectory", "retrieval Logging", "regsz", "retrievalroot", "Debug Log File Directory", "", "path", sPathLock, "", "", "", ""))

            AddSetting(lstSettings, New Setting("retrievalActivityLogEnabled", "retrieval Logging", "dword", "retrievalroot", "Activity Log Enabled", "1", "select", "logSetting", "", "", "", ""))
            AddSetting(lstSettings, New Setting("retrievalActivityLogDirectory", "retrieval Logging", "regsz", "retrievalroot", "Activity Log Directory", "", "path", sPathLock, "", "", "retrievalActivityLogDirectory", ""))

            AddSetting(lstSettings, New Setting("retrievalW3CLoggingEnabled", "retrieval Logging", "dword", "retrievalroot", "W3C Logging Enabled", "1", "select", "logSetting", "", "", "retrievalW3CLoggingDirectory retrievalW3CLoggingRolloverFrequency", ""))
            AddSetting(lstSettings, New Setting("retrievalW3CLoggingRolloverFrequency", "retrieval Logging", "dword", "retrievalroot", "W3C Logging Rollover Frequency", "1", "select", "logRollover", "", "", "", ""))
            AddSetting(lstSettings, New Setting("retrievalW3CLoggingDirectory", "retrieval Logging", "regsz", "retrievalroot", "W3C Logging Directory", "", "path", sPathLock, "", "", "", ""))

            ' The retrieval timing entries mix units. The poll interval is 10 seconds, while the
            ' two pauses are 100 and 500 milliseconds.
            AddSetting(lstSettings, New Setting("retrievalPollInterval", "", "dword", "retrievalroot", "Poll Interval", "10", "seconds", "", "", "", "", ""))
            ' The retrieval service defaults to 12 threads, fewer than the 32 set for SMTP send
            ' and receive. Email history is kept for 60 days.
            AddSetting(lstSettings, New Setting("retrievalMaximumThreads", "", "dword", "retrievalroot", "Maximum Threads", "12", "threads", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("retrievalEmailHistoryRetention", "", "dword", "retrievalroot", "Days to keep email history", "60", "days", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("retrievalEnabled", "", "dword", "retrievalroot", "Enabled", "1", "checkbox", "", "", "", "", ""))
            ' Retrieval has its own IPv6 toggle, defaulting to "1", separate from smtpIPV6 and
            ' sysIPv6Status.
            AddSetting(lstSettings, New Setting("retrievalIPv6Status", "", "dword", "retrievalroot", "IPv6 Status", "1", "checkbox", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("retrievalPostPickupDelay", "", "dword", "retrievalroot", "Post Pickup Delay", "100", "milliseconds", "", "", "", "", ""))
            AddSetting(lstSettings, New Setting("retrievalPostRetrieveMessageWait", "", "dword", "retrievalroot", "Post Retrieve Message Wait", "500", "milliseconds", "", "", "", "", ""))
        End Sub
    End Class
End Namespace
