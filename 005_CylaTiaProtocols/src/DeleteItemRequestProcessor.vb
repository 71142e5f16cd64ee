' Carries out an EWS DeleteItem SOAP request. ParseRequest fills the Request field from the method
' node, Execute builds the Response field, and WriteResponse serialises it, so the three must be
' called in that order. Execute groups the requested ids by folder and handles one folder at a
' time: it checks access, opens the folder, and either deletes each whole item or removes one
' instance of a recurring item. It then saves and closes the folder and notifies connected
' clients. Response messages are added in folder order, with a parallel list of element names.
Imports CylaTia.Protocols.EWSUtility
Imports System.Xml
Imports System.IO
Imports System.Web
Imports CylaTia.Protocols.EWS

''' <summary>
''' Runs a DeleteItem request against the mail store, using the SOAP plumbing inherited from
''' SOAPRequestProcessor.
''' </summary>
Public Class DeleteItemRequestProcessor
    Inherits SOAPRequestProcessor

    ''' <summary>
    ''' Stays Nothing until ParseRequest runs; Execute reads its ItemIds and its cancellation
    ''' settings.
    ''' </summary>
    Public Request As DeleteItemType = Nothing
    ''' <summary>
    ''' Built by Execute and read by WriteResult, so WriteResponse must not run before Execute.
    ''' </summary>
    Public Response As DeleteItemResponseType = Nothing

    Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    Public Overrides Function ParseRequest() As Boolean
        ' The result is True in every case; an unexpected child element only raises a warning
        ' through DoAssert.
        ParseRequest = True

        Request = New DeleteItemType
        ' The delete type is set here and is not changed by either loop below.
        Request.DeleteType = DisposalType.HardDelete

        ' Names are lowercased local names, so the match ignores case and namespace prefix.
        For Each oXmlElement As XmlElement In Me.oRequest.xMethodNode.ChildNodes
            Select Case oXmlElement.LocalName.ToLower
                Case "itemids"
                    TypeParser.Parse(oXmlElement, Request.ItemIds, Me.oRequest.nm)
                Case Else
                    DoAssert("Warning: DeleteItem Parse Error")
            End Select
        Next

        ' Reads attributes on the method element itself; any attribute other than
        ' SendMeetingCancellations is ignored.
        For Each oXmlAttribute As XmlAttribute In Me.oRequest.xMethodNode.Attributes
            Select Case oXmlAttribute.LocalName.ToLower
                Case "sendmeetingcancellations"
                    Request.SendMeetingCancellationsSpecified = True
                    ' Enum.Parse throws if the value is not a member name of
                    ' CalendarItemCreateOrDeleteOperationType, so a bad attribute ends parsing
                    ' with an exception.
                    Request.SendMeetingCancellations = CInt(System.Enum.Parse(GetType(CalendarItemCreateOrDeleteOperationType), oXmlAttribute.Value))
            End Select
        Next

    End Function

    Public Overrides Function Execute() As Boolean
        Execute = True

        Response = New DeleteItemResponseType

        Dim listResponseMessages As New List(Of ResponseMessageType)
        Dim listResponseElementName As New List(Of ItemsChoiceType4)

        Dim collatedItemIds As New CylaTiaUtility.FolderCollatedItemIdList

        ' Sorts the flat id list into one entry per folder key, so each folder is opened and saved
        ' once whatever the number of its items.
        collatedItemIds.Parse(Request.ItemIds)

        ' Now loop through the folders
        For Each oFolder As KeyValuePair(Of String, CylaTiaUtility.FolderCollatedItemIdList.ItemList) In collatedItemIds.ItemsFolders

            ' A new access object is made for each folder because access is checked against that
            ' folder's own path details.
            Dim access As New CylaTiaUtility.ResourceUserAccess(Me.oRequest.User)

            access.ValidateAccess(oFolder.Value.PathDetails, True)

            If access.HasAccess("F") Then
                Dim folderKey As String = oFolder.Key

                Dim oStoreItemFolder As New StoreItem
                oStoreItemFolder.Postoffice = oFolder.Value.PathDetails.Postoffice
                oStoreItemFolder.Mailbox = oFolder.Value.PathDetails.Mailbox
                ' The store folder path is taken from the path details relative to the store, then
                ' normalised.
                oStoreItemFolder.Folder = CylaTia.Folders.MailFolder.NormaliseSpecialPath(oFolder.Value.PathDetails.GetStoreRelativeFolderPath, False)

                With oStoreItemFolder
                    ' The message class comes from the folder's path details; the checks below
                    ' compare it against fixed class values.
                    .MessageClass = GetStoreClassFromItemPath(oFolder.Value.PathDetails, 0)

                    ' Correct $Groups message class, so it gets handled in the correct place
                    If .MessageClass = 1 AndAlso oFolder.Key.Contains(EWSConfig.SpecialType_Groups) = True Then
                        .MessageClass = 54
                    End If


                    ' Comma-joined ids of whole items deleted in this folder, later sent as one
                    ' DEL notification; ids A then B give "A,B".
                    Dim deletedItemList As String = ""
                    ' Comma-joined ids whose recurring instance was removed; the parent item
                    ' remains, so these are later sent as MOD.
                    Dim modifiedInstanceList As String = ""

                    ' The items are processed only when OpenFolder returns a positive value.
                    If .OpenFolder(1) > 0 Then

                        For Each oItem As CylaTiaUtility.FolderCollatedItemIdList.Item In oFolder.Value.Items
                            Dim oResponse As New ItemInfoResponseMessageType
                            Dim result As Integer = 0

                            '  Look for an instance id
                            If String.IsNullOrEmpty(oItem.IdInstance) Then
                                ' No instance ID, delete the message

                                ' Determine if we need to send a meeting cancellation
                                If .MessageClass = 2 Then
                                    ' Cancellations are sent only when the attribute was given and
                                    ' is not SendToNone. SelectItem has to find the item first,
                                    ' and this happens before DeleteItem, while the item still
                                    ' exists.
                                    If Request.SendMeetingCancellationsSpecified AndAlso Request.SendMeetingCancellations <> CalendarItemCreateOrDeleteOperationType.SendToNone Then
                                        If .SelectItem(oItem.Id) Then
                                            EWSItemCalendar.SendCancellationNotification(oStoreItemFolder, oItem.Id, Me.oRequest.User.GetDefaultEMailAddress)
                                        End If

                                    End If
                                End If
                                ' Okay, just delete the item
                                result = .DeleteItem(oItem.Id)

                                ' Accumulate delete list
                                If Not String.IsNullOrEmpty(deletedItemList) Then deletedItemList &= ","
                                deletedItemList &= oItem.Id

                            Else
                                ' The user may want us to delete an instance from a recurring item
                                ' Lets build the item path
                                Dim pathDetails As ItemPathDetailsType = oFolder.Value.PathDetails.GetClone
                                pathDetails.Instance = oItem.IdInstance
                                pathDetails.FileName = oItem.Id

                                EWSItemCalendar.DeleteCylaTiaItemInstance(oStoreItemFolder, pathDetails)

                                ' Accumulate exclude list
                                If Not String.IsNullOrEmpty(modifiedInstanceList) Then modifiedInstanceList &= ","
                                modifiedInstanceList &= oItem.Id
                            End If

                            result = 1


                            ' Case 1 gives a success message with no item properties; any other
                            ' value gives ErrorCannotDeleteObject.
                            Select Case result
                                Case 1

                                    ' We've succeeded, there are no properties to return
                                    oResponse.Items = Nothing

                                    ' Set any error states that may have occured
                                    SetSuccessResponseMessage(oResponse, Nothing)

                                Case Else

                                    SetErrorResponseMessage(oResponse, ResponseCodeType.ErrorCannotDeleteObject, "Cannot Delete Object.")

                            End Select

                            ' Add the response
                            listResponseMessages.Add(oResponse)
                            ' This list is filled alongside the message list, so entry n names
                            ' message n.
                            listResponseElementName.Add(ItemsChoiceType4.DeleteItemResponseMessage)

                        Next
                        ' Save the folder
                        .Save(1)

                        ' Notifications are sent after Save, so clients that reread the folder see
                        ' the stored state.
                        Dim notify As New CylaTia.Connections.Notify

                        ' The DEL notification is sent only if at least one whole item was
                        ' deleted, and it carries every such id for this folder in one message.
                        If Not String.IsNullOrEmpty(deletedItemList) Then

                            Dim method As String = "DEL"
                            Dim data As String = notify.BuildGenericResponseHeader( _
                                                    method, "MSG", _
                                                    oStoreItemFolder.Postoffice, oStoreItemFolder.Mailbox, oStoreItemFolder.Folder, _
                                                    "", _
                                                    notify.FormatDelimitedMessageList(deletedItemList, ",") _
                                                )
                            Dim notifyResult As Integer = notify.SendToAllClients(oStoreItemFolder.Postoffice, oStoreItemFolder.Mailbox, oStoreItemFolder.Folder, EWSConfig.ClientNotifyProtocol, data, data.Length)
                        End If

                        ' The MOD notification covers items that lost an instance, in the same
                        ' header format as DEL.
                        If Not String.IsNullOrEmpty(modifiedInstanceList) Then
                            Dim method As String = "MOD"
                            Dim data As String = notify.BuildGenericResponseHeader( _
                                                    method, "MSG", _
                                                    oStoreItemFolder.Postoffice, oStoreItemFolder.Mailbox, oStoreItemFolder.Folder, _
                                                    "", _
                                                    notify.FormatDelimitedMessageList(modifiedInstanceList, ",") _
                                                )
                            Dim notifyResult As Integer = notify.SendToAllClients(oStoreItemFolder.Postoffice, oStoreItemFolder.Mailbox, oStoreItemFolder.Folder, EWSConfig.ClientNotifyProtocol, data, data.Length)

                        End If

                    Else
                        ' Maybe the folder only had virtual entries?
                        For Each oItem As CylaTiaUtility.FolderCollatedItemIdList.Item In oFolder.Value.Items
                            ' Validate that this was a virtual entry, otherwise we have an assert
                            DoAssert("Warning: AssertTriggered")
                        Next
                    End If
                    ' CloseFolder runs whether or not OpenFolder succeeded.
                    .CloseFolder()
                End With
            Else
                ' When access is denied, every item in the folder gets ErrorCannotDeleteObject,
                ' one message each, so the count still matches that folder's ids.
                For Each oItem As CylaTiaUtility.FolderCollatedItemIdList.Item In oFolder.Value.Items
                    Dim oResponse As New ItemInfoResponseMessageType

                    SetErrorResponseMessage(oResponse, ResponseCodeType.ErrorCannotDeleteObject, "Cannot Delete Object.")

                    ' Add the response
                    listResponseMessages.Add(oResponse)
                    listResponseElementName.Add(ItemsChoiceType4.DeleteItemResponseMessage)

                Next
            End If

        Next

        ' The arrays are built once, after all folders, from the two parallel lists.
        Response.ResponseMessages = New ArrayOfResponseMessagesType
        Response.ResponseMessages.Items = listResponseMessages.ToArray
        Response.ResponseMessages.ItemsElementName = listResponseElementName.ToArray

    End Function

    Public Sub WriteResult(ByVal xmlWriter As XmlWriter)


        xmlWriter.WriteStartElement("m", "DeleteItemResponse", EWS_MSG_NAMESPACE)
        xmlWriter.WriteStartElement("ResponseMessages", EWS_MSG_NAMESPACE)

        ' Each message is cast to ItemInfoResponseMessageType, the type Execute adds, and written
        ' as a DeleteItemResponseMessage element.
        For Each oResponseMessage As ItemInfoResponseMessageType In Response.ResponseMessages.Items
            EWSTypeWriter.WriteType(xmlWriter, oResponseMessage, Nothing, "DeleteItemResponseMessage")
        Next

        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()

    End Sub

    ' Given the Soap Message Request, build the response Soap Message
    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        ' Writes the envelope start, header and body start, then the DeleteItemResponse element,
        ' then the body end; it needs the Response field that Execute fills.
        WriteResponse = True

        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)

        WriteResult(xmlWriter)

        WriteBodyEnd(xmlWriter)
    End Function

End Class
