' Lists, looks up and serialises time zones through InteropTimeZoneInfo. GetTimeZones fills a
' DataTable with one row per system zone via AddTimeZoneRow, and GetTimeZoneByField rebuilds and
' filters that table on each call. GetTimeZonebyID resolves a zone by id or display name for
' GetTimeZoneBias. GenerateVTimeZone builds an iCalendar VTIMEZONE block, emitting each part
' through GenerateVTimeZoneChangeSection.
Namespace Administration
Public Module modTimeZone

    ''' <summary>
    ''' dtTZ needs the ID, DisplayName, TZInfo and StandardName columns that GetTimeZones adds.
    ''' </summary>
    Public Sub AddTimeZoneRow(ByRef dtTZ As DataTable, ByVal ID As String, ByVal DisplayName As String, _
    ByVal StandardName As String, _
    Optional ByVal DaylightName As String = "", _
     Optional ByVal TimeZone As InteropTimeZoneInfo = Nothing)

        Dim nr As DataRow

        nr = dtTZ.NewRow

        nr("ID") = ID
        nr("DisplayName") = DisplayName
        nr("TZInfo") = TimeZone
        nr("StandardName") = StandardName
        dtTZ.Rows.Add(nr)
    End Sub

    Public Function GetCurrentTimeZone() As InteropTimeZoneInfo
        Return InteropTimeZoneInfo.CurrentTimeZone
    End Function

    ''' <summary>
    ''' Tries sID as an id, then as a display name; both lookups swallow failures, so an unknown
    ''' name yields Nothing.
    ''' </summary>
    Public Function GetTimeZonebyID(ByVal sID As String) As InteropTimeZoneInfo
        Dim oTZ As InteropTimeZoneInfo
        If String.IsNullOrEmpty(sID) Then Return Nothing

        Try
            oTZ = InteropTimeZoneInfo.FromId(sID)
        Catch ex As Exception
            oTZ = Nothing
        End Try

        If oTZ Is Nothing Then
            Try
                oTZ = InteropTimeZoneInfo.FromDisplayName(sID)
            Catch ex As Exception
                oTZ = Nothing
            End Try
        End If

        Return oTZ
    End Function

    ''' <summary>
    ''' Negated UTC offset in minutes: UTC+05:30 gives -330 and UTC-05:00 gives 300. An unknown or
    ''' empty name gives 0, the same as UTC.
    ''' </summary>
    Public Function GetTimeZoneBias(ByVal sTimeZone As String, ByVal AppointmentDate As Date) As Long
        Dim oTz As InteropTimeZoneInfo

        oTz = GetTimeZonebyID(sTimeZone)

        If Not (oTz Is Nothing) Then
            Return -oTz.GetUtcOffset(AppointmentDate, DateTimeKind.Utc).TotalMinutes
        Else
            Return 0
        End If
    End Function


    ''' <summary>
    ''' The columns are added outside the Try, so a table that already has them throws. Zones whose
    ''' row fails are skipped. If reading the list fails, one GMT row without a TZInfo object is
    ''' added and the result is 2.
    ''' </summary>
    Public Function GetTimeZones(ByRef dtTZ As DataTable) As Long
        Dim oSysTimeZones As System.Collections.ObjectModel.ReadOnlyCollection(Of InteropTimeZoneInfo)
        Dim oTZ As InteropTimeZoneInfo
        Dim ex As Exception

        dtTZ.Columns.Add("TZInfo", GetType(InteropTimeZoneInfo))
        dtTZ.Columns.Add("DisplayName", GetType(String))
        dtTZ.Columns.Add("StandardName", GetType(String))
        dtTZ.Columns.Add("ID", GetType(String))


        Try
            oSysTimeZones = InteropTimeZoneInfo.GetSystemTimeZones
            For Each oTZ In oSysTimeZones
                Try
                    If Not (oTZ Is Nothing) Then
                        AddTimeZoneRow(dtTZ, oTZ.Id, oTZ.DisplayName, oTZ.StandardName, oTZ.DaylightName, oTZ)

                    End If

                Catch ex
                End Try

            Next
            Return 1
        Catch ex
            AddTimeZoneRow(dtTZ, "GMT Standard Time", "(GMT) Greenwich Mean Time : Dublin, Edinburgh, Lisbon, London", "GMT Standard Time")
            Return 2
        End Try

    End Function

    Public Function GenerateVTimeZoneChangeSection _
        (ByVal SectionName As String, ByVal DTStartDate As Date, ByVal ChangeDate As Date, _
        ByVal OffsetFrom As Long, ByVal OffsetTo As Long, _
        Optional ByVal SupportsDST As Boolean = True, _
        Optional ByVal ChangeDay As UShort = 1) As String

        Dim sSection As String = "", sOffset As String

        sSection = "BEGIN:" & SectionName & vbCrLf
        With DTStartDate
            sSection += "DTSTART:"
            ' Without DST the year is fixed at 1960 and no RRULE follows.
            If (.Year = 0) Or (Not (SupportsDST)) Then
                sSection = sSection + Format(1960, "0000")
            Else
                sSection = sSection + Format(.Year, "0000")
            End If
            sSection = sSection & Format(.Month, "00")
            sSection = sSection & Format(.Day, "00")

            sSection = sSection & "T"

            sSection = sSection & Format(.Hour, "00")
            sSection = sSection & Format(.Minute, "00")
            sSection = sSection & Format(.Second, "00")
            sSection = sSection & vbCrLf
        End With

        If SupportsDST Then
            ' ChangeDay 5 is written -1, the last occurrence; a last-Sunday-of-March change gives
            ' BYDAY=-1SU;BYMONTH=3.
            sSection += "RRULE:FREQ=YEARLY;BYDAY=" & IIf(ChangeDay = 5, "-1", ChangeDay.ToString)
            Select Case ChangeDate.DayOfWeek
                Case DayOfWeek.Sunday
                    sSection += "SU"
                Case DayOfWeek.Monday
                    sSection += "MO"
                Case DayOfWeek.Tuesday
                    sSection += "TU"
                Case DayOfWeek.Wednesday
                    sSection += "WE"
                Case DayOfWeek.Thursday
                    sSection += "TH"
                Case DayOfWeek.Friday
                    sSection += "FR"
                Case Else
                    sSection += "SA"
            End Select
            sSection += ";BYMONTH=" & ChangeDate.Month.ToString() & vbCrLf
        End If

        sOffset = ""
        ' \ and Mod truncate toward zero: 60 gives +0100, -330 gives -05 then 30, written -0530,
        ' and 0 gives 0000.
        sOffset += IIf(OffsetFrom > 0, "+", "")
        sOffset += Format(OffsetFrom \ 60, "00")
        sOffset += Format(Math.Abs(OffsetFrom Mod 60), "00")
        sSection += "TZOFFSETFROM:" + sOffset + vbCrLf

        sOffset = ""
        sOffset += IIf(OffsetTo > 0, "+", "")
        sOffset += Format(OffsetTo \ 60, "00")
        sOffset += Format(Math.Abs(OffsetTo Mod 60), "00")
        sSection += "TZOFFSETTO:" + sOffset + vbCrLf


        sSection += "END:" & SectionName & vbCrLf
        Return sSection

    End Function

    ''' <summary>
    ''' The year's daylight changes (the current year when Year is 0) give each RRULE's weekday and
    ''' month, and the 1970 changes give the DTSTART dates. DAYLIGHT is added only for zones with
    ''' DST.
    ''' </summary>
    Public Function GenerateVTimeZone(ByVal TimeZoneName As String, ByRef oTZI As InteropTimeZoneInfo, Optional ByVal Year As Integer = 0)
        Dim sTZData As String

        Dim dtStandard As Date, dtDST As Date
        Dim tsOffset As TimeSpan
        Dim oDL As System.Globalization.DaylightTime
        Dim dtDaylightEnd As Date, dtStandardEnd As Date

        sTZData = "BEGIN:VTIMEZONE" & vbCrLf
        sTZData = sTZData + "TZID:" + TimeZoneName + vbCrLf

        If Year = 0 Then Year = Now.Year

        oDL = oTZI.GetDaylightChanges(Year)
        dtDaylightEnd = oDL.End
        dtDST = oDL.Start
        tsOffset = oDL.Delta

        oDL = oTZI.GetDaylightChanges(1970)
        dtStandardEnd = oDL.End
        dtStandard = oDL.Start

        sTZData += GenerateVTimeZoneChangeSection("STANDARD", dtStandardEnd, dtDaylightEnd, _
        oTZI.DaylightUtcOffset.TotalMinutes, _
        oTZI.StandardUtcOffset.TotalMinutes, _
        oTZI.SupportsDaylightSavings, _
        oTZI.StandardChangeDay)

        If oTZI.SupportsDaylightSavings Then
            sTZData += GenerateVTimeZoneChangeSection("DAYLIGHT", dtStandard, dtDST, _
                        oTZI.StandardUtcOffset.TotalMinutes, _
            oTZI.DaylightUtcOffset.TotalMinutes, _
            oTZI.SupportsDaylightSavings, _
            oTZI.DaylightChangeDay)
        End If

        sTZData += "END:VTIMEZONE" + vbCrLf
        Return sTZData
    End Function

    ''' <summary>
    ''' FieldName must name a string column such as ID or DisplayName. Quotes are doubled for
    ''' Select, so x'y becomes 'x''y'. The first match is returned, and no match gives Nothing.
    ''' </summary>
    Public Function GetTimeZoneByField _
    (ByVal FieldName As String, ByVal FieldValue As String) _
    As InteropTimeZoneInfo

        Dim sFilter As String

        Dim dtTimeZones As DataTable, rows() As DataRow
        Dim oTZ As InteropTimeZoneInfo = Nothing

        dtTimeZones = New DataTable("TimeZones")
        GetTimeZones(dtTimeZones)

        sFilter = FieldName & "='" & Replace(FieldValue, "'", "''") & "'"
        rows = dtTimeZones.Select(sFilter)
        If rows.Length > 0 Then
            oTZ = rows(0).Item("TZInfo")
        End If

        Return oTZ
    End Function

End Module

End Namespace
