' Loads field lists with every EWS unindexed field URI of a given item category, writes objects as
' XML through a shared cache of serialisers, and models a mailbox user whose identity comes from a
' URI or from the constructor. Each AddAll method hands a fixed sequence of URIs to EnsureField,
' one call per URI, so a caller can ask for a whole category at once. CachedSerialiser builds one
' XmlSerializer per element name and reuses it, with WriteType taking a shared lock around both
' the lookup and the serialisation. EWSUser keeps UserName, Account and Impersonator as plain
' fields, and its getters derive the mailbox part, postoffice, key and identity from them. Several
' values (SID, default address, and Account itself) are filled in on first request and reused
' afterwards.
Imports CylaTia.Administration
Imports System.Net.Mail
Imports PriraTo.Core.Helper

Partial Public Class EWSTypeWriter

    Partial Public Class CategorizedFieldList

        ''' <summary>
        ''' Requests every contact field by passing each URI to EnsureField in turn, so what happens
        ''' to a URI already in the list is decided by EnsureField. The sequence also contains one
        ''' URI from the distribution-list category.
        ''' </summary>
        Public Sub AddAllContactFields()
            EnsureField(EWS.UnindexedFieldURIType.contactsAlias)
            EnsureField(EWS.UnindexedFieldURIType.contactsAssistantName)
            EnsureField(EWS.UnindexedFieldURIType.contactsBirthday)
            EnsureField(EWS.UnindexedFieldURIType.contactsBusinessHomePage)
            EnsureField(EWS.UnindexedFieldURIType.contactsChildren)
            EnsureField(EWS.UnindexedFieldURIType.contactsCompanies)
            EnsureField(EWS.UnindexedFieldURIType.contactsCompanyName)
            EnsureField(EWS.UnindexedFieldURIType.contactsCompleteName)
            EnsureField(EWS.UnindexedFieldURIType.contactsContactSource)
            EnsureField(EWS.UnindexedFieldURIType.contactsCulture)
            EnsureField(EWS.UnindexedFieldURIType.contactsDepartment)
            EnsureField(EWS.UnindexedFieldURIType.contactsDisplayName)
            EnsureField(EWS.UnindexedFieldURIType.contactsDirectoryId)
            EnsureField(EWS.UnindexedFieldURIType.contactsDirectReports)
            EnsureField(EWS.UnindexedFieldURIType.contactsEmailAddresses)
            EnsureField(EWS.UnindexedFieldURIType.contactsAbchEmailAddresses)
            EnsureField(EWS.UnindexedFieldURIType.contactsFileAs)
            EnsureField(EWS.UnindexedFieldURIType.contactsFileAsMapping)
            EnsureField(EWS.UnindexedFieldURIType.contactsGeneration)
            EnsureField(EWS.UnindexedFieldURIType.contactsGivenName)
            EnsureField(EWS.UnindexedFieldURIType.contactsImAddresses)
            EnsureField(EWS.UnindexedFieldURIType.contactsInitials)
            EnsureField(EWS.UnindexedFieldURIType.contactsJobTitle)
            EnsureField(EWS.UnindexedFieldURIType.contactsManager)
            EnsureField(EWS.UnindexedFieldURIType.contactsManagerMailbox)
            EnsureField(EWS.UnindexedFieldURIType.contactsMiddleName)
            EnsureField(EWS.UnindexedFieldURIType.contactsMileage)
            EnsureField(EWS.UnindexedFieldURIType.contactsMSExchangeCertificate)
            EnsureField(EWS.UnindexedFieldURIType.contactsNickname)
            EnsureField(EWS.UnindexedFieldURIType.contactsNotes)
            EnsureField(EWS.UnindexedFieldURIType.contactsOfficeLocation)
            EnsureField(EWS.UnindexedFieldURIType.contactsPhoneNumbers)
            EnsureField(EWS.UnindexedFieldURIType.contactsPhoneticFullName)
            EnsureField(EWS.UnindexedFieldURIType.contactsPhoneticFirstName)
            EnsureField(EWS.UnindexedFieldURIType.contactsPhoneticLastName)
            EnsureField(EWS.UnindexedFieldURIType.contactsPhoto)
            EnsureField(EWS.UnindexedFieldURIType.contactsPhysicalAddresses)
            EnsureField(EWS.UnindexedFieldURIType.contactsPostalAddressIndex)
            EnsureField(EWS.UnindexedFieldURIType.contactsProfession)
            EnsureField(EWS.UnindexedFieldURIType.contactsSpouseName)
            EnsureField(EWS.UnindexedFieldURIType.contactsSurname)
            EnsureField(EWS.UnindexedFieldURIType.contactsWeddingAnniversary)
            EnsureField(EWS.UnindexedFieldURIType.contactsUserSMIMECertificate)
            EnsureField(EWS.UnindexedFieldURIType.contactsHasPicture)
            EnsureField(EWS.UnindexedFieldURIType.contactsAccountName)
            EnsureField(EWS.UnindexedFieldURIType.contactsIsAutoUpdateDisabled)
            EnsureField(EWS.UnindexedFieldURIType.contactsIsMessengerEnabled)
            EnsureField(EWS.UnindexedFieldURIType.contactsComment)
            EnsureField(EWS.UnindexedFieldURIType.contactsContactShortId)
            EnsureField(EWS.UnindexedFieldURIType.contactsContactType)
            EnsureField(EWS.UnindexedFieldURIType.contactsCreatedBy)
            EnsureField(EWS.UnindexedFieldURIType.contactsGender)
            EnsureField(EWS.UnindexedFieldURIType.contactsIsHidden)
            EnsureField(EWS.UnindexedFieldURIType.contactsObjectId)
            EnsureField(EWS.UnindexedFieldURIType.contactsPassportId)
            EnsureField(EWS.UnindexedFieldURIType.contactsIsPrivate)
            EnsureField(EWS.UnindexedFieldURIType.contactsSourceId)
            EnsureField(EWS.UnindexedFieldURIType.contactsTrustLevel)
            EnsureField(EWS.UnindexedFieldURIType.contactsUrls)
            EnsureField(EWS.UnindexedFieldURIType.contactsCid)
            EnsureField(EWS.UnindexedFieldURIType.contactsSkypeAuthCertificate)
            EnsureField(EWS.UnindexedFieldURIType.contactsSkypeContext)
            EnsureField(EWS.UnindexedFieldURIType.contactsSkypeId)
            EnsureField(EWS.UnindexedFieldURIType.contactsXboxLiveTag)
            EnsureField(EWS.UnindexedFieldURIType.contactsSkypeRelationship)
            EnsureField(EWS.UnindexedFieldURIType.contactsYomiNickname)
            EnsureField(EWS.UnindexedFieldURIType.contactsInviteFree)
            EnsureField(EWS.UnindexedFieldURIType.contactsHidePresenceAndProfile)
            EnsureField(EWS.UnindexedFieldURIType.contactsIsPendingOutbound)
            EnsureField(EWS.UnindexedFieldURIType.contactsSupportGroupFeeds)
            EnsureField(EWS.UnindexedFieldURIType.contactsUserTileHash)
            EnsureField(EWS.UnindexedFieldURIType.contactsUnifiedInbox)
            EnsureField(EWS.UnindexedFieldURIType.contactsMris)
            EnsureField(EWS.UnindexedFieldURIType.contactsWlid)
            EnsureField(EWS.UnindexedFieldURIType.contactsAbchContactId)
            EnsureField(EWS.UnindexedFieldURIType.contactsNotInBirthdayCalendar)
            EnsureField(EWS.UnindexedFieldURIType.contactsShellContactType)
            EnsureField(EWS.UnindexedFieldURIType.contactsImMri)
            EnsureField(EWS.UnindexedFieldURIType.contactsPresenceTrustLevel)
            EnsureField(EWS.UnindexedFieldURIType.contactsOtherMri)
            EnsureField(EWS.UnindexedFieldURIType.contactsProfileLastChanged)
            EnsureField(EWS.UnindexedFieldURIType.contactsMobileIMEnabled)
            ' Although this URI is from the distribution-list category, it sits in the contact
            ' set, so a caller using this method also asks for distribution-list members.
            EnsureField(EWS.UnindexedFieldURIType.distributionlistMembers)
            EnsureField(EWS.UnindexedFieldURIType.contactsPartnerNetworkProfilePhotoUrl)
            EnsureField(EWS.UnindexedFieldURIType.contactsPartnerNetworkThumbnailPhotoUrl)
            EnsureField(EWS.UnindexedFieldURIType.contactsPersonId)
            EnsureField(EWS.UnindexedFieldURIType.contactsConversationGuid)
        End Sub

        ''' <summary>
        ''' Requests every calendar field, covering start and end values, time zones, attendees,
        ''' recurrence and online-meeting settings, each passed once to EnsureField.
        ''' </summary>
        Public Sub AddAllCalendarFields()
            EnsureField(EWS.UnindexedFieldURIType.calendarStart)
            EnsureField(EWS.UnindexedFieldURIType.calendarEnd)
            EnsureField(EWS.UnindexedFieldURIType.calendarOriginalStart)
            EnsureField(EWS.UnindexedFieldURIType.calendarStartWallClock)
            EnsureField(EWS.UnindexedFieldURIType.calendarEndWallClock)
            EnsureField(EWS.UnindexedFieldURIType.calendarStartTimeZoneId)
            EnsureField(EWS.UnindexedFieldURIType.calendarEndTimeZoneId)
            EnsureField(EWS.UnindexedFieldURIType.calendarIsAllDayEvent)
            EnsureField(EWS.UnindexedFieldURIType.calendarLegacyFreeBusyStatus)
            EnsureField(EWS.UnindexedFieldURIType.calendarLocation)
            EnsureField(EWS.UnindexedFieldURIType.calendarEnhancedLocation)
            EnsureField(EWS.UnindexedFieldURIType.calendarWhen)
            EnsureField(EWS.UnindexedFieldURIType.calendarIsMeeting)
            EnsureField(EWS.UnindexedFieldURIType.calendarIsCancelled)
            EnsureField(EWS.UnindexedFieldURIType.calendarIsRecurring)
            EnsureField(EWS.UnindexedFieldURIType.calendarMeetingRequestWasSent)
            EnsureField(EWS.UnindexedFieldURIType.calendarIsResponseRequested)
            EnsureField(EWS.UnindexedFieldURIType.calendarCalendarItemType)
            EnsureField(EWS.UnindexedFieldURIType.calendarMyResponseType)
            EnsureField(EWS.UnindexedFieldURIType.calendarOrganizer)
            EnsureField(EWS.UnindexedFieldURIType.calendarRequiredAttendees)
            EnsureField(EWS.UnindexedFieldURIType.calendarOptionalAttendees)
            EnsureField(EWS.UnindexedFieldURIType.calendarResources)
            EnsureField(EWS.UnindexedFieldURIType.calendarConflictingMeetingCount)
            EnsureField(EWS.UnindexedFieldURIType.calendarAdjacentMeetingCount)
            EnsureField(EWS.UnindexedFieldURIType.calendarConflictingMeetings)
            EnsureField(EWS.UnindexedFieldURIType.calendarAdjacentMeetings)
            EnsureField(EWS.UnindexedFieldURIType.calendarInboxReminders)
            EnsureField(EWS.UnindexedFieldURIType.calendarDuration)
            EnsureField(EWS.UnindexedFieldURIType.calendarTimeZone)
            EnsureField(EWS.UnindexedFieldURIType.calendarAppointmentReplyTime)
            EnsureField(EWS.UnindexedFieldURIType.calendarAppointmentSequenceNumber)
            EnsureField(EWS.UnindexedFieldURIType.calendarAppointmentState)
            EnsureField(EWS.UnindexedFieldURIType.calendarRecurrence)
            EnsureField(EWS.UnindexedFieldURIType.calendarFirstOccurrence)
            EnsureField(EWS.UnindexedFieldURIType.calendarLastOccurrence)
            EnsureField(EWS.UnindexedFieldURIType.calendarModifiedOccurrences)
            EnsureField(EWS.UnindexedFieldURIType.calendarDeletedOccurrences)
            EnsureField(EWS.UnindexedFieldURIType.calendarMeetingTimeZone)
            EnsureField(EWS.UnindexedFieldURIType.calendarConferenceType)
            EnsureField(EWS.UnindexedFieldURIType.calendarAllowNewTimeProposal)
            EnsureField(EWS.UnindexedFieldURIType.calendarIsOnlineMeeting)
            EnsureField(EWS.UnindexedFieldURIType.calendarMeetingWorkspaceUrl)
            EnsureField(EWS.UnindexedFieldURIType.calendarNetShowUrl)
            EnsureField(EWS.UnindexedFieldURIType.calendarUID)
            EnsureField(EWS.UnindexedFieldURIType.calendarRecurrenceId)
            EnsureField(EWS.UnindexedFieldURIType.calendarDateTimeStamp)
            EnsureField(EWS.UnindexedFieldURIType.calendarStartTimeZone)
            EnsureField(EWS.UnindexedFieldURIType.calendarEndTimeZone)
            EnsureField(EWS.UnindexedFieldURIType.calendarJoinOnlineMeetingUrl)
            EnsureField(EWS.UnindexedFieldURIType.calendarOnlineMeetingSettings)
            EnsureField(EWS.UnindexedFieldURIType.calendarIsOrganizer)
            EnsureField(EWS.UnindexedFieldURIType.calendarCalendarActivityData)
            EnsureField(EWS.UnindexedFieldURIType.calendarDoNotForwardMeeting)
        End Sub

        ''' <summary>
        ''' Covers the fields shared by meeting messages and also the meetingRequest URIs, so one
        ''' call reaches both families.
        ''' </summary>
        Public Sub AddAllMeetingFields()
            EnsureField(EWS.UnindexedFieldURIType.meetingAssociatedCalendarItemId)
            EnsureField(EWS.UnindexedFieldURIType.meetingIsDelegated)
            EnsureField(EWS.UnindexedFieldURIType.meetingIsOutOfDate)
            EnsureField(EWS.UnindexedFieldURIType.meetingHasBeenProcessed)
            EnsureField(EWS.UnindexedFieldURIType.meetingResponseType)
            EnsureField(EWS.UnindexedFieldURIType.meetingProposedStart)
            EnsureField(EWS.UnindexedFieldURIType.meetingProposedEnd)
            EnsureField(EWS.UnindexedFieldURIType.meetingDoNotForwardMeeting)
            EnsureField(EWS.UnindexedFieldURIType.meetingRequestMeetingRequestType)
            EnsureField(EWS.UnindexedFieldURIType.meetingRequestIntendedFreeBusyStatus)
            EnsureField(EWS.UnindexedFieldURIType.meetingRequestChangeHighlights)
        End Sub

        ''' <summary>
        ''' Requests every task field, each passed once to EnsureField in the order listed.
        ''' </summary>
        Public Sub AddAllTaskFields()
            EnsureField(EWS.UnindexedFieldURIType.taskActualWork)
            EnsureField(EWS.UnindexedFieldURIType.taskAssignedTime)
            EnsureField(EWS.UnindexedFieldURIType.taskBillingInformation)
            EnsureField(EWS.UnindexedFieldURIType.taskChangeCount)
            EnsureField(EWS.UnindexedFieldURIType.taskCompanies)
            EnsureField(EWS.UnindexedFieldURIType.taskCompleteDate)
            EnsureField(EWS.UnindexedFieldURIType.taskContacts)
            EnsureField(EWS.UnindexedFieldURIType.taskDelegationState)
            EnsureField(EWS.UnindexedFieldURIType.taskDelegator)
            EnsureField(EWS.UnindexedFieldURIType.taskDueDate)
            EnsureField(EWS.UnindexedFieldURIType.taskIsAssignmentEditable)
            EnsureField(EWS.UnindexedFieldURIType.taskIsComplete)
            EnsureField(EWS.UnindexedFieldURIType.taskIsRecurring)
            EnsureField(EWS.UnindexedFieldURIType.taskIsTeamTask)
            EnsureField(EWS.UnindexedFieldURIType.taskMileage)
            EnsureField(EWS.UnindexedFieldURIType.taskOwner)
            EnsureField(EWS.UnindexedFieldURIType.taskPercentComplete)
            EnsureField(EWS.UnindexedFieldURIType.taskRecurrence)
            EnsureField(EWS.UnindexedFieldURIType.taskStartDate)
            EnsureField(EWS.UnindexedFieldURIType.taskStatus)
            EnsureField(EWS.UnindexedFieldURIType.taskStatusDescription)
            EnsureField(EWS.UnindexedFieldURIType.taskTotalWork)
        End Sub

        ''' <summary>
        ''' Requests every message field, from addressing and receipt flags to voting and approval
        ''' data.
        ''' </summary>
        Public Sub AddAllMessageFields()
            EnsureField(EWS.UnindexedFieldURIType.messageConversationIndex)
            EnsureField(EWS.UnindexedFieldURIType.messageConversationTopic)
            EnsureField(EWS.UnindexedFieldURIType.messageInternetMessageId)
            EnsureField(EWS.UnindexedFieldURIType.messageIsRead)
            EnsureField(EWS.UnindexedFieldURIType.messageIsResponseRequested)
            EnsureField(EWS.UnindexedFieldURIType.messageIsReadReceiptRequested)
            EnsureField(EWS.UnindexedFieldURIType.messageIsDeliveryReceiptRequested)
            EnsureField(EWS.UnindexedFieldURIType.messageReceivedBy)
            EnsureField(EWS.UnindexedFieldURIType.messageReceivedRepresenting)
            EnsureField(EWS.UnindexedFieldURIType.messageReferences)
            EnsureField(EWS.UnindexedFieldURIType.messageReplyTo)
            EnsureField(EWS.UnindexedFieldURIType.messageFrom)
            EnsureField(EWS.UnindexedFieldURIType.messageSender)
            EnsureField(EWS.UnindexedFieldURIType.messageToRecipients)
            EnsureField(EWS.UnindexedFieldURIType.messageCcRecipients)
            EnsureField(EWS.UnindexedFieldURIType.messageBccRecipients)
            EnsureField(EWS.UnindexedFieldURIType.messageApprovalRequestData)
            EnsureField(EWS.UnindexedFieldURIType.messageVotingInformation)
            EnsureField(EWS.UnindexedFieldURIType.messageReminderMessageData)
            EnsureField(EWS.UnindexedFieldURIType.messagePublishedCalendarItemIcs)
            EnsureField(EWS.UnindexedFieldURIType.messagePublishedCalendarItemName)
            EnsureField(EWS.UnindexedFieldURIType.messageMessageSafety)
        End Sub

        ''' <summary>
        ''' Requests the generic item fields that every item type carries. Both MIME content URIs
        ''' are included, so a caller receives the plain MIME form as well as the UTF-8 one.
        ''' </summary>
        Public Sub AddAllItemFields()
            EnsureField(EWS.UnindexedFieldURIType.itemItemId)
            EnsureField(EWS.UnindexedFieldURIType.itemAttachments)
            EnsureField(EWS.UnindexedFieldURIType.itemBody)
            EnsureField(EWS.UnindexedFieldURIType.itemCategories)
            EnsureField(EWS.UnindexedFieldURIType.itemDateTimeCreated)
            EnsureField(EWS.UnindexedFieldURIType.itemDateTimeReceived)
            EnsureField(EWS.UnindexedFieldURIType.itemDateTimeSent)
            EnsureField(EWS.UnindexedFieldURIType.itemDisplayTo)
            EnsureField(EWS.UnindexedFieldURIType.itemEffectiveRights)
            EnsureField(EWS.UnindexedFieldURIType.itemHasAttachments)
            EnsureField(EWS.UnindexedFieldURIType.itemImportance)
            EnsureField(EWS.UnindexedFieldURIType.itemInReplyTo)
            EnsureField(EWS.UnindexedFieldURIType.itemIsDraft)
            EnsureField(EWS.UnindexedFieldURIType.itemItemClass)
            EnsureField(EWS.UnindexedFieldURIType.itemMimeContentUTF8)
            EnsureField(EWS.UnindexedFieldURIType.itemLastModifiedName)
            EnsureField(EWS.UnindexedFieldURIType.itemLastModifiedTime)
            EnsureField(EWS.UnindexedFieldURIType.itemMimeContent)
            EnsureField(EWS.UnindexedFieldURIType.itemParentFolderId)
            EnsureField(EWS.UnindexedFieldURIType.itemReminderDueBy)
            EnsureField(EWS.UnindexedFieldURIType.itemReminderIsSet)
            EnsureField(EWS.UnindexedFieldURIType.itemReminderMinutesBeforeStart)
            EnsureField(EWS.UnindexedFieldURIType.itemSensitivity)
            EnsureField(EWS.UnindexedFieldURIType.itemSize)
            EnsureField(EWS.UnindexedFieldURIType.itemSubject)
            EnsureField(EWS.UnindexedFieldURIType.itemFlag)
            EnsureField(EWS.UnindexedFieldURIType.itemPreview)
            EnsureField(EWS.UnindexedFieldURIType.itemResponseObjects)
        End Sub

    End Class

    ''' <summary>
    ''' Pairs an XML element name with a folder class string and carries no behaviour of its own.
    ''' </summary>
    Private Class FolderElementType
        Public ElementName As String
        Public FolderClass As String
    End Class

    ''' <summary>
    ''' Keeps XmlSerializer instances for reuse. A serializer built with an XmlRootAttribute is not
    ''' cached by the framework and generates a fresh assembly on each construction, so reusing one
    ''' instance per element name avoids that cost on every write.
    ''' </summary>
    Public Class CachedSerialiser
        ''' <summary>
        ''' Keyed by element name alone. A later request with the same name but a different type or
        ''' namespace therefore receives the serialiser built first for that name.
        ''' </summary>
        Public Shared SerialiserMap As New System.Collections.Generic.Dictionary(Of String, System.Xml.Serialization.XmlSerializer)

        ''' <summary>
        ''' Returns the cached serialiser for the element name, or on the first request builds one
        ''' whose root element has that name and namespace and stores it. If anything in the cached
        ''' path throws, the Catch builds an uncached serialiser the same way, so the caller still
        ''' gets one. If the constructor itself throws, it throws again there and the exception
        ''' reaches the caller.
        ''' </summary>
        Public Shared Function GetSerialiser(ByVal oType As Type, ByVal sElementName As String, ByVal sNameSpace As String) As System.Xml.Serialization.XmlSerializer
            Dim xmlSerialiser As System.Xml.Serialization.XmlSerializer = Nothing

            Try
                ' TryGetValue fills xmlSerialiser on a hit, so the Return at the end hands back
                ' the cached instance with no further work.
                If (SerialiserMap.TryGetValue(sElementName, xmlSerialiser) = False) Then
                    Dim xmlRoot As New System.Xml.Serialization.XmlRootAttribute(sElementName)
                    ' For types regarding tasks, we need to change the namespace to tasks
                    xmlRoot.Namespace = sNameSpace
                    ' The root attribute replaces the type's own root name, so the output element
                    ' is named sElementName whatever the type is called.
                    xmlSerialiser = New System.Xml.Serialization.XmlSerializer(oType, xmlRoot)
                    ' Add throws when the key is already present. The Catch then supplies a fresh
                    ' serialiser instead of failing the call.
                    SerialiserMap.Add(sElementName, xmlSerialiser)
                End If
            Catch ex As Exception
                ' Builds a throwaway serialiser with the same root name and namespace. It is not
                ' added to SerialiserMap, so a later call for this name may try the cache again.
                Dim elementRoot As New System.Xml.Serialization.XmlRootAttribute(sElementName)
                ' For types regarding tasks, we need to change the namespace to tasks
                elementRoot.Namespace = sNameSpace
                ' Construct the serialiser for the individual array type
                xmlSerialiser = New System.Xml.Serialization.XmlSerializer(oType, elementRoot)
            End Try

            ' Reached with either the cached instance, a newly cached one, or the uncached one
            ' from the Catch.
            Return xmlSerialiser
        End Function

        ''' <summary>
        ''' Shared lock object that WriteType holds, so every WriteType call in the process is
        ''' serialised through it and the Dictionary is never touched by two writers at once.
        ''' </summary>
        Public Shared SerialiserMutex As Object = New Object

        ''' <summary>
        ''' Writes o as an element named sElementName into xmlWriter, in the EWS types namespace
        ''' unless another is given. Example: the first call with element name "Contact" builds and
        ''' caches a serialiser for that root, and every later "Contact" write reuses it.
        ''' </summary>
        Public Shared Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal o As Object, ByVal oType As Type, ByVal sElementName As String, Optional ByVal sNamespace As String = "http://schemas.microsoft.com/exchange/services/2006/types")
            SyncLock (SerialiserMutex)
                Dim serialiser As System.Xml.Serialization.XmlSerializer = GetSerialiser(oType, sElementName, sNamespace)
                ' Serialisation runs inside the lock as well, so a long object graph keeps other
                ' writers waiting until it finishes.
                serialiser.Serialize(xmlWriter, o)
            End SyncLock

        End Sub

    End Class

