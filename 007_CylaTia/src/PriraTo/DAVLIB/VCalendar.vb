Imports System.Text
Imports System.Globalization

Namespace Global.PriraTo.DAVLIB

    Public Enum ValueMatchType
        MatchName
        StartsWith
        MatchNameAndAttributeExact
        Exact
        ExactMatch
    End Enum

    ''' <summary>Item kinds a scan can ask the store for; the values are StoreItem.ItemClass values.</summary>
    Public Enum ListItemTypes As Long
        Appointment = 2
    End Enum

    ''' <summary>One content line of a vCalendar/vCard: NAME;attributes:value.</summary>
    Public Class VDataValue
        Public Name As String = ""
        ''' <summary>Attribute text after the name, without the leading ";" (e.g. "TZID=Europe/London;VALUE=DATE").</summary>
        Public Attributes As String = ""
        Public Value As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal sValue As String, Optional ByVal sAttributes As String = "")
            Value = If(sValue, "")
            Attributes = If(sAttributes, "")
        End Sub

        Public Sub New(ByVal sName As String, ByVal sValue As String, ByVal sAttributes As String)
            Name = sName
            Value = If(sValue, "")
            Attributes = If(sAttributes, "")
        End Sub

        ''' <summary>Parses an unfolded content line; False when it has no ":".</summary>
        Public Function Parse(ByVal Line As String) As Boolean
            Dim bQuoted As Boolean = False
            For i As Integer = 0 To Line.Length - 1
                Dim c As Char = Line(i)
                If c = """"c Then
                    bQuoted = Not bQuoted
                ElseIf c = ":"c AndAlso Not bQuoted Then
                    Dim sHead As String = Line.Substring(0, i)
                    Value = Line.Substring(i + 1)
                    Dim iSemi As Integer = sHead.IndexOf(";"c)
                    If iSemi >= 0 Then
                        Name = sHead.Substring(0, iSemi).ToUpperInvariant()
                        Attributes = sHead.Substring(iSemi + 1)
                    Else
                        Name = sHead.ToUpperInvariant()
                        Attributes = ""
                    End If
                    Return True
                End If
            Next
            Return False
        End Function

        Public Function Serialise() As String
            Return Name & If(String.IsNullOrEmpty(Attributes), "", ";" & Attributes) & ":" & Value
        End Function
    End Class

    ''' <summary>A BEGIN:name ... END:name block with its values and nested blocks.</summary>
    Public Class VDataSection
        Public Name As String = ""
        Public Values As New List(Of KeyValuePair(Of String, VDataValue))
        Public Sections As New List(Of KeyValuePair(Of String, VDataSection))

        Public Sub New(ByVal sName As String)
            Name = sName.ToUpperInvariant()
        End Sub

        Private Shared Function ValueMatches(ByVal v As VDataValue, ByVal Name As String, ByVal MatchType As ValueMatchType, ByVal Attribute As String) As Boolean
            If Not String.Equals(v.Name, Name, StringComparison.OrdinalIgnoreCase) Then Return False
            If Attribute Is Nothing OrElse MatchType = ValueMatchType.MatchName Then Return True
            For Each kv In VDataUtility.ParseAttributes(v.Attributes)
                If MatchType <> ValueMatchType.StartsWith Then
                    If kv.Value = Attribute Then Return True
                ElseIf kv.Value.StartsWith(Attribute, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>The first value with this name (and attribute, by MatchType), or Nothing.</summary>
        Public Function GetValue(ByVal Name As String, Optional ByVal MatchType As ValueMatchType = ValueMatchType.MatchName, Optional ByVal Attribute As String = Nothing) As VDataValue
            For Each kv In Values
                If ValueMatches(kv.Value, Name, MatchType, Attribute) Then Return kv.Value
            Next
            Return Nothing
        End Function

        ''' <summary>The text of GetValue, "" when missing; with Unescape, the \n \, \; \\ escapes of text values are undone.</summary>
        Public Function GetStringValue(ByVal Name As String, Optional ByVal MatchType As ValueMatchType = ValueMatchType.MatchName, Optional ByVal Attribute As String = Nothing, Optional ByVal Unescape As Boolean = False) As String
            Dim v As VDataValue = GetValue(Name, MatchType, Attribute)
            If v Is Nothing Then Return ""
            If Not Unescape Then Return v.Value
            Return VDataUtility.UnescapeText(v.Value)
        End Function

        Public Function GetValuesMatching(ByVal Name As String) As List(Of KeyValuePair(Of String, VDataValue))
            Return Values.Where(Function(kv) String.Equals(kv.Key, Name, StringComparison.OrdinalIgnoreCase)).ToList()
        End Function

        ''' <summary>The values named Name that have Attribute among their attribute values (all of them when Attribute is Nothing).</summary>
        Public Function GetValuesMatching(ByVal Name As String, ByVal Attribute As String) As List(Of KeyValuePair(Of String, VDataValue))
            Return Values.Where(Function(kv) ValueMatches(kv.Value, Name, ValueMatchType.Exact, Attribute)).ToList()
        End Function

        Public Function GetValues() As List(Of KeyValuePair(Of String, VDataValue))
            Return Values
        End Function

        ''' <summary>Replaces the first value named Name (its attributes too when Attributes is given), or adds it.</summary>
        Public Function SetValue(ByVal Name As String, ByVal Value As String, Optional ByVal Attributes As String = Nothing, Optional ByVal AddIfMissing As Boolean = True, Optional ByVal Reserved As Boolean = False) As Boolean
            Dim v As VDataValue = GetValue(Name)
            If v Is Nothing Then
                If Not AddIfMissing Then Return False
                AddValue(Name, Value, Attributes)
            Else
                v.Value = If(Value, "")
                If Attributes IsNot Nothing Then v.Attributes = Attributes
            End If
            Return True
        End Function

        Public Function SetValue(ByVal Name As String, ByVal Value As VDataValue, Optional ByVal MatchType As ValueMatchType = ValueMatchType.MatchName) As Boolean
            Return SetValue(Name, Value.Value, Value.Attributes)
        End Function

        Public Function AddValue(ByVal Name As String, ByVal Value As String, Optional ByVal Attributes As String = "") As VDataValue
            Dim v As New VDataValue(Name.ToUpperInvariant(), Value, Attributes)
            Values.Add(New KeyValuePair(Of String, VDataValue)(v.Name, v))
            Return v
        End Function

        Public Function AddValue(ByVal Name As String, ByVal Value As VDataValue) As VDataValue
            Return AddValue(Name, Value.Value, Value.Attributes)
        End Function

        ''' <summary>Removes every value named Name (only those with these attributes when given).</summary>
        Public Function RemoveValue(ByVal Name As String, Optional ByVal Attributes As String = Nothing) As Boolean
            Return Values.RemoveAll(Function(kv) String.Equals(kv.Key, Name, StringComparison.OrdinalIgnoreCase) AndAlso
                                        (Attributes Is Nothing OrElse String.Equals(kv.Value.Attributes, Attributes, StringComparison.OrdinalIgnoreCase))) > 0
        End Function

        ''' <summary>Adds an empty block named Name: at the end, or at Position when it is 0 or more.</summary>
        Public Function AddSection(ByVal Name As String, Optional ByVal Position As Integer = -1) As VDataSection
            Dim s As New VDataSection(Name)
            Dim kv As New KeyValuePair(Of String, VDataSection)(s.Name, s)
            If Position < 0 OrElse Position >= Sections.Count Then
                Sections.Add(kv)
            Else
                Sections.Insert(Position, kv)
            End If
            Return s
        End Function

        ''' <summary>Removes the Index'th (from 0) value named Name, or with SetAsBlank empties it; False when there is none.</summary>
        Public Function RemoveValue(ByVal Name As String, ByVal Index As Integer, ByVal SetAsBlank As Boolean) As Boolean
            Dim l = GetValuesMatching(Name)
            If Index < 0 OrElse Index >= l.Count Then Return False
            If SetAsBlank Then
                l(Index).Value.Value = ""
            Else
                Values.Remove(l(Index))
            End If
            Return True
        End Function

        ''' <summary>Removes the values for which Match is True; returns how many.</summary>
        Public Function RemoveValues(ByVal Match As Predicate(Of VDataValue)) As Integer
            Return Values.RemoveAll(Function(kv) Match(kv.Value))
        End Function

        ''' <summary>Text as a vCalendar text value: \ ; , and new lines escaped.</summary>
        Public Shared Function EscapeVDataValue(ByVal Text As String) As String
            If String.IsNullOrEmpty(Text) Then Return ""
            Return Text.Replace("\", "\\").Replace(";", "\;").Replace(",", "\,").Replace(vbCrLf, "\n").Replace(vbLf, "\n")
        End Function

        Public Shared Function UnEscapeVDataValue(ByVal Text As String) As String
            Return VDataUtility.UnescapeText(Text)
        End Function

        ''' <summary>Removes the section from this section or any nested one.</summary>
        Public Function RemoveSection(ByVal Section As KeyValuePair(Of String, VDataSection)) As Boolean
            Dim i As Integer = Sections.FindIndex(Function(kv) kv.Value Is Section.Value)
            If i >= 0 Then
                Sections.RemoveAt(i)
                Return True
            End If
            For Each kv In Sections
                If kv.Value.RemoveSection(Section) Then Return True
            Next
            Return False
        End Function

        Public Function GetSections() As List(Of KeyValuePair(Of String, VDataSection))
            Return Sections
        End Function

        ''' <summary>The sections named Name at any depth below this one, in document order.</summary>
        Public Function GetSectionsMatching(ByVal Name As String) As List(Of KeyValuePair(Of String, VDataSection))
            Dim l As New List(Of KeyValuePair(Of String, VDataSection))
            For Each kv In Sections
                If String.Equals(kv.Key, Name, StringComparison.OrdinalIgnoreCase) Then l.Add(kv)
                l.AddRange(kv.Value.GetSectionsMatching(Name))
            Next
            Return l
        End Function

        ''' <summary>Reads the block that starts at Lines(Offset) ("BEGIN:name") into a new section of Parent; Offset ends past its END line.</summary>
        Public Shared Function LoadSection(ByVal Parent As VDataSection, ByVal Lines() As String, ByRef Offset As Integer) As VDataSection
            Dim v As New VDataValue
            If Offset >= Lines.Length OrElse Not v.Parse(Lines(Offset)) OrElse v.Name <> "BEGIN" Then Return Nothing
            Dim oSection As VDataSection = Parent.AddSection(v.Value.Trim())
            Offset += 1
            oSection.LoadBody(Lines, Offset)
            Return oSection
        End Function

        ''' <summary>Reads values and nested blocks up to this section's END line (or the end of the lines).</summary>
        Friend Sub LoadBody(ByVal Lines() As String, ByRef Offset As Integer)
            While Offset < Lines.Length
                Dim v As New VDataValue
                If Not v.Parse(Lines(Offset)) Then
                    Offset += 1
                    Continue While
                End If
                If v.Name = "BEGIN" Then
                    LoadSection(Me, Lines, Offset)
                    Continue While
                End If
                Offset += 1
                If v.Name = "END" Then Exit While
                Values.Add(New KeyValuePair(Of String, VDataValue)(v.Name, v))
            End While
        End Sub

        ''' <summary>
        ''' Reads a whole document into this section: the values and blocks inside its BEGIN:Name block
        ''' (blocks met before it are read as its children too). False when it holds no content line.
        ''' </summary>
        Friend Function LoadDocument(ByVal Data As String) As Boolean
            Values.Clear()
            Sections.Clear()
            If String.IsNullOrEmpty(Data) Then Return False
            Dim sUnfolded As String = Data.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf & " ", "").Replace(vbLf & vbTab, "")
            Dim aLines() As String = sUnfolded.Split(New Char() {ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
            Dim iOffset As Integer = 0
            Dim v As New VDataValue
            While iOffset < aLines.Length
                If v.Parse(aLines(iOffset)) AndAlso v.Name = "BEGIN" Then
                    If String.Equals(v.Value.Trim(), Name, StringComparison.OrdinalIgnoreCase) Then iOffset += 1
                    Exit While
                End If
                iOffset += 1
            End While
            LoadBody(aLines, iOffset)
            Return Values.Count > 0 OrElse Sections.Count > 0
        End Function

        Friend Sub SerialiseTo(ByVal sb As StringBuilder)
            sb.Append(VDataUtility.FoldLine("BEGIN:" & Name))
            For Each kv In Values
                sb.Append(VDataUtility.FoldLine(kv.Value.Serialise()))
            Next
            For Each kv In Sections
                kv.Value.SerialiseTo(sb)
            Next
            sb.Append(VDataUtility.FoldLine("END:" & Name))
        End Sub
    End Class

    ''' <summary>
    ''' A vCalendar document: the VCALENDAR block itself, with the master item, its exceptions
    ''' (items with RECURRENCE-ID) and the VTIMEZONE blocks picked out by ParseSections.
    ''' </summary>
    Public Class VCalendar : Inherits VDataSection
        Public Master As VDataSection
        Public MasterTimeZone As VDataSection
        Public TimeZones As List(Of KeyValuePair(Of String, VDataSection))
        Public Exceptions As New List(Of VDataSection)

        Public Sub New()
            MyBase.New("VCALENDAR")
        End Sub

        Public Sub New(ByVal ProductId As String, ByVal Version As String)
            MyBase.New("VCALENDAR")
            AddValue("PRODID", ProductId)
            AddValue("VERSION", Version)
        End Sub

        ''' <summary>The VTIMEZONE whose TZID is TimeZoneId (any letter case), or Nothing.</summary>
        Public Function GetTimeZoneById(ByVal TimeZoneId As String) As VDataSection
            If String.IsNullOrEmpty(TimeZoneId) Then Return Nothing
            Return FindTimeZone(Me, TimeZoneId)
        End Function

        ''' <summary>Puts a VTIMEZONE block in the calendar (if it is not there yet) and in TimeZones; with SetAsMaster it becomes MasterTimeZone.</summary>
        Public Sub AddTimeZone(ByVal TimeZone As VDataSection, ByVal SetAsMaster As Boolean)
            If TimeZone Is Nothing Then Return
            If Not GetSectionsMatching("VTIMEZONE").Any(Function(kv) kv.Value Is TimeZone) Then Sections.Insert(0, New KeyValuePair(Of String, VDataSection)("VTIMEZONE", TimeZone))
            If TimeZones Is Nothing Then TimeZones = New List(Of KeyValuePair(Of String, VDataSection))
            If Not TimeZones.Any(Function(kv) kv.Value Is TimeZone) Then TimeZones.Add(New KeyValuePair(Of String, VDataSection)("VTIMEZONE", TimeZone))
            If SetAsMaster Then MasterTimeZone = TimeZone
        End Sub

        ''' <summary>Removes every item with a RECURRENCE-ID (the exceptions of a recurring item).</summary>
        Public Sub RemoveRecurrenceExceptions()
            For Each kv In Sections.Where(Function(x) x.Value.GetValue("RECURRENCE-ID") IsNot Nothing).ToList()
                Sections.Remove(kv)
            Next
            Exceptions.Clear()
        End Sub

        ''' <summary>"+hhmm"/"-hhmm" as minutes: the UTC offset when AsOffset, else the bias (its negative).</summary>
        Public Shared Function ParseBiasFromOffset(ByVal Offset As String, ByVal AsOffset As Boolean) As Integer
            Dim i As Integer = OffsetMinutes(Offset)
            Return If(AsOffset, i, -i)
        End Function

        ''' <summary>Parses vCalendar text (lines unfolded). False when it holds no content line.</summary>
        Public Function Load(ByVal Data As String) As Boolean
            Master = Nothing
            MasterTimeZone = Nothing
            TimeZones = Nothing
            Exceptions.Clear()
            Return LoadDocument(Data)
        End Function

        ''' <summary>
        ''' Picks out the items named ItemName: the first without RECURRENCE-ID is Master, the others with
        ''' one are Exceptions (when LoadExceptions). With LoadTimeZones, TimeZones holds the VTIMEZONE
        ''' blocks and MasterTimeZone the one the master's DTSTART names (else the first).
        ''' </summary>
        Public Function ParseSections(ByVal LoadTimeZones As Boolean, ByVal LoadExceptions As Boolean, ByVal ItemName As String) As Boolean
            Master = Nothing
            Exceptions.Clear()
            For Each kv In GetSectionsMatching(ItemName)
                If kv.Value.GetValue("RECURRENCE-ID") Is Nothing Then
                    If Master Is Nothing Then Master = kv.Value
                ElseIf LoadExceptions Then
                    Exceptions.Add(kv.Value)
                End If
            Next
            If Master Is Nothing AndAlso Exceptions.Count > 0 Then Master = Exceptions(0)
            If LoadTimeZones Then
                TimeZones = GetSectionsMatching("VTIMEZONE")
                MasterTimeZone = Nothing
                Dim sTZID As String = ""
                If Master IsNot Nothing Then
                    Dim dt As VDataValue = Master.GetValue("DTSTART")
                    If dt IsNot Nothing Then sTZID = DateElements.GetTimeZoneAttribute(dt.Attributes)
                End If
                For Each tz In TimeZones
                    If MasterTimeZone Is Nothing OrElse String.Equals(tz.Value.GetStringValue("TZID"), sTZID, StringComparison.OrdinalIgnoreCase) Then
                        MasterTimeZone = tz.Value
                    End If
                    If String.Equals(tz.Value.GetStringValue("TZID"), sTZID, StringComparison.OrdinalIgnoreCase) Then Exit For
                Next
            End If
            Return Master IsNot Nothing
        End Function

        Public Function Serialise(Optional ByVal EncodeFor8Bit As Boolean = False, Optional ByVal Reserved As Boolean = False) As String
            Dim sb As New StringBuilder
            SerialiseTo(sb)
            Return sb.ToString()
        End Function

        Private Shared Function FindTimeZone(ByVal oVCalendar As VCalendar, ByVal TimeZoneId As String) As VDataSection
            If oVCalendar Is Nothing Then Return Nothing
            Dim l = oVCalendar.GetSectionsMatching("VTIMEZONE")
            For Each tz In l
                If String.Equals(tz.Value.GetStringValue("TZID"), TimeZoneId, StringComparison.OrdinalIgnoreCase) Then Return tz.Value
            Next
            If String.IsNullOrEmpty(TimeZoneId) AndAlso l.Count > 0 Then Return l(0).Value
            Return Nothing
        End Function

        ''' <summary>"+hhmm"/"-hhmm" as minutes.</summary>
        Private Shared Function OffsetMinutes(ByVal sOffset As String) As Integer
            If String.IsNullOrEmpty(sOffset) Then Return 0
            Return CylaTia.modTime.ConvertTextOffsetToMinutes(sOffset.Trim().Substring(0, Math.Min(5, sOffset.Trim().Length)))
        End Function

        ''' <summary>The local time at which a STANDARD/DAYLIGHT block last started on or before ForDate (MinValue if never).</summary>
        Private Shared Function LastOnset(ByVal Block As VDataSection, ByVal ForDate As Date) As Date
            Dim dStart As New DateElements(Block.GetStringValue("DTSTART"))
            If dStart.value = Date.MinValue OrElse dStart.value > ForDate Then Return Date.MinValue
            Dim sRule As String = Block.GetStringValue("RRULE")
            If String.IsNullOrEmpty(sRule) Then Return dStart.value
            Dim ri As New VRecurrence.RecurrenceInfo
            If Not VRecurrence.GetRecurrenceFromRRule(sRule, ri) OrElse ri.ByMonth = 0 Then Return dStart.value
            For iYear As Integer = ForDate.Year To dStart.value.Year Step -1
                Dim d As Date = ri.GetYearlyOccurrence(iYear, dStart.value.TimeOfDay)
                If ri.PatternEndDate IsNot Nothing AndAlso d > ri.PatternEndDate.value Then Continue For
                If d <= ForDate AndAlso d >= dStart.value Then Return d
            Next
            Return dStart.value
        End Function

        ''' <summary>
        ''' Minutes to add to UTC for local time in TimeZoneId on ForDate, from the calendar's VTIMEZONE
        ''' (the block, STANDARD or DAYLIGHT, that started last); from the system zone of that id when the
        ''' calendar has none.
        ''' </summary>
        Public Shared Function GetTimeZoneOffsetForDate(ByVal oVCalendar As VCalendar, ByVal ForDate As Date, ByVal TimeZoneId As String) As Integer
            Dim tz As VDataSection = FindTimeZone(oVCalendar, TimeZoneId)
            If tz Is Nothing Then
                Try
                    Dim tzi As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(TimeZoneId)
                    Return CInt(tzi.GetUtcOffset(ForDate).TotalMinutes)
                Catch ex As Exception
                    Return 0
                End Try
            End If
            Dim dBest As Date = Date.MinValue
            Dim iOffset As Integer = 0
            Dim bFound As Boolean = False
            For Each kv In tz.Sections
                Dim d As Date = LastOnset(kv.Value, ForDate)
                If d <> Date.MinValue AndAlso (Not bFound OrElse d > dBest) Then
                    dBest = d
                    iOffset = OffsetMinutes(kv.Value.GetStringValue("TZOFFSETTO"))
                    bFound = True
                End If
            Next
            If Not bFound AndAlso tz.Sections.Count > 0 Then iOffset = OffsetMinutes(tz.Sections(0).Value.GetStringValue("TZOFFSETFROM"))
            Return iOffset
        End Function

        Private Shared Function BlockOffset(ByVal oVCalendar As VCalendar, ByVal TimeZoneId As String, ByVal BlockName As String) As Integer
            Dim tz As VDataSection = FindTimeZone(oVCalendar, TimeZoneId)
            If tz Is Nothing Then Return 0
            Dim l = tz.GetSectionsMatching(BlockName)
            If l.Count = 0 Then Return 0
            Return OffsetMinutes(l(l.Count - 1).Value.GetStringValue("TZOFFSETTO"))
        End Function

        Public Shared Function GetTimeZoneStandardOffset(ByVal oVCalendar As VCalendar, ByVal ForDate As Date, ByVal TimeZoneId As String) As Integer
            Return BlockOffset(oVCalendar, TimeZoneId, "STANDARD")
        End Function

        Public Shared Function GetTimeZoneDaylightOffset(ByVal oVCalendar As VCalendar, ByVal ForDate As Date, ByVal TimeZoneId As String) As Integer
            Return BlockOffset(oVCalendar, TimeZoneId, "DAYLIGHT")
        End Function
    End Class

    ''' <summary>A vCard document (the VCARD block).</summary>
    Public Class VCard : Inherits VDataSection
        Public Sub New()
            MyBase.New("VCARD")
        End Sub

        Public Function Load(ByVal Data As String) As Boolean
            Return LoadDocument(Data)
        End Function

        Public Function Serialise(Optional ByVal EncodeFor8Bit As Boolean = False, Optional ByVal Reserved As Boolean = False) As String
            Dim sb As New StringBuilder
            SerialiseTo(sb)
            Return sb.ToString()
        End Function
    End Class

    ''' <summary>A vCalendar date or date-time value.</summary>
    Public Class DateElements
        Public value As Date = Date.MinValue
        Public IsAllDay As Boolean
        Public TimeZoneId As String = ""
        ''' <summary>Minutes to add to the local value to reach UTC.</summary>
        Public TimeZoneBias As Integer
        ''' <summary>"Z" for a UTC value, else "".</summary>
        Public sOffset As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal Data As String)
            Parse(Data)
        End Sub

        ''' <summary>Reads yyyyMMdd, yyyyMMddTHHmm[ss][Z] (also with - and :). False when it is no date.</summary>
        Public Function Parse(ByVal Data As String) As Boolean
            If String.IsNullOrEmpty(Data) Then Return False
            Dim s As String = Data.Trim().Replace("-", "").Replace(":", "")
            sOffset = ""
            If s.EndsWith("Z", StringComparison.OrdinalIgnoreCase) Then
                sOffset = "Z"
                s = s.Substring(0, s.Length - 1)
            End If
            Dim d As Date
            For Each sFormat In New String() {"yyyyMMdd'T'HHmmss", "yyyyMMdd'T'HHmm", "yyyyMMdd"}
                If Date.TryParseExact(s, sFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                    IsAllDay = (sFormat = "yyyyMMdd")
                    value = Date.SpecifyKind(d, If(sOffset = "Z", DateTimeKind.Utc, DateTimeKind.Unspecified))
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>The value in UTC: as is when it is UTC already, else moved by TimeZoneBias.</summary>
        Public Function GetUniversalTime() As Date
            If sOffset = "Z" OrElse value.Kind = DateTimeKind.Utc Then Return Date.SpecifyKind(value, DateTimeKind.Utc)
            Return Date.SpecifyKind(value.AddMinutes(TimeZoneBias), DateTimeKind.Utc)
        End Function

        ''' <summary>The TZID in an attribute text, or "".</summary>
        Public Shared Function GetTimeZoneAttribute(ByVal Attributes As String) As String
            Dim s As String = ""
            VDataUtility.ParseAttributes(Attributes).TryGetValue("TZID", s)
            Return If(s, "")
        End Function
    End Class

    Public NotInheritable Class VDataUtility
        Private Sub New()
        End Sub

        ''' <summary>Attribute text ("A=1;B=""x;y""") as a name/value dictionary, names in any case, quotes removed.</summary>
        Public Shared Function ParseAttributes(ByVal Attributes As String) As Dictionary(Of String, String)
            Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If String.IsNullOrEmpty(Attributes) Then Return d
            Dim parts As New List(Of String)
            Dim sb As New StringBuilder
            Dim bQuoted As Boolean = False
            For Each c As Char In Attributes.TrimStart(";"c)
                If c = """"c Then bQuoted = Not bQuoted
                If c = ";"c AndAlso Not bQuoted Then
                    parts.Add(sb.ToString())
                    sb.Clear()
                Else
                    sb.Append(c)
                End If
            Next
            parts.Add(sb.ToString())
            For Each p In parts
                Dim i As Integer = p.IndexOf("="c)
                If i > 0 Then
                    d(p.Substring(0, i).Trim()) = p.Substring(i + 1).Trim().Trim(""""c)
                ElseIf p.Trim().Length > 0 Then
                    d(p.Trim()) = ""
                End If
            Next
            Return d
        End Function

        ''' <summary>A vCalendar date: yyyyMMdd when AllDay, else yyyyMMddTHHmmss, with "Z" when UTC; the date is first moved by OffsetMinutes.</summary>
        Public Shared Function FormatVDataDate(ByVal Value As Date, Optional ByVal AllDay As Boolean = False, Optional ByVal OffsetMinutes As Integer = 0, Optional ByVal UTC As Boolean = True) As String
            Dim d As Date = Value.AddMinutes(OffsetMinutes)
            If AllDay Then Return d.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
            Return d.ToString("yyyyMMdd'T'HHmmss", CultureInfo.InvariantCulture) & If(UTC, "Z", "")
        End Function

        Friend Shared Function UnescapeText(ByVal Text As String) As String
            If String.IsNullOrEmpty(Text) OrElse Text.IndexOf("\"c) < 0 Then Return If(Text, "")
            Dim sb As New StringBuilder(Text.Length)
            Dim i As Integer = 0
            While i < Text.Length
                If Text(i) = "\"c AndAlso i + 1 < Text.Length Then
                    i += 1
                    Select Case Text(i)
                        Case "n"c, "N"c : sb.Append(vbCrLf)
                        Case Else : sb.Append(Text(i))
                    End Select
                Else
                    sb.Append(Text(i))
                End If
                i += 1
            End While
            Return sb.ToString()
        End Function

        ''' <summary>A content line folded at 75 characters, with its CRLF.</summary>
        Friend Shared Function FoldLine(ByVal Line As String) As String
            If Line.Length <= 75 Then Return Line & vbCrLf
            Dim sb As New StringBuilder
            sb.Append(Line.Substring(0, 75)).Append(vbCrLf)
            Dim i As Integer = 75
            While i < Line.Length
                Dim n As Integer = Math.Min(74, Line.Length - i)
                sb.Append(" ").Append(Line.Substring(i, n)).Append(vbCrLf)
                i += n
            End While
            Return sb.ToString()
        End Function
    End Class

    Public NotInheritable Class VRecurrence
        Private Sub New()
        End Sub

        ''' <summary>The parts of an RRULE.</summary>
        Public Class RecurrenceInfo
            Public Frequency As String = ""
            Public Interval As Integer = 1
            Public ByMonth As Integer
            Public ByDay As String = ""
            Public ByMonthDay As Integer
            ''' <summary>UNTIL, Nothing when the rule is open-ended.</summary>
            Public PatternEndDate As DateElements
            ''' <summary>The RecurrenceType of the rule.</summary>
            Public lRecurType As Integer
            ''' <summary>The week of the month (1 to 4, -1 for the last) of a BYDAY such as "2SU", or BYSETPOS.</summary>
            Public lNth As Integer
            Public lInstance As Integer
            Public lMonthOfYear As Integer
            ''' <summary>Day mask of BYDAY: SU=1, MO=2 ... SA=64.</summary>
            Public lDOWMask As Integer
            Public lInterval As Integer = 1
            Public lDayOfMonth As Integer

            ''' <summary>The day in Year the yearly BYMONTH/BYDAY (e.g. -1SU, 2SU) or BYMONTHDAY rule falls on, at TimeOfDay.</summary>
            Public Function GetYearlyOccurrence(ByVal Year As Integer, ByVal TimeOfDay As TimeSpan) As Date
                Dim iMonth As Integer = If(ByMonth = 0, 1, ByMonth)
                If ByMonthDay <> 0 Then Return New Date(Year, iMonth, Math.Min(ByMonthDay, Date.DaysInMonth(Year, iMonth))) + TimeOfDay
                Dim sDay As String = ByDay.Split(","c)(0)
                If sDay.Length < 2 Then Return New Date(Year, iMonth, 1) + TimeOfDay
                Dim iNth As Integer = 1
                If sDay.Length > 2 Then Integer.TryParse(sDay.Substring(0, sDay.Length - 2), iNth)
                Dim iDow As Integer = Array.IndexOf(New String() {"SU", "MO", "TU", "WE", "TH", "FR", "SA"}, sDay.Substring(sDay.Length - 2).ToUpperInvariant())
                If iDow < 0 Then iDow = 0
                Dim d As Date
                If iNth > 0 Then
                    d = New Date(Year, iMonth, 1)
                    While d.DayOfWeek <> iDow : d = d.AddDays(1) : End While
                    d = d.AddDays(7 * (iNth - 1))
                    If d.Month <> iMonth Then d = d.AddDays(-7)
                Else
                    d = New Date(Year, iMonth, Date.DaysInMonth(Year, iMonth))
                    While d.DayOfWeek <> iDow : d = d.AddDays(-1) : End While
                    d = d.AddDays(7 * (iNth + 1))
                    If d.Month <> iMonth Then d = d.AddDays(7)
                End If
                Return d + TimeOfDay
            End Function
        End Class

        ''' <summary>Reads an RRULE ("FREQ=YEARLY;BYMONTH=10;BYDAY=-1SU"); False without FREQ.</summary>
        Public Shared Function GetRecurrenceFromRRule(ByVal RRule As String, ByRef Info As RecurrenceInfo) As Boolean
            If Info Is Nothing Then Info = New RecurrenceInfo
            Dim d = VDataUtility.ParseAttributes(RRule)
            Dim s As String = ""
            If Not d.TryGetValue("FREQ", Info.Frequency) Then Return False
            If d.TryGetValue("INTERVAL", s) Then Info.Interval = CInt(Val(s))
            If d.TryGetValue("BYMONTH", s) Then Info.ByMonth = CInt(Val(s.Split(","c)(0)))
            If d.TryGetValue("BYMONTHDAY", s) Then Info.ByMonthDay = CInt(Val(s.Split(","c)(0)))
            If d.TryGetValue("BYDAY", s) Then Info.ByDay = s
            If d.TryGetValue("UNTIL", s) Then
                Info.PatternEndDate = New DateElements
                If Not Info.PatternEndDate.Parse(s) Then Info.PatternEndDate = Nothing
            End If
            Info.lMonthOfYear = Info.ByMonth
            Info.lDOWMask = modRecurrence.GetVCalDOWMaskFromString(Info.ByDay)
            Dim sFirstDay As String = Info.ByDay.Split(","c)(0)
            If sFirstDay.Length > 2 Then Integer.TryParse(sFirstDay.Substring(0, sFirstDay.Length - 2), Info.lNth)
            If d.TryGetValue("BYSETPOS", s) Then Info.lNth = CInt(Val(s))
            Info.lInstance = Info.lNth
            Info.lInterval = Info.Interval
            Info.lDayOfMonth = Info.ByMonthDay
            Dim bRelative As Boolean = Info.lDOWMask <> 0 AndAlso Info.ByMonthDay = 0
            Select Case UCase(Info.Frequency)
                Case "DAILY" : Info.lRecurType = If(Info.lDOWMask = 62, RecurrenceType.Weekday, RecurrenceType.Daily)
                Case "WEEKLY" : Info.lRecurType = RecurrenceType.Weekly
                Case "MONTHLY" : Info.lRecurType = If(bRelative, RecurrenceType.Monthly_Relative, RecurrenceType.Monthly_Absolute)
                Case "YEARLY" : Info.lRecurType = If(bRelative, RecurrenceType.Yearly_Relative, RecurrenceType.Yearly_Absolute)
            End Select
            Return True
        End Function

        ''' <summary>Kinds of recurrence (the same numbers as AppointmentItem.RecurrenceTypes; Weekday is every working day).</summary>
        Public Enum RecurrenceType
            Daily = 0
            Weekly = 1
            Monthly_Absolute = 2
            Monthly_Relative = 3
            Weekday = 4
            Yearly_Absolute = 5
            Yearly_Relative = 6
        End Enum

        ''' <summary>The day in Year (this year when 0) on which a yearly rule falls.</summary>
        Public Shared Function GetRecurrenceStartDate(ByVal Info As RecurrenceInfo, ByVal Year As Integer) As Date
            If Info Is Nothing Then Return Date.MinValue
            Return Info.GetYearlyOccurrence(If(Year <= 0, Date.Today.Year, Year), TimeSpan.Zero)
        End Function

        ''' <summary>The number of a day (Sunday 0 ... Saturday 6) given as a number, a day name or a vCalendar day (SU ... SA).</summary>
        Public Shared Function GetVCalDOWNumber(ByVal Day As String) As Integer
            Dim i As Integer
            If Integer.TryParse(Day, i) Then Return i
            Dim s As String = UCase(Trim(If(Day, "")))
            If s.Length < 2 Then Return 0
            Return Math.Max(0, Array.IndexOf(New String() {"SU", "MO", "TU", "WE", "TH", "FR", "SA"}, s.Substring(0, 2)))
        End Function
    End Class

    Public Module modRecurrence

        ''' <summary>Day-of-week mask of a BYDAY list: SU=1, MO=2, TU=4 ... SA=64; a leading ordinal ("2MO") is ignored.</summary>
        Public Function GetVCalDOWMaskFromString(ByVal ByDay As String) As Integer
            Dim iMask As Integer = 0
            If String.IsNullOrEmpty(ByDay) Then Return 0
            For Each sDay In ByDay.ToUpperInvariant().Split(","c)
                sDay = sDay.Trim()
                If sDay.Length < 2 Then Continue For
                Dim i As Integer = Array.IndexOf(New String() {"SU", "MO", "TU", "WE", "TH", "FR", "SA"}, sDay.Substring(sDay.Length - 2))
                If i >= 0 Then iMask = iMask Or (1 << i)
            Next
            Return iMask
        End Function

        Public Function GetVCalDOWMaskFromDate(ByVal Value As Date) As Integer
            Return 1 << CInt(Value.DayOfWeek)
        End Function

        ''' <summary>The date this year on which a yearly RRULE falls (its UNTIL date when the rule has ended).</summary>
        Public Function GetRecurrenceStartDateFromRRule(ByVal RRule As String) As Date
            Dim ri As New VRecurrence.RecurrenceInfo
            If Not VRecurrence.GetRecurrenceFromRRule(RRule, ri) Then Return Date.MinValue
            Dim d As Date = ri.GetYearlyOccurrence(Date.Today.Year, TimeSpan.Zero)
            If ri.PatternEndDate IsNot Nothing AndAlso ri.PatternEndDate.value < d Then Return ri.PatternEndDate.value
            Return d
        End Function

    End Module

    ''' <summary>Moves dates between UTC and a zone given by its bias (the minutes added to local time to reach UTC).</summary>
    Public NotInheritable Class AppoiontmentBiasInfo
        Private Sub New()
        End Sub

        Public Shared Function ToLocalTime(ByVal Value As Date, ByVal Bias As Integer) As Date
            Return Value.AddMinutes(-Bias)
        End Function

        Public Shared Function ToUniversalTime(ByVal Value As Date, ByVal Bias As Integer) As Date
            Return Value.AddMinutes(Bias)
        End Function
    End Class

    ''' <summary>The post office address book, as the DAV code names it: CylaTia.Directory.</summary>
    Public Class Directory : Inherits Global.CylaTia.Directory
    End Class

End Namespace
