' Converts date text to Date values and back for calendar and mail data. It handles dashed
' "yyyy-MM-dd HH:mm:ss" strings, compact vCalendar stamps like "yyyyMMddTHHmmss" ending in "Z" or
' a ±hhmm offset, and MIME header dates. The parsers cut the text at fixed positions or split it
' on separators, then pass the pieces to GetDateFromDateElements. That function builds the day
' with DateSerial and GetMonthNumber and adds the time as an OLE day fraction;
' ApplyTimeZoneOffsetToDate then shifts by a text offset to reach UTC. GetDateElements and
' GetDateValue turn a VDataValue into UTC using a bias in minutes taken from a calendar, a zone id
' or an inherited fallback, and TimeZoneBias parses "PT..H..M" offsets. Several parsers use On
' Error Resume Next, so bad input gives partly filled or default values instead of exceptions.
Imports PriraTo.DAVLIB

Public Module modTime

    Private Declare Function FileTimeToLocalFileTime Lib "kernel32" (ByRef lpFileTime As FILETIME, ByRef lpLocalFileTime As FILETIME) As Integer
    Private Declare Function LocalFileTimeToFileTime Lib "kernel32" (ByRef lpLocalFileTime As FILETIME, ByRef lpFileTime As FILETIME) As Integer
    Private Declare Function FileTimeToSystemTime Lib "kernel32" (ByRef lpFileTime As FILETIME, ByRef lpSystemTime As SYSTEMTIME) As Integer
    Private Declare Function SystemTimeToFileTime Lib "kernel32" (ByRef lpSystemTime As SYSTEMTIME, ByRef lpFileTime As FILETIME) As Integer
    ''' <summary>
    ''' Win32 file time as two 32-bit halves, laid out to match the kernel32 Declare signatures
    ''' above.
    ''' </summary>
    Private Structure FILETIME
        Dim dwLowDateTime As Integer
        Dim dwHighDateTime As Integer
    End Structure
    ''' <summary>
    ''' Field order and 16-bit widths must match the kernel32 SYSTEMTIME layout, so members must not
    ''' be reordered.
    ''' </summary>
    Private Structure SYSTEMTIME
        Dim wYear As Int16
        Dim wMonth As Int16
        Dim wDayOfWeek As Int16
        Dim wDay As Int16
        Dim wHour As Int16
        Dim wMinute As Int16
        Dim wSecond As Int16
        Dim wMilliseconds As Int16
    End Structure
    ''' <summary>
    ''' Copies the calendar fields only; wDayOfWeek and wMilliseconds keep whatever the passed
    ''' structure already held.
    ''' </summary>
    Private Sub DateToSystemTime(ByVal the_date As Date, ByRef system_time As SYSTEMTIME)
        system_time.wYear = Year(the_date)
        system_time.wMonth = Month(the_date)
        system_time.wDay = Day(the_date)
        system_time.wHour = Hour(the_date)
        system_time.wMinute = Minute(the_date)
        system_time.wSecond = Second(the_date)
    End Sub      ' DateToSystemTime

    Private Sub SystemTimeToDate(ByRef system_time As SYSTEMTIME, ByRef the_date As Date)
        ' Builds zero-padded year-first text and assigns it to a Date, so VB's implicit
        ' String-to-Date conversion does the parsing; for example year 7, month 3 gives
        ' "0007-03-..".
        the_date = System.String.Format("{0:d4}", system_time.wYear) & "-" & System.String.Format("{0:d2}", system_time.wMonth) & "-" & System.String.Format("{0:d2}", system_time.wDay) & " " & System.String.Format("{0:d2}", system_time.wHour) & ":" & System.String.Format("{0:d2}", system_time.wMinute) & ":" & System.String.Format("{0:d2}", system_time.wSecond)
    End Sub      ' SystemTimeToDate

    ''' <summary>
    ''' Converts a local date to UTC and returns it as a string in the current culture's format.
    ''' The ByRef argument is copied and never changed. The conversion uses the machine's current
    ''' time zone offset (daylight saving included), whatever the date being converted.
    ''' </summary>
    Public Function LocalToUTC(ByRef dLocalDate As Date) As String
        Dim local_ft As FILETIME
        Dim utc_ft As FILETIME
        Dim utc_st As SYSTEMTIME
        Dim dConverted As Date = dLocalDate

        dConverted = dConverted - TimeZoneInfo.Local.GetUtcOffset(Date.Now)

        LocalToUTC = dConverted.ToString

    End Function

    ''' <summary>
    ''' Mirror of LocalToUTC: adds the machine's current UTC offset instead of subtracting it, so
    ''' with an offset of +02:00 a value of 10:00 becomes 12:00. The ByRef argument is copied into
    ''' dConverted and left unchanged, and the result is culture-formatted text.
    ''' </summary>
    Public Function UTCToLocal(ByRef dUTCDate As Date) As String
        Dim local_ft As FILETIME
        Dim utc_ft As FILETIME
        Dim local_st As SYSTEMTIME
        Dim dConverted As Date = dUTCDate

        dConverted = dConverted + TimeZoneInfo.Local.GetUtcOffset(Date.Now)

        UTCToLocal = dConverted.ToString

    End Function

    ''' <summary>
    ''' Turns a wall time that carries a text offset such as "-0500", "+05:30" or "+0530" into UTC
    ''' by removing the offset, then subtracts lMinutes more. Hours are always characters 2-3, and
    ''' minutes start at character 5 when a colon follows, otherwise at 4. Example: 14:30 with
    ''' "-0500" gives +5h = 19:30, and lMinutes 0 leaves it at 19:30. An offset not starting with
    ''' "-" or "+", such as "Z" or "GMT", only applies lMinutes.
    ''' </summary>
    Public Function ApplyTimeZoneOffsetToDate(ByVal FixedDate As Date, ByVal TimeOffset As String, ByVal lMinutes As Integer) As Date

        Dim lHours As Integer, lMins As Integer, sPart As String

        ' Only this branch guards DateAdd; if the shift leaves the Date range, the input is
        ' returned unchanged. In the signed branches below, a non-numeric offset makes CInt throw
        ' to the caller.
        If TimeOffset = "" Then
            Try
                ApplyTimeZoneOffsetToDate = DateAdd(DateInterval.Minute, -1 * lMinutes, FixedDate)
            Catch ex As Exception
                ApplyTimeZoneOffsetToDate = FixedDate
            End Try
            Exit Function
        End If

        sPart = Mid(TimeOffset, 1, 1)
        If sPart = "-" Then
            lHours = CInt(Mid(TimeOffset, 2, 2))
            ' InStr returns a position, and any nonzero position counts as True, so a colon
            ' anywhere after the sign selects the "+hh:mm" layout.
            If InStr(2, TimeOffset, ":") Then
                lMins = CInt(Mid(TimeOffset, 5))
            Else
                lMins = CInt(Mid(TimeOffset, 4))
            End If

            FixedDate = DateAdd(DateInterval.Hour, lHours, FixedDate)
            FixedDate = DateAdd(DateInterval.Minute, lMins, FixedDate)
            ApplyTimeZoneOffsetToDate = DateAdd(DateInterval.Minute, -1 * lMinutes, FixedDate)
            Exit Function
        End If

        If sPart = "+" Then
            lHours = CInt(Mid(TimeOffset, 2, 2))
            If InStr(2, TimeOffset, ":") Then
                lMins = CInt(Mid(TimeOffset, 5))
            Else
                lMins = CInt(Mid(TimeOffset, 4))
            End If

            ' A positive offset means local time is ahead of UTC, so the hours and minutes are
            ' subtracted; "+0130" at 10:00 gives 08:30.
            FixedDate = DateAdd(DateInterval.Hour, -1 * lHours, FixedDate)
            FixedDate = DateAdd(DateInterval.Minute, -1 * lMins, FixedDate)
            ApplyTimeZoneOffsetToDate = DateAdd(DateInterval.Minute, -1 * lMinutes, FixedDate)
            Exit Function
        End If


        ApplyTimeZoneOffsetToDate = DateAdd(DateInterval.Minute, -1 * lMinutes, FixedDate)
    End Function

    ''' <summary>
    ''' Parses offsets the same way as ApplyTimeZoneOffsetToDate but keeps the sign of the text:
    ''' "-05:30" gives 5*60+30 = 330, returned as -330, and "+0100" gives 60. Empty text or any
    ''' other first character returns 0.
    ''' </summary>
    Public Function ConvertTextOffsetToMinutes(ByVal TimeOffset As String) As Integer
        If TimeOffset = "" Then
            ConvertTextOffsetToMinutes = 0
            Exit Function
        End If

        Dim lHours As Integer, lMins As Integer, sPart As String, lRet As Integer

        sPart = Mid(TimeOffset, 1, 1)
        If sPart = "-" Then
            lHours = CInt(Mid(TimeOffset, 2, 2))
            If InStr(2, TimeOffset, ":") Then
                lMins = CInt(Mid(TimeOffset, 5))
            Else
                lMins = CInt(Mid(TimeOffset, 4))
            End If

            lRet = CInt(lHours * 60)
            lRet = CInt(lRet + lMins)
            ConvertTextOffsetToMinutes = -1 * lRet
            Exit Function
        ElseIf sPart = "+" Then
            lHours = CInt(Mid(TimeOffset, 2, 2))
            If InStr(2, TimeOffset, ":") Then
                lMins = CInt(Mid(TimeOffset, 5))
            Else
                lMins = CInt(Mid(TimeOffset, 4))
            End If
            lRet = CInt(lHours * 60)
            lRet = CInt(lRet + lMins)
            ConvertTextOffsetToMinutes = lRet
            Exit Function
        End If

        ConvertTextOffsetToMinutes = 0
    End Function

    ''' <summary>
    ''' GMTOffset is in minutes with the sign opposite to the label, so negative values print "+"
    ''' and zero prints "Z". Trace for -330: -330\60 = -5 because integer division truncates toward
    ''' zero, Minutes = -330 - (-300) = -30, both made absolute, giving "+0530". 300 gives "-0500".
    ''' </summary>
    Public Function GetVCalOffsetLabel(ByVal GMTOffset As Int64) As String
        Dim sRetVal As String = ""
        If GMTOffset = 0 Then
            sRetVal = "Z"
        Else
            If (GMTOffset < 0) Then
                sRetVal = "+"
            Else
                sRetVal = "-"
            End If
            Dim Hours As Int64 = GMTOffset \ 60
            ' The integral results are returned in integral hours.
            Dim Minutes As Int64 = GMTOffset - (Hours * 60)
            ' The minutes must be computed manually.
            Hours = Math.Abs(Hours)
            Minutes = Math.Abs(Minutes)


            sRetVal += Hours.ToString("00") + Minutes.ToString("00")


        End If

        Return sRetVal

    End Function

    ''' <summary>
    ''' Formats the date's own fields in 24-hour form and appends the offset label; the time is not
    ''' shifted by GMTOffset. Example: 14:30:00 with offset 0 gives "...T143000Z". The ByRef date is
    ''' only read.
    ''' </summary>
    Public Function GetVCalDateString(ByRef oDate As System.DateTime, Optional ByVal GMTOffset As Int64 = 0) As String
        On Error Resume Next
        Dim sDate As String
        sDate = oDate.ToString("yyyyMMdd") + "T" + oDate.ToString("HHmmss") + GetVCalOffsetLabel(GMTOffset)
        Return sDate

    End Function

    ''' <summary>
    ''' Expects the year at characters 1-4, month at 6-7, day at 9-10 and time from 12. The
    ''' separators at 5, 8 and 11 are not checked, so "T" and a space both work. Null, empty or
    ''' unparsable text returns the current local time, not a sentinel.
    ''' </summary>
    Public Function UTDateToVBDate(ByVal UTDate As String) As Date
        If Not String.IsNullOrEmpty(UTDate) Then
            Try
                Dim sYear As String, sMonth As String, sDay As String, sTime As String
                sYear = Mid(UTDate, 1, 4)
                sMonth = Mid(UTDate, 6, 2)
                sDay = Mid(UTDate, 9, 2)
                sTime = Mid(UTDate, 12)
                UTDateToVBDate = GetDateFromDateElements(sYear, sMonth, sDay, sTime)
            Catch ex As Exception
                UTDateToVBDate = Date.Now
            End Try
        Else
            Return Date.Now
        End If
    End Function

    ''' <summary>
    ''' Same fixed-position slicing, returning an OLE Automation day number. Under On Error Resume
    ''' Next, a failure inside the Return expression falls through to End Function, so the result is
    ''' the Double default 0.
    ''' </summary>
    Public Function UTDateToDBLDate(ByVal UTDate As String) As Double
        On Error Resume Next
        Dim sYear As String, sMonth As String, sDay As String, sTime As String
        sYear = Mid(UTDate, 1, 4)
        sMonth = Mid(UTDate, 6, 2)
        sDay = Mid(UTDate, 9, 2)
        sTime = Mid(UTDate, 12)
        Return GetDateFromDateElements(sYear, sMonth, sDay, sTime).ToOADate
    End Function

    ''' <summary>
    ''' Rounds to the nearest midnight: 12:00 or later goes to the next day. DateSerial normalizes
    ''' Day + 1, so the last day of a month rolls into the 1st of the next.
    ''' </summary>
    Public Function RoundDate(ByVal MyDate As Date) As Date
        If MyDate.Hour >= 12 Then
            Return DateSerial(MyDate.Year, MyDate.Month, MyDate.Day + 1)
        Else
            Return DateSerial(MyDate.Year, MyDate.Month, MyDate.Day)
        End If
    End Function

    Public Function YearStartDate(ByVal MyDate As Date) As Date
        Return DateSerial(MyDate.Year, 1, 1)
    End Function

    Public Function MonthStartDate(ByVal MyDate As Date) As Date
        Return DateSerial(MyDate.Year, MyDate.Month, 1)
    End Function

    ''' <summary>
    ''' Drops the time of day, keeping year, month and day.
    ''' </summary>
    Public Function WholeDate(ByVal MyDate As Date) As Date
        Return DateSerial(MyDate.Year, MyDate.Month, MyDate.Day)
    End Function

    ''' <summary>
    ''' Same slicing as UTDateToVBDate, but errors are swallowed instead of caught, so bad text
    ''' returns Date's default value rather than the current time.
    ''' </summary>
    Public Function UTDateToDate(ByVal UTDate As String) As Date
        On Error Resume Next
        Dim sYear As String, sMonth As String, sDay As String, sTime As String
        sYear = Mid(UTDate, 1, 4)
        sMonth = Mid(UTDate, 6, 2)
        sDay = Mid(UTDate, 9, 2)
        sTime = Mid(UTDate, 12)
        Return GetDateFromDateElements(sYear, sMonth, sDay, sTime)
    End Function


    ''' <summary>
    ''' The day part is built only when year, month and day are all non-empty; otherwise ldate stays
    ''' at Date's default. The time is added as a fraction of a day: CDate of a time-only string
    ''' lands on the OLE base day, so "18:00:00" contributes 0.75. Summing OLE doubles keeps
    ''' millisecond precision at most.
    ''' </summary>
    Public Function GetDateFromDateElements(ByVal sYear As String, ByVal sMonth As String, ByVal sDay As String, ByVal sTime As String) As Date
        Dim ldate As New Date
        Dim dbldate As Double, MyDate As Date, sDateFormat As String
        sDateFormat = "EN"
        If sYear <> "" And sMonth <> "" And sDay <> "" Then
            ' GetMonthNumber accepts either "Mar" or "03". DateSerial normalizes out-of-range
            ' parts, so month 13 becomes January of the next year instead of failing.
            ldate = DateSerial(CLng(sYear), GetMonthNumber(sMonth), CLng(sDay))
        End If
        dbldate = ldate.ToOADate
        If sTime <> "" Then
            ' CDate parses the time with the current culture's rules, and any date part in sTime
            ' would be added on top of ldate.
            MyDate = CDate(sTime)
            dbldate = dbldate + MyDate.ToOADate
        End If
        Return Date.FromOADate(dbldate)
    End Function

    ''' <summary>
    ''' Parses vCalendar values, including "TZID=...:" and "VALUE=DATE:" parameter prefixes, basic
    ''' "yyyyMMddTHHmmss" with an optional "Z" or ±hhmm, and the colon form "HH:mm:ss". Example:
    ''' "...T143000-0500" gives time "14:30:00" and offset "-0500", which ApplyTimeZoneOffsetToDate
    ''' moves to 19:30. The named zone after TZID is discarded, so such values return their wall
    ''' time unshifted.
    ''' </summary>
    Public Function VCalDateToVBDate(ByVal UTDate As String) As Date

        If InStr(UTDate, "TZID=", CompareMethod.Text) > 0 Then
            Dim iPos As Integer
            iPos = InStr(UTDate, ":", CompareMethod.Text)
            ' The iPos < Len check keeps the text intact when the colon is the last character,
            ' instead of cutting it to an empty string.
            If iPos > 0 And iPos < Len(UTDate) Then UTDate = Mid(UTDate, iPos + 1)
        End If

        If InStr(UTDate, "VALUE=DATE") Then
            ' When no colon is found, InStr gives 0 and Mid starts at 1, leaving the text
            ' unchanged.
            UTDate = Mid(UTDate, InStr(UTDate, ":") + 1)
        End If
        Dim sYear As String, sMonth As String, sDay As String, sTime As String, sOffset As String
        sYear = Mid(UTDate, 1, 4)
        sMonth = Mid(UTDate, 5, 2)
        sDay = Mid(UTDate, 7, 2)
        sTime = ""
        sOffset = ""
        ' Error suppression starts only here, after the fixed slicing, and covers the time split
        ' and the final conversion.
        On Error Resume Next
        If InStr(UTDate, "T") Then
            Dim sTimeAndZone As String
            ' After the prefixes are removed the text begins with digits, so the first "T" is the
            ' date/time separator.
            sTimeAndZone = Split(UTDate, "T")(1)
            ' Colon form: "14:30:00-05:00" yields the first 8 characters as time and "-05:00" as
            ' offset, which the colon branch of ApplyTimeZoneOffsetToDate handles.
            If InStr(1, sTimeAndZone, ":") Then
                sTime = Mid(sTimeAndZone, 1, 8)
                sOffset = Mid(sTimeAndZone, 9)
            Else
                sTime = Mid(sTimeAndZone, 1, 2) + ":" + Mid(sTimeAndZone, 3, 2) + ":" + Mid(sTimeAndZone, 5, 2)
                sOffset = Mid(sTimeAndZone, 7)
            End If
        Else
            sTime = "00:00:00"
        End If

        ' "Z" and a missing offset both return the parsed wall time with no shift.
        If sOffset = "Z" Or sOffset = "" Then
            Return GetDateFromDateElements(sYear, sMonth, sDay, sTime)
        Else
            Return ApplyTimeZoneOffsetToDate(GetDateFromDateElements(sYear, sMonth, sDay, sTime), sOffset, 0)
        End If

    End Function

    ''' <summary>
    ''' Reads "yyyy-M-d" by splitting on "-"; extra parts such as a time are ignored. Empty or
    ''' invalid text returns Nothing, which is Date's default value. Month and day rely on implicit
    ''' String-to-Integer conversion.
    ''' </summary>
    Public Function GetDateFromString(ByVal sLocalDateStr As String) As Date
        Try
            If Not String.IsNullOrEmpty(sLocalDateStr) Then
                Dim sParts() As String
                Dim iYear As Integer
                Dim iMonth As Integer
                Dim iDay As Integer
                Dim iHour As Integer = 0
                Dim iMinute As Integer = 0

                sParts = Split(sLocalDateStr, "-")
                iYear = CInt(sParts(0))
                iMonth = sParts(1)
                iDay = sParts(2)

                Return New Date(iYear, iMonth, iDay)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads "yyyy-MM-dd" or the five-part "yyyy-MM-dd-HH-mm". Hour and minute are used only when
    ''' FullDate is True and there are exactly five parts. Offset minutes are then added, so a
    ''' positive value moves the result later. Because errors are swallowed, malformed text leaves
    ''' dt at its default before the shift.
    ''' </summary>
    Public Function GetGMTDateFromString(ByVal sLocalDateStr As String, Optional ByVal Offset As Int64 = 0, Optional ByVal FullDate As Boolean = True) As Date
        On Error Resume Next
        Dim sParts() As String
        Dim iYear As Integer
        Dim iMonth As Integer
        Dim iDay As Integer
        Dim iHour As Integer = 0
        Dim iMinute As Integer = 0
        Dim dt As Date

        sParts = Split(sLocalDateStr, "-")
        iYear = CInt(sParts(0))
        iMonth = sParts(1)
        iDay = sParts(2)
        If FullDate Then
            If sParts.Length = 5 Then
                iHour = sParts(3)
                iMinute = sParts(4)
            End If

            dt = New Date(iYear, iMonth, iDay, iHour, iMinute, 0, 0)
        Else
            dt = New Date(iYear, iMonth, iDay)
        End If

        If Offset <> 0 Then
            dt = DateAdd(DateInterval.Minute, Offset, dt)
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Tries five exact layouts in order and keeps the first success, with en-US as the default
    ''' culture. Every "Z" is removed first, so a UTC-marked input parses as an unspecified-kind
    ''' value. sInput must not be Nothing, because Replace is called on it.
    ''' </summary>
    Public Function TryParseDate(ByRef dt As Date, ByVal sInput As String, Optional DateCulture As Globalization.CultureInfo = Nothing) As Boolean
        If DateCulture Is Nothing Then
            DateCulture = New System.Globalization.CultureInfo("en-US")
        End If

        sInput = sInput.Replace("Z", "")

        TryParseDate = Date.TryParseExact(sInput, "yyyy-MM-dd HH:mm", DateCulture, Globalization.DateTimeStyles.None, dt)

        If Not TryParseDate Then TryParseDate = Date.TryParseExact(sInput, "yyyy-MM-dd", DateCulture, Globalization.DateTimeStyles.None, dt)
        If Not TryParseDate Then TryParseDate = Date.TryParseExact(sInput, "yyyy-MM-ddTHH:mm", DateCulture, Globalization.DateTimeStyles.None, dt)
        ' This layout matches the text produced by ConvertMimeDateToUTDate.
        If Not TryParseDate Then TryParseDate = Date.TryParseExact(sInput, "yyyy-MM-ddTHH:mm:ss", DateCulture, Globalization.DateTimeStyles.None, dt)
        If Not TryParseDate Then TryParseDate = Date.TryParseExact(sInput, "yyyy-MM-dd-HH-mm", DateCulture, Globalization.DateTimeStyles.None, dt)


        If Not TryParseDate Then
            TryParseDate = False
        End If
    End Function

    ''' <summary>
    ''' Compares calendar fields only, ignoring time of day and DateTimeKind, so a UTC and a local
    ''' value with the same fields count as the same day.
    ''' </summary>
    Public Function IsSameDay(ByRef Date1 As DateTime, ByRef Date2 As DateTime) As Boolean
        If Date1.Year = Date2.Year And Date1.Month = Date2.Month And Date1.Day = Date2.Day Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Three-letter English month abbreviations match in any case. Anything else goes through
    ''' CShort, so "03" gives 3 while "March" throws InvalidCastException.
    ''' </summary>
    Public Function GetMonthNumber(ByRef sMonth As String) As Int16
        Select Case UCase(sMonth)
            Case "JAN"
                GetMonthNumber = 1
            Case "FEB"
                GetMonthNumber = 2
            Case "MAR"
                GetMonthNumber = 3
            Case "APR"
                GetMonthNumber = 4
            Case "MAY"
                GetMonthNumber = 5
            Case "JUN"
                GetMonthNumber = 6
            Case "JUL"
                GetMonthNumber = 7
            Case "AUG"
                GetMonthNumber = 8
            Case "SEP"
                GetMonthNumber = 9
            Case "OCT"
                GetMonthNumber = 10
            Case "NOV"
                GetMonthNumber = 11
            Case "DEC"
                GetMonthNumber = 12
            Case Else
                GetMonthNumber = CShort(sMonth)
        End Select
    End Function
    ''' <summary>
    ''' Text up to the first ";" is dropped, as in header lines where the date follows a semicolon.
    ''' The rest is trimmed, split on single spaces, and a trailing "(comment)" token is removed.
    ''' The token count then picks the layout: 5 tokens "d Mon yyyy time offset", 6 with a leading
    ''' weekday, 7 with one more leading token and a colon offset. Example: "Tue, 5 Mar &lt;yyyy&gt;
    ''' 14:30:00 -0500" has 6 tokens and becomes 19:30 UTC. Repeated spaces create empty tokens and
    ''' change the count.
    ''' </summary>
    Public Function ParseMimeDate(ByVal sDate As String, ByRef VBDateFormat As Date) As Boolean

        Try
            If InStr(sDate, ";") Then sDate = Split(sDate, ";")(1)

            sDate = Trim(sDate)

            Dim sStr() As String
            sStr = Split(sDate, " ")
            If sStr(sStr.Length - 1).StartsWith("(") AndAlso sStr(sStr.Length - 1).EndsWith(")") Then
                ReDim Preserve sStr(sStr.Length - 2) 'Strip out the last section from the array.
            End If
            Dim sYear As String, sMonth As String, sDay As String, sTime As String, sOffset As String
            Select Case UBound(sStr)
                Case 4
                    sYear = sStr(2)
                    ' The month number is stored back as text such as "3"; GetMonthNumber runs
                    ' again inside GetDateFromDateElements and converts it with CShort.
                    sMonth = GetMonthNumber(sStr(1))
                    sDay = sStr(0)
                    sTime = sStr(3)
                    sOffset = sStr(4)
                Case 5
                    sYear = sStr(3)
                    sMonth = GetMonthNumber(sStr(2))
                    sDay = sStr(1)
                    sTime = sStr(4)
                    sOffset = sStr(5)
                Case 6
                    sYear = sStr(4)
                    sMonth = GetMonthNumber(sStr(3))
                    sDay = sStr(2)
                    sTime = sStr(5)
                    sOffset = sStr(6)
                    sOffset = Replace(sOffset, ":", "")
                Case Else
                    Return False
            End Select
            ' Named zones such as "GMT" or "EST" reach ApplyTimeZoneOffsetToDate without a sign
            ' and are not shifted.
            If Len(sOffset) > 0 Then
                VBDateFormat = ApplyTimeZoneOffsetToDate(GetDateFromDateElements(sYear, sMonth, sDay, sTime), sOffset, 0)
            Else
                VBDateFormat = GetDateFromDateElements(sYear, sMonth, sDay, sTime)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the UTC-shifted value as "yyyy-MM-ddTHH:mm:ss", or an empty string when
    ''' ParseMimeDate fails.
    ''' </summary>
    Public Function ConvertMimeDateToUTDate(ByVal sDate As String) As String
        Dim VBDateFormat As Date
        If ParseMimeDate(sDate, VBDateFormat) Then
            ConvertMimeDateToUTDate = VBDateFormat.ToString("yyyy-MM-ddTHH:mm:ss")
        Else
            ConvertMimeDateToUTDate = ""
        End If
    End Function

    ''' <summary>
    ''' Maps two-letter language codes, plus "PT-BR" and "ZH-TW", case-insensitively to culture
    ''' names; unknown codes fall back to "en-US".
    ''' </summary>
    Public Function ConvertLanguageToCulture(ByVal sLanguage As String) As String
        Select Case UCase(sLanguage)
            Case "CA"
                Return "ca-ES"
            Case "DE"
                Return "de-DE"
            Case "EL"
                Return "el-GR"
            Case "EN"
                Return "en-US"
            Case "ES"
                Return "es-ES"
            Case "FR"
                Return "fr-FR"
            Case "HU"
                Return "hu-HU"
            Case "IT"
                Return "it-IT"
            Case "JA"
                Return "ja-JP"
            Case "KO"
                Return "ko-KR"
            Case "NL"
                Return "nl-NL"
            Case "PT"
                Return "pt-PT"
            Case "PT-BR"
                Return "pt-BR"
            Case "RU"
                Return "ru-RU"
            Case "SK"
                Return "sk-SK"
            Case "TH"
                Return "th-TH"
            Case "TR"
                Return "tr-TR"
            Case "ZH"
                Return "zh-CN"
            Case "ZH-TW"
                Return "zh-TW"
            Case Else
                Return "en-US"
        End Select
    End Function

    ''' <summary>
    ''' Fills dp, creating it when Nothing, from the text of vdv. Its value is reset to MinValue
    ''' first, so callers see MinValue when False is returned, which happens only for a missing or
    ''' empty value. When converting to GMT and the parsed offset is neither "Z" nor "GMT", the bias
    ''' comes from the calendar's zone definition, negated; then from the system zone id; then from
    ''' InheritedBias. The bias is added in minutes, so a bias of 300 turns 14:30 into 19:30 UTC.
    ''' </summary>
    Public Function GetDateElements(ByRef dp As DateElements, ByRef vdv As VDataValue, Optional ByVal bConvertToGMT As Boolean = True, Optional InheritedBias As Integer = 0, Optional ByRef oVCalendar As VCalendar = Nothing) As Boolean
        Dim bRet As Boolean

        bRet = True

        If dp Is Nothing Then
            dp = New DateElements
        End If

        dp.value = Date.MinValue

        If vdv Is Nothing OrElse vdv.Value = "" Then
            bRet = False
            Return bRet
        End If

        If Not String.IsNullOrEmpty(vdv.Value) Then
            dp.Parse(vdv.Value)
            If bConvertToGMT Then
                If dp.sOffset <> "Z" And dp.sOffset <> "GMT" Then 'time not already converted to GMT
                    Dim sTmpttTimeZone As String = DateElements.GetTimeZoneAttribute(vdv.Attributes)
                    If Not String.IsNullOrEmpty(sTmpttTimeZone) Then
                        If oVCalendar IsNot Nothing Then
                            dp.TimeZoneBias = -1 * VCalendar.GetTimeZoneOffsetForDate(oVCalendar, dp.value, sTmpttTimeZone)
                        Else
                            If Not TimeZoneBias.GetTimeZoneBiasById(dp.value, sTmpttTimeZone, dp.TimeZoneBias) Then
                                dp.TimeZoneBias = InheritedBias
                            End If
                        End If
                    Else
                        dp.TimeZoneBias = InheritedBias
                    End If
                End If
            Else
                ' Without conversion the value is only marked Local; the bias step below still
                ' runs if dp already holds a nonzero bias.
                dp.value = Date.SpecifyKind(dp.value, DateTimeKind.Local)
            End If

            ' A zero bias leaves the DateTimeKind unchanged, so a UTC zone does not get Utc kind
            ' here.
            If dp.TimeZoneBias <> 0 Then
                Try
                    ' An out-of-range AddMinutes near the Date limits is swallowed, leaving the
                    ' value unshifted.
                    dp.value = Date.SpecifyKind(dp.value.AddMinutes(dp.TimeZoneBias), DateTimeKind.Utc)
                Catch ex As Exception

                End Try
            End If
        Else
            bRet = False
        End If
        Return bRet

    End Function

    ''' <summary>
    ''' Returns DateTime.MinValue whenever GetDateElements reports failure, so callers test for
    ''' MinValue instead of catching errors.
    ''' </summary>
    Public Function GetDateValue(ByRef vdv As VDataValue, Optional ByVal bConvertToGMT As Boolean = True, Optional InheritedBias As Integer = 0, Optional ByRef oVCalendar As VCalendar = Nothing) As Date
        Dim dpVal As New DateElements
        If GetDateElements(dpVal, vdv, bConvertToGMT, InheritedBias, oVCalendar) Then
            Return dpVal.value
        Else
            Return System.DateTime.MinValue
        End If
    End Function

    ''' <summary>
    ''' Looks up the labelled value in the section and delegates to the VDataValue overload.
    ''' </summary>
    Public Function GetDateValue(ByRef section As VDataSection, ByVal sLabel As String, Optional ByVal bConvertToGMT As Boolean = True, Optional InheritedBias As Integer = 0, Optional ByRef oVCalendar As VCalendar = Nothing) As Date
        Dim oDateValue As VDataValue = section.GetValue(sLabel)
        Return GetDateValue(oDateValue, bConvertToGMT, InheritedBias, oVCalendar)
    End Function

    ''' <summary>
    ''' Holds an offset as hours, minutes and a sign Prefix. Parse stores the Prefix inverted from
    ''' the text, and GetBias and SerializeOffset read that stored sign.
    ''' </summary>
    Public Class TimeZoneBias
        Public iHours As Integer = 0
        Public iMinutes As Integer = 0
        Public Prefix As String = ""

        ''' <summary>
        ''' Trace for "-PT05H45M": splitting on "T" gives "05H45M", splitting on "H" gives "05" and
        ''' "45M", and splitting on "M" gives 45, so iHours = 5 and iMinutes = 45 with Prefix "+".
        ''' Text without an "H", such as "PT30M", leaves both numbers at their previous values,
        ''' since fields are not reset. Non-digit parts make Integer.Parse throw.
        ''' </summary>
        Public Sub Parse(ByVal sBias As String)
            'Format 
            '-PT05H45M : West Indian timezone (india)

            Dim sTimezoneParts() As String = sBias.Split(New Char() {"T"c})
            If sTimezoneParts.Length = 2 Then
                Dim sHoursAndMinutes() As String = sTimezoneParts(1).Split(New Char() {"H"c})
                If sHoursAndMinutes.Length = 2 Then
                    iHours = Integer.Parse(sHoursAndMinutes(0))
                    If Not String.IsNullOrEmpty(sHoursAndMinutes(1)) Then
                        Dim sMinutes() As String = sHoursAndMinutes(1).Split(New Char() {"M"c})
                        If sMinutes.Length = 2 Then
                            iMinutes = Integer.Parse(sMinutes(0))
                        End If
                    End If
                End If
            End If

            If sBias.StartsWith("-") Then
                Me.Prefix = "+"
            Else
                Me.Prefix = "-"
            End If
        End Sub

        ''' <summary>
        ''' Minutes with the stored sign: Prefix "+" with 5h45m gives 345, and Prefix "-" gives
        ''' -345.
        ''' </summary>
        Public Function GetBias() As Integer
            Dim iBias As Integer = Me.iHours * 60 + Me.iMinutes
            If Me.Prefix.StartsWith("-") Then iBias = iBias * -1

            Return iBias
        End Function

        ''' <summary>
        ''' Gives "+0545" for the example above; each number is padded to at least two digits.
        ''' </summary>
        Public Function SerializeOffset() As String
            Dim sOffset As String = Me.Prefix + Me.iHours.ToString("D2") + Me.iMinutes.ToString("D2")
            Return sOffset
        End Function

        ''' <summary>
        ''' The bias is the negated UTC offset the zone object reports for inDate, so a zone at
        ''' +01:00 gives -60, matching the sign GetDateElements adds. An empty id, an unknown zone
        ''' or any exception returns False with a bias of 0.
        ''' </summary>
        Public Shared Function GetTimeZoneBiasById(ByVal inDate As Date, ByVal sTimeZoneId As String, ByRef TimeZoneBias As Integer) As Boolean

            If Not String.IsNullOrEmpty(sTimeZoneId) Then
                Try
                    Dim oTimeZoneInfo As InteropTimeZoneInfo = CylaTia.Administration.modTimeZone.GetTimeZonebyID(sTimeZoneId)
                    If oTimeZoneInfo IsNot Nothing Then
                        TimeZoneBias = -1 * oTimeZoneInfo.GetUtcOffset(inDate, DateTimeKind.Utc).TotalMinutes
                        Return True
                    Else
                        TimeZoneBias = 0
                        Return False
                    End If

                Catch ex As Exception
                    TimeZoneBias = 0
                    Return False
                End Try
            Else
                TimeZoneBias = 0
                Return False
            End If

        End Function

        Public Sub New()

        End Sub

    End Class
End Module
