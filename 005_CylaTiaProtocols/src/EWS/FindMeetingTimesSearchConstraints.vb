' Bounds a meeting-time search by a list of time windows, a meeting length in minutes and an
' activity domain. The length and the domain are optional in the XML: each is written only when
' its Specified flag is True. The window list is omitted only when it is left as Nothing.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

Namespace EWS

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class FindMeetingTimesSearchConstraints

        Private searchWindowsField() As TimeSlot
        Private meetingDurationInMinutesField As Integer
        Private meetingDurationInMinutesFieldSpecified As Boolean


        Private activityDomainField As ActivityDomainType
        Private activityDomainFieldSpecified As Boolean

        ''' <summary>
        ''' No item name is given, so each entry is written as a TimeSlot element inside a
        ''' SearchWindows wrapper. Nothing entries are skipped because IsNullable is False.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> _
        Public Property SearchWindows() As TimeSlot()
            Get
                Return Me.searchWindowsField
            End Get
            Set(ByVal value As TimeSlot())
                Me.searchWindowsField = value
            End Set
        End Property


        ''' <summary>
        ''' There is no range check: zero or negative minutes are stored and sent as given once
        ''' MeetingDurationInMinutesSpecified is True.
        ''' </summary>
        Public Property MeetingDurationInMinutes() As Integer
            Get
                Return Me.meetingDurationInMinutesField
            End Get
            Set(ByVal value As Integer)
                Me.meetingDurationInMinutesField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property MeetingDurationInMinutesSpecified() As Boolean
            Get
                Return Me.meetingDurationInMinutesFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.meetingDurationInMinutesFieldSpecified = value
            End Set
        End Property

        Public Property ActivityDomain() As ActivityDomainType
            Get
                Return Me.activityDomainField
            End Get
            Set(ByVal value As ActivityDomainType)
                Me.activityDomainField = value
            End Set
        End Property

        ''' <summary>
        ''' Unless this flag is set to True, ActivityDomain is never written, even when it holds a
        ''' non-default value.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property ActivityDomainSpecified() As Boolean
            Get
                Return Me.activityDomainFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.activityDomainFieldSpecified = value
            End Set
        End Property
    End Class
End Namespace
