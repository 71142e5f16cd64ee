' Answers a GetUserAvailability SOAP request with free/busy data for each requested mailbox.
' ParseRequest fills the public Request field from the method node's children. Execute reads
' Request and the calling user, builds one FreeBusyResponse per MailboxData entry, and stores them
' in the public Response field. WriteResponse then walks Response through the shared WriteType
' overloads to emit XML. The calls must run in that order, because Execute dereferences Request
' and WriteResult iterates Response.FreeBusyResponseArray.
Imports CylaTia.Protocols.EWS
Imports System.Xml
Imports CylaTia.Administration
Imports CylaTia.Store.Types
Imports CylaTia.Calendar
Imports CylaTia.Appointments
Imports System.Globalization

Public Class GetUserAvailablityRequestProcessor
    Inherits SOAPRequestProcessor

    Sub New(ByVal oSOAPRequest As CylaTia.Protocols.EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    ''' <summary>
    ''' Set by ParseRequest and read by Execute; its parts stay Nothing when the matching child
    ''' element is absent from the SOAP method node.
    ''' </summary>
    Public Request As GetUserAvailabilityRequestType = Nothing
    ''' <summary>
    ''' Created lazily by Execute (or ExecuteUnhandled) and only read by WriteResult, so
    ''' WriteResponse relies on Execute having run first.
    ''' </summary>
    Public Response As GetUserAvailabilityResponseType = Nothing

    ''' <summary>
    ''' Always returns True, even when unknown elements are met, so a malformed request does not
    ''' stop processing here.
    ''' </summary>
    Public Overrides Function ParseRequest() As Boolean
        Dim bReturn As Boolean = True

        Request = New GetUserAvailabilityRequestType

        ' Child elements are matched case-insensitively by local name, so any namespace prefix is
        ' ignored. If an element appears twice, the later one is parsed into the same field.
        For Each oNode As Xml.XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case oNode.LocalName.ToLower
                Case "mailboxdataarray"
                    TypeParser.Parse(oNode, Request.MailboxDataArray)
                Case "freebusyviewoptions"
                    TypeParser.Parse(oNode, Request.FreeBusyViewOptions)
                Case "suggestionsviewoptions"
                    TypeParser.Parse(oNode, Request.SuggestionsViewOptions)
                Case "timezone"
                    TypeParser.Parse(oNode, Request.TimeZone)
                Case Else
                    ' An unrecognised child only raises a warning assertion and the loop continues
                    ' with the next element.
                    DoAssert("Warning: AssertTriggered")
            End Select
        Next
        Return bReturn
    End Function


    Function ExecuteUnhandled() As Boolean
        Dim bReturn As Boolean = True
        If Response Is Nothing Then
            Response = New GetUserAvailabilityResponseType
        End If

        Dim oResponseType As New GetUserConfigurationResponseMessageType
        oResponseType.ResponseClass = ResponseClassType.Error
        oResponseType.ResponseCodeSpecified = True
        oResponseType.ResponseCode = ResponseCodeType.ErrorInvalidRequest
        oResponseType.MessageText = oResponseType.ResponseCode.ToString

        Return bReturn
    End Function

    ''' <summary>
    ''' Produces one FreeBusyResponseType per requested mailbox, in request order, and always
    ''' returns True; an empty MailboxDataArray yields an empty FreeBusyResponseArray.
    ''' </summary>
    Public Overrides Function Execute() As Boolean
        Dim bReturn As Boolean = True
        Dim sUserTimeZone As String

        If Response Is Nothing Then
            Response = New GetUserAvailabilityResponseType
        End If

        Dim responses As New List(Of FreeBusyResponseType)


        ' The caller's own time zone ID is used further down to describe working hours; the
        ' requested TimeZone is used only to convert event times and as a fallback.
        sUserTimeZone = oRequest.User.GetTimeZone

        If Request.MailboxDataArray.Count <> 0 Then
            For Each oMailboxData As MailboxData In Request.MailboxDataArray
                ' Starts as an empty string and stays empty when the address is missing or has no
                ' SMTP mapping in the caller's post office.
                Dim sUserMailboxName As String = ""
                If oMailboxData.Email IsNot Nothing AndAlso Not String.IsNullOrEmpty(oMailboxData.Email.Address) Then
                    Dim sMailboxName As String = ""
                    ' The SMTP address is resolved within the requesting user's post office and
                    ' returns a name through sMailboxName, which GetMailboxFromAddress then turns
                    ' into the mailbox used for the calendar query.
                    If AddressMap.SMTPMappingExists(oMailboxData.Email.Address, oRequest.User.GetPostoffice(), sMailboxName, "") Then
                        sUserMailboxName = AddressMap.GetMailboxFromAddress(sMailboxName)
                    End If
                End If


                Dim FreeBusyResponse As New FreeBusyResponseType

                FreeBusyResponse.ResponseMessage = New ResponseMessageType

                If Not sUserMailboxName Is Nothing Then

                    ' Compared case-insensitively against the caller's mailbox; when true, the
                    ' caller is viewing their own calendar and private subjects and locations are
                    ' not hidden.
                    Dim ownersMailbox As Boolean = sUserMailboxName.ToLowerInvariant = oRequest.User.GetMailboxName.ToLowerInvariant

                    FreeBusyResponse.FreeBusyView = New FreeBusyView
                    With FreeBusyResponse.FreeBusyView
                        Dim Events As New List(Of CalendarEvent)

                        ' Ensure we have a mailbox to restrict the search query

                        If Not String.IsNullOrEmpty(sUserMailboxName) Then

                            ' When the mailbox name is empty this block is skipped, so the view
                            ' carries an empty CalendarEventArray instead of querying every
                            ' calendar.
                            Dim oCalendar As New FreeBusy

                            Dim nFolderID As Integer = 0

                            ' Occurrences are fetched from the folder named "Calendar" for the
                            ' requested time window, so recurring appointments arrive as separate
                            ' occurrences.
                            Dim oAppointments As List(Of AppointmentItem.AppointmentItemProps) = oCalendar.GetAppointmentOccurrencesForRange(oRequest.User.GetPostoffice, sUserMailboxName, Request.FreeBusyViewOptions.TimeWindow.StartTime, Request.FreeBusyViewOptions.TimeWindow.EndTime, nFolderID, "Calendar")

                            For Each oAppointment As AppointmentItem.AppointmentItemProps In oAppointments
                                Dim cev As New CalendarEvent
                                ' Each start and end is passed with the window bounds to
                                ' RestrictDateToRange before the time-zone conversion below, so
                                ' the conversion is applied to the restricted value.
                                cev.StartTime = oCalendar.RestrictDateToRange(oAppointment.AppointmentStartDate, Request.FreeBusyViewOptions.TimeWindow.StartTime, Request.FreeBusyViewOptions.TimeWindow.EndTime)
                                cev.EndTime = oCalendar.RestrictDateToRange(oAppointment.AppointmentEndDate, Request.FreeBusyViewOptions.TimeWindow.StartTime, Request.FreeBusyViewOptions.TimeWindow.EndTime)

                                ' Convert start/end time to the appropriate timezone
                                cev.StartTime = EWSItemBase.CalendarItemTimeZoneInfo.ApplyTimeZone(cev.StartTime, Request.TimeZone)
                                cev.EndTime = EWSItemBase.CalendarItemTimeZoneInfo.ApplyTimeZone(cev.EndTime, Request.TimeZone)

                                ' Every event is reported as Busy, whatever free/busy status the
                                ' appointment itself has.
                                cev.BusyType = LegacyFreeBusyType.Busy

                                cev.CalendarEventDetails = New CalendarEventDetails
                                cev.CalendarEventDetails.ID = oAppointment.ID
                                ' Any non-zero Sensitivity is treated as private. For example,
                                ' Sensitivity 2 in another user's mailbox gives empty Subject and
                                ' Location, while Sensitivity 0 exposes both to everyone.
                                cev.CalendarEventDetails.IsPrivate = oAppointment.Sensitivity > 0
                                ' Only expose details when public, or appointment belongs to our mailbox
                                If ownersMailbox Or oAppointment.Sensitivity = 0 Then
                                    cev.CalendarEventDetails.Location = oAppointment.Location
                                    cev.CalendarEventDetails.Subject = oAppointment.Subject
                                Else
                                    cev.CalendarEventDetails.Location = ""
                                    cev.CalendarEventDetails.Subject = ""
                                End If
                                cev.CalendarEventDetails.IsReminderSet = oAppointment.ReminderSet
                                ' IsRecurring is stored as a number, so any non-zero value counts
                                ' as recurring.
                                cev.CalendarEventDetails.IsRecurring = oAppointment.IsRecurring <> 0
                                cev.CalendarEventDetails.IsPrivate = False
                                cev.CalendarEventDetails.IsMeeting = True
                                cev.CalendarEventDetails.IsException = False
                                Events.Add(cev)

                            Next
                        End If
                        ' The array is built even when no appointments were found, giving a
                        ' zero-length array that the CalendarEvent() writer then omits entirely.
                        .CalendarEventArray = Events.ToArray

                        If Not (Request.FreeBusyViewOptions Is Nothing) Then
                            ' Only when the FreeBusyDetail setting equals 1 does the client's
                            ' requested view type come back; any other setting downgrades it to
                            ' plain FreeBusy.
                            If EWSConfig.FreeBusyDetail.Value = 1 Then
                                .FreeBusyViewType = Request.FreeBusyViewOptions.RequestedView
                            Else
                                .FreeBusyViewType = FreeBusyViewType.FreeBusy
                            End If
                        Else
                            .FreeBusyViewType = FreeBusyViewType.FreeBusy
                        End If

                        ' MergedFreeBusy is always sent empty, so clients must rely on the event
                        ' array rather than a merged slot string.
                        .MergedFreeBusy = ""

                        .WorkingHours = New WorkingHours
                        With .WorkingHours

                            ' Retrieve the timezone string, or get system default timezone if returns null.
                            Dim oTimeZone As InteropTimeZoneInfo = GetTimeZonebyID(sUserTimeZone)
                            ' Falls back to the server's current time zone when the user's time
                            ' zone ID cannot be resolved.
                            If oTimeZone Is Nothing Then oTimeZone = GetCurrentTimeZone()

                            If Not oTimeZone Is Nothing Then

                                ' Daylight transitions are taken for the current calendar year, so
                                ' the returned rules reflect this year's dates, not the dates in
                                ' the requested window.
                                Dim nDST As System.Globalization.DaylightTime = oTimeZone.GetDaylightChanges(Now.Year)

                                .TimeZone = New SerializableTimeZone
                                ' Bias is the zone's current UTC offset in minutes; for a zone
                                ' currently at UTC-5 this gives -300.
                                .TimeZone.Bias = oTimeZone.CurrentUtcOffset.TotalMinutes
                                .TimeZone.StandardTime = New SerializableTimeZoneTime
                                .TimeZone.StandardTime.Bias = 0
                                ' StandardTime is filled from the start of the daylight period,
                                ' and DaylightTime below from its end.
                                .TimeZone.StandardTime.Time = nDST.Start.ToString("HH:mm:ss")
                                ' DayOrder is the week of the month the transition falls in: day
                                ' 14 gives ((14 - 1) \ 7) + 1 = 2, day 1 gives 1, and day 29 gives
                                ' 5.
                                .TimeZone.StandardTime.DayOrder = ((nDST.Start.Day - 1) \ 7) + 1
                                .TimeZone.StandardTime.Month = nDST.Start.Month
                                .TimeZone.StandardTime.DayOfWeek = [Enum].GetName(GetType(DayOfWeek), nDST.Start.DayOfWeek)

                                .TimeZone.DaylightTime = New SerializableTimeZoneTime
                                ' Daylight bias is the standard offset minus the daylight offset
                                ' in minutes; with standard -300 and daylight -240 this gives -60.
                                .TimeZone.DaylightTime.Bias = oTimeZone.StandardUtcOffset.TotalMinutes - oTimeZone.DaylightUtcOffset.TotalMinutes
                                .TimeZone.DaylightTime.Time = nDST.End.ToString("HH:mm:ss")
                                .TimeZone.DaylightTime.DayOrder = ((nDST.End.Day - 1) \ 7) + 1
                                .TimeZone.DaylightTime.Month = nDST.End.Month
                                .TimeZone.DaylightTime.DayOfWeek = [Enum].GetName(GetType(DayOfWeek), nDST.End.DayOfWeek)

                            End If

                            ' Validate timezone has something
                            If .TimeZone Is Nothing Then
                                ' Only reached when neither the user's zone nor the server's zone
                                ' resolved; the client's own requested TimeZone is echoed back.
                                .TimeZone = Request.TimeZone
                            End If

                            ' if we still don't have a timezone, send a fixed default
                            If .TimeZone Is Nothing Then
                                ' Last-resort fixed rules so WorkingHours always carries a
                                ' TimeZone element: a 480-minute bias, standard from the first
                                ' Sunday of November and daylight from the second Sunday of March,
                                ' both at 02:00:00 with a -60 daylight bias.
                                .TimeZone = New SerializableTimeZone
                                .TimeZone.Bias = 480

                                .TimeZone.StandardTime = New SerializableTimeZoneTime
                                .TimeZone.StandardTime.Bias = 0
                                .TimeZone.StandardTime.Time = "02:00:00"
                                .TimeZone.StandardTime.DayOrder = 1
                                .TimeZone.StandardTime.Month = 11
                                .TimeZone.StandardTime.DayOfWeek = "Sunday"

                                .TimeZone.DaylightTime = New SerializableTimeZoneTime
                                .TimeZone.DaylightTime.Bias = -60
                                .TimeZone.DaylightTime.Time = "02:00:00"
                                .TimeZone.DaylightTime.DayOrder = 2
                                .TimeZone.DaylightTime.Month = 3
                                .TimeZone.DaylightTime.DayOfWeek = "Sunday"
                            End If


                            ' Working hours are fixed for every mailbox and are not read from any
                            ' user setting.
                            Dim lstWorkingPeriods As New List(Of WorkingPeriod)
                            Dim period As New WorkingPeriod
                            period.DayOfWeek = "Monday Tuesday Wednesday Thursday Friday"
                            ' Minutes after midnight: 480 is 08:00 and 1020 is 17:00, applied to
                            ' the five weekdays listed in one space-separated string.
                            period.StartTimeInMinutes = 480
                            period.EndTimeInMinutes = 1020
                            lstWorkingPeriods.Add(period)
                            .WorkingPeriodArray = lstWorkingPeriods.ToArray
                        End With
                    End With

                    EWSUtility.SetSuccessResponseMessage(FreeBusyResponse.ResponseMessage)
                Else
                    ' Sets an error for that one mailbox; the loop still adds this response, so
                    ' the other mailboxes in the request are unaffected.
                    EWSUtility.SetErrorResponseMessage(FreeBusyResponse.ResponseMessage, ResponseCodeType.ErrorInvalidContactEmailAddress)
                End If
                responses.Add(FreeBusyResponse)
            Next
        End If
        Response.FreeBusyResponseArray = responses.ToArray

        ' The assertion runs after every Execute, including successful ones, and does not change
        ' the return value.
        DoAssert("Warning: NotImplemented")

        Return bReturn
    End Function
    ''' <summary>
    ''' Writes the event details in a fixed element order with the flags converted by BoolToString;
    ''' Subject and Location are written even when they were blanked for private appointments.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal oType As CalendarEventDetails)
        xmlWriter.WriteStartElement("CalendarEventDetails", EWSSchema.Types)

        xmlWriter.WriteElementString("ID", EWSSchema.Types, oType.ID)
        xmlWriter.WriteElementString("Subject", EWSSchema.Types, oType.Subject)
        xmlWriter.WriteElementString("Location", EWSSchema.Types, oType.Location)
        EWSTypeWriter.WriteType(xmlWriter, EWSUtility.BoolToString(oType.IsMeeting), "IsMeeting", EWSSchema.Types, True)
        EWSTypeWriter.WriteType(xmlWriter, EWSUtility.BoolToString(oType.IsRecurring), "IsRecurring", EWSSchema.Types, True)
        EWSTypeWriter.WriteType(xmlWriter, EWSUtility.BoolToString(oType.IsException), "IsException", EWSSchema.Types, True)
        EWSTypeWriter.WriteType(xmlWriter, EWSUtility.BoolToString(oType.IsReminderSet), "IsReminderSet", EWSSchema.Types, True)
        EWSTypeWriter.WriteType(xmlWriter, EWSUtility.BoolToString(oType.IsPrivate), "IsPrivate", EWSSchema.Types, True)

        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Start and end times go through EWSTypeWriter without an explicit namespace, while BusyType
    ''' is written as the enum member name, for example "Busy".
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal oType As CalendarEvent)
        xmlWriter.WriteStartElement("CalendarEvent", EWSSchema.Types)

        EWSTypeWriter.WriteType(xmlWriter, oType.StartTime, "StartTime", , True)
        EWSTypeWriter.WriteType(xmlWriter, oType.EndTime, "EndTime", , True)

        xmlWriter.WriteElementString("BusyType", EWSSchema.Types, [Enum].GetName(GetType(LegacyFreeBusyType), oType.BusyType))

        WriteType(xmlWriter, oType.CalendarEventDetails)

        xmlWriter.WriteEndElement()
    End Sub
    ''' <summary>
    ''' A Nothing or empty array writes nothing at all, so no empty CalendarEventArray element
    ''' appears in the response.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal oType() As CalendarEvent)

        If oType Is Nothing Then Exit Sub
        If oType.Count = 0 Then Exit Sub

        xmlWriter.WriteStartElement("CalendarEventArray", EWSSchema.Types)

        For Each Item As CalendarEvent In oType
            WriteType(xmlWriter, Item)
        Next

        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' The element name is passed in so the same layout serves both StandardTime and DaylightTime;
    ''' a Nothing value writes nothing.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal oType As SerializableTimeZoneTime, ByVal sElement As String)
        If oType Is Nothing Then Exit Sub

        xmlWriter.WriteStartElement(sElement, EWSSchema.Types)

        xmlWriter.WriteElementString("Bias", EWSSchema.Types, oType.Bias)
        xmlWriter.WriteElementString("Time", EWSSchema.Types, oType.Time)
        xmlWriter.WriteElementString("DayOrder", EWSSchema.Types, oType.DayOrder)
        xmlWriter.WriteElementString("Month", EWSSchema.Types, oType.Month)
        xmlWriter.WriteElementString("DayOfWeek", EWSSchema.Types, oType.DayOfWeek)

        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' The numeric fields are written by WriteElementString, so the values reach the XML as their
    ''' string forms.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal oType As SerializableTimeZone)
        xmlWriter.WriteStartElement("TimeZone", EWSSchema.Types)

        xmlWriter.WriteElementString("Bias", EWSSchema.Types, oType.Bias)
        ' Either transition may be Nothing, in which case only the Bias element and the other
        ' transition are written.
        WriteType(xmlWriter, oType.StandardTime, "StandardTime")
        WriteType(xmlWriter, oType.DaylightTime, "DaylightTime")
        xmlWriter.WriteEndElement()
    End Sub

    Public Shared Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal oType As WorkingPeriod)
        xmlWriter.WriteStartElement("WorkingPeriod", EWSSchema.Types)

        xmlWriter.WriteElementString("DayOfWeek", EWSSchema.Types, oType.DayOfWeek)
        xmlWriter.WriteElementString("StartTimeInMinutes", EWSSchema.Types, oType.StartTimeInMinutes)
        xmlWriter.WriteElementString("EndTimeInMinutes", EWSSchema.Types, oType.EndTimeInMinutes)

        xmlWriter.WriteEndElement()
    End Sub
    ''' <summary>
    ''' Wraps every WorkingPeriod in one WorkingPeriodArray element, in array order.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal oType() As WorkingPeriod)
        xmlWriter.WriteStartElement("WorkingPeriodArray", EWSSchema.Types)

        For Each item As WorkingPeriod In oType
            WriteType(xmlWriter, item)
        Next

        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' A view without WorkingHours produces no element; otherwise the time zone is written before
    ''' the working periods.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal oType As WorkingHours)
        If oType Is Nothing Then Exit Sub
        xmlWriter.WriteStartElement("WorkingHours", EWSSchema.Types)
        WriteType(xmlWriter, oType.TimeZone)
        WriteType(xmlWriter, oType.WorkingPeriodArray)
        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' The view element sits in the messages namespace while its children are written in the types
    ''' namespace.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal oType As FreeBusyView)
        xmlWriter.WriteStartElement("FreeBusyView", EWSSchema.Messages)

        xmlWriter.WriteElementString("FreeBusyViewType", EWSSchema.Types, [Enum].GetName(GetType(FreeBusyViewType), oType.FreeBusyViewType))
        WriteType(xmlWriter, oType.CalendarEventArray)
        WriteType(xmlWriter, oType.WorkingHours)

        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' The wrapper element name defaults to "ResponseMessage"; the element's content is delegated
    ''' to EWSTypeWriter.WriteResponseMessageContent.
    ''' </summary>
    Public Shared Function WriteResponseMessage(ByVal xmlWriter As XmlWriter, ByVal oType As ResponseMessageType, Optional ByVal ResponseMessageElement As String = "ResponseMessage", Optional ByVal Ordinal As Integer = -1) As Boolean
        Dim bReturn As Boolean = True

        xmlWriter.WriteStartElement(ResponseMessageElement, EWSSchema.Messages)

        EWSTypeWriter.WriteResponseMessageContent(xmlWriter, oType)

        xmlWriter.WriteEndElement()
        Return bReturn
    End Function
    ''' <summary>
    ''' The response message is written before the view; either part is skipped when it is Nothing,
    ''' leaving an empty FreeBusyResponse if both are missing.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal oType As FreeBusyResponseType, Optional ByVal Ordinal As Integer = -1)

        xmlWriter.WriteStartElement("FreeBusyResponse", EWSSchema.Messages)
        If Not (oType.ResponseMessage Is Nothing) Then
            WriteResponseMessage(xmlWriter, oType.ResponseMessage, , Ordinal)
        End If
        If Not (oType.FreeBusyView Is Nothing) Then
            WriteType(xmlWriter, oType.FreeBusyView)
        End If
        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Wraps every FreeBusyResponse in FreeBusyResponseArray inside GetUserAvailabilityResponse.
    ''' Response must already be filled by Execute.
    ''' </summary>
    Sub WriteResult(ByVal xmlWriter As XmlWriter)

        ' Start of result value.
        xmlWriter.WriteStartElement("GetUserAvailabilityResponse", EWSSchema.Messages)

        xmlWriter.WriteStartElement("FreeBusyResponseArray", EWSSchema.Messages)
        ' The zero-based position of each response is handed on as its Ordinal.
        Dim iResponseCount As Integer = 0
        For Each oResponse As FreeBusyResponseType In Response.FreeBusyResponseArray
            WriteType(xmlWriter, oResponse, iResponseCount)
            iResponseCount += 1
        Next
        DoAssert("Warning: NotImplemented")
        xmlWriter.WriteEndElement()

        ' End result value.
        xmlWriter.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Writes the envelope start, header and body start, then the result, then the body end, in
    ''' that fixed order; the return value is always True.
    ''' </summary>
    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        SOAPRequestProcessor.WriteEnvelopeStart(xmlWriter)
        SOAPRequestProcessor.WriteHeader(xmlWriter)
        SOAPRequestProcessor.WriteBodyStart(xmlWriter)
        WriteResult(xmlWriter)
        SOAPRequestProcessor.WriteBodyEnd(xmlWriter)

        Dim bReturn As Boolean = True
        Return bReturn
    End Function

End Class
