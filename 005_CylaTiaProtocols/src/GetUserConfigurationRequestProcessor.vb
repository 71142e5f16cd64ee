' Answers a request for a named configuration object stored on a folder. ParseRequest fills
' Request from the method element's children, Execute turns Request into Response, and
' WriteResponse serializes Response inside the SOAP envelope, so the three calls must run in that
' order on one instance. Only the name CategoryList with a folder id is served. For that name, the
' caller needs read access to the folder, and a fixed category document is returned when XmlData
' alone is requested. Any other name, or a missing name or folder id, is handed to
' ExecuteUnhandled instead of the folder branch.
Imports CylaTia.Protocols.EWS
Imports System.Xml
Imports CylaTia.Protocols.CylaTiaUtility

Public Class GetUserConfigurationRequestProcessor
    Inherits SOAPRequestProcessor

    ''' <summary>
    ''' Set by ParseRequest, then read by Execute for the configuration name and requested
    ''' properties. It stays Nothing until parsing runs, so calling Execute first fails at the first
    ''' member access.
    ''' </summary>
    Public Request As GetUserConfigurationType = Nothing
    ''' <summary>
    ''' Execute and ExecuteUnhandled create this when it is Nothing, and WriteResult reads it.
    ''' ExecuteHandler expects it to exist already.
    ''' </summary>
    Public Response As GetUserConfigurationResponseType = Nothing

    Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

#Region "Parse"

    ''' <summary>
    ''' Child elements are matched by their lower-cased local name, so the tag's case does not
    ''' matter. Unknown children are ignored. The result is always True, so parse problems appear as
    ''' exceptions rather than as a False return.
    ''' </summary>
    Public Overrides Function ParseRequest() As Boolean
        Dim bReturn As Boolean = True
        Request = New GetUserConfigurationType

        Dim xmlMethodNode As XmlElement

        For Each xmlMethodNode In oRequest.xMethodNode.ChildNodes
            Select Case xmlMethodNode.LocalName.ToLower

                Case "userconfigurationname"
                    TypeParser.Parse(xmlMethodNode, Request.UserConfigurationName, oRequest.nm)

                Case "userconfigurationproperties"
                    ' Enum.Parse is case-sensitive and throws on a name it does not know. A
                    ' comma-separated list such as "Id, XmlData" is combined with Or. If the
                    ' element is absent, the field keeps its default value.
                    Request.UserConfigurationProperties = [Enum].Parse(GetType(UserConfigurationPropertyType), xmlMethodNode.InnerText)


                Case Else
            End Select
        Next
        Return bReturn
    End Function

#End Region

