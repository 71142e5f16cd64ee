' Lists candidate locations for a meeting-time search together with two switches: whether a
' location is required and whether to suggest one. Each Boolean switch uses a Specified flag, so
' it appears in the XML only when the caller also sets that flag to True.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

Namespace EWS

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class FindMeetingTimesLocationConstraints

        Private locationEntriesField() As LocationConstraintItem

        Private isRequiredField As Boolean

        Private isRequiredFieldSpecified As Boolean

        Private suggestLocationField As Boolean

        Private suggestLocationFieldSpecified As Boolean

        ''' <summary>
        ''' Serialized as a LocationEntries element with one LocationItem child per entry. Nothing
        ''' produces no wrapper at all, while an empty array produces an empty wrapper.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("LocationItem", IsNullable:=False)> _
        Public Property LocationEntries() As LocationConstraintItem()
            Get
                Return Me.locationEntriesField
            End Get
            Set(ByVal value As LocationConstraintItem())
                Me.locationEntriesField = value
            End Set
        End Property

        ''' <summary>
        ''' For example, IsRequired = True with IsRequiredSpecified left False writes no IsRequired
        ''' element at all.
        ''' </summary>
        Public Property IsRequired() As Boolean
            Get
                Return Me.isRequiredField
            End Get
            Set(ByVal value As Boolean)
                Me.isRequiredField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property IsRequiredSpecified() As Boolean
            Get
                Return Me.isRequiredFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.isRequiredFieldSpecified = value
            End Set
        End Property

        Public Property SuggestLocation() As Boolean
            Get
                Return Me.suggestLocationField
            End Get
            Set(ByVal value As Boolean)
                Me.suggestLocationField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlIgnore keeps this flag out of the XML. When reading, it becomes True only if a
        ''' SuggestLocation element was present.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property SuggestLocationSpecified() As Boolean
            Get
                Return Me.suggestLocationFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.suggestLocationFieldSpecified = value
            End Set
        End Property
    End Class
End Namespace
