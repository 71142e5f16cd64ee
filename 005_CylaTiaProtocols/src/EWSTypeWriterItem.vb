' Serializes EWS data objects into XML on a caller-supplied XmlWriter: folders, attendees,
' occurrences, change notifications, mailboxes, internet headers, contact dictionaries, task
' fields, and recurrence patterns and ranges. The work is split into WriteType overloads that are
' chosen by argument type, and each one opens its element, calls narrower overloads for the
' children, and closes the element again. Polymorphic inputs such as folders, event items and
' recurrence ranges are routed by exact runtime type to the matching typed overload. Optional
' values are written only when their Specified flag is set or their string is non-empty.
' Recurrence range dates go through WriteDate, which uses a bias to choose between a bare date
' with an offset and a full timestamp.
Imports CylaTia.Protocols.EWS

Partial Public Class EWSTypeWriter

    ''' <summary>
    ''' Routes a folder to its typed overload in the other parts of the class. Matching uses exact
    ''' type equality (GetType Is), not TypeOf, so a subclass of any listed type matches none of the
    ''' branches. A folder of any unlisted runtime type writes nothing, yet the method still returns
    ''' True.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As System.Xml.XmlWriter, ByVal oType As BaseFolderType, ByVal folderShape As FolderResponseShapeType) As Boolean
        Dim bRet As Boolean = True

        ' Because every test is exact equality, the order of the branches does not matter.
        ' CalendarFolderType is not caught by the FolderType branch, even if it derives from it.
        If oType.GetType Is GetType(CalendarFolderType) Then
            WriteType(xmlWriter, CType(oType, CalendarFolderType), folderShape)
        ElseIf oType.GetType Is GetType(ContactsFolderType) Then
            WriteType(xmlWriter, CType(oType, ContactsFolderType), folderShape)
        ElseIf oType.GetType Is GetType(TasksFolderType) Then
            WriteType(xmlWriter, CType(oType, TasksFolderType), folderShape)
        ElseIf oType.GetType Is GetType(FolderType) Then
            WriteType(xmlWriter, CType(oType, FolderType), folderShape)
        End If

        bRet = True
        Return bRet
    End Function

    ''' <summary>
    ''' Writes an attendee list wrapped in the element named by sElement, so the same code serves
    ''' any attendee collection the caller labels. A Nothing array writes nothing at all. An empty
    ''' array writes an empty wrapper element.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As System.Xml.XmlWriter, ByVal oType As AttendeeType(), ByVal sElement As String) As Boolean
        Dim bRet As Boolean = True

        If (oType Is Nothing) Then
            Return bRet
        End If

        xmlWriter.WriteStartElement(sElement, "http://schemas.microsoft.com/exchange/services/2006/types")
        Dim attendee As AttendeeType                                                                                    '<Attendees xmlns="http://schemas.microsoft.com/exchange/services/2006/types">
        For Each attendee In oType
            xmlWriter.WriteStartElement("Attendee", "http://schemas.microsoft.com/exchange/services/2006/types")        '  <Attendee>
            ' The EmailAddressType overload wraps the address in a Mailbox element, which gives
            ' the Attendee its Mailbox child.
            WriteType(xmlWriter, attendee.Mailbox)                                                                      '    <Mailbox>
            ' Enum.GetName turns the enum value into its member name, so the element text is the
            ' symbolic name rather than the underlying number.
            xmlWriter.WriteElementString("ResponseType", "http://schemas.microsoft.com/exchange/services/2006/types", [Enum].GetName(GetType(ResponseTypeType), attendee.ResponseType))
            ' LastResponseTime is optional. It is emitted only when its Specified flag is set,
            ' which keeps an unset default date out of the output.
            If attendee.LastResponseTimeSpecified Then
                WriteType(xmlWriter, attendee.LastResponseTime, "LastResponseTime", "", True)
            End If
            xmlWriter.WriteEndElement()                                                                                 '  </Attendee>
        Next
        xmlWriter.WriteEndElement()                                                                                     '</Attendees>

        Return bRet
    End Function

    ''' <summary>
    ''' Writes the ModifiedOccurrences block for a recurring series. For each occurrence it writes
    ''' OriginalStart, Start, End and ItemId, and the order of the calls fixes the order of the
    ''' children in the output. A Nothing array suppresses the whole block.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As System.Xml.XmlWriter, ByVal oType As OccurrenceInfoType()) As Boolean
        Dim bRet As Boolean = True

        If (oType Is Nothing) Then
            Return bRet
        End If

        xmlWriter.WriteStartElement("ModifiedOccurrences", "http://schemas.microsoft.com/exchange/services/2006/types")                    '<ModifiedOccurrences xmlns="http://schemas.microsoft.com/exchange/services/2006/types">
        Dim occurrence As OccurrenceInfoType                                                                            '  <Occurrence>
        For Each occurrence In oType
            xmlWriter.WriteStartElement("Occurrence", "http://schemas.microsoft.com/exchange/services/2006/types")
            WriteType(xmlWriter, occurrence.OriginalStart, "OriginalStart", "", True)                                   '    <OriginalStart>2008-07-07T08:00:00-04:00</OriginalStart>
            WriteType(xmlWriter, occurrence.Start, "Start", "", True)                                                   '    <Start>2008-07-07T10:00:00-04:00</Start>
            WriteType(xmlWriter, occurrence.End, "End", "", True)                                                     '    <End>2008-07-07T10:30:00-04:00</End>
            ' The ItemId overload takes the element name as a parameter. The same writer produces
            ' ItemId, FolderId and ParentFolderId elsewhere in this class.
            WriteType(xmlWriter, occurrence.ItemId, "ItemId")                                                                     '    <ItemId Id="AAAhAG==" ChangeKey="EQ...AAAW" />
            xmlWriter.WriteEndElement()                                                                                 '  </Occurrence>
        Next
        xmlWriter.WriteEndElement()                                                                                     '</ModifiedOccurrences>

        Return bRet
    End Function

    ''' <summary>
    ''' Writes the DeletedOccurrences block. A deleted occurrence carries only its Start, so that is
    ''' the only child written. A Nothing array writes nothing, and an empty array writes an empty
    ''' wrapper.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As System.Xml.XmlWriter, ByVal oType As DeletedOccurrenceInfoType()) As Boolean
        Dim bRet As Boolean = True

        If (oType Is Nothing) Then
            Return bRet
        End If

        xmlWriter.WriteStartElement("DeletedOccurrences", "http://schemas.microsoft.com/exchange/services/2006/types")   '<DeletedOccurrences xmlns="http://schemas.microsoft.com/exchange/services/2006/types">
        Dim occurrence As DeletedOccurrenceInfoType                                                                     '  <DeletedOccurrence>        
        For Each occurrence In oType
            xmlWriter.WriteStartElement("DeletedOccurrence", "http://schemas.microsoft.com/exchange/services/2006/types")
            WriteType(xmlWriter, occurrence.Start, "Start", "", True)                                                     '    <Start>2008-06-23T10:00:00-04:00</Start>
            xmlWriter.WriteEndElement()                                                                                 '  </DeletedOccurrence>
        Next
        xmlWriter.WriteEndElement()                                                                                     '</DeletedOccurrences>

        Return bRet
    End Function

    ''' <summary>
    ''' Writes a single object-changed event under the element name chosen by the notification
    ''' writer, for example NewMailEvent. The children are Watermark, TimeStamp, the changed
    ''' object's id and ParentFolderId. The id element name follows the runtime type of Item, so a
    ''' folder change yields FolderId and an item change yields ItemId. Any other Item type writes
    ''' no id element.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal eventsNotification As BaseObjectChangedEventType, ByVal sElementName As String)
        xmlWriter.WriteStartElement(sElementName, "http://schemas.microsoft.com/exchange/services/2006/types")
        ' This uses the prefix overload of WriteElementString, so the Watermark is bound to the t
        ' prefix for the types namespace.
        xmlWriter.WriteElementString("t", "Watermark", "http://schemas.microsoft.com/exchange/services/2006/types", eventsNotification.Watermark)
        WriteType(xmlWriter, eventsNotification.TimeStamp, "TimeStamp", "", True)
        If (eventsNotification.Item.GetType Is GetType(FolderIdType)) Then
            WriteType(xmlWriter, CType(eventsNotification.Item, FolderIdType), "FolderId")
        ElseIf (eventsNotification.Item.GetType Is GetType(ItemIdType)) Then
            WriteType(xmlWriter, CType(eventsNotification.Item, ItemIdType), "ItemId")
        End If
        WriteType(xmlWriter, eventsNotification.ParentFolderId, "ParentFolderId")
        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes the Notifications wrapper in the messages namespace. The wrapper is written even when
    ''' the array is Nothing, in which case it comes out empty. Nothing entries inside the array are
    ''' skipped by the single-notification overload.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal eventNotifications As NotificationType())
        xmlWriter.WriteStartElement("Notifications", "http://schemas.microsoft.com/exchange/services/2006/messages")        '<Notifications>
        If eventNotifications IsNot Nothing Then
            Dim notification As NotificationType
            For Each notification In eventNotifications
                WriteType(xmlWriter, notification)                                                              '  <Notification>
            Next
        End If
        xmlWriter.WriteEndElement()
    End Sub
    ''' <summary>
    ''' Writes one Notification. A Nothing argument produces no element. SubscriptionId and
    ''' PreviousWatermark are required, so when either is empty the element is left out and DoAssert
    ''' is called with a message instead.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal eventsNotification As NotificationType)
        If eventsNotification Is Nothing Then Exit Sub
        xmlWriter.WriteStartElement("Notification", "http://schemas.microsoft.com/exchange/services/2006/messages")        '<Notification>
        If Not String.IsNullOrEmpty(eventsNotification.SubscriptionId) Then
            xmlWriter.WriteElementString("t", "SubscriptionId", "http://schemas.microsoft.com/exchange/services/2006/types", eventsNotification.SubscriptionId.ToString)
        Else
            Protocols.SOAPRequestProcessor.DoAssert("SubscriptionId should be defined")
        End If
        If Not String.IsNullOrEmpty(eventsNotification.PreviousWatermark) Then
            xmlWriter.WriteElementString("t", "PreviousWatermark", "http://schemas.microsoft.com/exchange/services/2006/types", eventsNotification.PreviousWatermark.ToString)
        Else
            Protocols.SOAPRequestProcessor.DoAssert("PreviousWatermark should be defined")
        End If
        ' The MoreEvents element is emitted only when MoreEventsSpecified is set.
        If eventsNotification.MoreEventsSpecified Then
            WriteType(xmlWriter, EWSUtility.BoolToString(False), "MoreEvents", "http://schemas.microsoft.com/exchange/services/2006/types", True)
        End If
        ' Items and ItemsElementName are parallel arrays: entry i of ItemsElementName names the
        ' element used for Items(i). If the two counts differ, no event elements are written,
        ' because the pairing between them cannot be trusted. If Items is Nothing, the
        ' Notification is closed with only its header fields.
        If eventsNotification.Items IsNot Nothing AndAlso eventsNotification.Items.Count = eventsNotification.ItemsElementName.Count Then
            Dim i As Integer
            Dim sName As String
            For i = 0 To eventsNotification.Items.Count - 1
                ' The enum member name is used directly as the XML element name. For example,
                ' ItemsChoiceType.CreatedEvent produces an element named CreatedEvent.
                sName = [Enum].GetName(GetType(ItemsChoiceType), eventsNotification.ItemsElementName(i))
                ' The four object-changed kinds share the BaseObjectChangedEventType writer, and
                ' the cast assumes Items(i) really has that type. Every other choice writes only
                ' its element name and an optional Watermark.
                Select Case eventsNotification.ItemsElementName(i)
                    Case ItemsChoiceType.NewMailEvent
                        WriteType(xmlWriter, CType(eventsNotification.Items(i), BaseObjectChangedEventType), sName)
                    Case ItemsChoiceType.CreatedEvent
                        WriteType(xmlWriter, CType(eventsNotification.Items(i), BaseObjectChangedEventType), sName)
                    Case ItemsChoiceType.ModifiedEvent
                        WriteType(xmlWriter, CType(eventsNotification.Items(i), BaseObjectChangedEventType), sName)
                    Case ItemsChoiceType.DeletedEvent
                        WriteType(xmlWriter, CType(eventsNotification.Items(i), BaseObjectChangedEventType), sName)
                    Case Else
                        xmlWriter.WriteStartElement(sName, "http://schemas.microsoft.com/exchange/services/2006/types")
                        If Not String.IsNullOrEmpty(eventsNotification.Items(i).Watermark) Then
                            xmlWriter.WriteElementString("t", "Watermark", "http://schemas.microsoft.com/exchange/services/2006/types", eventsNotification.Items(i).Watermark)
                        End If
                        xmlWriter.WriteEndElement()
                End Select
            Next
        End If
        xmlWriter.WriteEndElement()                                                                                     '/Notification>
    End Sub

    ''' <summary>
    ''' Writes one address as a t:Mailbox element. A Nothing address writes nothing, by jumping
    ''' straight to the return. Name and RoutingType are omitted when empty. EmailAddress is always
    ''' written, even when it is empty. MailboxType is handed to its own overload, and only when its
    ''' Specified flag is set.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As System.Xml.XmlWriter, ByVal oType As EmailAddressType) As Boolean
        Dim bRet As Boolean = True
        If (oType Is Nothing) Then GoTo ErrExit

        xmlWriter.WriteStartElement("t", "Mailbox", "http://schemas.microsoft.com/exchange/services/2006/types")
        If (Not String.IsNullOrEmpty(oType.Name)) Then
            xmlWriter.WriteElementString("Name", "http://schemas.microsoft.com/exchange/services/2006/types", oType.Name)
        End If
        xmlWriter.WriteElementString("EmailAddress", "http://schemas.microsoft.com/exchange/services/2006/types", oType.EmailAddress)
        If Not String.IsNullOrEmpty(oType.RoutingType) Then
            xmlWriter.WriteElementString("RoutingType", "http://schemas.microsoft.com/exchange/services/2006/types", oType.RoutingType)
        End If
        If (oType.MailboxTypeSpecified) Then
            WriteType(xmlWriter, oType.MailboxType)
        End If
        xmlWriter.WriteEndElement()

