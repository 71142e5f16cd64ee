' Builds setting definitions for four areas (mail filters, the MTA, ActiveSync and the postoffice
' connector) by constructing one Setting per entry and handing it to AddSetting along with the
' caller's list. Each Setting takes its arguments by position: a key, a group label, an empty,
' "dword" or "regsz" tag, a root name, display text, a default string, a control or unit kind,
' then an optional source name. Related entries are linked by key strings. An enabling entry lists
' the keys it governs, space-separated, in its eleventh argument, and a dependent entry names its
' controlling key in its twelfth.
Imports PriraTo.Core.Contracts
Imports CylaTia.Core.Configuration

Namespace Administration
  Partial Public Class Settings

    ''' <summary>
    ''' The list is passed ByRef, but none of these subs reassigns it. Entries reach the caller only
    ''' through the list object that AddSetting receives.
    ''' </summary>
    Public Shared Sub AddFilterSettings(ByRef lstSettings As List(Of KeyValuePair(Of String, Setting)))
      ' Every filter entry leaves the third argument empty and passes "unbound" as the root name.
      ' The MTA, ActiveSync and postoffice subs instead pair "dword" or "regsz" with a named root.
      AddSetting(lstSettings, New Setting("globalFilters", "General", "", "unbound", "Global Filters", "", "datatable", "globalfilterstable"))
      AddSetting(lstSettings, New Setting("filterCriteria", "General", "", "unbound", "Filter Criteria", "", "datatable", "filtercriteriatable"))
      AddSetting(lstSettings, New Setting("filterActions", "General", "", "unbound", "Filter Actions", "", "datatable", "filteractionstable"))
      ' The first five entries sit in the "General" group with "datatable" or "object" kinds. The
      ' entries from here on sit in "System".
      AddSetting(lstSettings, New Setting("filterRule", "General", "", "unbound", "Filter Rule", "", "object", "filterRule"))
      AddSetting(lstSettings, New Setting("filterTask", "General", "", "unbound", "Filter Task", "", "object", "filterTask"))

      ' For "select" entries, the eighth argument names the list that supplies the choices, such
      ' as "postoffices" or "spflist".
      AddSetting(lstSettings, New Setting("filterRulePostoffice", "System", "", "unbound", "Postoffice", "", "select", "postoffices"))
      AddSetting(lstSettings, New Setting("filterRulePriority", "System", "", "unbound", "Priority", "", "select", "prioritylist"))
      AddSetting(lstSettings, New Setting("filterRuleCountry", "System", "", "unbound", "Counties", "", "select", "countries"))
      AddSetting(lstSettings, New Setting("filterRuleConnector", "System", "", "unbound", "Connectors", "", "select", "connectors"))
      AddSetting(lstSettings, New Setting("filterRuleSPF", "System", "", "unbound", "SPF Result", "", "select", "spflist"))
      AddSetting(lstSettings, New Setting("filterRuleDKIM", "System", "", "unbound", "DKIM Result", "", "select", "dkimlist"))
      ' Plain "text" entries omit the eighth argument. Of the text entries, only filterTaskAddress
      ' passes one ("emailaddress").
      AddSetting(lstSettings, New Setting("filterRuleSize", "System", "", "unbound", "Size", "", "text"))
      AddSetting(lstSettings, New Setting("filterRuleSpamProbability", "System", "", "unbound", "Spam Probability", "", "text"))
      AddSetting(lstSettings, New Setting("filterRuleIP", "System", "", "unbound", "IP Address", "", "text"))

      ' filterCriteriaScript uses the "script" kind with "Filterscript" as its source.
      AddSetting(lstSettings, New Setting("filterCriteriaType", "System", "", "unbound", "Criteria Type", "", "select", "criteriatype"))
      AddSetting(lstSettings, New Setting("filterCriteriaScript", "System", "", "unbound", "Script", "", "script", "Filterscript"))

      ' The task entries that follow hold the inputs for the individual filter actions chosen
      ' through filteractionlist.
      AddSetting(lstSettings, New Setting("filterTaskType", "System", "", "unbound", "Filter Actions", "", "select", "filteractionlist"))
      AddSetting(lstSettings, New Setting("filterTaskAddress", "System", "", "unbound", "Email Address", "", "text", "emailaddress"))
      AddSetting(lstSettings, New Setting("filterTaskMessageText", "System", "", "unbound", "Message Text", "", "Filterscript"))
      AddSetting(lstSettings, New Setting("filterTaskMessageTemplate", "System", "", "unbound", "Template", "", "select", "messagetemplates"))
      AddSetting(lstSettings, New Setting("filterUseTemplate", "System", "", "unbound", "Use Template", "", "checkbox"))
      AddSetting(lstSettings, New Setting("filterTaskExecuteCommand", "System", "", "unbound", "Command", "", "text"))
      AddSetting(lstSettings, New Setting("filterTaskExecuteParameters", "System", "", "unbound", "Parameters", "", "text"))
      AddSetting(lstSettings, New Setting("filterTaskHeaderName", "System", "", "unbound", "Header Name", "", "text"))
      AddSetting(lstSettings, New Setting("filterTaskHeaderValue", "System", "", "unbound", "Header Value", "", "text"))
      AddSetting(lstSettings, New Setting("filterTaskSubjectPrefix", "System", "", "unbound", "Subject Prefix", "", "text"))
      AddSetting(lstSettings, New Setting("filterTaskFolder", "System", "", "unbound", "Folder", "", "text"))
    End Sub


    ''' <summary>
    ''' Every MTA entry uses the "mtaroot" root. Each "dword" entry carries a numeric default
    ''' string, and each "regsz" entry carries an empty one.
    ''' </summary>
    Public Shared Sub AddMTASettings(ByRef lstSettings As List(Of KeyValuePair(Of String, Setting)))
      ' The key list in the eleventh argument ties the debug directory, level and the remaining
      ' named key to this checkbox. The list is split on spaces, so keys must not contain spaces.
      AddSetting(lstSettings, New Setting("mtaDebugEnabled", "", "dword", "mtaroot", "Debug Enabled", "1", "checkbox", , , , _
                                          "mtaDebugLogFileDirectory mtaDebugLogLevel mtaPreLogInboundRequests"))

      AddSetting(lstSettings, New Setting("mtaDebugLogLevel", "", "dword", "mtaroot", "Debug Logging Level", "5", "select", "logLevel"))
      ' Both MTA log directory entries pass the shared sPathLock value as their eighth argument.
      AddSetting(lstSettings, New Setting("mtaDebugLogFileDirectory", "", "regsz", "mtaroot", "Debug Log File Directory", "", "path", sPathLock))


      ' The activity log switch is a "select" drawing on "logSetting" rather than a checkbox. The
      ' same pattern appears in the postoffice group.
      AddSetting(lstSettings, New Setting("mtaActivityLogEnabled", "", "dword", "mtaroot", "Activity Log Enabled", "1", "select", "logSetting"))
      AddSetting(lstSettings, New Setting("mtaActivityLogDirectory", "", "regsz", "mtaroot", "Activity Log Directory", "", "path", sPathLock, , ,
                                          "mtaActivityLogDirectory"))

      ' Numeric entries here name a unit in the seventh argument where other entries name a
      ' control: "3" with "hours", "32" with "threads".
      AddSetting(lstSettings, New Setting("mtaInboundCommandMessageMaxDeliverTime", "", "dword", "mtaroot", "Inbound Command Message Max Deliver Time", _
                                          "3", "hours"))
      AddSetting(lstSettings, New Setting("mtaMaximumTransferThreads", "", "dword", "mtaroot", "Maximum Transfer Threads", _
                                          "32", "threads"))

      AddSetting(lstSettings, New Setting("mtaPickupEventEnabled", "", "dword", "mtaroot", "Pickup Event Enabled", _
                                          "0", "checkbox", , , , _
                                            "mtaPickupEventCommand mtaPickupEventTimeout"))
      ' This entry and the command entry both name mtaPickupEventEnabled in the twelfth argument.
      ' They mirror the two keys listed in the enabling entry's eleventh argument. With
      ' "milliseconds", the default "60000" works out to 60 seconds.
      AddSetting(lstSettings, New Setting("mtaPickupEventTimeout", "", "dword", "mtaroot", "Pickup Event Timeout", "60000", "milliseconds", , , , , _
                   "mtaPickupEventEnabled"))
      AddSetting(lstSettings, New Setting("mtaPickupEventCommand", "", "regsz", "mtaroot", "Pickup Event Command", "", "commandpath", , , , , _
                                          "mtaPickupEventEnabled"))
    End Sub


    ''' <summary>
    ''' Every ActiveSync entry uses the "root" root and an empty group label.
    ''' </summary>
    Public Shared Sub AddEASSettings(ByRef lstSettings As List(Of KeyValuePair(Of String, Setting)))

      AddSetting(lstSettings, New Setting("easStatus", "", "dword", "root", "ActiveSync", "1", "checkbox"))

      ' easDebug and easDebugPath form a two-way link. This checkbox lists easDebugPath as a
      ' governed key, and the path entry names easDebug back as its controller.
      AddSetting(lstSettings, New Setting("easDebug", "", "dword", "root", "ActiveSync Debug", "0", "checkbox", , , , _
                                  "easDebugPath"))


      AddSetting(lstSettings, New Setting("easDebugPath", "", "regsz", "root", "ActiveSync Debug Path", "", "path", , , , , _
                                                              "easDebug"))

      AddSetting(lstSettings, New Setting("easDebugFilter", "", "regsz", "root", "ActiveSync Debug Filter", _
                                          "", "text"))
      ' The filter mode is a "select" over "easDebugFilters" with default "0", while the filter
      ' text itself is a free-form "regsz" string.
      AddSetting(lstSettings, New Setting("easDebugFilterMode", "", "dword", "root", "ActiveSync Debug Filter Mode", _
                                                                    "0", "select", "easDebugFilters"))

      ' The unit kind here is "changes", so the default allows 512 per window.
      AddSetting(lstSettings, New Setting("easMaxWindowSize", "", "dword", "root", "ActiveSync Maximum Window Size", _
                                    "512", "changes"))
    End Sub

    ''' <summary>
    ''' Every postoffice entry uses the "poroot" root. Only the first five, the logging entries,
    ''' carry the "Postoffice Logging" group label; the rest leave it empty.
    ''' </summary>
    Public Shared Sub AddPostofficeConnectorSettings(ByRef lstSettings As List(Of KeyValuePair(Of String, Setting)))


      ' The trailing line continuation starts with a comma, so the key list still lands in the
      ' eleventh argument, matching mtaDebugEnabled.
      AddSetting(lstSettings, New Setting("pocDebugEnabled", "Postoffice Logging", "dword", "poroot", "Debug Enabled", "1", "checkbox", , , _
                                          , "pocDebugLogFileDirectory pocDebugLogLevel"))

      AddSetting(lstSettings, New Setting("pocDebugLogLevel", "Postoffice Logging", "dword", "poroot", "Debug Logging Level", "5", "select", "logLevel"))
      AddSetting(lstSettings, New Setting("pocDebugLogFileDirectory", "Postoffice Logging", "regsz", "poroot", "Debug Log File Directory", "", "path", sPathLock))


      AddSetting(lstSettings, New Setting("pocActivityLogEnabled", "Postoffice Logging", "dword", "poroot", "Activity Log Enabled", "1", "select", "logSetting"))
      ' This passes sPathLock in the eighth argument and its own key in the eleventh, the same
      ' layout as mtaActivityLogDirectory.
      AddSetting(lstSettings, New Setting("pocActivityLogDirectory", "Postoffice Logging", "regsz", "poroot", "Activity Log Directory", "", "path", sPathLock, , , _
                "pocActivityLogDirectory"))

      AddSetting(lstSettings, New Setting("pocEnabled", "", "dword", "poroot", "Enabled", _
      "1", "checkbox"))
      ' Default timing values pair a number with a unit kind: "10" seconds between polls and "100"
      ' milliseconds after pickup.
      AddSetting(lstSettings, New Setting("pocPollInterval", "", "dword", "poroot", "Poll Interval", _
                                          "10", "seconds"))
      AddSetting(lstSettings, New Setting("pocPostPickupDelay", "", "dword", "poroot", "Post Pickup Delay", _
                                          "100", "milliseconds"))
      AddSetting(lstSettings, New Setting("pocAutoRespondersEnabled", "", "dword", "poroot", "Auto Responders Enabled", _
                                                "1", "checkbox"))


      ' Several postoffice behaviours are "select" entries backed by a named option list such as
      ' "poautoresponderoptions" or "quotacalcoptions". Their defaults of "0" or "1" are option
      ' values from those lists.
      AddSetting(lstSettings, New Setting("pocAutoResponderReplyMode", "", "dword", "poroot", "Auto Responder Reply Mode", "1", "select", "poautoresponderoptions"))
      AddSetting(lstSettings, New Setting("pocPostmasterReceivesMailWhenQuotaExceeded", "", "dword", "poroot", "Postmaster Receives Mail When Quota Exceeded", _
                                                                                    "0", "select", "poquotaoptions"))
      AddSetting(lstSettings, New Setting("pocQuotaEnumerationMode", "", "dword", "poroot", "Quota Enumeration Mode", _
"1", "select", "quotacalcoptions"))
      ' The mailbox size limit is a "dword" shown as plain "text", with a default of "100000" and
      ' no unit kind.
      AddSetting(lstSettings, New Setting("pocSystemDefaultMailboxSizeLimit", "", "dword", "poroot", "System Default Mailbox Size Limit", _
"100000", "text"))
      ' Thread and delay tuning uses the same number-plus-unit pattern: 10 "threads" and 50
      ' "milliseconds".
      AddSetting(lstSettings, New Setting("pocMaximumPickupThreads", "", "dword", "poroot", "Maximum Pickup Threads", "10", "threads"))
      AddSetting(lstSettings, New Setting("pocPostDeliveryThreadCreationDelay", "", "dword", "poroot", "Post Delivery Thread Creation Delay", _
                                          "50", "milliseconds"))
      AddSetting(lstSettings, New Setting("pocProcessMailboxEvents", "", "dword", "poroot", "Process Mailbox Events", _
        "1", "checkbox"))
      ' The drop event timeout default "60000" matches the MTA pickup event timeout of 60 seconds.
      AddSetting(lstSettings, New Setting("pocMailboxDropEventCommandTimeOut", "", "dword", "poroot", "Mailbox Drop Event Command TimeOut", _
                                          "60000", "milliseconds"))
      AddSetting(lstSettings, New Setting("pocProcessMailboxSpamFilters", "", "dword", "poroot", "Process Mailbox Spam Filters", _
          "1", "checkbox"))
      AddSetting(lstSettings, New Setting("pocProcessMailboxRules", "", "dword", "poroot", "Process Mailbox Rules", _
        "1", "checkbox"))
      AddSetting(lstSettings, New Setting("pocNoNDRGeneration", "", "dword", "poroot", "No NDR Generation", _
                                            "0", "select", "pondroptions"))
      AddSetting(lstSettings, New Setting("pocForceRemailing", "", "dword", "poroot", "Force Remailing", _
                                          "0", "select", "porediroptions"))
      AddSetting(lstSettings, New Setting("pocQuotaExceededNotificationMode", "", "dword", "poroot", "Quota Exceeded Notification Mode", "1", "select", _
                                          "quotanotifyoptions"))
      ' This checkbox defaults to "0", unlike the other postoffice checkboxes, which default to
      ' "1".
      AddSetting(lstSettings, New Setting("pocDeliveryEventAlways", "", "dword", "poroot", "Delivery Event Always", _
        "0", "checkbox"))
    End Sub

  End Class
End Namespace
