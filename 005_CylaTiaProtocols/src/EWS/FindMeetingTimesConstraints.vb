' Carries the tuning options of a meeting-time search: a candidate limit, whether the organizer is
' optional, whether hints are returned, two free-text application labels, and a minimum attendee
' percentage. Each value-typed option is paired with a Specified flag that XmlSerializer consults.
' The option element is written only when its flag is True, and when reading, the flag is set True
' if the element was present. The two strings need no flag because Nothing already omits them.
Option Strict Off
Option Explicit On

Namespace EWS

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class FindMeetingTimesConstraints

        Private maxCandidatesField As Integer
        ''' <summary>
        ''' Companion to MaxCandidates. XmlSerializer links the two through the public property name
        ''' MaxCandidatesSpecified, so renaming that property would make MaxCandidates be written
        ''' every time.
        ''' </summary>
        Private maxCandidatesFieldSpecified As Boolean

        Private isOrganizerOptionalField As Boolean
        Private isOrganizerOptionalFieldSpecified As Boolean

        Private returnSuggestionHintsField As Boolean
        Private returnSuggestionHintsFieldSpecified As Boolean

        ''' <summary>
        ''' Sent only when it is not Nothing, and its content is not checked here.
        ''' </summary>
        Private appNameField As String

        Private appScenarioField As String


        Private minimumAttendeePercentageField As Double

        Private minimumAttendeePercentageFieldSpecified As Boolean

        ''' <summary>
        ''' Setting this does not set MaxCandidatesSpecified. With MaxCandidates = 5 and the flag
        ''' left False, no MaxCandidates element is sent, so callers must set both.
        ''' </summary>
        Public Property MaxCandidates() As Integer
            Get
                Return Me.maxCandidatesField
            End Get
            Set(ByVal value As Integer)
                Me.maxCandidatesField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlIgnore keeps the flag itself out of the XML; it only controls whether MaxCandidates
        ''' is emitted. The same holds for every Specified property in this class.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property MaxCandidatesSpecified() As Boolean
            Get
                Return Me.maxCandidatesFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.maxCandidatesFieldSpecified = value
            End Set
        End Property

        Public Property IsOrganizerOptional() As Boolean
            Get
                Return Me.isOrganizerOptionalField
            End Get
            Set(ByVal value As Boolean)
                Me.isOrganizerOptionalField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property IsOrganizerOptionalSpecified() As Boolean
            Get
                Return Me.isOrganizerOptionalFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.isOrganizerOptionalFieldSpecified = value
            End Set
        End Property

        Public Property ReturnSuggestionHints() As Boolean
            Get
                Return Me.returnSuggestionHintsField
            End Get
            Set(ByVal value As Boolean)
                Me.returnSuggestionHintsField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property ReturnSuggestionHintsSpecified() As Boolean
            Get
                Return Me.returnSuggestionHintsFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.returnSuggestionHintsFieldSpecified = value
            End Set
        End Property

        Public Property AppName() As String
            Get
                Return Me.appNameField
            End Get
            Set(ByVal value As String)
                Me.appNameField = value
            End Set
        End Property

        Public Property AppScenario() As String
            Get
                Return Me.appScenarioField
            End Get
            Set(ByVal value As String)
                Me.appScenarioField = value
            End Set
        End Property

        ''' <summary>
        ''' No range is enforced here. As with the other options, MinimumAttendeePercentageSpecified
        ''' must be True for any value, including 0, to be sent.
        ''' </summary>
        Public Property MinimumAttendeePercentage() As Double
            Get
                Return Me.minimumAttendeePercentageField
            End Get
            Set(ByVal value As Double)
                Me.minimumAttendeePercentageField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property MinimumAttendeePercentageSpecified() As Boolean
            Get
                Return Me.minimumAttendeePercentageFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.minimumAttendeePercentageFieldSpecified = value
            End Set
        End Property
    End Class
End Namespace
