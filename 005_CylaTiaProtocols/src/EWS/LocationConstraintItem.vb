' Describes one candidate location for a meeting-time search, adding a name and an optional
' availability switch to what MeetingTimeCandidatesConstraintItem already carries. Instances are
' placed in FindMeetingTimesLocationConstraints.LocationEntries, where each is written as a
' LocationItem element.
Option Strict Off
Option Explicit On

Namespace EWS

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class LocationConstraintItem
        Inherits MeetingTimeCandidatesConstraintItem

        ''' <summary>
        ''' If this is Nothing, the Name element is omitted.
        ''' </summary>
        Private nameField As String

        Private resolveAvailabilityField As Boolean

        Private resolveAvailabilityFieldSpecified As Boolean

        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set(ByVal value As String)
                Me.nameField = value
            End Set
        End Property

        ''' <summary>
        ''' Sent only when ResolveAvailabilitySpecified is True; otherwise no ResolveAvailability
        ''' element is written, whatever this holds.
        ''' </summary>
        Public Property ResolveAvailability() As Boolean
            Get
                Return Me.resolveAvailabilityField
            End Get
            Set(ByVal value As Boolean)
                Me.resolveAvailabilityField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property ResolveAvailabilitySpecified() As Boolean
            Get
                Return Me.resolveAvailabilityFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.resolveAvailabilityFieldSpecified = value
            End Set
        End Property
    End Class
End Namespace
