' Holds the tuning options for meeting-time suggestions: a quality threshold, per-day result
' limits, the meeting length, a minimum quality level, a detail window, the current meeting time
' and a global object id. Four integers, one enum and the date each pair with an XSpecified flag
' that XmlIgnore hides from the XML. The serializer writes each of these only when its flag is
' True, and on read it sets the flag when the element was present. DetailedSuggestionsWindow and
' GlobalObjectId have no flag. So each flagged option needs both steps, the value and its flag, in
' either order.
Imports System.Xml.Serialization

Namespace EWS
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class SuggestionsViewOptionsType

        Private goodThresholdField As Integer

        ''' <summary>
        ''' Without this flag, GoodThreshold is not sent. On read, this flag is the only way to tell
        ''' an explicit 0 from a missing element, because both leave GoodThreshold at 0.
        ''' </summary>
        Private goodThresholdFieldSpecified As Boolean

        Private maximumResultsByDayField As Integer

        ''' <summary>
        ''' Setting MaximumResultsByDay to 10 without also setting this flag sends no per-day limit
        ''' at all.
        ''' </summary>
        Private maximumResultsByDayFieldSpecified As Boolean

        Private maximumNonWorkHourResultsByDayField As Integer

        ''' <summary>
        ''' Governs MaximumNonWorkHourResultsByDay the same way; its default False keeps the limit
        ''' out of the request.
        ''' </summary>
        Private maximumNonWorkHourResultsByDayFieldSpecified As Boolean

        Private meetingDurationInMinutesField As Integer

        ''' <summary>
        ''' With this True, a MeetingDurationInMinutes of 60 is sent as 60; with it False, nothing
        ''' is sent whatever the value.
        ''' </summary>
        Private meetingDurationInMinutesFieldSpecified As Boolean

        Private minimumSuggestionQualityField As SuggestionQuality

        ''' <summary>
        ''' MinimumSuggestionQuality always holds some enum member, so this flag separates no
        ''' minimum requested from the enum's default member.
        ''' </summary>
        Private minimumSuggestionQualityFieldSpecified As Boolean

        ''' <summary>
        ''' No Specified flag accompanies this field, so whether it is written depends only on its
        ''' own value.
        ''' </summary>
        Private detailedSuggestionsWindowField As Duration

        ''' <summary>
        ''' A Date starts at Date.MinValue; the paired flag keeps that default out of the XML until
        ''' CurrentMeetingTimeSpecified is set True.
        ''' </summary>
        Private currentMeetingTimeField As Date

        ''' <summary>
        ''' Set True only after CurrentMeetingTime holds a real value; otherwise the default
        ''' Date.MinValue would be serialized.
        ''' </summary>
        Private currentMeetingTimeFieldSpecified As Boolean

        ''' <summary>
        ''' Plain string element, written when not Nothing and never checked by this class.
        ''' </summary>
        Private globalObjectIdField As String

        '''<remarks/>
        Public Property GoodThreshold() As Integer
            Get
                Return Me.goodThresholdField
            End Get
            Set(ByVal value As Integer)
                Me.goodThresholdField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property GoodThresholdSpecified() As Boolean
            Get
                Return Me.goodThresholdFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.goodThresholdFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property MaximumResultsByDay() As Integer
            Get
                Return Me.maximumResultsByDayField
            End Get
            Set(ByVal value As Integer)
                Me.maximumResultsByDayField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property MaximumResultsByDaySpecified() As Boolean
            Get
                Return Me.maximumResultsByDayFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.maximumResultsByDayFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property MaximumNonWorkHourResultsByDay() As Integer
            Get
                Return Me.maximumNonWorkHourResultsByDayField
            End Get
            Set(ByVal value As Integer)
                Me.maximumNonWorkHourResultsByDayField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property MaximumNonWorkHourResultsByDaySpecified() As Boolean
            Get
                Return Me.maximumNonWorkHourResultsByDayFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.maximumNonWorkHourResultsByDayFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property MeetingDurationInMinutes() As Integer
            Get
                Return Me.meetingDurationInMinutesField
            End Get
            Set(ByVal value As Integer)
                Me.meetingDurationInMinutesField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property MeetingDurationInMinutesSpecified() As Boolean
            Get
                Return Me.meetingDurationInMinutesFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.meetingDurationInMinutesFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property MinimumSuggestionQuality() As SuggestionQuality
            Get
                Return Me.minimumSuggestionQualityField
            End Get
            Set(ByVal value As SuggestionQuality)
                Me.minimumSuggestionQualityField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property MinimumSuggestionQualitySpecified() As Boolean
            Get
                Return Me.minimumSuggestionQualityFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.minimumSuggestionQualityFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property DetailedSuggestionsWindow() As Duration
            Get
                Return Me.detailedSuggestionsWindowField
            End Get
            Set(ByVal value As Duration)
                Me.detailedSuggestionsWindowField = value
            End Set
        End Property

        '''<remarks/>
        Public Property CurrentMeetingTime() As Date
            Get
                Return Me.currentMeetingTimeField
            End Get
            Set(ByVal value As Date)
                Me.currentMeetingTimeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property CurrentMeetingTimeSpecified() As Boolean
            Get
                Return Me.currentMeetingTimeFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.currentMeetingTimeFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property GlobalObjectId() As String
            Get
                Return Me.globalObjectIdField
            End Get
            Set(ByVal value As String)
                Me.globalObjectIdField = value
            End Set
        End Property
    End Class
End Namespace
