' Serializes EWS data objects into XML elements on a caller-supplied XmlWriter. Most elements go
' in the EWS types namespace, and name-resolution responses go in the messages namespace with the
' "m" prefix. Composite writers such as attachments, resolutions and recipients delegate to
' simpler overloads for ids, dates, strings and enums, and each element is opened and closed
' within the call that starts it. Item writers take one requested field path and pass it down a
' chain of property writers, where a False from one writer means the next writer is tried. Nothing
' inputs are mostly skipped rather than written as empty elements.
Imports CylaTia.Administration
Imports CylaTia.Protocols.EWS.Utility
Imports CylaTia.MIME

Partial Public Class EWSTypeWriter

    ''' <summary>
    ''' Writes a DateTime as an element whose text comes from a custom format string: the date part
    ''' always, then the time part depending on bAlwaysRenderTime and the value, then the offset
    ''' text. UTC values always get "Z" in place of any offset the caller passed. Local and
    ''' Unspecified values use sOffset as given, and the default empty offset appends nothing.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As System.Xml.XmlWriter,
                                     ByVal oType As DateTime,
                                     ByVal sLabel As String,
                                     Optional ByVal sOffset As String = "",
                                     Optional ByVal bAlwaysRenderTime As Boolean = True) As Boolean

        Dim bRet As Boolean = True
        Dim value As String
        Dim sTimeFormat As String
        sTimeFormat = "yyyy-MM-dd"

        If (oType.Kind = DateTimeKind.Utc) Then
            sOffset = "Z"
        ElseIf oType.Kind = DateTimeKind.Local Then
            ' we'll take the offset that is sent through
        End If

        ' THIS IS A COMPLETE HACK
        ' for this bl, if any of the time components is zero,
        ' we are going to assume that this means the actual
        ' hours is not being used.

        Dim sAlwaysInclude As Boolean
        ' sAlwaysInclude starts from bAlwaysRenderTime, so the default True always adds
        ' "THH:mm:ss" and never reaches the zero-component check below.
        sAlwaysInclude = bAlwaysRenderTime
        ' With bAlwaysRenderTime False, a value whose hour, minute or second is zero is written as
        ' a date only. Otherwise the time is added only when the offset is "Z", so a non-UTC value
        ' never gets a time part on this path. Example: a UTC value at 14:30:05 uses
        ' "yyyy-MM-ddTHH:mm:ssZ", while 14:00:05 uses "yyyy-MM-ddZ" because the minute is zero.
        If bAlwaysRenderTime = False Then
            If oType.Hour = 0 Or oType.Minute = 0 Or oType.Second = 0 Then
                sAlwaysInclude = False
            Else
                If sOffset = "Z" Then sAlwaysInclude = True
            End If
        End If

        If sAlwaysInclude = True Then
            sTimeFormat = sTimeFormat & "THH:mm:ss"
        End If

        ' The offset is appended to the format string itself, so DateTime.ToString reads its
        ' characters as format text. "Z" is not a custom specifier and is copied unchanged. The
        ' offset is appended even when the time part was left out.
        sTimeFormat = sTimeFormat & sOffset

        ' ToString without a format provider uses the current culture, so culture-dependent pieces
        ' such as the ":" time separator follow that culture.
        value = oType.ToString(sTimeFormat)

        ' No prefix is given here, so the writer reuses a prefix already bound to the types
        ' namespace or declares one.
        xmlWriter.WriteElementString(sLabel, "http://schemas.microsoft.com/exchange/services/2006/types", value)

        Return True
    End Function

    ''' <summary>
    ''' Writes date and time with no offset or "Z" and ignores the value's Kind, so the text carries
    ''' no zone information at all.
    ''' </summary>
    Public Shared Function WriteFloatingDate(ByRef xmlWriter As System.Xml.XmlWriter,
                                             ByVal oType As DateTime,
                                             ByVal sLabel As String) As Boolean

        Dim value As String

        value = oType.ToString("yyyy-MM-ddTHH:mm:ss")

        xmlWriter.WriteElementString(sLabel, "http://schemas.microsoft.com/exchange/services/2006/types", value)

        Return True
    End Function

    ''' <summary>
    ''' Writes only the item id of a sync delete entry, through the ItemIdType overload with the
    ''' element name "ItemId".
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As System.Xml.XmlWriter,
                                     ByVal oType As EWS.SyncFolderItemsDeleteType) As Boolean

        Dim bRet As Boolean
        bRet = True

        EWSTypeWriter.WriteType(xmlWriter, oType.ItemId, "ItemId")

        Return bRet
    End Function

    ''' <summary>
    ''' Writes an item id as an empty element with an Id attribute, plus ChangeKey only when it is
    ''' non-empty. A Nothing id writes nothing and still returns True.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As System.Xml.XmlWriter,
                                     ByVal oType As EWS.ItemIdType,
                                     Optional ByVal sLabel As String = "ItemId") As Boolean

        Dim bRet As Boolean
        bRet = True

        If oType Is Nothing Then Return bRet

        xmlWriter.WriteStartElement("t", sLabel, "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteAttributeString("Id", oType.Id)

        If String.IsNullOrEmpty(oType.ChangeKey) = False Then
            xmlWriter.WriteAttributeString("ChangeKey", oType.ChangeKey)
        End If

        xmlWriter.WriteEndElement()

        Return bRet
    End Function

    ''' <summary>
    ''' Maps the mailbox kind to its schema name and writes it as a MailboxType element through the
    ''' string overload. Any value outside the four listed falls back to "OneOff".
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal oType As EWS.MailboxTypeType) As Boolean

        Dim bRet As Boolean
        bRet = True

        Select Case oType
            Case EWS.MailboxTypeType.Mailbox
                EWSTypeWriter.WriteType(xmlWriter, "Mailbox", "MailboxType", "http://schemas.microsoft.com/exchange/services/2006/types")
            Case EWS.MailboxTypeType.Unknown
                EWSTypeWriter.WriteType(xmlWriter, "Unknown", "MailboxType", "http://schemas.microsoft.com/exchange/services/2006/types")
            Case EWS.MailboxTypeType.OneOff
                EWSTypeWriter.WriteType(xmlWriter, "OneOff", "MailboxType", "http://schemas.microsoft.com/exchange/services/2006/types")
            Case EWS.MailboxTypeType.Contact
                EWSTypeWriter.WriteType(xmlWriter, "Contact", "MailboxType", "http://schemas.microsoft.com/exchange/services/2006/types")
            Case Else
                EWSTypeWriter.WriteType(xmlWriter, "OneOff", "MailboxType", "http://schemas.microsoft.com/exchange/services/2006/types")
        End Select

        Return bRet
    End Function

    ''' <summary>
    ''' Writes a recipient as an element named by sLabel wrapping a Mailbox element, and only when
    ''' the inner address has a non-empty EmailAddress.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal oType As EWS.SingleRecipientType, Optional ByVal sLabel As String = "Sender") As Boolean
        Dim bRet As Boolean
        bRet = True

        If oType Is Nothing Then Return bRet

        Try
            ' If oType.Item is Nothing, reading EmailAddress throws before any start element is
            ' written, and the outer Catch swallows it, so no half-open element is left behind.
            If String.IsNullOrEmpty(oType.Item.EmailAddress) = False Then
                xmlWriter.WriteStartElement("t", sLabel, "http://schemas.microsoft.com/exchange/services/2006/types")
                xmlWriter.WriteStartElement("t", "Mailbox", "http://schemas.microsoft.com/exchange/services/2006/types")
                ' hackery - need to research EmailAddressType and whether we need this or whether to just set MAilbox as the type
                Try
                    xmlWriter.WriteElementString("Name", "http://schemas.microsoft.com/exchange/services/2006/types", oType.Item.Name)
                    xmlWriter.WriteElementString("EmailAddress", "http://schemas.microsoft.com/exchange/services/2006/types", oType.Item.EmailAddress)
                    xmlWriter.WriteElementString("RoutingType", "http://schemas.microsoft.com/exchange/services/2006/types", oType.Item.RoutingType)
                    ' MailboxType is nested inside Mailbox, and only when its Specified flag is
                    ' set.
                    If oType.Item.MailboxTypeSpecified = True Then WriteType(xmlWriter, oType.Item.MailboxType)
                Catch ex As Exception

                End Try
                xmlWriter.WriteEndElement()
                xmlWriter.WriteEndElement() '[Sender]
            End If
        Catch ex As Exception

        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Writes nothing for an item given without a field path and reports success.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal itemidtype As EWS.ItemType) As Boolean

        Dim bRet As Boolean
        bRet = True

        Return bRet
    End Function

    ''' <summary>
    ''' Writes a container element with one "String" child per non-empty entry. A Nothing or
    ''' zero-length array writes no container at all. An array whose entries are all empty, such as
    ''' {"", Nothing}, still produces an empty container.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                      ByVal arrVal() As String,
                                      ByVal sContainerLabel As String,
                                      ByVal sItemLabel As String)

        If arrVal Is Nothing Then Exit Sub
        If arrVal.Count = 0 Then Exit Sub

        xmlWriter.WriteStartElement("t", sContainerLabel, "http://schemas.microsoft.com/exchange/services/2006/types")

        For Each item As String In arrVal
            If String.IsNullOrEmpty(item) = False Then
                xmlWriter.WriteElementString("String", "http://schemas.microsoft.com/exchange/services/2006/types", item)
            End If
        Next

        xmlWriter.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Writes the MIME content as element text with a CharacterSet attribute. WriteString escapes
    ''' markup characters in the text, and a Nothing content writes nothing.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                           ByVal oType As EWS.MimeContentType) As Boolean
        Dim bRet As Boolean
        bRet = True

        If oType Is Nothing Then Return bRet

        xmlWriter.WriteStartElement("t", "MimeContent", "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteAttributeString("CharacterSet", oType.CharacterSet)
        xmlWriter.WriteString(oType.Value)
        xmlWriter.WriteEndElement()

        Return True
    End Function

    ''' <summary>
    ''' Writes a Flag element holding only FlagStatus. Complete and Flagged map to their names, and
    ''' every other status value is written as "NotFlagged".
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                     ByVal oType As EWS.FlagType) As Boolean

        Dim bRet As Boolean
        bRet = True

        If oType Is Nothing Then Return bRet

        xmlWriter.WriteStartElement("t", "Flag", "http://schemas.microsoft.com/exchange/services/2006/types")

        Dim sStatus As String = Nothing

        With oType
            Select Case .FlagStatus
                Case EWS.FlagStatusType.Complete
                    sStatus = "Complete"
                Case EWS.FlagStatusType.Flagged
                    sStatus = "Flagged"
                Case Else
                    ' default to NotFlagged
                    sStatus = "NotFlagged"
            End Select
        End With

        If sStatus Is Nothing = False Then
            xmlWriter.WriteElementString("FlagStatus", "http://schemas.microsoft.com/exchange/services/2006/types", sStatus)
        End If

        xmlWriter.WriteEndElement()

        Return True
    End Function

    ''' <summary>
    ''' Writes the element only when the value is non-empty, so optional fields are left out of the
    ''' output instead of appearing as empty elements.
    ''' </summary>
    Public Shared Sub WriteElementString(ByVal xmlWriter As System.Xml.XmlWriter, ByVal Label As String, ByVal ns As String, ByVal Value As String)
        If String.IsNullOrEmpty(Value) = False Then
            xmlWriter.WriteElementString(Label, ns, Value)
        End If
    End Sub

    ''' <summary>
    ''' Writes CompleteName with its parts in a fixed order, each child left out when null or empty
    ''' through WriteElementString above. The CompleteName element itself is written whenever oType
    ''' is not Nothing, even if every part is empty.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                     ByVal oType As EWS.CompleteNameType,
                                     Optional ByVal ns As String = "http://schemas.microsoft.com/exchange/services/2006/types") As Boolean

        Dim bRet As Boolean
        bRet = True

        If oType Is Nothing Then Return bRet

        xmlWriter.WriteStartElement("t", "CompleteName", "http://schemas.microsoft.com/exchange/services/2006/types")
        WriteElementString(xmlWriter, "FirstName", "http://schemas.microsoft.com/exchange/services/2006/types", oType.FirstName)
        WriteElementString(xmlWriter, "LastName", "http://schemas.microsoft.com/exchange/services/2006/types", oType.LastName)
        WriteElementString(xmlWriter, "MiddleName", "http://schemas.microsoft.com/exchange/services/2006/types", oType.MiddleName)
        WriteElementString(xmlWriter, "FullName", "http://schemas.microsoft.com/exchange/services/2006/types", oType.FullName)
        WriteElementString(xmlWriter, "Suffix", "http://schemas.microsoft.com/exchange/services/2006/types", oType.Suffix)
        WriteElementString(xmlWriter, "Title", "http://schemas.microsoft.com/exchange/services/2006/types", oType.Title)
        WriteElementString(xmlWriter, "Nickname", "http://schemas.microsoft.com/exchange/services/2006/types", oType.Nickname)
        xmlWriter.WriteEndElement()

        Return bRet
    End Function

    ''' <summary>
    ''' Nothing is always skipped, while an empty string is written as an empty element unless
    ''' bWriteEmpty is False. The enum and boolean text of several overloads here passes through
    ''' this one.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                ByVal sVal As String,
                                ByVal sLabel As String,
                                Optional ByVal ns As String = "http://schemas.microsoft.com/exchange/services/2006/types",
                                Optional ByVal bWriteEmpty As Boolean = True)

        If sVal Is Nothing Then Exit Sub
        If bWriteEmpty = False AndAlso String.IsNullOrEmpty(sVal) Then Exit Sub

        xmlWriter.WriteElementString(sLabel, ns, sVal)
    End Sub

    ''' <summary>
    ''' Writes the integer as its ToString text in the namespace ns, which defaults to the EWS types
    ''' namespace.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                ByVal iInt As Integer,
                                ByVal sLabel As String,
                                Optional ByVal ns As String = "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteElementString(sLabel, ns, iInt.ToString)
    End Sub

    ''' <summary>
    ''' Dispatches on the exact runtime type, because comparing GetType with Is matches only the
    ''' listed classes. Any other class, including a subclass of a listed one, goes to
    ''' WriteBaseProperties alone. item must not be Nothing, since GetType is called on it.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                             ByVal item As EWS.ItemType,
                             ByVal itemShape As EWS.PathToUnindexedFieldType) As Boolean
        Dim bRet As Boolean

        bRet = True

        If item.GetType Is GetType(EWS.MessageType) Then
            Dim msg As EWS.MessageType
            msg = item
            bRet = WriteType(xmlWriter, msg, itemShape)
        ElseIf item.GetType Is GetType(EWS.TaskType) Then
            Dim Task As EWS.TaskType
            Task = item
            bRet = WriteType(xmlWriter, Task, itemShape)
        ElseIf item.GetType Is GetType(EWS.CalendarItemType) Then
            Dim cal As EWS.CalendarItemType
            cal = item
            bRet = WriteType(xmlWriter, cal, itemShape)
        ElseIf item.GetType Is GetType(EWS.ContactItemType) Then
            Dim contact As EWS.ContactItemType
            contact = item
            bRet = WriteType(xmlWriter, contact, itemShape)
        ElseIf item.GetType Is GetType(EWS.DistributionListType) Then
            Dim group As EWS.DistributionListType
            group = item
            bRet = WriteType(xmlWriter, group, itemShape)
        Else
            bRet = WriteBaseProperties(xmlWriter, item, itemShape)
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Base item properties are tried first, and the task writer is asked only when
    ''' WriteBaseProperties returns False. False is returned only when both writers return False.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                     ByVal item As EWS.TaskType,
                                     ByVal fieldType As EWS.PathToUnindexedFieldType) As Boolean
        If WriteBaseProperties(xmlWriter, item, fieldType) = False Then
            If WriteTaskProperties(xmlWriter, item, fieldType) = False Then Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads the requested field but writes nothing and always returns True, so a meeting response
    ''' field not handled by the base or message writers is still reported as written.
    ''' </summary>
    Public Shared Function WriteMeetingResponseProperties(
        ByVal xmlWriter As System.Xml.XmlWriter,
                                          ByVal item As EWS.MeetingResponseMessageType,
                                          ByVal itemShape As EWS.PathToUnindexedFieldType) As Boolean
        Dim bRet As Boolean

        bRet = True

        Dim fieldURI As EWS.UnindexedFieldURIType
        fieldURI = itemShape.FieldURI


        Return bRet
    End Function

    ''' <summary>
    ''' Writes the single calendar field named by itemShape.FieldURI from a meeting request. Field
    ''' paths not listed in the Select write nothing.
    ''' </summary>
    Public Shared Function WriteMeetingRequestProperties(
        ByVal xmlWriter As System.Xml.XmlWriter,
                                          ByVal item As EWS.MeetingRequestMessageType,
                                          ByVal itemShape As EWS.PathToUnindexedFieldType) As Boolean
        Dim bRet As Boolean

        bRet = True

        Try
            Select Case itemShape.FieldURI
                Case EWS.UnindexedFieldURIType.calendarStartTimeZone
                    EWSTypeWriter.WriteType(xmlWriter, item.StartTimeZone, "StartTimeZone")
                Case EWS.UnindexedFieldURIType.calendarEndTimeZone
                    EWSTypeWriter.WriteType(xmlWriter, item.EndTimeZone, "EndTimeZone")
                Case EWS.UnindexedFieldURIType.calendarLocation
                    EWSTypeWriter.WriteType(xmlWriter, item.Location, "Location")
                Case EWS.UnindexedFieldURIType.calendarUID
                    EWSTypeWriter.WriteType(xmlWriter, item.UID, "UID")
                Case EWS.UnindexedFieldURIType.calendarLegacyFreeBusyStatus
                    ' LegacyFreeBusyStatus is written as the constant "Busy" whatever the item
                    ' holds.
                    xmlWriter.WriteElementString("LegacyFreeBusyStatus", "http://schemas.microsoft.com/exchange/services/2006/types", "Busy")

                    ' <xs:element name="IsRecurring" type="xs:boolean" minOccurs="0">
                Case EWS.UnindexedFieldURIType.calendarIsRecurring
                    ' IsRecurring is written without checking a Specified flag, so an unset value
                    ' appears as the default Boolean converted by BoolToString.
                    EWSTypeWriter.WriteType(xmlWriter, EWSUtility.BoolToString(item.IsRecurring), "IsRecurring")

                Case EWS.UnindexedFieldURIType.calendarDateTimeStamp
                    EWSTypeWriter.WriteType(xmlWriter, item.DateTimeStamp, "DateTimeStamp")
                Case EWS.UnindexedFieldURIType.calendarMyResponseType
                    If item.MyResponseTypeSpecified Then
                        xmlWriter.WriteElementString("MyResponseType", "http://schemas.microsoft.com/exchange/services/2006/types", [Enum].GetName(GetType(EWS.ResponseTypeType), item.MyResponseType))
                    End If
                Case EWS.UnindexedFieldURIType.calendarIsAllDayEvent
                    ' Unlike IsRecurring, IsAllDayEvent is written only when its Specified flag is
                    ' set.
                    If item.IsAllDayEventSpecified Then
                        EWSTypeWriter.WriteType(xmlWriter, EWSUtility.BoolToString(item.IsAllDayEvent), "IsAllDayEvent")
                    End If
                Case EWS.UnindexedFieldURIType.calendarDeletedOccurrences
                    If item.DeletedOccurrences Is Nothing = False Then
                        EWSTypeWriter.WriteType(xmlWriter, item.DeletedOccurrences)
                    End If
                Case EWS.UnindexedFieldURIType.calendarModifiedOccurrences
                    If item.ModifiedOccurrences Is Nothing = False Then
                        EWSTypeWriter.WriteType(xmlWriter, item.ModifiedOccurrences)
                    End If
                ' RecurrenceId and Recurrence match a case but write nothing, so these paths leave
                ' the Select without output.
                Case EWS.UnindexedFieldURIType.calendarRecurrenceId ' <xs:element minOccurs="0" name="RecurrenceId" type="xs:dateTime" />
                Case EWS.UnindexedFieldURIType.calendarRecurrence

                Case EWS.UnindexedFieldURIType.calendarOrganizer
                    ' The organizer is written under the element name "Sender" rather than one
                    ' named after the field.
                    EWSTypeWriter.WriteType(xmlWriter, item.Organizer, "Sender")
                Case EWS.UnindexedFieldURIType.calendarAppointmentState
                    ' AppointmentState and AppointmentSequenceNumber are written as their ToString
                    ' text without any Specified check.
                    xmlWriter.WriteElementString("AppointmentState", "http://schemas.microsoft.com/exchange/services/2006/types", item.AppointmentState.ToString)
                Case EWS.UnindexedFieldURIType.calendarAppointmentSequenceNumber
                    xmlWriter.WriteElementString("AppointmentSequenceNumber", "http://schemas.microsoft.com/exchange/services/2006/types", item.AppointmentSequenceNumber.ToString)
                Case EWS.UnindexedFieldURIType.calendarOptionalAttendees
                    ' Attendee lists are written only when present and non-empty, so an empty
                    ' array produces no container element.
                    If item.OptionalAttendees Is Nothing = False AndAlso item.OptionalAttendees.Count > 0 Then
                        EWSTypeWriter.WriteType(xmlWriter, item.OptionalAttendees, "OptionalAttendees")
                    End If
                Case EWS.UnindexedFieldURIType.calendarRequiredAttendees
                    If item.RequiredAttendees Is Nothing = False AndAlso item.RequiredAttendees.Count > 0 Then
                        EWSTypeWriter.WriteType(xmlWriter, item.RequiredAttendees, "RequiredAttendees")
                    End If
                Case EWS.UnindexedFieldURIType.calendarMeetingTimeZone
                    If item.MeetingTimeZone Is Nothing = False Then
                        EWSTypeWriter.WriteType(xmlWriter, item.MeetingTimeZone, "MeetingTimeZone")
                    End If
                Case EWS.UnindexedFieldURIType.itemResponseObjects
                    If item.ResponseObjects Is Nothing = False Then
                        EWSTypeWriter.WriteType(xmlWriter, item.ResponseObjects, "ResponseObjects")
                    End If
            End Select
        Catch ex As Exception

        End Try

        ' Any exception inside the Select is swallowed and True is still returned, so the caller
        ' treats the field as written.
        Return bRet
    End Function

    ''' <summary>
    ''' Chains three writers (base, then message, then meeting request properties), each tried only
    ''' when the previous one returned False. WriteMeetingRequestProperties always returns True, so
    ''' this overload returns True on every path.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                     ByVal item As EWS.MeetingRequestMessageType,
                                     ByVal fieldType As EWS.PathToUnindexedFieldType) As Boolean
        If WriteBaseProperties(xmlWriter, item, fieldType) = False Then
            If WriteMessageProperties(xmlWriter, item, fieldType) = False Then
                If WriteMeetingRequestProperties(xmlWriter, item, fieldType) = False Then Return False
            Else
                Return True
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Uses the same chain as the meeting request overload but ends in
    ''' WriteMeetingResponseProperties. That writer writes nothing and returns True, so an unhandled
    ''' field still yields True here.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                     ByVal item As EWS.MeetingResponseMessageType,
                                     ByVal fieldType As EWS.PathToUnindexedFieldType) As Boolean

        If WriteBaseProperties(xmlWriter, item, fieldType) = False Then
            If WriteMessageProperties(xmlWriter, item, fieldType) = False Then
                If WriteMeetingResponseProperties(xmlWriter, item, fieldType) = False Then Return False
            Else
                Return True
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Calendar-specific properties are tried only when the base writer returns False for this
    ''' field.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                     ByVal item As EWS.CalendarItemType,
                                     ByVal fieldType As EWS.PathToUnindexedFieldType) As Boolean
        If WriteBaseProperties(xmlWriter, item, fieldType) = False Then
            If WriteCalendarProperties(xmlWriter, item, fieldType) = False Then Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Distribution list members and properties are tried only when the base writer returns False
    ''' for this field.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                     ByVal item As EWS.DistributionListType,
                                     ByVal fieldType As EWS.PathToUnindexedFieldType) As Boolean
        If WriteBaseProperties(xmlWriter, item, fieldType) = False Then
            If WriteDistributionListProperties(xmlWriter, item, fieldType) = False Then Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Contact-specific properties are tried only when the base writer returns False for this
    ''' field.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                     ByVal item As EWS.ContactItemType,
                                     ByVal fieldType As EWS.PathToUnindexedFieldType) As Boolean
        If WriteBaseProperties(xmlWriter, item, fieldType) = False Then
            If WriteContactProperties(xmlWriter, item, fieldType) = False Then Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Message properties are tried only when the base writer returns False, and False is returned
    ''' only when both writers return False.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                     ByVal item As EWS.MessageType,
                                     ByVal itemShape As EWS.PathToUnindexedFieldType) As Boolean
        If WriteBaseProperties(xmlWriter, item, itemShape) = False Then
            If WriteMessageProperties(xmlWriter, item, itemShape) = False Then Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes a Resolution holding the mailbox and, when present, the contact shaped by oShape.
    ''' oType must not be Nothing, since its members are read without a check.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                     ByVal oType As EWS.ResolutionType,
                                     Optional ByVal oShape As EWS.ItemResponseShapeType = Nothing) As Boolean
        Dim bRet As Boolean
        bRet = True

        xmlWriter.WriteStartElement("t", "Resolution", "http://schemas.microsoft.com/exchange/services/2006/types")

        If oType.Mailbox Is Nothing = False Then
            EWSTypeWriter.WriteType(xmlWriter, oType.Mailbox)
        End If

        If oType.Contact Is Nothing = False Then
            EWSTypeWriter.WriteType(xmlWriter, oType.Contact, oShape)
        End If

        xmlWriter.WriteEndElement()

        bRet = True

        Return bRet
    End Function

    ''' <summary>
    ''' Writes a ResolutionSet with paging attributes, then one Resolution per entry. The attributes
    ''' come first because XmlWriter accepts attributes only while the start tag is still open.
    ''' oType.Resolution is iterated without a null check, so a Nothing array throws.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                     ByVal oType As EWS.ArrayOfResolutionType,
                                     Optional ByVal oShape As EWS.ItemResponseShapeType = Nothing) As Boolean
        Dim bRet As Boolean
        bRet = True

        xmlWriter.WriteStartElement("m", "ResolutionSet", "http://schemas.microsoft.com/exchange/services/2006/messages")

        xmlWriter.WriteAttributeString("TotalItemsInView", oType.TotalItemsInView.ToString)
        xmlWriter.WriteAttributeString("IncludesLastItemInRange", EWSUtility.BoolToString(oType.IncludesLastItemInRange))

        Dim oItem As EWS.ResolutionType

        For Each oItem In oType.Resolution
            EWSTypeWriter.WriteType(xmlWriter, oItem, oShape)
        Next

        xmlWriter.WriteEndElement()

        Return bRet
    End Function

    ''' <summary>
    ''' Writes one name-resolution response message, and returns False on every path, including
    ''' success.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                     ByVal oType As EWS.ResolveNamesResponseMessageType,
                                     Optional ByVal sElementName As String = "ResolveNamesResponseMessage",
                                     Optional ByVal oShape As EWS.ItemResponseShapeType = Nothing) As Boolean

        Dim bRet As Boolean
        bRet = True

        xmlWriter.WriteStartElement("m", sElementName, "http://schemas.microsoft.com/exchange/services/2006/messages")

        If oType.ResponseCode = EWS.ResponseCodeType.NoError Then
            ' ResponseClass must be written before the ResponseCode child because attributes are
            ' only accepted while the start tag is open. The code is written as its enum name,
            ' such as "NoError".
            xmlWriter.WriteAttributeString("ResponseClass", oType.ResponseClass.ToString)

            'Create an element like '<ResponseCode>34</ResponseCode>'
            xmlWriter.WriteElementString("m", "ResponseCode", "http://schemas.microsoft.com/exchange/services/2006/messages", oType.ResponseCode.ToString)

            ' On success with no ResolutionSet, only the class attribute and the code element are
            ' written.
            If oType.ResolutionSet Is Nothing = False Then

                If oType.ResolutionSet Is Nothing = False Then
                    EWSTypeWriter.WriteType(xmlWriter, oType.ResolutionSet, oShape)
                End If
            Else
                ' ResolveNames() fails if there is no resolutionSet.

            End If
        Else
            ' A missing MessageText is set on the caller's own object before the error details are
            ' written, becoming "Unspecified Error: " followed by the code's enum name.
            If oType.MessageText Is Nothing Then
                oType.MessageText = "Unspecified Error: " & oType.ResponseCode.ToString
            End If

            WriteResponseMessageErrorDetails(xmlWriter, oType)
        End If

        xmlWriter.WriteEndElement()

        Return False
    End Function

    ''' <summary>
    ''' Writes an AttachmentId element with an Id attribute. RootItemChangeKey is written only
    ''' alongside a non-empty RootItemId. A Nothing item or an empty Id writes nothing.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                     ByVal item As EWS.AttachmentIdType) As Boolean

        Dim bRet As Boolean
        bRet = True

        If item Is Nothing Then Return bRet
        If String.IsNullOrEmpty(item.Id) Then Return bRet

        xmlWriter.WriteStartElement("AttachmentId", "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteAttributeString("Id", item.Id)

        If String.IsNullOrEmpty(item.RootItemId) = False Then
            xmlWriter.WriteAttributeString("RootItemId", item.RootItemId)

            If String.IsNullOrEmpty(item.RootItemChangeKey) = False Then
                xmlWriter.WriteAttributeString("RootItemChangeKey", item.RootItemChangeKey)
            End If
        End If

        xmlWriter.WriteEndElement()

        Return bRet
    End Function

    ''' <summary>
    ''' Writes a FileAttachment with its children in a fixed order, each optional one gated by a
    ''' non-empty value or its Specified flag. item must not be Nothing, since its members are read
    ''' without a check.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                     ByVal item As EWS.FileAttachmentType) As Boolean
        Dim bRet As Boolean
        bRet = True

        xmlWriter.WriteStartElement("FileAttachment", "http://schemas.microsoft.com/exchange/services/2006/types")
        EWSTypeWriter.WriteType(xmlWriter, item.AttachmentId)

        If String.IsNullOrEmpty(item.Name) = False Then xmlWriter.WriteElementString("Name", "http://schemas.microsoft.com/exchange/services/2006/types", item.Name)
        If String.IsNullOrEmpty(item.ContentType) = False Then xmlWriter.WriteElementString("ContentType", "http://schemas.microsoft.com/exchange/services/2006/types", item.ContentType)

        If item.SizeSpecified Then xmlWriter.WriteElementString("Size", "http://schemas.microsoft.com/exchange/services/2006/types", item.Size.ToString)

        ' LastModifiedTime goes through the DateTime overload with default arguments, so it always
        ' carries the time part, plus "Z" when the value is UTC.
        If item.LastModifiedTimeSpecified AndAlso item.LastModifiedTimeSpecified Then
            EWSTypeWriter.WriteType(xmlWriter, item.LastModifiedTime, "LastModifiedTime")
        End If

        If item.IsInlineSpecified Then
            xmlWriter.WriteElementString("IsInline", "http://schemas.microsoft.com/exchange/services/2006/types", EWSUtility.BoolToString(item.IsInline))
            ' ContentId is written only inside the IsInline branch, so it is dropped whenever
            ' IsInlineSpecified is False.
            If item.ContentId Is Nothing = False Then xmlWriter.WriteElementString("ContentId", "http://schemas.microsoft.com/exchange/services/2006/types", item.ContentId)
        End If

        ' Content bytes are Base64-encoded; for example, the bytes 1, 2, 3 become "AQID".
        If item.Content Is Nothing = False Then xmlWriter.WriteElementString("Content", "http://schemas.microsoft.com/exchange/services/2006/types", Convert.ToBase64String(item.Content))

        If item.IsContactPhotoSpecified Then
            xmlWriter.WriteElementString("IsContactPhoto", "http://schemas.microsoft.com/exchange/services/2006/types", EWSUtility.BoolToString(item.IsContactPhoto))
        End If

        xmlWriter.WriteEndElement() 'FileAttachment

        Return True
    End Function

    ''' <summary>
    ''' Writes an ItemAttachment's id and metadata, but not the attached item itself. Unlike the
    ''' file attachment writer, Name and ContentType are written without an emptiness check.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                     ByVal item As EWS.ItemAttachmentType) As Boolean
        Dim bRet As Boolean
        bRet = True

        xmlWriter.WriteStartElement("ItemAttachment", "http://schemas.microsoft.com/exchange/services/2006/types")
        EWSTypeWriter.WriteType(xmlWriter, item.AttachmentId)
        xmlWriter.WriteElementString("Name", "http://schemas.microsoft.com/exchange/services/2006/types", item.Name)
        xmlWriter.WriteElementString("ContentType", "http://schemas.microsoft.com/exchange/services/2006/types", item.ContentType)

        If item.SizeSpecified Then
            xmlWriter.WriteElementString("Size", "http://schemas.microsoft.com/exchange/services/2006/types", item.Size.ToString)
        End If

        If item.ContentId Is Nothing = False Then
            xmlWriter.WriteElementString("ContentId", "http://schemas.microsoft.com/exchange/services/2006/types", item.ContentId)
        End If

        If item.LastModifiedTimeSpecified AndAlso item.LastModifiedTimeSpecified Then
            EWSTypeWriter.WriteType(xmlWriter, item.LastModifiedTime, "LastModifiedTime")
        End If

        If item.IsInlineSpecified Then
            ' Boolean.ToString gives "True" or "False", so lower-casing yields the "true" or
            ' "false" form used in the output.
            xmlWriter.WriteElementString("IsInline", "http://schemas.microsoft.com/exchange/services/2006/types", item.IsInline.ToString.ToLower)
        End If

        xmlWriter.WriteEndElement() 'ItemAttachment

        Return True
    End Function

    ''' <summary>
    ''' ItemAttachmentType, matched by exact type, goes to the item writer, and every other
    ''' attachment is cast to FileAttachmentType. Any other attachment class therefore fails that
    ''' cast with an exception. A Nothing item writes nothing.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                     ByVal item As EWS.AttachmentType) As Boolean
        Dim bRet As Boolean
        bRet = True

        If item Is Nothing Then Return bRet

        If item.GetType Is GetType(EWS.ItemAttachmentType) Then
            Dim itemAttachment As EWS.ItemAttachmentType
            itemAttachment = item
            bRet = WriteType(xmlWriter, itemAttachment)
        Else
            Dim fileAttachment As EWS.FileAttachmentType
            fileAttachment = item
            bRet = WriteType(xmlWriter, fileAttachment)
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Wraps the attachments in an Attachments element in the caller's namespace ns, while each
    ''' child uses the types namespace. A Nothing array writes nothing, an empty one writes an empty
    ''' container, and Nothing entries are skipped by the single-attachment overload.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                     ByVal items() As EWS.AttachmentType,
                                     ByVal ns As String) As Boolean

        Dim bRet As Boolean
        bRet = True

        If items Is Nothing Then Return bRet
        xmlWriter.WriteStartElement("Attachments", ns)

        Dim item As EWS.AttachmentType

        For Each item In items
            EWSTypeWriter.WriteType(xmlWriter, item)
        Next

        xmlWriter.WriteEndElement() 'Attachments

        Return bRet
    End Function
End Class
