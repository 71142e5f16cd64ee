' Defines response classes in the EWS namespace that XmlSerializer fills from server replies. Most
' derive from ResponseMessageType or BaseResponseMessageType and add the payload for one
' operation. Properties only store and return fields, and array properties use XmlArrayItem so
' that items sit inside a wrapper element named after the property. Value-type payloads carry a
' Specified partner that records whether the element was present.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace EWS
Partial Public Class ArchiveItemResponseType
	Inherits BaseResponseMessageType
	
    ''' <summary>
    ''' Each id is read from an ArchiveItemResult element inside the Items wrapper; on write,
    ''' IsNullable False skips Nothing entries.
    ''' </summary>
    Private itemsField() As ItemIdType
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute("ArchiveItemResult", IsNullable:=False)>  _
    Public Property Items() As ItemIdType()
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = value
        End Set
    End Property
End Class

Partial Public Class ResolveNamesResponseType
	Inherits BaseResponseMessageType
	
    ''' <summary>
    ''' Filled from the ResolutionSet element; it stays Nothing if the reply has none.
    ''' </summary>
    Private resolutionSetField As ArrayOfResolutionType
    
    '''<remarks/>
    Public Property ResolutionSet() As ArrayOfResolutionType
        Get
            Return Me.resolutionSetField
        End Get
        Set
            Me.resolutionSetField = Value
        End Set
    End Property
End Class

Partial Public Class FindFolderResponseMessageType
	Inherits ResponseMessageType
	
    ''' <summary>
    ''' Accessed without Me, but it is the same instance field; it stays Nothing when the reply has
    ''' no RootFolder element.
    ''' </summary>
    Private rootFolderField As FindFolderParentType
    
    '''<remarks/>
    Public Property RootFolder() As FindFolderParentType
        Get
            Return rootFolderField
        End Get
        Set
            rootFolderField = value
        End Set
    End Property
End Class

'''<remarks/>
Partial Public Class ConvertIdResponseMessageType
    Inherits ResponseMessageType
End Class

Partial Public Class FindMessageTrackingReportResponseMessageType
    Inherits ResponseMessageType
    
    ''' <summary>
    ''' Results are read from the SearchResults wrapper; if the wrapper is missing, the array stays
    ''' Nothing rather than empty.
    ''' </summary>
    Private searchResultsField() As SearchTrackingReportResultType
    
    Private borderSearchHitFoundField As Boolean
    
    ''' <summary>
    ''' On read, XmlSerializer sets this flag True only if BorderSearchHitFound appeared. A False
    ''' BorderSearchHitFound with the flag False therefore means the element was absent, not
    ''' reported as False.
    ''' </summary>
    Private borderSearchHitFoundFieldSpecified As Boolean
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)>  _
    Public Property SearchResults() As SearchTrackingReportResultType()
        Get
            Return Me.searchResultsField
        End Get
        Set
            Me.searchResultsField = Value
        End Set
    End Property
    
    '''<remarks/>
    Public Property BorderSearchHitFound() As Boolean
        Get
            Return Me.borderSearchHitFoundField
        End Get
        Set
            Me.borderSearchHitFoundField = Value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property BorderSearchHitFoundSpecified() As Boolean
        Get
            Return Me.borderSearchHitFoundFieldSpecified
        End Get
        Set
            Me.borderSearchHitFoundFieldSpecified = Value
        End Set
    End Property
End Class

Partial Public Class GetSharingFolderResponseMessageType
    Inherits ResponseMessageType
    
End Class

Partial Public Class GetUserOofSettingsResponseMessageType
    Inherits ResponseMessageType
    
    Private oofSettingsField As UserOofSettings
    
    ''' <summary>
    ''' When the element is absent, the enum keeps its zero value, so check
    ''' AllowExternalOofSpecified before relying on this field.
    ''' </summary>
    Private allowExternalOofField As ExternalAudience
    
    Private allowExternalOofFieldSpecified As Boolean
    
    '''<remarks/>
    Public Property OofSettings() As UserOofSettings
        Get
            Return Me.oofSettingsField
        End Get
        Set
            Me.oofSettingsField = Value
        End Set
    End Property
    
    '''<remarks/>
    Public Property AllowExternalOof() As ExternalAudience
        Get
            Return Me.allowExternalOofField
        End Get
        Set
            Me.allowExternalOofField = Value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property AllowExternalOofSpecified() As Boolean
        Get
            Return Me.allowExternalOofFieldSpecified
        End Get
        Set
            Me.allowExternalOofFieldSpecified = Value
        End Set
    End Property
End Class

Partial Public Class ApplyConversationActionResponseType
    
End Class

Partial Public Class GetRoomListsResponseMessageType
	Inherits ResponseMessageType

	''' <summary>
	''' Each room list is read from an Address element inside the RoomLists wrapper, in the order
	''' received.
	''' </summary>
	Private roomListsField() As EmailAddressType

	'''<remarks/>
	<System.Xml.Serialization.XmlArrayItemAttribute("Address", IsNullable:=False)>  _
	Public Property RoomLists() As EmailAddressType()
		Get
			Return Me.roomListsField
		End Get
		Set(ByVal value As EmailAddressType())
			Me.roomListsField = value
		End Set
	End Property
End Class

End Namespace
