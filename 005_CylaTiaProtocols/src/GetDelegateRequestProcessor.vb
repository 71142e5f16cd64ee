' Answers a delegate lookup over SOAP. ParseRequest reads the request element into Request,
' Execute builds Response from the delegate access list of the current mailbox and post office,
' and WriteResponse serializes that Response inside the envelope. Each stored delegate entry
' becomes one DelegateUserResponseMessageType, with folder permission levels derived from the
' stored per-folder access codes. Entries that resolve to the anonymous or everyone placeholders
' are left out of the reply. Response is shared between Execute and WriteResult, so Execute has to
' run before any write.
Imports System.Web
Imports System.Xml
Imports PriraTo.DAVLib
Imports PriraTo.Core.Helper
Imports CylaTia.Protocols.EWS
Imports CylaTia.Settings
Imports CylaTiaUtility.Security
Imports CylaTia.Administration
Imports CylaTia.Store
Imports CylaTia.Protocols.CylaTiaUtility


Public Class GetDelegateRequestProcessor
     Inherits SOAPRequestProcessor

#Region " Request Types "
     ''' <summary>
     ''' Filled by ParseRequest; Execute does not read it, taking the mailbox from GetMailbox and
     ''' GetPostoffice instead.
     ''' </summary>
     Public Request As GetDelegateType = Nothing
#End Region

#Region " Response Types "
     ''' <summary>
     ''' Built by Execute and read by WriteResult; it stays Nothing until Execute runs, and
     ''' WriteResult uses it without a check.
     ''' </summary>
     Public Response As GetDelegateResponseMessageType = Nothing
