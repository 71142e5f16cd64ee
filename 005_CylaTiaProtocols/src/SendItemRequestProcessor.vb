' Handles the SendItem operation. ParseRequest fills Request from the method node's
' SaveItemToFolder attribute and its ItemIds and SavedItemFolderId children. Execute then takes
' each item id in turn: it fills a MessageType from the stored item at that id's path and hands it
' to EWSItemMessage.CreateMessage, aimed at the saved-items folder. If the send succeeds, it
' deletes the stored copy. It records one response message per id. WriteResponse serializes those
' messages inside the SOAP envelope, so Execute must run after ParseRequest and before
' WriteResponse.
Imports CylaTia.Protocols.EWS
Imports CylaTia.Protocols.ItemSharing
Imports System.Collections.Generic
Imports CylaTia.Administration
Imports System.Xml
Public Class SendItemRequestProcessor
    Inherits SOAPRequestProcessor

    Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    Public Request As SendItemType = Nothing
    Public Response As SendItemResponseType = Nothing

    Public Overrides Function ParseRequest() As Boolean
        Dim result As Boolean = False
        Dim oElement As XmlElement
        Request = New SendItemType

        Dim xatt As XmlAttribute
        ' Attribute names are lower-cased before matching, so the match ignores case. Only
        ' SaveItemToFolder is read; any other attribute is ignored.
        For Each xatt In Me.oRequest.xMethodNode.Attributes
            Select Case xatt.LocalName.ToLower()
                Case "saveitemtofolder"
                    EWSUtility.StringToBool(xatt.Value, Me.Request.SaveItemToFolder)
            End Select

        Next

        ' Child element names are matched without regard to case, and children other than ItemIds
        ' and SavedItemFolderId are skipped.
        For Each oElement In Me.oRequest.xMethodNode.ChildNodes

            Select Case oElement.LocalName.ToLower()
                Case "itemids"
                    TypeParser.Parse(oElement, Me.Request.ItemIds, Me.oRequest.nm)
                Case "saveditemfolderid"
                    TypeParser.Parse(oElement, Me.Request.SavedItemFolderId, Me.oRequest.nm)


            End Select
        Next

        Return result
    End Function

    Public Overrides Function Execute() As Boolean
        Dim result As Boolean = True

        Response = New SendItemResponseType
        Response.ResponseMessages = New ArrayOfResponseMessagesType

        Dim oItemPath As ItemPathDetailsType = Nothing
        Dim sFolder As String = Nothing
        ' Without a SavedItemFolderId, sFolder stays Nothing, and each clone's RelativePath is set
        ' to Nothing further down.
        If (Request.SavedItemFolderId IsNot Nothing) Then
            oItemPath = EWSUtility.GetItemPathDetailsFromFolderId(Me.Request.SavedItemFolderId, Me.oRequest.User)
            ' The parsed path's postoffice and mailbox are replaced with the values from
            ' GetPostoffice and GetMailbox. Only RelativePath is taken from it afterwards.
            oItemPath.Postoffice = GetPostoffice()
            oItemPath.Mailbox = GetMailbox()
            sFolder = oItemPath.RelativePath
        End If

        Dim listResponses As New List(Of ResponseMessageType)

        Dim listItemsType As New List(Of ItemsChoiceType4)


        ' One ItemsChoiceType4 tag is added per id, in step with listResponses. That keeps Items
        ' and ItemsElementName aligned index for index when they are assigned after the loop.
        For Each itemid As ItemIdType In Request.ItemIds
            listItemsType.Add(ItemsChoiceType4.SendItemResponseMessage)
            Dim op As New ItemPathDetailsType
            ' The id string is split into path parts (postoffice, mailbox, folder, file name),
            ' which are later used to delete the item.
            op.Parse(itemid.Id, ItemPathDetailsType.PathObjectType.Unspecified)
            Dim listExtendedProperties As New List(Of ExtendedPropertyType)

            Dim resp As New MessageType
            resp.ItemId = itemid

            EWSItemMessage.SetMessageItemProperties(resp, listExtendedProperties, op, Nothing, Nothing, EWSUtility.MessageLoadContext.Message)
            resp.ExtendedProperty = listExtendedProperties.ToArray
            ' A clone is redirected to the saved-items folder so that op still points at the
            ' item's original location for the deletion step.
            Dim opRem As ItemPathDetailsType = op.GetClone
            opRem.RelativePath = sFolder

            Dim sendStatus As EWSItemMessage.SendStatus = EWSItemMessage.CreateMessage(resp, Me.oRequest.User, opRem, True, True)
            Dim responseText As ItemInfoResponseMessageType = New ItemInfoResponseMessageType
            ' On success, the stored item is removed from its original folder. It is deleted only
            ' if OpenFolder returns a positive value. Any exception during deletion is dropped,
            ' and the item still gets a success message.
            If (sendStatus.Success) Then
                'Delete the uploaded mail.
                Try
                    Dim oStoreItem As New StoreItem With {.Postoffice = op.Postoffice, .Mailbox = op.Mailbox, .Folder = op.RelativePath}
                    oStoreItem.MessageClass = EWSUtility.GetStoreClassFromItemPath(op, 0)

                    If (oStoreItem.OpenFolder(1) > 0) Then
                        oStoreItem.DeleteItem(op.FileName)
                    End If

                Catch exp As Exception
                End Try
                EWSUtility.SetSuccessResponseMessage(responseText, Nothing)
            Else
                ' Every failed send is reported as ErrorSendAsDenied, whatever caused the failure.
                EWSUtility.SetErrorResponseMessage(responseText, ResponseCodeType.ErrorSendAsDenied, Nothing)
            End If
            listResponses.Add(responseText)
        Next
        Response.ResponseMessages.Items = listResponses.ToArray
        Response.ResponseMessages.ItemsElementName = listItemsType.ToArray
        Return result
    End Function

    ''' <summary>
    ''' Each stored response is written under the element name SendItemResponseMessage inside a
    ''' single ResponseMessages element.
    ''' </summary>
    Public Sub WriteResult(ByVal xmlWriter As XmlWriter)

        xmlWriter.WriteStartElement("m", "SendItemResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")

        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")
        For Each responseMessage As ResponseMessageType In Response.ResponseMessages.Items

            EWSTypeWriter.WriteBaseType(xmlWriter, responseMessage, "SendItemResponseMessage")

        Next
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()

    End Sub

    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        Dim result As Boolean = True

        SOAPRequestProcessor.WriteEnvelopeStart(xmlWriter)
        SOAPRequestProcessor.WriteHeader(xmlWriter)
        SOAPRequestProcessor.WriteBodyStart(xmlWriter, True, True)

        WriteResult(xmlWriter)

        SOAPRequestProcessor.WriteBodyEnd(xmlWriter)
        Return result
    End Function
End Class
