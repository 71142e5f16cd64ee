' Sets the time window, merge interval and view kind for a free/busy query. TimeWindow has no
' Specified flag. The integer interval and the view enum are written only when their XSpecified
' flags are True, and XmlIgnore keeps those flags out of the XML.
Imports System.Xml.Serialization

Namespace EWS
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class FreeBusyViewOptionsType

        Private timeWindowField As Duration

        Private mergedFreeBusyIntervalInMinutesField As Integer

        ''' <summary>
        ''' Must be True for MergedFreeBusyIntervalInMinutes to be sent; with it False, an assigned
        ''' interval such as 30 is dropped from the output.
        ''' </summary>
        Private mergedFreeBusyIntervalInMinutesFieldSpecified As Boolean

        Private requestedViewField As FreeBusyViewType

        ''' <summary>
        ''' RequestedView always holds some enum member, so this flag is what separates no requested
        ''' view from the enum's default member.
        ''' </summary>
        Private requestedViewFieldSpecified As Boolean

        '''<remarks/>
        Public Property TimeWindow() As Duration
            Get
                Return Me.timeWindowField
            End Get
            Set(ByVal value As Duration)
                Me.timeWindowField = value
            End Set
        End Property

        '''<remarks/>
        Public Property MergedFreeBusyIntervalInMinutes() As Integer
            Get
                Return Me.mergedFreeBusyIntervalInMinutesField
            End Get
            Set(ByVal value As Integer)
                Me.mergedFreeBusyIntervalInMinutesField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property MergedFreeBusyIntervalInMinutesSpecified() As Boolean
            Get
                Return Me.mergedFreeBusyIntervalInMinutesFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.mergedFreeBusyIntervalInMinutesFieldSpecified = value
            End Set
        End Property

        '''<remarks/>
        Public Property RequestedView() As FreeBusyViewType
            Get
                Return Me.requestedViewField
            End Get
            Set(ByVal value As FreeBusyViewType)
                Me.requestedViewField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property RequestedViewSpecified() As Boolean
            Get
                Return Me.requestedViewFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.requestedViewFieldSpecified = value
            End Set
        End Property
    End Class
End Namespace