#End Region

     Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
         MyBase.New(oSOAPRequest)
     End Sub

     Public Overrides Function ParseRequest() As Boolean
         Dim bRC As Boolean = False
         Dim xAttrib As XmlAttribute
         Dim xNodeItem As XmlElement

         Request = New GetDelegateType

         ' Attribute names are matched case-insensitively, so IncludePermissions and
         ' includepermissions both reach StringToBool, which converts the text into the field
         ' passed to it; any other attribute is ignored.
         For Each xAttrib In oRequest.xMethodNode.Attributes
             Select Case xAttrib.LocalName.ToLower
                 Case "includepermissions" : EWSUtility.StringToBool(xAttrib.Value, Request.IncludePermissions)
             End Select
         Next

         ' Only a Mailbox child is read, parsed with the request's namespace manager; other child
         ' elements are skipped without a warning.
         For Each xNodeItem In oRequest.xMethodNode.ChildNodes

             Select Case xNodeItem.LocalName.ToLower()
                 Case "mailbox" : TypeParser.Parse(xNodeItem, Request.Mailbox, oRequest.nm)
             End Select

         Next

         Return bRC
     End Function

     Public Overrides Function Execute() As Boolean
         Dim bRC As Boolean = True

         Response = New GetDelegateResponseMessageType
         ' The outer message is marked successful before any lookup, and nothing later in Execute
         ' changes it, so a mailbox with no delegates still yields a success with no
         ' ResponseMessages element.
         EWSUtility.SetSuccessResponseMessage(Response, Nothing)
         ' Delivery mode is fixed to DelegatesOnly whatever the stored delegate data says.
         Response.DeliverMeetingRequestsSpecified = True
         Response.DeliverMeetingRequests = DeliverMeetingRequestsType.DelegatesOnly

         Dim delegateResponses As New List(Of DelegateUserResponseMessageType)


         ' A Nothing result skips the loop, leaving delegateResponses empty, which still becomes
         ' an empty array at the end.
         Dim resourceList As ResourceUserAccess.DelegateAccess = ResourceUserAccess.GetDelegateAccess(GetMailbox, GetPostoffice, Nothing)
         If resourceList IsNot Nothing Then
             ' Each key identifies one delegate and is parsed into an EWSUser; the value holds
             ' that delegate's per-folder access entries.
             For Each de As KeyValuePair(Of String, ResourceUserAccess.UserAccess) In resourceList

                 ' create response
                 Dim delegateResponse As New DelegateUserResponseMessageType
                 delegateResponse.DelegateUser = New DelegateUserType
                 delegateResponse.DelegateUser.UserId = New UserIdType

                 Dim delegateUser As New EWSUser
                 delegateUser.Parse(de.Key)
                 Dim userName = delegateUser.GetMailboxName
                 ' Placeholder names map to distinguished users; any other name fills SID, SMTP
                 ' address and display name from the parsed user.
                 Select Case userName
                     Case "{$ANONYMOUS}"
                         delegateResponse.DelegateUser.UserId.DistinguishedUserSpecified = True
                         delegateResponse.DelegateUser.UserId.DistinguishedUser = DistinguishedUserType.Anonymous
                     Case "{$EVERYONE}"
                         delegateResponse.DelegateUser.UserId.DistinguishedUserSpecified = True
                         delegateResponse.DelegateUser.UserId.DistinguishedUser = DistinguishedUserType.Default
                     Case Else
                         delegateResponse.DelegateUser.UserId.SID = delegateUser.GetMailboxSID
                         delegateResponse.DelegateUser.UserId.PrimarySmtpAddress = delegateUser.GetDefaultEMailAddress
                         delegateResponse.DelegateUser.UserId.DisplayName = delegateUser.GetMailboxName
                 End Select

                 ' Distinguished entries fail this test and are never added to delegateResponses,
                 ' so anonymous and everyone grants are dropped from the reply.
                 If Not delegateResponse.DelegateUser.UserId.DistinguishedUserSpecified Then
                     ' All six folders start at None with their Specified flags off, so a folder
                     ' missing from the stored resources stays unspecified instead of being
                     ' reported as None.
                     delegateResponse.DelegateUser.DelegatePermissions = New DelegatePermissionsType
                     delegateResponse.DelegateUser.DelegatePermissions.CalendarFolderPermissionLevelSpecified = False
                     delegateResponse.DelegateUser.DelegatePermissions.CalendarFolderPermissionLevel = DelegateFolderPermissionLevelType.None
                     delegateResponse.DelegateUser.DelegatePermissions.InboxFolderPermissionLevelSpecified = False
                     delegateResponse.DelegateUser.DelegatePermissions.InboxFolderPermissionLevel = DelegateFolderPermissionLevelType.None
                     delegateResponse.DelegateUser.DelegatePermissions.ContactsFolderPermissionLevelSpecified = False
                     delegateResponse.DelegateUser.DelegatePermissions.ContactsFolderPermissionLevel = DelegateFolderPermissionLevelType.None
                     delegateResponse.DelegateUser.DelegatePermissions.NotesFolderPermissionLevelSpecified = False
                     delegateResponse.DelegateUser.DelegatePermissions.NotesFolderPermissionLevel = DelegateFolderPermissionLevelType.None
                     delegateResponse.DelegateUser.DelegatePermissions.JournalFolderPermissionLevelSpecified = False
                     delegateResponse.DelegateUser.DelegatePermissions.JournalFolderPermissionLevel = DelegateFolderPermissionLevelType.None
                     delegateResponse.DelegateUser.DelegatePermissions.TasksFolderPermissionLevelSpecified = False
                     delegateResponse.DelegateUser.DelegatePermissions.TasksFolderPermissionLevel = DelegateFolderPermissionLevelType.None


                     ' Resource names are compared lowercased and names outside the six folders
                     ' are ignored. Access code F maps to Author and any other code to Reviewer;
                     ' for example an entry named Calendar with code F sets
                     ' CalendarFolderPermissionLevel to Author and marks it specified. If two
                     ' entries name the same folder, the later one wins.
                     For Each folderResource In de.Value.Resources
                         Select Case folderResource.Value.Resource.ToLowerInvariant
                             Case "calendar"
                                 delegateResponse.DelegateUser.DelegatePermissions.CalendarFolderPermissionLevelSpecified = True
                                 delegateResponse.DelegateUser.DelegatePermissions.CalendarFolderPermissionLevel = IIf(folderResource.Value.Access = "F", DelegateFolderPermissionLevelType.Author, DelegateFolderPermissionLevelType.Reviewer)
                             Case "inbox"
                                 delegateResponse.DelegateUser.DelegatePermissions.InboxFolderPermissionLevelSpecified = True
                                 delegateResponse.DelegateUser.DelegatePermissions.InboxFolderPermissionLevel = IIf(folderResource.Value.Access = "F", DelegateFolderPermissionLevelType.Author, DelegateFolderPermissionLevelType.Reviewer)
                             Case "contacts"
                                 delegateResponse.DelegateUser.DelegatePermissions.ContactsFolderPermissionLevelSpecified = True
                                 delegateResponse.DelegateUser.DelegatePermissions.ContactsFolderPermissionLevel = IIf(folderResource.Value.Access = "F", DelegateFolderPermissionLevelType.Author, DelegateFolderPermissionLevelType.Reviewer)
                             Case "notes"
                                 delegateResponse.DelegateUser.DelegatePermissions.NotesFolderPermissionLevelSpecified = True
                                 delegateResponse.DelegateUser.DelegatePermissions.NotesFolderPermissionLevel = IIf(folderResource.Value.Access = "F", DelegateFolderPermissionLevelType.Author, DelegateFolderPermissionLevelType.Reviewer)
                             Case "journal"
                                 delegateResponse.DelegateUser.DelegatePermissions.JournalFolderPermissionLevelSpecified = True
                                 delegateResponse.DelegateUser.DelegatePermissions.JournalFolderPermissionLevel = IIf(folderResource.Value.Access = "F", DelegateFolderPermissionLevelType.Author, DelegateFolderPermissionLevelType.Reviewer)
                             Case "tasks"
                                 delegateResponse.DelegateUser.DelegatePermissions.TasksFolderPermissionLevelSpecified = True
                                 delegateResponse.DelegateUser.DelegatePermissions.TasksFolderPermissionLevel = IIf(folderResource.Value.Access = "F", DelegateFolderPermissionLevelType.Author, DelegateFolderPermissionLevelType.Reviewer)
                         End Select
                     Next

                     ' The delegate counts as the mailbox owner when its display name, taken from
                     ' GetMailboxName, equals GetMailbox(); only then are meeting copies and
                     ' private items enabled, while both flags are emitted as specified for every
                     ' delegate.
                     Dim bIsSelf As Boolean = delegateResponse.DelegateUser.UserId.DisplayName = GetMailbox()
                     delegateResponse.DelegateUser.ReceiveCopiesOfMeetingMessagesSpecified = True
                     delegateResponse.DelegateUser.ReceiveCopiesOfMeetingMessages = bIsSelf
                     delegateResponse.DelegateUser.ViewPrivateItemsSpecified = True
                     delegateResponse.DelegateUser.ViewPrivateItems = bIsSelf

                     delegateResponses.Add(delegateResponse)
                 End If
             Next
         End If

         ' Assigned even when empty, so WriteResult sees a zero-length array rather than Nothing.
         Response.ResponseMessages = delegateResponses.ToArray()

         Return bRC
     End Function

     ''' <summary>
     ''' Writes GetDelegateResponse in the messages namespace: the shared response content first,
     ''' then the per-delegate ResponseMessages only when at least one exists, then
     ''' DeliverMeetingRequests as the enum member's name, such as DelegatesOnly.
     ''' </summary>
     Public Sub WriteResult(ByVal xmlWriter As XmlWriter)

         xmlWriter.WriteStartElement("m", "GetDelegateResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")

         ' Mailbox and Permissions
         EWSTypeWriter.WriteResponseMessageContent(xmlWriter, Response)
         If Response.ResponseMessages IsNot Nothing AndAlso Response.ResponseMessages.Count > 0 Then
             xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")

             For Each userResponse As DelegateUserResponseMessageType In Response.ResponseMessages
                 EWSTypeWriter.WriteType(xmlWriter, userResponse, "DelegateUserResponseMessageType")
             Next

             xmlWriter.WriteEndElement() 'ResponseMessages
         End If
         If Response.DeliverMeetingRequestsSpecified Then : xmlWriter.WriteElementString("DeliverMeetingRequests", "http://schemas.microsoft.com/exchange/services/2006/messages", [Enum].GetName(GetType(DeliverMeetingRequestsType), Response.DeliverMeetingRequests)) : End If

         xmlWriter.WriteEndElement()

     End Sub


     ''' <summary>
     ''' Emits the envelope start, header and body start before the result and closes the body
     ''' afterwards; WriteResult relies on the body already being open.
     ''' </summary>
     Public Overrides Function WriteResponse(ByRef xmlWriter As XmlWriter) As Boolean
         Dim bRC As Boolean = True

         WriteEnvelopeStart(xmlWriter)
         WriteHeader(xmlWriter)
         WriteBodyStart(xmlWriter, True, True)

         WriteResult(xmlWriter)

         WriteBodyEnd(xmlWriter)

         Return bRC
     End Function
 End Class
