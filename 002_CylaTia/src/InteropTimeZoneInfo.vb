Imports System.Collections.ObjectModel
Imports System.Globalization

''' <summary>
''' A time zone as the administration library and the mail store use it: names, offsets and the
''' yearly daylight changes, read from System.TimeZoneInfo.
''' </summary>
<Serializable()> _
Public Class InteropTimeZoneInfo

    Private ReadOnly _Zone As TimeZoneInfo

    Public Sub New(ByVal Zone As TimeZoneInfo)
        _Zone = Zone
    End Sub

    Public Shared Function FromId(ByVal Id As String) As InteropTimeZoneInfo
        Return New InteropTimeZoneInfo(TimeZoneConverter.TZConvert.GetTimeZoneInfo(Id))
    End Function

    ''' <summary>Nothing when no system zone has this display name.</summary>
    Public Shared Function FromDisplayName(ByVal DisplayName As String) As InteropTimeZoneInfo
        For Each oZone As TimeZoneInfo In TimeZoneInfo.GetSystemTimeZones()
            If String.Equals(oZone.DisplayName, DisplayName, StringComparison.OrdinalIgnoreCase) Then Return New InteropTimeZoneInfo(oZone)
        Next
        Return Nothing
    End Function

    Public Shared Function GetSystemTimeZones() As ReadOnlyCollection(Of InteropTimeZoneInfo)
        Return New ReadOnlyCollection(Of InteropTimeZoneInfo)(TimeZoneInfo.GetSystemTimeZones().Select(Function(z) New InteropTimeZoneInfo(z)).ToList())
    End Function

    Public Shared ReadOnly Property CurrentTimeZone() As InteropTimeZoneInfo
        Get
            Return New InteropTimeZoneInfo(TimeZoneInfo.Local)
        End Get
    End Property

    Public ReadOnly Property Id() As String
        Get
            Return _Zone.Id
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String
        Get
            Return _Zone.DisplayName
        End Get
    End Property

    Public ReadOnly Property StandardName() As String
        Get
            Return _Zone.StandardName
        End Get
    End Property

    Public ReadOnly Property DaylightName() As String
        Get
            Return _Zone.DaylightName
        End Get
    End Property

    Public ReadOnly Property SupportsDaylightSavings() As Boolean
        Get
            Return _Zone.SupportsDaylightSavingTime
        End Get
    End Property

    Public ReadOnly Property StandardUtcOffset() As TimeSpan
        Get
            Return _Zone.BaseUtcOffset
        End Get
    End Property

    ''' <summary>The standard offset plus the daylight delta of this year's rule.</summary>
    Public ReadOnly Property DaylightUtcOffset() As TimeSpan
        Get
            Dim oRule As TimeZoneInfo.AdjustmentRule = GetRule(Now.Year)
            If oRule Is Nothing Then Return _Zone.BaseUtcOffset
            Return _Zone.BaseUtcOffset + oRule.DaylightDelta
        End Get
    End Property

    Public ReadOnly Property CurrentUtcOffset() As TimeSpan
        Get
            Return _Zone.GetUtcOffset(DateTime.UtcNow)
        End Get
    End Property

    ''' <summary>Week of the month (1-4, 5 = last) in which standard time starts; 0 without daylight saving.</summary>
    Public ReadOnly Property StandardChangeDay() As UShort
        Get
            Dim oRule As TimeZoneInfo.AdjustmentRule = GetRule(Now.Year)
            If oRule Is Nothing Then Return 0
            Return GetChangeWeek(oRule.DaylightTransitionEnd, Now.Year)
        End Get
    End Property

    ''' <summary>Week of the month (1-4, 5 = last) in which daylight time starts; 0 without daylight saving.</summary>
    Public ReadOnly Property DaylightChangeDay() As UShort
        Get
            Dim oRule As TimeZoneInfo.AdjustmentRule = GetRule(Now.Year)
            If oRule Is Nothing Then Return 0
            Return GetChangeWeek(oRule.DaylightTransitionStart, Now.Year)
        End Get
    End Property

    Public Function GetUtcOffset(ByVal dt As Date) As TimeSpan
        Return _Zone.GetUtcOffset(dt)
    End Function

    ''' <summary>The offset at dt, read as a date of the given kind.</summary>
    Public Function GetUtcOffset(ByVal dt As Date, ByVal Kind As DateTimeKind) As TimeSpan
        Return _Zone.GetUtcOffset(DateTime.SpecifyKind(dt, Kind))
    End Function

    ''' <summary>Start and end of daylight time in Year, in local time; MinValue dates and a zero delta without daylight saving.</summary>
    Public Function GetDaylightChanges(ByVal Year As Integer) As DaylightTime
        Dim oRule As TimeZoneInfo.AdjustmentRule = GetRule(Year)
        If oRule Is Nothing Then Return New DaylightTime(DateTime.MinValue, DateTime.MinValue, TimeSpan.Zero)
        Return New DaylightTime(GetTransitionDate(oRule.DaylightTransitionStart, Year), _
                                GetTransitionDate(oRule.DaylightTransitionEnd, Year), _
                                oRule.DaylightDelta)
    End Function

    Public Overrides Function ToString() As String
        Return DisplayName
    End Function

    Private Function GetRule(ByVal Year As Integer) As TimeZoneInfo.AdjustmentRule
        If Not _Zone.SupportsDaylightSavingTime Then Return Nothing
        For Each oRule As TimeZoneInfo.AdjustmentRule In _Zone.GetAdjustmentRules()
            If oRule.DateStart.Year <= Year AndAlso oRule.DateEnd.Year >= Year AndAlso oRule.DaylightDelta <> TimeSpan.Zero Then Return oRule
        Next
        Return Nothing
    End Function

    Private Shared Function GetChangeWeek(ByVal Transition As TimeZoneInfo.TransitionTime, ByVal Year As Integer) As UShort
        If Not Transition.IsFixedDateRule Then Return CUShort(Transition.Week)
        ' A fixed date within the last seven days of its month counts as the last week.
        If Transition.Day + 7 > Date.DaysInMonth(Year, Transition.Month) Then Return 5
        Return CUShort((Transition.Day - 1) \ 7 + 1)
    End Function

    Private Shared Function GetTransitionDate(ByVal Transition As TimeZoneInfo.TransitionTime, ByVal Year As Integer) As Date
        Dim dtDay As Date
        If Transition.IsFixedDateRule Then
            dtDay = New Date(Year, Transition.Month, Math.Min(Transition.Day, Date.DaysInMonth(Year, Transition.Month)))
        Else
            dtDay = New Date(Year, Transition.Month, 1)
            dtDay = dtDay.AddDays((7 + Transition.DayOfWeek - dtDay.DayOfWeek) Mod 7 + (Transition.Week - 1) * 7)
            ' Week 5 means the last such day of the month.
            While dtDay.Month <> Transition.Month
                dtDay = dtDay.AddDays(-7)
            End While
        End If
        Return dtDay + Transition.TimeOfDay.TimeOfDay
    End Function

End Class
