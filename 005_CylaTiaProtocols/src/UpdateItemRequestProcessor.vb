' Handles an EWS UpdateItem SOAP call: ParseRequest turns the method element's attributes and
' children into an UpdateItemType, Execute applies each item change to the mail store, and
' WriteResponse serializes the result. The Request and Response fields carry state between these
' steps, so they must run in that order. For each change, Execute resolves the item id to store
' path details, checks the user's access, opens the store and selects the item. It then hands the
' updates to an updater chosen by the store's message class, saves, and notifies connected
' clients. The new id and change key of each selected item go into one success response message.
Imports System.Xml
Imports CylaTia.Protocols.EWS

Public Class UpdateItemRequestProcessor
    Inherits SOAPRequestProcessor
    Public Const PR_LAST_VERB_EXECUTED As Integer = &H1081

    ''' <summary>
    ''' PR_LAST_VERB_EXECUTION_TIME, type PT_SYSTIME Verb associated with the last verb executed.
    ''' </summary>
    Public Const PR_LAST_VERB_EXECUTION_TIME As Integer = &H1082

    Public Const Verb_Replied As Integer = &H105
    Public Verb_Forwarded = &H106
    ''' <summary>
    ''' Request is filled by ParseRequest and read by Execute; Response is built by Execute and read
    ''' by WriteResult.
    ''' </summary>
    Public Request As UpdateItemType = Nothing
    Public Response As UpdateItemResponseType = Nothing
    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub
    Public Overrides Function ParseRequest() As Boolean
        ' The result is always True; unparseable attribute values fall back to defaults instead of
        ' failing the parse.
        ParseRequest = True
        Request = New CylaTia.Protocols.EWS.UpdateItemType
        ' attributes
        For Each oMethodXMLAttribute As XmlAttribute In oRequest.xMethodNode.Attributes
            ' Attributes are matched by lower-cased local name, so both case and namespace prefix
            ' are ignored.
            Select Case oMethodXMLAttribute.LocalName.ToLowerInvariant
                Case "messagedisposition"
                    Try
                        ' Enum.Parse is called without ignoreCase, so the value must match a
                        ' member name exactly; otherwise the Specified flag stays False and the
                        ' value counts as absent.
                        Request.MessageDisposition = [Enum].Parse(GetType(MessageDispositionType), oMethodXMLAttribute.InnerText)
                        Request.MessageDispositionSpecified = True
                    Catch ex As Exception
                        Request.MessageDispositionSpecified = False
                    End Try
                Case "conflictresolution"
                    Try
                        Request.ConflictResolution = [Enum].Parse(GetType(ConflictResolutionType), oMethodXMLAttribute.InnerText)
                    Catch ex As Exception
                        ' ConflictResolution has no Specified flag here, so an unparseable value
                        ' is replaced with AutoResolve.
                        Request.ConflictResolution = ConflictResolutionType.AutoResolve
                    End Try
                Case "sendmeetinginvitationsorcancellations"
                    Try
                        Request.SendMeetingInvitationsOrCancellations = [Enum].Parse(GetType(CalendarItemUpdateOperationType), oMethodXMLAttribute.InnerText)
                        Request.SendMeetingInvitationsOrCancellationsSpecified = True
                    Catch ex As Exception
                        Request.SendMeetingInvitationsOrCancellationsSpecified = False
                    End Try
            End Select
        Next

        ' Each child node is cast to XmlElement, so the method element is expected to hold only
        ' element children.
        For Each oMethodXMLNode As XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case oMethodXMLNode.LocalName.ToLower
                Case "saveditemfolderid"
                    TypeParser.Parse(oMethodXMLNode, Request.SavedItemFolderId, oRequest.nm)
                Case "itemchanges"
                    TypeParser.Parse(oMethodXMLNode, Request.ItemChanges, oRequest.nm)
            End Select
        Next

    End Function
    Public Overrides Function Execute() As Boolean
        Execute = True
        Response = New UpdateItemResponseType
        Response.ResponseMessages = New ArrayOfResponseMessagesType
        Dim oResponseMessages As New List(Of ResponseMessageType)
        Dim oItemsChoiceType As New List(Of CylaTia.Protocols.EWS.ItemsChoiceType4)


        Dim sMailPath = Common.GetMailRoot & "\" & GetPostoffice() & "\MAILROOT\" & GetMailbox()
        Dim oModifiedItems As New List(Of ItemType)
        ' With no ItemChanges, no response message is added and Response ends up with empty Items
        ' and ItemsElementName arrays.
        If Not Request.ItemChanges Is Nothing Then
            For Each oItemChangeType As ItemChangeType In Request.ItemChanges
                Dim sMessageId = ""
                Dim oPathDetails As New ItemPathDetailsType
                ' A plain item id is parsed as given and echoed back unchanged. An occurrence id
                ' is parsed from its master id and instance index, then re-encoded, so the reply
                ' names the occurrence itself. Any other id type leaves sMessageId empty and
                ' oPathDetails unparsed.
                If oItemChangeType.Item.GetType Is GetType(ItemIdType) Then
                    Dim oItemIdType As ItemIdType = oItemChangeType.Item
                    sMessageId = oItemIdType.Id
                    oPathDetails.Parse(sMessageId, ItemPathDetailsType.PathObjectType.Unspecified)
                ElseIf oItemChangeType.Item.GetType Is GetType(OccurrenceItemIdType) Then
                    Dim oItemIdType As OccurrenceItemIdType = oItemChangeType.Item
                    oPathDetails.Parse(oItemIdType.RecurringMasterId, oItemIdType.InstanceIndex)
                    sMessageId = oPathDetails.GetEncodedPath(True, "")
                End If

                Dim oResourceAccess As New CylaTiaUtility.ResourceUserAccess(oRequest.User)
                oResourceAccess.ValidateAccess(oPathDetails, True)
                ' Without "F" access the change is skipped with no error, so it is simply missing
                ' from the reply.
                If oResourceAccess.HasAccess("F") = False Then
                    Continue For
                End If

                ' The selected file name is kept here because the updaters receive oPathDetails
                ' and the change key below must be computed for this item.
                Dim sAttachment As String = oPathDetails.FileName
                Dim MessageCount As Long = 1
                Dim oStoreItem As New StoreItem
                ' MessageClass is set from the path before the store is opened; the Select below
                ' dispatches on it.
                oStoreItem.MessageClass = EWSUtility.GetStoreClassFromItemPath(oPathDetails, 0)
                If CylaTiaUtility.OpenStoreFromPathDetails(oStoreItem, oPathDetails, 0) Then
                    EWSSOAPRequest.LogRequest("Resource: " & oPathDetails.Mailbox, oRequest.User, oRequest.RequestId, Nothing)
                    Dim flags As String = String.Empty
                    Dim Notification As String = String.Empty
                    ' A result of zero or less means the item was not found; nothing is updated or
                    ' reported, but the folder is still closed below.
                    If oStoreItem.SelectItem(sAttachment) > 0 Then
                        Select Case oStoreItem.MessageClass
                            Case 1
                                EWSItemContact.UpdateCylaTiaItemProperties(oItemChangeType.Updates, oStoreItem, oPathDetails)
                            Case 2
                                EWSItemCalendar.UpdateCylaTiaItemProperties(oItemChangeType.Updates, oStoreItem, oPathDetails, Request.SendMeetingInvitationsOrCancellations, oRequest.User.GetDefaultEMailAddress, oRequest)
                            Case 3
                                EWSItemTask.UpdateCylaTiaItemProperties(oItemChangeType.Updates, oStoreItem, oPathDetails)
                            Case 54
                                EWSItemDistributionList.UpdateCylaTiaItemProperties(oItemChangeType.Updates, oStoreItem, oPathDetails)
                            Case 23
                                EWSItemNote.UpdateCylaTiaItemProperties(oItemChangeType.Updates, oStoreItem, oPathDetails)
                            ' Only message items collect flags and a notification string; for the
                            ' other classes both stay empty when the change key and notification
                            ' are built.
                            Case Else
                                Dim oFlags As New CylaTiaUtility.Flags
                                EWSItemMessage.UpdateCylaTiaItemProperties(oItemChangeType.Updates, oStoreItem, oPathDetails, oFlags)
                                Notification = oFlags.GetNotification
                                flags = StoreIndexUtility.GetStoreItemFlags(oStoreItem, sAttachment)
                        End Select

                        ' The class comes from the stored PR_ME_CLASS property after normalizing;
                        ' if that yields nothing, it is derived from the file name.
                        Dim sMessageClass As String = oStoreItem.GetProperty(oPathDetails.FileName, "PR_ME_CLASS")
                        sMessageClass = EWSItemBase.NormalizeMessageClass(sMessageClass, "")
                        If String.IsNullOrEmpty(sMessageClass) Then
                            sMessageClass = EWSUtility.GetMessageClassFromId(oPathDetails.FileName)
                        End If

                        Dim oItemTypes(0) As ItemType
                        ' These fresh path details carry only the relative path and a Normal
                        ' container, and are used just to create an item object of the right EWS
                        ' type.
                        Dim oUpdatedPathDetails = New ItemPathDetailsType With {.ContainerObjectType = EWSUtility.EWSFolderObjectType.Normal}
                        oUpdatedPathDetails.RelativePath = oPathDetails.RelativePath
                        Dim oItemType As ItemType = EWSItemBase.CreateFolderItemObject(oUpdatedPathDetails, sMessageClass, "")
                        oItemType.ItemId = New ItemIdType With {.Id = sMessageId}
                        ' oPathDetails.FileName is reset to the name captured before the updaters
                        ' ran.
                        oPathDetails.FileName = sAttachment
                        oItemType.ItemId.ChangeKey = EWSUtility.GetStoreItemChangeKey(oPathDetails, flags, Nothing, False)
                        oItemType.ItemClass = sMessageClass
                        oModifiedItems.Add(oItemType)

                        ' The item is already in the reply list, so it stays there even if Save
                        ' returns zero or less and the assert below fires.
                        MessageCount = oStoreItem.Save(1)

                        ' Send notifications
                        Dim Notify As New CylaTia.Connections.Notify
                        Dim Command As String = "MOD"

                        ' The "MOD" header lists the single changed file name as the
                        ' comma-delimited message list, with the message-updater notification if
                        ' any.
                        Dim Message As String = Notify.BuildGenericResponseHeader(Command, "MSG", oStoreItem.Postoffice, _
                             oStoreItem.Mailbox, oPathDetails.RelativePath, Notification, _
                             Notify.FormatDelimitedMessageList(oPathDetails.FileName, ","))
                        Dim Result As Integer
                        Result = Notify.SendToAllClients(oStoreItem.Postoffice, oStoreItem.Mailbox, oPathDetails.RelativePath, EWSConfig.ClientNotifyProtocol, Message, Message.Length)

                        If MessageCount <= 0 Then
                            DoAssert("Warning: AssertTriggered")
                        End If
                    End If
                End If
                ' CloseFolder runs for every change that passed the access check, including those
                ' whose store failed to open.
                oStoreItem.CloseFolder()
            Next
            ' A single success message covers the whole request, however many changes were
            ' skipped.
            Dim oResponseMessage As New UpdateItemResponseMessageType
            EWSUtility.SetSuccessResponseMessage(oResponseMessage, Nothing)
            oResponseMessage.Items = New ArrayOfRealItemsType With {.Items = oModifiedItems.ToArray}
            oResponseMessages.Add(oResponseMessage)
            ' ItemsElementName is a parallel array and must match Items index for index.
            oItemsChoiceType.Add(ItemsChoiceType4.UpdateItemResponseMessage)
        End If

        Response.ResponseMessages.Items = oResponseMessages.ToArray
        Response.ResponseMessages.ItemsElementName = oItemsChoiceType.ToArray
    End Function
    Public Sub WriteResult(ByVal xmlWriter As XmlWriter)
        xmlWriter.WriteStartElement("m", "UpdateItemResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")
        ' Each entry is cast to UpdateItemResponseMessageType, which holds because Execute only
        ' adds that type.
        For Each responseMessage As UpdateItemResponseMessageType In Response.ResponseMessages.Items
            EWSTypeWriter.WriteType(xmlWriter, responseMessage)
        Next
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()
    End Sub
    ''' <summary>
    ''' Envelope start, header, body start, result and body end are written in the order the SOAP
    ''' structure requires.
    ''' </summary>
    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        WriteResponse = True
        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)
        WriteResult(xmlWriter)
        WriteBodyEnd(xmlWriter)
    End Function
End Class
