' Handles an Exchange Web Services UpdateInboxRules SOAP call by turning each requested create,
' set or delete rule operation into rows in the server's filter store. ParseRequest fills Request
' from the method node. Execute then resolves the target mailbox, checks access, applies the
' operations and builds Response. WriteResponse serialises Response inside the SOAP envelope, so
' the three must run in that order. Rule conditions become a fixed set of 27 numbered criteria
' rows keyed by a criteria id, and rule actions become task rows keyed by an action id, with
' helper formatters turning EWS address and string arrays into the delimited text those rows
' store.
Imports CylaTia.Protocols.EWS
Imports CylaTia.Configuration.Providers
Imports CylaTia.Configuration
Imports CylaTia.Configuration.AdapterBase
Imports System.Xml

Public Class UpdateInboxRulesRequestProcessor
    Inherits SOAPRequestProcessor

    ''' <summary>
    ''' Filled by ParseRequest and read by Execute; it stays Nothing until parsing has run.
    ''' </summary>
    Public Request As CylaTia.Protocols.EWS.UpdateInboxRulesRequestType = Nothing
    ''' <summary>
    ''' Created fresh at the start of Execute and serialised by WriteResult, so WriteResponse must
    ''' only follow Execute.
    ''' </summary>
    Public Response As CylaTia.Protocols.EWS.UpdateInboxRulesResponseType = Nothing

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    ''' <summary>
    ''' Parses the SOAP method node as an UpdateInboxRulesRequestType in the EWS messages namespace.
    ''' The parser works on an Object local, and whatever that local holds afterwards is assigned
    ''' back into Request; the parser's success flag is the return value.
    ''' </summary>
    Public Overrides Function ParseRequest() As Boolean
        Dim oType As Object = Request
        Dim bResult As Boolean = TypeParser.ParseType(oType, oRequest.xMethodNode, GetType(CylaTia.Protocols.EWS.UpdateInboxRulesRequestType), "http://schemas.microsoft.com/exchange/services/2006/messages")
        Request = oType
        ParseRequest = bResult

    End Function

    ''' <summary>
    ''' Seeds one criteria row for every criterion number from 1 to 27 under the given criteria id,
    ''' postoffice and mailbox, each carrying the description FilterCriteria gives for that number.
    ''' SetRuleConditions relies on these rows existing before it sets individual criteria by
    ''' number. Always returns True, and failures inside Add are not caught here.
    ''' </summary>
    Public Function IntialiseCriteria(ByVal FilterConditions As FilterCriteria, ByVal CriteriaId As String, ByVal Postoffice As String, ByVal Mailbox As String) As Boolean

        IntialiseCriteria = True

        Dim ColumnValues As ColumnValues

        For n = 1 To 27

            ColumnValues = New ColumnValues
            ColumnValues.AddValue(7, Postoffice, False, True)
            ColumnValues.AddValue(8, Mailbox, False, True)
            ColumnValues.AddValue(6, CriteriaId, False, True)
            ColumnValues.AddValue(0, 0L, False, True)
            ColumnValues.AddValue(1, n, False, True)
            ColumnValues.AddValue(2, "", False, True)
            ColumnValues.AddValue(3, "", False, True)
            ColumnValues.AddValue(4, FilterCriteria.GetCriteriaDescription(n), False, True)
            ColumnValues.AddValue(3, 1L, False, True)
            FilterConditions.Add(ColumnValues, True)
        Next
    End Function

    ''' <summary>
    ''' Resets every criterion from 1 to 27 to empty text and a zero state, so only conditions set
    ''' afterwards stay active. Returns False as soon as any SetCriteria call throws, leaving later
    ''' criteria untouched; otherwise it returns True.
    ''' </summary>
    Public Function ClearCriteria(ByVal FilterConditions As FilterCriteria) As Boolean
        ClearCriteria = True

        Try
            For n = 1 To 27
                FilterConditions.SetCriteria(n, String.Empty, 0)
            Next
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overload that builds its own FilterCriteria for the ids given and delegates to the
    ''' four-argument version, returning its result.
    ''' </summary>
    Public Function IntialiseCriteria(ByVal CriteriaId As String, ByVal Postoffice As String, ByVal Mailbox As String) As Boolean
        Dim FilterConditions As FilterCriteria = New FilterCriteria(CriteriaId, Postoffice, Mailbox, Nothing)

        IntialiseCriteria = IntialiseCriteria(FilterConditions, CriteriaId, Postoffice, Mailbox)

    End Function

    ''' <summary>
    ''' Writes an EWS rule's predicates into the criteria store under CriteriaId. With bReplace set,
    ''' all 27 rows are first seeded and then cleared, so the rule keeps only the predicates present
    ''' in RuleConditions; with it unset, criteria not mentioned keep their current values. Each
    ''' present predicate is joined into delimited text and set with state 1 on a fixed criterion
    ''' number. Always returns True.
    ''' </summary>
    Public Function SetRuleConditions(ByVal RuleConditions As RulePredicatesType, ByVal CriteriaId As String, ByVal Postoffice As String, ByVal Mailbox As String, Optional ByVal bReplace As Boolean = True) As Boolean
        Dim FilterConditions As FilterCriteria

        SetRuleConditions = True

        FilterConditions = New FilterCriteria(CriteriaId, Postoffice, Mailbox, Nothing)

        If bReplace Then
            Me.IntialiseCriteria(FilterConditions, CriteriaId, Postoffice, Mailbox)
            Me.ClearCriteria(FilterConditions)
        End If

        With RuleConditions
            Dim bResult As Boolean = True

            ' Subject-or-body strings take precedence: they fill both criterion 2 and criterion 1
            ' with the same list, and the separate body and subject lists are then ignored. For
            ' example, the strings "invoice" and "overdue" become "invoice,overdue" in both.
            If Not .ContainsSubjectOrBodyStrings Is Nothing Then
                FilterConditions.SetCriteria(2, Me.FormatStringArray(.ContainsSubjectOrBodyStrings), 1)
                FilterConditions.SetCriteria(1, Me.FormatStringArray(.ContainsSubjectOrBodyStrings), 1)
            Else
                If Not .ContainsBodyStrings Is Nothing Then
                    FilterConditions.SetCriteria(2, Me.FormatStringArray(.ContainsBodyStrings), 1)
                End If

                If Not .ContainsSubjectStrings Is Nothing Then
                    FilterConditions.SetCriteria(1, Me.FormatStringArray(.ContainsSubjectStrings), 1)
                End If
            End If

            ' Header strings, the read-receipt flag and the sensitivity value below all target
            ' criterion 12, and they are applied in that order, so when several are present the
            ' sensitivity call comes last.
            If Not .ContainsHeaderStrings Is Nothing Then
                FilterConditions.SetCriteria(12, Me.FormatStringArray(.ContainsHeaderStrings), 1)
            End If

            If Not .ContainsRecipientStrings Is Nothing Then
                FilterConditions.SetCriteria(5, Me.FormatStringArray(.ContainsRecipientStrings), 1)
            End If

            ' Sent-to addresses are reduced to their bare addresses joined with commas.
            If Not .SentToAddresses Is Nothing Then
                FilterConditions.SetCriteria(3, Me.FormatEmailAddressesAsList(.SentToAddresses), 1)
            End If

            ' Sender strings and From addresses share criterion 7; when both are present, the From
            ' address list is set after the sender strings.
            If Not .ContainsSenderStrings Is Nothing Then
                FilterConditions.SetCriteria(7, Me.FormatStringArray(.ContainsSenderStrings), 1)
            End If

            If Not .FromAddresses Is Nothing Then
                FilterConditions.SetCriteria(7, Me.FormatEmailAddressesAsList(.FromAddresses), 1)
            End If

            ' Only the presence of the attachment flag is checked, and criterion 10 is set with no
            ' value text.
            If (.HasAttachmentsSpecified) Then
                FilterConditions.SetCriteria(10, String.Empty, 1)
            End If

            ' Only the minimum size reaches criterion 8, and a range without a minimum sets 0. For
            ' a range of 1000 to 5000, criterion 8 receives 1000.
            If Not .WithinSizeRange Is Nothing Then
                Dim lSize As Integer = 0
                Dim lSizeMax As Integer = 0

                If (.WithinSizeRange.MinimumSizeSpecified) Then
                    lSize = .WithinSizeRange.MinimumSize
                Else
                    lSize = 0
                End If

                lSizeMax = Integer.MaxValue
                If (.WithinSizeRange.MaximumSizeSpecified) Then
                    lSizeMax = .WithinSizeRange.MaximumSize
                Else
                    lSizeMax = Integer.MaxValue
                End If

                FilterConditions.SetCriteria(8, lSize, 1)
            End If

            ' A read receipt is expressed as a header match on the Disposition-Notification-To
            ' header, and it needs the flag to be both specified and true.
            If (.IsReadReceiptSpecified) AndAlso (.IsReadReceipt) Then
                FilterConditions.SetCriteria(12, "Disposition-Notification-To", 1)
            End If


            If (.SensitivitySpecified) Then
                Dim sSensitivity As String = String.Empty

                ' Maps the EWS sensitivity to the text matched after "Sensitivity: " in the header
                ' criterion; any other value leaves the criterion untouched.
                Select Case .Sensitivity
                    Case SensitivityChoicesType.Personal
                        sSensitivity = "Personal"
                    Case SensitivityChoicesType.Confidential
                        sSensitivity = "Company-Confidential"
                    Case SensitivityChoicesType.Private
                        sSensitivity = "Private"
                    Case Else
                        sSensitivity = ""
                End Select

                If Not String.IsNullOrEmpty(sSensitivity) Then
                    FilterConditions.SetCriteria(12, "Sensitivity: " & sSensitivity, 1)
                End If

            End If

        End With

    End Function

    ''' <summary>
    ''' Fills a task row's columns: a fresh GUID, the action name, its data, a status that defaults
    ''' to "1", and a description built by FilterTask from the action and data. It is Shared, so it
    ''' needs no instance, although SetRuleActions calls it through Me. Always returns True.
    ''' </summary>
    Public Shared Function SetTaskProperties(ByVal ColumnValues As ColumnValues, ByVal Action As String, ByVal sData As String, Optional ByVal Status As String = "1") As Boolean

        SetTaskProperties = True

        ColumnValues.AddValue(1, StoreLibrary.getGUID, False, True)
        ColumnValues.AddValue(3, Action, False, True)
        ColumnValues.AddValue(2, sData, False, True)
        ColumnValues.AddValue(0, Status, False, True)
        ColumnValues.AddValue(4, FilterTask.GetDescription(Action, sData), False, True)

    End Function

    ''' <summary>
    ''' Joins SMTP addresses as [SMTP:address] entries separated by semicolons; entries with another
    ''' routing type add no address text. Two SMTP addresses a@x and b@y give
    ''' "[SMTP:a@x];[SMTP:b@y]". EmailAddresses must not be Nothing, since For Each over Nothing
    ''' throws.
    ''' </summary>
    Public Function FormatEmailAddressesAsSystemAddressList(ByVal EmailAddresses As EmailAddressType()) As String

        FormatEmailAddressesAsSystemAddressList = String.Empty

        For Each E In EmailAddresses

            If Not String.IsNullOrEmpty(FormatEmailAddressesAsSystemAddressList) Then
                FormatEmailAddressesAsSystemAddressList &= ";"
            End If

            If (E.RoutingType = "SMTP") Then
                FormatEmailAddressesAsSystemAddressList &= "[SMTP:" & E.EmailAddress & "]"
            End If
        Next
    End Function

    ''' <summary>
    ''' Joins the addresses of all entries with commas, whatever their routing type, and entries
    ''' with an empty address add no address text. Used for the sent-to and From criteria, and like
    ''' the other address formatters it needs a non-Nothing array.
    ''' </summary>
    Public Function FormatEmailAddressesAsList(ByVal EmailAddresses As EmailAddressType()) As String

        FormatEmailAddressesAsList = String.Empty

        For Each E In EmailAddresses

            If Not String.IsNullOrEmpty(FormatEmailAddressesAsList) Then
                FormatEmailAddressesAsList &= ","
            End If
            If Not String.IsNullOrEmpty(E.EmailAddress) Then
                FormatEmailAddressesAsList &= E.EmailAddress
            End If
        Next
    End Function

    ''' <summary>
    ''' Joins the strings with sDelimiter, a comma by default, and a Nothing array gives an empty
    ''' string. The delimiter is added only once the result is non-empty, so leading empty strings
    ''' leave no delimiter: "", "a", "b" gives "a,b".
    ''' </summary>
    Public Function FormatStringArray(ByVal arr As String(), Optional ByVal sDelimiter As String = ",") As String

        FormatStringArray = String.Empty

        If Not (arr Is Nothing) Then

            For Each E In arr

                If Not String.IsNullOrEmpty(FormatStringArray) Then
                    FormatStringArray &= sDelimiter
                End If

                FormatStringArray &= E

            Next
        End If
    End Function

    ''' <summary>
    ''' Joins bare SMTP addresses with semicolons for the forward actions; entries with another
    ''' routing type add no address text.
    ''' </summary>
    Public Function FormatEmailAddressesAsAddressList(ByVal EmailAddresses As EmailAddressType()) As String

        FormatEmailAddressesAsAddressList = String.Empty

        For Each E In EmailAddresses

            If Not String.IsNullOrEmpty(FormatEmailAddressesAsAddressList) Then
                FormatEmailAddressesAsAddressList &= ";"
            End If

            If (E.RoutingType = "SMTP") Then
                FormatEmailAddressesAsAddressList &= E.EmailAddress
            End If
        Next
    End Function

    ''' <summary>
    ''' Replaces the task rows stored under ActionId with one row per requested action. An empty
    ''' ActionId is replaced by a new GUID, and because it is passed ByRef the caller sees that id.
    ''' All existing tasks for the id are deleted first, then each action is added, and everything
    ''' is committed and closed at the end. Always returns True.
    ''' </summary>
    Public Function SetRuleActions(ByVal RuleActions As RuleActionsType, ByRef ActionId As String, ByVal Postoffice As String, ByVal Mailbox As String)
        SetRuleActions = True

        If String.IsNullOrEmpty(ActionId) Then ActionId = StoreLibrary.getGUID()
        Dim FilterTask As FilterTask = New FilterTask(ActionId, Postoffice, Mailbox, "")

        FilterTask.Delete(Nothing, False, True)
        Dim MRule As ColumnMatchingRules = New ColumnMatchingRules
        MRule.AddRule(6, Postoffice, False, True, False)
        MRule.AddRule(7, Mailbox, False, True, False)
        MRule.AddRule(5, ActionId, False, True, False)

        With RuleActions
            ' The postoffice, mailbox and action id columns are set once on this ColumnValues. The
            ' same object is reused for every task row added below, with SetTaskProperties adding
            ' the per-action columns each time.
            Dim CValue As ColumnValues = New ColumnValues

            CValue.AddValue(6, Postoffice, False, True)
            CValue.AddValue(7, Mailbox, False, True)
            CValue.AddValue(5, ActionId, False, True)

            ' Forwarding as an attachment and plain forwarding are both stored as
            ' FORWARD_TO_ADDRESS tasks with a semicolon-separated SMTP list.
            If Not .ForwardAsAttachmentToRecipients Is Nothing Then
                Me.SetTaskProperties(CValue, "FORWARD_TO_ADDRESS", FormatEmailAddressesAsAddressList(.ForwardAsAttachmentToRecipients))
                FilterTask.Add(CValue, True)
            End If

            If Not .ForwardToRecipients Is Nothing Then
                Me.SetTaskProperties(CValue, "FORWARD_TO_ADDRESS", FormatEmailAddressesAsAddressList(.ForwardToRecipients))
                FilterTask.Add(CValue, True)
            End If

            ' The target folder id is resolved to a path relative to the mailbox for the MOVE
            ' task. Any failure while resolving or adding is swallowed, so a folder that cannot be
            ' resolved leaves the rule without a move task while the other actions still go
            ' through.
            If Not .MoveToFolder Is Nothing Then
                Dim User As EWSUser
                Dim ItemPathDetails As ItemPathDetailsType

                Try
                    User = New EWSUser(Mailbox, Postoffice)
                    ItemPathDetails = EWSUtility.GetItemPathDetailsFromFolderId(.MoveToFolder, User)

                    Me.SetTaskProperties(CValue, "MOVE", ItemPathDetails.RelativePath)
                    FilterTask.Add(CValue, True)

                Catch ex As Exception

                End Try

            End If

            ' Unlike the move branch, a failure here is not caught. It propagates out and ends the
            ' call before Commit, and Execute's handler then reports an internal server error.
            If Not .CopyToFolder Is Nothing Then

                Dim User As EWSUser
                Dim ItemPathDetails As ItemPathDetailsType

                User = New EWSUser(Mailbox, Postoffice)

                ItemPathDetails = EWSUtility.GetItemPathDetailsFromFolderId(.CopyToFolder, User)

                Me.SetTaskProperties(CValue, "COPY", ItemPathDetails.RelativePath)
                FilterTask.Add(CValue, True)

            End If


            ' Permanent delete, when specified and true, is stored as a move to /Deleted Items,
            ' the same task the Delete action produces.
            If (.PermanentDeleteSpecified) Then

                If (.PermanentDelete) Then
                    Me.SetTaskProperties(CValue, "MOVE", "/Deleted Items")
                    FilterTask.Add(CValue, True)
                End If

            End If


            ' Here only the presence of the Delete flag is checked, not its value.
            If .DeleteSpecified Then
                ' Add a 'MOVE' action to deleted items
                Me.SetTaskProperties(CValue, "MOVE", "/Deleted Items")
                FilterTask.Add(CValue, True)

            End If

            ' STOP_PROCESSING carries no data and is added only when the flag is both specified
            ' and true.
            If .StopProcessingRulesSpecified Then
                If (.StopProcessingRules) Then
                    Me.SetTaskProperties(CValue, "STOP_PROCESSING", "")
                    FilterTask.Add(CValue, True)
                End If

            End If

            ' Save everything else
            FilterTask.Commit()

            FilterTask.Close()
        End With
    End Function

    ''' <summary>
    ''' Resolves the target mailbox, checks that the caller holds the F right on its root folder,
    ''' applies each rule operation and records the outcome in Response. bResult starts as True and
    ''' is only ever set to True, so the method returns True on every path, including after an
    ''' exception. Failures are reported only through the response code.
    ''' </summary>
    Public Overrides Function Execute() As Boolean
        Dim bResult As Boolean = True
        Dim User As EWSUser
        Dim bHasAccess As Boolean

        Response = New CylaTia.Protocols.EWS.UpdateInboxRulesResponseType()

        Try
            User = Nothing
            ' Without a MailboxSmtpAddress, the rules belong to the authenticated user. Otherwise
            ' the address is looked up in this postoffice, and a failed lookup leaves User as
            ' Nothing, which yields ErrorCannotFindUser.
            If String.IsNullOrEmpty(Request.MailboxSmtpAddress) Then
                User = oRequest.User
            Else
                If Not CylaTiaUtility.ResourceUserAccess.GetUserByEmailAddress(User, Request.MailboxSmtpAddress, Me.GetPostoffice()) Then
                    User = Nothing
                End If
            End If


            If Not (User Is Nothing) Then
                ' Have we been allowed to open this folder?
                Dim Access = New CylaTiaUtility.ResourceUserAccess(oRequest.User)
                ' Access is validated against the root path of the target mailbox, and FolderId
                ' also supplies the postoffice and mailbox used by every operation below.
                Dim FolderId = New ItemPathDetailsType("/", User.GetMailboxName(), Me.GetPostoffice())
                Access.ValidateAccess(FolderId, True)

                Dim ruleList As List(Of RuleType) = New List(Of RuleType)

                bHasAccess = Access.HasAccess("F")

                If (bHasAccess) Then

                    If Not Request.Operations Is Nothing Then
                        ' Any request that carries operations marks the mailbox's rules status
                        ' option as 1 before the operations run.
                        CylaTia.Configuration.Providers.Options.SetMailboxOption(Me.GetPostoffice(), User.GetMailboxName(), "MailBox-MailboxRulesStatus", "1")

                        For Each op In Request.Operations
                            ' Operations are matched by exact runtime type, so a subclass of these
                            ' operation types would fall through all three branches and be
                            ' skipped.
                            If op.GetType() Is GetType(CreateRuleOperationType) Then
                                Dim CreateRule As CreateRuleOperationType = op
                                ' A new rule gets a GUID as its filter action id and a criteria id
                                ' formed by prefixing CRT to it. The actions are written under
                                ' that CRT id as well, since sActionId is set from it.
                                Dim sNewActionId As String = StoreLibrary.getGUID
                                Dim sNewCritieraId As String = "CRT" & sNewActionId
                                Dim sActionId As String = sNewCritieraId


                                ' The filter is created enabled (1) or disabled (0) from the
                                ' rule's IsEnabled flag, and it combines its criteria with the AND
                                ' operator.
                                CylaTia.Administration.Filter.CreateFilter(CreateRule.Rule.DisplayName, IIf(CreateRule.Rule.IsEnabled, 1, 0), "", FolderId.Postoffice, FolderId.Mailbox, "", sNewActionId, CylaTia.Administration.Filter.FilterOperators.OperatorAnd)

                                If Not CreateRule.Rule.Conditions Is Nothing Then
                                    Me.IntialiseCriteria(sNewCritieraId, FolderId.Postoffice, FolderId.Mailbox)
                                    Me.SetRuleConditions(CreateRule.Rule.Conditions, sNewCritieraId, FolderId.Postoffice, FolderId.Mailbox, True)
                                End If

                                If Not CreateRule.Rule.Actions Is Nothing Then
                                    Me.SetRuleActions(CreateRule.Rule.Actions, sActionId, FolderId.Postoffice, FolderId.Mailbox)
                                End If
                            ElseIf (op.GetType() Is GetType(SetRuleOperationType)) Then
                                Dim SetRule As SetRuleOperationType = op
                                ' The existing filter is found by rule id in column 0 plus the
                                ' postoffice and mailbox columns. Its stored criteria and action
                                ' ids are reused, so conditions and actions overwrite the rows
                                ' already linked to it.
                                Dim Filters As Filters = New Filters(FolderId.Postoffice, FolderId.Mailbox, Nothing)
                                Dim MRule As ColumnMatchingRules = New ColumnMatchingRules
                                MRule.AddRule(0, SetRule.Rule.RuleId, False, True, False)
                                MRule.AddRule(7, FolderId.Postoffice, False, True, False)
                                MRule.AddRule(8, FolderId.Mailbox, False, True, False)

                                If (Filters.GetFirst(MRule)) Then
                                    Dim sNewCriteriaId = Filters.GetPropertyAsString(2, "")
                                    Dim sNewActionId = Filters.GetPropertyAsString(3, "")

                                    ' When the stored ids are empty, the criteria id falls back to
                                    ' CRT plus the rule id, and the action id falls back to that
                                    ' criteria id.
                                    If String.IsNullOrEmpty(sNewCriteriaId) Then
                                        sNewCriteriaId = "CRT" & SetRule.Rule.RuleId
                                    End If

                                    If String.IsNullOrEmpty(sNewActionId) Then sNewActionId = sNewCriteriaId

                                    ' Edit the filter details
                                    Dim ColumnValues As ColumnValues = New ColumnValues

                                    ' The stored enabled flag is an integer where any non-zero
                                    ' value counts as enabled. A column is only added when the
                                    ' requested value differs, so unchanged properties are not
                                    ' written.
                                    If SetRule.Rule.IsEnabled <> IIf(Filters.GetPropertyAsInteger(1, 0) <> 0, True, False) Then
                                        ColumnValues.AddValue(1, If(SetRule.Rule.IsEnabled, "1", "0"), False, True)
                                    End If

                                    ' The stored priority is one more than the requested value,
                                    ' while the comparison uses the requested value as is. A
                                    ' request with priority 2 against a stored 2 writes nothing,
                                    ' whereas priority 3 against a stored 2 writes 4.
                                    If SetRule.Rule.Priority <> Filters.GetPropertyAsInteger(9, 0) Then
                                        Dim Priority As Integer = SetRule.Rule.Priority + 1
                                        ColumnValues.AddValue(9, Priority, False, True)
                                    End If

                                    If (SetRule.Rule.DisplayName <> Filters.GetPropertyAsString(4, "")) Then
                                        ColumnValues.AddValue(4, SetRule.Rule.DisplayName, False, True)
                                    End If

                                    ' Edit runs only when at least one property changed;
                                    ' conditions and actions below are written either way.
                                    If ColumnValues.Count > 0 Then
                                        Filters.Edit(MRule, ColumnValues, True)
                                    End If


                                    If Not SetRule.Rule.Conditions Is Nothing Then
                                        Me.SetRuleConditions(SetRule.Rule.Conditions, sNewCriteriaId, FolderId.Postoffice, FolderId.Mailbox, True)
                                    End If

                                    If Not SetRule.Rule.Actions Is Nothing Then
                                        Me.SetRuleActions(SetRule.Rule.Actions, sNewActionId, FolderId.Postoffice, FolderId.Mailbox)
                                    End If

                                    Filters.Commit()
                                    EWSUtility.SetSuccessResponseMessage(Response, Nothing)

                                Else
                                    ' A rule id with no matching filter sets an internal server
                                    ' error rather than a not-found code.
                                    EWSUtility.SetErrorResponseMessage(Response, ResponseCodeType.ErrorInternalServerError, "Filter not found")
                                End If

                            ElseIf (op.GetType() Is GetType(DeleteRuleOperationType)) Then
                                Dim DeleteRule As DeleteRuleOperationType = op

                                ' Filters here is the type itself, since the Filters variable from
                                ' the set branch is out of scope. The filter is removed from the
                                ' mailbox of the access object's resource user rather than the
                                ' FolderId mailbox.
                                If (Filters.DeleteFilter(Me.GetPostoffice(), Access.ResourceUser.GetMailboxName(), DeleteRule.RuleId)) Then
                                    EWSUtility.SetSuccessResponseMessage(Response, Nothing)
                                Else
                                    EWSUtility.SetErrorResponseMessage(Response, ResponseCodeType.ErrorInternalServerError, "Filter not found")
                                End If
                            End If
                        Next

                    End If

                    ' Success is set once the operations loop finishes, whenever the caller holds
                    ' the F right.
                    EWSUtility.SetSuccessResponseMessage(Response, Nothing)

                    bResult = True

                Else
                    EWSUtility.SetErrorResponseMessage(Response, ResponseCodeType.ErrorAccessDenied, Nothing)

                    bResult = True
                End If
            Else
                EWSUtility.SetErrorResponseMessage(Response, ResponseCodeType.ErrorCannotFindUser, Nothing)

                bResult = True
            End If

        Catch ex As Exception
            ' Logs the exception message and stack trace, and the inner exception when there is
            ' one, under the request's user and id, then answers with ErrorInternalServerError.
            EWSSOAPRequest.LogDebug("Info: ErrorInternalServerError: " & ex.Message & vbCrLf & "Trace: " & ex.StackTrace, oRequest.User, oRequest.RequestId, Nothing)
            If (ex.InnerException IsNot Nothing) Then
                EWSSOAPRequest.LogRequest("Inner Exception: " & ex.InnerException.Message & vbCrLf & ex.InnerException.StackTrace, oRequest.User, oRequest.RequestId, Nothing)
            End If
            EWSUtility.SetErrorResponseMessage(Response, ResponseCodeType.ErrorInternalServerError, Nothing)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Serialises Response as an UpdateInboxRulesResponse element in the EWS messages namespace
    ''' through the cached serialiser. Any exception makes it return False instead of propagating.
    ''' </summary>
    Public Function WriteResult(ByRef xmlWriter As XmlWriter) As Boolean
        Try
            EWSTypeWriter.CachedSerialiser.WriteType(xmlWriter, Response, GetType(UpdateInboxRulesResponseType), "UpdateInboxRulesResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
            WriteResult = True
        Catch ex As Exception
            WriteResult = False
        End Try
    End Function


    ''' <summary>
    ''' Writes the envelope start, header and body start, then the result, then closes the body.
    ''' Returns True even when WriteResult reports a failure, since that result is not checked.
    ''' </summary>
    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        WriteResponse = True
        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)

        Me.WriteResult(xmlWriter)

        WriteBodyEnd(xmlWriter)
    End Function
End Class
