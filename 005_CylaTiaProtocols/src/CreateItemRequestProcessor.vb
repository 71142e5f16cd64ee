Imports PriraTo.DAVLIB

Public Class CreateItemRequestProcessor
    Inherits SOAPRequestProcessor

    Public Request As EWS.CreateItemType = Nothing
    Public Response As EWS.CreateItemResponseType = Nothing

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    Public Overrides Function ParseRequest() As Boolean
        Dim bResult As Boolean = True

        Me.Request = New EWS.CreateItemType

        For Each oItemAttribute As System.Xml.XmlAttribute In oRequest.xMethodNode.Attributes
            Select Case oItemAttribute.LocalName.ToLower
                Case "messagedisposition"
                    Me.Request.MessageDispositionSpecified = True
                    Me.Request.MessageDisposition = System.Enum.Parse(GetType(EWS.MessageDispositionType), oItemAttribute.Value)

                Case "sendmeetinginvitations"
                    Me.Request.SendMeetingInvitationsSpecified = True
                    Me.Request.SendMeetingInvitations = System.Enum.Parse(GetType(EWS.CalendarItemCreateOrDeleteOperationType), oItemAttribute.Value)
            End Select
        Next

        For Each oHeaderNode As System.Xml.XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case oHeaderNode.LocalName.ToLower
                Case "saveditemfolderid"
                    TypeParser.Parse(oHeaderNode, Me.Request.SavedItemFolderId, oRequest.nm)
                Case "items"
                    TypeParser.Parse(oHeaderNode, Me.Request.Items, oRequest.nm)
                Case Else
                    DoAssert("Warning: CreateItem Parse Failure")
            End Select
        Next
        Return bResult
    End Function

    Public Function CancelMeetingRequest(ByVal ReferenceItem As ItemPathDetailsType, ByRef lstItemTypes As List(Of EWS.ItemType)) As Boolean
        'If the original item has an ID that can be read (requested in this virtual folder will have values)
        'If this is a file system request the user must have "send" (post) access Or read access to the file
        'The CREATE request works even for a virtual (Or to be more exact, the Root FORWARD SLASH) folder since all requests ARE performed
        'on the actual file system.

        Dim attendeeCI As VDataValue
        Dim lstOtherAttendees As List(Of EWS.EmailAddressType)
        Dim ATT_Attendee As List(Of KeyValuePair(Of String, VDataValue)) = Nothing
        Dim tempAttendeeMailBox As String
        Dim tValue As VDataValue
        Dim ss As EWSItemMessage.SendStatus
        Dim sOriginalSubject As String
        Dim sOrganizer As String

        Dim vCAL As New VCalendar

        If EWSItemCalendar.TryGetVCalendar(ReferenceItem, vCAL) Then
            lstOtherAttendees = New List(Of EWS.EmailAddressType)
            ' We have the target value for the original attendee
            ' Get the original organiser 
            attendeeCI = vCAL.Master.GetValue("ORGANIZER")

            sOrganizer = String.Empty ' This keeps the current user 
            If Not attendeeCI Is Nothing Then
                ' - Now, strip out everyone except this organizer (Because this guy will send it to the original Organizer.
                sOrganizer = CylaTiaUtility.NormalizeEmailAddress(attendeeCI.Value.ToLowerInvariant)
            End If

            ATT_Attendee = vCAL.Master.GetValuesMatching("ATTENDEE")

            If ATT_Attendee.Count >= 1 Then
                ' Send this message to all attendees except ourselves
                For Each oAttendee As KeyValuePair(Of String, VDataValue) In ATT_Attendee
                    tempAttendeeMailBox = CylaTiaUtility.NormalizeEmailAddress(oAttendee.Value.Value.ToLowerInvariant)
                    If sOrganizer <> tempAttendeeMailBox Then
                        ' Make sure we exclude the Organizer (Because they could be attending as well)
                        lstOtherAttendees.Add(EWSUtility.GetEMailAddress(tempAttendeeMailBox))
                    End If
                Next
            End If

            'Now we have an email to send
            If lstOtherAttendees.Count > 0 Then
                sOriginalSubject = ""
                ' Record the original subject....
                tValue = vCAL.Master.GetValue("SUMMARY")
                If Not tValue Is Nothing Then
                    sOriginalSubject = VDataSection.UnEscapeVDataValue(tValue.Value)
                Else
                    sOriginalSubject = "Meeting Request"
                End If

                ss = EWSItemCalendar.DispatchVCalendar(vCAL, New EWSUser With {.Account = ReferenceItem.Postoffice, .UserName = ReferenceItem.Mailbox}, lstOtherAttendees, , "Cancelled: " & sOriginalSubject, "CANCEL")
                EWSSOAPRequest.LogDebug("Send Status: " & ss.ToString, Me.oRequest.User, Me.oRequest.RequestId)
            End If

        Else
            EWSSOAPRequest.LogDebug("Unable to locate Calendar Item", Me.oRequest.User, Me.oRequest.RequestId)
        End If


        Dim oOpenStore As New StoreItem With { _
                                .Postoffice = ReferenceItem.Postoffice, _
                                .Mailbox = ReferenceItem.Mailbox, _
                                .Folder = ReferenceItem.RelativePath _
                                }

        oOpenStore.MessageClass = EWSUtility.GetStoreClassFromItemPath(ReferenceItem, 0)

        If oOpenStore.OpenFolder(1) > 0 Then
            oOpenStore.DeleteItem(ReferenceItem.FileName)
            oOpenStore.Save(1)
        End If

        Return True

    End Function

    Public Function ProcessMeetingRequest(ByVal ReferenceItem As ItemPathDetailsType, ByVal ParticipationStatus As String, ByRef lstItemTypes As List(Of EWS.ItemType), Optional ByVal sMethod As String = "REPLY") As Boolean
        'If the original item has an ID that can be read (requested in this virtual folder will have values)
        'If this is a file system request the user must have "send" (post) access Or read access to the file
        'The CREATE request works even for a virtual (Or to be more exact, the Root FORWARD SLASH) folder since all requests ARE performed
        'on the actual file system.

        Dim bResult As Boolean = True

        Dim sUID As String = ""
        Dim MyTargetCalendar As ItemPathDetailsType = Nothing
        Dim OpenCalendarStore As StoreItem
        Dim vCAL As New VCalendar
        Dim bStore As Boolean = False

        If EWSItemCalendar.TryGetVCalendar(ReferenceItem, vCAL) Then

            If ReferenceItem.RelativePath.ToLower = "/calendar" Then
                MyTargetCalendar = ReferenceItem.GetClone
            Else
                ' Store is true if this is not coming from the Calendar - we will store it in the Calendar
                bStore = True

                ' Look for the target item...
                sUID = vCAL.Master.GetStringValue("UID")

                If Not String.IsNullOrEmpty(sUID) Then
                    OpenCalendarStore = New StoreItem With {.Postoffice = ReferenceItem.Postoffice, .Mailbox = ReferenceItem.Mailbox, .Folder = "/calendar"}
                    OpenCalendarStore.MessageClass = EWSUtility.GetStoreClassFromItemPath(New ItemPathDetailsType With {.Postoffice = ReferenceItem.Postoffice, .Mailbox = ReferenceItem.Mailbox, .RelativePath = "/calendar"}, 0)
                    Dim iID As String = System.Guid.NewGuid.ToString
                    If EWSConfig.GlobalStoreFolderCacheManager.OpenFolder(OpenCalendarStore, iID) Then
                        MyTargetCalendar = New ItemPathDetailsType With {.Postoffice = ReferenceItem.Postoffice, .Mailbox = ReferenceItem.Mailbox, .RelativePath = "/calendar"}

                        If OpenCalendarStore.SelectItemByField("APPOINTMENTUID", sUID) = 1 Then ' Take the first
                            MyTargetCalendar.FileName = OpenCalendarStore.GetProperty("", "ME_ITEM_ID")
                        Else
                            MyTargetCalendar.FileName = ""
                        End If
                    End If
                End If

            End If

            ' Set our status message dynamically (If not a calendar target)
            Dim attendeeCI As VDataValue = Nothing

            Dim sAddresses = EWSItemCalendar.GetMailboxEMailAddresses(Me.GetMailbox, Me.GetPostoffice)
            If EWSItemCalendar.TryGetAttendee(vCAL, sAddresses, attendeeCI) Then
                EWSItemCalendar.SetAttendeeStatus(attendeeCI, ParticipationStatus)
                Dim sOutputCal As String = vCAL.Serialise

                ' If we OPENED our calendar to serialise to, this is the path
                If String.IsNullOrEmpty(MyTargetCalendar.FileName) Then
                    ' Only create new if we have not declined it.
                    ' Otherwise there is nothing more to do (calling AcceptItem for instance is considered declining when no fILENAME DOES exist)
                    If Not ParticipationStatus.ToLowerInvariant = "declined" Then
                        ' If this is a "Create" request LOCAL to the user (Our calendar is the same as the target calendar) - note that EXCHANGE effectively STORES the file if the target folder is not the same as the LOCAL User specific Calendar - i.e. IN ADDITION to sending

                        ' APPOINTMENT DOES NOT EXIST IN TARGET! Create the object with the same GUID and send it there!

                        ' Create the calendar item
                        MyTargetCalendar.FileName = StoreLibrary.getGUID & ".CAL"

                        Dim oAppointmentToStore As New Appointments.AppointmentItem With {.Mailbox = MyTargetCalendar.Mailbox, .Postoffice = MyTargetCalendar.Postoffice, .RelativeFolderPath = MyTargetCalendar.RelativePath}
                        If oAppointmentToStore.CreateAppointmentFromString(sOutputCal, 1, 0, MyTargetCalendar.FileName, System.TimeZoneInfo.Local.GetUtcOffset(Date.UtcNow).TotalMinutes * -1) Then
                            Dim oCalendarItem As EWS.ItemType = Nothing
                            oCalendarItem = New EWS.CalendarItemType
                            oCalendarItem.ItemId = New EWS.ItemIdType With {.Id = MyTargetCalendar.GetEncodedPath(True), .ChangeKey = EWSUtility.GetStoreItemChangeKey(MyTargetCalendar)}
                            oCalendarItem.ItemClass = "IPM.Appointment"

                            lstItemTypes.Add(oCalendarItem)
                        End If
                    End If

                Else
                    ' Update the existing appointment so that it's participation status is identical to the new item
                    Dim oAppointmentToStore As New Appointments.AppointmentItem With {.Mailbox = MyTargetCalendar.Mailbox, .Postoffice = MyTargetCalendar.Postoffice, .RelativeFolderPath = MyTargetCalendar.RelativePath}
                    oAppointmentToStore.MessageID = MyTargetCalendar.FileName

                    If ParticipationStatus.ToLowerInvariant = "declined" Then
                        ' Remove the appointment from the target
                        If String.IsNullOrEmpty(MyTargetCalendar.Instance) Then
                            oAppointmentToStore.AppointmentItemDelete()
                        Else
                            ' We have declined this instance - all other members must also update THEIR attendee status as they will not see this modified instance
                            ' Here we can't remove the instance, but we should add a new modified instance with this attendee value updated
                            ' For now, do nothing
                            EWSSOAPRequest.LogDebug("Declined item instance. Instance exception with modified attendee status should be added (but this has not been done)", Me.oRequest.User, Me.oRequest.RequestId)
                        End If

                    Else
                        oAppointmentToStore.UpdateAppointmentByString(sOutputCal, 1, 0, MyTargetCalendar.FileName, System.TimeZoneInfo.Local.GetUtcOffset(Date.UtcNow).TotalMinutes * -1)
                    End If


                    Dim oCalendarItem As EWS.ItemType = Nothing

                    oCalendarItem = New EWS.CalendarItemType
                    oCalendarItem.ItemId = New EWS.ItemIdType With {.Id = MyTargetCalendar.GetEncodedPath(True), .ChangeKey = EWSUtility.GetStoreItemChangeKey(MyTargetCalendar)}
                    oCalendarItem.ItemClass = "IPM.Appointment"

                    lstItemTypes.Add(oCalendarItem)
                End If

                ' User if the organizer if it's not us
                Dim lstOtherAttendees As New List(Of EWS.EmailAddressType)

                ' Final Organizer check - 
                Dim OrganizerCI As VDataValue

                OrganizerCI = vCAL.Master.GetValue("ORGANIZER")

                If Not OrganizerCI Is Nothing Then
                    lstOtherAttendees.Add(EWSUtility.GetEMailAddress(CylaTiaUtility.NormalizeEmailAddress(OrganizerCI.Value)))
                End If

                Dim sOriginalSubject As String = ""
                ' Record the original subject....
                Dim tValue As VDataValue = vCAL.Master.GetValue("SUMMARY")
                If Not tValue Is Nothing Then
                    sOriginalSubject = VDataSection.UnEscapeVDataValue(tValue.Value)
                Else
                    sOriginalSubject = "Meeting Request"
                End If

                ' Set the new subject to...
                Select Case ParticipationStatus.ToLowerInvariant
                    Case "accepted"
                        sOriginalSubject = sOriginalSubject.Insert(0, "Accepted: ")
                    Case "tentative"
                        sOriginalSubject = sOriginalSubject.Insert(0, "Tentative: ")
                    Case "declined"
                        sOriginalSubject = sOriginalSubject.Insert(0, "Declined: ")
                End Select

                If Not tValue Is Nothing Then
                    ' Record the original subject....
                    tValue.Value = VDataSection.EscapeVDataValue(sOriginalSubject)
                End If

                If lstOtherAttendees.Count > 0 Then
                    Dim myNewAttendee As VDataValue

                    ' Replace attendee with only the original attendee (but don't change the participation status i.e. assume true)
                    myNewAttendee = New VDataValue(attendeeCI.Value, attendeeCI.Attributes)
                    vCAL.Master.RemoveValue("ATTENDEE", "")
                    vCAL.Master.AddValue("ATTENDEE", myNewAttendee)

                    ' Tell all attendees that this appointment has changed (Only to ourselves)
                    Dim ss As EWSItemMessage.SendStatus
                    ss = EWSItemCalendar.DispatchVCalendar(vCAL, New EWSUser With {.Account = ReferenceItem.Postoffice, .UserName = ReferenceItem.Mailbox}, lstOtherAttendees, , sOriginalSubject, sMethod)
                    ' Otherwise we might push everyone to be knowing that we have accepted (mainly affects the organizer and other attendees)
                    If ss.Success Then
                        ' We have found the guy (We have sent the new MEETING REQUEST - Created a reply in the sent box).
                        ' Now create a response for this user here...
                        Dim TargetItemPath As ItemPathDetailsType = Nothing
                        If Not ReferenceItem Is Nothing Then
                            TargetItemPath = ReferenceItem.GetClone
                            TargetItemPath.FileName = ss.TargetMessageId
                            ss.SourceRelativeFolder = ss.SourceRelativeFolder
                            Dim oNewMeetingRequest As New EWS.MeetingRequestMessageType
                            oNewMeetingRequest.ItemId = New EWS.ItemIdType With {.Id = TargetItemPath.GetEncodedPath(True), .ChangeKey = EWSUtility.GetStoreItemChangeKey(TargetItemPath)}
                            oNewMeetingRequest.ItemClass = "IPM.Schedule.Meeting.Request"
                            lstItemTypes.Add(oNewMeetingRequest)
                        End If

                    End If
                End If

                ' Delete the source object
                If EWSConfig.AutoPurgeMeetingRequests.Value = 1 Then
                    If bStore Then
                        ' Only delete if this file has been transferred from the Inbox to a CALENDY (Delete from the InBOX)
                        Try
                            Dim bDeleteEventIsTrue = True
                            Dim sourceMsg As New CylaTia.Messages.MailMessage
                            sourceMsg.Postoffice = ReferenceItem.Postoffice
                            sourceMsg.UserName = ReferenceItem.Mailbox
                            sourceMsg.RelativeFolderPath = ReferenceItem.RelativePath
                            sourceMsg.MessageID = ReferenceItem.FileName
                            sourceMsg.DeleteMessage(bDeleteEventIsTrue, False)

                        Catch ex As Exception
                            DoAssert("Warning: Delete/Move Request Failed: " & ex.Message)
                        End Try
                    End If
                End If

            Else
                DoAssert("Missing Attendee")
            End If


        End If


        Return bResult
    End Function

    Public Overrides Function Execute() As Boolean
        Dim bResult As Boolean = True

        Me.Response = New EWS.CreateItemResponseType
        Me.Response.ResponseMessages = New EWS.ArrayOfResponseMessagesType

        Dim lstGenericResponses As New List(Of EWS.ResponseMessageType)
        Dim lstItemResponses As New List(Of EWS.ItemsChoiceType4)

        ' This defines the user specific home folder
        Dim sUserRoot As String = Common.GetMailRoot & "\" & Me.GetPostoffice & "\MAILROOT\" & Me.GetMailbox

        If Not Me.Request.Items Is Nothing Then
            Dim bSubmitOnCreate As Boolean = False
            Dim bSyncStateOnCreate As Boolean = False

            ' CreateItem can ONLY handle CREATE - Not DELETE BUT (And this only applies to the response) SAVED item is, for some reason a single response object
            ' this is only valid for SUCCESS (If we FAIL to create an object, the response return value will contain only the overall error message [1]
            If Request.MessageDispositionSpecified Then
                bSubmitOnCreate = (Request.MessageDisposition = EWS.MessageDispositionType.SendAndSaveCopy Or Request.MessageDisposition = EWS.MessageDispositionType.SendOnly)
                bSyncStateOnCreate = (Request.MessageDisposition = EWS.MessageDispositionType.SendAndSaveCopy Or Request.MessageDisposition = EWS.MessageDispositionType.SaveOnly)
            End If

            ' We always have at most ONE folder to create these items in
            For Each oStoreItem As EWS.ItemType In Me.Request.Items.Items

                If Me.Request.SavedItemFolderId Is Nothing Then
                    ' EWS can give us a <SIFI><id>inbox</id></sifi> as the primary folder.
                    ' Therefore, mask an EMPTY saveditemfolder request as home=subfolder/inbox when a sub class is specified and save the NEW <sifi>
                    ' Oherwise, look at the message itself
                    Me.Request.SavedItemFolderId = New EWS.TargetFolderIdType
                    EWSUtility.GetTargetFolderIdByObject(Me.Request.SavedItemFolderId.Item, oStoreItem, Me.Request.MessageDispositionSpecified, Me.Request.MessageDisposition)
                    ' THen fall through to the credentials that we base this on.
                End If

                Dim saveditemPathDetails As ItemPathDetailsType = EWSUtility.GetItemPathDetailsFromFolderId(Me.Request.SavedItemFolderId, oRequest.User)

                ' Set the prefered case on the postoffice and mailbox
                saveditemPathDetails.Postoffice = GetPostoffice()
                If String.IsNullOrEmpty(saveditemPathDetails.Mailbox) Then
                    saveditemPathDetails.Mailbox = Me.GetMailbox
                End If

                Dim oThisResponse As New EWS.ItemInfoResponseMessageType
                oThisResponse.ResponseClass = EWS.ResponseClassType.Success

                Dim lstNewItems As New List(Of EWS.ItemType)
                Dim oFolderAccess As New CylaTiaUtility.ResourceUserAccess(oRequest.User)
                ' Pass in null so that it gets set this time around and subsequent objects use it.
                oFolderAccess.ValidateAccess(saveditemPathDetails, True)

                ' CREATE can only exist for situations where the AUTHENTICATED user is a system user OR the target mailbox user
                If oFolderAccess.HasAccess("F") Then

                    ' ReADY FOR WRITING
                    Dim relativePath As String = saveditemPathDetails.RelativePath

                    relativePath = EWSUtility.NormalizeRelativePath(relativePath)

                    Dim ItemUID As String = ""
                    Dim sendOffItem As EWS.CalendarItemCreateOrDeleteOperationType = EWS.CalendarItemCreateOrDeleteOperationType.SendToNone ' Default to NONE

                    If Me.Request.SendMeetingInvitationsSpecified Then
                        sendOffItem = Me.Request.SendMeetingInvitations
                    End If

                    ' How does this respond when we open and delete this item? (Wonder if we can calculate the deletes on the item open scope)
                    ' And WRITE this object to that folder.
                    Dim oMailboxStore As StoreItem = Nothing
                    Dim AddToSyncState As Boolean = EWSConfig.AddToSyncStateOnCreate.Value = 1
                    Dim oStoreOpenFlags As Integer = 0
                    Dim oStoreObject As EWS.ItemType = Nothing

                    Select Case EWSUtility.GetFolderObjectTypeFromRelativePath(relativePath, saveditemPathDetails.Postoffice, saveditemPathDetails.Mailbox)
                        Case EWSUtility.EWSFolderObjectType.Contacts
                            ' This offers <DISTRIBUTIONLIST> and <CONTACT>
                            ' Default create the CONTACT
                            oStoreObject = New EWS.ContactItemType

                            If oStoreItem.GetType Is GetType(EWS.DistributionListType) Then
                                ' This will be a DISTRIBUTION LIST!
                                oStoreOpenFlags = &H36 ' 54
                            End If


                            Dim bCreateSuccess As Boolean = False

                            If CylaTiaUtility.OpenStoreFromPathDetails(oMailboxStore, saveditemPathDetails, oStoreOpenFlags) Then
                                Try
                                    If oStoreItem.GetType Is GetType(EWS.DistributionListType) Then
                                        ' Distribution List creation
                                        Dim oDistributionList As EWS.DistributionListType
                                        oDistributionList = DirectCast(oStoreItem, EWS.DistributionListType)

                                        bCreateSuccess = EWSItemDistributionList.CreateCylaTiaItem(oDistributionList, oMailboxStore, saveditemPathDetails)

                                        oStoreItem = oDistributionList

                                        If bCreateSuccess Then
                                            ' Return the created item in the response
                                            oStoreObject.ItemId = New EWS.ItemIdType With {.Id = saveditemPathDetails.GetEncodedPath(True), .ChangeKey = EWSUtility.GetStoreItemChangeKey(saveditemPathDetails)}
                                            oStoreObject.ItemClass = "IPM.DistList"

                                            lstNewItems.Add(oStoreObject)

                                            EWSUtility.SetSuccessResponseMessage(oThisResponse)
                                        Else
                                            EWSUtility.SetErrorResponseMessage(oThisResponse, EWS.ResponseCodeType.ErrorItemNotFound)
                                        End If
                                    Else
                                        Dim oCylaTiaContact As EWS.ContactItemType
                                        oCylaTiaContact = DirectCast(oStoreItem, EWS.ContactItemType)
                                        bCreateSuccess = EWSItemContact.CreateCylaTiaItem(oCylaTiaContact, oMailboxStore, saveditemPathDetails)
                                        oStoreItem = oCylaTiaContact

                                        If bCreateSuccess Then
                                            ' Return the created item in the response
                                            oStoreObject.ItemId = New EWS.ItemIdType With {.Id = saveditemPathDetails.GetEncodedPath(True), .ChangeKey = EWSUtility.GetStoreItemChangeKey(saveditemPathDetails)}
                                            oStoreObject.ItemClass = "IPM.Contact"

                                            lstNewItems.Add(oStoreObject)

                                            EWSUtility.SetSuccessResponseMessage(oThisResponse)
                                        Else
                                            EWSUtility.SetErrorResponseMessage(oThisResponse, EWS.ResponseCodeType.ErrorItemNotFound)
                                        End If
                                    End If
                                Catch ex As Exception
                                    DoAssert("Warning: CreateItem Failed: " & ex.Message)
                                    EWSUtility.SetErrorResponseMessage(oThisResponse, EWS.ResponseCodeType.ErrorItemNotFound)
                                End Try


                                oMailboxStore.CloseFolder()

                            Else
                                EWSUtility.SetErrorResponseMessage(oThisResponse, EWS.ResponseCodeType.ErrorItemNotFound)
                            End If


                        Case EWSUtility.EWSFolderObjectType.Tasks
                            ' This offers <TASKS>

                            ' Default create the TASK
                            oStoreObject = New EWS.TaskType

                            If CylaTiaUtility.OpenStoreFromPathDetails(oMailboxStore, saveditemPathDetails, oStoreOpenFlags) Then
                                ' Task creation
                                Dim oTask As EWS.TaskType = DirectCast(oStoreItem, EWS.TaskType)
                                Dim bCreateSuccess As Boolean


                                bCreateSuccess = EWSItemTask.CreateCylaTiaItem(oTask, oMailboxStore, saveditemPathDetails)
                                oStoreItem = oTask

                                If bCreateSuccess Then
                                    ' Return the created item in the response
                                    oStoreObject.ItemId = New EWS.ItemIdType With {.Id = saveditemPathDetails.GetEncodedPath(True), .ChangeKey = EWSUtility.GetStoreItemChangeKey(saveditemPathDetails)}
                                    oStoreObject.ItemClass = "IPM.Task"

                                    lstNewItems.Add(oStoreObject)

                                    EWSUtility.SetSuccessResponseMessage(oThisResponse)
                                Else
                                    EWSUtility.SetErrorResponseMessage(oThisResponse, EWS.ResponseCodeType.ErrorItemNotFound)
                                End If

                                oMailboxStore.CloseFolder()
                            Else
                                EWSUtility.SetErrorResponseMessage(oThisResponse, EWS.ResponseCodeType.ErrorItemNotFound)
                            End If

                        Case EWSUtility.EWSFolderObjectType.Calendar
                            ' This offers <APPOINTMENT> and <MEETINGREQUEST> : <CANCELLATION> and <MESSAGE> <- REPLYTO ALL,  REPLYTO and FORWARD - are ATTACHEMENTS BY COPY WELL WHICH SHOULD BE DEFINED ON A MESSAGE)
                            ' Default create the APPOINTMENT  
                            oStoreObject = New EWS.CalendarItemType

                            If CylaTiaUtility.OpenStoreFromPathDetails(oMailboxStore, saveditemPathDetails, oStoreOpenFlags) Then
                                ' Calendar (Appointment) creation
                                Dim CurrentUserEmailPrimaryEmailAddress As String = Me.oRequest.User.GetDefaultEMailAddress
                                Dim bCreateSuccess As Boolean
                                Dim oCalendarItem As EWS.CalendarItemType = DirectCast(oStoreItem, EWS.CalendarItemType)

                                bCreateSuccess = EWSItemCalendar.CreateCylaTiaItem(oCalendarItem, oMailboxStore, saveditemPathDetails, sendOffItem, CurrentUserEmailPrimaryEmailAddress)
                                oStoreItem = oCalendarItem

                                If bCreateSuccess Then
                                    ' Return the created item in the response
                                    oStoreObject.ItemId = New EWS.ItemIdType With {.Id = saveditemPathDetails.GetEncodedPath(True), .ChangeKey = EWSUtility.GetStoreItemChangeKey(saveditemPathDetails)}
                                    oStoreObject.ItemClass = "IPM.Appointment"

                                    lstNewItems.Add(oStoreObject)

                                    EWSUtility.SetSuccessResponseMessage(oThisResponse)
                                Else
                                    EWSUtility.SetErrorResponseMessage(oThisResponse, EWS.ResponseCodeType.ErrorItemNotFound)
                                End If

                                oMailboxStore.CloseFolder()
                            Else
                                EWSUtility.SetErrorResponseMessage(oThisResponse, EWS.ResponseCodeType.ErrorItemNotFound)
                            End If


                        Case Else
                            ' In this situation, we can only CREATE messages

                            If oStoreItem.GetType Is GetType(EWS.AcceptItemType) Then
                                ' SPECIAL CASE - ACCEPT MEETING REQUEST
                                ' ItemPathDetailsType should be configured for src item only.  Target is created internally
                                Dim oReferenceItem As New ItemPathDetailsType
                                oReferenceItem.Parse(DirectCast(oStoreItem, EWS.AcceptItemType).ReferenceItemId.Id, ItemPathDetailsType.PathObjectType.Unspecified)
                                If HasReferenceItemAccess(oReferenceItem) Then
                                    ProcessMeetingRequest(oReferenceItem, "ACCEPTED", lstNewItems)
                                    EWSUtility.SetSuccessResponseMessage(oThisResponse)
                                Else
                                    EWSUtility.SetErrorResponseMessage(oThisResponse, EWS.ResponseCodeType.ErrorCreateItemAccessDenied)
                                End If

                            ElseIf oStoreItem.GetType Is GetType(EWS.TentativelyAcceptItemType) Then
                                ' SPECIAL CASE - TENTATIVE ACCEPT MEETING REQUEST
                                ' ItemPathDetailsType should be configured for src item only.  Target is created internally
                                Dim oReferenceItem As New ItemPathDetailsType
                                oReferenceItem.Parse(DirectCast(oStoreItem, EWS.TentativelyAcceptItemType).ReferenceItemId.Id, ItemPathDetailsType.PathObjectType.Unspecified)
                                If HasReferenceItemAccess(oReferenceItem) Then
                                    ProcessMeetingRequest(oReferenceItem, "TENTATIVE", lstNewItems)
                                    EWSUtility.SetSuccessResponseMessage(oThisResponse)
                                Else
                                    EWSUtility.SetErrorResponseMessage(oThisResponse, EWS.ResponseCodeType.ErrorCreateItemAccessDenied)
                                End If

                            ElseIf oStoreItem.GetType Is GetType(EWS.DeclineItemType) Then
                                ' SPECIAL CASE - DECLINE MEETING REQUEST
                                ' ItemPathDetailsType should be configured for src item only.  Target is created internally
                                Dim oReferenceItem As New ItemPathDetailsType
                                oReferenceItem.Parse(DirectCast(oStoreItem, EWS.DeclineItemType).ReferenceItemId.Id, ItemPathDetailsType.PathObjectType.Unspecified)
                                If HasReferenceItemAccess(oReferenceItem) Then
                                    ProcessMeetingRequest(oReferenceItem, "DECLINED", lstNewItems)
                                    EWSUtility.SetSuccessResponseMessage(oThisResponse)
                                Else
                                    EWSUtility.SetErrorResponseMessage(oThisResponse, EWS.ResponseCodeType.ErrorCreateItemAccessDenied)
                                End If

                            ElseIf oStoreItem.GetType Is GetType(EWS.CancelCalendarItemType) Then
                                ' SPECIAL CASE - CANCEL MEETING
                                ' ItemPathDetailsType should be configured for src item only.  Target is created internally
                                Dim oReferenceItem As New ItemPathDetailsType
                                oReferenceItem.Parse(DirectCast(oStoreItem, EWS.CancelCalendarItemType).ReferenceItemId.Id, ItemPathDetailsType.PathObjectType.Unspecified)
                                If HasReferenceItemAccess(oReferenceItem) Then
                                    CancelMeetingRequest(oReferenceItem, lstNewItems)
                                    EWSUtility.SetSuccessResponseMessage(oThisResponse)
                                Else
                                    EWSUtility.SetErrorResponseMessage(oThisResponse, EWS.ResponseCodeType.ErrorCreateItemAccessDenied)
                                End If

                            ElseIf oStoreItem.GetType Is GetType(EWS.ItemType) Then

                                ' This is Creating a STICKY NOTE
                                ' The CREATE object always returns a <IPM.StickyNote>?

                                oStoreObject = New EWS.ItemType

                                ' Finally, we need an ItemId etc set for the return type...
                                Dim oItemPathDetails As New ItemPathDetailsType(relativePath, saveditemPathDetails.Mailbox, GetPostoffice)

                                If CylaTiaUtility.OpenStoreFromPathDetails(oMailboxStore, saveditemPathDetails) Then

                                    If EWSItemNote.CreateCylaTiaItem(oStoreItem, oMailboxStore, saveditemPathDetails) Then
                                        ' Return the created item in the response
                                        oStoreObject.ItemId = New EWS.ItemIdType With {.Id = saveditemPathDetails.GetEncodedPath(True), .ChangeKey = EWSUtility.GetStoreItemChangeKey(saveditemPathDetails)}
                                        oStoreObject.ItemClass = "IPM.StickyNote"

                                        lstNewItems.Add(oStoreObject)

                                        EWSUtility.SetSuccessResponseMessage(oThisResponse)
                                    Else
                                        EWSUtility.SetErrorResponseMessage(oThisResponse, EWS.ResponseCodeType.ErrorItemNotFound)
                                    End If

                                    oMailboxStore.CloseFolder()
                                Else
                                    EWSUtility.SetErrorResponseMessage(oThisResponse, EWS.ResponseCodeType.ErrorItemNotFound)
                                End If

                            Else
                                ' Default create the MESSAGE object
                                ' we can't set the file name..  Let the system calculate this value.
                                ' Only the ID will be returned in the response object.
                                oStoreObject = New EWS.MessageType

                                Dim oItemPathDetails As New ItemPathDetailsType(relativePath, saveditemPathDetails.Mailbox, GetPostoffice)
                                ' We know that oStoreObject is of base type MESSAGE
                                Dim ss As EWSItemMessage.SendStatus
                                ss = EWSItemMessage.CreateMessage(oStoreItem, oRequest.User, oItemPathDetails, bSyncStateOnCreate, bSubmitOnCreate)

                                If ss.Success Then
                                    ' Ensure the original is transformed and renames (fully completed - which gives us our final file name
                                    saveditemPathDetails.FileName = ss.SourceMessageId
                                    ' Ensure we point the user to the correct item LOCATION when we request it.
                                    oItemPathDetails.FileName = saveditemPathDetails.FileName

                                    ' If we are sending and NOT saving, then we don't have a file to report on.
                                    ' We don't need to report on the INCOMING mime message.  We ask for this by name on a REQUEST for an item,...
                                    ' So, do NOT waste good useless processing (like reading the message mime[1] headers)

                                    Dim bAddResponse = True

                                    If bAddResponse = True AndAlso AddToSyncState = False Then
                                        bAddResponse = Request.MessageDisposition <> EWS.MessageDispositionType.SendAndSaveCopy
                                    End If

                                    'EXCHANGEBUG: EWS - CREATE ITEM - if MESSAGEDISPOSITION = "MOVE/COPY" - then 
                                    ' No object is returned EVEN on sucess
                                    ' The object (file) is still COPIED - it USED to be moved with EWS BUT mail clienst could open objects
                                    ' did not throw an error (Even though they expected it) and do odd things to the users data. (Expected to act on a copy but FILE GOT MOVED!)
                                    ' NOW nothing is returned and nothing, sadly gets moved (even if requested)!

                                    If bAddResponse Then
                                        oStoreObject.ItemId = New EWS.ItemIdType With {.Id = oItemPathDetails.GetEncodedPath(True), .ChangeKey = EWSUtility.GetStoreItemChangeKey(oItemPathDetails)}
                                        oStoreObject.ItemClass = "IPM.Message"

                                        lstNewItems.Add(oStoreObject)
                                    End If

                                    EWSUtility.SetSuccessResponseMessage(oThisResponse)
                                Else
                                    EWSUtility.SetErrorResponseMessage(oThisResponse, EWS.ResponseCodeType.ErrorItemNotFound)
                                End If


                            End If
                    End Select

                    ' Create Sync State if required to do so
                    If AddToSyncState Then
                        Dim syncFolderState As EWSSyncState.FolderSyncState = Nothing
                        ' The SYNC STATE folder would not exist for these objects if thye wre JUST created.
                        ' THis will CREATE a sync state for that folder if one does not exist. (and return it)
                        EWSSyncState.TryGetFolderSyncState(syncFolderState, Request.SavedItemFolderId, "", oRequest.User, oRequest.GetSessionId, True)

                        If Not syncFolderState Is Nothing AndAlso oStoreObject IsNot Nothing AndAlso Not oStoreObject.ItemId Is Nothing Then
                            syncFolderState.AddSyncedItem(oStoreObject.ItemId)
                            syncFolderState.Save(oRequest.User, True)
                        End If
                    End If

                    If bSyncStateOnCreate Then
                        ' Notify engine of new content
                        If Not String.IsNullOrEmpty(saveditemPathDetails.FileName) Then
                            With New CylaTia.Connections.Notify
                                Dim sServerMessage As String = .BuildGenericResponseHeader("ADD", "MSG", GetPostoffice(), GetMailbox(), relativePath, "", .FormatDelimitedMessageList(saveditemPathDetails.FileName, ","))
                                Dim iResponseCode As Integer = .SendToAllClients(GetPostoffice(), GetMailbox(), relativePath, EWSConfig.ClientNotifyProtocol, sServerMessage, sServerMessage.Length)
                            End With
                        End If
                    End If

                Else
                    EWSUtility.SetErrorResponseMessage(oThisResponse, EWS.ResponseCodeType.ErrorCreateItemAccessDenied)
                End If

                If oThisResponse.ResponseClass = EWS.ResponseClassType.Success Then
                    oThisResponse.Items = New EWS.ArrayOfRealItemsType
                    oThisResponse.Items.Items = lstNewItems.ToArray
                Else
                    DoAssert("Warning: CreateItem Failed")
                End If

                lstGenericResponses.Add(oThisResponse)
                lstItemResponses.Add(EWS.ItemsChoiceType4.CreateItemResponseMessage)
            Next
        Else
            DoAssert("Warning: Programming issue")
        End If

        Me.Response.ResponseMessages.Items = lstGenericResponses.ToArray
        Me.Response.ResponseMessages.ItemsElementName = lstItemResponses.ToArray

        Return bResult
    End Function

    Private Function HasReferenceItemAccess(ByVal ReferenceItem As ItemPathDetailsType) As Boolean
        Dim oReferenceAccess As New CylaTiaUtility.ResourceUserAccess(oRequest.User)
        oReferenceAccess.ValidateAccess(ReferenceItem, True)
        Return oReferenceAccess.HasAccess("F")
    End Function

    Public Sub WriteResult(ByVal xmlWriter As System.Xml.XmlWriter)
        xmlWriter.WriteStartElement("m", "CreateItemResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")
        For Each sItemResult As EWS.ItemInfoResponseMessageType In Me.Response.ResponseMessages.Items
            ' Note that by defining the TBasemessageclass to be used in the RESPONSE, it carries itself forward to the PROBLEM OF SETTING THE DATABASE VALUE HERE - It's transferred in the request and passed back int eh response with NO EXTRA WORK NECESSAY IN MANY CASES.
            ' Not orginal item presentation issue caused by definition issue with not using an alaised element set BUT passing in a NO NAMESPACE ARRAY VAR WITH NO ITEMNAME (DERIVED) OVERRIDE
            ' Goto create statements to see correct derivative usage using ITEMNAME override variables to work around this poor aliasing problem.
            EWSTypeWriter.WriteType(xmlWriter, sItemResult, "CreateItemResponseMessage")
        Next
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()
    End Sub

    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        Dim bResult As Boolean = True

        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)
        WriteResult(xmlWriter)
        WriteBodyEnd(xmlWriter)

        Return bResult
    End Function

End Class
