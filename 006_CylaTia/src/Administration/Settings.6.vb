' Declares the mailing-list and domain settings by building one Setting object per option and
' passing each one to AddSetting along with the caller's list. AddListSettings covers list options
' and AddDomainSettings covers domain options. Both are shared, keep no state of their own and
' only append through AddSetting, so either can be called first. Every entry gives a key with a
' "list" or "domain" prefix, a group name, a value kind of "dword" or "regsz", a lowercase group
' tag, a field name and a control kind, and the remaining arguments are empty.
Namespace Administration
Partial Public Class Settings

    ''' <summary>
    ''' Hands every list-level setting to AddSetting in the order written. The list is passed ByRef
    ''' but only AddSetting touches it here, so that method alone decides how keys and duplicates
    ''' end up in lstSettings.
    ''' </summary>
    Public Shared Sub AddListSettings(ByRef lstSettings As List(Of KeyValuePair(Of String, Setting)))
        ' Argument order in each call is key, group "List", value kind, tag "list", field name, an
        ' empty slot, control kind, then five empty slots. Every "checkbox" entry in this file
        ' uses "dword". "dword" also appears with "text" for numeric modes and sizes such as
        ' listPostingMode and listMaxMessageSize.
        AddSetting(lstSettings, New Setting("listListType", "List", "dword", "list", "ListType", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listListStatus", "List", "dword", "list", "Status", "", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listDescription", "List", "regsz", "list", "Description", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listHeaderAnnotationStatus", "List", "dword", "list", "HeaderMessageFileStatus", "", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listHeaderAnnotation", "List", "regsz", "list", "HeaderMessageFile", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listFooterAnnotationStatus", "List", "dword", "list", "FooterMessageFileStatus", "", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listFooterAnnotation", "List", "regsz", "list", "FooterMessageFile", "", "text", "", "", "", "", ""))
        ' listModeratorAddress and listListAddress share the field name "EMailAddress" and the
        ' "sysaddress" control, so only their keys tell them apart. Editing one entry's field name
        ' leaves the other unchanged.
        AddSetting(lstSettings, New Setting("listModeratorAddress", "List", "regsz", "list", "EMailAddress", "", "sysaddress", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listListAddress", "List", "regsz", "list", "EMailAddress", "", "sysaddress", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listSubscribeMessageFileStatus", "List", "dword", "list", "SubscribeMessageFileStatus", "", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listSubscribeMessageFile", "List", "regsz", "list", "SubscribeMessageFile", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listUnsubscribeMessageFileStatus", "List", "dword", "list", "UnsubscribeMessageFileStatus", "", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listUnsubscribeMessageFile", "List", "regsz", "list", "UnsubscribeMessageFile", "", "text", "", "", "", "", ""))
        ' Each optional text is a pair: a "regsz" value beside a "dword" Status checkbox. The
        ' order within a pair is not fixed; listSubjectSuffixStatus precedes listSubjectSuffix,
        ' while listSubjectPrefix precedes listSubjectPrefixStatus.
        AddSetting(lstSettings, New Setting("listSubjectSuffixStatus", "List", "dword", "list", "SubjectSuffixStatus", "", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listSubjectSuffix", "List", "regsz", "list", "SubjectSuffix", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listSubjectPrefix", "List", "regsz", "list", "SubjectPrefix", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listSubjectPrefixStatus", "List", "dword", "list", "SubjectPrefixStatus", "", "checkbox", "", "", "", "", ""))
        ' listOwner is the third "sysaddress" entry and is a "regsz" string, like the two address
        ' settings above.
        AddSetting(lstSettings, New Setting("listOwner", "List", "regsz", "list", "Owner", "", "sysaddress", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listHelpFileStatus", "List", "dword", "list", "HelpFileStatus", "", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listHelpMessageFile", "List", "regsz", "list", "HelpMessageFile", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listRemovalMessageFile", "List", "regsz", "list", "RemovalMessageFile", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listRemovalMessageFileStatus", "List", "dword", "list", "RemovalMessageFileStatus", "", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listPostingMode", "List", "dword", "list", "PostingMode", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listMaxMessageSize", "List", "dword", "list", "MaxMessageSize", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listReplyToMode", "List", "dword", "list", "ReplyToMode", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listDigestMailbox", "List", "regsz", "list", "DigestMailbox", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listDigestMode", "List", "dword", "list", "DigestMode", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listPassword", "List", "regsz", "list", "Password", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listAuthenticationMode", "List", "dword", "list", "AuthenticationMode", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listSubScriptionMode", "List", "dword", "list", "SubScriptionMode", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listFromAddressMode", "List", "dword", "list", "FromAddressMode", "", "text", "", "", "", "", ""))
        ' The digest scheduling entries all use a "dword" value with the "text" control, including
        ' listDigestSchedulingStatus, whereas the Status settings above use "checkbox".
        AddSetting(lstSettings, New Setting("listDigestSchedulingInterval", "List", "dword", "list", "DigestSchedulingInterval", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listDigestSchedulingMode", "List", "dword", "list", "DigestSchedulingMode", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listDigestSchedulingStatus", "List", "dword", "list", "DigestSchedulingStatus", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listDigestMessageSeparationMode", "List", "dword", "list", "DigestMessageSeparationMode", "", "text", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("listDigestAttachmentMode", "List", "dword", "list", "DigestAttachmentMode", "", "text", "", "", "", "", ""))
    End Sub

    ''' <summary>
    ''' Hands the three domain-level settings to AddSetting the same way, with group "Domain" and
    ''' tag "domain".
    ''' </summary>
    Public Shared Sub AddDomainSettings(ByRef lstSettings As List(Of KeyValuePair(Of String, Setting)))
        AddSetting(lstSettings, New Setting("domainStatus", "Domain", "dword", "domain", "Status", "", "checkbox", "", "", "", "", ""))
        AddSetting(lstSettings, New Setting("domainRedirectionStatus", "Domain", "dword", "domain", "DomainRedirectionStatus", "", "checkbox", "", "", "", "", ""))
        ' This is the only "hostlist" control in the file; it holds a "regsz" string and sits next
        ' to the DomainRedirectionStatus checkbox.
        AddSetting(lstSettings, New Setting("domainRedirectionHosts", "Domain", "regsz", "domain", "DomainRedirectionHosts", "", "hostlist", "", "", "", "", ""))
    End Sub

End Class
End Namespace
