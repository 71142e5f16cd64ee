' Serves two SOAP mailbox operations, each in its own processor class: one fetches stored items by
' id and one returns room lists. For fetching items, ParseRequest reads the item shape and item
' ids from the request. Execute then groups the ids by folder, checks read access and opens each
' folder through the global folder cache manager. It loads every found item into a typed item and
' records a response code per item, then builds one response message per id in request order.
' WriteResponse writes the SOAP envelope around WriteResult, which emits those messages and then
' clears Request and Response, so the calls must run as ParseRequest, Execute, WriteResponse, once
' each. The room-list processor follows the same call order but always answers with an empty list.
Imports PriraTo.CoreExtensions.SystemExtensions


#Region "GetItem"
' ***********************************************************************

Public Class GetItemRequestProcessor : Inherits SOAPRequestProcessor

    ''' <summary>
    ''' Request is filled by ParseRequest and Response by Execute; WriteResult reads both and then
    ''' sets them back to Nothing.
    ''' </summary>
    Public Request As EWS.GetItemType = Nothing
    Public Response As EWS.GetItemResponseType = Nothing

    ''' <summary>
    ''' Holds two parallel lists, so entry i of Choice names the XML element used for entry i of
    ''' ItemResponseList; Execute turns them into the Items and ItemsElementName arrays, which must
    ''' stay the same length.
    ''' </summary>
    Public Class GetItemResponse
        Public ItemResponseList As New List(Of EWS.ResponseMessageType)
        Public Choice As New List(Of EWS.ItemsChoiceType4)



        ''' <summary>
        ''' Appends to both lists together, which is the only way the pairing of message and element
        ''' name is kept.
        ''' </summary>
        Public Sub AddItem(ByVal responseType As EWS.ResponseMessageType, ByVal itemChoice As EWS.ItemsChoiceType4)
            ItemResponseList.Add(responseType)
            Choice.Add(itemChoice)
        End Sub
    End Class

    Public Sub New(oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    ''' <summary>
    ''' Returns True whenever it finishes; failures are reported per item through response codes,
    ''' and only an exception rethrown from the item loop ends it early.
    ''' </summary>
    Public Overrides Function Execute() As Boolean
        Dim bReturn As Boolean = True

        Dim getItemResponse As New GetItemResponse()


        ' ############################################################################################
        ' 1. Parse the response format
        ' We have 
        '  a) A folder list, broken into item id's
        '  b) An item list separated by folder class

        Dim oCollatedList As New CylaTiaUtility.FolderCollatedItemIdList()
        ' Parse fills ItemsFolders (items grouped by folder key) and SequentialList (request
        ' order); step 3 reads ResponseCode and item from SequentialList entries, so results
        ' written here through ItemsFolders reach the response only if both hold the same Item
        ' objects.
        oCollatedList.Parse(Request.ItemIds)

        ' ############################################################################################
        ' 2 Fetch each folder in the list and then fetch each item in that folder that matches the item list

        Dim bUseFolderCache As Boolean = False
        ' Stays empty unless folder cache mode is 1, and is passed to OpenFolder either way.
        Dim sSessionId As String = String.Empty

        ' In cache mode 1 folders are opened under the caller's session id and left open after
        ' use, because CloseFolder is skipped further down.
        If EWSConfig.FolderCacheMode.Value() = 1 Then
            bUseFolderCache = True
            sSessionId = Me.GetSessionId()
        End If

        ' Derived from the requested item shape, but used only for the plain-message fallback; the
        ' other property setters get a fixed load context.
        Dim oMsgLoadContext As EWSUtility.MessageLoadContext = EWSUtility.GetLoadContext(Request.ItemShape)
        ' Declared outside the folder loop and only ever set to True, when an item is not found;
        ' it is checked after each folder to mark the store as changed.
        Dim bHasFailedItems As Boolean = False
        For Each kFindFolder As KeyValuePair(Of String, CylaTiaUtility.FolderCollatedItemIdList.ItemList) In oCollatedList.ItemsFolders

            Dim sFolderId As String = kFindFolder.Key
            ' A folder whose path details carry an empty postoffice skips access checks and
            ' opening, and all its items get ErrorFolderNotFound.
            Dim oStoreFolder As StoreItem = New StoreItem() With {.Postoffice = kFindFolder.Value.PathDetails.Postoffice, .Mailbox = kFindFolder.Value.PathDetails.Mailbox}

            If String.IsNullOrEmpty(oStoreFolder.Postoffice) = False Then

                ' Possible attribute descends from parent
                oStoreFolder.Folder = kFindFolder.Value.PathDetails.GetStoreRelativeFolderPath()

                ' The raw class read from the folder path is normalized below once read access is
                ' confirmed.
                oStoreFolder.MessageClass = EWSUtility.GetStoreClassFromItemPath(kFindFolder.Value.PathDetails, 0)
                EWSSOAPRequest.LogRequest("Resource: " & kFindFolder.Value.PathDetails.Mailbox, oRequest.User, oRequest.RequestId, Nothing)

                ' Determine user access
                Dim oAccess As New CylaTiaUtility.ResourceUserAccess(oRequest.User)
                ' The read right ("R") decides whether the folder is opened at all; without it
                ' every item in the folder gets ErrorAccessDenied.
                oAccess.ValidateAccess(kFindFolder.Value.PathDetails, True)


                ' NOTE: We may need to optimize the fetching of data
                ' Conduct a seek

                If oAccess.HasAccess("R") Then

                    ' Normalization: class 1 becomes 54 when the folder key contains "$Groups" and
                    ' -1 otherwise; any class other than 2 or 5 with bit value 4 set becomes -1,
                    ' for example 6 (6 And 4 = 4) or 12 (12 And 4 = 4). A class of -1 means each
                    ' item's extension picks its type below.
                    If oStoreFolder.MessageClass = 1 Then
                        If kFindFolder.Key.Contains("$Groups") Then
                            oStoreFolder.MessageClass = 54
                        Else
                            oStoreFolder.MessageClass = -1
                        End If
                    ElseIf ((oStoreFolder.MessageClass <> 2) And (oStoreFolder.MessageClass <> 5)) Then
                        If ((oStoreFolder.MessageClass And 4) = 4) Then
                            oStoreFolder.MessageClass = -1
                        End If
                    End If

                    ' Check for the folder
                    Dim sFolderType As String = kFindFolder.Value.PathDetails.GetFolderClass()
                    ' When the cache manager cannot open the folder, no item is selected and every
                    ' item in it gets ErrorFolderNotFound.
                    If EWSConfig.GlobalStoreFolderCacheManager.OpenFolder(oStoreFolder, sSessionId) Then


                        ' Pre-open folder
                        ' ---------------------------------------------------------------------
                        ' Iterate each item, looking up in our list

                        For Each msgItem As CylaTiaUtility.FolderCollatedItemIdList.Item In kFindFolder.Value.Items
                            ' Rebuilt for every item from the folder's path, so the FileName and
                            ' Instance set for one item do not carry over to the next.
                            Dim oDetails As New ItemPathDetailsType() With {.Postoffice = kFindFolder.Value.PathDetails.Postoffice, .Mailbox = kFindFolder.Value.PathDetails.Mailbox, .RelativePath = kFindFolder.Value.PathDetails.RelativePath, .Instance = kFindFolder.Value.PathDetails.Instance}

                            If Not String.IsNullOrEmpty(oDetails.Instance) Then
                                EWSSOAPRequest.LogDebug("Instance: " & oDetails.Instance, oRequest.User, oRequest.RequestId, CType(Nothing, System.Net.IPAddress))
                            End If

                            ' Marked before the lookup so the item counts as processed whether it
                            ' is found, missing or throws.
                            msgItem.Processed = True

                            ' A result above zero means the item id was found in the open folder;
                            ' anything else takes the not-found branch.
                            If (oStoreFolder.SelectItem(msgItem.Id) > 0) Then

                                oDetails.FileName = msgItem.Id
                                oDetails.Instance = msgItem.IdInstance

                                ' Folder type will determine the object type
                                Dim iMessageType As Integer = 0
                                Dim sExt As String

                                Try

                                    ' Read after FileName is set to the item id, and lowercased so
                                    ' the extension tests below are case-insensitive.
                                    sExt = oDetails.GetExtension().ToLowerInvariant

                                    iMessageType = CInt(oStoreFolder.MessageClass)
                                    ' Only the -1 class falls back to the extension: for example
                                    ' "tsk" gives 3 and an unknown extension such as "eml" gives
                                    ' 0, which takes the Case Else path below.
                                    If iMessageType = -1 Then
                                        If (sExt = "cal") Then
                                            iMessageType = 2
                                        ElseIf (sExt = "grp") Then
                                            iMessageType = 54
                                        ElseIf (sExt = "vcf") Then
                                            iMessageType = 1
                                        ElseIf (sExt = "tsk") Then
                                            iMessageType = 3
                                        Else
                                            iMessageType = 0
                                        End If
                                    End If

                                    ' The branches below read msgItem.item after this call, using
                                    ' the same store folder, path details and item shape.
                                    EWSItemBase.CreateObjectFromStore(msgItem.item, oStoreFolder, oDetails, iMessageType, Request.ItemShape)

                                    ' For types 1, 2, 3, 54 and 55 a MessageType is always filled
                                    ' as a message whatever its extension; otherwise the extension
                                    ' picks the setter, and any unmatched extension is treated as
                                    ' a contact.
                                    Select Case iMessageType
                                        Case 2, 3, 54, 1, 55
                                            If msgItem.item.GetType Is GetType(EWS.MessageType) Then
                                                EWSItemMessage.SetMessageItemProperties(msgItem.item, oStoreFolder, oDetails, Request.ItemShape, EWSUtility.MessageLoadContext.Message)

                                            ElseIf sExt = "grp" Then
                                                EWSItemDistributionList.SetItemProperties(msgItem.item, oStoreFolder, oDetails, Request.ItemShape, True)

                                            ElseIf sExt = "tsk" Then
                                                EWSItemTask.SetTaskItemPropertiesFromStore(msgItem.item, oStoreFolder, oDetails, Request.ItemShape)


                                            ElseIf sExt = "cal" Then
                                                Dim oOccurrences As EWS.OccurrenceInfoType = Nothing
                                                EWSItemCalendar.SetCalendarItemPropertiesFromStore(msgItem.item, oOccurrences, oStoreFolder, oDetails, Request.ItemShape, False, Nothing)
                                            Else
                                                EWSItemContact.SetContactItemProperties(msgItem.item, oStoreFolder, oDetails, Request.ItemShape, True)


                                            End If

                                        Case Else
                                            ' Other types pick a setter by ItemClass prefix
                                            ' compared in lowercase: the exact meeting-request
                                            ' class, then any "ipm.schedule.meeting.resp" prefix,
                                            ' and any other meeting class (such as a cancellation)
                                            ' is filled as a plain message.
                                            If Not String.IsNullOrEmpty(msgItem.item.ItemClass) AndAlso msgItem.item.ItemClass.ToLower.StartsWith("ipm.schedule.meeting") Then
                                                If msgItem.item.ItemClass.ToLower = "ipm.schedule.meeting.request" Then
                                                    EWSItemCalendar.SetMeetingRequestPropertiesFromStore(msgItem.item, oStoreFolder, oDetails, Request.ItemShape, EWSUtility.MessageLoadContext.Message)
                                                ElseIf msgItem.item.ItemClass.ToLower.StartsWith("ipm.schedule.meeting.resp") Then
                                                    EWSItemCalendar.SetMeetingResponsePropertiesFromStore(msgItem.item, oStoreFolder, oDetails, Request.ItemShape, EWSUtility.MessageLoadContext.Message)
                                                Else
                                                    EWSItemMessage.SetMessageItemProperties(msgItem.item, oStoreFolder, oDetails, Request.ItemShape, EWSUtility.MessageLoadContext.Message)
                                                End If
                                            ElseIf msgItem.item.ItemClass.ToLower.StartsWith("ipm.appointment") Then
                                                Dim oOccurrences As EWS.OccurrenceInfoType = Nothing
                                                EWSItemCalendar.SetCalendarItemPropertiesFromStore(msgItem.item, oOccurrences, oStoreFolder, oDetails, Request.ItemShape, False, oRequest)
                                            ElseIf msgItem.item.ItemClass.ToLower.StartsWith("ipm.contact") Then
                                                EWSItemContact.SetContactItemProperties(msgItem.item, oStoreFolder, oDetails, Request.ItemShape, True)
                                            Else
                                                ' Only this fallback uses the load context derived
                                                ' from the requested item shape.
                                                EWSItemMessage.SetMessageItemProperties(msgItem.item, oStoreFolder, oDetails, Request.ItemShape, oMsgLoadContext)
                                            End If

                                    End Select

                                    ' Rights are filled from the folder access check only when the
                                    ' setter left them unset.
                                    If msgItem.item.EffectiveRights Is Nothing Then
                                        EWSUtility.GetEffectiveRights(oAccess, msgItem.item.EffectiveRights)
                                    End If

                                    EWSSOAPRequest.LogDebug("Fetch: " & oDetails.GetFullyQualifiedPath(True, Nothing) & " (" & msgItem.item.ItemId.ChangeKey & ")", oRequest.User, oRequest.RequestId, CType(Nothing, System.Net.IPAddress))
                                Catch ex As Exception

                                    ' On failure the error is logged, then a MessageType is filled
                                    ' again with the default load context, while any other item
                                    ' type rethrows, which ends Execute for the whole request.
                                    If (Not msgItem Is Nothing) AndAlso (String.IsNullOrEmpty(msgItem.Id) = False) Then
                                        EWSSOAPRequest.LogDebug("Exception: " & ex.ToString & ". Current Item: " & msgItem.Id, oRequest.User, oRequest.RequestId, CType(Nothing, System.Net.IPAddress))
                                    End If


                                    If msgItem.item.GetType Is GetType(EWS.MessageType) Then
                                        ' Revert to the default body type
                                        EWSItemMessage.SetMessageItemProperties(msgItem.item, oStoreFolder, oDetails, Request.ItemShape, EWSUtility.MessageLoadContext.Default)
                                    Else
                                        ' Some other type
                                        Throw ex

                                    End If
                                End Try
                            Else

                                ' Missing, nothing found
                                ' NOTE: Get the ItemId (apply any ChangeValue) back to the client in this fashion

                                msgItem.item = New EWS.MessageType()

                                ' The not-found branch builds a bare MessageType whose id is the
                                ' item's encoded path, so the placeholder carries the requested
                                ' id.
                                msgItem.item.ItemId = New EWS.ItemIdType()

                                oDetails.FileName = msgItem.Id
                                msgItem.item.ItemId.Id = oDetails.GetEncodedPath(True, "")


                                ' Logging is wrapped so a logging failure cannot stop the response
                                ' code below from being set; the same pattern guards each error
                                ' log in this method.
                                Try
                                    EWSSOAPRequest.LogDebug("ErrorItemNotFound: SelectItem (" & oDetails.RelativePath & ") failed for: " & oDetails.FileName & "-" & msgItem.item.ItemId.Id & " (" & msgItem.item.ItemId.ChangeKey & ")", oRequest.User, oRequest.RequestId, CType(Nothing, System.Net.IPAddress))

                                Catch ex As Exception
                                End Try

                                ' Set on the item only; step 3 turns any code other than NoError
                                ' into an error message.
                                msgItem.ResponseCode = EWS.ResponseCodeType.ErrorItemNotFound
                                bHasFailedItems = True

                            End If

                        Next

                    Else
                        ' ---------------------------------------------------------------------
                        ' Iterate each item, and set the failure to all items
                        Try
                            EWSSOAPRequest.LogDebug("ErrorFolderNotFound: Unable to open store folder. " & kFindFolder.Value.PathDetails.RelativePath, oRequest.User, oRequest.RequestId, CType(Nothing, System.Net.IPAddress))

                        Catch ex As Exception
                        End Try

                        ' The folder could not be opened, so every requested item in it is marked
                        ' processed and failed with the same code.
                        For Each msgItem As CylaTiaUtility.FolderCollatedItemIdList.Item In kFindFolder.Value.Items
                            msgItem.Processed = True
                            msgItem.ResponseCode = EWS.ResponseCodeType.ErrorFolderNotFound

                        Next


                    End If

                    ' Without the folder cache each folder is closed after its items are read;
                    ' with it the folder stays open for the cache manager to reuse.
                    If Not bUseFolderCache Then
                        oStoreFolder.CloseFolder()
                    End If
                Else
                    Try
                        EWSSOAPRequest.LogDebug("ErrorAccessDenied: No access to resource. " & kFindFolder.Value.PathDetails.RelativePath, oRequest.User, oRequest.RequestId, CType(Nothing, System.Net.IPAddress))
                    Catch ex As Exception
                    End Try

                    ' No read right: every item in this folder is failed with ErrorAccessDenied
                    ' without opening the folder.
                    For Each msgItem As CylaTiaUtility.FolderCollatedItemIdList.Item In kFindFolder.Value.Items
                        msgItem.Processed = True
                        msgItem.ResponseCode = EWS.ResponseCodeType.ErrorAccessDenied
                    Next
                End If

                If bHasFailedItems Then
                    EWSSOAPRequest.LogDebug("SyncStateOutOfDate: Marking store as changed. " & kFindFolder.Value.PathDetails.RelativePath, oRequest.User, oRequest.RequestId, CType(Nothing, System.Net.IPAddress))
                    ' Flags the store folder as changed so that later synchronization sees the
                    ' missing items.
                    oStoreFolder.MarkAsChanged()
                End If
            Else
                ' Folder failed - Append some error information here

                Try
                    EWSSOAPRequest.LogDebug("ErrorFolderNotFound: Folder not found. " & kFindFolder.Value.PathDetails.RelativePath, oRequest.User, oRequest.RequestId, CType(Nothing, System.Net.IPAddress))
                Catch ex As Exception
                End Try

                ' Folder path details had no postoffice, so every item in it is reported as
                ' ErrorFolderNotFound.
                For Each msgItem As CylaTiaUtility.FolderCollatedItemIdList.Item In kFindFolder.Value.Items
                    msgItem.Processed = True
                    msgItem.ResponseCode = EWS.ResponseCodeType.ErrorFolderNotFound

                Next

            End If

        Next


        ' ############################################################################################
        ' 3 Compile results in the original sequence (as much as we can do it)
        For Each oItem As CylaTiaUtility.FolderCollatedItemIdList.Item In oCollatedList.SequentialList
            Dim bItem As Boolean = False

            ' Nothing entries are skipped, so the response can hold fewer messages than the
            ' request had ids.
            If oItem IsNot Nothing Then
                ' A successful item produces one response message wrapping exactly one item.
                If (oItem.ResponseCode = EWS.ResponseCodeType.NoError) Then
                    Dim oResult As New EWS.ItemInfoResponseMessageType()
                    Dim oRealItems As New EWS.ArrayOfRealItemsType()

                    Dim oItemsList As New List(Of EWS.ItemType)
                    oItemsList.Add(oItem.item)

                    oRealItems.Items = oItemsList.ToArray()

                    EWSUtility.SetSuccessResponseMessage(oResult, Nothing)
                    oResult.Items = oRealItems

                    getItemResponse.AddItem(oResult, EWS.ItemsChoiceType4.GetItemResponseMessage)
                Else
                    Dim oResult As New EWS.ItemInfoResponseMessageType()
                    ' Every failure code, whether ErrorFolderNotFound, ErrorAccessDenied or
                    ' ErrorItemNotFound, is written to the client as ErrorItemNotFound; the
                    ' specific code appears only in the debug log.
                    EWSUtility.SetErrorResponseMessage(oResult, EWS.ResponseCodeType.ErrorItemNotFound, Nothing)
                    Dim oRealItems As New EWS.ArrayOfRealItemsType()

                    oRealItems.Items = Nothing

                    oResult.Items = oRealItems

                    ' The error message carries an empty MessageXml element list rather than none.
                    oResult.MessageXml = New EWS.ResponseMessageTypeMessageXml
                    Dim xItemList As New List(Of Xml.XmlElement)
                    oResult.MessageXml.Any = xItemList.ToArray

                    getItemResponse.AddItem(oResult, EWS.ItemsChoiceType4.GetItemResponseMessage)

                End If

            End If
        Next

        ' Both arrays come from the same AddItem calls, so they have equal length and matching
        ' order.
        Me.Response = New EWS.GetItemResponseType()
        Me.Response.ResponseMessages = New EWS.ArrayOfResponseMessagesType()
        Me.Response.ResponseMessages.Items = getItemResponse.ItemResponseList.ToArray()
        Me.Response.ResponseMessages.ItemsElementName = getItemResponse.Choice.ToArray()

        Return bReturn
    End Function

    ''' <summary>
    ''' Writes envelope, header and body start, then the result, then the body end; Execute must
    ''' have run first because WriteResult reads Response.
    ''' </summary>
    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        Dim bReturn As Boolean = True

        SOAPRequestProcessor.WriteEnvelopeStart(xmlWriter)
        SOAPRequestProcessor.WriteHeader(xmlWriter)
        SOAPRequestProcessor.WriteBodyStart(xmlWriter, True, True)

        WriteResult(xmlWriter)

        SOAPRequestProcessor.WriteBodyEnd(xmlWriter)
        Return bReturn
    End Function


    ''' <summary>
    ''' Matches child elements of the method node by lowercased local name, ignoring namespace; any
    ''' other element triggers a warning assertion but parsing continues and the method still
    ''' returns True.
    ''' </summary>
    Public Overrides Function ParseRequest() As Boolean
        Dim bResult As Boolean = True

        Request = New EWS.GetItemType()

        For Each xElem As Xml.XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case xElem.LocalName.ToLower

                Case "itemshape"
                    ' If the request has no item shape element, Request.ItemShape keeps whatever a
                    ' new GetItemType holds, and Execute reads it unchanged.
                    TypeParser.Parse(xElem, Request.ItemShape, oRequest.nm)

                Case "itemids"
                    TypeParser.Parse(xElem, Request.ItemIds, oRequest.nm)

                Case Else
                    SOAPRequestProcessor.DoAssert("warning")

            End Select
        Next

        Return bResult
    End Function

    ''' <summary>
    ''' Each response message is cast to ItemInfoResponseMessageType, which holds because Execute
    ''' adds only that type; once written, Request and Response are cleared so the result cannot be
    ''' written twice without rerunning ParseRequest and Execute.
    ''' </summary>
    Public Sub WriteResult(ByVal xmlWriter As Xml.XmlWriter)
        xmlWriter.WriteStartElement("m", "GetItemResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")

        For Each oType As EWS.ItemInfoResponseMessageType In Response.ResponseMessages.Items
            EWSTypeWriter.WriteType(xmlWriter, oType, Request.ItemShape, "GetItemResponseMessage")
        Next
        ' Closes ResponseMessages; the next call closes GetItemResponse, matching the two start
        ' elements.
        xmlWriter.WriteEndElement()

        xmlWriter.WriteEndElement()

        Request = Nothing
        Response = Nothing
    End Sub
End Class

#End Region
' ***********************************************************************

#Region "GetRoomLists"
' ***********************************************************************

Public Class GetRoomListsRequestProcessor : Inherits SOAPRequestProcessor

    ''' <summary>
    ''' Request is created empty by ParseRequest and Response by Execute; WriteResult reads only
    ''' Response.
    ''' </summary>
    Public Request As EWS.GetRoomListsType = Nothing
    Public Response As EWS.GetRoomListsResponseMessageType = Nothing

    Public Sub New(oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    ''' <summary>
    ''' Reads nothing from the request body; it only creates an empty request object and always
    ''' succeeds.
    ''' </summary>
    Public Overrides Function ParseRequest() As Boolean
        Dim bResult As Boolean = True

        Request = New EWS.GetRoomListsType()


        Return bResult
    End Function

    ''' <summary>
    ''' Always builds a response with an empty but non-null room list array.
    ''' </summary>
    Public Overrides Function Execute() As Boolean
        Dim bReturn As Boolean = True

        Response = New EWS.GetRoomListsResponseMessageType()

        Dim arrResultRoomLists As New List(Of EWS.EmailAddressType)

        ' Because the array is never Nothing, WriteType always writes a RoomLists element, which
        ' has no entries.
        Response.RoomLists = arrResultRoomLists.ToArray()

        Return bReturn
    End Function

    ''' <summary>
    ''' Writes the GetRoomListsResponse element in the messages namespace: the shared response
    ''' content first, then the RoomLists element if it is set.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal oType As EWS.GetRoomListsResponseMessageType)
        xmlWriter.WriteStartElement("GetRoomListsResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        EWSTypeWriter.WriteResponseMessageContent(xmlWriter, oType)

        If (oType.RoomLists IsNot Nothing) Then
            EWSTypeWriter.WriteType(xmlWriter, oType.RoomLists, "RoomLists")
        End If

        xmlWriter.WriteEndElement()
    End Sub

    Public Sub WriteResult(ByVal xmlWriter As Xml.XmlWriter)
        WriteType(xmlWriter, Response)
    End Sub

    ''' <summary>
    ''' Same envelope order as the item fetch processor; Execute must run first because WriteResult
    ''' passes Response to WriteType.
    ''' </summary>
    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        Dim bReturn As Boolean = True

        SOAPRequestProcessor.WriteEnvelopeStart(xmlWriter)
        SOAPRequestProcessor.WriteHeader(xmlWriter)
        SOAPRequestProcessor.WriteBodyStart(xmlWriter, True, True)

        WriteResult(xmlWriter)

        SOAPRequestProcessor.WriteBodyEnd(xmlWriter)
        Return bReturn
    End Function
End Class


' ***********************************************************************
#End Region