ErrExit:
        Return bRet
    End Function

    ''' <summary>
    ''' Writes one header as an InternetMessageHeader element. The header name goes into the
    ''' HeaderName attribute and the value becomes the element text. There is no Nothing check here,
    ''' so callers must pass a real header; the array overload below passes each element of its
    ''' list.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As System.Xml.XmlWriter, ByVal oType As InternetHeaderType) As Boolean
        Dim bRet As Boolean = True

        xmlWriter.WriteStartElement("t", "InternetMessageHeader", "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteAttributeString("HeaderName", oType.HeaderName)
        xmlWriter.WriteString(oType.Value)
        xmlWriter.WriteEndElement()

        Return bRet
    End Function

    ''' <summary>
    ''' Wraps every header in an InternetMessageHeaders element. A Nothing array writes nothing; an
    ''' empty array writes an empty wrapper.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As System.Xml.XmlWriter, ByVal oType As InternetHeaderType()) As Boolean
        Dim bRet As Boolean = True
        If (oType Is Nothing) Then GoTo ErrExit

        xmlWriter.WriteStartElement("t", "InternetMessageHeaders", "http://schemas.microsoft.com/exchange/services/2006/types")
        Dim oAddress As InternetHeaderType
        For Each oAddress In oType
            WriteType(xmlWriter, oAddress)
        Next
        xmlWriter.WriteEndElement()

