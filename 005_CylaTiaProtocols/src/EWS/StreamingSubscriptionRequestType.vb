' Builds a streaming subscription request from folder ids, event types and an all-folders switch.
' It repeats the folder, event and all-folders members of BaseSubscriptionRequestType but does not
' inherit from it and has no watermark. It is therefore serialized as a separate type and is not
' among that base's XmlInclude subclasses.
Imports System.Xml.Serialization

Namespace EWS
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class StreamingSubscriptionRequestType

        ''' <summary>
        ''' Each entry becomes a DistinguishedFolderId or FolderId element according to its runtime
        ''' type, the same mapping as in BaseSubscriptionRequestType.
        ''' </summary>
        Private folderIdsField() As BaseFolderIdType

        Private eventTypesField() As NotificationEventTypeType

        ''' <summary>
        ''' Written as an XML attribute on the request element, not as a child element.
        ''' </summary>
        Private subscribeToAllFoldersField As Boolean

        ''' <summary>
        ''' Controls whether the SubscribeToAllFolders attribute appears; leaving it False sends
        ''' only the folder list and event types.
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
End Namespace
