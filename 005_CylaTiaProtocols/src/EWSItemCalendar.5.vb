' Builds EWS meeting-request and calendar-item objects from a stored VCALENDAR, and adds, lists
' and deletes file attachments kept as base64 ATTACH values inside its event sections. The
' path-based AddAttachment loads the calendar with TryGetVCalendar and picks an event section with
' GetEventInstanceForAttachment. It then appends the value through the section-level AddAttachment
' and saves with SaveVCalendar. An attachment id is the parent item path plus the attachment's
' 1-based position among the section's ATTACH values. DeleteStoreAttachment and
' GetStoreAttachmentsFromSection turn that number back into a position, so all of them must count
' ATTACH values in the same order. GetEventInstanceForAttachment uses the master section when no
' occurrence is named; otherwise it builds a calendar item with SetCalendarItemProperties for the
' time-zone data that GetEventInstance needs.
Imports CylaTia.Administration
Imports PriraTo.DAVLIB

Partial Public Class EWSItemCalendar

    Public Shared Function SetMeetingRequestPropertiesFromStore( _
        ByRef item As EWS.MeetingRequestMessageType, _
        ByVal oStoreItem As CylaTia.StoreItem, _
        ByVal pathDetails As ItemPathDetailsType, _
        ByVal itemShape As EWS.ItemResponseShapeType, _
        Optional ByVal LoadContext As EWSUtility.MessageLoadContext = EWSUtility.MessageLoadContext.Message) As Boolean

        ' Collects extended properties from both the message fill and the flag fill below; it is
        ' turned into an array only after both have run, so anything either adds is kept.
        Dim lstExtended As New List(Of EWS.ExtendedPropertyType)
        EWSItemMessage.SetMessageItemProperties(item, lstExtended, pathDetails, itemShape, oStoreItem, LoadContext)

        item.LastModifiedTime = StoreIndexUtility.GetStoreItemModifiedDate(oStoreItem, pathDetails.FileName, DateTime.UtcNow)
        item.LastModifiedTimeSpecified = True

        ' The same six response actions (accept, tentative, decline, reply, reply all, forward)
        ' are offered whatever the stored data holds.
        Dim responseObjects As New List(Of EWS.ResponseObjectType)
        responseObjects.Add(New EWS.AcceptItemType())
        responseObjects.Add(New EWS.TentativelyAcceptItemType)
        responseObjects.Add(New EWS.DeclineItemType)
        responseObjects.Add(New EWS.ReplyToItemType)
        responseObjects.Add(New EWS.ReplyAllToItemType)
        responseObjects.Add(New EWS.ForwardItemType)

        item.ResponseObjects = responseObjects.ToArray
        item.References = Nothing

        ' Categories are stored as one comma-separated string, so "Work,Travel" becomes two
        ' entries; an empty or missing value gives an empty array rather than Nothing.
        Dim categories As String = oStoreItem.GetProperty(pathDetails.FileName, "PR_CATEGORIES")
        If Not String.IsNullOrEmpty(categories) Then
            item.Categories = categories.Split(","c)
        Else
            item.Categories = New String() {}
        End If

        ' The flag status property is split on spaces by the Flags helper before the EWS flag
        ' fields are set from it.
        Dim flags As CylaTiaUtility.Flags = New CylaTiaUtility.Flags( _
            oStoreItem.GetProperty(pathDetails.FileName, "PR_ME_FLAGSTATUS"), " "c)
        EWSItemMessage.SetFlagProperties(item, flags, lstExtended, itemShape, Nothing)
        item.ExtendedProperty = lstExtended.ToArray

        Dim returnValue As Boolean = True
        Dim oPhysicalPath As String = pathDetails.FileName

        item.AppointmentStateSpecified = True
        item.AppointmentState = 3

        ' The calendar is read from item.MimeContent as it stands after the message properties
        ' were filled above; when no calendar comes back, recurrence and attendees are left unset.
        Dim oVCalendar As PriraTo.DAVLIB.VCalendar = GetCalendarFromMIMEContent(item.MimeContent)

        If Not oVCalendar Is Nothing Then
            Dim dtElements As New PriraTo.DAVLIB.DateElements
            CylaTia.Appointments.AppointmentItem.ParseDate(dtElements, oVCalendar.Master, "DTSTART", oVCalendar, True)

            Dim apptItem As AppointmentDetails
            apptItem = New AppointmentDetails
            apptItem.Parse(oVCalendar.Master, False)

            If Not oVCalendar.Master Is Nothing Then
                ' IsRecurring is set only when a master section exists, and is True exactly when
                ' SetRecurrenceFromVCALENDAR returns a recurrence object.
                Dim recurrence As EWS.RecurrenceType = SetRecurrenceFromVCALENDAR(oVCalendar)
                item.IsRecurring = Not recurrence Is Nothing
                item.IsRecurringSpecified = True
            End If

            ' Attendee lists come from the master section parsed into AppointmentDetails above.
            item.OptionalAttendees = apptItem.OptionalAttendees.ToArray
            item.RequiredAttendees = apptItem.RequiredAttendees.ToArray
        End If

        Return returnValue
    End Function

    Public Shared Function AddAttachment( _
        ByVal vSection As VDataSection, _
        ByVal parentPath As ItemPathDetailsType, _
        ByRef fileAttachment As EWS.FileAttachmentType) As Boolean
        Dim bSuccess As Boolean = True

        ' Marks the value as base64-encoded binary, matching the Convert.ToBase64String call that
        ' writes the content.
        Dim attributes As String = ";ENCODING=BASE64;VALUE=BINARY"

        If Not String.IsNullOrEmpty(fileAttachment.Name) Then
            ' The name is MIME-header encoded as UTF-8 and quoted, so non-ASCII characters and the
            ' semicolons that separate attributes survive inside the ATTACH line.
            attributes &= ";X-FILENAME=""" & PriraTo.TransferEncoding.EncodeMIMEHeader(fileAttachment.Name, "UTF-8", False, False) & """"
        End If

        vSection.AddValue("ATTACH" & attributes, Convert.ToBase64String(fileAttachment.Content))
        ' The count is taken after the new value is appended, so it is the new attachment's
        ' 1-based position: a section that already held two ATTACH values yields 3, and the id
        ' ends with the delimiter followed by 3.
        Dim iInstance As Integer = vSection.GetValuesMatching("ATTACH", Nothing).Count

        fileAttachment.AttachmentId = New EWS.AttachmentIdType
        fileAttachment.AttachmentId.RootItemId = parentPath.GetEncodedPath(True, "")
        ' The change key comes from the parent file's modified timestamp; when that is empty, the
        ' current change key is used instead.
        fileAttachment.AttachmentId.RootItemChangeKey = EWSUtility.GetStoreItemFileModifiedTimeStamp(parentPath, Nothing)
        If String.IsNullOrEmpty(fileAttachment.AttachmentId.RootItemChangeKey) Then
            fileAttachment.AttachmentId.RootItemChangeKey = EWSUtility.GetCurrentChangeKey()
        End If

        ' The attachment id is the encoded parent path plus the delimiter and position, the same
        ' number DeleteStoreAttachment later turns back into a zero-based index.
        fileAttachment.AttachmentId.Id = parentPath.GetEncodedPath(True, EWSConfig.AttachmentDelimiter() & iInstance)
        fileAttachment.IsInlineSpecified = True
        fileAttachment.IsInline = False
        fileAttachment.LastModifiedTimeSpecified = True
        fileAttachment.LastModifiedTime = Now.ToUniversalTime

        Return bSuccess
    End Function


    Public Shared Function AddAttachment(ByVal parentPath As ItemPathDetailsType, ByRef fileAttachment As EWS.FileAttachmentType) As Boolean
        Dim bSuccess As Boolean = True
        Try
            Dim oVCalendar As New PriraTo.DAVLIB.VCalendar()

            ' If the calendar cannot be loaded or no event section is found, nothing is added and
            ' the result stays True; only an exception makes it False.
            If TryGetVCalendar(parentPath, oVCalendar) Then
                Dim storeFileAttachment As New EWS.FileAttachmentType
                Dim vEventInstance As VDataSection = Nothing
                storeFileAttachment.AttachmentId = New EWS.AttachmentIdType()

                ' bCreate is True here, so an occurrence section may be created when the parent
                ' path names an instance that has no section yet.
                GetEventInstanceForAttachment(vEventInstance, oVCalendar, parentPath, True)

                If Not vEventInstance Is Nothing Then
                    ' The calendar is saved only after the value has been appended to the section
                    ' that came from this same calendar object.
                    bSuccess = AddAttachment(vEventInstance, parentPath, fileAttachment)
                    SaveVCalendar(parentPath, oVCalendar)
                End If
            End If
        Catch ex As Exception
            bSuccess = False
        End Try

        Return bSuccess
    End Function

    Public Shared Function DeleteStoreAttachment(ByVal Id As EWS.RequestAttachmentIdType, _
                                                 Optional ByVal oVCalendar As VCalendar = Nothing, _
                                                 Optional ByVal bSetAsBlank As Boolean = False) As Boolean
        Dim bSuccess As Boolean = False

        Dim attachmentIDDetails As New CylaTiaUtility.AttachmentItemPathDetails()
        ' Parses the request id into parent path, Instance and Index, the same fields
        ' GetStoreAttachmentsFromSection uses when it builds ids.
        attachmentIDDetails.ParseAttachment(Id)

        Dim bSave As Boolean = False

        ' A caller-supplied calendar is changed in memory but not saved here; the file is saved
        ' only when this method loaded it itself and the load succeeded.
        If oVCalendar Is Nothing Then
            oVCalendar = New VCalendar()
            If TryGetVCalendar(attachmentIDDetails, oVCalendar) Then bSave = True
        End If

        Dim vEventInstance As VDataSection = Nothing
        Dim attachmentIndex As Integer = 0
        ' Ids built for occurrences keep the attachment number in Index, and ids for the master
        ' keep it in Instance with Index -1. Either way the 1-based number becomes a 0-based
        ' position, so number 3 removes the third ATTACH value.
        If attachmentIDDetails.Index > 0 Then
            attachmentIndex = attachmentIDDetails.Index - 1
        Else
            attachmentIndex = Integer.Parse(attachmentIDDetails.Instance) - 1
        End If

        If GetEventInstanceForAttachment(vEventInstance, oVCalendar, attachmentIDDetails, False) Then
            ' bSetAsBlank is passed straight through to RemoveValue along with the zero-based
            ' position.
            vEventInstance.RemoveValue("ATTACH", attachmentIndex, bSetAsBlank)

            If bSave Then
                SaveVCalendar(attachmentIDDetails, oVCalendar)
            End If

            bSuccess = True
        Else
            bSuccess = False
        End If

        Return bSuccess
    End Function

    Public Shared Function GetStoreAttachmentsFromSection( _
        ByRef lstAttachments As List(Of EWS.AttachmentType), _
        ByVal AttachmentContainerPathDetails As ItemPathDetailsType, _
        ByVal oVCalendarSection As PriraTo.DAVLIB.VDataSection, _
        Optional ByVal bGetContent As Boolean = True, _
        Optional ByVal attachmentIds() As EWS.AttachmentIdType = Nothing, _
        Optional ByVal Requestor As EWSSOAPRequest = Nothing) As Boolean

        Dim bSuccess As Boolean = True
        Try
            Dim mbox As EWSMailbox
            ' The mailbox is looked up from the container's post office and mailbox names, and its
            ' object GUID is written into every attachment id built below.
            mbox = EWSOrganizationCollection.GetMailbox( _
                                        EWSData.Organizations, _
                                        AttachmentContainerPathDetails.Postoffice, _
                                        AttachmentContainerPathDetails.Mailbox, _
                                        True)
            Dim objectGUID As String = mbox.GetObjectGuid()

            Dim bExtractAttachmentId As Boolean = False


            Dim oAttachmentInstances As List(Of KeyValuePair(Of String, VDataValue)) = Nothing
            oAttachmentInstances = oVCalendarSection.GetValuesMatching("ATTACH", Nothing)
            If Not oAttachmentInstances Is Nothing AndAlso oAttachmentInstances.LongCount > 0 Then

                EWSSOAPRequest.LogDebug("VCALENDAR contains " & oAttachmentInstances.Count & " attachments", Requestor)

                ' Attachment numbers start at 1 and rise by one for every ATTACH value, matched or
                ' not, so the numbers stay aligned with AddAttachment and DeleteStoreAttachment.
                Dim iIndex As Integer = 1
                For Each attachmentInstance As KeyValuePair(Of String, VDataValue) In oAttachmentInstances
                    Dim imageAttachment As VDataValue = attachmentInstance.Value

                    Dim storeFileAttachment As New EWS.FileAttachmentType
                    storeFileAttachment.AttachmentId = New EWS.AttachmentIdType

                    Dim attachmentIDDetails As New CylaTiaUtility.AttachmentItemPathDetails()

                    attachmentIDDetails.ParentObjectGuid = objectGUID
                    attachmentIDDetails.SetBase(AttachmentContainerPathDetails)

                    ' With no occurrence on the base path, the attachment number goes into
                    ' Instance and Index becomes -1, which GetEventInstanceForAttachment reads as
                    ' the master section. With an occurrence, Instance keeps it and the number
                    ' goes into Index.
                    If String.IsNullOrEmpty(attachmentIDDetails.Instance) Then
                        attachmentIDDetails.Instance = iIndex
                        attachmentIDDetails.Index = -1
                    Else
                        attachmentIDDetails.Index = iIndex
                    End If

                    storeFileAttachment.AttachmentId.Id = attachmentIDDetails.GetPath()

                    Dim bAdd As Boolean = False

                    ' With no id filter every attachment is returned; otherwise an attachment is
                    ' kept only when its generated id matches a requested id exactly as a string.
                    If attachmentIds Is Nothing Then
                        bAdd = True
                    Else
                        EWSSOAPRequest.LogDebug("Validating Match: " & storeFileAttachment.AttachmentId.Id, Requestor)

                        Dim id As EWS.AttachmentIdType
                        For Each id In attachmentIds
                            If id.Id = storeFileAttachment.AttachmentId.Id Then
                                bAdd = True
                                Exit For
                            End If
                        Next
                    End If

                    If bAdd Then
                        EWSSOAPRequest.LogDebug("Matched: " & storeFileAttachment.AttachmentId.Id, Requestor)
                        If bExtractAttachmentId Then
                            storeFileAttachment.AttachmentId.RootItemId = attachmentIDDetails.GetParentPath()
                            If Not String.IsNullOrEmpty(storeFileAttachment.AttachmentId.RootItemId) Then
                                storeFileAttachment.AttachmentId.RootItemChangeKey = EWSUtility.GetStoreItemFileModifiedTimeStamp(attachmentIDDetails, Nothing)
                                If String.IsNullOrEmpty(storeFileAttachment.AttachmentId.RootItemChangeKey) Then
                                    storeFileAttachment.AttachmentId.RootItemChangeKey = EWSUtility.GetCurrentChangeKey()
                                End If
                            End If
                        Else
                            ' The root item id and change key are left as empty strings on this
                            ' path.
                            storeFileAttachment.AttachmentId.RootItemId = String.Empty
                            storeFileAttachment.AttachmentId.RootItemChangeKey = String.Empty
                        End If


                        storeFileAttachment.ContentType = "application/octet-stream"
                        storeFileAttachment.IsInlineSpecified = True
                        storeFileAttachment.IsInline = False
                        storeFileAttachment.IsContactPhotoSpecified = True
                        storeFileAttachment.IsContactPhoto = False
                        storeFileAttachment.LastModifiedTimeSpecified = True
                        storeFileAttachment.LastModifiedTime = Now.ToUniversalTime

                        Dim attributes As Dictionary(Of String, String) = VDataUtility.ParseAttributes(imageAttachment.Attributes)
                        Dim filename As String = String.Empty

                        ' The name is taken from X-FILENAME first, then from two other filename
                        ' attributes in turn; the first one present and non-empty after decoding
                        ' wins.
                        If attributes.TryGetValue("X-FILENAME", filename) Then
                            storeFileAttachment.Name = PriraTo.TransferEncoding.DecodeMIMEHeader(filename, "UTF-8", False, False)
                        End If

                        If String.IsNullOrEmpty(storeFileAttachment.Name) AndAlso attributes.TryGetValue("X-ORACLE-FILENAME", filename) Then
                            storeFileAttachment.Name = PriraTo.TransferEncoding.DecodeMIMEHeader(filename, "UTF-8", False, False)
                        End If

                        If String.IsNullOrEmpty(storeFileAttachment.Name) AndAlso attributes.TryGetValue("FILENAME", filename) Then
                            storeFileAttachment.Name = PriraTo.TransferEncoding.DecodeMIMEHeader(filename, "UTF-8", False, False)
                        End If


                        ' When content is requested but the value is not valid base64, the
                        ' exception is swallowed, Content and Size stay unset, and the attachment
                        ' is still listed.
                        If bGetContent Then
                            Try
                                storeFileAttachment.Content = Convert.FromBase64String(imageAttachment.Value)
                                storeFileAttachment.Size = storeFileAttachment.Content.Count

                            Catch ex As Exception

                            End Try
                        End If

                        lstAttachments.Add(storeFileAttachment)
                    Else
                        EWSSOAPRequest.LogDebug("No Match: " & storeFileAttachment.AttachmentId.Id, Requestor)
                    End If

                    iIndex += 1
                Next
            End If
        Catch ex As Exception
            bSuccess = False
        End Try

        Return bSuccess
    End Function


    Public Shared Function GetStoreAttachments( _
        ByRef lstAttachments As List(Of EWS.AttachmentType), _
        ByVal PathDetails As ItemPathDetailsType, _
        Optional ByVal oVCalendar As VCalendar = Nothing, _
        Optional ByVal bGetContent As Boolean = True, _
        Optional ByVal attachmentIds() As EWS.AttachmentIdType = Nothing, _
        Optional ByVal Requestor As EWSSOAPRequest = Nothing) As Boolean


        Dim bSuccess As Boolean = False

        EWSSOAPRequest.LogDebug("GetStoreAttachments called", Requestor)

        bSuccess = True
        Try

            ' A Nothing list is replaced with a new one, so callers can pass an uninitialised list
            ' by reference.
            If lstAttachments Is Nothing Then lstAttachments = New List(Of EWS.AttachmentType)

            If oVCalendar Is Nothing Then
                oVCalendar = New VCalendar
                ' If no calendar is supplied and loading fails, the method returns True with no
                ' attachments added.
                If Not TryGetVCalendar(PathDetails, oVCalendar) Then oVCalendar = Nothing
            End If

            If Not oVCalendar Is Nothing Then
                ' Each requested id is resolved on its own, because ids can point at different
                ' occurrence sections of the same calendar.
                For Each attachmentId As EWS.AttachmentIdType In attachmentIds
                    Dim attachmentIDDetails As New CylaTiaUtility.AttachmentItemPathDetails
                    attachmentIDDetails.ParseAttachment(attachmentId)
                    Dim vEventInstance As VDataSection = Nothing
                    GetEventInstanceForAttachment(vEventInstance, oVCalendar, attachmentIDDetails, False)

                    If Not vEventInstance Is Nothing Then
                        ' Passing only this id as the filter keeps GetStoreAttachmentsFromSection
                        ' from returning other attachments of the same section; the result
                        ' reflects the last section processed.
                        Dim attachmentIdSubset As New List(Of EWS.AttachmentIdType)
                        attachmentIdSubset.Add(attachmentId)

                        ' The attachment's parent path is passed as the container, so ids rebuilt
                        ' in that method have the same base as the requested id.
                        bSuccess = GetStoreAttachmentsFromSection(lstAttachments, attachmentIDDetails.GetParent(), vEventInstance, bGetContent, attachmentIdSubset.ToArray, Requestor)
                    End If
                Next
            Else
                bSuccess = True
            End If
        Catch ex As Exception
            bSuccess = False
        End Try
        Return bSuccess
    End Function

    Public Shared Function GetEventInstanceForAttachment( _
        ByRef vEventInstance As VDataSection, _
        ByVal oVCalendar As VCalendar, _
        ByVal PathDetails As ItemPathDetailsType, _
        Optional ByVal bCreate As Boolean = False) As Boolean
        Dim bSuccess As Boolean = True

        Dim bDoMasterEvent As Boolean = False
        Dim eventInstancePathDetails As ItemPathDetailsType = Nothing

        ' The type check is exact. A path of any other ItemPathDetailsType subclass leaves the
        ' event path as Nothing and the choice as the occurrence branch.
        If PathDetails.GetType() Is GetType(CylaTiaUtility.AttachmentItemPathDetails) Then
            Dim attachment As CylaTiaUtility.AttachmentItemPathDetails = PathDetails

            If Not String.IsNullOrEmpty(attachment.Instance) Then
                If attachment.Index < 0 Then
                    bDoMasterEvent = True
                Else
                    bDoMasterEvent = False
                End If
            Else
                bDoMasterEvent = True
            End If

            ' This final assignment decides the choice: master when the path has no Instance or
            ' the attachment Index is negative, otherwise an occurrence.
            bDoMasterEvent = String.IsNullOrEmpty(PathDetails.Instance) Or attachment.Index < 0
            eventInstancePathDetails = attachment.GetParent()
        ElseIf PathDetails.GetType() Is GetType(ItemPathDetailsType) Then
            eventInstancePathDetails = PathDetails

            If String.IsNullOrEmpty(PathDetails.Instance) Then
                bDoMasterEvent = True
            Else
                bDoMasterEvent = False
            End If
        End If

        Try
            If bDoMasterEvent Then
                vEventInstance = oVCalendar.Master
            Else
                Dim dtElements As New PriraTo.DAVLIB.DateElements

                ' The master's DTSTART is parsed only for its time-zone bias, which is passed to
                ' GetEventInstance to locate the occurrence; with no master the bias stays at its
                ' default.
                If Not oVCalendar.Master Is Nothing Then CylaTia.Appointments.AppointmentItem.ParseDate(dtElements, oVCalendar.Master, "DTSTART", oVCalendar, True)

                Dim iMasterTimeZoneBias As Integer = dtElements.TimeZoneBias


                Dim calItem As EWS.CalendarItemType = Nothing

                ' calItem is Nothing, so SetCalendarItemProperties creates it by reference; its
                ' time zone and start fill the time-zone ids used to match the occurrence.
                SetCalendarItemProperties(calItem, oVCalendar, eventInstancePathDetails, Nothing)
                Dim timeZoneInfo As EWSItemBase.CalendarItemTimeZoneInfo = New EWSItemBase.CalendarItemTimeZoneInfo()
                timeZoneInfo.GetTimeZoneIds(calItem)
                Dim occurrenceInfo As New EWS.OccurrenceInfoType
                Dim iOutOffset As Integer = 0

                ' The occurrence section comes back through vEventInstance; with bCreate False a
                ' missing occurrence leaves it Nothing, and callers check for that.
                bSuccess = GetEventInstance( _
                                vEventInstance, _
                                iOutOffset, _
                                occurrenceInfo, _
                                oVCalendar, _
                                eventInstancePathDetails, _
                                calItem, _
                                timeZoneInfo, _
                                iMasterTimeZoneBias, _
                                bCreate)

            End If
        Catch ex As Exception
            ' Any failure while finding the section returns False, leaving vEventInstance as it
            ' was before the failure.
            bSuccess = False

        End Try


        Return bSuccess
    End Function

    Public Shared Function SetCalendarItemProperties( _
            ByRef item As EWS.CalendarItemType, _
            ByVal oVCalendar As VCalendar, _
            ByVal pathDetails As ItemPathDetailsType, _
            ByVal itemShape As EWS.ItemResponseShapeType) As Boolean

        Dim returnValue As Boolean = True

        ' A Nothing item is created here and handed back by reference, so callers can pass an
        ' unset variable.
        If item Is Nothing Then
            item = New EWS.CalendarItemType
        End If

        If Not oVCalendar.Master Is Nothing Then

            Dim rrule As String
            rrule = oVCalendar.Master.GetStringValue("RRULE")

            ' IsRecurring follows only whether RRULE is present, while Recurrence is built
            ' separately from the whole calendar.
            item.IsRecurring = Not String.IsNullOrEmpty(rrule)

            item.Recurrence = SetRecurrenceFromVCALENDAR(oVCalendar)

            If Not oVCalendar.Master Is Nothing Then
                Dim dtElements As New PriraTo.DAVLIB.DateElements
                CylaTia.Appointments.AppointmentItem.ParseDate(dtElements, oVCalendar.Master, "DTSTART", oVCalendar, True)

                item.IsAllDayEvent = dtElements.IsAllDay
                ' All-day events leave TimeZone unset, and the lookup below then uses the parsed
                ' zone id directly.
                If Not item.IsAllDayEvent Then
                    item.TimeZone = dtElements.TimeZoneId
                End If

                ' The same VTIMEZONE definition fills both the start and end time zones, because
                ' only DTSTART's zone is looked up.
                Dim vTimeZone As PriraTo.DAVLIB.VDataSection = oVCalendar.GetTimeZoneById(dtElements.TimeZoneId)
                If Not vTimeZone Is Nothing Then
                    GetTimeZoneDefintion(item.StartTimeZone, vTimeZone)
                    GetTimeZoneDefintion(item.EndTimeZone, vTimeZone)
                End If

                item.MeetingTimeZone = GetMeetingTimeZone(item.TimeZone, 0, oVCalendar)

                ' Start and OriginalStart are both the master DTSTART in UTC, so for a recurring
                ' item they give the series start, not an occurrence.
                item.Start = dtElements.GetUniversalTime()
                item.StartSpecified = True
                item.OriginalStart = item.Start
                item.OriginalStartSpecified = True

                Dim dtElementsEnd As New PriraTo.DAVLIB.DateElements
                ' DTEND is parsed the same way as DTSTART and converted to UTC on its own.
                CylaTia.Appointments.AppointmentItem.ParseDate(dtElementsEnd, oVCalendar.Master, "DTEND", oVCalendar, True)

                item.End = dtElementsEnd.GetUniversalTime()
                item.EndSpecified = True


            End If

        Else
            ' Without a master section no properties are set and False is returned, though a newly
            ' created item is still handed back.
            returnValue = False
        End If


        Return returnValue
    End Function


End Class
