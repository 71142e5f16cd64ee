Imports CylaTia.Administration.Providers
Imports CylaTia.Configuration.Schemas

Namespace Administration
''' <summary>
''' Wraps the List configuration provider. Name, account, description, annotations, addresses,
''' status and type are the search criteria (an empty string or -1 means "any"); every property
''' receives the record found.
''' </summary>
<CLSCompliant(True)> Public Class List
    Inherits ProviderAdapterBase

    Public Property Host() As String
    Public Property ListName() As String = ""
    Public Property ListType() As Long = -1
    Public Property ListStatus() As Long = -1
    Public Property Description() As String = ""
    Public Property HeaderAnnotationStatus() As Long = -1
    Public Property HeaderAnnotation() As String = ""
    Public Property FooterAnnotationStatus() As Long = -1
    Public Property FooterAnnotation() As String = ""
    Public Property ModeratorAddress() As String = ""
    Public Property ListAddress() As String = ""
    Public Property SubscribeMessageFileStatus() As Long
    Public Property SubscribeMessageFile() As String = ""
    Public Property UnsubscribeMessageFileStatus() As Long
    Public Property UnsubscribeMessageFile() As String = ""
    Public Property SubjectSuffixStatus() As Long
    Public Property SubjectSuffix() As String = ""
    Public Property SubjectPrefixStatus() As Long
    Public Property SubjectPrefix() As String = ""
    Public Property Owner() As String = ""
    Public Property HelpMessageFileStatus() As Long
    Public Property HelpMessageFile() As String = ""
    Public Property RemovalMessageFileStatus() As Long
    Public Property RemovalMessageFile() As String = ""
    Public Property ReplyToMode() As Long
    Public Property MaxMessageSize() As Long
    Public Property PostingMode() As Long
    Public Property SubScriptionMode() As Long
    Public Property AuthenticationMode() As Long
    Public Property Password() As String = ""
    Public Property DigestMode() As Long
    Public Property DigestMailbox() As String = ""
    Public Property DigestAnnotationMode() As Long
    Public Property DigestAttachmentMode() As Long
    Public Property DigestMessageSeparationMode() As Long
    Public Property DigestSchedulingStatus() As Long
    Public Property DigestSchedulingMode() As Long
    Public Property DigestSchedulingInterval() As Long
    Public Property FromAddressMode() As Long
    Public Property AccountName() As String = ""

    Public Overrides Sub ProviderInit()
        If ProviderObject Is Nothing Then
            ProviderObject = New Configuration.Providers.List(CType(Nothing, Configuration.AdapterBase.ColumnMatchingRules), Host)
        End If
    End Sub

    ''' <summary>
    ''' The provider takes Host in ProviderInit, so there is no current host to set.
    ''' </summary>
    Public Function SetHost() As Integer
        Return RETVAL_SUCCESS
    End Function

    Public Function Clone() As List
        Return CType(Me.MemberwiseClone, List)
    End Function

    Private Function GetMatchingRules() As Configuration.AdapterBase.ColumnMatchingRules
        Dim Rules As New Configuration.AdapterBase.ColumnMatchingRules
        If Not String.IsNullOrEmpty(ListName) Then Rules.AddRule(ListColumns.ListName, ListName, False, True, False)
        Rules.AddRule(ListColumns.ListType, ListType, False, True)
        Rules.AddRule(ListColumns.ListStatus, ListStatus, False, True)
        If Not String.IsNullOrEmpty(Description) Then Rules.AddRule(ListColumns.ListDescription, Description, False, True, False)
        Rules.AddRule(ListColumns.ListHeaderAnnotationStatus, HeaderAnnotationStatus, False, True)
        If Not String.IsNullOrEmpty(HeaderAnnotation) Then Rules.AddRule(ListColumns.ListHeaderAnnotation, HeaderAnnotation, False, True, False)
        Rules.AddRule(ListColumns.ListFooterAnnotationStatus, FooterAnnotationStatus, False, True)
        If Not String.IsNullOrEmpty(FooterAnnotation) Then Rules.AddRule(ListColumns.ListFooterAnnotation, FooterAnnotation, False, True, False)
        If Not String.IsNullOrEmpty(ModeratorAddress) Then Rules.AddRule(ListColumns.ListModeratorAddress, ModeratorAddress, False, True, False)
        If Not String.IsNullOrEmpty(ListAddress) Then Rules.AddRule(ListColumns.ListAddress, ListAddress, False, True, False)
        If Not String.IsNullOrEmpty(AccountName) Then Rules.AddRule(ListColumns.AccountName, AccountName, False, True, False)
        If Rules.Count = 0 Then Rules = Nothing
        Return Rules
    End Function

    Private Function GetValues() As Configuration.AdapterBase.ColumnValues
        Dim Values As New Configuration.AdapterBase.ColumnValues
        Values.AddValue(ListColumns.ListName, ListName, False, True)
        Values.AddValue(ListColumns.ListType, ListType, False, True)
        Values.AddValue(ListColumns.ListStatus, ListStatus, False, True)
        Values.AddValue(ListColumns.ListDescription, Description, False, True)
        Values.AddValue(ListColumns.ListHeaderAnnotationStatus, HeaderAnnotationStatus, False, True)
        Values.AddValue(ListColumns.ListHeaderAnnotation, HeaderAnnotation, False, True)
        Values.AddValue(ListColumns.ListFooterAnnotationStatus, FooterAnnotationStatus, False, True)
        Values.AddValue(ListColumns.ListFooterAnnotation, FooterAnnotation, False, True)
        Values.AddValue(ListColumns.ListModeratorAddress, ModeratorAddress, False, True)
        Values.AddValue(ListColumns.ListAddress, ListAddress, False, True)
        Values.AddValue(ListColumns.SubscribeMessageFileStatus, SubscribeMessageFileStatus, False, True)
        Values.AddValue(ListColumns.SubscribeMessageFile, SubscribeMessageFile, False, True)
        Values.AddValue(ListColumns.UnsubscribeMessageFileStatus, UnsubscribeMessageFileStatus, False, True)
        Values.AddValue(ListColumns.UnsubscribeMessageFile, UnsubscribeMessageFile, False, True)
        Values.AddValue(ListColumns.SubjectSuffixStatus, SubjectSuffixStatus, False, True)
        Values.AddValue(ListColumns.SubjectSuffix, SubjectSuffix, False, True)
        Values.AddValue(ListColumns.SubjectPrefixStatus, SubjectPrefixStatus, False, True)
        Values.AddValue(ListColumns.SubjectPrefix, SubjectPrefix, False, True)
        Values.AddValue(ListColumns.Owner, Owner, False, True)
        Values.AddValue(ListColumns.HelpMessageFileStatus, HelpMessageFileStatus, False, True)
        Values.AddValue(ListColumns.HelpMessageFile, HelpMessageFile, False, True)
        Values.AddValue(ListColumns.RemovalMessageFileStatus, RemovalMessageFileStatus, False, True)
        Values.AddValue(ListColumns.RemovalMessageFile, RemovalMessageFile, False, True)
        Values.AddValue(ListColumns.ReplyToMode, ReplyToMode, False, True)
        Values.AddValue(ListColumns.MaxMessageSize, MaxMessageSize, False, True)
        Values.AddValue(ListColumns.PostingMode, PostingMode, False, True)
        Values.AddValue(ListColumns.SubScriptionMode, SubScriptionMode, False, True)
        Values.AddValue(ListColumns.AuthenticationMode, AuthenticationMode, False, True)
        Values.AddValue(ListColumns.Password, Password, False, True)
        Values.AddValue(ListColumns.DigestMode, DigestMode, False, True)
        Values.AddValue(ListColumns.DigestMailbox, DigestMailbox, False, True)
        Values.AddValue(ListColumns.DigestAnnotationMode, DigestAnnotationMode, False, True)
        Values.AddValue(ListColumns.DigestAttachmentMode, DigestAttachmentMode, False, True)
        Values.AddValue(ListColumns.DigestMessageSeparationMode, DigestMessageSeparationMode, False, True)
        Values.AddValue(ListColumns.DigestSchedulingStatus, DigestSchedulingStatus, False, True)
        Values.AddValue(ListColumns.DigestSchedulingMode, DigestSchedulingMode, False, True)
        Values.AddValue(ListColumns.DigestSchedulingInterval, DigestSchedulingInterval, False, True)
        Values.AddValue(ListColumns.FromAddressMode, FromAddressMode, False, True)
        Values.AddValue(ListColumns.AccountName, AccountName, False, True)
        Return Values
    End Function

    Private Sub GetProperties()
        ListName = ProviderObject.GetPropertyAsString(ListColumns.ListName, "")
        ListType = ProviderObject.GetPropertyAsInteger(ListColumns.ListType, 0)
        ListStatus = ProviderObject.GetPropertyAsInteger(ListColumns.ListStatus, 0)
        Description = ProviderObject.GetPropertyAsString(ListColumns.ListDescription, "")
        HeaderAnnotationStatus = ProviderObject.GetPropertyAsInteger(ListColumns.ListHeaderAnnotationStatus, 0)
        HeaderAnnotation = ProviderObject.GetPropertyAsString(ListColumns.ListHeaderAnnotation, "")
        FooterAnnotationStatus = ProviderObject.GetPropertyAsInteger(ListColumns.ListFooterAnnotationStatus, 0)
        FooterAnnotation = ProviderObject.GetPropertyAsString(ListColumns.ListFooterAnnotation, "")
        ModeratorAddress = ProviderObject.GetPropertyAsString(ListColumns.ListModeratorAddress, "")
        ListAddress = ProviderObject.GetPropertyAsString(ListColumns.ListAddress, "")
        SubscribeMessageFileStatus = ProviderObject.GetPropertyAsInteger(ListColumns.SubscribeMessageFileStatus, 0)
        SubscribeMessageFile = ProviderObject.GetPropertyAsString(ListColumns.SubscribeMessageFile, "")
        UnsubscribeMessageFileStatus = ProviderObject.GetPropertyAsInteger(ListColumns.UnsubscribeMessageFileStatus, 0)
        UnsubscribeMessageFile = ProviderObject.GetPropertyAsString(ListColumns.UnsubscribeMessageFile, "")
        SubjectSuffixStatus = ProviderObject.GetPropertyAsInteger(ListColumns.SubjectSuffixStatus, 0)
        SubjectSuffix = ProviderObject.GetPropertyAsString(ListColumns.SubjectSuffix, "")
        SubjectPrefixStatus = ProviderObject.GetPropertyAsInteger(ListColumns.SubjectPrefixStatus, 0)
        SubjectPrefix = ProviderObject.GetPropertyAsString(ListColumns.SubjectPrefix, "")
        Owner = ProviderObject.GetPropertyAsString(ListColumns.Owner, "")
        HelpMessageFileStatus = ProviderObject.GetPropertyAsInteger(ListColumns.HelpMessageFileStatus, 0)
        HelpMessageFile = ProviderObject.GetPropertyAsString(ListColumns.HelpMessageFile, "")
        RemovalMessageFileStatus = ProviderObject.GetPropertyAsInteger(ListColumns.RemovalMessageFileStatus, 0)
        RemovalMessageFile = ProviderObject.GetPropertyAsString(ListColumns.RemovalMessageFile, "")
        ReplyToMode = ProviderObject.GetPropertyAsInteger(ListColumns.ReplyToMode, 0)
        MaxMessageSize = ProviderObject.GetPropertyAsInteger(ListColumns.MaxMessageSize, 0)
        PostingMode = ProviderObject.GetPropertyAsInteger(ListColumns.PostingMode, 0)
        SubScriptionMode = ProviderObject.GetPropertyAsInteger(ListColumns.SubScriptionMode, 0)
        AuthenticationMode = ProviderObject.GetPropertyAsInteger(ListColumns.AuthenticationMode, 0)
        Password = ProviderObject.GetPropertyAsString(ListColumns.Password, "")
        DigestMode = ProviderObject.GetPropertyAsInteger(ListColumns.DigestMode, 0)
        DigestMailbox = ProviderObject.GetPropertyAsString(ListColumns.DigestMailbox, "")
        DigestAnnotationMode = ProviderObject.GetPropertyAsInteger(ListColumns.DigestAnnotationMode, 0)
        DigestAttachmentMode = ProviderObject.GetPropertyAsInteger(ListColumns.DigestAttachmentMode, 0)
        DigestMessageSeparationMode = ProviderObject.GetPropertyAsInteger(ListColumns.DigestMessageSeparationMode, 0)
        DigestSchedulingStatus = ProviderObject.GetPropertyAsInteger(ListColumns.DigestSchedulingStatus, 0)
        DigestSchedulingMode = ProviderObject.GetPropertyAsInteger(ListColumns.DigestSchedulingMode, 0)
        DigestSchedulingInterval = ProviderObject.GetPropertyAsInteger(ListColumns.DigestSchedulingInterval, 0)
        FromAddressMode = ProviderObject.GetPropertyAsInteger(ListColumns.FromAddressMode, 0)
        AccountName = ProviderObject.GetPropertyAsString(ListColumns.AccountName, "")
    End Sub

    Public Function FindFirstList() As Integer
        ProviderInit()
        If ProviderObject.FindFirst(GetMatchingRules()) Then
            GetProperties()
            Return RETVAL_SUCCESS
        End If
        Return RETVAL_ERROR
    End Function

    ''' <summary>Continues the enumeration FindFirstList started on this instance.</summary>
    Public Function FindNextList() As Integer
        ProviderInit()
        If ProviderObject.FindNext() Then
            GetProperties()
            Return RETVAL_SUCCESS
        End If
        Return RETVAL_ERROR
    End Function

    Public Function GetList() As Integer
        ProviderInit()
        GetList = If(ProviderObject.GetFirst(GetMatchingRules()), RETVAL_SUCCESS, RETVAL_ERROR)
        If GetList = RETVAL_SUCCESS Then GetProperties()
        ProviderObject.QueryConnectionClose()
    End Function

    Public Function AddList() As Integer
        ProviderInit()
        Return If(ProviderObject.Add(GetValues(), True), RETVAL_SUCCESS, RETVAL_ERROR)
    End Function

    ''' <summary>Removes every list matching the current properties.</summary>
    Public Function RemoveList() As Integer
        ProviderInit()
        Return If(ProviderObject.Delete(GetMatchingRules(), False, True), RETVAL_SUCCESS, RETVAL_ERROR)
    End Function

    ''' <summary>
    ''' The list matched by the current properties takes all the given values; so do the
    ''' properties, if the edit succeeds.
    ''' </summary>
    Public Function EditList(
        ByVal NewDescription As String, _
        ByVal NewAccountName As String, _
        ByVal NewListName As String, _
        ByVal NewListType As Long, _
        ByVal NewListStatus As Long, _
        ByVal NewHeaderAnnotationStatus As Long, _
        ByVal NewHeaderAnnotation As String, _
        ByVal NewFooterAnnotationStatus As Long, _
        ByVal NewFooterAnnotation As String, _
        ByVal NewModeratorAddress As String, _
        ByVal NewListAddress As String, _
        ByVal NewSubscribeMessageFileStatus As Long, _
        ByVal NewSubscribeMessageFile As String, _
        ByVal NewUnsubscribeMessageFileStatus As Long, _
        ByVal NewUnsubscribeMessageFile As String, _
        ByVal NewSubjectSuffixStatus As Long, _
        ByVal NewSubjectSuffix As String, _
        ByVal NewSubjectPrefixStatus As Long, _
        ByVal NewSubjectPrefix As String, _
        ByVal NewOwner As String, _
        ByVal NewHelpMessageFileStatus As Long, _
        ByVal NewHelpMessageFile As String, _
        ByVal NewRemovalMessageFileStatus As Long, _
        ByVal NewRemovalMessageFile As String, _
        ByVal NewReplyToMode As Long, _
        ByVal NewMaxMessageSize As Long, _
        ByVal NewPostingMode As Long, _
        ByVal NewSubScriptionMode As Long, _
        ByVal NewAuthenticationMode As Long, _
        ByVal NewPassword As String, _
        ByVal NewDigestMode As Long, _
        ByVal NewDigestMailbox As String, _
        ByVal NewDigestAnnotationMode As Long, _
        ByVal NewDigestAttachmentMode As Long, _
        ByVal NewDigestMessageSeparationMode As Long, _
        ByVal NewDigestSchedulingStatus As Long, _
        ByVal NewDigestSchedulingMode As Long, _
        ByVal NewDigestSchedulingInterval As Long, _
        ByVal NewFromAddressMode As Long) As Integer
        Dim Criteria As Configuration.AdapterBase.ColumnMatchingRules = GetMatchingRules()
        Dim Target As List = Clone()
        ProviderInit()
        Target.Description = NewDescription
        Target.AccountName = NewAccountName
        Target.ListName = NewListName
        Target.ListType = NewListType
        Target.ListStatus = NewListStatus
        Target.HeaderAnnotationStatus = NewHeaderAnnotationStatus
        Target.HeaderAnnotation = NewHeaderAnnotation
        Target.FooterAnnotationStatus = NewFooterAnnotationStatus
        Target.FooterAnnotation = NewFooterAnnotation
        Target.ModeratorAddress = NewModeratorAddress
        Target.ListAddress = NewListAddress
        Target.SubscribeMessageFileStatus = NewSubscribeMessageFileStatus
        Target.SubscribeMessageFile = NewSubscribeMessageFile
        Target.UnsubscribeMessageFileStatus = NewUnsubscribeMessageFileStatus
        Target.UnsubscribeMessageFile = NewUnsubscribeMessageFile
        Target.SubjectSuffixStatus = NewSubjectSuffixStatus
        Target.SubjectSuffix = NewSubjectSuffix
        Target.SubjectPrefixStatus = NewSubjectPrefixStatus
        Target.SubjectPrefix = NewSubjectPrefix
        Target.Owner = NewOwner
        Target.HelpMessageFileStatus = NewHelpMessageFileStatus
        Target.HelpMessageFile = NewHelpMessageFile
        Target.RemovalMessageFileStatus = NewRemovalMessageFileStatus
        Target.RemovalMessageFile = NewRemovalMessageFile
        Target.ReplyToMode = NewReplyToMode
        Target.MaxMessageSize = NewMaxMessageSize
        Target.PostingMode = NewPostingMode
        Target.SubScriptionMode = NewSubScriptionMode
        Target.AuthenticationMode = NewAuthenticationMode
        Target.Password = NewPassword
        Target.DigestMode = NewDigestMode
        Target.DigestMailbox = NewDigestMailbox
        Target.DigestAnnotationMode = NewDigestAnnotationMode
        Target.DigestAttachmentMode = NewDigestAttachmentMode
        Target.DigestMessageSeparationMode = NewDigestMessageSeparationMode
        Target.DigestSchedulingStatus = NewDigestSchedulingStatus
        Target.DigestSchedulingMode = NewDigestSchedulingMode
        Target.DigestSchedulingInterval = NewDigestSchedulingInterval
        Target.FromAddressMode = NewFromAddressMode
        If Not ProviderObject.Edit(Criteria, Target.GetValues(), True) Then Return RETVAL_ERROR
        Description = NewDescription
        AccountName = NewAccountName
        ListName = NewListName
        ListType = NewListType
        ListStatus = NewListStatus
        HeaderAnnotationStatus = NewHeaderAnnotationStatus
        HeaderAnnotation = NewHeaderAnnotation
        FooterAnnotationStatus = NewFooterAnnotationStatus
        FooterAnnotation = NewFooterAnnotation
        ModeratorAddress = NewModeratorAddress
        ListAddress = NewListAddress
        SubscribeMessageFileStatus = NewSubscribeMessageFileStatus
        SubscribeMessageFile = NewSubscribeMessageFile
        UnsubscribeMessageFileStatus = NewUnsubscribeMessageFileStatus
        UnsubscribeMessageFile = NewUnsubscribeMessageFile
        SubjectSuffixStatus = NewSubjectSuffixStatus
        SubjectSuffix = NewSubjectSuffix
        SubjectPrefixStatus = NewSubjectPrefixStatus
        SubjectPrefix = NewSubjectPrefix
        Owner = NewOwner
        HelpMessageFileStatus = NewHelpMessageFileStatus
        HelpMessageFile = NewHelpMessageFile
        RemovalMessageFileStatus = NewRemovalMessageFileStatus
        RemovalMessageFile = NewRemovalMessageFile
        ReplyToMode = NewReplyToMode
        MaxMessageSize = NewMaxMessageSize
        PostingMode = NewPostingMode
        SubScriptionMode = NewSubScriptionMode
        AuthenticationMode = NewAuthenticationMode
        Password = NewPassword
        DigestMode = NewDigestMode
        DigestMailbox = NewDigestMailbox
        DigestAnnotationMode = NewDigestAnnotationMode
        DigestAttachmentMode = NewDigestAttachmentMode
        DigestMessageSeparationMode = NewDigestMessageSeparationMode
        DigestSchedulingStatus = NewDigestSchedulingStatus
        DigestSchedulingMode = NewDigestSchedulingMode
        DigestSchedulingInterval = NewDigestSchedulingInterval
        FromAddressMode = NewFromAddressMode
        Return RETVAL_SUCCESS
    End Function

End Class
End Namespace
