' Names one mailbox for an availability query through an EmailAddress, together with its attendee
' role and whether conflicts are excluded. AttendeeType is always written because it has no
' Specified flag. ExcludeConflicts appears only when ExcludeConflictsSpecified is True.
Imports System.Xml.Serialization

Namespace EWS
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class MailboxData

        Private emailField As EmailAddress

        ''' <summary>
        ''' With no Specified flag, an unassigned MailboxData still sends the enum's default member
        ''' as its attendee type.
        ''' </summary>
        Private attendeeTypeField As MeetingAttendeeType

        Private excludeConflictsField As Boolean

        ''' <summary>
        ''' Starts False, so ExcludeConflicts = True alone is not sent; after deserialization it
        ''' tells whether the element was present.
        ''' </summary>
        Private excludeConflictsFieldSpecified As Boolean

        '''<remarks/>
        Public Property Email() As EmailAddress
            Get
                Return Me.emailField
            End Get
            Set(ByVal value As EmailAddress)
                Me.emailField = value
            End Set
        End Property

        '''<remarks/>
        Public Property AttendeeType() As MeetingAttendeeType
            Get
                Return Me.attendeeTypeField
            End Get
            Set(ByVal value As MeetingAttendeeType)
                Me.attendeeTypeField = value
            End Set
        End Property

        '''<remarks/>
        Public Property ExcludeConflicts() As Boolean
            Get
                Return Me.excludeConflictsField
            End Get
            Set(ByVal value As Boolean)
                Me.excludeConflictsField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property ExcludeConflictsSpecified() As Boolean
            Get
                Return Me.excludeConflictsFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.excludeConflictsFieldSpecified = value
            End Set
        End Property
    End Class
End Namespace
