' Models attendee constraints for a meeting-time search. A base constraint item carries an email
' string, an attendee subclass adds a required flag, and a wrapper holds an array of attendee
' items. The base lists AttendeeConstraintItem and LocationConstraintItem with XmlInclude, so
' either can be serialized where the base type is expected. The wrapper's array is typed to the
' attendee subclass and written as AttendeeItem elements.
Imports System.Xml.Serialization

Namespace EWS
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types"), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(AttendeeConstraintItem)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LocationConstraintItem))> _
    Public Class MeetingTimeCandidatesConstraintItem

        ''' <summary>
        ''' Inherited by every subclass, so each constraint item writes an Email element when this
        ''' is not Nothing.
        ''' </summary>
        Private emailField As String

        '''<remarks/>
        Public Property Email() As String
            Get
                Return Me.emailField
            End Get
            Set(ByVal value As String)
                Me.emailField = value
            End Set
        End Property
    End Class


    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class AttendeeConstraintItem
        Inherits MeetingTimeCandidatesConstraintItem

        ''' <summary>
        ''' Sent only when IsRequiredSpecified is also True.
        ''' </summary>
        Private isRequiredField As Boolean

        ''' <summary>
        ''' Starts False, so IsRequired = True is not sent unless this is set too; on read, it
        ''' separates an explicit False from a missing element.
        ''' </summary>
        Private isRequiredFieldSpecified As Boolean

        '''<remarks/>
        Public Property IsRequired() As Boolean
            Get
                Return Me.isRequiredField
            End Get
            Set(ByVal value As Boolean)
                Me.isRequiredField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property IsRequiredSpecified() As Boolean
            Get
                Return Me.isRequiredFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.isRequiredFieldSpecified = value
            End Set
        End Property
    End Class


    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class FindMeetingTimesAttendeeConstraints

        ''' <summary>
        ''' Each entry becomes an AttendeeItem element; a Nothing array drops the AttendeeEntries
        ''' element.
        ''' </summary>
        Private attendeeEntriesField() As AttendeeConstraintItem

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("AttendeeItem", IsNullable:=False)> _
        Public Property AttendeeEntries() As AttendeeConstraintItem()
            Get
                Return Me.attendeeEntriesField
            End Get
            Set(ByVal value() As AttendeeConstraintItem)
                Me.attendeeEntriesField = value
            End Set
        End Property
    End Class
End Namespace