#Region "Execute"

    ''' <summary>
    ''' Replaces any existing message array with one ErrorInvalidRequest message whose text is the
    ''' code's name. It creates Response first if none exists.
    ''' </summary>
    Public Function ExecuteUnhandled() As Boolean
        Dim bReturn As Boolean = True
        If Response Is Nothing Then
            Response = New GetUserConfigurationResponseType
        End If

        Response.ResponseMessages = New ArrayOfResponseMessagesType
        Dim oResponseMessage As New GetUserConfigurationResponseMessageType

        oResponseMessage.ResponseClass = ResponseClassType.Error
        oResponseMessage.ResponseCodeSpecified = True
        oResponseMessage.ResponseCode = ResponseCodeType.ErrorInvalidRequest
        oResponseMessage.MessageText = oResponseMessage.ResponseCode.ToString

        ' Items and ItemsElementName are parallel arrays: entry i of ItemsElementName names the
        ' XML element for message i, so both must always have the same length.
        Response.ResponseMessages.Items = New ResponseMessageType() {oResponseMessage}
        Response.ResponseMessages.ItemsElementName = New ItemsChoiceType4() {ItemsChoiceType4.GetUserConfigurationResponseMessage}

        Return bReturn
    End Function

    ''' <summary>
    ''' Builds the same invalid-request message as ExecuteUnhandled, but also echoes the requested
    ''' name in a UserConfiguration that carries no data. Unlike ExecuteUnhandled, it never creates
    ''' Response, so Response must already be set before this is called.
    ''' </summary>
    Public Function ExecuteHandler() As Boolean
        Dim bReturn As Boolean = True

        Response.ResponseMessages = New ArrayOfResponseMessagesType
        Dim oResponseMessage As New GetUserConfigurationResponseMessageType

        oResponseMessage.ResponseClass = ResponseClassType.Error
        oResponseMessage.ResponseCodeSpecified = True
        oResponseMessage.ResponseCode = ResponseCodeType.ErrorInvalidRequest
        oResponseMessage.MessageText = oResponseMessage.ResponseCode
        oResponseMessage.UserConfiguration = New UserConfigurationType
        With oResponseMessage.UserConfiguration
            .Dictionary = Nothing
            .BinaryData = Nothing
            .UserConfigurationName = Request.UserConfigurationName
            .XmlData = Nothing
        End With


        Response.ResponseMessages.Items = New ResponseMessageType() {oResponseMessage}
        Response.ResponseMessages.ItemsElementName = New ItemsChoiceType4() {ItemsChoiceType4.GetUserConfigurationResponseMessage}

        Return bReturn
    End Function

    ''' <summary>
    ''' Collects messages and their element names in two parallel lists and assigns them to Response
    ''' at the end. Only the category-list branch adds entries to these lists.
    ''' </summary>
    Public Overrides Function Execute() As Boolean
        Dim bReturn As Boolean = True

        If Response Is Nothing Then
            Response = New GetUserConfigurationResponseType
        End If

        Response.ResponseMessages = New ArrayOfResponseMessagesType
        Dim ResponseMessages As New List(Of ResponseMessageType)
        Dim ItemElementName As New List(Of ItemsChoiceType4)

        If Not Request.UserConfigurationName Is Nothing Then
            ' The name is compared case-insensitively with the invariant culture, so
            ' "CATEGORYLIST" also matches.
            If Request.UserConfigurationName.Name.ToLowerInvariant() = "categorylist" Then
                If Not Request.UserConfigurationName.Item Is Nothing Then

                    ' Resolves the folder id to a path for the current user. The sharing setting
                    ' is passed in so that a folder reached through sharing can also resolve.
                    Dim oItemPath As ItemPathDetailsType = EWSUtility.GetItemPathDetailsFromFolderId(Request.UserConfigurationName.Item, oRequest.User, CBool(EWSConfig.Sharing.Value()))
                    Dim ResourceUserAccess As New ResourceUserAccess(oRequest.User)
                    ' True lets access granted through sharing count. HasAccess below reads the
                    ' outcome of this check.
                    ResourceUserAccess.ValidateAccess(oItemPath, True) ' allow sharing

                    Dim ResponseMessage As New GetUserConfigurationResponseMessageType
                    ' The read right "R" is required. Without it, the message is set to
                    ' ErrorFolderNotFound and carries no configuration.
                    If ResourceUserAccess.HasAccess("R") Then
                        ResponseMessage.UserConfiguration = New UserConfigurationType
                        ResponseMessage.UserConfiguration.UserConfigurationName = New UserConfigurationNameType
                        ResponseMessage.UserConfiguration.UserConfigurationName.Name = "CategoryList"
                        ' The caller's folder id is echoed back unchanged.
                        ResponseMessage.UserConfiguration.UserConfigurationName.Item = Request.UserConfigurationName.Item
                        ' The case is chosen on the exact flag value, so only a request for
                        ' XmlData alone returns data. Combinations such as Id Or XmlData, and All,
                        ' land in empty cases and return just the name and folder id.
                        Select Case Request.UserConfigurationProperties
                            Case UserConfigurationPropertyType.XmlData
                                Dim XmlData As String = "<?xml version=""1.0"" encoding=""utf-8""?>"
                                XmlData += "<categories lastSavedTime=""2018-05-14T02:22:37.0857815Z"" xmlns=""CategoryList.xsd"">"
                                XmlData += "<category renameOnFirstUse=""1"" name=""Red category"" color=""0"" keyboardShortcut=""0"" lastTimeUsedNotes=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedJournal=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedContacts=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedTasks=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedCalendar=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedMail=""2018-05-14T02:22:37.0547804Z"" lastTimeUsed=""2018-05-14T02:22:37.0547804Z"" guid=""{5ac09167-f032-4065-8cbf-6281a69e70c3}"" />"
                                XmlData += "<category renameOnFirstUse=""1"" name=""Orange category"" color=""1"" keyboardShortcut=""0"" lastTimeUsedNotes=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedJournal=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedContacts=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedTasks=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedCalendar=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedMail=""2018-05-14T02:22:37.0547804Z"" lastTimeUsed=""2018-05-14T02:22:37.0547804Z"" guid=""{1a07d85e-fb32-431f-8b46-9d9b1618e0a4}"" />"
                                XmlData += "<category renameOnFirstUse=""1"" name=""Yellow category"" color=""3"" keyboardShortcut=""0"" lastTimeUsedNotes=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedJournal=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedContacts=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedTasks=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedCalendar=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedMail=""2018-05-14T02:22:37.0547804Z"" lastTimeUsed=""2018-05-14T02:22:37.0547804Z"" guid=""{866cff76-b425-499e-acb7-546b28ab1658}"" />"
                                XmlData += "<category renameOnFirstUse=""1"" name=""Green category"" color=""4"" keyboardShortcut=""0"" lastTimeUsedNotes=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedJournal=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedContacts=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedTasks=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedCalendar=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedMail=""2018-05-14T02:22:37.0547804Z"" lastTimeUsed=""2018-05-14T02:22:37.0547804Z"" guid=""{1eda0b8d-f960-4f2c-86ab-053d993ff003}"" />"
                                XmlData += "<category renameOnFirstUse=""1"" name=""Blue category"" color=""7"" keyboardShortcut=""0"" lastTimeUsedNotes=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedJournal=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedContacts=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedTasks=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedCalendar=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedMail=""2018-05-14T02:22:37.0547804Z"" lastTimeUsed=""2018-05-14T02:22:37.0547804Z"" guid=""{c9b7726b-13d6-4ea2-a3e4-1374d276c61c}"" />"
                                XmlData += "<category renameOnFirstUse=""1"" name=""Purple category"" color=""8"" keyboardShortcut=""0"" lastTimeUsedNotes=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedJournal=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedContacts=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedTasks=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedCalendar=""2018-05-14T02:22:37.0547804Z"" lastTimeUsedMail=""2018-05-14T02:22:37.0547804Z"" lastTimeUsed=""2018-05-14T02:22:37.0547804Z"" guid=""{fbf2100a-99b3-46e6-a337-cf44daf1e11f}"" />"
                                XmlData += "</categories>"
                                ' The document is stored as UTF-8 bytes. WriteType later emits
                                ' them as Base64, where every 3 bytes become 4 characters.
                                ResponseMessage.UserConfiguration.XmlData = System.Text.Encoding.UTF8.GetBytes(XmlData)
                            Case UserConfigurationPropertyType.BinaryData
                            Case UserConfigurationPropertyType.Dictionary
                            Case UserConfigurationPropertyType.Id
                            Case UserConfigurationPropertyType.Id Or UserConfigurationPropertyType.Dictionary
                            Case UserConfigurationPropertyType.Id Or UserConfigurationPropertyType.XmlData
                            Case UserConfigurationPropertyType.Dictionary Or UserConfigurationPropertyType.XmlData
                            Case UserConfigurationPropertyType.Id Or UserConfigurationPropertyType.Dictionary Or UserConfigurationPropertyType.XmlData
                            Case UserConfigurationPropertyType.Id Or UserConfigurationPropertyType.BinaryData
                            Case UserConfigurationPropertyType.Dictionary Or UserConfigurationPropertyType.BinaryData
                            Case UserConfigurationPropertyType.Id Or UserConfigurationPropertyType.Dictionary Or UserConfigurationPropertyType.BinaryData
                            Case UserConfigurationPropertyType.XmlData Or UserConfigurationPropertyType.BinaryData
                            Case UserConfigurationPropertyType.Id Or UserConfigurationPropertyType.XmlData Or UserConfigurationPropertyType.BinaryData
                            Case UserConfigurationPropertyType.Dictionary Or UserConfigurationPropertyType.XmlData Or UserConfigurationPropertyType.BinaryData
                            Case UserConfigurationPropertyType.Id Or UserConfigurationPropertyType.Dictionary Or UserConfigurationPropertyType.XmlData Or UserConfigurationPropertyType.BinaryData
                            Case UserConfigurationPropertyType.All
                            Case Else
                        End Select
                    Else
                        EWSUtility.SetErrorResponseMessage(ResponseMessage, ResponseCodeType.ErrorFolderNotFound, Nothing)                   ' ERROR MESSAGE FOLDER NOT FOUND
                    End If
                    ' The message is added whether it succeeded or reports folder-not-found,
                    ' together with its matching element name.
                    ResponseMessages.Add(ResponseMessage)
                    ItemElementName.Add(ItemsChoiceType4.GetUserConfigurationResponseMessage)

                Else
                    ExecuteUnhandled()
                End If
            Else
                ExecuteUnhandled()
            End If

        Else
            ExecuteUnhandled()
        End If

        ' The lists become the final arrays here. When no branch added a message, both arrays are
        ' empty.
        Response.ResponseMessages.Items = ResponseMessages.ToArray
        Response.ResponseMessages.ItemsElementName = ItemElementName.ToArray

        Return bReturn
    End Function

#End Region

#Region "WriteType"

    ''' <summary>
    ''' Writes the name as an attribute and the folder id through the shared writer. Nothing is
    ''' written when the name object is Nothing.
    ''' </summary>
    Public Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal oType As UserConfigurationNameType)
        If Not oType Is Nothing Then
            xmlWriter.WriteStartElement("t", "UserConfigurationName", "http://schemas.microsoft.com/exchange/services/2006/types")
            xmlWriter.WriteAttributeString("Name", oType.Name.ToString())
            EWSTypeWriter.WriteBaseType(xmlWriter, oType.Item)
            xmlWriter.WriteEndElement()
        End If
    End Sub

    ''' <summary>
    ''' Writes nothing unless a name is present. Of the data members, only XmlData is written;
    ''' Dictionary and BinaryData never appear. oType itself must not be Nothing.
    ''' </summary>
    Public Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal oType As UserConfigurationType)
        If Not oType.UserConfigurationName Is Nothing Then
            xmlWriter.WriteStartElement("m", "UserConfiguration", "http://schemas.microsoft.com/exchange/services/2006/messages")
            WriteType(xmlWriter, oType.UserConfigurationName)
            If Not oType.XmlData Is Nothing Then
                xmlWriter.WriteElementString("XmlData", "http://schemas.microsoft.com/exchange/services/2006/types", Convert.ToBase64String(oType.XmlData))
            End If
            xmlWriter.WriteEndElement()
        End If
    End Sub

    Public Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal oType As GetUserConfigurationResponseMessageType)
        Dim sElementName = "GetUserConfigurationResponseMessage"
        xmlWriter.WriteStartElement("m", sElementName, "http://schemas.microsoft.com/exchange/services/2006/messages")
        ' Only NoError messages carry the class, the code and the configuration. Every other code
        ' goes through the shared error-detail writer, so error messages never include a
        ' configuration.
        If oType.ResponseCode = ResponseCodeType.NoError Then
            xmlWriter.WriteAttributeString("ResponseClass", oType.ResponseClass.ToString())
            xmlWriter.WriteElementString("m", "ResponseCode", "http://schemas.microsoft.com/exchange/services/2006/messages", oType.ResponseCode.ToString)
            WriteType(xmlWriter, oType.UserConfiguration)
        Else
            EWSTypeWriter.WriteResponseMessageErrorDetails(xmlWriter, oType)
        End If
        xmlWriter.WriteEndElement()
    End Sub

    Public Sub WriteResult(ByVal xmlWriter As XmlWriter)
        xmlWriter.WriteStartElement("m", "GetUserConfigurationResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")
        Dim oResponseMessage As GetUserConfigurationResponseMessageType

        ' Each item is cast to GetUserConfigurationResponseMessageType. Execute only ever adds
        ' that type.
        For Each oResponseMessage In Response.ResponseMessages.Items
            WriteType(xmlWriter, oResponseMessage)
        Next
        xmlWriter.WriteEndElement()

        xmlWriter.WriteEndElement()
    End Sub


    ''' <summary>
    ''' Writes the envelope start, header and body start, then the result, then the body end.
    ''' Execute must have run first so that Response and its messages exist.
    ''' </summary>
    Public Overrides Function WriteResponse(ByRef xmlWriter As XmlWriter) As Boolean
        SOAPRequestProcessor.WriteEnvelopeStart(xmlWriter)
        SOAPRequestProcessor.WriteHeader(xmlWriter)
        SOAPRequestProcessor.WriteBodyStart(xmlWriter, True, True)

        WriteResult(xmlWriter)

        SOAPRequestProcessor.WriteBodyEnd(xmlWriter)

        Dim bReturn As Boolean = True
        Return bReturn
    End Function

#End Region
End Class
