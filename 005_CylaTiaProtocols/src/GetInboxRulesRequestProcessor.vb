' Answers an EWS GetInboxRules SOAP call by reading the target mailbox's stored filters and
' returning them as EWS rules. ParseRequest fills Request from the method node. Execute then
' resolves the mailbox, checks the caller's access and builds Response. WriteResponse serialises
' Response inside the SOAP envelope, so Execute must run before it. Each stored filter becomes one
' RuleType: its actions come from the filter's FilterTask rows and its conditions from its
' FilterCriteria rows. Failures are reported as response codes inside Response, not through the
' Boolean results.
Imports System.Xml
Imports CylaTia.Protocols.EWS

#Region "Get Inbox Rules Request"

''' <summary>
''' Request holds the parsed input and Response the built output; both stay Nothing until
''' ParseRequest and Execute have run.
''' </summary>
Public Class GetInboxRulesRequestProcessor
    Inherits SOAPRequestProcessor

    Public Request As GetInboxRulesRequestType = Nothing
    Public Response As GetInboxRulesResponseType = Nothing

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    ''' <summary>
    ''' Only direct children of the method node are scanned, and local names are matched
    ''' case-insensitively, so MailboxSmtpAddress is taken in any casing. Other children are
    ''' ignored, and a repeated element leaves its last value. The function returns True on every
    ''' path. When the element is absent, MailboxSmtpAddress keeps its default, which Execute treats
    ''' as the caller's own mailbox.
    ''' </summary>
    Public Overrides Function ParseRequest() As Boolean
        Request = New GetInboxRulesRequestType

        For Each oNode As XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case oNode.LocalName.ToLower
                Case "mailboxsmtpaddress"
                    Request.MailboxSmtpAddress = oNode.InnerText
            End Select
        Next

        ParseRequest = True
    End Function

    ''' <summary>
    ''' Returns the address that Common.StripAddress extracts, or the raw entry when that yields
    ''' nothing. Null or empty input gives String.Empty, so a non-empty recipient entry never ends
    ''' with an empty EmailAddress just because it could not be reduced.
    ''' </summary>
    Private Function StripAddressEx(ByVal sValue As String)
        Dim sResult As Object = String.Empty

        If Not String.IsNullOrEmpty(sValue) Then
            Dim sEmail = Common.StripAddress(sValue)
            If String.IsNullOrEmpty(sEmail) Then
                sResult = sValue
            Else
                sResult = sEmail
            End If
        End If

        Return sResult
    End Function

    ''' <summary>
    ''' Returns True on every path; success or failure travels only in the response code set on
    ''' Response.
    ''' </summary>
    Public Overrides Function Execute() As Boolean
        Execute = True

        Response = New GetInboxRulesResponseType

        Dim oResourceUser As EWSUser = Nothing

        ' An empty address means the caller wants their own mailbox. Otherwise the address is
        ' looked up in the current postoffice, and a failed lookup is treated the same as no user.
        If String.IsNullOrEmpty(Request.MailboxSmtpAddress) Then
            oResourceUser = oRequest.User
        Else
            If Not CylaTiaUtility.ResourceUserAccess.GetUserByEmailAddress(oResourceUser, Request.MailboxSmtpAddress, GetPostoffice) Then
                oResourceUser = Nothing
            End If
        End If

        ' Both an unknown address and a missing user end here with ErrorItemNotFound and no rules.
        If oResourceUser Is Nothing Then
            EWSUtility.SetErrorResponseMessage(Response, ResponseCodeType.ErrorItemNotFound, Nothing)
            Exit Function
        End If

        'If They cant access they cant get it!
        Dim oResourceUserAccess As New CylaTiaUtility.ResourceUserAccess(oRequest.User)
        ' Access is checked against the root path of the target mailbox. Whether any filters are
        ' returned is decided by the later HasAccess check, not by the result of ValidateAccess.
        Dim oItemPath As New ItemPathDetailsType("/", oResourceUser.GetMailboxName, GetPostoffice)
        oResourceUserAccess.ValidateAccess(oItemPath, True)

        Dim oColSingleRule = New List(Of RuleType)
        ' Without the "F" access the filter read is skipped entirely, and the else branch returns
        ' ErrorAccessDenied with no rules.
        Dim EwsuserCanSeefilters = oResourceUserAccess.HasAccess("F")

        If EwsuserCanSeefilters Then
            Dim sPostoffice = GetPostoffice()
            ' The mailbox name comes from the access object's resource user, so filters, tasks and
            ' criteria are all read from the target mailbox.
            Dim sMailbox = oResourceUserAccess.ResourceUser.GetMailboxName()

            Using oEWSFilters As New CylaTia.Configuration.Providers.Filters(sPostoffice, sMailbox, Nothing)
                ' Priority is the fetch position: the first filter gets 0, the second 1, and so
                ' on. Rule order therefore follows the order in which Fetch returns rows.
                Dim iCount As Integer = 0
                For Each oResult As Configuration.AdapterBase.ColumnValues In oEWSFilters.Fetch(Nothing)
                    Dim oSingleRule = New CylaTia.Protocols.EWS.RuleType
                    oSingleRule.RuleId = oResult.GetPropertyAsString(0)
                    oSingleRule.Priority = iCount
                    iCount += 1
                    oSingleRule.DisplayName = oResult.GetPropertyAsString(4)
                    ' Only the value 1 in column 1 counts as enabled; a missing value defaults to
                    ' 0 and gives a disabled rule.
                    oSingleRule.IsEnabled = (oResult.GetPropertyAsInteger(1, 0) = 1)

                    Dim sRuleOption = oResult.GetPropertyAsString(2)
                    Dim RuleName = oResult.GetPropertyAsString(3)
                    ' Tasks are looked up by column 3, falling back to column 2 when column 3 is
                    ' empty, while criteria below are always looked up by column 2.
                    If String.IsNullOrEmpty(RuleName) Then RuleName = sRuleOption

                    Dim oEwsFilterTask As New Configuration.Providers.FilterTask(RuleName, sPostoffice, sMailbox, "")
                    ' Actions is created before any task row is read, so every rule carries an
                    ' actions object even when it has no tasks.
                    oSingleRule.Actions = New CylaTia.Protocols.EWS.RuleActionsType

                    For Each oTaskResult In oEwsFilterTask.Fetch(Nothing)

                        Dim iActionType = oTaskResult.GetPropertyAsInteger(0, 0)

                        ' Rows whose column 0 is 0 carry no action and are skipped.
                        If iActionType = 0 Then Continue For

                        Dim sValue = oTaskResult.GetPropertyAsString(1)
                        Dim sHeader = oTaskResult.GetPropertyAsString(2)
                        Dim sAction = oTaskResult.GetPropertyAsString(3)

                        ' Each row sets a single property, so a later row overwrites an earlier
                        ' one. For example, MOVE followed by JUNK leaves MoveToFolder pointing at
                        ' the junk folder.
                        Select Case sAction
                            Case "QUARANTINE"
                                oSingleRule.Actions.MoveToFolder = Nothing
                            Case "MOVE"
                                ' For MOVE and COPY, the header column holds the folder's relative
                                ' path. That path is encoded into a folder id with an empty change
                                ' key.
                                Dim oTargetFolder As New TargetFolderIdType
                                Dim oItemPathDetailsType = New ItemPathDetailsType
                                oItemPathDetailsType.Postoffice = GetPostoffice()
                                ' These folder ids are built from GetPostoffice and GetMailbox,
                                ' not from sMailbox.
                                oItemPathDetailsType.Mailbox = GetMailbox()
                                oItemPathDetailsType.RelativePath = sHeader
                                Dim oNewFolder = oItemPathDetailsType
                                oTargetFolder.Item = New FolderIdType With {.Id = oNewFolder.GetEncodedPath(True, ""), .ChangeKey = ""}
                                oSingleRule.Actions.MoveToFolder = oTargetFolder
                            Case "COPY"
                                Dim oTargetFolder As New TargetFolderIdType
                                Dim oItemPathDetailsType = New ItemPathDetailsType
                                oItemPathDetailsType.Postoffice = GetPostoffice()
                                oItemPathDetailsType.Mailbox = GetMailbox()
                                oItemPathDetailsType.RelativePath = sHeader
                                Dim oNewFolder = oItemPathDetailsType
                                oTargetFolder.Item = New FolderIdType With {.Id = oNewFolder.GetEncodedPath(True, ""), .ChangeKey = ""}
                                oSingleRule.Actions.CopyToFolder = oTargetFolder
                            Case "JUNK"
                                Dim oTargetFolder As New TargetFolderIdType
                                Dim oItemPathDetailsType = New ItemPathDetailsType
                                oItemPathDetailsType.Postoffice = GetPostoffice()
                                oItemPathDetailsType.Mailbox = GetMailbox()
                                ' A junk action has no stored folder, so its target path is mapped
                                ' from the well-known junk e-mail folder.
                                oItemPathDetailsType.RelativePath = EWSUtility.GetFolderPathFromDistinguishedName(DistinguishedFolderIdNameType.junkemail)
                                Dim oNewFolder = oItemPathDetailsType
                                oTargetFolder.Item = New FolderIdType With {.Id = oNewFolder.GetEncodedPath(True, ""), .ChangeKey = ""}
                                oSingleRule.Actions.MoveToFolder = oTargetFolder
                            Case "COPY_TO_BADMAIL"
                                oSingleRule.Actions.CopyToFolder = Nothing
                            Case "COPY_TO_QUARANTINE"
                                oSingleRule.Actions.CopyToFolder = Nothing
                            Case "DELETE"
                                ' Here and in the other Specified pairs, the flag marks the value
                                ' as present so that it is written out.
                                oSingleRule.Actions.PermanentDeleteSpecified = True
                                oSingleRule.Actions.PermanentDelete = True
                            Case "NOTIFY_SENDER"
                                oSingleRule.Actions.ServerReplyWithMessage = Nothing
                            Case "NOTIFY_RECIPIENTS"
                                If Not String.IsNullOrEmpty(sHeader) Then
                                    Dim oResults = New List(Of EmailAddressType)
                                    ' The header column is a comma-separated list: "a,b" gives two
                                    ' recipients. StringSplitOptions.None keeps empty entries, and
                                    ' StripAddressEx turns each empty entry into String.Empty.
                                    For Each sTo In sHeader.Split({","}, StringSplitOptions.None)
                                        oResults.Add(New EmailAddressType With {
                                            .EmailAddress = StripAddressEx(sTo),
                                            .RoutingType = "SMTP",
                                            .OriginalDisplayName = Common.StripAddress(sTo),
                                            .MailboxTypeSpecified = False
                                        })
                                    Next
                                    oSingleRule.Actions.RedirectToRecipients = oResults.ToArray
                                End If
                            Case "NOTIFY_ADDRESS"
                                'Not a property of a rule
                            Case "FORWARD_TO_ADDRESS"
                                ' An empty header produces no ForwardToRecipients; only
                                ' ForwardAsAttachmentToRecipients is cleared.
                                If Not String.IsNullOrEmpty(sHeader) Then
                                    Dim oResults = New List(Of EmailAddressType)
                                    For Each sTo In sHeader.Split({","}, StringSplitOptions.None)
                                        oResults.Add(New EmailAddressType With {
                                            .EmailAddress = StripAddressEx(sTo),
                                            .RoutingType = "SMTP",
                                            .OriginalDisplayName = Common.StripAddress(sTo),
                                            .MailboxTypeSpecified = False
                                        })
                                    Next
                                    oSingleRule.Actions.ForwardToRecipients = oResults.ToArray
                                Else
                                    oSingleRule.Actions.ForwardAsAttachmentToRecipients = Nothing
                                End If
                            Case "EXECUTE_APPLICATION"
                                'Not a property of a rule
                            Case "ADD_HEADER"
                                'Not a property of a rule
                            Case "ADD_SUBJECT_PREFIX"
                                'Not a property of a rule
                            Case "EXTRA_ACTION_MARKASSPAM"
                                'Not a property of a rule
                            Case "STOP_PROCESSING"
                                oSingleRule.Actions.StopProcessingRulesSpecified = True
                                oSingleRule.Actions.StopProcessingRules = True
                            Case Else
                                ' An unrecognised action name only clears AssignCategories.
                                oSingleRule.Actions.AssignCategories = Nothing
                        End Select
                    Next


                    ' Criteria are keyed by the column 2 value, even when tasks were read under
                    ' column 3.
                    Dim dEwsFilterCriteria = New CylaTia.Configuration.Providers.FilterCriteria(sRuleOption, sPostoffice, sMailbox, "")

                    ' Conditions is created only when at least one criteria row exists, so a
                    ' filter without criteria leaves Conditions unset.
                    If dEwsFilterCriteria.FindFirst(Nothing) Then

                        oSingleRule.Conditions = New RulePredicatesType

                        Do
                            Dim iType = dEwsFilterCriteria.GetPropertyAsInteger(1, 0)
                            Dim sValue = dEwsFilterCriteria.GetPropertyAsString(2, "")

                            Dim iFound = dEwsFilterCriteria.GetPropertyAsInteger(0, 0)
                            ' Inside a Do...Loop While, Continue Do jumps to the FindNext test. A
                            ' row whose column 0 is 0 is therefore skipped without ending the
                            ' walk.
                            If iFound = 0 Then Continue Do

                            ' Later rows overwrite earlier ones here as well. TO_MATCHING,
                            ' CC_MATCHING and TO_OR_CC_MATCHING all write
                            ' ContainsRecipientStrings, so only the last of them survives.
                            Select Case iType
                                Case DetailsType.HEADER_FIELD_SET_TO_NOT_NULL
                                    'Not exposed on Windows client, do not expose
                                Case DetailsType.HEADER_FIELD_SET_TO_NULL
                                    'Not exposed on Windows client, do not expose
                                Case DetailsType.SUBJECT_CONTAINS
                                    ' Split on "," turns "a,b" into two strings, while an empty
                                    ' value gives a one-element array holding an empty string.
                                    oSingleRule.Conditions.ContainsSubjectStrings = sValue.Split(",")
                                Case DetailsType.BODY_CONTAINS
                                    oSingleRule.Conditions.ContainsBodyStrings = sValue.Split(",")
                                Case DetailsType.TO_MATCHING
                                    oSingleRule.Conditions.ContainsRecipientStrings = sValue.Split(",")
                                Case DetailsType.CC_MATCHING
                                    oSingleRule.Conditions.ContainsRecipientStrings = sValue.Split(",")
                                Case DetailsType.TO_OR_CC_MATCHING
                                    If Not String.IsNullOrEmpty(sValue) Then
                                        oSingleRule.Conditions.ContainsRecipientStrings = sValue.Split(",")
                                    End If
                                    'These are combined on the windows client, there is no toorcc option!
                                Case DetailsType.PRIORITY_EQUALS_NORMAL
                                    oSingleRule.Conditions.Importance = ImportanceChoicesType.Normal
                                Case DetailsType.FROM_MATCHING
                                    oSingleRule.Conditions.ContainsSenderStrings = sValue.Split(",")
                                Case DetailsType.NOT_TO_ME
                                    'Not present in windows GUI
                                Case DetailsType.SAME_DOMAIN
                                    'Not exposed on Windows client, do not expose
                                Case DetailsType.HAS_ATTACHMENTS
                                    oSingleRule.Conditions.HasAttachmentsSpecified = True
                                    oSingleRule.Conditions.HasAttachments = True
                                Case DetailsType.SENSITIVITY_EQUALS
                                    ' SensitivitySpecified is set for any value. Only "1" assigns
                                    ' Private; any other value leaves Sensitivity as it already
                                    ' was.
                                    oSingleRule.Conditions.SensitivitySpecified = True
                                    If sValue = "1" Then
                                        oSingleRule.Conditions.Sensitivity = SensitivityChoicesType.Private
                                    End If
                                Case DetailsType.SMTP_HEADER
                                    'Extract the values of stuff we know - as EWS just wraps it up as complicated to parse headers
                                    If sValue.StartsWith("Disposition-Notification-To") Then
                                        ' Only the header name is tested with StartsWith, so any
                                        ' Disposition-Notification-To header marks the rule as
                                        ' matching read receipts.
                                        oSingleRule.Conditions.IsReadReceiptSpecified = True
                                        oSingleRule.Conditions.IsReadReceipt = True
                                    ElseIf sValue.StartsWith("Sensitivity:") Then
                                        oSingleRule.Conditions.SensitivitySpecified = True
                                        ' The tests run in order, so a value containing both
                                        ' Personal and Private maps to Personal. For example,
                                        ' "Sensitivity: Company-Confidential" gives Confidential,
                                        ' and an unrecognised value gives Normal.
                                        If sValue.Contains("Personal") Then
                                            oSingleRule.Conditions.Sensitivity = SensitivityChoicesType.Personal
                                        ElseIf sValue.Contains("Company-Confidential") Then
                                            oSingleRule.Conditions.Sensitivity = SensitivityChoicesType.Confidential
                                        ElseIf sValue.Contains("Private") Then
                                            oSingleRule.Conditions.Sensitivity = SensitivityChoicesType.Private
                                        Else
                                            oSingleRule.Conditions.Sensitivity = SensitivityChoicesType.Normal
                                        End If
                                    Else
                                        ' Any other header text is passed through as strings,
                                        ' split on commas.
                                        oSingleRule.Conditions.ContainsHeaderStrings = sValue.Split(",")
                                    End If
                                Case DetailsType.HAS_BEEN_RECEIVED
                                    'Not exposed on Windows client, do not expose
                                Case DetailsType.ANTI_VIRUS_DETECTED
                                    'Not exposed on Windows client, do not expose
                                Case DetailsType.FORWARDED_TO_INTENDED_HOST
                                    'Not exposed on Windows client, do not expose
                                Case DetailsType.FORWARDING_AVOIDED
                                    'Not exposed on Windows client, do not expose
                                Case DetailsType.WAS_OPENED
                                    'Not exposed on Windows client, do not expose
                                Case DetailsType.GROUPWISE_SPECIFIED
                                    'Not exposed on Windows client, do not expose
                                Case DetailsType.SIZE
                                    'Not exposed on Windows client, do not expose
                                Case DetailsType.DAYS
                                    'Not exposed on Windows client, do not expose
                                Case DetailsType.UID
                                    'Not exposed on Windows client, do not expose
                            End Select

                        Loop While dEwsFilterCriteria.FindNext

                    End If

                    ' The rule is added whether or not it received any actions or conditions.
                    oColSingleRule.Add(oSingleRule)

                Next
            End Using


            ' OutlookRuleBlobExists is always reported as False; only the rules built above are
            ' returned.
            Response.OutlookRuleBlobExistsSpecified = True
            Response.OutlookRuleBlobExists = False
            EWSUtility.SetSuccessResponseMessage(Response, Nothing)
            ' The rules are set after the success code, and they keep the fetch order counted by
            ' iCount.
            Response.InboxRules = oColSingleRule.ToArray
            Return Execute

        Else
            EWSUtility.SetErrorResponseMessage(Response, ResponseCodeType.ErrorAccessDenied, Nothing)
            Exit Function
        End If
    End Function


    ''' <summary>
    ''' Serialises Response as the GetInboxRulesResponse element in the EWS messages namespace. Any
    ''' exception during writing is caught and reported only as False.
    ''' </summary>
    Public Function WriteResult(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        Try
            EWSTypeWriter.CachedSerialiser.WriteType(xmlWriter, Response, GetType(GetInboxRulesResponseType), "GetInboxRulesResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the envelope start, header, body start, result and body end, in that order. The
    ''' function returns True whatever WriteResult reports.
    ''' </summary>
    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        WriteResponse = True
        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)
        WriteResult(xmlWriter)
        WriteBodyEnd(xmlWriter)
    End Function

End Class

#End Region