ErrExit:
        Return bRet
    End Function

    ''' <summary>
    ''' Writes an address list under the caller-supplied element name sLabel, with each address as
    ''' its own Mailbox child. A Nothing array writes nothing.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As System.Xml.XmlWriter, ByVal oType As EmailAddressType(), ByVal sLabel As String) As Boolean
        Dim bRet As Boolean = True
        If (oType Is Nothing) Then GoTo ErrExit

        xmlWriter.WriteStartElement("t", sLabel, "http://schemas.microsoft.com/exchange/services/2006/types")
        Dim oAddress As EmailAddressType
        For Each oAddress In oType
            WriteType(xmlWriter, oAddress)
        Next
        xmlWriter.WriteEndElement()

ErrExit:
        Return bRet
    End Function

    ''' <summary>
    ''' Writes a short form of each item that contains only its ItemId. The element name comes from
    ''' the item's ItemClass when a mapping exists. Otherwise it falls back to a name derived from
    ''' the object's type, with Message as the default.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal oType As ArrayOfRealItemsType)
        Dim oItem As ItemType
        Dim sElementName As String

        For Each oItem In oType.Items                                  '<Items>
            ' sElementName is reset on every pass so that a name resolved for the previous item
            ' cannot leak into an item whose ItemClass is Nothing.
            sElementName = Nothing
            If (oItem.ItemClass IsNot Nothing) Then                                     '<t:Message>
                sElementName = CStr(GetElementNameFromItemClass(oItem.ItemClass, ""))
            End If

            If String.IsNullOrEmpty(sElementName) Then
                sElementName = GetElementNameByObjectType(oItem, "Message")
            End If

            xmlWriter.WriteStartElement(sElementName, "http://schemas.microsoft.com/exchange/services/2006/types")
            WriteType(xmlWriter, oItem.ItemId, "ItemId")                                             '  <t:ItemId Id="AAAhAGplZmZAZXhjaGFuZ2Uub3JnX2MyNWY2NDE3LTNhYjItNDg0Yi1hODJmLTFj" ChangeKey="EQAAABYAAABGa5FBfGPQSYV0qgOftqbOAAAinsT7" />
            xmlWriter.WriteEndElement()                                                                     '</t:Message>
        Next
    End Sub

    ''' <summary>
    ''' Writes the ImAddresses dictionary for a contact. Each entry is passed on with
    ''' CategorizedFields, which the entry overload uses. A Nothing or empty array writes no wrapper
    ''' at all, unlike the attendee and header lists.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal items As ImAddressDictionaryEntryType(), ByVal CategorizedFields As CategorizedFieldList) As Boolean
        Dim bRet As Boolean = True

        If (items IsNot Nothing AndAlso items.Count > 0) Then
            xmlWriter.WriteStartElement("t", "ImAddresses", "http://schemas.microsoft.com/exchange/services/2006/types")

            Dim entry As ImAddressDictionaryEntryType
            For Each entry In items
                WriteType(xmlWriter, entry, CategorizedFields)
            Next

            xmlWriter.WriteEndElement()
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Writes the PhoneNumbers dictionary with the same rule: the wrapper appears only when there
    ''' is at least one entry. The test Count &lt;&gt; 0 has the same effect as Count &gt; 0 in the
    ''' ImAddresses writer.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal items As PhoneNumberDictionaryEntryType(), ByVal CategorizedFields As CategorizedFieldList) As Boolean
        Dim bRet As Boolean = True

        If (items IsNot Nothing AndAlso items.Count <> 0) Then
            xmlWriter.WriteStartElement("t", "PhoneNumbers", "http://schemas.microsoft.com/exchange/services/2006/types")

            Dim entry As PhoneNumberDictionaryEntryType
            For Each entry In items
                WriteType(xmlWriter, entry, CategorizedFields)
            Next

            xmlWriter.WriteEndElement()
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Writes the single task property named by itemShape.FieldURI. It is called once per requested
    ''' field, so the caller controls which fields appear and in what order. Values whose Specified
    ''' flag is clear write nothing, and so does any FieldURI not handled here.
    ''' </summary>
    Public Shared Function WriteTaskProperties(ByVal xmlWriter As System.Xml.XmlWriter, ByVal item As TaskType, ByVal itemShape As PathToUnindexedFieldType) As Boolean
        Dim bRet As Boolean = True

        Select Case itemShape.FieldURI

            Case UnindexedFieldURIType.taskStartDate

                If (item.StartDateSpecified) Then
                    'Task.StartDate
                    WriteType(xmlWriter, item.StartDate, "StartDate", "", True)
                End If

            Case UnindexedFieldURIType.taskDueDate

                If (item.DueDateSpecified) Then
                    'Task.DueDate
                    WriteType(xmlWriter, item.DueDate, "DueDate", "", True)
                End If

            Case UnindexedFieldURIType.taskCompleteDate

                If (item.CompleteDateSpecified) Then
                    'Task.CompleteDate
                    WriteType(xmlWriter, item.CompleteDate, "CompleteDate", "", True)
                End If

            Case UnindexedFieldURIType.taskIsRecurring

                If (item.IsRecurringSpecified) Then
                    WriteType(xmlWriter, EWSUtility.BoolToString(item.IsRecurring), "IsRecurring", "http://schemas.microsoft.com/exchange/services/2006/types", True)
                End If

            Case UnindexedFieldURIType.taskRecurrence

                ' Recurrence is written only when IsRecurring is both specified and True. A
                ' non-recurring task writes nothing for this field, even if its Recurrence object
                ' is set.
                If (item.IsRecurringSpecified) Then
                    If (item.IsRecurring) Then
                        ' A bias of zero is handed to WriteRecurrenceType. If the range dates
                        ' reach WriteDate with this bias, they take its zero-bias path: a full
                        ' timestamp, with Z appended only for UTC values.
                        Dim StartDateBias As Integer = 0
                        WriteRecurrenceType(xmlWriter, item.Recurrence, StartDateBias)
                    End If
                End If

            Case UnindexedFieldURIType.taskStatus

                If (item.StatusSpecified) Then
                    xmlWriter.WriteElementString("Status", "http://schemas.microsoft.com/exchange/services/2006/types", [Enum].GetName(GetType(TaskStatusType), item.Status))
                End If

            Case UnindexedFieldURIType.taskPercentComplete

                If (item.PercentCompleteSpecified) Then
                    'Task.PercentComplete
                    xmlWriter.WriteElementString("PercentComplete", "http://schemas.microsoft.com/exchange/services/2006/types", CStr(item.PercentComplete))
                End If

        End Select

        Return bRet
    End Function

    ''' <summary>
    ''' Writes a daily pattern with only its Interval. A Nothing pattern writes nothing.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal item As DailyRecurrencePatternType) As Boolean
        Dim bRet As Boolean = True

        If (item Is Nothing) Then Return bRet
        xmlWriter.WriteStartElement("t", "DailyRecurrence", "http://schemas.microsoft.com/exchange/services/2006/types")                  '<t:DailyRecurrence>
        xmlWriter.WriteElementString("Interval", "http://schemas.microsoft.com/exchange/services/2006/types", CStr(item.Interval))      '    <t:Interval>2</t:Interval>
        xmlWriter.WriteEndElement()                                                                                             '</t:DailyRecurrence>

        Return bRet
    End Function

    ''' <summary>
    ''' Writes a weekly pattern. DaysOfWeek is written as the string it holds. FirstDayOfWeek is
    ''' written only when it is non-empty. A Nothing pattern writes nothing.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal item As WeeklyRecurrencePatternType) As Boolean
        Dim bRet As Boolean = True

        If (item Is Nothing) Then Return bRet
        xmlWriter.WriteStartElement("t", "WeeklyRecurrence", "http://schemas.microsoft.com/exchange/services/2006/types")                '<t:WeeklyRecurrence>
        xmlWriter.WriteElementString("Interval", "http://schemas.microsoft.com/exchange/services/2006/types", CStr(item.Interval))          '    <t:Interval>2</t:Interval>
        xmlWriter.WriteElementString("DaysOfWeek", "http://schemas.microsoft.com/exchange/services/2006/types", item.DaysOfWeek)    '    <t:DaysOfWeek>TuesdayWednesdayThursday</t:DaysOfWeek>
        If (Not String.IsNullOrEmpty(item.FirstDayOfWeek)) Then
            xmlWriter.WriteElementString("FirstDayOfWeek", "http://schemas.microsoft.com/exchange/services/2006/types", item.FirstDayOfWeek) '    <t:FirstDayOfWeek>Monday</t:FirstDayOfWeek>
        End If
        xmlWriter.WriteEndElement()                                                                                             '</t:WeeklyRecurrence>

        Return bRet
    End Function

    ''' <summary>
    ''' Writes a relative-monthly pattern. There is no Nothing check: the wrapper element is opened
    ''' first, and any exception while writing the children is swallowed. A Nothing item therefore
    ''' still yields a balanced, empty RelativeMonthlyRecurrence element.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal item As RelativeMonthlyRecurrencePatternType) As Boolean
        Dim bRet As Boolean = True
        xmlWriter.WriteStartElement("t", "RelativeMonthlyRecurrence", "http://schemas.microsoft.com/exchange/services/2006/types")    '<t:RelativeMonthlyRecurrence>
        Try
            xmlWriter.WriteElementString("Interval", "http://schemas.microsoft.com/exchange/services/2006/types", CStr(item.Interval))  '    <t:Interval>2</t:Interval>
            xmlWriter.WriteElementString("DayOfWeekIndex", "http://schemas.microsoft.com/exchange/services/2006/types", item.DayOfWeekIndex.ToString())  '    <t:DayOfWeekIndex>Third</t:DayOfWeekIndex>
            xmlWriter.WriteElementString("DaysOfWeek", "http://schemas.microsoft.com/exchange/services/2006/types", item.DaysOfWeek.ToString())  '    <t:DaysOfWeek>Wednesday</t:DaysOfWeek>     
        Catch ex As Exception
        End Try
        xmlWriter.WriteEndElement()                                                                                             '</t:RelativeMonthlyRecurrence>
        Return bRet
    End Function
    ''' <summary>
    ''' This writer has the same shape as the relative-monthly one. The Try only guards the child
    ''' writes, so the wrapper element is always opened and closed and the result is always True.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal item As AbsoluteMonthlyRecurrencePatternType) As Boolean
        Dim bRet As Boolean = True
        xmlWriter.WriteStartElement("t", "AbsoluteMonthlyRecurrence", "http://schemas.microsoft.com/exchange/services/2006/types")    '<t:AbsoluteMonthlyRecurrence>
        Try
            xmlWriter.WriteElementString("Interval", "http://schemas.microsoft.com/exchange/services/2006/types", CStr(item.Interval))  '    <t:Interval>2</t:Interval>
            xmlWriter.WriteElementString("DayOfMonth", "http://schemas.microsoft.com/exchange/services/2006/types", CStr(item.DayOfMonth))    '    <t:DayOfMonth>13</t:DayOfMonth>
        Catch ex As Exception
        End Try
        xmlWriter.WriteEndElement()                                                                                             '</t:AbsoluteMonthlyRecurrence>
        Return bRet
    End Function
    ''' <summary>
    ''' Writes an absolute-yearly pattern. Month.ToString() emits the name of the value, as in the
    ''' trailing example. If the item is Nothing, the swallowed exception leaves an empty element.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal item As AbsoluteYearlyRecurrencePatternType) As Boolean
        Dim bRet As Boolean = True
        xmlWriter.WriteStartElement("t", "AbsoluteYearlyRecurrence", "http://schemas.microsoft.com/exchange/services/2006/types")    '<t:AbsoluteYearlyRecurrence>
        Try
            xmlWriter.WriteElementString("DayOfMonth", "http://schemas.microsoft.com/exchange/services/2006/types", CStr(item.DayOfMonth))  '    <t:DayOfMonth>22</t:DayOfMonth>
            xmlWriter.WriteElementString("Month", "http://schemas.microsoft.com/exchange/services/2006/types", item.Month.ToString()) '    <t:Month>January</t:Month>
        Catch ex As Exception
        End Try
        xmlWriter.WriteEndElement()                                                                                             '</t:AbsoluteYearlyRecurrence>
        Return bRet
    End Function
    ''' <summary>
    ''' Unlike the other monthly and yearly writers, this one checks for Nothing first, so a missing
    ''' pattern produces no element. The inner Try keeps the start and end elements balanced if a
    ''' child write fails, and the outer Try also swallows errors from opening or closing the
    ''' element.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal item As RelativeYearlyRecurrencePatternType) As Boolean
        Dim bRet As Boolean = True
        Try
            If (item IsNot Nothing) Then
                xmlWriter.WriteStartElement("t", "RelativeYearlyRecurrence", "http://schemas.microsoft.com/exchange/services/2006/types")    '<t:RelativeYearlyRecurrence>
                Try
                    Dim sDayOfWeekIndex As String = CStr(item.DayOfWeekIndex)
                    xmlWriter.WriteElementString("DayOfWeekIndex", "http://schemas.microsoft.com/exchange/services/2006/types", item.DayOfWeekIndex.ToString())  '    <t:DayOfWeekIndex>Second</t:DayOfWeekIndex>
                    xmlWriter.WriteElementString("DaysOfWeek", "http://schemas.microsoft.com/exchange/services/2006/types", item.DaysOfWeek) '    <t:DaysOfWeek>Tuesday</t:DaysOfWeek>
                    xmlWriter.WriteElementString("Month", "http://schemas.microsoft.com/exchange/services/2006/types", item.Month.ToString()) '    <t:Month>January</t:Month>
                Catch ex As Exception
                End Try
                xmlWriter.WriteEndElement()                                                                                         '</t:RelativeYearlyRecurrence>
            End If
        Catch ex As Exception
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Writes a numbered range as NumberOfOccurrences followed by StartDate. Here StartDate goes
    ''' through the plain date overload instead of WriteDate, so the StartDateBias parameter has no
    ''' effect on the output.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal item As NumberedRecurrenceRangeType, ByVal StartDateBias As Integer) As Boolean
        Dim bRet As Boolean = True
        If (item IsNot Nothing) Then
            xmlWriter.WriteStartElement("t", "NumberedRecurrence", "http://schemas.microsoft.com/exchange/services/2006/types")          '<t:NumberedRecurrence>
            Try
                WriteType(xmlWriter, item.NumberOfOccurrences, "NumberOfOccurrences", "http://schemas.microsoft.com/exchange/services/2006/types")  '    <t:NumberOfOccurrences>10</t:NumberOfOccurrences>
                WriteType(xmlWriter, item.StartDate, "StartDate", "", True)                           '    <t:StartDate>2008-01-01</t:StartDate>
            Catch ex As Exception
            End Try
            xmlWriter.WriteEndElement()                                                                                             '</t:NumberedRecurrence>
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Writes a no-end range. The start date goes through WriteDate, so iBias decides whether it is
    ''' written as a bare date with an offset or as a full timestamp.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal item As NoEndRecurrenceRangeType, ByVal iBias As Integer) As Boolean
        Dim bRet As Boolean = True
        If (item IsNot Nothing) Then
            xmlWriter.WriteStartElement("t", "NoEndRecurrence", "http://schemas.microsoft.com/exchange/services/2006/types")          '<t:NoEndRecurrence>
            WriteDate(xmlWriter, "StartDate", item.StartDate, iBias)
            xmlWriter.WriteEndElement()                                                                                             '</t:NoEndRecurrence>
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Formats a date for a recurrence range and writes it under sLabel, passing the suffix string
    ''' as the fourth argument. A non-zero bias truncates the value to midnight of the same day and
    ''' uses FormatBiasAsOffset with a ":" separator as the suffix. A zero bias keeps the full value
    ''' and adds Z only when Kind is Utc. For example, 14:30 on some day with a non-zero bias
    ''' becomes 00:00 that day plus the offset text. Errors are swallowed, and the method returns
    ''' True.
    ''' </summary>
    Public Shared Function WriteDate(ByVal xmlWriter As System.Xml.XmlWriter, ByVal sLabel As String, ByVal dt As DateTime, ByVal iBias As Integer) As Boolean
        'With a bias only the date part is written, followed by the offset
        Dim bRet As Boolean = True
        Try
            Dim sBias As String = String.Empty
            Dim sDate As Date = dt

            If iBias <> 0 Then
                sBias = EWSItemCalendar.FormatBiasAsOffset(iBias, ":")
                ' DateSerial rebuilds the value from year, month and day alone, which drops the
                ' time of day.
                sDate = DateSerial(dt.Year, dt.Month, dt.Day)
            Else
                If dt.Kind = DateTimeKind.Utc Then
                    sBias = "Z"
                End If
            End If
            WriteType(xmlWriter, sDate, sLabel, sBias, False)
        Catch ex As Exception
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Writes an end-date range. Both StartDate and EndDate go through WriteDate with the same
    ''' bias, so the two dates share one offset rule. If either write throws, the exception is
    ''' swallowed and the wrapper element is still closed.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal item As EndDateRecurrenceRangeType, ByVal iBias As Integer) As Boolean
        Dim bRet As Boolean = True
        If (item IsNot Nothing) Then
            xmlWriter.WriteStartElement("t", "EndDateRecurrence", "http://schemas.microsoft.com/exchange/services/2006/types")          '<t:EndDateRecurrence>
            Try
                WriteDate(xmlWriter, "StartDate", item.StartDate, iBias)
                WriteDate(xmlWriter, "EndDate", item.EndDate, iBias)
            Catch ex As Exception
            End Try
            xmlWriter.WriteEndElement()                                                                                             '</t:EndDateRecurrence>
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Routes a recurrence range to its typed writer by exact runtime type, passing the bias along.
    ''' For the end-date type, DoAssert is called first and the range is then written anyway. Any
    ''' other type only calls DoAssert and writes nothing.
    ''' </summary>
    Public Shared Function WriteBaseType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal item As RecurrenceRangeBaseType, ByVal StartDateBias As Integer) As Boolean
        Dim bRet As Boolean = True
        If item.GetType Is GetType(NoEndRecurrenceRangeType) Then
            WriteType(xmlWriter, CType(item, NoEndRecurrenceRangeType), StartDateBias)
        ElseIf item.GetType Is GetType(NumberedRecurrenceRangeType) Then
            WriteType(xmlWriter, CType(item, NumberedRecurrenceRangeType), StartDateBias)
        ElseIf item.GetType Is GetType(EndDateRecurrenceRangeType) Then
            Protocols.SOAPRequestProcessor.DoAssert("Unhandled recurrence end type")
            WriteType(xmlWriter, CType(item, EndDateRecurrenceRangeType), StartDateBias)
        Else
            Protocols.SOAPRequestProcessor.DoAssert("This is an interface error")
        End If
        Return bRet
    End Function

End Class
