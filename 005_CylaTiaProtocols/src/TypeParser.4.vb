' Turns EWS XML elements for time zone transitions, recurrence patterns and ranges, message bodies
' and default shape names into the EWS object model as shared TypeParser overloads. Each parser
' walks the element's child nodes or attributes, matches local names case-insensitively and fills
' a target passed ByRef, creating it first when it is Nothing. Recurrence parsing goes through the
' combined Parse(element, pattern, range), which dispatches to the per-pattern and per-range
' helpers and is reached through the TaskRecurrenceType and RecurrenceType wrappers. Time zone
' definitions hand their child collections to other overloads, which in turn parse individual
' transitions. Only the combined recurrence parser, and the two wrappers returning its result, can
' report an outcome other than the value set at their start.
Imports CylaTia.Protocols.EWS

Partial Public Class TypeParser

#Region "3.1.3  Data Types Common to Multiple Web Service Operations"
#Region "3.1.3.4 &lt;Period&gt; Element"

    ''' <summary>
    ''' Child transitions of the four recognised kinds are collected in document order, and any
    ''' other child is skipped silently.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As System.Xml.XmlElement, ByRef oType As ArrayOfTransitionsType) As Boolean
        Dim bSuccess As Boolean = True
        ' Creating the target only when Nothing lets a caller pass a prepared instance to be
        ' filled in place.
        If (oType Is Nothing) Then oType = New EWS.ArrayOfTransitionsType()

        Dim oTran As New List(Of EWS.TransitionType)
        ' Each o is declared with its concrete type, so the Parse call binds to the overload for
        ' that type rather than to a base-type parser.
        For Each oX As System.Xml.XmlElement In xItem.ChildNodes
            Select Case oX.LocalName.ToLowerInvariant
                Case "recurringdaytransition"
                    Dim o As New EWS.RecurringDayTransitionType
                    Parse(oX, o)
                    oTran.Add(o)
                Case "recurringdatetransition"
                    Dim o As New EWS.RecurringDateTransitionType
                    Parse(oX, o)
                    oTran.Add(o)
                Case "transition"
                    Dim o As New EWS.TransitionType
                    Parse(oX, o)
                    oTran.Add(o)
                Case "absolutedatetransition"
                    Dim o As New EWS.AbsoluteDateTransitionType
                    Parse(oX, o)
                    oTran.Add(o)
                Case Else

            End Select

        Next

        ' Only the id attribute is read, and it is read after the children, so the order in which
        ' attributes appear does not matter.
        For Each oX As System.Xml.XmlAttribute In xItem.Attributes
            Select Case oX.LocalName.ToLowerInvariant
                Case "id"
                    oType.Id = oX.Value
                Case Else
            End Select
        Next

        ' Items is replaced as a whole, so an element with no recognised children yields an empty
        ' array rather than Nothing, and any items held by a reused target are dropped.
        oType.Items = oTran.ToArray

        Return bSuccess
    End Function

    ''' <summary>
    ''' Each transitionsgroup child becomes one ArrayOfTransitionsType built by the single-group
    ''' overload, and other children are ignored. The result replaces oType even when it is empty.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As System.Xml.XmlElement, ByRef oType As ArrayOfTransitionsType()) As Boolean
        Dim bSuccess As Boolean = True

        Dim objs As New List(Of ArrayOfTransitionsType)

        For Each oX As System.Xml.XmlElement In xItem.ChildNodes
            Select Case oX.LocalName.ToLowerInvariant
                Case "transitionsgroup"
                    ' The explicit = Nothing matters because a VB local declared inside a loop
                    ' without an initializer keeps its previous value, so without it every group
                    ' after the first would refill and re-add the same object.
                    Dim oTran As ArrayOfTransitionsType = Nothing
                    Parse(oX, oTran)
                    objs.Add(oTran)
            End Select
        Next

        oType = objs.ToArray

        Return bSuccess
    End Function

    ''' <summary>
    ''' Only the interval child is read, and other children leave the pattern's existing values
    ''' untouched.
    ''' </summary>
    Public Shared Function ParseDailyRecurrence(ByVal xItem As System.Xml.XmlElement, ByRef oType As DailyRecurrencePatternType) As Boolean
        Dim bSuccess As Boolean = True
        If (oType Is Nothing) Then oType = New EWS.DailyRecurrencePatternType()

        For Each oX As System.Xml.XmlElement In xItem.ChildNodes
            Select Case oX.LocalName.ToLowerInvariant
                Case "interval"
                    Dim sVal As String = oX.InnerText
                    EWSUtility.StringToInt(sVal, oType.Interval)

            End Select
        Next

        Return bSuccess
    End Function

    ''' <summary>
    ''' StartDate and EndDate are each converted by EWSUtility.ParseDate. A missing child leaves its
    ''' property unchanged, and if a child is repeated the last one wins.
    ''' </summary>
    Public Shared Function ParseEndDateRecurrenceRange(ByVal xItem As System.Xml.XmlElement, ByRef oType As EndDateRecurrenceRangeType) As Boolean
        Dim bSuccess As Boolean = True
        If (oType Is Nothing) Then oType = New EWS.EndDateRecurrenceRangeType()

        For Each oX As System.Xml.XmlElement In xItem.ChildNodes
            Select Case oX.LocalName.ToLowerInvariant
                Case "startdate"
                    oType.StartDate = EWSUtility.ParseDate(oX.InnerText)
                Case "enddate"
                    oType.EndDate = EWSUtility.ParseDate(oX.InnerText)
            End Select
        Next

        Return bSuccess
    End Function

    ''' <summary>
    ''' The combined recurrence parser picks this overload because its local is declared as
    ''' NoEndRecurrenceRangeType, so only a start date is read.
    ''' </summary>
    Public Shared Function ParseNoEndRecurrenceRange(ByVal xItem As System.Xml.XmlElement, ByRef oType As NoEndRecurrenceRangeType) As Boolean
        Dim bSuccess As Boolean = True
        If (oType Is Nothing) Then oType = New EWS.NoEndRecurrenceRangeType()

        For Each oX As System.Xml.XmlElement In xItem.ChildNodes
            Select Case oX.LocalName.ToLowerInvariant
                Case "startdate"
                    oType.StartDate = EWSUtility.ParseDate(oX.InnerText)
            End Select
        Next

        Return bSuccess
    End Function
    ''' <summary>
    ''' This overload shares the name above but takes an EndDateRecurrenceRangeType and reads both
    ''' dates, the same as ParseEndDateRecurrenceRange. Which one runs depends only on the declared
    ''' type of the argument.
    ''' </summary>
    Public Shared Function ParseNoEndRecurrenceRange(ByVal xItem As System.Xml.XmlElement, ByRef oType As EndDateRecurrenceRangeType) As Boolean
        Dim bSuccess As Boolean = True
        If (oType Is Nothing) Then oType = New EndDateRecurrenceRangeType()

        For Each oX As System.Xml.XmlElement In xItem.ChildNodes
            Select Case oX.LocalName.ToLowerInvariant
                Case "startdate"
                    oType.StartDate = EWSUtility.ParseDate(oX.InnerText)
                Case "enddate"
                    oType.EndDate = EWSUtility.ParseDate(oX.InnerText)
            End Select
        Next

        Return bSuccess
    End Function

    ''' <summary>
    ''' A numbered range is a start date plus an occurrence count, with the count converted by
    ''' EWSUtility.StringToInt.
    ''' </summary>
    Public Shared Function ParseNumberedRecurrenceRange(ByVal xItem As System.Xml.XmlElement, ByRef oType As EWS.NumberedRecurrenceRangeType) As Boolean
        Dim bSuccess As Boolean = True
        If (oType Is Nothing) Then oType = New EWS.NumberedRecurrenceRangeType

        For Each oX As System.Xml.XmlElement In xItem.ChildNodes
            Select Case oX.LocalName.ToLowerInvariant
                Case "startdate"
                    oType.StartDate = EWSUtility.ParseDate(oX.InnerText)
                Case "numberofoccurrences"
                    Dim sVal As String = oX.InnerText
                    EWSUtility.StringToInt(sVal, oType.NumberOfOccurrences)
            End Select
        Next

        Return bSuccess
    End Function

    Public Shared Function ParseRelativeYearlyRecurrence(ByVal xItem As System.Xml.XmlElement, ByRef oType As RelativeYearlyRecurrencePatternType) As Boolean
        Dim bSuccess As Boolean = True
        If (oType Is Nothing) Then oType = New EWS.RelativeYearlyRecurrencePatternType

        For Each oX As System.Xml.XmlElement In xItem.ChildNodes
            Select Case oX.LocalName.ToLowerInvariant
                Case "month"
                    ' Enum.Parse matches member names case-sensitively by default and throws
                    ' ArgumentException on text that names no member, so this does not fall back
                    ' the way the string switches do.
                    oType.Month = [System].Enum.Parse(GetType(MonthNamesType), oX.InnerText)
                Case "daysofweek"
                    ' DaysOfWeek receives the element text as it is, while DayOfWeekIndex and
                    ' Month go through Enum.Parse.
                    oType.DaysOfWeek = oX.InnerText
                Case "dayofweekindex"
                    oType.DayOfWeekIndex = [System].Enum.Parse(GetType(DayOfWeekIndexType), oX.InnerText)
            End Select
        Next

        Return bSuccess
    End Function

    ''' <summary>
    ''' The WeeklyRecurrencePatternType complex type represents a week-based recurring time span.
    ''' </summary>
    Public Shared Function ParseWeeklyRecurrence(ByVal xItem As System.Xml.XmlElement, ByRef oType As WeeklyRecurrencePatternType) As Boolean
        Dim bSuccess As Boolean = True
        If (oType Is Nothing) Then oType = New EWS.WeeklyRecurrencePatternType

        ' DaysOfWeek and FirstDayOfWeek are assigned the raw element text, and only Interval goes
        ' through integer conversion.
        For Each oX As System.Xml.XmlElement In xItem.ChildNodes
            Select Case oX.LocalName.ToLowerInvariant
                Case "daysofweek"
                    oType.DaysOfWeek = oX.InnerText
                Case "firstdayofweek"
                    oType.FirstDayOfWeek = oX.InnerText
                Case "interval"
                    Dim sVal As String = oX.InnerText
                    EWSUtility.StringToInt(sVal, oType.Interval)
            End Select
        Next

        Return bSuccess
    End Function

    ''' <summary>
    ''' DayOfMonth and Interval are both read as integers, and any other child is ignored.
    ''' </summary>
    Public Shared Function ParseAbsoluteMonthlyRecurrence(ByVal xItem As System.Xml.XmlElement, ByRef oType As AbsoluteMonthlyRecurrencePatternType) As Boolean
        Dim bSuccess As Boolean = True
        If (oType Is Nothing) Then oType = New EWS.AbsoluteMonthlyRecurrencePatternType

        For Each oX As System.Xml.XmlElement In xItem.ChildNodes
            Select Case oX.LocalName.ToLowerInvariant
                Case "dayofmonth"
                    Dim sVal As String = oX.InnerText
                    EWSUtility.StringToInt(sVal, oType.DayOfMonth)
                Case "interval"
                    Dim sVal As String = oX.InnerText
                    EWSUtility.StringToInt(sVal, oType.Interval)
            End Select
        Next

        Return bSuccess
    End Function

    Public Shared Function ParseRelativeMonthlyRecurrence(ByVal xItem As System.Xml.XmlElement, ByRef oType As RelativeMonthlyRecurrencePatternType) As Boolean
        Dim bSuccess As Boolean = True
        If (oType Is Nothing) Then oType = New EWS.RelativeMonthlyRecurrencePatternType

        For Each oX As System.Xml.XmlElement In xItem.ChildNodes
            Select Case oX.LocalName.ToLowerInvariant
                Case "dayofweekindex"
                    oType.DayOfWeekIndex = [System].Enum.Parse(GetType(DayOfWeekIndexType), oX.InnerText)
                Case "daysofweek"
                    ' Here DaysOfWeek is parsed into DayOfWeekType, whereas the weekly and
                    ' relative yearly parsers assign the raw text.
                    oType.DaysOfWeek = [System].Enum.Parse(GetType(DayOfWeekType), oX.InnerText)
                Case "interval"
                    Dim sVal As String = oX.InnerText
                    EWSUtility.StringToInt(sVal, oType.Interval)

            End Select
        Next

        Return bSuccess
    End Function

    ''' <summary>
    ''' The day is read as an integer and the month by enum name, matching the absolute monthly and
    ''' relative yearly parsers.
    ''' </summary>
    Public Shared Function ParseAbsoluteYearlyRecurrence(ByVal xItem As System.Xml.XmlElement, ByRef oType As AbsoluteYearlyRecurrencePatternType) As Boolean
        Dim bSuccess As Boolean = True
        If (oType Is Nothing) Then oType = New EWS.AbsoluteYearlyRecurrencePatternType

        For Each oX As System.Xml.XmlElement In xItem.ChildNodes
            Select Case oX.LocalName.ToLowerInvariant
                Case "dayofmonth"
                    Dim sVal As String = oX.InnerText
                    EWSUtility.StringToInt(sVal, oType.DayOfMonth)
                Case "month"
                    oType.Month = [System].Enum.Parse(GetType(MonthNamesType), oX.InnerText)
            End Select
        Next

        Return bSuccess
    End Function

    ''' <summary>
    ''' Item is declared as the base pattern type but passed ByRef to helpers expecting derived
    ''' types. VB converts it on the way in and assigns the helper's object back afterwards, so a
    ''' Nothing Item returns holding the newly created pattern. Range children are built locally and
    ''' then assigned to Item1, which replaces any earlier range.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As System.Xml.XmlElement, ByRef Item As EWS.RecurrencePatternBaseType, ByRef Item1 As EWS.RecurrenceRangeBaseType) As Boolean
        Dim bSuccessful As Boolean = True

        ' Later children overwrite earlier ones of the same role. For example, children
        ' weeklyRecurrence and numberedRecurrence fill Item with a weekly pattern and Item1 with a
        ' numbered range and return True.
        For Each xEntry As System.Xml.XmlElement In xElement.ChildNodes
            Select Case xEntry.LocalName.ToLowerInvariant
                Case "dailyrecurrence"
                    TypeParser.ParseDailyRecurrence(xEntry, Item)

                Case "absoluteyearlyrecurrence"
                    TypeParser.ParseAbsoluteYearlyRecurrence(xEntry, Item)

                Case "relativeyearlyrecurrence"
                    TypeParser.ParseRelativeYearlyRecurrence(xEntry, Item)

                Case "weeklyrecurrence"
                    TypeParser.ParseWeeklyRecurrence(xEntry, Item)

                Case "absolutemonthlyrecurrence"
                    TypeParser.ParseAbsoluteMonthlyRecurrence(xEntry, Item)

                Case "relativemonthlyrecurrence"
                    TypeParser.ParseRelativeMonthlyRecurrence(xEntry, Item)

                Case "noendrecurrence"
                    Dim oNoEnd As New EWS.NoEndRecurrenceRangeType
                    TypeParser.ParseNoEndRecurrenceRange(xEntry, oNoEnd)
                    Item1 = oNoEnd

                Case "enddaterecurrence"
                    Dim oEndDate As New EWS.EndDateRecurrenceRangeType
                    TypeParser.ParseEndDateRecurrenceRange(xEntry, oEndDate)
                    Item1 = oEndDate

                Case "numberedrecurrence"
                    Dim oNumbered As New EWS.NumberedRecurrenceRangeType
                    TypeParser.ParseNumberedRecurrenceRange(xEntry, oNumbered)
                    Item1 = oNumbered
                Case Else
                    ' An unknown child marks the result False but the loop continues, so the
                    ' weeklyRecurrence and numberedRecurrence example plus one stray element still
                    ' fills both values but returns False.
                    bSuccessful = False
            End Select
        Next

        Return bSuccessful
    End Function


    ''' <summary>
    ''' Passing oType.Item and oType.Item1 ByRef makes VB copy the combined parser's results back
    ''' into both properties after the call.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As System.Xml.XmlElement, ByRef oType As EWS.TaskRecurrenceType) As Boolean
        Dim bSuccessful As Boolean = True
        If (oType Is Nothing) Then oType = New EWS.TaskRecurrenceType

        bSuccessful = TypeParser.Parse(xElement, oType.Item, oType.Item1)

        Return bSuccessful
    End Function

    ''' <summary>
    ''' This works the same as the TaskRecurrenceType wrapper, applied to a calendar RecurrenceType.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As System.Xml.XmlElement, ByRef oType As EWS.RecurrenceType) As Boolean
        Dim bSuccessful As Boolean = True
        If (oType Is Nothing) Then oType = New EWS.RecurrenceType

        bSuccessful = TypeParser.Parse(xElement, oType.Item, oType.Item1)

        Return bSuccessful
    End Function

    Public Shared Function Parse(ByVal xItem As System.Xml.XmlElement, ByRef oType As TimeZoneDefinitionType) As Boolean
        Dim bSuccess As Boolean = True
        If (oType Is Nothing) Then oType = New EWS.TimeZoneDefinitionType()

        ' Id and Name come from attributes, and other attributes are ignored.
        For Each oProp As System.Xml.XmlAttribute In xItem.Attributes
            Select Case oProp.LocalName.ToLowerInvariant
                Case "id"
                    oType.Id = oProp.Value
                Case "name"
                    oType.Name = oProp.Value
            End Select
        Next

        ' Each collection child is handed to the Parse overload selected by the declared type of
        ' the property passed ByRef, which lets that overload create or replace the property's
        ' value.
        For Each oX As System.Xml.XmlElement In xItem.ChildNodes
            Select Case oX.LocalName.ToLowerInvariant
                Case "periods"
                    TypeParser.Parse(oX, oType.Periods)
                Case "transitionsgroups"
                    TypeParser.Parse(oX, oType.TransitionsGroups)
                Case "transitions"
                    TypeParser.Parse(oX, oType.Transitions)
            End Select
        Next

        Return bSuccess
    End Function

#End Region

    ''' <summary>
    ''' The returned flag is set to False at the start and never changed, regardless of what is
    ''' parsed.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As System.Xml.XmlElement, ByRef bodytype As EWS.BodyType) As Boolean
        Dim bSuccess As Boolean = False

        If bodytype Is Nothing Then bodytype = New EWS.BodyType

        For Each oProp As System.Xml.XmlAttribute In xItem.Attributes
            Select Case oProp.LocalName.ToLowerInvariant
                Case "bodytype"
                    ' The comparison is case-insensitive. For example, "HTML" lowers to "html" and
                    ' maps to HTML, while "Text" or any other value maps to Text, and a missing
                    ' attribute leaves BodyType1 as it was.
                    If oProp.Value.ToLowerInvariant = "html" Then
                        bodytype.BodyType1 = EWS.BodyTypeType.HTML
                    Else
                        bodytype.BodyType1 = EWS.BodyTypeType.Text
                    End If
            End Select
        Next
        ' InnerText concatenates all descendant text with XML escapes resolved, so an escaped HTML
        ' body arrives as its markup string.
        bodytype.Value = xItem.InnerText

        Return bSuccess
    End Function

    Public Shared Function Parse(ByVal xItem As System.Xml.XmlElement, ByRef dsnt As DefaultShapeNamesType) As Boolean
        Dim bSuccess As Boolean = True

        ' This uses culture-sensitive ToLower, unlike the ToLowerInvariant used elsewhere. Unknown
        ' or empty text falls back to IdOnly, so dsnt is always overwritten and the method always
        ' returns True.
        Select Case xItem.InnerText.ToLower
            Case "idonly"
                dsnt = EWS.DefaultShapeNamesType.IdOnly
            Case "allproperties"
                dsnt = EWS.DefaultShapeNamesType.AllProperties
            Case "default"
                dsnt = EWS.DefaultShapeNamesType.Default
            Case "pcxpeoplesearch"
                dsnt = EWS.DefaultShapeNamesType.PcxPeopleSearch
            Case Else
                dsnt = EWS.DefaultShapeNamesType.IdOnly
        End Select

        Return True
    End Function


#End Region


End Class
