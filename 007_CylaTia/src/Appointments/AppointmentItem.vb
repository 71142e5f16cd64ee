' Converts calendar events between vCalendar/iCalendar text and the mail store's appointment
' items, and wraps a native library that reads and writes an appointment's data in fixed-size
' chunks. Text is loaded into a VCalendar object whose master VEVENT supplies dates, time zones,
' reminders, recurrence rules and attendees. Helpers turn these values into store properties,
' XML-like property fragments or human-readable summaries, and turn stored recurrence properties
' back into RRULE text. Edits to one occurrence either add to the master's EXDATE list or add or
' update a RECURRENCE-ID exception VEVENT, then rewrite the caller's string through a ByRef
' argument. Instance methods act on the Mailbox, Postoffice, MessageID, Host and ItemData fields,
' which callers must set first; the shared methods keep no state between calls.
Imports CylaTia.Administration
Imports PriraTo
Imports PriraTo.DAVLIB
Imports System.Runtime.InteropServices
Imports PriraTo.modStrings
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Appointments

    ''' <summary>
    ''' Holds the identity of one stored appointment (mailbox, postoffice and message id) plus a
    ''' buffer for chunked transfer. Only the native wrappers and the create, update, remove and
    ''' attendee-status methods use an instance; every other member is shared and works only on its
    ''' arguments.
    ''' </summary>
    Public Class AppointmentItem
        ''' <summary>
        ''' Folding width for PerformLineFolding and the default for PerformLineFoldingQP. A content
        ''' line gets a CRLF and a leading space once this many characters have been written on it.
        ''' </summary>
        Const MAX_LINE_CHARS = 75
        ''' <summary>
        ''' Width of the window that PerformLineFoldingQP searches backwards from a planned break
        ''' for an '='. This lets the break move in front of an escape such as =XX instead of
        ''' splitting it across two lines.
        ''' </summary>
        Const NUM_CHARS_TO_INSPECT As Long = 4

        ''' <summary>
        ''' Mailbox, Postoffice and MessageID identify the item for every native call. Each wrapper
        ''' copies them into a new interop structure, so they must be assigned before any chunk,
        ''' size, offset or delete call.
        ''' </summary>
        Public Mailbox As String
        Public Postoffice As String
        Public MessageID As String
        ''' <summary>
        ''' Text of the current chunk. The read wrappers overwrite it with what the library
        ''' returned, and the write wrappers send it, so it must be filled before
        ''' AppointmentItemWriteFirstChunk or AppointmentItemWriteNextChunk.
        ''' </summary>
        Public ItemData As String
        ''' <summary>
        ''' Host name that SetHost forwards to the native library; no other member in this class
        ''' reads it.
        ''' </summary>
        Public Host As String
        ''' <summary>
        ''' Size value reported by the library, refreshed after every wrapper call except
        ''' AppointmentItemDelete. It comes from the structure, not from the length of ItemData.
        ''' </summary>
        Public ItemDataSize As Integer
        ''' <summary>
        ''' Backing store for RelativeFolderPath. The property stores and returns the value exactly
        ''' as given and applies no encoding of its own.
        ''' </summary>
        Private RelativeFolderPathEncoded As String

        ''' <summary>
        ''' Response kinds for meeting replies. GetResponseVCal turns the values 0, 1 and 2 into the
        ''' PARTSTAT words ACCEPTED, TENTATIVE and DECLINED.
        ''' </summary>
        Public Const VCAL_TYPE_ACCEPT As Long = 0
        Public Const VCAL_TYPE_TENTATIVE As Long = 1
        Public Const VCAL_TYPE_DECLINE As Long = 2
        Public Const VCAL_TYPE_CANCEL As Long = 3

        ''' <summary>
        ''' Finds the local mailbox of an event's organiser. The master's ORGANIZER value is reduced
        ''' to an address, checked with Common.ValidEmail and resolved through AddressMap,
        ''' optionally limited to sPostoffice. The result is an empty string when there is no
        ''' organiser, the address does not validate, or any step throws.
        ''' </summary>
        Public Shared Function GetOrganiserMailbox(ByVal sVcal As String, Optional ByVal sPostoffice As String = "") As String

            Dim sMailbox As String = ""

            Try

                Dim sOrganiser As String
                Dim sAddress As String
                Dim oVCalendar As New PriraTo.DAVLIB.VCalendar
                ' Master is read straight after this call, so both Load and ParseSections must run
                ' before any property is fetched from it.
                oVCalendar.Load(sVcal)
                oVCalendar.ParseSections(True, False, "VEVENT")

                sOrganiser = oVCalendar.Master.GetStringValue("ORGANIZER")
                ' GetVCalMailtoValue returns the text after the first MAILTO:, matched without
                ' regard to case, or an empty string when the value has no MAILTO: at all.
                sAddress = GetVCalMailtoValue(sOrganiser)

                If String.IsNullOrEmpty(sAddress) Then
                    ' The organiser may be given as a bare address
                    If Common.ValidEmail(sOrganiser) Then
                        sAddress = sOrganiser
                    End If
                ElseIf Not Common.ValidEmail(sAddress) Then
                    sAddress = ""
                End If

                If Not String.IsNullOrEmpty(sAddress) Then
                    ' The lookup runs only for a non-empty, validated address; in every other case
                    ' sMailbox keeps its empty starting value.
                    sMailbox = AddressMap.ResolveMailboxFromEmailAddress(sAddress, sPostoffice)
                End If

            Catch ex As System.Exception
                ' Parse and lookup errors are swallowed and reported as an empty mailbox, so
                ' callers cannot tell a failure from an event that has no organiser.
                sMailbox = ""
            End Try

            Return sMailbox

        End Function

        ''' <summary>
        ''' Pass-through property over RelativeFolderPathEncoded; neither accessor transforms or
        ''' checks the value.
        ''' </summary>
        Public Property RelativeFolderPath As String
            Get
                Return RelativeFolderPathEncoded
            End Get
            Set(value As String)
                RelativeFolderPathEncoded = value
            End Set
        End Property

#Region "Store Member Functions"

        ''' <summary>
        ''' Native entry point that receives the host name. A VB Declare marshals String arguments
        ''' as ANSI by default, and SetHost returns the library's integer result without
        ''' interpreting it.
        ''' </summary>
        Private Declare Function SetCurrentHost Lib "MEAICP.DLL" (ByVal CurrentHost As String) As Integer

        Public Function SetHost() As Integer
            Return SetCurrentHost(Host)
        End Function

        ''' <summary>
        ''' Every native entry point takes the structure ByRef so the library can write ItemData and
        ''' ItemDataSize back into it. The wrappers then copy those fields out into the class
        ''' fields.
        ''' </summary>
        Private Declare Function AppointmentItemGetNextChunk Lib "MEAICP.DLL" _
                Alias "AppointmentItemGetNextChunk" _
                (ByRef lpAppointmentItem As IAPPOINTMENTITEMTYPE) As Integer

        ''' <summary>
        ''' Fetches the next block of the item after AppointmentItemGetFirstChunk. No offset is
        ''' passed in, so the read position has to be kept on the native side between calls.
        ''' ItemData and ItemDataSize are overwritten with the new block, and the library's code is
        ''' returned unchanged.
        ''' </summary>
        Public Function AppointmentItemGetNextChunk() As Integer

            Dim iRet As Integer
            Dim pvi As IAPPOINTMENTITEMTYPE

            ' A new structure is built for each call. Its fixed-size fields hold 256, 256, 64 and
            ' 8192 characters, so a longer mailbox, postoffice, id or data string cannot be passed
            ' in full.
            pvi = New IAPPOINTMENTITEMTYPE
            pvi.Mailbox = CString(Mailbox)
            pvi.Postoffice = CString(Postoffice)
            pvi.MessageID = CString(MessageID)

            ' This resolves to the Declare overload because an argument is supplied, not to the
            ' parameterless wrapper of the same name, so there is no recursion.
            iRet = AppointmentItemGetNextChunk(pvi)

            ' NonCString turns the fixed-size buffer back into an ordinary string. ItemDataSize is
            ' taken from the library's own field rather than from the string length.
            ItemDataSize = pvi.ItemDataSize
            ItemData = NonCString(pvi.ItemData)
            Return iRet

        End Function

        Private Declare Function AppointmentItemGetFirstChunk Lib "MEAICP.DLL" _
                Alias "AppointmentItemGetFirstChunk" _
                (ByRef lpAppointmentItem As IAPPOINTMENTITEMTYPE) As Integer

        ''' <summary>
        ''' Starts a read of the item named by Mailbox, Postoffice and MessageID and puts the first
        ''' block in ItemData. Later blocks come from AppointmentItemGetNextChunk.
        ''' </summary>
        Public Function AppointmentItemGetFirstChunk() As Integer

            Dim iRet As Integer
            Dim pvi As IAPPOINTMENTITEMTYPE

            pvi = New IAPPOINTMENTITEMTYPE
            pvi.Mailbox = CString(Mailbox)
            pvi.Postoffice = CString(Postoffice)
            pvi.MessageID = CString(MessageID)

            ' As in the other wrappers, this call binds to the ByRef Declare overload because it
            ' passes an argument.
            iRet = AppointmentItemGetFirstChunk(pvi)

            ItemDataSize = pvi.ItemDataSize
            ItemData = NonCString(pvi.ItemData)
            Return iRet

        End Function

        Private Declare Function AppointmentItemGetSize Lib "MEAICP.DLL" _
            Alias "AppointmentItemGetSize" _
            (ByRef lpAppointmentItem As IAPPOINTMENTITEMTYPE) As Integer

        ''' <summary>
        ''' Asks the library for the item's size without transferring data. Only ItemDataSize is
        ''' refreshed; ItemData keeps whatever the last read or write left in it.
        ''' </summary>
        Public Function AppointmentItemGetSize() As Integer

            Dim iRet As Integer
            Dim pvi As IAPPOINTMENTITEMTYPE

            pvi = New IAPPOINTMENTITEMTYPE
            pvi.Mailbox = CString(Mailbox)
            pvi.Postoffice = CString(Postoffice)
            pvi.MessageID = CString(MessageID)

            iRet = AppointmentItemGetSize(pvi)

            ItemDataSize = pvi.ItemDataSize
            Return iRet

        End Function

        Private Declare Function AppointmentItemGetCurrentOffset Lib "MEAICP.DLL" _
            Alias "AppointmentItemGetCurrentOffset" _
            (ByRef lpAppointmentItem As IAPPOINTMENTITEMTYPE) As Integer

        ''' <summary>
        ''' Returns the library's integer result directly. As in the other wrappers, ItemDataSize is
        ''' refreshed from the structure as a side effect.
        ''' </summary>
        Public Function AppointmentItemGetCurrentOffset() As Integer

            Dim iRet As Integer
            Dim pvi As IAPPOINTMENTITEMTYPE

            pvi = New IAPPOINTMENTITEMTYPE
            pvi.Mailbox = CString(Mailbox)
            pvi.Postoffice = CString(Postoffice)
            pvi.MessageID = CString(MessageID)

            iRet = AppointmentItemGetCurrentOffset(pvi)

            ItemDataSize = pvi.ItemDataSize

            Return iRet

        End Function

        Private Declare Function AppointmentItemWriteFirstChunk Lib "MEAICP.DLL" _
            Alias "AppointmentItemWriteFirstChunk" _
            (ByRef lpAppointmentItem As IAPPOINTMENTITEMTYPE) As Integer

        ''' <summary>
        ''' Sends the current ItemData as the first block of the item. Unlike the read wrappers, it
        ''' copies ItemData into the structure, and only ItemDataSize is read back afterwards. Text
        ''' longer than the 8192-character buffer has to be split by the caller, with the rest sent
        ''' through AppointmentItemWriteNextChunk.
        ''' </summary>
        Public Function AppointmentItemWriteFirstChunk() As Integer

            Dim iRet As Integer
            Dim pvi As IAPPOINTMENTITEMTYPE

            pvi = New IAPPOINTMENTITEMTYPE
            pvi.Mailbox = CString(Mailbox)
            pvi.Postoffice = CString(Postoffice)
            pvi.MessageID = CString(MessageID)
            ' The data field is filled only by the two write wrappers; the read, size, offset and
            ' delete wrappers leave it empty on the way in.
            pvi.ItemData = CString(ItemData)

            iRet = AppointmentItemWriteFirstChunk(pvi)

            ItemDataSize = pvi.ItemDataSize

            Return iRet

        End Function

        Private Declare Function AppointmentItemWriteNextChunk Lib "MEAICP.DLL" _
            Alias "AppointmentItemWriteNextChunk" _
            (ByRef lpAppointmentItem As IAPPOINTMENTITEMTYPE) As Integer

        ''' <summary>
        ''' Sends ItemData as a later block after AppointmentItemWriteFirstChunk. The same
        ''' 8192-character buffer limit applies to each call.
        ''' </summary>
        Public Function AppointmentItemWriteNextChunk() As Integer

            Dim iRet As Integer
            Dim pvi As IAPPOINTMENTITEMTYPE

            pvi = New IAPPOINTMENTITEMTYPE
            pvi.Mailbox = CString(Mailbox)
            pvi.Postoffice = CString(Postoffice)
            pvi.MessageID = CString(MessageID)
            pvi.ItemData = CString(ItemData)

            iRet = AppointmentItemWriteNextChunk(pvi)

            ItemDataSize = pvi.ItemDataSize

            Return iRet

        End Function

        Private Declare Function AppointmentItemDelete Lib "MEAICP.DLL" _
            Alias "AppointmentItemDelete" _
            (ByRef lpAppointmentItem As IAPPOINTMENTITEMTYPE) As Integer

        ''' <summary>
        ''' Asks the library to delete the item named by the three identity fields. Nothing is
        ''' copied back from the structure; only the return code is passed on.
        ''' </summary>
        Public Function AppointmentItemDelete() As Integer

            Dim iRet As Integer
            Dim pvi As IAPPOINTMENTITEMTYPE
            pvi = New IAPPOINTMENTITEMTYPE
            pvi.Mailbox = CString(Mailbox)
            pvi.Postoffice = CString(Postoffice)
            pvi.MessageID = CString(MessageID)

            iRet = AppointmentItemDelete(pvi)

            Return iRet

        End Function

#End Region

#Region "Static Utility Functions"

        ''' <summary>
        ''' Returns the TZID parameter of the master's DTSTART. No calendar is passed to ParseDate,
        ''' so no fallback offset is taken from VTIMEZONE data. An event without DTSTART, or whose
        ''' DTSTART has no TZID, yields whatever TimeZoneId a new DateElements holds.
        ''' </summary>
        Public Shared Function GetVCalendarTimeZoneId(oVCalendar As PriraTo.DAVLIB.VCalendar) As String

            ' Typically the date elements will reside in the VEVENT data section
            ' which will be the intended parent unless the section defines a separate 
            ' time zone to the master.
            Dim DateElements As New PriraTo.DAVLIB.DateElements
            ParseDate(DateElements,
                        oVCalendar.Master,
                        "DTSTART",
                        Nothing)
            Dim sTimeZone As String = DateElements.TimeZoneId

            Return sTimeZone

        End Function

        ''' <summary>
        ''' Fills dp from one property value: the date text goes to dp.Parse, TZID goes to
        ''' TimeZoneId, and the VALUE parameter decides IsAllDay. It returns True once a non-empty
        ''' value has been parsed, whether or not a time zone was resolved. It returns False for a
        ''' missing or empty value and after any exception; in that case dp may already be partly
        ''' filled.
        ''' </summary>
        Public Shared Function ParseDate(ByRef dp As PriraTo.DAVLIB.DateElements,
                                    vdv As PriraTo.DAVLIB.VDataValue,
                                    Optional ByVal vCalendar As PriraTo.DAVLIB.VCalendar = Nothing,
                                    Optional ByVal bProcessTZ As Boolean = True) As Boolean

            Try
                If vdv IsNot Nothing AndAlso Not String.IsNullOrEmpty(vdv.Value) Then

                    ' The date is parsed before the parameters are read, so the bias lookup
                    ' further down sees the parsed dp.value.
                    dp.Parse(vdv.Value)
                    ' A value without parameters leaves IsAllDay, TimeZoneId and TimeZoneBias as
                    ' dp already had them.
                    If Not String.IsNullOrEmpty(vdv.Attributes) Then

                        Dim attributes = PriraTo.DAVLIB.VDataUtility.ParseAttributes(vdv.Attributes)

                        If attributes IsNot Nothing Then

                            ' The TZID parameter, as in DTSTART;TZID=<zone>:<value>, is written
                            ' straight into dp.TimeZoneId by reference.
                            attributes.TryGetValue("TZID", dp.TimeZoneId)

                            Dim sType = String.Empty
                            ' Only VALUE=DATE marks the value as all-day. Any other VALUE, or no
                            ' VALUE parameter at all, sets IsAllDay to False.
                            If attributes.TryGetValue("VALUE", sType) Then
                                dp.IsAllDay = sType = "DATE"
                            Else
                                dp.IsAllDay = False
                            End If

                        End If

                        ' The bias is resolved in two stages. First modTime looks the zone up by
                        ' id, and that call itself writes dp.TimeZoneBias. Only if it fails and a
                        ' calendar was supplied is the offset taken from the calendar and negated,
                        ' so an offset of +60 minutes is stored as a bias of -60. AndAlso keeps
                        ' the lookup from running at all when bProcessTZ is False or there is no
                        ' TZID.
                        If bProcessTZ AndAlso
                           Not String.IsNullOrEmpty(dp.TimeZoneId) AndAlso
                           Not modTime.TimeZoneBias.GetTimeZoneBiasById(dp.value,
                                                                        dp.TimeZoneId,
                                                                        dp.TimeZoneBias) AndAlso
                           vCalendar IsNot Nothing Then

                            ' Failed to locate a time zone offset using the time zone Id so
                            ' calculate it from the calendar's own time zone info.
                            dp.TimeZoneBias = PriraTo.DAVLIB.VCalendar.GetTimeZoneOffsetForDate(vCalendar,
                                                                                             dp.value,
                                                                                             dp.TimeZoneId) * -1
                        End If

                    End If

                    ' Reached for every non-empty value, including those with no time zone or an
                    ' unresolved one.
                    Return True

                End If

            Catch ex As System.Exception
            End Try

            ' Covers a missing value, an empty value and any exception raised while parsing.
            Return False

        End Function

        ''' <summary>
        ''' Looks up the named property in a section and passes it to the value overload. A Nothing
        ''' dp is replaced with a new DateElements, and because dp is ByRef the caller receives it,
        ''' so callers may pass Nothing. The result is False when the section or the property is
        ''' missing.
        ''' </summary>
        Public Shared Function ParseDate(ByRef dp As PriraTo.DAVLIB.DateElements,
                                    ByRef section As PriraTo.DAVLIB.VDataSection,
                                    ByVal sLabel As String,
                                    Optional ByVal vCalendar As PriraTo.DAVLIB.VCalendar = Nothing,
                                    Optional ByVal bProcessTZ As Boolean = True) As Boolean

            If dp Is Nothing Then
                dp = New PriraTo.DAVLIB.DateElements
            End If

            If section IsNot Nothing Then

                ' GetValue may return Nothing for an absent label; that case is answered False
                ' here without calling the value overload.
                Dim vdv = section.GetValue(sLabel)
                If vdv IsNot Nothing Then

                    Return ParseDate(dp, vdv, vCalendar, bProcessTZ)

                End If

            End If

            Return False

        End Function

        ''' <summary>
        ''' Removes the first VALARM child of the given event; any further VALARM sections stay in
        ''' place. Errors are swallowed.
        ''' </summary>
        Public Shared Function ClearEventAlarm(ByVal vEvent As PriraTo.DAVLIB.VDataSection) As Boolean

            Try

                Dim bRet = True

                ' GetSectionsMatching returns key/value entries: the entry itself is what
                ' RemoveSection takes, and .Value is the section object.
                Dim alarms = vEvent.GetSectionsMatching("VALARM")
                Dim alarm As PriraTo.DAVLIB.VDataSection = Nothing
                If alarms.Count > 0 Then
                    alarm = alarms(0).Value
                    vEvent.RemoveSection(alarms(0))
                End If

                Exit Try

            Catch ex As System.Exception
            End Try

            Return False

        End Function

        ''' <summary>
        ''' Sets TRIGGER on the event's first VALARM, creating one first with ACTION and DESCRIPTION
        ''' when none exists. sTrigger is written as given, for example -PT15M, and Attributes
        ''' become its parameters.
        ''' </summary>
        Public Shared Function SetEventAlarm(ByVal vEvent As PriraTo.DAVLIB.VDataSection,
                                      sTrigger As String,
                                      Optional ByVal Attributes As String = "") As Boolean

            Dim alarms = vEvent.GetSectionsMatching("VALARM")
            Dim alarm As PriraTo.DAVLIB.VDataSection = Nothing
            ' Only the first existing alarm is updated; any later VALARM sections keep their own
            ' triggers.
            If alarms.Count > 0 Then
                alarm = alarms(0).Value
            Else
                ' The event does not yet have a reminder/alarm
                alarm = vEvent.AddSection("VALARM")

                ' Ensure all the other PropVals are set otherwise Outlook will display XML or some other non friendly error.
                alarm.SetValue("ACTION", "DISPLAY")
                alarm.SetValue("DESCRIPTION", "Reminder")
            End If

            alarm.SetValue("TRIGGER", sTrigger, Attributes)

        End Function

        ''' <summary>
        ''' Deletes one occurrence of a recurring event held as text. It removes a RECURRENCE-ID
        ''' exception for that occurrence if there is one, then adds the occurrence's original start
        ''' to the master's EXDATE list unless that exact text is already listed. sVCalendar is
        ''' rewritten in place and -1 is returned. Empty input, or any exception, returns 0 and
        ''' leaves sVCalendar as passed. ApptProps.OriginalStartDate may be shifted in place, and
        ''' because ApptProps is a class the caller sees the shifted value.
        ''' </summary>
        Public Shared Function DeleteOccurrence(ByRef sVCalendar As String,
                                         ApptProps As AppointmentItemInstanceProps,
                                         ByRef sPostoffice As String,
                                         ByRef sMailbox As String,
                                         Optional ByVal SystemOffset As Integer = 0) As Integer

            Try

                Dim vCalendar As PriraTo.DAVLIB.VCalendar = Nothing
                If Not String.IsNullOrEmpty(sVCalendar) Then

                    ' Load the calendar into the PriraTo.DAVLIB.VCalendar structure.
                    vCalendar = New PriraTo.DAVLIB.VCalendar
                    vCalendar.Load(sVCalendar)
                    vCalendar.ParseSections(True, False, "VEVENT")

                    ' The original start date of the occurrence acts as the matching
                    ' criteria between the occurrence and the parent event.
                    Dim bIsDateOnly = False
                    ' The master's DTSTART supplies the event's zone and decides whether exception
                    ' dates are written as dates or as date-times.
                    Dim vStartDate = vCalendar.Master.GetValue("DTSTART")
                    Dim startDateElements As New PriraTo.DAVLIB.DateElements
                    If vStartDate IsNot Nothing AndAlso
                       ParseDate(startDateElements,
                                           vStartDate,
                                           vCalendar,
                                           True) Then

                        ' The event counts as date-only when DTSTART's parameter text contains
                        ' DATE anywhere, as in VALUE=DATE.
                        bIsDateOnly = vStartDate.Attributes IsNot Nothing AndAlso vStartDate.Attributes.Contains("DATE")
                    End If

                    Dim sTimeZoneId = startDateElements.TimeZoneId
                    Dim currentTimeZone = modTimeZone.GetTimeZonebyID(sTimeZoneId)

                    ' The mailbox owner's zone is the reference in which the incoming
                    ' OriginalStartDate is read.
                    Dim sUserTimeZoneId = ""
                    Using oMailbox As New CylaTia.Mailbox
                        oMailbox.Postoffice = sPostoffice
                        oMailbox.MailboxName = sMailbox
                        sUserTimeZoneId = oMailbox.GetTimeZone
                    End Using
                    Dim sUserTimeZone As InteropTimeZoneInfo = Nothing
                    sUserTimeZone = modTimeZone.GetTimeZonebyID(sUserTimeZoneId)
                    ' If the owner's zone id is unknown, the machine's current zone is used
                    ' instead, and its display name replaces the id. The zone comparison further
                    ' down then compares that display name with DTSTART's TZID.
                    If sUserTimeZone Is Nothing Then
                        sUserTimeZone = modTimeZone.GetCurrentTimeZone
                        sUserTimeZoneId = sUserTimeZone.DisplayName
                    End If

                    ' Remove an existing exception matching the original start date.
                    Dim tzSection As PriraTo.DAVLIB.VDataSection = Nothing
                    ' Every VEVENT is checked, the master included. The first one whose
                    ' RECURRENCE-ID equals the occurrence's original start is removed.
                    For Each Item In vCalendar.GetSections()

                        If Item.Value.Name = "VEVENT" Then

                            Dim vEvent = Item.Value
                            Dim vOrigDate = modTime.GetDateValue(vEvent, "RECURRENCE-ID", ApptProps.OriginalStartDate.Kind = DateTimeKind.Utc, SystemOffset, Nothing)
                            If vOrigDate = ApptProps.OriginalStartDate Then
                                DeleteOccurrence = CInt(vCalendar.RemoveSection(Item))
                                ' The loop is left as soon as a section has been removed, so the
                                ' collection is never enumerated after it has changed.
                                Exit For
                            End If

                        End If

                    Next

                    Dim sExDateAttributes As String = String.Empty
                    ' The master's current EXDATE supplies the existing list and its parameter
                    ' text. Both decide below whether the new date can simply be appended.
                    Dim exdate = vCalendar.Master.GetValue("EXDATE")
                    Dim sExDateValue As String = ""
                    Dim sExdateType As String = ""
                    Dim sEXDateStr As String = String.Empty

                    ' Remove the user time zone offset
                    If sTimeZoneId IsNot Nothing And Not bIsDateOnly AndAlso
                        Not sUserTimeZoneId = sTimeZoneId Then

                        ' For timed events whose TZID differs from the owner's zone,
                        ' OriginalStartDate is moved first from the owner's zone to UTC and then
                        ' into the DTSTART zone. Example: an owner zone at +60 and a calendar
                        ' offset of -300 turn 10:00 into 09:00 UTC and then 04:00 event time.
                        Dim iUTCOffsetMinutes = -1 * sUserTimeZone.GetUtcOffset(ApptProps.OriginalStartDate, DateTimeKind.Utc).TotalMinutes
                        ApptProps.OriginalStartDate = ApptProps.OriginalStartDate.AddMinutes(iUTCOffsetMinutes)

                        ' Resolve the DTSTART tz offset to use for calculating the exception date.
                        iUTCOffsetMinutes = PriraTo.DAVLIB.VCalendar.GetTimeZoneOffsetForDate(vCalendar,
                                                                               ApptProps.OriginalStartDate,
                                                                               startDateElements.TimeZoneId)
                        ApptProps.OriginalStartDate = ApptProps.OriginalStartDate.AddMinutes(iUTCOffsetMinutes)

                    End If

                    ' Date-only events get a yyyyMMdd text with VALUE=DATE. Timed events get a
                    ' local yyyyMMddTHHmmss text that borrows DTSTART's parameters, so the
                    ' exception is expressed in the same zone as the series; 09:30 on a day is
                    ' written as that day followed by T093000.
                    If bIsDateOnly Then
                        sEXDateStr = ApptProps.OriginalStartDate.ToString("yyyyMMdd")
                        sExDateAttributes = "VALUE=DATE"
                    Else
                        sEXDateStr = ApptProps.OriginalStartDate.ToString("yyyyMMddTHHmmss")
                        sExDateAttributes = vStartDate.Attributes
                    End If

                    If exdate IsNot Nothing Then

                        sExDateValue = exdate.Value
                        sExdateType = exdate.Attributes

                    End If

                    ' Nothing is added when the list already contains the date text, judged by a
                    ' plain substring test on the raw value. Otherwise there are four cases: same
                    ' parameters as the new date, append to the comma list; no existing list,
                    ' start one; a TZID list, append if the new date is not UTC; anything else,
                    ' convert the date to UTC before appending.
                    If String.IsNullOrEmpty(sExDateValue) OrElse
                       Not sExDateValue.Contains(sEXDateStr) Then

                        ' If the existing EXDATE matches the time zone (or is UTC)
                        ' then extend the comma delimited list, otherwise convert
                        ' the exception date to UTC.
                        If sExdateType = sExDateAttributes And
                           Not sEXDateStr.EndsWith("Z") Then

                            ' Extending Non UTC EXDATE or creating a new one.
                            If Not String.IsNullOrEmpty(sExDateValue) Then

                                ' A comma separates the new entry from the existing ones, so a
                                ' list 'A' becomes 'A,B'.
                                sExDateValue += ","

                            End If
                            sExDateValue += sEXDateStr

                        ElseIf String.IsNullOrEmpty(sExDateValue) Then

                            ' Creating new EXDATE
                            sExDateValue += sEXDateStr

                        ElseIf sExdateType.Contains("TZID") Then

                            ' Extending a date exception in tz group
                            If sEXDateStr.EndsWith("Z") Then

                                ' Shouldn't even be possible according to RFC
                            Else

                                ' A comma is again inserted only when the list already has
                                ' entries.
                                If Not String.IsNullOrEmpty(sExDateValue) Then

                                    sExDateValue += ","

                                End If
                                sExDateValue += sEXDateStr

                            End If

                        Else

                            ' Extending UTC EXDATE with a non UTC occurrence
                            Dim exdates = sExDateValue.Split(","c)
                            ' This branch is reached when the existing EXDATE has neither the same
                            ' parameters nor a TZID, so its entries may be in UTC.
                            Dim bUTCDateMatch = False
                            For Each edt In exdates

                                ' The conversion runs for the first UTC entry found and then the
                                ' loop ends, so at most one date is appended.
                                If edt.EndsWith("Z") Then

                                    ' The DTSTART zone's offset at the original start moves the
                                    ' local date into UTC before it is appended.
                                    Dim tzo = PriraTo.DAVLIB.VCalendar.GetTimeZoneOffsetForDate(vCalendar, ApptProps.OriginalStartDate, startDateElements.TimeZoneId)
                                    Dim originalUtcStart = modTime.ApplyTimeZoneOffsetToDate(ApptProps.OriginalStartDate,
                                                                                         "",
                                                                                         tzo)
                                    If Not String.IsNullOrEmpty(sExDateValue) Then

                                        sExDateValue += ","

                                    End If

                                    ' The appended entry ends in Z, and the parameters are cleared
                                    ' so the rewritten EXDATE carries no TZID that would
                                    ' contradict the UTC entries.
                                    sExDateValue += originalUtcStart.ToString("yyyyMMddTHHmmssZ")
                                    sExDateAttributes = ""

                                    Exit For

                                End If

                            Next

                        End If

                        ' The merged list and the parameter text chosen above replace the master's
                        ' EXDATE in a single call.
                        vCalendar.Master.SetValue("EXDATE", sExDateValue, sExDateAttributes, True)

                    End If

                    ' The caller's string is replaced only here, after every edit has succeeded.
                    ' An exception before this point leaves sVCalendar exactly as it was passed
                    ' in.
                    sVCalendar = vCalendar.Serialise()

                    Return -1

                Else

                    ' Empty input is not treated as an error and simply returns 0.
                    Return 0

                End If

            Catch ex As System.Exception
            End Try

            Return 0

        End Function

        ''' <summary>
        ''' Returns the zone's offset at inDate, read as UTC, with its sign reversed, which is the
        ''' number of minutes to add to a local time to get UTC. A zone at +120 gives -120, and a
        ''' Nothing zone gives 0.
        ''' </summary>
        <System.CLSCompliant(False)>
        Public Function GetTimeUTCOffset(UserTimeZone As InteropTimeZoneInfo,
                                      ByVal inDate As DateTime) As Integer

            If UserTimeZone IsNot Nothing Then

                Return -1 * UserTimeZone.GetUtcOffset(inDate, DateTimeKind.Utc).TotalMinutes

            End If

            Return 0

        End Function

        ''' <summary>
        ''' Makes sure the calendar holds a VTIMEZONE whose TZID matches TZInfo.Id, compared without
        ''' regard to case. When none matches, one is generated for iYear and parsed into the
        ''' calendar. Errors are swallowed, so a failed generation leaves the calendar unchanged.
        ''' </summary>
        Public Shared Function AddTimeZone(ByRef vCalendar As PriraTo.DAVLIB.VCalendar,
                                            TZInfo As InteropTimeZoneInfo,
                                            ByVal iYear As Integer) As Boolean

            ' Find the time zone in the VCalendar.

            If vCalendar.TimeZones Is Nothing Then
                ' The VTIMEZONE list is built on first use and cached on the calendar object, so
                ' later calls reuse it.
                vCalendar.TimeZones = vCalendar.GetSectionsMatching("VTIMEZONE")
            End If

            Try

                Dim bFound As Boolean = False

                ' With no cached zones at all, bFound stays False and generation runs directly.
                If vCalendar.TimeZones.Count > 0 Then

                    For Each tz In vCalendar.TimeZones

                        Dim sTzTestId = tz.Value.GetStringValue("TZID")
                        If Not String.IsNullOrEmpty(sTzTestId) Then

                            ' Ids are compared after lower-casing both sides, so 'Europe/Paris'
                            ' and 'europe/paris' count as the same zone.
                            If sTzTestId.ToLowerInvariant = TZInfo.Id.ToLowerInvariant Then

                                ' Found our time zone in the VCALENDAR
                                bFound = True
                                Exit For

                            End If

                        End If

                    Next

                Else

                    bFound = False

                End If

                ' Generation happens only when no cached VTIMEZONE carries the wanted id.
                If Not bFound Then

                    Dim sTimeZone = modTimeZone.GenerateVTimeZone(TZInfo.Id, TZInfo, iYear)

                    ' Load the missing VTIMEZONE node into the VCAL.
                    If Not String.IsNullOrEmpty(sTimeZone) Then

                        ' The generated text is split on both CR and LF with empty entries
                        ' dropped, so each element is one content line whatever line ending the
                        ' generator used.
                        Dim sLines = sTimeZone.Split(vbCrLf.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                        Dim iOffset = 0
                        ' LoadSection parses the lines starting at index 0 and adds the resulting
                        ' section into vCalendar.
                        PriraTo.DAVLIB.VDataSection.LoadSection(vCalendar, sLines, iOffset)

                    End If

                End If

                Exit Try

            Catch ex As System.Exception
            End Try

        End Function

        ''' <summary>
        ''' Writes the edited fields of one occurrence into a recurring event held as text. If the
        ''' occurrence's times were given in another zone, they are first converted into the
        ''' master's DTSTART zone. An existing RECURRENCE-ID exception with the same original start
        ''' is then reused, or a new one is added. Its reminder, SUMMARY, LOCATION, DTSTART, DTEND
        ''' and DESCRIPTION are set, and sVCalendar is replaced with the serialisation. ApptProps
        ''' dates are changed in place, and the result is 0 whenever the method completes.
        ''' </summary>
        <System.CLSCompliant(True)>
        Public Shared Function UpdateOccurrence(ByRef sVCalendar As String,
                                         ApptProps As AppointmentItemInstanceProps,
                                         SystemOffset As Integer,
                                         bMasterIsAllDayEvent As Boolean,
                                         Optional OccurrenceTimeZone As InteropTimeZoneInfo = Nothing,
                                         Optional bEncodeFor8Bit As Boolean = False) As Integer

            Dim originalUtcStart As DateTime
            Dim vCalendar As PriraTo.DAVLIB.VCalendar = Nothing
            If Not String.IsNullOrEmpty(sVCalendar) Then

                ' Load the calendar into the PriraTo.DAVLIB.VCalendar structure.
                vCalendar = New PriraTo.DAVLIB.VCalendar
                vCalendar.Load(sVCalendar)
                vCalendar.ParseSections(True, False, "VEVENT")

                ' DTSTART is parsed with the calendar passed in, so a zone the system does not
                ' know still gets a bias from the calendar's own VTIMEZONE data.
                Dim StartDateElements As New PriraTo.DAVLIB.DateElements
                ParseDate(StartDateElements,
                                   vCalendar.Master,
                                   "DTSTART",
                                   vCalendar,
                                   True)

                ' sTimeZoneType starts as the master's TZID and ends up as the TZID written on the
                ' exception's dates.
                Dim sTimeZoneType = StartDateElements.TimeZoneId

                ' Time-zone handling is skipped when both the master and the occurrence are
                ' all-day, because their dates are written with VALUE=DATE and no TZID.
                If Not (bMasterIsAllDayEvent And ApptProps.AllDayEvent) Then

                    ' For a master without a TZID, a timed occurrence with a known zone gets that
                    ' zone added as a VTIMEZONE for the start year, and its id is used for the
                    ' exception's dates.
                    If String.IsNullOrEmpty(sTimeZoneType) Then

                        ' Parent has no time zone.
                        If OccurrenceTimeZone IsNot Nothing Then

                            If Not ApptProps.AllDayEvent Then

                                ' The VTIMEZONE is generated for the occurrence's start year, so
                                ' rules that change between years follow that year.
                                AddTimeZone(vCalendar,
                                            OccurrenceTimeZone,
                                            ApptProps.AppointmentStartDate.Year)

                                sTimeZoneType = OccurrenceTimeZone.Id

                            End If

                        End If

                    Else

                        ' Occurrence inherits local time-zone from parent

                        If OccurrenceTimeZone IsNot Nothing Then

                            ' The occurrence is known to differ from parent in timezone.
                            If StartDateElements.TimeZoneId <> OccurrenceTimeZone.Id Then

                                ' Strip the UTC offset to change the time to UTC.
                                Dim iUTCOffsetMinutes = -1D * OccurrenceTimeZone.GetUtcOffset(ApptProps.AppointmentStartDate, DateTimeKind.Utc).TotalMinutes
                                ' The conversion has two steps: subtract the occurrence zone's
                                ' offset to reach UTC, then add the master zone's offset. Example:
                                ' occurrence zone +60 and master zone -300 turn a 15:00 start into
                                ' 14:00 UTC and then 09:00 master time. All-day occurrences keep
                                ' their start and end unchanged.
                                If Not ApptProps.AllDayEvent Then
                                    ApptProps.AppointmentStartDate = ApptProps.AppointmentStartDate.AddMinutes(iUTCOffsetMinutes)
                                    ApptProps.AppointmentEndDate = ApptProps.AppointmentEndDate.AddMinutes(iUTCOffsetMinutes)
                                End If

                                ' The original start is converted too, unless the parent is
                                ' all-day; in that case the original start is a date and must stay
                                ' on its day.
                                If Not ApptProps.ParentIsAllDayEvent Then
                                    ApptProps.OriginalStartDate = ApptProps.OriginalStartDate.AddMinutes(iUTCOffsetMinutes)
                                End If

                                ' The Kind is set to Utc between the two steps and to Local
                                ' afterwards, matching what each intermediate value represents.
                                ' Later code tests OriginalStartDate.Kind to decide how
                                ' RECURRENCE-ID values are matched and formatted.
                                ApptProps.AppointmentStartDate = DateTime.SpecifyKind(ApptProps.AppointmentStartDate, DateTimeKind.Utc)
                                ApptProps.AppointmentEndDate = DateTime.SpecifyKind(ApptProps.AppointmentEndDate, DateTimeKind.Utc)

                                ' Add the UTC offset for the parent timeZone
                                OccurrenceTimeZone = modTimeZone.GetTimeZonebyID(sTimeZoneType)
                                ' When the master's zone id is not installed, the offset comes
                                ' from the calendar's VTIMEZONE data. OccurrenceTimeZone then
                                ' stays Nothing, which later leaves the exception's dates without
                                ' a TZID.
                                If OccurrenceTimeZone Is Nothing Then

                                    ' The time zone is not installed on the system so
                                    ' the offset is taken from the calendar's own time zone definition.
                                    iUTCOffsetMinutes = PriraTo.DAVLIB.VCalendar.GetTimeZoneOffsetForDate(vCalendar, ApptProps.AppointmentStartDate, StartDateElements.TimeZoneId)

                                Else

                                    iUTCOffsetMinutes = OccurrenceTimeZone.GetUtcOffset(ApptProps.AppointmentStartDate, DateTimeKind.Utc).TotalMinutes

                                End If

                                If Not ApptProps.AllDayEvent Then
                                    ApptProps.AppointmentStartDate = ApptProps.AppointmentStartDate.AddMinutes(iUTCOffsetMinutes)
                                    ApptProps.AppointmentEndDate = ApptProps.AppointmentEndDate.AddMinutes(iUTCOffsetMinutes)
                                End If

                                ' After the second step the dates are master-zone local times,
                                ' marked Local.
                                ApptProps.AppointmentStartDate = DateTime.SpecifyKind(ApptProps.AppointmentStartDate, DateTimeKind.Local)
                                ApptProps.AppointmentEndDate = DateTime.SpecifyKind(ApptProps.AppointmentEndDate, DateTimeKind.Local)

                                ' OriginalStartDate gets the same second shift and Local kind,
                                ' unless the parent is all-day.
                                If Not ApptProps.ParentIsAllDayEvent Then
                                    ApptProps.OriginalStartDate = ApptProps.OriginalStartDate.AddMinutes(iUTCOffsetMinutes)
                                    ApptProps.OriginalStartDate = DateTime.SpecifyKind(ApptProps.OriginalStartDate, DateTimeKind.Local)
                                End If

                            Else
                                ' The times have already been resolved.
                                OccurrenceTimeZone = modTimeZone.GetTimeZonebyID(sTimeZoneType)
                            End If

                        End If

                    End If

                End If

                ' vcalRecurr will hold the exception VEVENT that receives the occurrence's fields,
                ' whether found or newly created.
                Dim vcalRecurr As PriraTo.DAVLIB.VDataSection = Nothing
                Dim iUTCOffset As Integer

                ' A UTC form of the original start is prepared only when exceptions exist, the
                ' master is timed and OriginalStartDate is not UTC. It is used to match exceptions
                ' whose RECURRENCE-ID is written in UTC.
                If vCalendar.Exceptions.Count > 0 AndAlso
                   Not (bMasterIsAllDayEvent) AndAlso
                   ApptProps.OriginalStartDate.Kind <> DateTimeKind.Utc Then

                    iUTCOffset = PriraTo.DAVLIB.VCalendar.GetTimeZoneOffsetForDate(vCalendar, StartDateElements.value, StartDateElements.TimeZoneId)
                    ' Example: a 09:00 original start with a DTSTART offset of +120 gives 07:00,
                    ' which is then marked Utc. The offset is read at the DTSTART date.
                    originalUtcStart = ApptProps.OriginalStartDate.AddMinutes(-iUTCOffset)
                    originalUtcStart = DateTime.SpecifyKind(originalUtcStart, DateTimeKind.Utc)

                End If

                ' Search for an existing "RECURRENCE-ID" exception matching the original date.
                Dim bIsUTCTime As Boolean

                ' The first exception whose RECURRENCE-ID matches the occurrence's original start
                ' is reused; if none matches, a new one is created further down.
                For Each vcalException In vCalendar.Exceptions

                    bIsUTCTime = False

                    ' A RECURRENCE-ID ending in Z marks a UTC value. Any failure while reading it
                    ' leaves bIsUTCTime False instead of aborting the loop.
                    Try
                        If vcalException.GetValue("RECURRENCE-ID").Value.EndsWith("Z") Then
                            bIsUTCTime = True
                        End If
                    Catch ex As System.Exception
                    End Try

                    ' GetDateValue is told whether OriginalStartDate is UTC, so that the value it
                    ' returns is comparable with the original start.
                    Dim StartTestDate = modTime.GetDateValue(vcalException,
                                                  "RECURRENCE-ID",
                                                  ApptProps.OriginalStartDate.Kind = DateTimeKind.Utc,
                                                  SystemOffset,
                                                  vCalendar)
                    ' An exception whose RECURRENCE-ID yields DateTime.MinValue or earlier is
                    ' skipped and never matches.
                    If StartTestDate > DateTime.MinValue Then
                        ' For a timed master, a UTC RECURRENCE-ID is compared with the UTC form
                        ' built above whenever the original start is not UTC. Otherwise the values
                        ' are compared directly.
                        If Not (bMasterIsAllDayEvent) And
                           bIsUTCTime And
                           Not (ApptProps.OriginalStartDate.Kind = DateTimeKind.Utc) Then

                            ' Match is retrieved in UTC.
                            If StartTestDate = originalUtcStart Then

                                vcalRecurr = vcalException
                                Exit For

                            End If

                        ElseIf StartTestDate = ApptProps.OriginalStartDate Then

                            ' Match with no translation required.
                            vcalRecurr = vcalException
                            Exit For

                        End If
                    End If

                Next

                ' Parameters for a new exception's RECURRENCE-ID: VALUE=DATE for an all-day
                ' master, TZID=<zone> for a zoned master, and nothing otherwise.
                Dim sEXDateAttributes As String = ""

                ' No existing exception matched, so a new VEVENT is added. Its RECURRENCE-ID and
                ' the master's UID are what tie it to the series.
                If vcalRecurr Is Nothing Then

                    ' Create the exception VEVENT
                    vcalRecurr = vCalendar.AddSection("VEVENT")

                    ' Determine the original recurrence-id
                    Dim originalStartTime As String

                    ' The parameters follow the master, not the occurrence, because RECURRENCE-ID
                    ' names the occurrence's place in the master's schedule.
                    If bMasterIsAllDayEvent Then
                        sEXDateAttributes = "VALUE=DATE"
                    ElseIf Not String.IsNullOrEmpty(sTimeZoneType) Then
                        sEXDateAttributes = "TZID=" & sTimeZoneType
                    End If

                    ' A Local-kind original start is already in master time and is formatted as it
                    ' is. Any other kind is treated as UTC and moved forward by the zone offset
                    ' first.
                    If ApptProps.OriginalStartDate.Kind = DateTimeKind.Local Then
                        originalStartTime = PriraTo.DAVLIB.VDataUtility.FormatVDataDate(ApptProps.OriginalStartDate,
                                                                         bMasterIsAllDayEvent,
                                                                         0,
                                                                         False)
                    Else

                        ' Ensure the original start date is delivered in local timezone.
                        Dim iOffsetToUTC = 0
                        Dim localOrigStartTime As DateTime

                        ' With no zone object, the offset comes from the calendar's VTIMEZONE data
                        ' at AppointmentStartDate. With one, the zone is asked for its offset at
                        ' the original start.
                        If OccurrenceTimeZone Is Nothing Then

                            iOffsetToUTC = PriraTo.DAVLIB.VCalendar.GetTimeZoneOffsetForDate(vCalendar,
                                                                          ApptProps.AppointmentStartDate,
                                                                          StartDateElements.TimeZoneId)

                            ' Example: a UTC original start of 08:00 with an offset of +60 becomes
                            ' 09:00 local.
                            localOrigStartTime = ApptProps.OriginalStartDate.AddMinutes(iOffsetToUTC)
                        Else

                            iOffsetToUTC = OccurrenceTimeZone.GetUtcOffset(ApptProps.OriginalStartDate, DateTimeKind.Utc).TotalMinutes

                            localOrigStartTime = ApptProps.OriginalStartDate.AddMinutes(iOffsetToUTC)

                        End If

                        ' The result is marked Local so that it is formatted like the Local-kind
                        ' branch above.
                        localOrigStartTime = DateTime.SpecifyKind(localOrigStartTime, DateTimeKind.Local)
                        originalStartTime = PriraTo.DAVLIB.VDataUtility.FormatVDataDate(localOrigStartTime,
                                                                         bMasterIsAllDayEvent,
                                                                         0,
                                                                         False)

                    End If

                    ' The new exception carries the master's UID; a calendar client groups the
                    ' exception with the series by UID together with RECURRENCE-ID.
                    Dim sUid As String = vCalendar.Master.GetStringValue("UID")

                    ' RECURRENCE-ID is added with the parameters chosen above, for example
                    ' TZID=<zone> for a zoned master.
                    vcalRecurr.AddValue("RECURRENCE-ID", originalStartTime, sEXDateAttributes)
                    vcalRecurr.AddValue("UID", sUid, "")

                    ' Determine if the reminder time differs from the parent reminder time
                    If -1 * ApptProps.ReminderMinutesBeforeStart <> GetVCALReminderMinutes(vCalendar.Master) Then

                        ' Create a new event alarm with this specific reminder time in the occurrence
                        If ApptProps.ReminderSet Then

                            ' A new exception gets its own VALARM only when its reminder differs
                            ' from the master's and is switched on. GetVCALReminderMinutes returns
                            ' the signed trigger, for example -15 for -PT15M, which is why the
                            ' positive ReminderMinutesBeforeStart is negated for the comparison.
                            Dim alarm As PriraTo.DAVLIB.VDataSection = Nothing

                            alarm = vcalRecurr.AddSection("VALARM")

                            ' Ensure all the other PropVals are set otherwise Outlook 
                            ' will display XML or some other non friendly error.
                            alarm.SetValue("ACTION", "DISPLAY")
                            alarm.SetValue("DESCRIPTION", "Reminder")
                            ' The trigger is written as -PT<minutes>M, so 15 becomes -PT15M, the
                            ' form GetVCALReminderMinutes reads back.
                            alarm.SetValue("TRIGGER", "-PT" & CStr(ApptProps.ReminderMinutesBeforeStart) & "M")
                        End If

                    End If

                Else

                    ' Retain or add reminder set on the exception occurence if applicable
                    If ApptProps.ReminderSet Then

                        ' An existing exception keeps its first alarm in step with ReminderSet.
                        ' That alarm's trigger is updated, or a new alarm is created, when the
                        ' reminder is on.
                        Dim alarms = vcalRecurr.GetSectionsMatching("VALARM")
                        Dim alarm As PriraTo.DAVLIB.VDataSection = Nothing
                        If alarms.Count > 0 Then
                            alarm = alarms(0).Value
                        Else
                            ' The exception does not yet have a reminder/alarm
                            alarm = vcalRecurr.AddSection("VALARM")

                            ' Ensure all the other PropVals are set otherwise Outlook 
                            ' will display XML or some other non friendly error.
                            alarm.SetValue("ACTION", "DISPLAY")
                            alarm.SetValue("DESCRIPTION", "Reminder")
                        End If

                        ' The minutes are rewritten on every update, so a changed reminder
                        ' replaces the previous trigger.
                        alarm.SetValue("TRIGGER", "-PT" & CStr(ApptProps.ReminderMinutesBeforeStart) & "M")

                    Else

                        ' With the reminder off, only the first VALARM is removed; any further
                        ' ones stay.
                        Dim alarms = vcalRecurr.GetSectionsMatching("VALARM")
                        Dim alarm As PriraTo.DAVLIB.VDataSection = Nothing
                        If alarms.Count > 0 Then
                            alarm = alarms(0).Value
                            vcalRecurr.RemoveSection(alarms(0))
                        End If

                    End If

                End If

                ' Set the Start and End date attributes
                Dim iPrtckTimeZoneOffsetToUTC As Integer = 0
                ' The exception's DTSTART and DTEND get these parameters: VALUE=DATE for an
                ' all-day occurrence, TZID=<master zone> when a zone object is known, and none
                ' otherwise, which makes the times floating.
                Dim strAttributes As String = ""
                ' All-day occurrences always get VALUE=DATE, whatever zone was resolved.
                If Not ApptProps.AllDayEvent Then

                    ' OccurrenceTimeZone is Nothing when the master's zone could not be found, and
                    ' in that case no TZID is written.
                    If OccurrenceTimeZone IsNot Nothing Then
                        strAttributes = "TZID=" & sTimeZoneType
                        iPrtckTimeZoneOffsetToUTC = CInt(OccurrenceTimeZone.GetUtcOffset(ApptProps.AppointmentStartDate, DateTimeKind.Utc).TotalMinutes)
                    Else
                        strAttributes = String.Empty
                    End If

                Else
                    strAttributes = "VALUE=DATE"
                End If
                vcalRecurr.SetValue("SUMMARY", ApptProps.Subject, "", True)
                ' A Nothing Location is skipped here; the comparison with the master further down
                ' then removes LOCATION from the exception.
                If ApptProps.Location IsNot Nothing Then
                    vcalRecurr.SetValue("LOCATION", ApptProps.Location, "", True)
                End If

                ' In VB, comparing a DateTime with Nothing compares it with DateTime.MinValue, so
                ' an unset start date is not written.
                If ApptProps.AppointmentStartDate <> Nothing Then

                    Dim iOffset = 0
                    vcalRecurr.SetValue(
                        "DTSTART",
                        VDataUtility.FormatVDataDate(ApptProps.AppointmentStartDate,
                                                     ApptProps.AllDayEvent,
                                                     iOffset,
                                                     False),
                        strAttributes,
                        True)

                End If

                ' The same check applies to the end date, so an unset end leaves any existing
                ' DTEND in place.
                If ApptProps.AppointmentEndDate <> Nothing Then

                    Dim iOffset = 0
                    vcalRecurr.SetValue(
                        "DTEND",
                        VDataUtility.FormatVDataDate(ApptProps.AppointmentEndDate,
                                                     ApptProps.AllDayEvent,
                                                     -1 * iOffset,
                                                     False),
                        strAttributes,
                        True)

                End If

                Dim oldSummary = GetVCALPropertyValueAsUTF8(vCalendar.Master, "SUMMARY")
                If ApptProps.Subject <> GetVCALPropertyValueAsUTF8(vCalendar.Master, "SUMMARY") Then
                    vcalRecurr.SetValue("SUMMARY", ApptProps.Subject)
                End If
                ' DESCRIPTION is written on the exception only when the body differs from the
                ' master's, so an unchanged body is inherited from the series.
                If ApptProps.Body <> GetVCALPropertyValueAsUTF8(vCalendar.Master, "DESCRIPTION") Then
                    vcalRecurr.SetValue("DESCRIPTION", ApptProps.Body)
                End If
                ' When the location differs from the master's, a Nothing value removes LOCATION
                ' from the exception. VB compares a Nothing string as equal to an empty one, so
                ' Nothing against an empty master location counts as unchanged.
                If ApptProps.Location <> GetVCALPropertyValueAsUTF8(vCalendar.Master, "LOCATION") Then
                    If ApptProps.Location IsNot Nothing Then
                        vcalRecurr.SetValue("LOCATION", ApptProps.Location)
                    Else
                        vcalRecurr.RemoveValue("LOCATION")
                    End If
                End If

                ' bEncodeFor8Bit is passed through to the serialiser, and the caller's string is
                ' replaced only at this point.
                sVCalendar = vCalendar.Serialise(bEncodeFor8Bit)

            End If

            Return 0

        End Function

        ''' <summary>
        ''' One STANDARD or DAYLIGHT rule of a VTIMEZONE: the TZOFFSETTO text in sOffset, the RRULE
        ''' text in sRule, and the rule's start date in dDate.
        ''' </summary>
        Public Class TimeZoneTransitionData

            Public sOffset As String
            Public sRule As String
            Public dDate As Date

            Public Sub New()

                ' sOffset starts empty, so a section without TZOFFSETTO gives an empty offset
                ' rather than Nothing.
                sOffset = ""

            End Sub

        End Class

        ''' <summary>
        ''' Pairs the STANDARD and DAYLIGHT transitions of one VTIMEZONE. GetTransitions must be
        ''' called before GetVCALTimeZoneOffsetForDate, which reads both of them.
        ''' </summary>
        Public Class TimeZoneData

            Public sTimeZone As String
            Public Daylight As TimeZoneTransitionData = Nothing
            Public Standard As TimeZoneTransitionData = Nothing
            Public EffectiveUntil As Date = Date.MaxValue

            ''' <summary>
            ''' Picks the TZOFFSETTO text in force on ForDate. Both transition dates are moved into
            ''' ForDate's year, and the method checks whether ForDate lies strictly between the
            ''' earlier and the later one. Example: DAYLIGHT in late March and STANDARD in late
            ''' October; a July date lies between them and gets DAYLIGHT's offset, while a December
            ''' or January date gets STANDARD's. A date on either transition day counts as outside.
            ''' Both stored dates are rewritten in place on every call.
            ''' </summary>
            Public Function GetVCALTimeZoneOffsetForDate(ByVal ForDate As Date) As String

                GetVCALTimeZoneOffsetForDate = ""

                ' Adjust the year for both dates regardless of their sequence.
                Standard.dDate = Standard.dDate.AddYears(ForDate.Year - Standard.dDate.Year)
                ' This uses AddYears on the stored dates, so after the call the object holds the
                ' transition dates of ForDate's year.
                Daylight.dDate = Daylight.dDate.AddYears(ForDate.Year - Daylight.dDate.Year)

                Dim dPreviousTransitionD As Date
                Dim sPreviousTransition As String
                Dim dNextTransitionD As Date
                Dim sNextTransition As String

                ' Find the previous and next transition
                If DateDiff(DateInterval.Day, Standard.dDate, Daylight.dDate) > 0 Then

                    dNextTransitionD = Daylight.dDate
                    dPreviousTransitionD = Standard.dDate
                    sPreviousTransition = Standard.sOffset
                    sNextTransition = Daylight.sOffset

                Else

                    dNextTransitionD = Standard.dDate
                    dPreviousTransitionD = Daylight.dDate
                    sPreviousTransition = Daylight.sOffset
                    sNextTransition = Standard.sOffset

                End If

                ' DateDiff in days must be strictly positive on both sides for ForDate to count as
                ' inside the window.
                If DateDiff(DateInterval.Day, dPreviousTransitionD, ForDate) > 0 And
                   DateDiff(DateInterval.Day, ForDate, dNextTransitionD) > 0 Then

                    ' Inside the window, the transition that opened it, the earlier one, is in
                    ' force.
                    GetVCALTimeZoneOffsetForDate = sPreviousTransition

                Else
                    ' Outside the window, before the earlier transition or after the later one,
                    ' the later transition's offset is in force, having carried over from the
                    ' previous year.
                    GetVCALTimeZoneOffsetForDate = sNextTransition
                End If

            End Function

            ''' <summary>
            ''' Builds the transition for the named subsection, STANDARD or DAYLIGHT. Sections are
            ''' scanned in order, each overwriting sRule and sOffset. When a section's RRULE parses,
            ''' dDate takes the rule's start date. Scanning stops at the first rule whose pattern
            ''' end date is not before ForDate. Rules without an end, or sections whose RRULE does
            ''' not parse, let scanning continue, so the last such section supplies the values.
            ''' </summary>
            Public Function GetTransition(TimeZoneSection As PriraTo.DAVLIB.VDataSection,
                                       sName As String,
                                       ForDate As Date) As TimeZoneTransitionData

                Try

                    ' A fresh object is returned even when no subsection of that name exists, with
                    ' empty offset and rule.
                    GetTransition = New TimeZoneTransitionData

                    ' A VTIMEZONE can hold several STANDARD or DAYLIGHT blocks for different
                    ' historical periods, which is why the blocks are scanned in turn.
                    Dim sections = TimeZoneSection.GetSectionsMatching(sName)
                    If sections IsNot Nothing AndAlso sections.Count > 0 Then

                        For Each vds In sections

                            Try

                                ' The RRULE is optional
                                Dim vdv = vds.Value.GetValue("RRULE")
                                If vdv IsNot Nothing Then
                                    GetTransition.sRule = vdv.Value
                                End If

                            Catch ex As System.Exception
                            End Try

                            Try

                                Dim vdvToOffset = vds.Value.GetValue("TZOFFSETTO")
                                If vdvToOffset IsNot Nothing Then
                                    GetTransition.sOffset = vdvToOffset.Value
                                End If

                            Catch ex As System.Exception
                            End Try

                            ' Test this recurrence rule for the specified forDate
                            Dim ri As New PriraTo.DAVLIB.VRecurrence.RecurrenceInfo
                            ' The rule is tested with the rule text as it stands after this
                            ' section's reads.
                            If VRecurrence.GetRecurrenceFromRRule(GetTransition.sRule, ri) Then

                                ' Get the recurrence start date
                                GetTransition.dDate = modRecurrence.GetRecurrenceStartDateFromRRule(GetTransition.sRule)

                                ' An ended rule whose pattern end date is before ForDate lets the
                                ' scan move on to the next block.
                                If ri.PatternEndDate IsNot Nothing Then

                                    If ri.PatternEndDate.value < ForDate Then
                                        ' This timezone recurrence has expired
                                    Else
                                        ' Pattern end date not yet applied
                                        Exit For

                                    End If

                                End If

                            Else
                                ' Most likely a non-recurring time zone section
                            End If

                        Next

                    End If

                Catch ex As System.Exception

                    ' Errors are rethrown to the caller; only the individual property reads above
                    ' are silenced.
                    Throw (ex)

                End Try

            End Function

            ''' <summary>
            ''' Fills Standard and Daylight from one VTIMEZONE section. Either one may end up with
            ''' an empty offset and rule when the section lacks that subsection.
            ''' </summary>
            Public Function GetTransitions(ByVal tzSection As PriraTo.DAVLIB.VDataSection, ByVal ForDate As Date) As Boolean

                GetTransitions = True

                ' Obtain STANDARD and DAYLIGHT section start date/time and tz offset change
                Standard = GetTransition(tzSection,
                                         "STANDARD",
                                         ForDate)

                Daylight = GetTransition(tzSection,
                                         "DAYLIGHT",
                                         ForDate)

            End Function

        End Class

        ''' <summary>
        ''' Builds TimeZoneData from the first VTIMEZONE in the calendar's TimeZones list, labelled
        ''' with the master time zone's TZID. The result is Nothing when TimeZones is Nothing or
        ''' empty.
        ''' </summary>
        Public Shared Function GetTransitions(ByVal oVCalendar As PriraTo.DAVLIB.VCalendar,
                                               ForDate As Date) As TimeZoneData

            GetTransitions = Nothing

            If oVCalendar.TimeZones IsNot Nothing Then

                ' We take the first one as samples show they are replicated for each
                ' event with an associated time zone change section.
                For Each tz In oVCalendar.TimeZones

                    ' Only the first entry is used: the loop body ends with Exit For.
                    GetTransitions = New TimeZoneData
                    If oVCalendar.MasterTimeZone IsNot Nothing Then
                        GetTransitions.sTimeZone = oVCalendar.MasterTimeZone.GetStringValue("TZID")
                    End If

                    ' This calls the instance method of the same name on the new object, not this
                    ' shared method.
                    GetTransitions.GetTransitions(tz.Value, ForDate)
                    Exit For

                Next

            End If

        End Function

        ''' <summary>
        ''' Returns the TZOFFSETTO text, such as +0100, that applies on ForDate. The result is an
        ''' empty string when there is no calendar or no time zone data.
        ''' </summary>
        Public Shared Function GetVCALTimeZoneOffsetForDate(ByVal oVCalendar As PriraTo.DAVLIB.VCalendar,
                                                         ByVal ForDate As Date) As String

            GetVCALTimeZoneOffsetForDate = String.Empty

            If oVCalendar IsNot Nothing Then

                Dim timeZoneSection = GetTransitions(oVCalendar, ForDate)
                If timeZoneSection IsNot Nothing Then
                    GetVCALTimeZoneOffsetForDate = timeZoneSection.GetVCALTimeZoneOffsetForDate(ForDate)

                End If

            End If

        End Function

        ''' <summary>
        ''' Parses the text and delegates to the calendar overload. Any load or parse failure gives
        ''' an empty string.
        ''' </summary>
        Private Shared Function GetVCALTimeZoneOffsetForDate(ByVal svCALData As String,
                                                         ByVal ForDate As Date) As String

            Try

                Dim oVCalendar As New PriraTo.DAVLIB.VCalendar
                oVCalendar.Load(svCALData)
                oVCalendar.ParseSections(True, True, "VEVENT")

                ' Return the offset
                Return GetVCALTimeZoneOffsetForDate(oVCalendar, ForDate)

            Catch ex As System.Exception
            End Try

            Return String.Empty

        End Function

        ''' <summary>
        ''' Decodes a raw property line whose parameters contain 'ENCODING=QUOTED-PRINTABLE;',
        ''' matched without regard to case and including the trailing semicolon. CHARSET is looked
        ''' for among the parameters before the first colon and defaults to UTF-8. The part after
        ''' that colon is QP-decoded and converted from the charset. Other lines are returned
        ''' unchanged, name and parameters included.
        ''' </summary>
        Public Function GetVCALPropDecoded(ByVal sProperty As String) As String

            If InStr(sProperty, "ENCODING=QUOTED-PRINTABLE;", CompareMethod.Text) > 0 Then

                Dim sAttributes As String
                Dim i As Integer
                Dim sCharset As String = "UTF-8"
                Dim sAttributeList() As String
                Dim sValue As String

                ' GetListItem is 1-based here: item 1 is the name and parameters before the first
                ' colon, item 2 the text after it.
                sAttributes = modStrings.GetListItem(sProperty, ":", 1)
                sAttributeList = Split(sAttributes, ";")

                For i = 0 To UBound(sAttributeList)
                    ' Only a parameter that starts with CHARSET= counts, so another parameter that
                    ' merely contains that text is ignored.
                    If InStr(sAttributeList(i), "CHARSET=", CompareMethod.Text) = 1 Then
                        sCharset = modStrings.GetListItem(sAttributeList(i), "=", 2)
                    End If
                Next

                sValue = modStrings.GetListItem(sProperty, ":", 2)

                ' The value is QP-decoded first and then read in the declared charset.
                Return modStrings.LocalizeStringToUTFString(sCharset, modQuotedPrintable.QuotedPrintableDecode(sValue, False))

            End If

            Return sProperty

        End Function

        ''' <summary>
        ''' Reads a property straight from the raw text without building a VCalendar. It looks for
        ''' NAME: at the start of a line, then for NAME;, unfolds continuation lines and unescapes
        ''' \n, \, and \\. With ReturnType 0 it returns the first value as a string. Any other
        ''' ReturnType returns a string array of every matching line's text after the name, or
        ''' Nothing. SkipAttributes=1 on a parameterised line returns only the text after the next
        ''' colon.
        ''' </summary>
        Public Shared Function GetVCALPropVal(ByVal svCALData As String,
                                               ByVal sPropertyName As String,
                                               Optional ByVal ReturnType As Integer = 0,
                                               Optional ByVal SkipAttributes As Integer = 0) As Object

            Dim sPropValLine As String
            Dim lPos As Integer
            Dim lStartPos As Integer
            Dim sPropVal As String
            Dim lNewPos As Integer
            Dim lNewLinePos1 As Integer
            Dim lNewLinePos2 As Integer

            ' The search text starts with a newline, which anchors the match to the start of a
            ' line; a value that merely contains NAME: elsewhere is not picked up. The name is
            ' upper-cased first.
            sPropValLine = Environment.NewLine & UCase(sPropertyName) & ":"
            lStartPos = 1

            Dim sVersion As String = ""

            ' VERSION is read first, by a recursive call that the VERSION check keeps from
            ' looping, because a version 2.0 RRULE is searched for only from the event onward.
            If UCase(sPropertyName) <> "VERSION" Then
                sVersion = GetVCALPropVal(svCALData, "VERSION")
            End If

            ' TZOFFSETTO is not scanned for. It is computed from the calendar's VTIMEZONE data for
            ' the current date and time.
            If UCase(sPropertyName) = "TZOFFSETTO" Then

                Return GetVCALTimeZoneOffsetForDate(svCALData, Date.Now)

            End If

            ' DTSTART, DTEND and a 2.0 RRULE are searched from BEGIN:VEVENT, so the same names
            ' inside a VTIMEZONE block placed earlier are skipped. Without BEGIN:VEVENT the search
            ' starts at position 1.
            If sPropertyName = "DTSTART" Or sPropertyName = "DTEND" _
                    Or (sPropertyName = "RRULE" _
                    And sVersion = "2.0") Then

                ' Start searching from the event section.
                lStartPos = InStr(svCALData, "BEGIN:VEVENT")
                If lStartPos = 0 Then
                    lStartPos = 1
                End If

            End If

            ' InStr positions are 1-based, and 0 means not found.
            lPos = InStr(lStartPos, svCALData, sPropValLine)

            ' When no NAME: line is found, the parameterised form NAME;params:value is tried.
            If lPos <= 0 Then

                ' try to seek a semicolon after the param name.
                sPropValLine = Environment.NewLine & UCase(sPropertyName) & ";"
                lPos = InStr(1, svCALData, sPropValLine)

                If lPos > 0 Then

                    ' With SkipAttributes=1 the value starts after the first colon that follows
                    ' the name, which gives the bare value.
                    If SkipAttributes = 1 Then

                        lPos = InStr(lPos, svCALData, ":") + 1

                    Else

                        ' Otherwise, for ReturnType 0, the value starts right after NAME; and
                        ' keeps the parameters, for example 'TZID=<zone>:<value>'. Callers rely on
                        ' this when they rebuild a line by checking for a colon.
                        If ReturnType = 0 Then

                            lPos = lPos + Len(sPropValLine)

                        End If

                    End If

                End If

            Else

                lPos = lPos + Len(sPropValLine)

            End If

            ' When neither form is found, ReturnType 0 gives an empty string and any other
            ' ReturnType gives Nothing.
            If lPos = 0 Then

                If ReturnType = 0 Then

                    GetVCALPropVal = ""

                Else

                    GetVCALPropVal = Nothing

                End If

                Exit Function

            End If

            sPropVal = ""

            If ReturnType = 0 Then

                ' A value that ends directly at CRLF is reported as an empty string.
                If InStr(lPos, svCALData, vbCrLf) = lPos Then

                    ' This is an empty string
                    GetVCALPropVal = ""
                    Exit Function
                End If
                ' The value's end is found by looking at the character after each CRLF. While that
                ' character is a space or tab, the line is a fold and the next CRLF becomes the
                ' candidate end.
                lNewLinePos1 = InStr(lPos + 1, svCALData, vbCrLf)
                lNewLinePos2 = lNewLinePos1

                ' lNewLinePos2 keeps the last CRLF actually found, so the value ends at the CRLF
                ' that comes before the next unfolded line. Example: 'abc' CRLF ' def' CRLF 'NEXT'
                ' gives 'abcdef'.
                Do While Mid$(svCALData, lNewLinePos1 + 2, 1) = " " _
                        Or Mid$(svCALData, lNewLinePos1 + 2, 1) = vbTab

                    lNewLinePos1 = InStr(lNewLinePos2 + 2, svCALData, vbCrLf)

                    If lNewLinePos1 > 0 Then
                        lNewLinePos2 = lNewLinePos1
                    End If
                Loop

                If lNewLinePos2 > 0 Then

                    ' Unfolding removes a CRLF followed by one space or tab. The escapes are then
                    ' undone in a fixed order: \n becomes CRLF, \, becomes a comma, and \\ becomes
                    ' a single backslash.
                    sPropVal = Replace(Mid(svCALData, lPos, lNewLinePos2 - lPos), vbCrLf & " ", "")
                    sPropVal = Replace(sPropVal, vbCrLf & vbTab, "")
                    sPropVal = Replace(sPropVal, "\n", vbCrLf)
                    ' Change so COMMA is returned and not the escaped equivalent.
                    sPropVal = Replace(sPropVal, "\,", ",")
                    sPropVal = Replace(sPropVal, "\\", "\")
                    GetVCALPropVal = sPropVal

                Else

                    ' With no CRLF after the value, GetSubString takes the text between the search
                    ' text and the next CRLF.
                    GetVCALPropVal = GetSubString(svCALData, sPropValLine, vbCrLf)

                End If

            Else

                ' PERFORM BULK RETURN FOR MULTI-INSTANCE VALUES
                Dim sPropVals1 = ""
                ' Bulk mode restarts from lStartPos with whichever form matched and collects every
                ' line of that name from there on.
                lPos = InStr(lStartPos, svCALData, sPropValLine)

                Do While lPos > 0

                    ' skip over the last string
                    lPos = lPos + Len(sPropValLine)

                    ' An empty value anywhere in the sequence ends the scan and returns an empty
                    ' string instead of an array.
                    If InStr(lPos, svCALData, vbCrLf) = lPos Then

                        ' This is an empty string
                        GetVCALPropVal = ""
                        Exit Function

                    End If
                    lNewLinePos1 = InStr(lPos + 1, svCALData, vbCrLf)
                    lNewLinePos2 = lNewLinePos1

                    Do While Mid$(svCALData, lNewLinePos1 + 2, 1) = " " _
                            Or Mid$(svCALData, lNewLinePos1 + 2, 1) = vbTab

                        lNewLinePos1 = InStr(lNewLinePos2 + 2, svCALData, vbCrLf)

                        If lNewLinePos1 > 0 Then
                            lNewLinePos2 = lNewLinePos1
                        End If

                    Loop

                    If lNewLinePos2 > 0 Then

                        sPropVal = Replace(Mid(svCALData, lPos, lNewLinePos2 - lPos), vbCrLf & " ", "")
                        sPropVal = Replace(sPropVal, vbCrLf & vbTab, "")
                        sPropVal = Replace(sPropVal, "\n", vbCrLf)
                        sPropVal = Replace(sPropVal, "\,", ",")
                        sPropVal = Replace(sPropVal, "\\", "\")

                        ' Values are collected as one tab-separated string and split into an array
                        ' at the end.
                        If Len(sPropVals1) = 0 Then

                            ' Add the first value to the array of values
                            sPropVals1 = sPropVals1 & sPropVal

                        Else

                            ' Add the subsquent values to the array of values
                            sPropVals1 = sPropVals1 & vbTab & sPropVal

                        End If

                    Else

                        If Len(sPropVals1) = 0 Then

                            ' Add the first value to the array of values
                            sPropVals1 = sPropVals1 & GetSubString(svCALData, sPropValLine, vbCrLf)

                        Else

                            ' Add the subsquent values to the array of values as tab delimited data.
                            sPropVals1 = sPropVals1 & vbTab _
                                & GetSubString(svCALData, sPropValLine, vbCrLf)

                        End If

                    End If

                    ' The next line is looked for as NAME: first, and only when none remains as
                    ' NAME;.
                    sPropValLine = Environment.NewLine _
                        & UCase(sPropertyName) & ":"
                    lNewPos = InStr(lPos, svCALData, sPropValLine)

                    If lNewPos = 0 Then

                        sPropValLine = Environment.NewLine _
                            & UCase(sPropertyName) & ";"
                        lNewPos = InStr(lPos, svCALData, sPropValLine)

                    End If

                    lPos = lNewPos

                Loop

                ' No collected text gives Nothing. Otherwise the result is an array of strings,
                ' which callers read with UBound.
                If Len(sPropVals1) > 0 Then

                    GetVCALPropVal = Split(sPropVals1, vbTab)

                Else

                    GetVCALPropVal = Nothing

                End If

            End If

        End Function

        ''' <summary>
        ''' Turns a BYDAY list such as MO,WE,FR into 'Monday, Wednesday and Friday', with commas
        ''' between names and ' and ' before the last one. Codes are matched exactly after
        ''' upper-casing.
        ''' </summary>
        Public Shared Function GetLongDaysOfWeek(ByVal ByDayString As String) As String
            Dim strDays() As String
            Dim lCounter As Integer
            Dim strLongDaysOfWeek As String = ""

            ' Splitting on commas gives one code per element; a single code becomes a one-element
            ' array.
            strDays = ByDayString.Split(","c)

            If (Not IsNothing(strDays)) Then
                For lCounter = 0 To UBound(strDays)
                    Select Case UCase(strDays(lCounter))
                        Case "MO"
                            strLongDaysOfWeek = strLongDaysOfWeek & "Monday"
                        Case "TU"
                            strLongDaysOfWeek = strLongDaysOfWeek & "Tuesday"
                        Case "WE"
                            strLongDaysOfWeek = strLongDaysOfWeek & "Wednesday"
                        Case "TH"
                            strLongDaysOfWeek = strLongDaysOfWeek & "Thursday"
                        Case "FR"
                            strLongDaysOfWeek = strLongDaysOfWeek & "Friday"
                        Case "SA"
                            strLongDaysOfWeek = strLongDaysOfWeek & "Saturday"
                        Case "SU"
                            strLongDaysOfWeek = strLongDaysOfWeek & "Sunday"
                    End Select

                    ' ' and ' goes after the second-to-last element and ', ' after every earlier
                    ' one. Three codes give 'A, B and C', two give 'A and B', and one gives just
                    ' the name.
                    If lCounter = UBound(strDays) - 1 Then
                        strLongDaysOfWeek = strLongDaysOfWeek & " and "
                    ElseIf lCounter < UBound(strDays) Then
                        strLongDaysOfWeek = strLongDaysOfWeek & ", "
                    End If

                Next lCounter
            End If

            GetLongDaysOfWeek = strLongDaysOfWeek

        End Function

        ''' <summary>
        ''' Maps '1' to '12' to English month names. Any other text, including '01', gives an empty
        ''' string.
        ''' </summary>
        Public Shared Function GetLongMonthName(ByVal MonthNum As String) As String
            Dim strMonth As String = ""

            Select Case MonthNum
                Case "1"
                    strMonth = "January"
                Case "2"
                    strMonth = "February"
                Case "3"
                    strMonth = "March"
                Case "4"
                    strMonth = "April"
                Case "5"
                    strMonth = "May"
                Case "6"
                    strMonth = "June"
                Case "7"
                    strMonth = "July"
                Case "8"
                    strMonth = "August"
                Case "9"
                    strMonth = "September"
                Case "10"
                    strMonth = "October"
                Case "11"
                    strMonth = "November"
                Case "12"
                    strMonth = "December"
            End Select

            GetLongMonthName = strMonth

        End Function

        ''' <summary>
        ''' Maps a position from 1 to 5 to an ordinal word, with 5 meaning 'last'. Every other
        ''' value, including -1, gives an empty string.
        ''' </summary>
        Public Shared Function GetInstanceWord(ByVal InstanceVal As Long) As String
            Dim strInstanceWord As String
            Select Case InstanceVal
                Case 1 To 5
                    Select Case InstanceVal
                        Case 1
                            strInstanceWord = "first"
                        Case 2
                            strInstanceWord = "second"
                        Case 3
                            strInstanceWord = "third"
                        Case 4
                            strInstanceWord = "fourth"
                        Case 5
                            strInstanceWord = "last"
                    End Select
                Case Else
                    strInstanceWord = ""
            End Select

            GetInstanceWord = strInstanceWord
        End Function

        ''' <summary>
        ''' Describes a BYDAY list by its size. Seven codes give 'day'. Five codes that form mask 62
        ''' give 'weekday'. SA and SU in either order give 'weekend day'. A single code gives the
        ''' day name. Anything else gives an empty string.
        ''' </summary>
        Public Shared Function GetInstanceDayType(ByVal ByDayString As String) As String
            Dim strDays() As String
            Dim iDOWMask As Long
            Dim strDayString As String = ""

            ' Upper-casing first lets lower-case input match the codes below.
            ByDayString = UCase(ByDayString)

            strDays = ByDayString.Split(","c)

            If (Not IsNothing(strDays)) Then
                ' UBound is the element count minus one, so the Case values 6, 4, 1 and 0 stand
                ' for seven, five, two and one codes.
                Select Case UBound(strDays)
                    Case 6 ' All days
                        strDayString = "day"
                    Case 4 ' 5 days
                        iDOWMask = GetVCalDOWMaskFromString(ByDayString)
                        ' 62 is the mask that GetVCalDaysOfWeekFromMask in this class writes as
                        ' MO,TU,WE,TH,FR.
                        If iDOWMask = 62 Then
                            strDayString = "weekday"
                        End If
                    Case 1
                        ' Both orders of the two weekend codes are accepted, since BYDAY lists may
                        ' be written either way.
                        If strDays(0) = "SA" And strDays(1) = "SU" _
                                Or strDays(0) = "SU" And strDays(1) = "SA" Then

                            strDayString = "weekend day"

                        End If

                    Case 0
                        Select Case strDays(0)
                            Case "MO"
                                strDayString = "Monday"
                            Case "TU"
                                strDayString = "Tuesday"
                            Case "WE"
                                strDayString = "Wednesday"
                            Case "TH"
                                strDayString = "Thursday"
                            Case "FR"
                                strDayString = "Friday"
                            Case "SA"
                                strDayString = "Saturday"
                            Case "SU"
                                strDayString = "Sunday"
                        End Select
                End Select

            End If

            GetInstanceDayType = strDayString

        End Function

        ''' <summary>
        ''' Builds a one-line English description of an event's timing from the master's DTSTART,
        ''' DTEND and RRULE. Both times are moved with the calendar offset for their TZID and then
        ''' into the mailbox owner's zone. A single event gives its date and time range; a series
        ''' gives a phrase built from FREQ, INTERVAL, BYDAY, BYSETPOS, BYMONTHDAY, BYMONTH and
        ''' UNTIL, such as 'Occurs weekly every Monday effective ...'.
        ''' </summary>
        Public Shared Function GetVCALDurationSummary(ByVal VCalData As String, ByVal Postoffice As String, ByVal Mailbox As String) As String

            Dim bIsRecurring As Boolean = False
            Dim dateElements As PriraTo.DAVLIB.DateElements
            Dim iOffsetToApply As Integer
            Dim sUserTimeZone As InteropTimeZoneInfo
            Dim sUserTimeZoneId As String
            Dim myEndDate As Date
            Dim myEventDate As Date
            Dim myStartDate As Date
            Dim oCalFuncX As PriraTo.DAVLIB.VCalendar

            GetVCALDurationSummary = ""
            oCalFuncX = New PriraTo.DAVLIB.VCalendar

            ' The mailbox's zone is preferred. An unknown id falls back to the machine zone, and
            ' its display name then appears in the text.
            sUserTimeZoneId = ""
            Using oMailbox As New CylaTia.Mailbox
                oMailbox.Postoffice = Postoffice
                oMailbox.MailboxName = Mailbox
                sUserTimeZoneId = oMailbox.GetTimeZone
            End Using
            sUserTimeZone = Nothing
            sUserTimeZone = modTimeZone.GetTimeZonebyID(sUserTimeZoneId)
            If sUserTimeZone Is Nothing Then
                sUserTimeZone = modTimeZone.GetCurrentTimeZone
                sUserTimeZoneId = sUserTimeZone.DisplayName
            End If

            dateElements = New PriraTo.DAVLIB.DateElements

            ' Load the calendar data.
            oCalFuncX.Load(VCalData)
            oCalFuncX.ParseSections(True, True, "VEVENT")

            ' The same dateElements object is reused for DTEND below, so the IsAllDay and
            ' TimeZoneId tested later come from DTEND.
            ParseDate(dateElements,
                               oCalFuncX.Master,
                               "DTSTART",
                               oCalFuncX,
                               True)

            Dim sTimeZone As String = String.Empty

            ' Apply the event time zone offset and then the user's time zone offset.
            iOffsetToApply = PriraTo.DAVLIB.VCalendar.GetTimeZoneOffsetForDate(oCalFuncX,
                                                                             dateElements.value,
                                                                             dateElements.TimeZoneId)
            ' Two shifts produce the displayed start: the event zone's offset from the calendar,
            ' then the owner's offset with the sign reversed.
            myEventDate = modTime.ApplyTimeZoneOffsetToDate(dateElements.value, "", iOffsetToApply)
            ' The owner's offset is taken at the current moment, not at the event date.
            myStartDate = modTime.ApplyTimeZoneOffsetToDate(myEventDate, "", CInt(-sUserTimeZone.GetUtcOffset(DateTime.Now.ToUniversalTime, DateTimeKind.Utc).TotalMinutes))

            ' DTEND gets the same two shifts, in the same order, as DTSTART.
            ParseDate(dateElements,
                               oCalFuncX.Master,
                               "DTEND",
                               oCalFuncX,
                               True)

            ' Get the TZ info for DTEND too.
            iOffsetToApply = PriraTo.DAVLIB.VCalendar.GetTimeZoneOffsetForDate(oCalFuncX,
                                                                             dateElements.value,
                                                                             dateElements.TimeZoneId)
            myEventDate = modTime.ApplyTimeZoneOffsetToDate(dateElements.value, "", iOffsetToApply)
            myEndDate = modTime.ApplyTimeZoneOffsetToDate(myEventDate, "", CInt(-sUserTimeZone.GetUtcOffset(DateTime.Now.ToUniversalTime, DateTimeKind.Utc).TotalMinutes))

            Dim s = ""

            If oCalFuncX.Master IsNot Nothing Then
                s = oCalFuncX.Master.GetStringValue("RRULE")
            End If

            ' The event counts as recurring when the master has a non-empty RRULE.
            If Not String.IsNullOrEmpty(s) Then
                bIsRecurring = True
            End If

            If Not bIsRecurring Then

                ' All-day single events show only the start date, with no times.
                If dateElements.IsAllDay Then

                    GetVCALDurationSummary = " All day on " & myStartDate.ToString("D")

                Else
                    ' Only the day-of-month numbers are compared to choose the single-day form.
                    If myStartDate.Day = myEndDate.Day Then

                        GetVCALDurationSummary = myStartDate.ToString("D") & " " _
                                               & myStartDate.ToString("t") & " - " _
                                               & myEndDate.ToString("t")

                    Else
                        GetVCALDurationSummary = myStartDate.ToString("D") & " " _
                                               & myStartDate.ToString("t") & " - " _
                                               & myEndDate.ToString("D") & " " _
                                               & myEndDate.ToString("t") _
                                               & " (" & dateElements.TimeZoneId & ")"

                    End If

                    ' The owner's zone label is appended whenever text was built and the label is
                    ' not empty. The multi-day form already has the event's TZID in parentheses
                    ' before it.
                    If GetVCALDurationSummary.Length > 0 AndAlso sUserTimeZoneId.Length > 0 Then
                        GetVCALDurationSummary = GetVCALDurationSummary & " (" & sUserTimeZoneId & ")"
                    End If
                End If

            Else

                Dim rcount As Integer
                Dim vProps() As String
                Dim RCurElem1 As String
                Dim vElements() As String
                Dim sSummaryString As String
                Dim DOWMask As Long
                Dim bIsWorkDayInstance As Boolean
                Dim ByDay As String
                Dim ByMonthDay As String
                Dim ByMonth As String
                Dim strNumInstance As String
                Dim strDatePatternEnd As String
                Dim strInstance As String
                Dim strInstanceWord As String
                Dim strWKST As String
                Dim bNoEnd As Boolean
                Dim ByFreq As String
                Dim ByInterval As Long
                Dim ByInstance As Long = 0
                Dim PatternEndDate As Date
                Dim sType As String
                Dim sPropVal As String

                sSummaryString = ""
                vProps = Nothing
                RCurElem1 = ""
                vElements = Nothing
                sType = ""
                sPropVal = ""
                ByFreq = ""
                ByInterval = 1
                strNumInstance = ""
                ByDay = ""
                strInstance = ""
                strDatePatternEnd = ""
                ByMonthDay = ""
                ByMonth = ""
                strWKST = ""
                bIsWorkDayInstance = False
                strInstanceWord = ""

                ' Perform a simple but nevertheless complete translation.
                vProps = Split(s, ";")
                ' Rule parts are split on ';', and each part is split on '=' into a name and a
                ' value. Names are matched after upper-casing, and values are kept as written.
                For rcount = 0 To UBound(vProps)

                    ' Split each rule part into its name and value
                    RCurElem1 = vProps(rcount)
                    ' For example 'INTERVAL=2' gives the name INTERVAL and the value 2.
                    vElements = Split(RCurElem1, "=")
                    sType = vElements(0)
                    sPropVal = vElements(1)

                    Select Case UCase(sType)

                        Case "FREQ"

                            ByFreq = UCase(sPropVal)

                        Case "INTERVAL"

                            ByInterval = CLng(sPropVal)

                        Case "COUNT"

                            strNumInstance = sPropVal

                        Case "BYDAY"

                            ByDay = sPropVal

                        Case "BYSETPOS"

                            strInstance = sPropVal

                        Case "UNTIL"

                            strDatePatternEnd = sPropVal

                        Case "BYMONTHDAY"

                            ByMonthDay = sPropVal

                        Case "BYMONTH"

                            ByMonth = sPropVal

                        Case "WKST"

                            strWKST = sPropVal

                    End Select

                Next

                ' BYSETPOS selects the ordinal word. When it is absent, ByInstance stays 0, which
                ' selects the day-of-month wording for monthly and yearly rules.
                If Len(strInstance) > 0 Then

                    ByInstance = CLng(strInstance)
                    strInstanceWord = GetInstanceWord(ByInstance)

                End If

                ' An UNTIL part decides between the open-ended ending and the 'until' ending.
                If Len(strDatePatternEnd) > 0 Then

                    bNoEnd = False
                    PatternEndDate = modTime.VCalDateToVBDate(strDatePatternEnd)

                Else
                    bNoEnd = True

                End If

                ' A BYDAY set equal to mask 62, Monday to Friday, makes a daily rule read 'every
                ' weekday'.
                If Len(ByDay) > 0 Then
                    DOWMask = GetVCalDOWMaskFromString(ByDay)

                    If DOWMask = 62 Then
                        bIsWorkDayInstance = True
                    End If
                End If

                ' Example: FREQ=WEEKLY;INTERVAL=2;BYDAY=MO,TH gives 'weekly every 2 week(s) on
                ' Monday and Thursday'.
                Select Case ByFreq

                    Case "DAILY"

                        If bIsWorkDayInstance Then
                            sSummaryString = "daily every weekday"

                        ElseIf ByInterval = 1 Then
                            sSummaryString = "daily every day"
                        Else
                            sSummaryString = "daily every " & CStr(ByInterval) & " day(s)"
                        End If

                    Case "WEEKLY"

                        Dim DowStr = GetLongDaysOfWeek(ByDay)
                        If ByInterval > 1 Then
                            sSummaryString = "weekly every " & CStr(ByInterval) & " week(s)" & " on " & DowStr
                        Else
                            sSummaryString = "weekly every " & DowStr
                        End If

                    Case "MONTHLY"

                        ' Example: FREQ=MONTHLY;BYMONTHDAY=15 gives 'monthly day 15 of every 1
                        ' month(s)', because ByInterval starts at 1.
                        If ByInstance = 0 Then

                            sSummaryString = "monthly day " & ByMonthDay & " of every " _
                                & CStr(ByInterval) & " month(s)"

                        Else

                            ' Example: FREQ=MONTHLY;BYDAY=TU;BYSETPOS=2 gives 'monthly on the
                            ' second Tuesday of every 1 month(s)'.
                            sSummaryString = "monthly on the " & strInstanceWord & " " _
                                & GetInstanceDayType(ByDay) & " of every " _
                                & CStr(ByInterval) & " month(s)"

                        End If

                    Case "YEARLY"

                        If ByInstance = 0 Then

                            ' Example: FREQ=YEARLY;BYMONTH=3;BYMONTHDAY=8 gives 'yearly every
                            ' March 8'.
                            sSummaryString = "yearly every " & GetLongMonthName(ByMonth) & " " & ByMonthDay

                        Else

                            sSummaryString = "yearly on the " & strInstanceWord & " " _
                               & GetInstanceDayType(ByDay) & " of " & GetLongMonthName(ByMonth)

                        End If

                End Select

                ' An open-ended series reads 'effective <start date>', with the time range added
                ' for timed events.
                If bNoEnd Then

                    If dateElements.IsAllDay Then
                        GetVCALDurationSummary = "Occurs " & sSummaryString & " effective " _
                                                 & myStartDate.ToString("D")

                    Else
                        GetVCALDurationSummary = "Occurs " & sSummaryString & " effective " _
                                                 & myStartDate.ToString("D") & ", " _
                                                 & "from " & myStartDate.ToString("t") & " " _
                                                 & myStartDate.ToString("D") & " to " _
                                                 & myEndDate.ToString("t") & " " _
                                                 & myEndDate.ToString("d") & "."

                    End If

                ElseIf dateElements.IsAllDay Then
                    ' A bounded series adds 'until' and the UNTIL date, which is parsed by
                    ' VCalDateToVBDate and not moved into the owner's zone.
                    GetVCALDurationSummary = "Occurs " & sSummaryString & " effective " _
                                             & myStartDate.ToString("D") & " " _
                                             & "until " & PatternEndDate.ToString("D")
                Else
                    GetVCALDurationSummary = "Occurs " & sSummaryString & " effective " _
                                             & myStartDate.ToString("D") & " " _
                                             & "until " & PatternEndDate.ToString("D") & ", " _
                                             & "from " & myStartDate.ToString("t") & " " _
                                             & myStartDate.ToString("D") & " to " _
                                             & myEndDate.ToString("t") & " " _
                                             & myEndDate.ToString("d") & "."

                End If

            End If

            Return GetVCALDurationSummary

        End Function

        ''' <summary>
        ''' Pulls one parameter value out of a property line. It finds NAME=, case ignored, and
        ''' returns the text up to the next ';', or up to the next ':' when no ';' follows. Example:
        ''' 'PARTSTAT' in 'ATTENDEE;PARTSTAT=ACCEPTED;RSVP=TRUE:MAILTO:...' gives 'ACCEPTED'. When
        ''' the name is absent or no terminator follows, the result is empty.
        ''' </summary>
        Public Shared Function GetVCalMultipartPropVal(ByVal PropLine As String, ByVal PropertyName As String) As String
            Dim lPos2 As Integer
            Dim lPos1 As Integer

            GetVCalMultipartPropVal = ""
            ' An '=' is appended when missing, so both 'TZID' and 'TZID=' work as the name.
            If Right(PropertyName, 1) <> "=" Then PropertyName = PropertyName & "="
            lPos1 = InStr(PropLine, PropertyName, CompareMethod.Text)
            ' InStr returns a 1-based position, and VB's If treats any non-zero value as True.
            If lPos1 Then
                lPos2 = InStr(lPos1, PropLine, ";", CompareMethod.Text)
                ' The search for a terminator starts at the name itself; the first ';' or ':'
                ' after it ends the value.
                If lPos2 = 0 Then lPos2 = InStr(lPos1, PropLine, ":", CompareMethod.Text)
                If lPos2 Then
                    lPos1 = lPos1 + Len(PropertyName)
                    GetVCalMultipartPropVal = Mid$(PropLine, lPos1, lPos2 - lPos1)
                End If
            Else
                GetVCalMultipartPropVal = ""
            End If
        End Function

        ''' <summary>
        ''' Returns everything after the first MAILTO:, matched without regard to case. Any
        ''' parameters or text before it are dropped, and a value without MAILTO: gives an empty
        ''' string.
        ''' </summary>
        Public Shared Function GetVCalMailtoValue(ByVal PropLine As String) As String
            Dim lPos1 As Integer

            lPos1 = InStr(PropLine, "MAILTO:", CompareMethod.Text)
            GetVCalMailtoValue = ""
            If lPos1 Then
                lPos1 = lPos1 + Len("MAILTO:")
                If lPos1 Then GetVCalMailtoValue = Mid$(PropLine, lPos1)
            End If

        End Function

        ''' <summary>
        ''' Drops everything up to and including a separator made of alternating '*~' characters
        ''' followed by two CRLFs, and keeps the text after it. Without the separator, the whole
        ''' description is returned.
        ''' </summary>
        Public Shared Function GetVCalDescriptionText(ByVal DescriptionField As String) As String
            Dim sSeparator As String = "*~*~*~*~*~*~*~*~*~*" & vbCrLf & vbCrLf
            Dim lPos1 As Integer

            lPos1 = InStr(1, DescriptionField, sSeparator, CompareMethod.Text)
            If lPos1 > 0 Then
                GetVCalDescriptionText = Mid$(DescriptionField, lPos1 + Len(sSeparator))
            Else
                GetVCalDescriptionText = DescriptionField
            End If
        End Function

        ''' <summary>
        ''' Unfolds CRLF+space and CRLF+tab continuations, then turns \n into CRLF, \, into a comma
        ''' and \\ into a single backslash. An empty string is returned unchanged; Value must not be
        ''' Nothing, since .Length is read directly.
        ''' </summary>
        Public Shared Function UnEscapeVCalValue(ByVal Value As String) As String

            Dim sRet As String = Value

            If sRet.Length > 0 Then

                sRet = Replace(sRet, vbCrLf & " ", "")
                sRet = Replace(sRet, vbCrLf & vbTab, "")
                sRet = Replace(sRet, "\n", vbCrLf)
                ' Change so COMMA is returned and not the escaped equivalent.
                sRet = Replace(sRet, "\,", ",")
                sRet = Replace(sRet, "\\", "\")

            End If

            Return sRet

        End Function

        ''' <summary>
        ''' Parses an integer importance. Empty, Nothing or non-numeric text gives 0.
        ''' </summary>
        Public Shared Function ImportanceFromString(sString As String) As Integer
            Try

                ImportanceFromString = 0

                If Not String.IsNullOrEmpty(sString) Then
                    If Not Integer.TryParse(sString, ImportanceFromString) Then
                        ImportanceFromString = 0
                    End If
                End If

            Catch ex As System.Exception
                ImportanceFromString = 0
            End Try
        End Function


        ''' <summary>
        ''' Returns the parsed instance number, or -1 for empty, Nothing or non-numeric text.
        ''' GetRRULEFromStore treats -1 as 'no instance'.
        ''' </summary>
        Public Shared Function RecurInstanceFromString(sInstance As String) As Integer
            Dim RIFS As Long = -1
            Try

                If Not String.IsNullOrEmpty(sInstance) Then

                    If Not Integer.TryParse(sInstance, RIFS) Then
                        RIFS = -1
                    End If

                Else

                    RIFS = -1

                End If

            Catch ex As System.Exception
                RIFS = -1
            End Try

            Return RIFS

        End Function

        ''' <summary>
        ''' Maps the store's recurrence type to an RRULE FREQ: 0 is DAILY, 1 is WEEKLY, 2 and 3 are
        ''' MONTHLY, and 5 and 6 are YEARLY. 4 and any unknown value give an empty string.
        ''' </summary>
        Public Shared Function GetVCalFrequencyFromLong(ByVal sType As Long) As String

            GetVCalFrequencyFromLong = ""

            Select Case sType

                Case 0

                    GetVCalFrequencyFromLong = "DAILY"

                Case 1

                    GetVCalFrequencyFromLong = "WEEKLY"

                Case 2

                    GetVCalFrequencyFromLong = "MONTHLY"

                Case 3

                    GetVCalFrequencyFromLong = "MONTHLY"

                Case 5

                    GetVCalFrequencyFromLong = "YEARLY"

                Case 6

                    GetVCalFrequencyFromLong = "YEARLY"

            End Select

        End Function

        ''' <summary>
        ''' Turns a day-of-week bit mask into a BYDAY list, with bit value 1 for Sunday up to 64 for
        ''' Saturday. 62 and 65 have fixed spellings. Other masks list the set days from Sunday to
        ''' Saturday, so 10 (2+8) gives 'MO,WE'. 0 gives an empty string.
        ''' </summary>
        Public Shared Function GetVCalDaysOfWeekFromMask(ByVal DOWMask As Long) As String

            GetVCalDaysOfWeekFromMask = ""

            If DOWMask = 0 Then

                Return ""

            End If

            ' 62 is Monday to Friday and 65 is Sunday plus Saturday.
            If DOWMask = 62 Then

                GetVCalDaysOfWeekFromMask = "MO,TU,WE,TH,FR"

            ElseIf DOWMask = 65 Then

                GetVCalDaysOfWeekFromMask = "SU,SA"

            Else

                ' The bit positions passed to BitSet run from 1 to 7 for SU, MO, TU, WE, TH, FR
                ' and SA.
                GetVCalDaysOfWeekFromMask += IIf(BitSet(DOWMask, 1), "SU,", "")

                GetVCalDaysOfWeekFromMask += IIf(BitSet(DOWMask, 2), "MO,", "")

                GetVCalDaysOfWeekFromMask += IIf(BitSet(DOWMask, 3), "TU,", "")

                GetVCalDaysOfWeekFromMask += IIf(BitSet(DOWMask, 4), "WE,", "")

                GetVCalDaysOfWeekFromMask += IIf(BitSet(DOWMask, 5), "TH,", "")

                GetVCalDaysOfWeekFromMask += IIf(BitSet(DOWMask, 6), "FR,", "")

                GetVCalDaysOfWeekFromMask += IIf(BitSet(DOWMask, 7), "SA,", "")

            End If

            ' Each listed day adds a trailing comma; the last one is trimmed here.
            If Right(GetVCalDaysOfWeekFromMask, 1) = "," Then

                GetVCalDaysOfWeekFromMask = Left(GetVCalDaysOfWeekFromMask,
                                                 Len(GetVCalDaysOfWeekFromMask) - 1)
            End If
        End Function

        ''' <summary>
        ''' Tests bit position 1 to 8 of the value, where position 1 is the lowest bit. For example
        ''' BitSet(10, 2) is True and BitSet(10, 3) is False. Any other position returns False, the
        ''' function's default value.
        ''' </summary>
        Private Shared Function BitSet(ByVal ByteVal As Long,
                                       ByVal Bit As Long) As Boolean

            ' The Case labels are strings; VB converts them for comparison with the Long Bit.
            Select Case Bit

                Case "1"

                    Return ((ByteVal And 1) <> 0)

                Case "2"

                    Return ((ByteVal And 2) <> 0)

                Case "3"

                    Return ((ByteVal And 4) <> 0)

                Case "4"

                    Return ((ByteVal And 8) <> 0)

                Case "5"

                    Return ((ByteVal And 16) <> 0)

                Case "6"

                    Return ((ByteVal And 32) <> 0)

                Case "7"

                    Return ((ByteVal And 64) <> 0)

                Case "8"

                    Return ((ByteVal And 128) <> 0)

            End Select

        End Function

        ''' <summary>
        ''' Rebuilds an RRULE from one item's stored recurrence properties. Day of month, month of
        ''' year and the day mask are shifted by -GMTOffset around oGMTStartTime, so that a start
        ''' which crosses midnight takes its day with it. The result has the form
        ''' FREQ[;INTERVAL][;UNTIL or ;COUNT][;BYDAY[;BYSETPOS];WKST=SU][;BYMONTHDAY][;BYMONTH].
        ''' </summary>
        Public Shared Function GetRRULEFromStore(ByVal ItemID As String, ByRef oStoreItem As StoreItem, ByVal oGMTStartTime As Date, ByVal GMTOffset As Long, ByVal bAllDay As Boolean) As String

            ' oGMTStartTime has the new GMT offset to apply
            Dim StartDayOfMonth As Long
            Dim sDayMask As Long
            Dim Instance As Long
            Dim Interval As Long
            Dim StartMonthOfYear As Long
            Dim noEnd As Long
            Dim VCalOccurPerEndDate As Long
            Dim IPC As Long
            Dim PatternEndDate As Date
            Dim StringMask As String
            Dim VCalOccurPerEndDateStr As String

            GetRRULEFromStore = ""

            ' IPC is the stored recurrence type, in the numbering that GetVCalFrequencyFromLong
            ' maps to FREQ.
            IPC = oStoreItem.GetProperty(ItemID, "PR_BNP_RecurrenceType")
            Interval = oStoreItem.GetProperty(ItemID, "PR_BNP_RecurrenceInterval")
            sDayMask = oStoreItem.GetProperty(ItemID, "PR_BNP_RecurrenceDayOfWeekMask")
            StartDayOfMonth = oStoreItem.GetProperty(ItemID, "PR_BNP_RecurrenceDayOfMonth")
            StartMonthOfYear = oStoreItem.GetProperty(ItemID, "PR_BNP_RecurrenceMonthOfYear")
            ' A missing or non-numeric stored instance becomes -1, which means no BYSETPOS below.
            Instance = RecurInstanceFromString(oStoreItem.GetProperty(ItemID, "PR_BNP_RecurrenceInstance"))
            noEnd = oStoreItem.GetProperty(ItemID, "PR_BNP_NoEndDate")

            ' Adjust the MonthOfYear
            If StartMonthOfYear <> 0 Then

                ' For yearly-nth rules, the month goes up by one when removing the offset changes
                ' the day number of oGMTStartTime. Other timed rules use
                ' AdjustRecurrenceMonthOfYear. All-day items are not adjusted.
                If IPC = 6 Then
                    ' Cater for the date flip over that may result from the offset
                    If oGMTStartTime.AddMinutes(-GMTOffset).Day <> oGMTStartTime.Day Then

                        StartMonthOfYear += 1

                    End If

                Else

                    ' All-day items are left alone because their dates carry no time to shift.
                    If Not bAllDay Then

                        StartMonthOfYear = AppointmentItems.AdjustRecurrenceMonthOfYear(StartMonthOfYear, StartDayOfMonth, oGMTStartTime, -GMTOffset)

                    End If

                End If

            End If

            ' The day of month gets the same shift for timed items only.
            If Not bAllDay Then

                If StartDayOfMonth <> 0 Then
                    StartDayOfMonth = AppointmentItems.AdjustRecurrenceDayOfMonth(StartDayOfMonth, oGMTStartTime, -GMTOffset)
                End If

            End If


            ' The day mask is shifted for all items, all-day ones included.
            If sDayMask <> 0 Then
                sDayMask = AppointmentItems.AdjustDOWMask(sDayMask, oGMTStartTime, -GMTOffset)
            End If

            If IPC = 1 AndAlso
               sDayMask = 62 Then
                ' A weekly Monday to Friday pattern is written as a daily pattern.
                IPC = 0
                Interval = 0
            End If

            ' FREQ always comes first. An unmapped type gives 'FREQ=' with an empty value.
            GetRRULEFromStore = GetRRULEFromStore _
                & "FREQ=" & GetVCalFrequencyFromLong(IPC)

            ' INTERVAL is written only when non-zero, and never for the yearly types 5 and 6.
            If Interval <> 0 AndAlso
                (Not (IPC = 5) And
                Not (IPC = 6)) Then
                'If interval is zero do not send the element.
                GetRRULEFromStore = GetRRULEFromStore _
                    & ";" & "INTERVAL=" & Interval

            End If

            ' noEnd 0 means the series ends. COUNT is written when an occurrence count is stored;
            ' otherwise UNTIL is written with the pattern end date.
            If noEnd = 0 Then

                VCalOccurPerEndDate = oStoreItem.GetProperty(ItemID, "PR_BNP_Occurrences")
                ' The pattern end date is moved by the offset before formatting, in the same
                ' direction as the other shifts.
                PatternEndDate = CDate(oStoreItem.GetProperty(ItemID, "PR_BNP_PatternEndDate")).AddMinutes(-1 * GMTOffset)
                VCalOccurPerEndDateStr = PatternEndDate.ToString("yyyyMMdd") _
                                & "T" _
                                & PatternEndDate.ToString("HHmmss")

                ' The date is formatted as yyyyMMddTHHmmss, without a trailing Z.
                If VCalOccurPerEndDate = 0 Then
                    'Use the until parameter

                    GetRRULEFromStore = GetRRULEFromStore _
                    & ";" _
                    & "UNTIL=" _
                    & VCalOccurPerEndDateStr

                Else
                    'Use the count parameter
                    GetRRULEFromStore = GetRRULEFromStore _
                    & ";" _
                    & "COUNT=" _
                    & VCalOccurPerEndDate

                End If

            End If

            ' BYDAY appears only for a non-zero mask. Example: type 3, interval 1, no end, mask 4
            ' and instance 2 give FREQ=MONTHLY;INTERVAL=1;BYDAY=TU;BYSETPOS=2;WKST=SU.
            If sDayMask <> 0 Then
                'send instance and byday parameter

                If Instance <> -1 Then

                    StringMask = GetVCalDaysOfWeekFromMask(sDayMask)
                    If Len(StringMask) > 0 Then
                        ' Instance 5 is written as BYSETPOS=-1, meaning the last matching day of
                        ' the period.
                        If Instance = 5 Then
                            ' An instance of "last" is written as BYSETPOS=-1
                            GetRRULEFromStore = GetRRULEFromStore _
                            & ";" & "BYDAY=" _
                            & StringMask _
                            & ";" & "BYSETPOS=-1"

                        Else

                            GetRRULEFromStore = GetRRULEFromStore _
                                       & ";" & "BYDAY=" _
                                       & StringMask

                            If Instance <> 0 Then

                                ' Only add BYSETPOS if it is non-zero
                                GetRRULEFromStore = GetRRULEFromStore _
                                      & ";" & "BYSETPOS=" _
                                      & Instance

                            End If

                        End If

                        ' WKST=SU follows every BYDAY written here, whether or not BYSETPOS was
                        ' added.
                        GetRRULEFromStore = GetRRULEFromStore & ";" & "WKST=SU"

                    End If

                Else
                    ' With no stored instance, only BYDAY and WKST are written.
                    StringMask = GetVCalDaysOfWeekFromMask(sDayMask)

                    If Len(StringMask) > 0 Then

                        GetRRULEFromStore = GetRRULEFromStore _
                        & ";" & "BYDAY=" _
                        & StringMask

                        GetRRULEFromStore = GetRRULEFromStore & ";" & "WKST=SU"

                    End If
                End If
            End If

            ' BYMONTHDAY is written only for the by-date types 2 and 5.
            If (IPC = 2 Or IPC = 5) AndAlso
                StartDayOfMonth <> 0 Then

                GetRRULEFromStore = GetRRULEFromStore _
                & ";" & "BYMONTHDAY=" & StartDayOfMonth

            End If

            ' BYMONTH is written only for the yearly types 5 and 6.
            If (IPC = 5 Or IPC = 6) AndAlso
                StartMonthOfYear <> 0 Then

                GetRRULEFromStore = GetRRULEFromStore _
                & ";" & "BYMONTH=" & StartMonthOfYear

            End If

        End Function

        ''' <summary>
        ''' Gives the owner's standard-time offset with the sign reversed, so a zone at +60 gives
        ''' -60, through the ByRef argument. It returns False and leaves the argument unchanged when
        ''' the owner's zone cannot be found.
        ''' </summary>
        Public Shared Function GetIndexTimeZoneOffset(ByVal sPostoffice As String,
                                                      ByVal sMailbox As String,
                                                      ByRef UserStandardUTCOffset As Integer) As Boolean

            Dim bResult = True

            Dim sUserTimeZone As InteropTimeZoneInfo = Nothing

            sUserTimeZone = AppointmentItems.GetUserTimeZone(sPostoffice, sMailbox)

            ' Obtain the Standard time offset
            If sUserTimeZone IsNot Nothing Then

                ' StandardUtcOffset ignores daylight saving, so the value is the same all year.
                UserStandardUTCOffset = -1 * sUserTimeZone.StandardUtcOffset.TotalMinutes

            Else
                bResult = False
            End If

            Return bResult

        End Function

        ''' <summary>
        ''' Parses an RRULE and writes the store's recurrence properties: type, interval, instance,
        ''' end flag, occurrence count, day of month, day mask, month, pattern start and pattern
        ''' end. Types follow GetVCalFrequencyFromLong's numbering, with 3 and 6 chosen when
        ''' BYSETPOS is present.
        ''' </summary>
        Private Shared Function SetRecurPropsFromRRule(ByRef oStoreItem As StoreItem, ByVal ItemID As String, ByVal RRule As String, ByRef UTCStartDate As DateTime, oUserTimezone As InteropTimeZoneInfo) As Long

            Dim oFreeBusy As AppointmentItems
            Dim RVal() As String
            Dim RField() As String
            Dim NoEnd As Boolean
            Dim iOffset As Integer = 0
            Dim TT1 As Integer
            Dim RecurDayOfMonth As Long
            Dim RecurDOWMask As Long
            Dim RecurInstance As Long
            Dim RecurInterval As Long
            Dim RecurMonthOfYear As Long
            Dim oStartDate As Date
            Dim RecurCount As Long
            Dim FreqType As Long
            Dim RecurPatternEndDate As Date
            Dim RecurByDay As String
            Dim RecurByMonth As String
            Dim RecurByMonthDay As String
            Dim RecurByInstance As String
            Dim RecurByCount As String
            Dim TT8 As Long
            Dim RecurByFreq As String
            Dim RecurByInterval As String
            Dim RecurFType As String
            Dim RecurByDOW As String
            Dim RecurFThis As String
            Dim RecurPatternEndDateStr As String
            Dim strWKST As String
            Dim iPatternStartDateOffset As Integer = 0
            Dim sPatternStartDate As Date

            ' iOffset is the owner's current offset and iPatternStartDateOffset the standard-time
            ' offset. Both stay 0 when no zone is given.
            If oUserTimezone IsNot Nothing Then
                iOffset = CInt(oUserTimezone.CurrentUtcOffset.TotalMinutes)
                iPatternStartDateOffset = CInt(oUserTimezone.StandardUtcOffset.TotalMinutes)
            End If

            ' From here on any failing statement is skipped and the next one runs, so a malformed
            ' rule part leaves the item partly written.
            On Error Resume Next
            RecurByFreq = ""
            RecurByCount = ""
            RecurByInterval = ""
            RecurByDay = ""
            strWKST = ""
            RecurByMonthDay = ""
            RecurByMonth = ""
            RecurByInstance = ""
            RecurPatternEndDateStr = ""
            RField = Nothing
            RecurByDOW = ""
            RVal = Nothing
            RecurFType = ""
            RecurFThis = ""
            FreqType = 0
            RecurInterval = 0
            RecurInstance = 0
            RecurCount = 0
            RecurDOWMask = 0
            RecurDayOfMonth = 0
            RecurMonthOfYear = 0
            NoEnd = False

            ' The same name/value split on ';' and '=' as in GetVCALDurationSummary.
            RField = Split(RRule, ";")
            For TT1 = 0 To UBound(RField)
                RecurByDOW = RField(TT1)
                RVal = Split(RecurByDOW, "=")
                RecurFType = RVal(0)
                RecurFThis = RVal(1)

                Select Case UCase(RecurFType)

                    Case "FREQ"

                        RecurByFreq = UCase(RecurFThis)

                    Case "INTERVAL"

                        RecurInterval = RecurFThis

                    Case "COUNT"

                        RecurByCount = RecurFThis

                    Case "BYDAY"

                        RecurByDay = RecurFThis

                    Case "BYSETPOS"

                        ' Applies to monthly by nth or day pattern
                        ' and also to yearly by DOW of month 
                        ' e.g "1st Tuesday of March"
                        RecurByInstance = RecurFThis

                    Case "UNTIL"

                        RecurPatternEndDateStr = RecurFThis

                    Case "BYMONTHDAY"

                        ' Applies to monthly by day pattern
                        RecurByMonthDay = RecurFThis

                    Case "BYMONTH"

                        ' Applies to yearly by day of month pattern
                        RecurByMonth = RecurFThis

                    Case "WKST"

                        strWKST = RecurFThis

                End Select

            Next
            ' A non-zero BYSETPOS later selects the nth types 3 and 6.
            If Len(RecurByInstance) > 0 Then

                RecurInstance = CLng(RecurByInstance)

            End If

            ' COUNT sets the count, and UNTIL is still read when both are present, so the count
            ' and the pattern end date can both be stored.
            If Len(RecurByCount) > 0 Then

                RecurCount = CLng(RecurByCount)
                NoEnd = False

                If Len(RecurPatternEndDateStr) > 0 Then
                    NoEnd = False
                    RecurPatternEndDate = modTime.VCalDateToVBDate(RecurPatternEndDateStr)
                End If

            ElseIf Len(RecurPatternEndDateStr) > 0 Then

                NoEnd = False
                RecurPatternEndDate = modTime.VCalDateToVBDate(RecurPatternEndDateStr)

            Else

                NoEnd = True
            End If

            ' A Monday-to-Friday BYDAY sets type 1 before FREQ is looked at; the FREQ branches
            ' below replace it.
            If Len(RecurByDay) > 0 Then

                RecurDOWMask = GetVCalDOWMaskFromString(RecurByDay)

                If RecurDOWMask = 62 Then

                    FreqType = 1

                End If

            End If

            ' Each FREQ value sets the type explicitly, so the value set from BYDAY above only
            ' survives when FREQ is none of the four.
            If RecurByFreq = "DAILY" Then

                FreqType = 0
                ' Daily on weekdays is stored as type 1 with interval 0, the reverse of
                ' GetRRULEFromStore, which writes a weekly Monday-to-Friday mask as daily.
                If RecurDOWMask = 62 Then

                    ' Every weekday
                    FreqType = 1
                    RecurInterval = 0

                End If

            ElseIf RecurByFreq = "WEEKLY" Then

                FreqType = 1

            ElseIf RecurByFreq = "MONTHLY" Then

                ' Monthly by date is type 2; with BYSETPOS it becomes monthly nth, type 3.
                FreqType = 2
                If RecurInstance <> 0 Then

                    FreqType = 3

                End If

            ElseIf RecurByFreq = "YEARLY" Then

                FreqType = 5
                If RecurInstance <> 0 Then

                    FreqType = 6

                End If

            End If

            ' BYMONTHDAY and BYMONTH are converted with CLng; under On Error Resume Next a
            ' non-numeric value leaves them 0.
            If Len(RecurByMonthDay) > 0 Then

                RecurDayOfMonth = CLng(RecurByMonthDay)

            End If

            If Len(RecurByMonth) > 0 Then

                RecurMonthOfYear = CLng(RecurByMonth)

            End If

            ' The item is marked recurring before the pattern fields are written.
            oStoreItem.SetProperty(ItemID, "PR_BNP_IsRecurring", True)
            oStoreItem.SetProperty(ItemID, "PR_BNP_RecurrenceType", FreqType)
            oStoreItem.SetProperty(ItemID, "PR_BNP_RecurrenceInterval", RecurInterval)
            ' The instance property is written only for a non-zero BYSETPOS, so an earlier value
            ' on the item stays otherwise.
            If RecurInstance <> 0 Then

                oStoreItem.SetProperty(ItemID, "PR_BNP_RecurrenceInstance", RecurInstance)

            End If

            ' NoEnd is True only when the rule has neither COUNT nor UNTIL.
            oStoreItem.SetProperty(ItemID, "PR_BNP_NoEndDate", NoEnd)
            oStoreItem.SetProperty(ItemID, "PR_BNP_Occurrences", RecurCount)
            oStoreItem.SetProperty(ItemID, "PR_BNP_RecurrenceDayOfMonth", RecurDayOfMonth)
            oFreeBusy = New AppointmentItems

            ' The start is moved into the owner's current zone before the day mask is adjusted, so
            ' a weekday that crosses midnight moves with it.
            oStartDate = UTCStartDate.AddMinutes(iOffset)
            ' Adjust the day of week mask for a date flip over caused by the offset.
            RecurDOWMask = oFreeBusy.AdjustDOWMask(RecurDOWMask, oStartDate, iOffset)

            oStoreItem.SetProperty(ItemID, "PR_BNP_RecurrenceDayOfWeekMask", RecurDOWMask)

            If RecurMonthOfYear <> 0 Then
                oStoreItem.SetProperty(ItemID, "PR_BNP_RecurrenceMonthOfYear", RecurMonthOfYear)
            End If

            ' The pattern start date is stored in UTC
            If Not IsNothing(oStartDate) Then

                ' The pattern start is the local start minus the standard offset, tagged as UTC.
                ' Example: a 23:30 UTC start with a current offset of +120 and a standard offset
                ' of +60 becomes 01:30 local, and 00:30 is stored.
                sPatternStartDate = oStartDate.AddMinutes(-1 * iPatternStartDateOffset)
                sPatternStartDate = DateTime.SpecifyKind(sPatternStartDate, DateTimeKind.Utc)
                oStoreItem.SetProperty(ItemID, "PR_BNP_PatternStartDate", sPatternStartDate)

            End If

            If Len(RecurPatternEndDateStr) > 0 Then
                ' ToUniversalTime treats a value of Unspecified or Local kind as machine-local
                ' time when converting it.
                oStoreItem.SetProperty(ItemID, "PR_BNP_PatternEndDate", RecurPatternEndDate.ToUniversalTime())

            End If

            Return TT8

        End Function

        ''' <summary>
        ''' Regex-based reader that returns the raw text of the first matching property without
        ''' parsing the calendar. The name plus any name=value parameters up to ':' is matched
        ''' anywhere, without regard to case. The value runs to the next line that starts a
        ''' property, so folded continuation lines stay inside it. QP soft line breaks are removed
        ''' when the parameters declare quoted-printable encoding, and bUnEscape unfolds and
        ''' unescapes the result.
        ''' </summary>
        Public Shared Function GetVCALPropertyValue(ByVal VCalendar As String, ByVal PropertyName As String, Optional ByVal ExcludePropertySection As String = "", Optional ByVal bUnEscape As Boolean = False) As String
            ' Return the first value of the property in question
            Dim sRet = ""
            Dim ispNewLinePos As Integer = -1
            Dim s As String = ""
            Dim spNewLinePos As Integer = -1
            Dim bQuotedPrintableDecode As Boolean = False
            Dim sExcludedSectionStart As Integer = 0
            Dim sExcludedSectionEnd As Integer = 0

            ' The line ending is judged from the first line: CRLF when it ends in CR LF, LF
            ' otherwise. It is used only when removing QP soft breaks.
            Dim regex As New Regex("^.*\r\n")
            Dim match = regex.Match(VCalendar)
            Dim NewLine As String = vbCrLf
            If match.Success Then
                NewLine = vbCrLf
            Else
                NewLine = vbLf
            End If

            ' The named excluded section, for example VALARM, is cut out first so its copy of the
            ' property cannot match. Only the first such section is removed, and its END line must
            ' be followed by CRLF.
            If ExcludePropertySection.Length > 0 AndAlso VCalendar.Length > 12 Then

                ' Remove the excluded section so that its values are not matched.
                sExcludedSectionStart = VCalendar.IndexOf(vbCrLf & "BEGIN:" & ExcludePropertySection, 1, VCalendar.Length - 1, StringComparison.InvariantCultureIgnoreCase)
                If sExcludedSectionStart >= 0 Then
                    sExcludedSectionEnd = VCalendar.IndexOf(vbCrLf & "END:" & ExcludePropertySection & vbCrLf, sExcludedSectionStart, VCalendar.Length - sExcludedSectionStart, StringComparison.InvariantCultureIgnoreCase)
                    If sExcludedSectionEnd > sExcludedSectionStart Then

                        sExcludedSectionEnd += Len(vbCrLf & "END:" & ExcludePropertySection & vbCrLf)
                        VCalendar = VCalendar.Remove(sExcludedSectionStart, sExcludedSectionEnd - sExcludedSectionStart)

                    End If

                End If

            End If


            ' For DESCRIPTION the pattern matches 'DESCRIPTION:' and 'DESCRIPTION;LANGUAGE=en:';
            ' parameter values may not contain ';', ':' or '='.
            s = PropertyName & "(;[^;:=]*=[^;:=]*)*:"

            ' IgnoreCase lets lower-case or mixed-case property names in the text match too.
            Dim oRegEx As New Regex(s, RegexOptions.IgnoreCase)
            Dim oMatchCollection = oRegEx.Matches(VCalendar)

            ' Take the first match
            For i As Integer = 0 To oMatchCollection.Count - 1

                ' Each candidate is tried in document order until one has a following property
                ' line.
                Dim lastMatch = oMatchCollection(i)

                ' The encoding flag is taken from the candidate's parameters, so it describes this
                ' same line.
                bQuotedPrintableDecode = lastMatch.Value.IndexOf(";ENCODING=QUOTED-PRINTABLE", StringComparison.OrdinalIgnoreCase) > 0

                ' The match end plus one is the 1-based position of the first value character,
                ' which is what Mid$ below expects. Used as a 0-based start for the next regex, it
                ' begins one character later, which is harmless because a value cannot start a new
                ' line.
                spNewLinePos = lastMatch.Index + lastMatch.Length + 1

                ' search for the start of the next property
                Dim rgxmatch2 As New Regex("\n[^;:=\n\s]+(;[^;:=]*=[^;:=]*)*:", RegexOptions.IgnoreCase)
                ' A following property line is a newline, a name without ';', ':', '=' or
                ' whitespace, optional parameters, and ':'. A folded line starts with whitespace,
                ' so it is not matched and stays part of the value.
                Dim result = rgxmatch2.Match(VCalendar, spNewLinePos)
                If result.Success Then

                    ispNewLinePos = result.Index

                End If

                ' With CRLF endings, the length ispNewLinePos - spNewLinePos stops just before the
                ' CR, so the value excludes the line break. A candidate with no following property
                ' line is passed over, and sRet stays empty if none qualifies.
                If ispNewLinePos > -1 Then

                    sRet = Mid$(VCalendar, spNewLinePos, ispNewLinePos - spNewLinePos)

                    Exit For

                End If

            Next

            If bQuotedPrintableDecode Then

                ' Soft line breaks, an '=' before the line end, are removed; the text itself stays
                ' QP-encoded.
                sRet = sRet.Replace("=" & NewLine, "")

            End If

            ' Unescaping is optional because some callers still need the escaped text.
            If bUnEscape Then

                sRet = UnEscapeVCalValue(sRet)

            End If

            Return sRet

        End Function



        ''' <summary>
        ''' Prepares a value for writing. Line breaks are normalised to CRLF and written as the two
        ''' characters \n, and a CRLF plus space is inserted every 75 counted positions. A CRLF is
        ''' one step of the loop, so it counts once even though it becomes two characters.
        ''' Continuation lines hold the space plus 74 characters. A lone CR is dropped.
        ''' </summary>
        Public Shared Function PerformLineFolding(ByVal OriginalLine As String) As String

            Dim CharCount As Integer
            Dim TotalCharCount As Integer
            Dim CharIndex As Integer
            Dim TempLine1 As String
            Dim TempLine As String = ""

            TempLine1 = ""
            CharIndex = 0
            CharCount = 0
            ' Turning CRLF into LF and then every LF into CRLF makes both CRLF and bare LF input
            ' come out as CRLF, without doubling.
            TempLine1 = Replace(OriginalLine, vbCrLf, vbLf)
            TempLine1 = Replace(TempLine1, vbLf, vbCrLf)

            ' TotalCharCount holds the total number of characters in the string to process
            TotalCharCount = TempLine1.Length

            ' CharCount counts positions on the current output line, starting at 0.
            CharCount = CharIndex
            ' Each pass consumes one input character, or two for a CRLF.
            Do While CharIndex < TotalCharCount

                ' Once the line reaches the maximum length start a new line
                ' beginning with a space to comply with the folding rules.
                If CharCount = MAX_LINE_CHARS Then

                    TempLine = TempLine & vbCrLf
                    TempLine = TempLine & " "

                    ' Newlines are written as \n as described by RFC2445 in 4.1.7.2.
                    If TempLine1(CharIndex) = ControlChars.Cr Then

                        If CharIndex + 1 < TempLine1.Length AndAlso TempLine1(CharIndex + 1) = ControlChars.Lf Then

                            TempLine = TempLine & "\n"
                            CharIndex = CharIndex + 1

                        End If

                    Else
                        ' Write the char unchanged
                        TempLine = TempLine & TempLine1(CharIndex)

                    End If

                    ' Reset the char count
                    CharCount = 1

                ElseIf TempLine1(CharIndex) = ControlChars.Cr Then

                    ' Replace the crlf sequence with the \n representation.
                    If CharIndex + 1 < TempLine1.Length AndAlso TempLine1(CharIndex + 1) = ControlChars.Lf Then

                        ' A CRLF becomes the two characters \n, and the index skips the LF.
                        TempLine = TempLine & "\n"
                        ' Skip over the lf
                        CharIndex = CharIndex + 1

                    End If

                Else
                    ' Write the char unchanged
                    TempLine = TempLine & TempLine1(CharIndex)

                End If

                ' After a fold the counter was set to 1 for the leading space; this increment then
                ' counts the character written with it.
                CharCount += 1

                ' Move onto the next char.
                CharIndex += 1

            Loop

            Return TempLine

        End Function

        ''' <summary>
        ''' Removes folding breaks of only one kind. When any CRLF+tab exists, those are removed and
        ''' CRLF+space sequences stay; otherwise the CRLF+space sequences are removed.
        ''' </summary>
        Public Shared Function PerformLineUnFolding(ByVal DataString As String) As String

            ' Remove the folding crlf sequences
            If InStr(DataString, vbCrLf & vbTab) Then

                Return DataString.Replace(vbCrLf & vbTab, "")

            End If

            Return DataString.Replace(vbCrLf & " ", "")

        End Function

        ''' <summary>
        ''' Breaks over-long lines of quoted-printable text with soft line breaks, '=' plus CRLF, at
        ''' LineLength, or at 75 when LineLength is 0. The four characters before each break are
        ''' checked for '=', so the break moves in front of an escape such as =XX instead of landing
        ''' inside it.
        ''' </summary>
        Public Shared Function PerformLineFoldingQP(ByVal QPString As String, Optional ByVal LineLength As Integer = 0) As String

            Dim Line() As String
            Dim CharCount As Integer
            Dim LineLoopCount As Integer

            If LineLength = 0 Then

                LineLength = MAX_LINE_CHARS

            End If

            ' Lines already broken by CRLF are handled one at a time and joined with CRLF at the
            ' end.
            Line = Split(QPString, vbCrLf)

            For LineLoopCount = 0 To UBound(Line)

                Dim TempChar As String
                CharCount = Len(Line(LineLoopCount))
                ' Only lines longer than LineLength are changed.
                If CharCount > LineLength Then

                    Dim q As Integer
                    Dim CrLfPos As Integer

                    q = LineLength
                    Dim strLine As String = Line(LineLoopCount)

                    ' q is the 1-based position of the next planned break.
                    Do While q <= CharCount

                        ' Example: LineLength 75 with an '=' at position 73. The window covers 72
                        ' to 75, CrLfPos is 2, the break goes before position 73, and q moves on
                        ' by 75 - (4 - 2) = 73.
                        TempChar = Mid$(strLine, q - NUM_CHARS_TO_INSPECT + 1, NUM_CHARS_TO_INSPECT)
                        CrLfPos = InStr(TempChar, "=")

                        If CrLfPos > 0 Then

                            ' The break is written as '=' plus a lone CR, two characters that
                            ' CharCount accounts for.
                            strLine = Left$(strLine, CInt(q - NUM_CHARS_TO_INSPECT + CrLfPos - 1)) & "=" & vbCr & Mid$(strLine, CInt(q - NUM_CHARS_TO_INSPECT + CrLfPos))
                            CharCount = CharCount + 2
                            q = q + (LineLength - (NUM_CHARS_TO_INSPECT - CrLfPos))

                        Else
                            ' Without an '=' in the window, the break goes before position q and q
                            ' moves on by LineLength + 1.
                            If Mid$(strLine, CInt(q + 1)) <> "=" Then
                                strLine = Left$(strLine, q - 1) & "=" & vbCr & Mid$(strLine, q)
                                CharCount = CharCount + 2
                                q = q + LineLength + 1
                            End If
                        End If
                    Loop

                    Line(LineLoopCount) = strLine
                    ' The lone CR markers become CRLF only after the line is finished, so the
                    ' position arithmetic above only ever sees one character per marker.
                    Line(LineLoopCount) = Replace(Line(LineLoopCount), vbCr, vbCrLf)

                End If
            Next

            ' The untouched and the folded lines are joined back with CRLF.
            PerformLineFoldingQP = Join(Line, vbCrLf)

        End Function

        ''' <summary>
        ''' Swaps the first VTIMEZONE block for NewTimeZone. The text is kept through the CRLF
        ''' before BEGIN:VTIMEZONE and resumes after the CRLF that ends END:VTIMEZONE, so
        ''' NewTimeZone should end with its own CRLF. When either marker is missing, or the first
        ''' END comes before the first BEGIN, the input is returned unchanged.
        ''' </summary>
        Public Shared Function ReplaceVCALTimezoneValue(ByVal VCAL As String, ByVal NewTimeZone As String) As String
            ' Returns the passed VCAL with the timezone section replaced

            Dim StartPos As Integer = 0
            Dim EndPos As Integer = 0

            ReplaceVCALTimezoneValue = ""
            ' Both markers must be whole lines with CRLF on each side to be found.
            StartPos = VCAL.IndexOf(vbCrLf & "BEGIN:VTIMEZONE" & vbCrLf)
            EndPos = VCAL.IndexOf(vbCrLf & "END:VTIMEZONE" & vbCrLf)

            ' The block must begin before it ends for the replacement to take place.
            If StartPos >= 0 And EndPos > StartPos Then

                ReplaceVCALTimezoneValue = VCAL.Substring(0, StartPos + Len(vbCrLf)) _
                    & NewTimeZone _
                    & VCAL.Substring(EndPos + Len(vbCrLf & "END:VTIMEZONE" & vbCrLf))

            Else

                ReplaceVCALTimezoneValue = VCAL

            End If
        End Function

        ''' <summary>
        ''' Sets one property on the master and, unless ExcludeVAlarmMatch is set, on every VALARM
        ''' section found in the calendar too. PropertyQualifier may carry parameters, as in
        ''' 'NAME;PARAM=X'; only the name selects the property. With PreserveAttributes the
        ''' qualifier's parameters become the new attributes; otherwise NewAttributes is used. The
        ''' result is False only if the master update throws.
        ''' </summary>
        Public Shared Function ReplaceVCALPropertyValue(ByVal oVCalendar As PriraTo.DAVLIB.VCalendar, ByVal PropertyQualifier As String, ByVal PropertyValue As String, Optional ByVal EnableLineFolding As Boolean = False, Optional ByVal QPEncoded As Boolean = False, Optional ByVal ExcludeVAlarmMatch As Boolean = False, Optional ByVal PreserveAttributes As Boolean = False, Optional ByVal NewAttributes As String = "") As Boolean

            ReplaceVCALPropertyValue = True
            Try

                ' Separate the property name and the attributes in the PropertyQualifier
                Dim vprop As New VDataValueProperties(PropertyQualifier)

                ' When the qualifier has no parameters, PreserveAttributes keeps whatever
                ' NewAttributes the caller passed.
                If PreserveAttributes Then

                    If vprop.Attributes IsNot Nothing Then
                        NewAttributes = vprop.Attributes
                    End If

                ElseIf String.IsNullOrEmpty(NewAttributes) Then

                    NewAttributes = String.Empty

                End If

                ' The master gets the value first; the alarm updates that follow have their own
                ' error handling, so a failure there does not change the result.
                oVCalendar.Master.SetValue(vprop.Label,
                                           PropertyValue,
                                           NewAttributes,
                                           True)

                ' Alarm failures are swallowed and leave the master's new value in place.
                If Not ExcludeVAlarmMatch Then
                    Try

                        For Each alarm In oVCalendar.GetSectionsMatching("VALARM")
                            alarm.Value.SetValue(vprop.Label,
                                              PropertyValue,
                                              NewAttributes,
                                              True)
                        Next

                    Catch ex As System.Exception
                    End Try

                End If

            Catch ex As System.Exception
                ReplaceVCALPropertyValue = False
            End Try

        End Function

        ''' <summary>
        ''' Parses the text, updates it through the calendar overload and serialises it again. Any
        ''' failure returns the input text unchanged.
        ''' </summary>
        Public Shared Function ReplaceVCALPropertyValue(ByVal VCalendar As String, ByVal PropertyQualifier As String, ByVal PropertyValue As String, Optional ByVal EnableLineFolding As Boolean = False, Optional ByVal QPEncoded As Boolean = False, Optional ByVal ExcludeVAlarmMatch As Boolean = False, Optional ByVal PreserveAttributes As Boolean = False, Optional ByVal NewAttributes As String = "") As String

            Dim oVCalendar As New PriraTo.DAVLIB.VCalendar

            Try

                oVCalendar.Load(VCalendar)
                oVCalendar.ParseSections(True, False, "VEVENT")

                ReplaceVCALPropertyValue(oVCalendar, PropertyQualifier, PropertyValue, EnableLineFolding, QPEncoded, ExcludeVAlarmMatch, PreserveAttributes, NewAttributes)

                Return oVCalendar.Serialise()

            Catch ex As System.Exception
                ' Return Original.
                Return VCalendar
            End Try

        End Function

        ''' <summary>
        ''' Removes the named property from the master, passing the qualifier's parameter text along
        ''' with the name to RemoveValue. Errors are swallowed.
        ''' </summary>
        Public Shared Function ClearVCALProperty(ByVal oVCalendar As PriraTo.DAVLIB.VCalendar, ByVal PropertyQualifier As String, Optional ByVal ExcludeVAlarmMatch As Boolean = False) As Boolean

            ClearVCALProperty = True
            Try

                ' Separate the property name and the attributes in the PropertyQualifier
                Dim vprop As New VDataValueProperties(PropertyQualifier)
                ' VDataValueProperties splits 'NAME;params' at the first ';'; without a ';' the
                ' attributes are Nothing.
                oVCalendar.Master.RemoveValue(vprop.Label, vprop.Attributes)

                If Not ExcludeVAlarmMatch Then
                    Try

                        For Each alarm In oVCalendar.GetSectionsMatching("VALARM")
                            oVCalendar.Master.RemoveValue(vprop.Label, vprop.Attributes)
                        Next

                    Catch ex As System.Exception
                    End Try

                End If

            Catch ex As System.Exception
                ClearVCALProperty = True
            End Try

        End Function

        ''' <summary>
        ''' Parses, clears through the calendar overload and serialises again. Any failure returns
        ''' the input text unchanged.
        ''' </summary>
        Public Shared Function ClearVCALProperty(ByVal VCalendar As String, ByVal PropertyQualifier As String, Optional ByVal ExcludeVAlarmMatch As Boolean = False) As String

            Dim oVCalendar As New PriraTo.DAVLIB.VCalendar

            Try

                oVCalendar.Load(VCalendar)
                oVCalendar.ParseSections(True, False, "VEVENT")

                ClearVCALProperty(oVCalendar, PropertyQualifier, ExcludeVAlarmMatch)

                Return oVCalendar.Serialise()

            Catch ex As System.Exception
                ' Return Original.
                Return VCalendar
            End Try

        End Function

        ''' <summary>
        ''' Joins the lower-cased MAILTO addresses of all master ATTENDEE values with ';'. Attendees
        ''' without MAILTO are skipped, and with no attendees the result is an empty string.
        ''' </summary>
        Public Shared Function GetAttendeeEmailAddresses(ByVal oVCalendar As PriraTo.DAVLIB.VCalendar) As String

            Dim sAttendees = String.Empty

            ' Each entry's Value is the property object, and its own Value is the text, which is
            ' why .Value appears twice.
            Dim attendees = oVCalendar.Master.GetValuesMatching("ATTENDEE")
            For Each attendee In attendees

                ' Lower-casing happens before extraction, so the MAILTO search and the address
                ' both come out in lower case.
                Dim sAddress As String = GetVCalMailtoValue(attendee.Value.Value.ToLowerInvariant)

                If Not String.IsNullOrEmpty(sAddress) Then

                    If String.IsNullOrEmpty(sAttendees) Then

                        sAttendees = sAddress

                    Else

                        sAttendees += ";" & sAddress

                    End If

                End If
            Next

            Return sAttendees

        End Function

        ''' <summary>
        ''' Returns 1 when GetSectionsMatching finds at least one VALARM in the calendar and 0
        ''' otherwise. Only whether an alarm exists matters, not what it contains.
        ''' </summary>
        Public Shared Function GetVCALReminderSetStatus(ByVal oVCalendar As PriraTo.DAVLIB.VCalendar) As Integer
            ' Obtain the reminder status.
            Dim VALARM = oVCalendar.GetSectionsMatching("VALARM")
            Dim iReminderSet = 0 ' Assume reminder is not set.

            If VALARM IsNot Nothing AndAlso
               VALARM.Count > 0 Then

                iReminderSet = 1 ' reminder is set

            End If

            Return iReminderSet

        End Function

        ''' <summary>
        ''' Copies the master event's fields into one item's store properties: UID, subject, body,
        ''' location, organiser, attendees and class, the all-day flag, UTC start and end, the
        ''' reminder, and recurrence.
        ''' </summary>
        Public Shared Function SetAppointmentPropsFromVCalendar(ByRef oStoreItem As StoreItem,
                                                                ByVal ItemID As String,
                                                                ByVal oVCalendar As PriraTo.DAVLIB.VCalendar,
                                                                Optional ByVal UpdateSubject As Boolean = True,
                                                                Optional ByVal GMTOffset As Long = 0) As Long

            ' Each property write is attempted even if an earlier one failed, so the item may end
            ' up partly updated.
            On Error Resume Next

            ' The event UID is stored separately from the item id, which lets callers find the
            ' item by APPOINTMENTUID.
            oStoreItem.SetProperty(ItemID, "PR_BNP_AppointmentUID", oVCalendar.Master.GetStringValue("UID"))
            Dim sSummary As String = oVCalendar.Master.GetStringValue("SUMMARY")
            If UpdateSubject Then
                ' The subject is stored MIME-header encoded as UTF-8; body and location use the
                ' encoder's default arguments.
                oStoreItem.SetProperty(ItemID, "PR_SUBJECT", TransferEncoding.EncodeMIMEHeader(sSummary, "UTF-8", False, False))
            End If

            Dim XBody = GetVCalDescriptionText(oVCalendar.Master.GetStringValue("SUMMARY"))
            oStoreItem.SetProperty(ItemID, "PR_BODY", TransferEncoding.EncodeMIMEHeader(XBody))

            ' LOCATION is read through GetStringValue and stored header-encoded.
            Dim XLocation = oVCalendar.Master.GetStringValue("LOCATION")
            oStoreItem.SetProperty(ItemID, "PR_LOCATION", TransferEncoding.EncodeMIMEHeader(XLocation))

            Dim sOrganiserLine = oVCalendar.Master.GetStringValue("ORGANIZER")
            Dim sOrganiserEmailAddress = GetVCalMailtoValue(sOrganiserLine)

            ' Set the sender details. We match on email and not name so that we can also track
            ' received invitations in the calendar.
            oStoreItem.SetProperty(ItemID, "PR_SENT_REPRESENTING_NAME", sOrganiserEmailAddress)
            oStoreItem.SetProperty(ItemID, "PR_SENT_REPRESENTING_EMAIL_ADDRESS", sOrganiserEmailAddress)

            ' Attendees, one line per attendee
            Dim sAttendees = GetAttendeeEmailAddresses(oVCalendar)

            ' There will only be a value for attendees here if this is a meeting
            ' otherwise, it is most likely a personal appointment item.
            If Not sAttendees Is Nothing Then

                oStoreItem.SetProperty(ItemID, "PR_ATTENDEES", sAttendees)
                oStoreItem.SetProperty(ItemID, "PR_CLASS", "APPOINTMENT.MEETING")

            Else

                oStoreItem.SetProperty(ItemID, "PR_CLASS", "APPOINTMENT.PERSONAL")

            End If


            ' The all-day flag starts False and is raised by DTSTART's parameters or by the X-
            ' all-day property.
            Dim bIsAllDayEvent = False

            Dim StartDateElements As New PriraTo.DAVLIB.DateElements
            Dim EndDateElements As New PriraTo.DAVLIB.DateElements

            Dim vStartDate = oVCalendar.Master.GetValue("DTSTART")
            Dim vEndDate = oVCalendar.Master.GetValue("DTEND")

            If vStartDate IsNot Nothing Then
                If ParseDate(StartDateElements,
                               vStartDate,
                               oVCalendar,
                               True) Then

                    ' DTSTART parameter text that contains DATE, such as VALUE=DATE, marks the
                    ' event all-day.
                    bIsAllDayEvent = vStartDate.Attributes IsNot Nothing AndAlso vStartDate.Attributes.Contains("DATE")

                End If
            End If


            ' An absent DTEND leaves EndDateElements as newly constructed; only a DTEND that fails
            ' to parse gets the one-hour default.
            If vEndDate IsNot Nothing Then

                If Not ParseDate(EndDateElements,
                                 vEndDate,
                                 oVCalendar,
                                 True) Then

                    ' Provide default 1 hour if the end date cannot be parsed.
                    EndDateElements.value = StartDateElements.value.AddHours(1)

                End If

            End If

            ' The X- all-day property is consulted only when DTSTART did not already mark the
            ' event all-day; BoolFromString interprets its text.
            If Not bIsAllDayEvent Then

                Dim sIsAllDay As String = oVCalendar.Master.GetStringValue("X-MICROSOFT-CDO-ALLDAYEVENT")
                If Not String.IsNullOrEmpty(sIsAllDay) Then

                    bIsAllDayEvent = BoolFromString(sIsAllDay)

                End If

            End If
            ' The flag is stored before the dates so that readers of the item see both together.
            oStoreItem.SetProperty(ItemID, "PR_BNP_AllDayEvent", bIsAllDayEvent)

            ' Start and end are stored through GetUniversalTime of their parsed elements.
            oStoreItem.SetProperty(ItemID, "PR_START_DATE", StartDateElements.GetUniversalTime)
            oStoreItem.SetProperty(ItemID, "PR_END_DATE", EndDateElements.GetUniversalTime)

            ' Reminder minutes are stored only when an alarm exists. The value is
            ' GetVCALReminderMinutes' signed result as text, for example '-15' for TRIGGER:-PT15M.
            Dim iReminderSet As Long = GetVCALReminderSetStatus(oVCalendar)

            ' The minutes come from the first VALARM under the master section.
            Dim iReminderMins As String = CStr(GetVCALReminderMinutes(oVCalendar.Master))

            oStoreItem.SetProperty(ItemID, "PR_BNP_ReminderSet", iReminderSet)
            If iReminderSet = 1 Then
                oStoreItem.SetProperty(ItemID, "PR_BNP_ReminderMinutesBeforeStart", iReminderMins)
            End If

            Dim sRRULE As String = oVCalendar.Master.GetStringValue("RRULE")

            ' A non-empty RRULE triggers SetRecurPropsFromRRule with the UTC start and the mailbox
            ' owner's zone; otherwise the item is marked as not recurring.
            If Not String.IsNullOrEmpty(sRRULE) Then

                Dim sUserTimeZone = AppointmentItems.GetUserTimeZone(oStoreItem.Postoffice,
                                                    oStoreItem.Mailbox)
                SetRecurPropsFromRRule(oStoreItem, ItemID, sRRULE, StartDateElements.GetUniversalTime, sUserTimeZone)

            Else
                oStoreItem.SetProperty(ItemID, "PR_BNP_IsRecurring", False)

            End If

        End Function

        ''' <summary>
        ''' Reads the first VALARM under the given section and returns its TRIGGER minutes with
        ''' their sign. The digits between 'PT' and 'M' are taken and a leading '-' is kept, so
        ''' -PT15M gives -15 and PT15M gives 15. A section without alarms gives 0. For other trigger
        ''' forms the result depends on what GetSubString returns, and any text that Integer.Parse
        ''' rejects gives 0.
        ''' </summary>
        Public Shared Function GetVCALReminderMinutes(ByVal oVCalendar As PriraTo.DAVLIB.VDataSection) As Integer

            Dim triggerElements As String = CStr(0)

            Try

                Dim alarms = oVCalendar.GetSectionsMatching("VALARM")
                ' With no alarm the starting text '0' is parsed, which gives 0.
                If alarms IsNot Nothing AndAlso alarms.Count > 0 Then

                    Dim entry = alarms(0)
                    Dim valarm = entry.Value

                    Dim vprop = valarm.GetStringValue("TRIGGER")
                    If Not String.IsNullOrEmpty(vprop) Then
                        ' The text between 'PT' and 'M' is the minute count for triggers written
                        ' in minutes.
                        triggerElements = modStrings.GetSubString(vprop, "PT", "M")
                        ' The sign is restored from the first character, because the extracted
                        ' digits do not include it.
                        If vprop(0) = "-" Then
                            triggerElements = "-" & triggerElements
                        End If
                    End If

                    valarm = Nothing

                End If

                ' A failed parse is caught just below and gives 0.
                Return Integer.Parse(triggerElements)

            Catch ex As System.Exception
            End Try

            Return 0

        End Function

        ''' <summary>
        ''' Returns the section's value for the name exactly as GetStringValue gives it.
        ''' </summary>
        Public Shared Function GetVCALPropertyValueAsUTF8(ByVal vds As PriraTo.DAVLIB.VDataSection, ByVal PropertyName As String, Optional ByVal ExcludePropertySection As String = "") As String

            Dim sRet As String

            sRet = vds.GetStringValue(PropertyName)

            Return sRet

        End Function

        ''' <summary>
        ''' Builds an XML-like fragment of appointment fields, such as DESCRIPTION, STARTTIME,
        ''' FINISHTIME and ATTENDEES, from vCalendar text. Text values are wrapped with
        ''' TransferEncoding.CDATA. Times are formatted as yyyy-MM-dd-HH-mm after adding GMT_Offset
        ''' and the calendar's TZOFFSETTO minutes. Any exception outside the two time blocks returns
        ''' an empty string; a failure inside one of them just leaves that element out.
        ''' </summary>
        Public Shared Function GetAppointmentPropsFromString(sVCalendar As String, Optional ByVal GMT_Offset As Long = 0) As String

            Dim sVCal As String = String.Empty
            Dim oResult As PriraTo.DAVLIB.VCalendar
            oResult = New PriraTo.DAVLIB.VCalendar
            Dim bIsAllDayEvent As Boolean
            Dim StartDateElements As PriraTo.DAVLIB.DateElements
            Dim iReminderSet As Long
            Dim StartDate As Date
            Dim EndDate As Date
            Dim adjustedEndDate As Date
            Dim adjustedStartDate As Date

            Try

                oResult.Load(sVCalendar)
                oResult.ParseSections(True, False, "VEVENT")

                ' Subject, location and body come from the parsed master through GetStringValue.
                Dim Subject As String = GetVCALPropertyValueAsUTF8(oResult.Master, "SUMMARY")
                Dim Location As String = GetVCALPropertyValueAsUTF8(oResult.Master, "LOCATION")
                Dim Body As String = GetVCALPropertyValueAsUTF8(oResult.Master, "DESCRIPTION")

                Dim Organiser As String = oResult.Master.GetStringValue("ORGANIZER")

                ' Extract the email address from the line
                Dim OrganiserEmailAddress As String = GetVCalMailtoValue(Organiser)
                Dim Attendees As String = GetAttendeeEmailAddresses(oResult)
                Dim ClassEvent As String = oResult.Master.GetStringValue("X-MICROSOFT-CDO-INTENDEDSTATUS")

                Dim busyState As String = oResult.Master.GetStringValue("X-MICROSOFT-CDO-BUSYSTATUS")
                Dim Importance As String = oResult.Master.GetStringValue("X-MICROSOFT-CDO-IMPORTANCE")

                Dim InstanceType As String = oResult.Master.GetStringValue("X-MICROSOFT-CDO-INSTTYPE")
                Dim rRule As String = oResult.Master.GetStringValue("RRULE")

                iReminderSet = GetVCALReminderSetStatus(oResult)
                Dim ReminderMinutes = CStr(GetVCALReminderMinutes(oResult.Master))

                Dim Status = "(Unconfirmed)"

                bIsAllDayEvent = False

                Dim sbStoreProps As New StringBuilder

                ' The first element is written before any date is parsed, so it is present even
                ' when the time blocks fail.
                sbStoreProps.Append("<DESCRIPTION>" & TransferEncoding.CDATA(Subject) & "</DESCRIPTION>")

                Dim vsStartDate = oResult.Master.GetValue("DTSTART")
                Dim veEndDate = oResult.Master.GetValue("DTEND")

                StartDateElements = New PriraTo.DAVLIB.DateElements
                If ParseDate(StartDateElements,
                             vsStartDate,
                             oResult,
                             True) Then

                    bIsAllDayEvent = vsStartDate.Attributes IsNot Nothing AndAlso vsStartDate.Attributes.Contains("DATE")

                End If

                ' The all-day flag is either a DATE-typed DTSTART or the X- all-day property read
                ' through BoolFromString.
                bIsAllDayEvent = bIsAllDayEvent Or
                                 modStrings.BoolFromString(oResult.Master.GetStringValue("X-MICROSOFT-CDO-ALLDAYEVENT"))

                Dim iStartDate As String = oResult.Master.GetStringValue("DTSTART")
                Dim iEndDate As String = oResult.Master.GetStringValue("DTEND")

                ' Obtain the time zone offset
                Dim TZoffSet = GetVCALTimeZoneOffsetForDate(CType(oResult.Master, PriraTo.DAVLIB.VCalendar), CDate(veEndDate.Value))

                Try
                    StartDate = modTime.VCalDateToVBDate(iStartDate)

                    ' Without TZOFFSETTO text only GMT_Offset is applied. Otherwise the TZOFFSETTO
                    ' text is converted to minutes and added to GMT_Offset.
                    If TZoffSet = "" Then
                        adjustedStartDate = modTime.ApplyTimeZoneOffsetToDate(StartDate, "", GMT_Offset)
                    Else
                        Dim i As Integer = modTime.ConvertTextOffsetToMinutes(TZoffSet)
                        adjustedStartDate = modTime.ApplyTimeZoneOffsetToDate(StartDate, "", GMT_Offset + i)
                    End If

                    ' The start time element is written only when the start date parsed and
                    ' shifted without error.
                    sbStoreProps.Append("<STARTTIME>" & TransferEncoding.CDATA(adjustedStartDate.ToString("yyyy-MM-dd-HH-mm")) & "</STARTTIME>")

                Catch ex As System.Exception
                End Try

                Try

                    ' The end time goes through the same steps as the start, each in its own Try,
                    ' so a bad DTEND does not remove STARTTIME.
                    EndDate = modTime.VCalDateToVBDate(iEndDate)

                    If TZoffSet = "" Then
                        adjustedEndDate = modTime.ApplyTimeZoneOffsetToDate(EndDate, "", GMT_Offset)
                    Else
                        Dim i = modTime.ConvertTextOffsetToMinutes(TZoffSet)
                        adjustedEndDate = modTime.ApplyTimeZoneOffsetToDate(EndDate, "", GMT_Offset + i)
                    End If

                    sbStoreProps.Append("<FINISHTIME>" & TransferEncoding.CDATA(adjustedEndDate.ToString("yyyy-MM-dd-HH-mm")) & "</FINISHTIME>")

                Catch ex As System.Exception
                End Try

                ' Obtain attendee data
                sbStoreProps.Append("<ATTENDEES>" & TransferEncoding.CDATA(Attendees) & "</ATTENDEES>")

                ' Obtain the location of the event
                sbStoreProps.Append("<LOCATION>" & TransferEncoding.CDATA(Location) & "</LOCATION>")

                ' Obtain the current status
                sbStoreProps.Append("<STATUS>" & TransferEncoding.CDATA(Status) & "</STATUS>")

                ' Obtain the Notes
                sbStoreProps.Append("<NOTES>" & TransferEncoding.CDATA(Body) & "</NOTES>")

                ' Obtain the All Day Event status
                sbStoreProps.Append("<ALLDAYEVENT>" & BoolToString(bIsAllDayEvent) & "</ALLDAYEVENT>")

                ' Obtain the BusyStatus
                sbStoreProps.Append("<BUSYSTATUS>" & busyState & "</BUSYSTATUS>")

                ' Obtain the Importance
                sbStoreProps.Append("<IMPORTANCE>" & Importance & "</IMPORTANCE>")

                ' Obtain the reminder status and minutes before start.
                sbStoreProps.Append("<REMINDERSET>" & iReminderSet & "</REMINDERSET>")
                sbStoreProps.Append("<REMINDERMINUTESBEFORESTART>" & ReminderMinutes & "</REMINDERMINUTESBEFORESTART>")

                ' Obtain the sender details
                sbStoreProps.Append("<SENDERNAME>" & TransferEncoding.CDATA(OrganiserEmailAddress) & "</SENDERNAME>")
                sbStoreProps.Append("<SENDER_EMAIL_ADDRESS>" & TransferEncoding.CDATA(OrganiserEmailAddress) & "</SENDER_EMAIL_ADDRESS>")


                ' A non-empty RRULE adds the recurrence flag and the pattern start.
                If Len(rRule) > 0 Then

                    sbStoreProps.Append("<ISRECURRING>1</ISRECURRING>")
                    ' The pattern start reuses the adjusted start; if the start block failed, it
                    ' is DateTime's default value.
                    sbStoreProps.Append("<PATTERNSTARTDATE>" & TransferEncoding.CDATA(adjustedStartDate.ToString("yyyy-MM-dd-HH-mm")) & "</PATTERNSTARTDATE>")
                    GetRecurrencePropsFromRRule(rRule, GMT_Offset)

                Else

                    sbStoreProps.Append("<ISRECURRING>0</ISRECURRING>")

                End If

                ' The fragment is returned only when every step above the time blocks has
                ' completed.
                sVCal = sbStoreProps.ToString

            Catch ex As System.Exception
            End Try

            Return sVCal

        End Function

        ''' <summary>
        ''' Rewrites LOCATION, SUMMARY and DESCRIPTION in quoted-printable UTF-8 when their text
        ''' needs encoding. Each value is read raw, QP-encoded with spaces turned into '_', the old
        ''' property is cleared, and the encoded value is set through ReplaceVCALPropertyValue. Each
        ''' step reads Data as the previous step left it.
        ''' </summary>
        Private Function ApplyMeetingInvitationUpdateVCalendarToAppointment(ByVal Data As String, ByVal oStoreItem As StoreItem, ByVal ItemID As String) As String
            Dim vByteData() As Byte

            Dim sLocation = GetVCALPropertyValue(Data, "LOCATION")

            ' TransferEncoding.StringNeedsEncoding decides whether the raw text has to be
            ' rewritten at all.
            If TransferEncoding.StringNeedsEncoding(sLocation) Then

                Dim sqLocation = ""
                vByteData = System.Text.Encoding.GetEncoding("UTF-8").GetBytes(sLocation)
                If vByteData.Length > 0 Then
                    ' The value is encoded from its UTF-8 bytes, and spaces are then replaced with
                    ' underscores.
                    sqLocation = Replace(PriraTo.modQuotedPrintable.QuotedPrintableEncode(vByteData, True), " ", "_")

                    ' The property is cleared before it is set again, so only one copy of it
                    ' remains.
                    Data = ClearVCALProperty(Data, "LOCATION")
                    Data = ReplaceVCALPropertyValue(Data, "LOCATION;ENCODING=QUOTED-PRINTABLE;CHARSET=UTF-8", sqLocation, True, True)

                End If

            End If

            'check for subject
            Dim sSubject As String = GetVCALPropertyValue(Data, "SUMMARY")

            ' SUMMARY gets the same treatment, read from Data after the LOCATION step.
            If TransferEncoding.StringNeedsEncoding(sSubject) Then

                Dim qSubject = ""
                vByteData = System.Text.Encoding.GetEncoding("UTF-8").GetBytes(sSubject)

                If vByteData.Length > 0 Then

                    qSubject = Replace(PriraTo.modQuotedPrintable.QuotedPrintableEncode(vByteData, True), " ", "_")

                    Data = ClearVCALProperty(Data, "SUMMARY")
                    Data = ReplaceVCALPropertyValue(Data, "SUMMARY;ENCODING=QUOTED-PRINTABLE;CHARSET=UTF-8", qSubject, True, True)

                End If

            End If

            'check for description
            Dim sDescription As String = GetVCALPropertyValue(Data, "DESCRIPTION")

            ' DESCRIPTION gets the same treatment, read from Data after the SUMMARY step.
            If TransferEncoding.StringNeedsEncoding(sDescription) Then

                Dim qDescription = ""
                vByteData = System.Text.Encoding.GetEncoding("UTF-8").GetBytes(sDescription)
                If vByteData.Length > 0 Then
                    qDescription = Replace(PriraTo.modQuotedPrintable.QuotedPrintableEncode(vByteData, True), " ", "_")
                    Data = ClearVCALProperty(Data, "DESCRIPTION")
                    Data = ReplaceVCALPropertyValue(Data, "DESCRIPTION;ENCODING=QUOTED-PRINTABLE;CHARSET=UTF-8", qDescription, True, True)
                End If
            End If


            Return Data

        End Function

        ''' <summary>
        ''' Normalises a busy status to TENTATIVE, BUSY, OOF or FREE. The numbers 1, 2 and 3 map to
        ''' the first three, and any other number maps to FREE. Text is kept only when it is already
        ''' one of the four upper-case words. Anything else, or a conversion error, gives FREE.
        ''' </summary>
        Public Shared Function GetCDOBusyStatus(ByVal sStatus As String) As String
            Try
                ' IsNumeric decides which form the input is in, number or word.
                If IsNumeric(sStatus) Then
                    Select Case CInt(sStatus)
                        Case 1
                            GetCDOBusyStatus = "TENTATIVE"
                        Case 2
                            GetCDOBusyStatus = "BUSY"
                        Case 3
                            GetCDOBusyStatus = "OOF"
                        Case Else
                            GetCDOBusyStatus = "FREE"
                    End Select
                Else
                    ' Array.IndexOf compares strings with default equality, so 'busy' in lower
                    ' case does not match and becomes FREE.
                    Dim sAvailable() As String = {"TENTATIVE", "BUSY", "FREE", "OOF"}

                    If (Array.IndexOf(sAvailable, sStatus) >= 0) Then
                        GetCDOBusyStatus = sStatus
                    Else
                        GetCDOBusyStatus = "FREE"
                    End If
                End If
            Catch ex As Exception
                GetCDOBusyStatus = "FREE"
            End Try
        End Function

        ''' <summary>
        ''' Creates a new calendar item in this object's mailbox from vCalendar text. The busy
        ''' status is first written into the text as the X- busy-status property. A store item is
        ''' then created under ItemID, or under a generated UID, its properties are filled from the
        ''' parsed calendar, and the text itself, possibly QP-rewritten, is stored with the numeric
        ''' busy status. The result is the code of whichever of OpenFolder, CreateItem or Save ran
        ''' last, or 0 after an exception inside the folder.
        ''' </summary>
        Public Function CreateAppointmentFromString(sVcal As String,
                                                    iBusyStatus As Integer,
                                                    Format As Integer,
                                                    Optional ItemID As String = "",
                                                    Optional GMTOffset As Long = 0) As Long

            Dim rc As Integer

            Dim oVCalendar = New PriraTo.DAVLIB.VCalendar
            Try
                ' A parse failure is ignored: the original text is kept and processing goes on.
                oVCalendar.Load(sVcal)
                oVCalendar.ParseSections(True, False, "VEVENT")

                oVCalendar.Master.SetValue("X-MICROSOFT-CDO-BUSYSTATUS", GetCDOBusyStatus(CStr(iBusyStatus)))
                sVcal = oVCalendar.Serialise()

            Catch ex As Exception
            End Try

            ' The store item targets the Calendar folder of this object's Postoffice and Mailbox
            ' with the appointment message class.
            Dim oStoreItem As New StoreItem
            oStoreItem.Postoffice = Postoffice
            oStoreItem.Mailbox = Me.Mailbox

            oStoreItem.Folder = "Calendar"
            oStoreItem.MessageClass = PR_BNP_MESSAGECLASS_ENUM.DMP_BNP_MESSAGECLASS_PM_APPOINTMENT

            ' An empty ItemID is replaced with a generated UID, which also becomes the item's
            ' ME_ITEM_ID.
            If ItemID = "" Then
                ItemID = oStoreItem.GenerateUID
            End If

            rc = 0
            Try

                ' A zero result from OpenFolder skips everything else, including CloseFolder, and
                ' is returned as is.
                rc = oStoreItem.OpenFolder

                ' rc is non-zero after a successful open; CloseFolder then runs whether or not
                ' creation succeeded.
                If rc Then

                    Try

                        rc = oStoreItem.CreateItem(ItemID)

                        ' Properties are written only when CreateItem reports 1.
                        If rc = 1 Then
                            oStoreItem.SetProperty(ItemID, "ME_ITEM_ID", ItemID)

                            ' The parsed calendar supplies the item's fields before the stored
                            ' text is rewritten, so those fields come from the text before QP
                            ' encoding.
                            SetAppointmentPropsFromVCalendar(oStoreItem, ItemID, oVCalendar, True, GMTOffset)

                            ' Change the supplied VCAL if required
                            sVcal = ApplyMeetingInvitationUpdateVCalendarToAppointment(sVcal, oStoreItem, ItemID)
                            ' The stored vCalendar is the text after the busy-status and QP
                            ' rewrites.
                            oStoreItem.SetProperty(ItemID, "PR_BNP_vCalendar", sVcal)
                            oStoreItem.SetProperty(ItemID, "PR_BNP_BusyStatus", iBusyStatus)
                            rc = oStoreItem.Save()
                        End If

                    Catch ex As System.Exception

                        rc = 0

                    End Try

                    ' The folder is closed even when creation failed, since the exception above is
                    ' caught inside.
                    oStoreItem.CloseFolder()

                End If

            Catch ex As System.Exception
            End Try

            Return rc

        End Function

        ''' <summary>
        ''' Updates or creates the item matching a vCalendar. The id is ItemID, else the text's UID,
        ''' else a new UID. The item is looked up by id, then by the APPOINTMENTUID field, and
        ''' created if both fail. The result is 1 for a new item, 2 for an existing one and 0 when
        ''' the folder does not open; a failed creation returns CreateItem's code, which becomes 2
        ''' when it is non-zero.
        ''' </summary>
        Public Function UpdateAppointmentByString(sVcal As String,
                                                  Optional ByVal BusyStatus As Object = Nothing,
                                                  Optional ByVal Format As Integer = 0,
                                                  Optional ByVal ItemID As String = "",
                                                  Optional ByVal GMTOffset As Long = 0) As Long
            Dim bIsNewMessage As Boolean
            Dim oStoreItem As StoreItem

            Dim oVCalendar = New PriraTo.DAVLIB.VCalendar
            Try
                Dim i As Integer

                Dim sBusyStatus = ""
                i = 0

                ' A numeric BusyStatus is mapped to its word; any other value is written into the
                ' text as given.
                If IsNumeric(BusyStatus) Then

                    sBusyStatus = GetCDOBusyStatus(CStr(BusyStatus))

                Else
                    sBusyStatus = CStr(BusyStatus)
                End If

                oVCalendar.Load(sVcal)
                oVCalendar.ParseSections(True, False, "VEVENT")

                ' The busy status is written into the master before serialising, so both the
                ' stored text and the UID lookup below see it.
                oVCalendar.Master.SetValue("X-MICROSOFT-CDO-BUSYSTATUS", sBusyStatus)
                sVcal = oVCalendar.Serialise()

            Catch ex As Exception
            End Try

            ' The store item targets the same Calendar folder and message class as
            ' CreateAppointmentFromString.
            oStoreItem = New StoreItem
            oStoreItem.Postoffice = Postoffice
            oStoreItem.Mailbox = Me.Mailbox
            oStoreItem.Folder = "Calendar"
            oStoreItem.MessageClass = PR_BNP_MESSAGECLASS_ENUM.DMP_BNP_MESSAGECLASS_PM_APPOINTMENT

            Dim bCreatedNewMsg As Boolean = False


            'check for and if UID is provided - try that first
            If ItemID = "" Then
                ' The UID is read with the raw text reader GetVCALPropVal.
                ItemID = GetVCALPropVal(sVcal, "UID")

                If ItemID = "" Then
                    ItemID = oStoreItem.GenerateUID
                End If
            End If

            bIsNewMessage = False
            Dim rc As Long
            rc = 0


            If oStoreItem.OpenFolder Then

                ' The id is first tried as the store's own item id.
                rc = oStoreItem.SelectItem(ItemID)

                If rc <> 1 Then

                    ' Falling back to the APPOINTMENTUID field finds items whose item id differs
                    ' from the event UID.
                    rc = oStoreItem.SelectItemByField("APPOINTMENTUID", ItemID)

                End If

                If rc <> 1 Then

                    ' Creation is the last resort and marks the message as new for the result
                    ' code.
                    rc = oStoreItem.CreateItem(ItemID)
                    If rc = 1 Then

                        bIsNewMessage = True

                    End If

                End If

                ' Properties and text are written only when an item was selected or created.
                If rc = 1 Then

                    SetAppointmentPropsFromVCalendar(oStoreItem, ItemID, oVCalendar, True, GMTOffset)

                    ' Change the supplied VCAL if required
                    sVcal = ApplyMeetingInvitationUpdateVCalendarToAppointment(sVcal, oStoreItem, ItemID)
                    oStoreItem.SetProperty(ItemID, "PR_BNP_vCalendar", sVcal)

                    ' The busy status is stored as the caller passed it, numeric or text, and only
                    ' when one was given.
                    If Not IsNothing(BusyStatus) Then

                        oStoreItem.SetProperty(ItemID, "PR_BNP_BusyStatus", BusyStatus)

                    End If

                    oStoreItem.Save()

                End If

                oStoreItem.CloseFolder()

            End If

            ' A non-zero code for an item that already existed becomes 2, so callers can tell an
            ' update from a creation.
            If rc <> 0 AndAlso bIsNewMessage = False Then
                rc = 2
            End If

            UpdateAppointmentByString = rc

        End Function

        ''' <summary>
        ''' Inserts PropertyLine plus a CRLF just before the first END:VEVENT, matched without
        ''' regard to case. Without END:VEVENT the result is an empty string.
        ''' </summary>
        Private Function InsertPropertyToVCalEnd(ByVal VCal As String, ByVal PropertyLine As String) As String
            Dim nRpos As Integer = 0
            Dim sTempVCal As String = ""

            nRpos = InStr(VCal, "END:VEVENT", CompareMethod.Text)

            ' InStr gives the 1-based position of END:VEVENT; the text before it is kept and the
            ' new line goes in front of it.
            If nRpos Then

                sTempVCal = Mid$(VCal, 1, nRpos - 1)
                sTempVCal = sTempVCal & PropertyLine & vbCrLf
                sTempVCal = sTempVCal & Mid$(VCal, nRpos)


            End If

            InsertPropertyToVCalEnd = sTempVCal

        End Function

        ''' <summary>
        ''' Applies an attendee's reply to the stored calendar. The reply's first ATTENDEE gives the
        ''' address and PARTSTAT. The stored item is found by ItemID or the reply's UID, and also
        ''' through APPOINTMENTUID. In its unfolded stored text, the matching ATTENDEE line gets the
        ''' new PARTSTAT, or the attendee is inserted before END:VEVENT if absent. The modified date
        ''' is then set, and the selection code r is returned.
        ''' </summary>
        Public Function UpdateAttendeeStatusByString(ByVal Data As String,
                                                      ByVal Format As Integer,
                                                      Optional ByVal ItemID As String = "",
                                                      Optional ByVal GMTOffset As Long = 0) As Long
            Dim sAttendee As String = ""
            Dim sAttendeeEmailAddress As String = ""
            Dim sAttendeeStatus As String = ""
            Dim oStoreItem As StoreItem
            Dim rc As Long
            Dim i As Integer
            Dim sAttendeeLine As String = ""
            Dim r As Integer
            Dim sTempCal As String = ""
            Dim sOldCal As String = ""
            Dim sDate As String = ""
            Dim sAttendeeAcceptLine As String = ""
            Dim NewTriggerDate As Date

            ' Every step below is attempted even if an earlier one failed.
            On Error Resume Next
            ' GetVCALPropVal returns the text after 'ATTENDEE;' for a parameterised line, so
            ' sAttendee holds the parameters and the MAILTO value.
            sAttendee = GetVCALPropVal(Data, "ATTENDEE")
            sAttendeeEmailAddress = GetVCalMailtoValue(sAttendee)

            ' Example: 'PARTSTAT=ACCEPTED;RSVP=TRUE:MAILTO:...' gives ACCEPTED.
            sAttendeeStatus = GetVCalMultipartPropVal(sAttendee, "PARTSTAT")

            ' The store item targets the same Calendar folder and message class as the other store
            ' methods.
            oStoreItem = New StoreItem
            oStoreItem.Postoffice = Postoffice
            oStoreItem.Mailbox = Me.Mailbox
            oStoreItem.Folder = "Calendar"
            oStoreItem.MessageClass = PR_BNP_MESSAGECLASS_ENUM.DMP_BNP_MESSAGECLASS_PM_APPOINTMENT


            ' Without an explicit id, the reply's UID names the item.
            If ItemID = "" Then

                ItemID = GetVCALPropVal(Data, "UID")

                If ItemID = "" Then
                End If

            End If

            Dim ApptExistsId = ""

            If oStoreItem.OpenFolder Then

                ' The item is looked up by item id first, then by APPOINTMENTUID.
                r = oStoreItem.SelectItem(ItemID)

                If r <> 1 Then

                    r = oStoreItem.SelectItemByField("APPOINTMENTUID", ItemID)

                    If r = 1 Then

                        ' When the item is found only through APPOINTMENTUID, its own ME_ITEM_ID
                        ' is kept so that the modified date below goes to that id.
                        ApptExistsId = oStoreItem.GetProperty("", "ME_ITEM_ID")

                    End If

                End If

                ' VB treats any non-zero r as True, so every non-zero selection result enters the
                ' edit.
                If r Then

                    ' Change the stored VCAL if required
                    sTempCal = oStoreItem.GetProperty(ItemID, "PR_BNP_vCalendar")
                    ' Unfolding first puts each ATTENDEE on one line, so the per-line scan can
                    ' find and edit it. The text is written back unfolded.
                    sTempCal = sTempCal.Replace(vbCrLf & " ", "")
                    sTempCal = sTempCal.Replace(vbCrLf & vbTab, "")

                    ' The first ATTENDEE, matched without regard to case, splits the text into a
                    ' part kept as is and a part rebuilt line by line.
                    i = InStr(sTempCal, "ATTENDEE", CompareMethod.Text)
                    If i Then

                        Dim sTempLine As String
                        Dim p As Integer = 0
                        Dim sNewCal As String = ""
                        Dim vElements() As String
                        Dim bAttendeeFound As Boolean = False
                        Dim sAttendeeStatusTemp As String = ""
                        Dim sAttendeeEmailAddressTemp As String = ""

                        ' Text before the first ATTENDEE is kept unchanged; the rest is split into
                        ' lines and rebuilt with CRLF, with empty lines dropped.
                        sOldCal = Mid$(sTempCal, 1, i - 1)
                        vElements = Split(Mid$(sTempCal, i), vbCrLf)
                        If Not IsNothing(vElements) Then

                            For p = 0 To UBound(vElements)

                                sTempLine = vElements(p)
                                ' Empty lines and stray LFs are not copied into the rebuilt text.
                                If Len(sTempLine) > 0 And sTempLine <> vbLf Then

                                    If sTempLine.StartsWith("ATTENDEE") Then

                                        sAttendeeEmailAddressTemp = GetVCalMailtoValue(sTempLine)

                                        ' Addresses are compared without regard to case.
                                        If LCase(sAttendeeEmailAddressTemp) = LCase(sAttendeeEmailAddress) Then

                                            bAttendeeFound = True
                                            sAttendeeStatusTemp = GetVCalMultipartPropVal(sTempLine, "PARTSTAT")

                                            If Len(sAttendeeStatusTemp) > 0 Then

                                                ' Every occurrence of the old PARTSTAT text in this
                                                ' line is replaced with the reply's status, for
                                                ' example NEEDS-ACTION with ACCEPTED.
                                                sTempLine = Replace(sTempLine, sAttendeeStatusTemp, sAttendeeStatus)

                                            Else

                                                ' Without a PARTSTAT, the parameter is spliced in
                                                ' after the first nine characters, the length of
                                                ' 'ATTENDEE;'.
                                                Dim stlp1 As String = Left(sTempLine, Len("ATTENDEE;"))
                                                stlp1 = stlp1 & "PARTSTAT=" & sAttendeeStatus & ";"
                                                stlp1 = stlp1 & Mid$(sTempLine, Len("ATTENDEE;") + 1)
                                                sTempLine = stlp1

                                            End If

                                        End If


                                    End If

                                    sNewCal = sNewCal & sTempLine & vbCrLf

                                End If
                            Next p

                        End If
                        sOldCal = sOldCal & sNewCal

                        ' An attendee not yet listed is added before END:VEVENT with the reply's
                        ' full parameter and value text.
                        If Not bAttendeeFound Then

                            sOldCal = InsertPropertyToVCalEnd(sOldCal, "ATTENDEE;" & sAttendee)

                        End If

                    Else

                        ' A stored text without any ATTENDEE gets the reply's attendee inserted in
                        ' the same way.
                        sOldCal = InsertPropertyToVCalEnd(sTempCal, "ATTENDEE;" & sAttendee)

                    End If

                End If

                If r Then

                    ' The rewritten text replaces the stored vCalendar under ItemID.
                    oStoreItem.SetProperty(ItemID, "PR_BNP_vCalendar", sOldCal)
                    ' The modified date is local now plus GMTOffset minutes.
                    NewTriggerDate = Now.AddMinutes(GMTOffset)

                    ' The modified date goes to the item found through APPOINTMENTUID when there
                    ' was one, otherwise to ItemID.
                    If ApptExistsId.Length > 0 Then

                        oStoreItem.SetProperty(ApptExistsId, "ME_ITEM_MODIFIEDDATE", NewTriggerDate)

                    Else

                        oStoreItem.SetProperty(ItemID, "ME_ITEM_MODIFIEDDATE", NewTriggerDate)

                    End If

                    rc = oStoreItem.Save

                End If

                oStoreItem.CloseFolder()

            End If

            ' The result is the selection code, not Save's result.
            UpdateAttendeeStatusByString = r

        End Function

        ''' <summary>
        ''' Deletes the calendar item whose id equals the text's UID, as read by GetVCALPropVal. The
        ''' result is 0 without a UID or when the folder does not open, and otherwise DeleteItem's
        ''' result.
        ''' </summary>
        Public Function RemoveAppointmentByString(ByVal Data As String,
                                                  ByVal Format As Integer) As Long
            Dim oStoreItem As StoreItem
            Dim rc As Long
            Dim ItemID As String

            oStoreItem = New StoreItem
            oStoreItem.Postoffice = Postoffice
            oStoreItem.Mailbox = Me.Mailbox

            oStoreItem.Folder = "Calendar"
            oStoreItem.MessageClass = PR_BNP_MESSAGECLASS_ENUM.DMP_BNP_MESSAGECLASS_PM_APPOINTMENT

            ' The UID is the only value read from the text; nothing else in the data affects the
            ' deletion.
            ItemID = GetVCALPropVal(Data, "UID")

            rc = 0

            ' An empty UID skips opening the folder altogether.
            If ItemID <> "" Then

                If oStoreItem.OpenFolder Then
                    rc = oStoreItem.DeleteItem(ItemID)
                    oStoreItem.CloseFolder()
                End If
            End If

            Return rc

        End Function

        Public Function GetVCalOffsetLabel(ByVal GMTOffset As Long) As String
            'GMT Offset is minutes away from GMT
            'such that GMT-6:00 would be -360
            'GMT+5:30 would be 330
            Return modTime.GetVCalOffsetLabel(GMTOffset)
        End Function

        ''' <summary>
        ''' Uses the same pattern as GetVCALPropertyValue and checks only the first match for an
        ''' ENCODING=QUOTED-PRINTABLE parameter, without regard to case. No section is excluded
        ''' first.
        ''' </summary>
        Public Shared Function VCALPropertyValueIsQPEncoded(ByVal VCalendar As String, ByVal PropertyName As String) As Boolean
            ' Determine whether the first value of the property is quoted-printable encoded
            Dim s As String = ""

            Dim bQuotedPrintableDecode = False
            ' The pattern allows any number of name=value parameters between the name and ':'.
            s = PropertyName & "(;[^;:=]*=[^;:=]*)*:"

            Dim oRegEx As New Regex(s, RegexOptions.IgnoreCase)

            ' Note - use of regex will accomodate odd case spelling
            Dim lastMatch = oRegEx.Match(VCalendar)

            ' IndexOf must be greater than 0, since the parameter follows the name and so cannot
            ' start at index 0.
            If lastMatch.Success Then

                bQuotedPrintableDecode = lastMatch.Value.IndexOf(";ENCODING=QUOTED-PRINTABLE", StringComparison.OrdinalIgnoreCase) > 0

            End If


            Return bQuotedPrintableDecode

        End Function

        ' Assumes the intended string char set is UTF-8
        '   1.  Obtain the property value
        '   2.  If it is quoted-printable encoded, decode it and convert from UTF-8
        '   3.  Perform un-fold and un-escape
        Public Shared Function GetVCALPropertyValueAsUTF8(ByVal VCalendar As String, ByVal PropertyName As String, Optional ByVal ExcludePropertySection As String = "") As String
            ' Return the first value of the property in question

            Dim sRet As String = ""

            ' The raw value still has QP escapes, folds and vCalendar escapes at this point.
            sRet = GetVCALPropertyValue(VCalendar, PropertyName, ExcludePropertySection)

            If VCALPropertyValueIsQPEncoded(VCalendar, PropertyName) Then

                ' The decoded bytes are turned back into a string read as UTF-8 through
                ' ConvertStringToByteArrayEx and MakeUTF8ResponseString.
                sRet = Common.MakeUTF8ResponseString(modStrings.ConvertStringToByteArrayEx(modQuotedPrintable.QPDecode(sRet, False)), "")

            End If

            ' Folds are removed after decoding, using PerformLineUnFolding's one-kind rule.
            sRet = PerformLineUnFolding(sRet)

            ' '\N' is accepted as an upper-case form of the newline escape.
            sRet = sRet.Replace("\N", "\n")

            ' An escaped newline directly followed by a fold becomes a single CRLF, so the pair
            ' does not produce two line breaks.
            If InStr(sRet, "\n" & vbCrLf & vbTab) Then
                sRet = sRet.Replace("\n" & vbCrLf & vbTab, vbCrLf)
            End If

            If InStr(sRet, "\n" & vbCrLf & " ") Then
                sRet = sRet.Replace("\n" & vbCrLf & " ", vbCrLf)
            End If

            ' Any remaining \n escapes become CRLF.
            If InStr(sRet, "\n") Then
                sRet = sRet.Replace("\n", vbCrLf)
            End If

            ' Escaped commas and semicolons become plain characters.
            sRet = sRet.Replace("\,", ",")
            sRet = sRet.Replace("\;", ";")

            Return sRet

        End Function

        ''' <summary>
        ''' Translates an RRULE into XML-like recurrence elements: OCCURRENCES, RECURRENCETYPE,
        ''' RECURRENCEINTERVAL, RECURRENCEINSTANCE, NOENDDATE, PATTERNENDDATE when UNTIL is used,
        ''' DAYOFMONTH, DAYOFWEEKMASK and MONTHOFYEAR. Types follow the store numbering, as in
        ''' SetRecurPropsFromRRule. Example: FREQ=MONTHLY;BYDAY=TU;BYSETPOS=2 gives type 3, instance
        ''' 2, interval 0 and NOENDDATE 1.
        ''' </summary>
        Public Shared Function GetRecurrencePropsFromRRule(ByVal RRule As String, Optional ByVal GMT_Offset As Long = 0) As String
            ' returns the required vDataProperties
            Dim cElm() As String
            Dim FreqSpec() As String
            Dim ArrayIndex As Integer
            Dim recurDayOfMonth As Long
            Dim recurDOWMask As Long
            Dim recurInstance As Long
            Dim RecurInterval As Long
            Dim recurMonthOfYear As Long
            Dim NoEndDate As Long
            Dim FreqCount As Long
            Dim FreqType As Long
            Dim FreqDate As Object
            Dim sResult As New Text.StringBuilder
            Dim cByDay As String
            Dim cByMonth As String
            Dim cByMonthDay As String
            Dim cBySetPos As String
            Dim cCount As String
            Dim cByFreq As String = ""
            Dim csearchProp As String
            Dim ParamLine As String
            Dim cFV As String
            Dim cUntil As String
            Dim cWKST As String = ""

            cCount = ""
            cByDay = ""
            cByMonthDay = ""
            cByMonth = ""
            cBySetPos = ""
            cUntil = ""
            ParamLine = ""
            FreqType = 0
            RecurInterval = 0
            recurInstance = 0
            FreqCount = 0
            recurDOWMask = 0
            recurDayOfMonth = 0
            recurMonthOfYear = 0
            NoEndDate = 0
            FreqDate = Nothing

            ' Rule parts are split on ';' and each part on '='; numeric values go through
            ' SafeStringToLong.
            FreqSpec = Split(RRule, ";")
            For ArrayIndex = 0 To UBound(FreqSpec)

                ParamLine = FreqSpec(ArrayIndex)
                cElm = Split(ParamLine, "=")
                csearchProp = cElm(0)
                cFV = cElm(1)

                ' Names are upper-cased before matching; values keep their case apart from FREQ.
                Select Case UCase(csearchProp)

                    Case "FREQ" : cByFreq = UCase(cFV)
                    ' SafeStringToLong is used for every number here, so a non-numeric value does
                    ' not throw in this method.
                    Case "INTERVAL" : RecurInterval = SafeStringToLong(cFV)
                    Case "COUNT" : cCount = cFV
                    Case "BYDAY" : cByDay = cFV
                    Case "BYSETPOS" : cBySetPos = cFV
                    Case "UNTIL" : cUntil = cFV
                    Case "BYMONTHDAY" : cByMonthDay = cFV
                    Case "BYMONTH" : cByMonth = cFV
                    Case "WKST" : cWKST = cFV

                End Select
            Next

            ' Obtain the recurrence instance
            If Len(cBySetPos) > 0 Then
                ' A non-zero instance later turns monthly into type 3 and yearly into type 6.
                recurInstance = SafeStringToLong(cBySetPos)
            End If

            ' Obtain the occurrence count or the pattern end date
            If Len(cCount) > 0 Then
                ' COUNT wins over UNTIL: when both are present, only the count is kept and no
                ' pattern end date is produced.
                FreqCount = SafeStringToLong(cCount)
                NoEndDate = 0
            ElseIf Len(cUntil) > 0 Then
                NoEndDate = 0
                FreqDate = modTime.VCalDateToVBDate(cUntil)
            Else
                NoEndDate = 1
            End If

            ' The BYDAY list becomes a bit mask, and mask 62 later marks weekday rules.
            If Len(cByDay) > 0 Then
                ' Obtain the day of week mask from the BYDAY string
                recurDOWMask = GetVCalDOWMaskFromString(cByDay)
            End If

            ' Derive the recurrence type from the frequency
            If cByFreq = "DAILY" Then

                ' A daily rule is type 0 unless its BYDAY is Monday to Friday.
                FreqType = 0  ' daily

                ' Daily on weekdays becomes type 1 with interval 0, matching
                ' SetRecurPropsFromRRule.
                If recurDOWMask = 62 Then

                    ' This is a work day instance
                    FreqType = 1
                    RecurInterval = 0

                End If

            ElseIf cByFreq = "WEEKLY" Then

                FreqType = 1  ' weekly

            ElseIf cByFreq = "MONTHLY" Then
                ' Monthly by date is type 2; with BYSETPOS it becomes type 3.
                FreqType = 2  ' monthly

                If recurInstance <> 0 Then

                    FreqType = 3  ' monthly nth

                End If

            ElseIf cByFreq = "YEARLY" Then
                ' Yearly by date is type 5; with BYSETPOS it becomes type 6.
                FreqType = 5  ' yearly

                If recurInstance <> 0 Then

                    FreqType = 6  ' yearly nth

                End If

            End If

            If Len(cByMonthDay) > 0 Then

                ' Day of the month the event occurs
                recurDayOfMonth = SafeStringToLong(cByMonthDay)

            End If

            If Len(cByMonth) > 0 Then

                ' Month of year the event occurs
                recurMonthOfYear = SafeStringToLong(cByMonth)

            End If

            ' Elements are appended in a fixed order, and the numeric fields are always present,
            ' as 0 when unset.
            sResult.Append("<OCCURRENCES>" & CStr(FreqCount) & "</OCCURRENCES>")
            sResult.Append("<RECURRENCETYPE>" & CStr(FreqType) & "</RECURRENCETYPE>")
            sResult.Append("<RECURRENCEINTERVAL>" & CStr(RecurInterval) & "</RECURRENCEINTERVAL>")
            sResult.Append("<RECURRENCEINSTANCE>" & CStr(recurInstance) & "</RECURRENCEINSTANCE>")
            sResult.Append("<NOENDDATE>" & CStr(NoEndDate) & "</NOENDDATE>")

            ' The UNTIL date is moved by GMT_Offset minutes before formatting, and the element is
            ' written only when UNTIL was the end condition.
            If Not IsNothing(FreqDate) Then
                If GMT_Offset <> 0 Then
                    FreqDate = CDate(FreqDate).AddMinutes(GMT_Offset)
                End If
                sResult.Append("<PATTERNENDDATE>" & CDate(FreqDate).ToString("yyyy-MM-dd-HH-mm") & "</PATTERNENDDATE>")

            End If

            ' Day of month, mask and month are always written, as 0 when the rule did not set
            ' them.
            sResult.Append("<DAYOFMONTH>" & CStr(recurDayOfMonth) & "</DAYOFMONTH>")
            sResult.Append("<DAYOFWEEKMASK>" & CStr(recurDOWMask) & "</DAYOFWEEKMASK>")
            sResult.Append("<MONTHOFYEAR>" & CStr(recurMonthOfYear) & "</MONTHOFYEAR>")

            Return sResult.ToString

        End Function

        ''' <summary>
        ''' Maps stored sensitivity '0', '1' and '2' to PUBLIC, CONFIDENTIAL and PRIVATE. Anything
        ''' else gives an empty CLASS value.
        ''' </summary>
        Public Shared Function GetVCalClassFromString(ByVal sString As String) As String

            Dim sRet As String = sString

            Select Case sRet

                Case "0"

                    Return "PUBLIC"

                Case "1"

                    Return "CONFIDENTIAL"

                Case "2"

                    Return "PRIVATE"

            End Select

            Return ""

        End Function

        ''' <summary>
        ''' Builds a METHOD:CANCEL calendar from an existing event's text. Organiser, dates,
        ''' location, description, UID, DTSTAMP and RRULE are read with the text readers, and every
        ''' ATTENDEE line is copied. A VTIMEZONE is generated when DTSTART's TZID names a known
        ''' zone. All-day, importance and class come from the store item stored under the UID.
        ''' Without a store item the result is an empty string.
        ''' </summary>
        Public Shared Function GetCancelVCal(ByVal VCal As String, ByVal Summary As String, Optional ByRef oStoreItem As StoreItem = Nothing) As String

            Dim ResponseVCal As String = ""
            Dim ResponseOrganizer As String = ""
            Dim ResponseStartDate As String = ""
            Dim ResponseEndDate As String = ""
            Dim LineNewPos As Integer = 0
            Dim TimeZoneStartText As String
            Dim Location As String = ""
            Dim UID As String = ""
            Dim TimeStamp As String = ""
            Dim ResponseRRule As String = ""
            Dim Description As String = ""

            Dim AttendeesProps As Object

            ' The store item is required because three of the output properties are read from it.
            If oStoreItem Is Nothing Then
                Return ""
            End If


            ' These are raw reads, so parameterised values come back as 'params:value'.
            ResponseOrganizer = GetVCALPropVal(VCal, "ORGANIZER")
            ResponseStartDate = GetVCALPropVal(VCal, "DTSTART")
            ResponseEndDate = GetVCALPropVal(VCal, "DTEND")
            Location = GetVCALPropertyValueAsUTF8(VCal, "LOCATION")
            UID = GetVCALPropVal(VCal, "UID")
            TimeStamp = GetVCALPropVal(VCal, "DTSTAMP")
            ResponseRRule = GetVCALPropVal(VCal, "RRULE")
            ' The description is read with VALARM excluded, so an alarm's DESCRIPTION is not taken
            ' for the event's.
            Description = GetVCALPropertyValueAsUTF8(VCal, "DESCRIPTION", "VALARM")

            ' Convert to vcal string line embeddable escape characters
            Description = Replace(Description, "\", "\\")
            ' Backslashes are doubled before line breaks become \n, so the two escapes cannot be
            ' mistaken for each other.
            Description = Replace(Description, vbCrLf, "\n")

            ' The header lines are fixed; METHOD:CANCEL marks the message as a cancellation.
            ResponseVCal = ResponseVCal & "BEGIN:VCALENDAR" & vbCrLf
            ResponseVCal = ResponseVCal & "PRODID:-//CylaTia//WebMail 3.0//EN" & vbCrLf
            ResponseVCal = ResponseVCal & "VERSION:2.0" & vbCrLf
            ResponseVCal = ResponseVCal & "METHOD:CANCEL" & vbCrLf

            ' Time zone of the start date
            TimeZoneStartText = GetVCalMultipartPropVal(ResponseStartDate, "TZID")

            ' TimeZoneStartText is DTSTART's TZID parameter; only an id known to modTimeZone
            ' produces a VTIMEZONE.
            Dim customTz = GetTimeZonebyID(TimeZoneStartText)
            If customTz IsNot Nothing Then

                TimeZoneStartText = Trim(customTz.Id)

                ' The event is not occuring in UTC.
                If customTz.DisplayName.Length > 0 Then

                    ' The bare DTSTART value supplies the year; SkipAttributes=1 drops any
                    ' parameters.
                    Dim sYear As String = GetVCALPropVal(VCal, "DTSTART", , 1)
                    Dim iYear As Integer = 0

                    Try

                        ' The year is taken from the first four characters; if they are not
                        ' numeric, iYear stays 0.
                        iYear = CInt(Mid(sYear, 1, 4))

                    Catch ex As System.Exception
                    End Try

                    ' The generated VTIMEZONE goes before BEGIN:VEVENT, inside the calendar.
                    ResponseVCal += modTimeZone.GenerateVTimeZone(TimeZoneStartText, customTz, iYear)

                End If

            End If

            ' Everything from here on belongs to the single cancelled event.
            ResponseVCal = ResponseVCal & "BEGIN:VEVENT" & vbCrLf

            ' Bulk mode returns each ATTENDEE's text after the name, and each entry is written
            ' back behind 'ATTENDEE;'.
            AttendeesProps = GetVCALPropVal(VCal, "ATTENDEE", 1)

            If Not IsNothing(AttendeesProps) Then

                ' UBound works on the returned array; Nothing was ruled out just above.
                For LineNewPos = 0 To UBound(AttendeesProps)

                    If Len(AttendeesProps(LineNewPos)) > 0 Then

                        ResponseVCal += "ATTENDEE;" & AttendeesProps(LineNewPos) & vbCrLf

                    End If

                Next

            End If


            If Not String.IsNullOrEmpty(ResponseOrganizer) Then
                ResponseVCal = ResponseVCal & "ORGANIZER:" & ResponseOrganizer & vbCrLf
            End If

            ' A date that had parameters comes back as 'TZID=...:value' and so is written after
            ' ';'; a bare value is written after ':'.
            If InStr(ResponseStartDate, ":") = 0 Then
                ResponseVCal = ResponseVCal & "DTSTART:" & ResponseStartDate & vbCrLf
            Else
                ResponseVCal = ResponseVCal & "DTSTART;" & ResponseStartDate & vbCrLf
            End If

            ' DTEND follows the same rule as DTSTART.
            If InStr(ResponseEndDate, ":") = 0 Then
                ResponseVCal = ResponseVCal & "DTEND:" & ResponseEndDate & vbCrLf
            Else
                ResponseVCal = ResponseVCal & "DTEND;" & ResponseEndDate & vbCrLf
            End If

            If Not String.IsNullOrEmpty(Location) Then
                ResponseVCal = ResponseVCal & "LOCATION:" & Location & vbCrLf
            End If

            ' The description written here is the escaped form built above.
            If Not String.IsNullOrEmpty(Description) Then
                ResponseVCal = ResponseVCal & "DESCRIPTION:" & Description & vbCrLf
            End If

            ' Decode the summary which may be quoted-printable encoded;
            ' strings that are not encoded pass through unchanged.
            Summary = Common.MakeUTF8ResponseString(modStrings.ConvertStringToByteArrayEx(modQuotedPrintable.QPDecode(Summary, False)), "")

            ' The summary written here is the decoded form.
            If Not String.IsNullOrEmpty(Summary) Then
                ResponseVCal = ResponseVCal & "SUMMARY:" & Summary & vbCrLf
            End If

            ' TRANSP and SEQUENCE are fixed values; UID and DTSTAMP are copied even when empty.
            ResponseVCal = ResponseVCal & "TRANSP:OPAQUE" & vbCrLf
            ResponseVCal = ResponseVCal & "SEQUENCE:0" & vbCrLf
            ResponseVCal = ResponseVCal & "UID:" & UID & vbCrLf
            ResponseVCal = ResponseVCal & "DTSTAMP:" & TimeStamp & vbCrLf

            If Len(ResponseRRule) > 0 Then

                ResponseVCal = ResponseVCal & "RRULE:" & ResponseRRule & vbCrLf

            End If

            ' The stored all-day flag is normalised through BoolFromString and BoolToString before
            ' it is written.
            ResponseVCal = ResponseVCal & "X-MICROSOFT-CDO-ALLDAYEVENT:" _
                & BoolToString(BoolFromString(oStoreItem.GetProperty(UID, "PR_BNP_AllDayEvent"))) & vbCrLf

            ' Importance is read as an integer and written as a number, 0 when missing.
            ResponseVCal = ResponseVCal & "X-MICROSOFT-CDO-IMPORTANCE:" _
                & ImportanceFromString(oStoreItem.GetProperty(UID, "PR_BNP_Importance")) & vbCrLf

            ResponseVCal = ResponseVCal & "PRIORITY:5" & vbCrLf
            ' Sensitivity maps through GetVCalClassFromString, so unknown values give an empty
            ' CLASS.
            ResponseVCal = ResponseVCal & "CLASS:" _
                & GetVCalClassFromString(oStoreItem.GetProperty(UID, "PR_SENSITIVITY")) & vbCrLf
            ' The event and the calendar are closed with CRLF after each line.
            ResponseVCal = ResponseVCal & "END:VEVENT" & vbCrLf
            ResponseVCal = ResponseVCal & "END:VCALENDAR" & vbCrLf

            GetCancelVCal = ResponseVCal

        End Function

        ''' <summary>
        ''' Builds a METHOD:REPLY calendar carrying the responding attendee's PARTSTAT. The event's
        ''' organiser, dates, location, description, summary, UID, DTSTAMP and RRULE are copied from
        ''' VCal, and a VTIMEZONE is generated for a known DTSTART zone. Importance and class come
        ''' from the store item, and one ATTENDEE line for AttendeeAddress is added. Without a store
        ''' item the result is an empty string.
        ''' </summary>
        Public Shared Function GetResponseVCal(ByVal VCal As String, ByVal ResponseType As Long, ByVal AttendeeAddress As String, ByVal Summary As String, Optional ByRef oStoreItem As StoreItem = Nothing) As String

            Dim ResponseVCal As String = ""
            Dim ResponseOrganizer As String = ""
            Dim ResponseStartDate As String = ""
            Dim ResponseEndDate As String = ""
            Dim LineNewPos As Integer = 0
            Dim TimeZoneStartText As String
            Dim Location As String = ""
            Dim UID As String = ""
            Dim TimeStamp As String = ""
            Dim ResponseRRule As String = ""
            Dim Description As String = ""
            Dim AttendeePartStatus As String = ""

            ' The store item is required for importance and class.
            If oStoreItem Is Nothing Then
                Return ""
            End If

            ' These are raw reads, as in GetCancelVCal; parameterised values come back as
            ' 'params:value'.
            ResponseOrganizer = GetVCALPropVal(VCal, "ORGANIZER")
            ResponseStartDate = GetVCALPropVal(VCal, "DTSTART")
            ResponseEndDate = GetVCALPropVal(VCal, "DTEND")
            UID = GetVCALPropVal(VCal, "UID")
            TimeStamp = GetVCALPropVal(VCal, "DTSTAMP")
            ResponseRRule = GetVCALPropVal(VCal, "RRULE")
            Location = GetVCALPropertyValueAsUTF8(VCal, "LOCATION")
            ' VALARM is excluded, so an alarm's DESCRIPTION is not taken for the event's.
            Description = GetVCALPropertyValueAsUTF8(VCal, "DESCRIPTION", "VALARM")


            ' Convert to vcal string line embeddable escape characters
            Description = Replace(Description, vbCrLf, "\n")

            ' METHOD:REPLY marks the message as an attendee's answer.
            ResponseVCal = ResponseVCal & "BEGIN:VCALENDAR" & vbCrLf
            ResponseVCal = ResponseVCal & "PRODID:-//CylaTia//WebMail 3.0//EN" & vbCrLf
            ResponseVCal = ResponseVCal & "VERSION:2.0" & vbCrLf
            ResponseVCal = ResponseVCal & "METHOD:REPLY" & vbCrLf

            ' Time zone of the start date
            TimeZoneStartText = GetVCalMultipartPropVal(ResponseStartDate, "TZID")

            ' Only a zone id known to modTimeZone produces a VTIMEZONE block.
            Dim userTz = GetTimeZonebyID(TimeZoneStartText)

            If userTz IsNot Nothing Then

                TimeZoneStartText = Trim(userTz.Id)

                ' The event is not occuring in UTC.
                If userTz.DisplayName.Length > 0 Then

                    ' The year comes from the bare DTSTART value, or is 0 when its first four
                    ' characters are not numeric.
                    Dim sYear As String = GetVCALPropVal(VCal, "DTSTART", , 1)
                    Dim iYear As Integer = 0

                    Try

                        iYear = CInt(Mid(sYear, 1, 4))

                    Catch ex As System.Exception
                    End Try

                    ' The generated block goes before BEGIN:VEVENT.
                    ResponseVCal = ResponseVCal & modTimeZone.GenerateVTimeZone(TimeZoneStartText, userTz, iYear)

                End If

            End If


            ResponseVCal = ResponseVCal & "BEGIN:VEVENT" & vbCrLf

            If Not String.IsNullOrEmpty(ResponseOrganizer) Then
                If ResponseOrganizer.Contains(":") Then
                    ResponseVCal = ResponseVCal & "ORGANIZER;" & ResponseOrganizer & vbCrLf
                Else
                    ResponseVCal = ResponseVCal & "ORGANIZER:" & ResponseOrganizer & vbCrLf
                End If
            End If

            ' Parameterised dates go after ';' and bare ones after ':', as in GetCancelVCal.
            If InStr(ResponseStartDate, ":") = 0 Then
                ResponseVCal = ResponseVCal & "DTSTART:" & ResponseStartDate & vbCrLf
            Else
                ResponseVCal = ResponseVCal & "DTSTART;" & ResponseStartDate & vbCrLf
            End If

            If InStr(ResponseEndDate, ":") = 0 Then
                ResponseVCal = ResponseVCal & "DTEND:" & ResponseEndDate & vbCrLf
            Else
                ResponseVCal = ResponseVCal & "DTEND;" & ResponseEndDate & vbCrLf
            End If

            ' LOCATION is written only when not empty.
            If Not String.IsNullOrEmpty(Location) Then
                ResponseVCal = ResponseVCal & "LOCATION:" & Location & vbCrLf
            End If

            If Not String.IsNullOrEmpty(Description) Then

                ' An HTML description is sent twice: as is in X-ALT-DESC with FMTTYPE=text/html,
                ' and with tags stripped as DESCRIPTION.
                If Description.StartsWith("<html",
                                           StringComparison.InvariantCultureIgnoreCase) Then

                    ResponseVCal = ResponseVCal &
                                        "X-ALT-DESC;FMTTYPE=text/html:" &
                                        Description & vbCrLf

                    ResponseVCal = ResponseVCal &
                                        "DESCRIPTION:" &
                                        modStrings.StripTags(Description) & vbCrLf

                Else

                    ResponseVCal = ResponseVCal &
                                        "DESCRIPTION:" &
                                        Description & vbCrLf

                End If

            End If

            ' The summary is written as the caller passed it, with no decoding.
            If Not String.IsNullOrEmpty(Summary) Then
                ResponseVCal = ResponseVCal & "SUMMARY:" & Summary & vbCrLf
            End If

            ' TRANSP and SEQUENCE are fixed; UID and DTSTAMP are copied even when empty.
            ResponseVCal = ResponseVCal & "TRANSP:OPAQUE" & vbCrLf
            ResponseVCal = ResponseVCal & "SEQUENCE:0" & vbCrLf
            ResponseVCal = ResponseVCal & "UID:" & UID & vbCrLf
            ResponseVCal = ResponseVCal & "DTSTAMP:" & TimeStamp & vbCrLf

            If Len(ResponseRRule) > 0 Then

                ResponseVCal = ResponseVCal & "RRULE:" & ResponseRRule & vbCrLf

            End If

            ' Importance and class come from the store item under the event's UID.
            ResponseVCal = ResponseVCal & "X-MICROSOFT-CDO-IMPORTANCE:" _
                & ImportanceFromString(oStoreItem.GetProperty(UID, "PR_BNP_Importance")) & vbCrLf

            ResponseVCal = ResponseVCal & "PRIORITY:5" & vbCrLf

            ResponseVCal = ResponseVCal & "CLASS:" _
                & GetVCalClassFromString(oStoreItem.GetProperty(UID, "PR_SENSITIVITY")) & vbCrLf

            ' Values other than 0, 1 and 2 leave PARTSTAT empty.
            Select Case ResponseType

                Case 0 ' Accepted
                    AttendeePartStatus = "ACCEPTED"

                Case 2 ' Decline
                    AttendeePartStatus = "DECLINED"

                Case 1
                    AttendeePartStatus = "TENTATIVE" ' Tentative

            End Select

            ' Example: ResponseType 1 gives
            ' 'ATTENDEE;PARTSTAT=TENTATIVE;ROLE=REQ-PARTICIPANT;RSVP=TRUE:MAILTO:' followed by the
            ' address.
            ResponseVCal = ResponseVCal & "ATTENDEE;" & "PARTSTAT=" & AttendeePartStatus _
                & ";ROLE=REQ-PARTICIPANT;RSVP=TRUE:" _
                & "MAILTO:" & AttendeeAddress & vbCrLf

            ' Only the responding attendee is listed; the event's other attendees are not copied
            ' into the reply.
            ResponseVCal = ResponseVCal & "END:VEVENT" & vbCrLf
            ResponseVCal = ResponseVCal & "END:VCALENDAR" & vbCrLf

            GetResponseVCal = ResponseVCal

        End Function

        ''' <summary>
        ''' Field bag describing one occurrence for DeleteOccurrence and UpdateOccurrence. Because
        ''' it is a class, the date changes those methods make are seen by the caller.
        ''' </summary>
        Public Class AppointmentItemInstanceProps

            ''' <summary>
            ''' Identifies the occurrence within the series. Its Kind, Utc or Local, decides how
            ''' RECURRENCE-ID values are matched and formatted.
            ''' </summary>
            Public OriginalStartDate As Date
            Public Subject As String
            Public AppointmentStartDate As Date
            Public HasAppointmentStartDate As Boolean
            Public AppointmentEndDate As Date
            Public HasAppointmentEndDate As Boolean
            Public Sensitivity As Integer
            Public AllDayEvent As Boolean
            ''' <summary>
            ''' When set, UpdateOccurrence leaves OriginalStartDate unshifted.
            ''' </summary>
            Public ParentIsAllDayEvent As Boolean
            ''' <summary>
            ''' Decides whether an exception's alarm is kept, created or removed.
            ''' </summary>
            Public ReminderSet As Boolean
            Public Location As String
            ''' <summary>
            ''' Positive minutes before the start, written to TRIGGER as -PT&lt;n&gt;M.
            ''' </summary>
            Public ReminderMinutesBeforeStart As Integer
            Public BusyStatus As Integer
            Public Offset As Integer
            Public Body As String
            Public BodyIsHTML As Boolean
            Public Sub New()
            End Sub
        End Class

        ''' <summary>
        ''' Holds an alarm duration split into days, hours and minutes with a sign, and converts it
        ''' to and from text such as -P1DT2H30M.
        ''' </summary>
        Public Class Trigger

            ''' <summary>
            ''' iSign below 0 means the alarm fires before the start. Parse sets -1 for a leading
            ''' '-' and 0 for '+', and GetValue writes '-' only when iSign is negative.
            ''' </summary>
            Public iSign As Integer
            Public Days As Integer
            Public Hours As Integer
            Public Mins As Integer

            Public Sub New()
                iSign = 0
                Days = 0
                Hours = 0
                Mins = 0
            End Sub

            ''' <summary>
            ''' Reads consecutive digits from iIndex and moves iIndex past them. When no digit is
            ''' there, for example at a letter, it returns False with iOut 0; a number too large for
            ''' Integer does the same.
            ''' </summary>
            Public Function ParseNumber(ByVal sIn As String, ByRef iOut As Integer, ByRef iIndex As Integer) As Boolean

                Dim bResult As Boolean = True

                Try

                    Dim sNumber As String = String.Empty
                    ' The loop stops at the first non-digit or at the end of the text, leaving
                    ' iIndex on that character.
                    While iIndex < sIn.Length AndAlso Char.IsDigit(sIn(iIndex))
                        sNumber += sIn(iIndex)
                        iIndex += 1
                    End While

                    ' An empty digit run fails TryParse, so a missing number is reported as False
                    ' with iOut 0.
                    If Not Integer.TryParse(sNumber, iOut) Then
                        iOut = 0
                        bResult = False
                    End If

                Catch ex As System.Exception
                    iOut = 0
                    bResult = False
                End Try

                Return bResult

            End Function

            ''' <summary>
            ''' Splits a minute count into days, hours and minutes; 1530 gives 1 day, 1 hour and 30
            ''' minutes. The sign field is not touched, so negative input gives negative parts.
            ''' </summary>
            Public Function SetMinutes(ByVal iMinutes As Integer) As Boolean

                Try

                    ' TimeSpan.FromMinutes does the carrying from minutes into hours and days.
                    Dim tsMinutes As TimeSpan = TimeSpan.FromMinutes(iMinutes)
                    Days = tsMinutes.Days
                    Hours = tsMinutes.Hours
                    Mins = tsMinutes.Minutes

                Catch ex As System.Exception
                End Try

            End Function

            ''' <summary>
            ''' Zero parts are left out, but 'T' is always written, so 15 minutes gives 'PT15M', 1
            ''' day gives 'P1DT', and all zeros give 'PT'.
            ''' </summary>
            Public Function GetValue() As String

                Dim sValue As String = String.Empty

                If iSign < 0 Then
                    sValue = "-"
                End If

                sValue += "P"

                ' Days go before 'T', as the date part of the duration.
                If Days > 0 Then
                    sValue += Days.ToString
                    sValue += "D"
                End If

                ' 'T' separates the date part from the hours and minutes.
                sValue += "T"

                If Hours > 0 Then
                    sValue += Hours.ToString
                    sValue += "H"
                End If

                If Mins > 0 Then
                    sValue += Mins.ToString
                    sValue += "M"
                End If

                Return sValue

            End Function

            ''' <summary>
            ''' Recombines the parts and applies the sign; 1 day, 2 hours and 30 minutes with a
            ''' negative sign give -1590.
            ''' </summary>
            Public Function GetTotalMinutes() As Integer

                Dim iTotal As Integer = Mins
                iTotal = iTotal + Hours * 60
                iTotal = iTotal + Days * 24 * 60

                ' The sign is applied once, to the total.
                If iSign < 0 Then
                    iTotal = iTotal * -1
                End If

                Return iTotal

            End Function

            ''' <summary>
            ''' Parses a duration that contains exactly one 'T'. The part before it gives the sign,
            ''' the 'P' and the days; the part after it gives hours and minutes. Example: -PT15M
            ''' gives iSign -1 and Mins 15, and PT1H30M gives Hours 1 and Mins 30. Text without
            ''' exactly one 'T' leaves the fields unchanged and still returns True.
            ''' </summary>
            Public Function Parse(ByVal sIn As String) As Boolean

                Dim bResult As Boolean = True
                Dim sParts() As String
                Dim iIndex As Integer
                Dim iValue As Integer
                Dim sDatePart As String
                Dim sTimePart As String

                Try

                    iIndex = 0
                    ' Splitting on 'T' separates the date part from the time part.
                    sParts = sIn.Split("T"c)

                    ' Only a split into exactly two parts is parsed.
                    If sParts.Length = 2 Then

                        sDatePart = sParts(0)

                        ' An optional sign comes first, before the 'P'.
                        If sDatePart(iIndex) = "-" Then
                            iIndex += 1
                            iSign = -1
                        ElseIf sDatePart(iIndex) = "+" Then
                            iIndex += 1
                            iSign = 0
                        End If

                        ' The 'P' is skipped when present.
                        If sDatePart(iIndex) = "P" Then
                            iIndex += 1
                        End If

                        ' iValue is reset so that a missing day count cannot carry a value over.
                        iValue = 0
                        ParseNumber(sDatePart, iValue, iIndex)
                        If iIndex < sDatePart.Length AndAlso sIn(iIndex) = "D" Then
                            Days = iValue
                            iIndex += 1
                        End If

                        ' The time part is parsed from its own start.
                        sTimePart = sParts(1)
                        iIndex = 0
                        ParseNumber(sTimePart, iValue, iIndex)
                        ' A number followed by 'H' is the hours; the next number is then read for
                        ' the minutes.
                        If iIndex < sTimePart.Length AndAlso sTimePart(iIndex) = "H" Then
                            Hours = iValue
                            iIndex += 1
                            ParseNumber(sTimePart, iValue, iIndex)
                        End If

                        ' A number followed by 'M' is the minutes, whether or not hours came
                        ' first.
                        If iIndex < sTimePart.Length AndAlso sTimePart(iIndex) = "M" Then
                            Mins = iValue
                            iIndex += 1
                        End If

                    End If

                Catch ex As System.Exception
                    bResult = False
                End Try

                Return bResult

            End Function

        End Class

        ''' <summary>
        ''' Splits a qualifier such as 'LOCATION;ENCODING=QUOTED-PRINTABLE;CHARSET=UTF-8' at the
        ''' first ';' into Label 'LOCATION' and Attributes
        ''' 'ENCODING=QUOTED-PRINTABLE;CHARSET=UTF-8'. Without a ';', Attributes stays Nothing.
        ''' </summary>
        Public Class VDataValueProperties

            Public Label As String
            Public Attributes As String

            ''' <summary>
            ''' The qualifier is split as soon as the object is constructed.
            ''' </summary>
            Public Sub New(ByVal PropertyName As String)
                Parse(PropertyName)
            End Sub

            Public Function Parse(ByVal PropertyName As String) As Boolean

                Dim iPos As Integer = PropertyName.IndexOf(";")
                ' A ';' at index 0 does not split, so the whole text becomes the Label.
                If iPos > 0 Then
                    Label = PropertyName.Substring(0, iPos)
                    Attributes = PropertyName.Substring(iPos + 1)
                Else
                    Label = PropertyName
                End If

                Return False

            End Function

        End Class

        ''' <summary>
        ''' Value-type record of an appointment's stored fields, recurrence settings included, with
        ''' lists of modified and deleted occurrences. As a Structure it is copied on assignment,
        ''' but the two lists inside it are still shared references.
        ''' </summary>
        Public Structure AppointmentItemProps

            Public ID As String
            Public Subject As String
            Public ModifiedDate As Integer
            Public AppointmentStartDate As System.DateTime
            Public AppointmentEndDate As System.DateTime
            Public Sensitivity As Integer
            Public AllDayEvent As Boolean
            Public ParentIsAllDayEvent As Boolean
            Public NoEndDate As Integer
            Public Occurrences As Integer
            Public PatternStartDate As System.DateTime
            Public PatternEndDate As System.DateTime
            Public RecurrenceDayOfMonth As Integer
            Public RecurrenceDayOfWeekMask As Integer
            Public RecurrenceMonthOfYear As Integer
            Public RecurrenceType As Integer
            Public RecurrenceState As Integer
            Public RecurrenceInstance As Integer
            Public RecurrenceInterval As Integer
            Public BusyStatus As Integer
            Public IsRecurring As Integer
            Public ReminderSet As Boolean
            Public Location As String
            Public ReminderMinutesBeforeStart As Integer
            ''' <summary>
            ''' The list holds AppointmentItemInstanceProps objects, the same type the occurrence
            ''' methods edit.
            ''' </summary>
            Public ModifiedOccurrences As List(Of AppointmentItemInstanceProps)
            Public DeletedOccurences As List(Of System.DateTime)
            Public InstanceDate As Date
            Public InstanceType As Integer
            Public StartDateOffset As Integer
            Public Body As String
            Public BodyIsHTML As Boolean

        End Structure

        ''' <summary>
        ''' Layout passed by reference to the native appointment functions: four fixed-length
        ''' in-line character buffers of 256, 256, 64 and 8192 characters, followed by an Integer
        ''' size. Field order and the SizeConst values define the layout the native side reads and
        ''' writes, so they must stay in step with it.
        ''' </summary>
        Public Structure IAPPOINTMENTITEMTYPE
            ''' <summary>
            ''' MarshalAs ByValTStr is what places each string in the structure as a fixed-size
            ''' buffer when it is marshalled; VBFixedString gives the same length for VB file I/O.
            ''' </summary>
            <VBFixedString(256), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)>
            Public Mailbox As String
            <VBFixedString(256), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)>
            Public Postoffice As String
            <VBFixedString(64), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>
            Public MessageID As String
            ''' <summary>
            ''' The data buffer caps one chunk at 8192 characters, which is why item data is moved
            ''' in chunks.
            ''' </summary>
            <VBFixedString(8192), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8192)>
            Public ItemData As String
            ''' <summary>
            ''' Filled by the native side after each call and copied into the ItemDataSize field by
            ''' the wrappers.
            ''' </summary>
            Public ItemDataSize As Integer
        End Structure

#End Region

    End Class

End Namespace
