' Defines a subscription request in two concrete forms: a pull form that adds a timeout, and a
' push form that adds a status frequency, a URL and caller data. The base is MustInherit and lists
' both subclasses with XmlInclude. A serializer built for the base type can therefore write and
' read either form, marking the concrete one with an xsi:type attribute. Folder ids, event types
' and the watermark are shared. SubscribeToAllFolders travels as an XML attribute rather than an
' element and appears only when its Specified flag is True.
Imports System.Xml.Serialization

Namespace EWS
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types"), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(PullSubscriptionRequestType)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(PushSubscriptionRequestType))> _
    Public MustInherit Class BaseSubscriptionRequestType

        ''' <summary>
        ''' Items are written as DistinguishedFolderId or FolderId elements according to whether
        ''' each is a DistinguishedFolderIdType or a FolderIdType, so both kinds can be mixed in one
        ''' list.
        ''' </summary>
        Private folderIdsField() As BaseFolderIdType

        ''' <summary>
        ''' Each value becomes an EventType child element; a Nothing array leaves out the EventTypes
        ''' wrapper entirely.
        ''' </summary>
        Private eventTypesField() As NotificationEventTypeType

        ''' <summary>
        ''' Shared by both subclasses and written as a plain string element, omitted when Nothing.
        ''' </summary>
        Private watermarkField As String

        ''' <summary>
        ''' Serialized as an attribute on the request element, not as a child element, because of
        ''' XmlAttributeAttribute on its property.
        ''' </summary>
        Private subscribeToAllFoldersField As Boolean

        ''' <summary>
        ''' Decides whether the SubscribeToAllFolders attribute appears at all; it starts False, so
        ''' the attribute is absent unless both this and the value are set.
        ''' </summary>
        Private subscribeToAllFoldersFieldSpecified As Boolean

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("DistinguishedFolderId", GetType(DistinguishedFolderIdType), IsNullable:=False), _
         System.Xml.Serialization.XmlArrayItemAttribute("FolderId", GetType(FolderIdType), IsNullable:=False)> _
        Public Property FolderIds() As BaseFolderIdType()
            Get
                Return Me.folderIdsField
            End Get
            Set(ByVal value() As BaseFolderIdType)
                Me.folderIdsField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("EventType", IsNullable:=False)> _
        Public Property EventTypes() As NotificationEventTypeType()
            Get
                Return Me.eventTypesField
            End Get
            Set(ByVal value() As NotificationEventTypeType)
                Me.eventTypesField = value
            End Set
        End Property

        '''<remarks/>
        Public Property Watermark() As String
            Get
                Return Me.watermarkField
            End Get
            Set(ByVal value As String)
                Me.watermarkField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property SubscribeToAllFolders() As Boolean
            Get
                Return Me.subscribeToAllFoldersField
            End Get
            Set(ByVal value As Boolean)
                Me.subscribeToAllFoldersField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property SubscribeToAllFoldersSpecified() As Boolean
            Get
                Return Me.subscribeToAllFoldersFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.subscribeToAllFoldersFieldSpecified = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class PullSubscriptionRequestType
        Inherits BaseSubscriptionRequestType

        ''' <summary>
        ''' Has no Specified companion, so Timeout is always serialized, as 0 if it was never
        ''' assigned.
        ''' </summary>
        Private timeoutField As Integer

        '''<remarks/>
        Public Property Timeout() As Integer
            Get
                Return Me.timeoutField
            End Get
            Set(ByVal value As Integer)
                Me.timeoutField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class PushSubscriptionRequestType
        Inherits BaseSubscriptionRequestType

        ''' <summary>
        ''' Like Timeout, always serialized because there is no Specified flag; an unassigned
        ''' request sends 0.
        ''' </summary>
        Private statusFrequencyField As Integer

        ''' <summary>
        ''' Written as the URL element and omitted when Nothing.
        ''' </summary>
        Private uRLField As String

        ''' <summary>
        ''' An arbitrary string written as the CallerData element; the class neither inspects nor
        ''' validates it.
        ''' </summary>
        Private callerDataField As String

        '''<remarks/>
        Public Property StatusFrequency() As Integer
            Get
                Return Me.statusFrequencyField
            End Get
            Set(ByVal value As Integer)
                Me.statusFrequencyField = value
            End Set
        End Property

        '''<remarks/>
        Public Property URL() As String
            Get
                Return Me.uRLField
            End Get
            Set(ByVal value As String)
                Me.uRLField = value
            End Set
        End Property

        '''<remarks/>
        Public Property CallerData() As String
            Get
                Return Me.callerDataField
            End Get
            Set(ByVal value As String)
                Me.callerDataField = value
            End Set
        End Property
    End Class
End Namespace