End Class

Public Class EWSUser
    Public Impersonator As String
    Public UserName As String
    Public Account As String

    ''' <summary>
    ''' Filled on first call to GetMailboxSID and reused afterwards.
    ''' </summary>
    Private SID As String

    ''' <summary>
    ''' Joins the mailbox part of UserName with the postoffice and lowercases the result. Example:
    ''' UserName "JSmith@PO1" with Account empty makes GetPostoffice set Account to "PO1", giving
    ''' "jsmith@po1". UserName "Bob" with Account "Sales" gives "bob@sales".
    ''' </summary>
    Public Function GetUserKey() As String
        Dim sAccount As String
        Dim sSafeMailboxName As String
        sSafeMailboxName = GetMailboxName() & "@" & GetPostoffice()

        sAccount = sSafeMailboxName.ToLower()

        Return sAccount
    End Function

    Public Sub New()
    End Sub

    Public Sub New(ByVal sMailbox As String, ByVal sPostoffice As String)
        UserName = sMailbox
        Account = sPostoffice
    End Sub

    Public Function GetTimeZone() As String
        ' Reads Account directly rather than through GetPostoffice, so Account must already be
        ' set. The Using block disposes the Mailbox once the time zone has been read.
        Using usr As New Mailbox With {.Postoffice = Account, .MailboxName = GetMailboxName()}
            Return usr.GetTimeZone
        End Using
    End Function

    ''' <summary>
    ''' Retrieves the security identifier for the current login mailbox.
    ''' </summary>
    Public Function GetMailboxSID() As String
        ' The lookup result is stored only in SID. A null or empty result is looked up again on
        ' the next call because of the IsNullOrEmpty test.
        If (String.IsNullOrEmpty(SID)) Then
            SID = CylaTia.Administration.SecurityIdentifiers.GetMailboxSID(Account, GetMailboxName)
        End If

        Return SID
    End Function

    ''' <summary>
    ''' A non-empty Impersonator takes precedence over the mailbox part of UserName.
    ''' </summary>
    Public Function GetMailboxIdentity() As String
        If (Not String.IsNullOrEmpty(Impersonator)) Then
            Return Impersonator
        Else
            Return GetMailboxName()
        End If
    End Function

    ''' <summary>
    ''' Public, so a caller can preset it to skip the lookup. Only Nothing triggers the lookup, so
    ''' an empty string, once stored, is returned as is, unlike SID.
    ''' </summary>
    Public DefaultEMailAddress As String = Nothing
    Public Function GetDefaultEMailAddress() As String
        If (DefaultEMailAddress Is Nothing) Then
            DefaultEMailAddress = CylaTia.Administration.Mailbox.GetDefaultAddress(Account, GetMailboxName())
        End If

        Return DefaultEMailAddress
    End Function

    ''' <summary>
    ''' Accepts either an "SF:" URI (prefix matched case-insensitively) or "postoffice/mailbox", and
    ''' returns False for any other shape. A Nothing argument throws at the prefix test.
    ''' </summary>
    Public Function Parse(ByVal sURI As String) As Boolean
        Dim bOk As Boolean = True

        ' SF:X500color...
        If (sURI.ToUpperInvariant.StartsWith("SF:")) Then
            ' Both parts of an SF: URI are extracted by the Security helpers rather than split
            ' here.
            Account = Security.GetPostofficeFromURI(sURI)
            UserName = Security.GetMailboxFromURI(sURI)
        Else
            ' Count = 2 means exactly one slash. Example: "PO1/jsmith" gives Account "PO1" and
            ' UserName "jsmith", while "a/b/c" yields three parts and returns False.
            Dim sURIParts() As String = sURI.Split("/")

            If (sURIParts.Count = 2) Then
                Account = sURIParts(0)
                UserName = sURIParts(1)
                bOk = True
            Else
                ' On False, Account and UserName keep their earlier values, and the suffix step
                ' below still runs when Account is non-empty.
                bOk = False
            End If
        End If

        ' Setup account linking
        If (Not String.IsNullOrEmpty(Account)) Then
            ' Appends the postoffice so that UserName becomes "jsmith@PO1". GetMailboxName later
            ' strips this suffix, and GetPostoffice finds Account already set. An empty
            ' postoffice, as in "/jsmith", leaves UserName without a suffix.
            UserName += "@" & Account
        End If

        Return bOk
    End Function

    ''' <summary>
    ''' Returns the text before the first "@" in UserName, or the whole name when there is none.
    ''' Example: "jsmith@PO1" gives "jsmith". Any exception during the split yields an empty string.
    ''' </summary>
    Public Function GetMailboxName() As String
        Dim sMailbox As String = ""

        Try
            sMailbox = Split(UserName, "@")(0)
        Catch ex As Exception
            sMailbox = ""
        End Try

        Return sMailbox
    End Function

    ''' <summary>
    ''' Returns Account, filling it first if it is empty. The domain part of UserName is used when
    ''' UserName has exactly one "@", and otherwise that of Impersonator. Because the result is
    ''' written back to Account, later calls and GetTimeZone see it.
    ''' </summary>
    Public Function GetPostoffice() As String
        Dim sMailbox() As String

        If (String.IsNullOrEmpty(Account)) Then
            ' If we seperated the postoffice out, return it here
            sMailbox = Split(UserName, "@")

            ' Length 2 means exactly one "@". Example: "a@b@c" splits into three parts, so the
            ' code falls through to the Impersonator.
            If (sMailbox.Length = 2) Then
                Account = sMailbox(1)
            Else
                sMailbox = Split(Impersonator, "@")

                ' When neither UserName nor Impersonator has exactly one "@", Account is left as
                ' it was, and the caller may receive Nothing or an empty string.
                If (sMailbox.Length = 2) Then
                    Account = sMailbox(1)
                End If
            End If
        End If

        Return Account
    End Function

End Class
