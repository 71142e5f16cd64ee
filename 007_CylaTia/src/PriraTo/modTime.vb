Namespace Global.PriraTo

    ''' <summary>
    ''' Date helpers: time-zone offsets written as "+hhmm"/"-hhmm" and RFC 822 day and month names.
    ''' </summary>
    Public Module modTime

        ''' <summary>Date moved by a "+hhmm" or "-hhmm" offset (minutes also accepted as a plain number).</summary>
        Public Function ApplyTimeZoneToDate(ByVal FixedDate As Date, ByVal TimeOffset As String) As Date
            Return FixedDate.AddMinutes(CylaTia.modTime.ConvertTextOffsetToMinutes(TimeOffset))
        End Function

        Public Function GetWeekDay(ByVal Value As Date) As String
            Return Value.ToString("ddd", Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function GetMonth(ByVal Value As Date) As String
            Return Value.ToString("MMM", Globalization.CultureInfo.InvariantCulture)
        End Function

    End Module

End Namespace
