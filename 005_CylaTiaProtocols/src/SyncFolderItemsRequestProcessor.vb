' Handles an EWS SyncFolderItems SOAP request: it parses the request XML, checks read access,
' loads or creates a folder sync state, compares the folder's current store rows with the items
' the client already holds, and writes Create, Update and Delete changes into a SOAP response.
' ParseRequest fills Request first, then Execute resolves the sync state and calls
' ProcessSyncRequest, and finally WriteResponse serialises Response. Execute and
' ProcessSyncRequest share the responseMessageType and itemsChoiceType4List fields, and Execute
' decides from that message's ResponseCode whether to run the sync at all. The sync state is
' updated, marked Partial or complete, and saved within ProcessSyncRequest.
Imports CylaTia.Protocols.EWS
Imports CylaTia.Protocols.StoreFolderAdapter
Imports CylaTia.Protocols.EWSUtility
Imports System.Collections.Generic

''' <summary>
''' Request processor for one SyncFolderItems call; an instance holds the parsed request, the
''' response being built and the single response message they share.
''' </summary>
Public Class SyncFolderItemsRequestProcessor
    Inherits SOAPRequestProcessor

    ''' <summary>
    ''' Parsed request, created by ParseRequest; every later step reads the folder id, item shape,
    ''' change limit, ignore list and client sync state from it.
    ''' </summary>
    Public Request As CylaTia.Protocols.EWS.SyncFolderItemsType = Nothing
    ''' <summary>
    ''' Response built by Execute and ProcessSyncRequest, read by WriteResult, and cleared at the
    ''' end of WriteResponse.
    ''' </summary>
    Public Response As CylaTia.Protocols.EWS.SyncFolderItemsResponseType = Nothing

    ''' <summary>
    ''' Element-name list kept parallel to Response.ResponseMessages.Items; one
    ''' SyncFolderItemsResponseMessage entry is appended for each message added.
    ''' </summary>
    Dim itemsChoiceType4List As New List(Of CylaTia.Protocols.EWS.ItemsChoiceType4)
    ''' <summary>
    ''' The one response message for this request; error helpers set its ResponseCode, and Execute
    ''' checks that code before deciding whether to synchronise.
    ''' </summary>
    Dim responseMessageType As New SyncFolderItemsResponseMessageType

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    ''' <summary>
    ''' Returns True when the item's Id equals the Id of any entry in the request's Ignore list; a
    ''' missing list gives False, the scan continues past a match, and any exception also yields
    ''' False.
    ''' </summary>
    Public Function IgnoreItem(ItemId As ItemIdType) As Boolean
        IgnoreItem = False
        Try
            If Not Request.Ignore Is Nothing Then
                For Each item As ItemIdType In Request.Ignore
                    If item.Id = ItemId.Id Then IgnoreItem = True
                Next
            End If

        Catch ex As Exception
            IgnoreItem = False
        End Try
    End Function

    ''' <summary>
    ''' Maps an item message class prefix to a folder container class, for example
    ''' "IPM.Appointment.Occurrence" gives "IPF.Appointment"; any class not starting with IPM.Task,
    ''' IPM.Appointment or IPM.Contact gives an empty string.
    ''' </summary>
    Function GetContainerClass(ByVal sItemClass As String) As String
        GetContainerClass = String.Empty

        If sItemClass.StartsWith("IPM.Task") Then Return "IPF.Task"
        If sItemClass.StartsWith("IPM.Appointment") Then Return "IPF.Appointment"
        If sItemClass.StartsWith("IPM.Contact") Then Return "IPF.Contact"

        GetContainerClass = String.Empty
    End Function

    ''' <summary>
    ''' Runs the actual synchronisation for one folder and always returns True; oSyncState is read,
    ''' changed and saved here, and the response message is always attached to Response at the end,
    ''' whether the sync succeeded, failed or was skipped. Every change sent (create, update or
    ''' delete) counts toward MaxChangesReturned through iItemsAdded.
    ''' </summary>
    Function ProcessSyncRequest(ByRef oSyncState As EWSSyncState.FolderSyncState) As Boolean
        ProcessSyncRequest = True
        Dim oResponses As New List(Of ResponseMessageType)
        Dim oItemTransactions As New FolderItemTransactions
        Dim IsInterimSyncState As Boolean = False

        ' Without a SyncFolderId nothing is synchronised, but the response is still assembled
        ' below from the current sync state.
        If Not Request.SyncFolderId Is Nothing Then

            Dim oPathDetails As ItemPathDetailsType = GetItemPathDetailsFromFolderId(Request.SyncFolderId, oRequest.User)
            ' A folder id that resolves to an orphaned path is recorded as an orphaned collection
            ' and reported as ErrorFolderNotFound.
            If oPathDetails.Context = ItemPathDetailsType.RelativePathContext.Orphaned Then
                SyncFolderHierarchyRequestProcessor.RecordOrphanedCollection(oPathDetails, Request.SyncFolderId.Item)
                SetErrorResponseMessage(responseMessageType, ResponseCodeType.ErrorFolderNotFound)
            Else

                Dim oAccessUser As New CylaTiaUtility.ResourceUserAccess(oRequest.User)
                oAccessUser.ValidateAccess(oPathDetails, False)

                ' Read access ("R") is required; a denied folder is reported as
                ' ErrorSyncFolderNotFound, so the client cannot tell a missing folder from a
                ' forbidden one.
                If Not oAccessUser.HasAccess("R") Then
                    EWSSOAPRequest.LogDebug("Error: ErrorAccessDenied (ErrorSyncFolderNotFound). RelativePath=" + oPathDetails.RelativePath, oRequest.User, oRequest.RequestId)
                    SetErrorResponseMessage(responseMessageType, ResponseCodeType.ErrorSyncFolderNotFound, "The folder to be synchronized could not be found.")
                Else

                    SetSuccessResponseMessage(responseMessageType)

                    Dim iItemsAdded As Integer = 0
                    Dim iItemsDeleted As Integer = 0
                    Dim iItemsUpdated As Integer = 0
                    Dim LoadContent As MessageLoadContext = MessageLoadContext.Default

                    ' Full message content is loaded only when the shape asks for a preview or
                    ' MIME content; otherwise rows are read with the default, lighter context.
                    If UnindexedPropertyExists(Request.ItemShape.AdditionalProperties, UnindexedFieldURIType.itemPreview) OrElse Request.ItemShape.IncludeMimeContent Or
                       UnindexedPropertyExists(Request.ItemShape.AdditionalProperties, UnindexedFieldURIType.itemMimeContent) OrElse
                       UnindexedPropertyExists(Request.ItemShape.AdditionalProperties, UnindexedFieldURIType.itemMimeContent) Then
                        LoadContent = MessageLoadContext.Message
                    Else
                        LoadContent = MessageLoadContext.Default
                    End If

                    ' Set once the folder is actually enumerated; it later forces the sync state
                    ' to be saved even when no changes are sent.
                    Dim IsUpdatedFolderSyncState As Boolean = False

                    ' Cleared only when the client disconnects mid-loop, which turns the result
                    ' into ErrorClientDisconnected and skips deletions.
                    Dim SyncStateIsCurrent As Boolean = True

                    EWSSOAPRequest.LogRequest("Resource: " + oPathDetails.Mailbox, oRequest.User, oRequest.RequestId)
                    EWSSOAPRequest.LogDebug("Resource: " + oPathDetails.Mailbox, oRequest.User, oRequest.RequestId)
                    EWSSOAPRequest.LogDebug("Postoffice: " + oPathDetails.Postoffice, oRequest.User, oRequest.RequestId)
                    EWSSOAPRequest.LogDebug("RelativePath: " + oPathDetails.RelativePath, oRequest.User, oRequest.RequestId)

                    Dim oStoreFolderDatabase As StoreFolderDataBase = Nothing

                    Try
                        ' The root path does no store work at all; Exit Try jumps straight to the
                        ' Finally block, so StoreSyncKey is left as it was.
                        If oPathDetails.RelativePath = "/" Then Exit Try
                        oPathDetails.EnsureCriticalFoldersExists()
                        ' The folder's current change key is captured before the comparison so
                        ' that it can become the new StoreSyncKey after this run.
                        oSyncState.CurrentStoreChangeKey = GetStoreFolderChangeKey(oPathDetails)

                        ' A Partial status (set on first sync and after a capped run) or
                        ' server-side changes lead to a full enumeration; otherwise only a "No
                        ' Changes" line is logged.
                        If oSyncState.Status = "Partial" Or oSyncState.ServerHasChanges Then
                            EWSSOAPRequest.LogDebug("SyncFolderItems (Server Folder has Changes): " + oPathDetails.RelativePath +
                                                    ", Current Store Change Key: " + oSyncState.CurrentStoreChangeKey + ", Previous Store Change Key: " + oSyncState.StoreSyncKey, oRequest.User, oRequest.RequestId)
                            IsUpdatedFolderSyncState = True

                            Dim sFolderClass As String = oPathDetails.GetFolderClass()
                            oPathDetails.ContainerObjectType = GetEWSFolderObjectTypeByClass(sFolderClass)

                            ' Normal folders are read through the StoreFolderDataBaseXML
                            ' implementation and every other container type through
                            ' StoreFolderDataBaseDataView; the chosen instance is disposed in the
                            ' Finally block.
                            If oPathDetails.ContainerObjectType = EWSFolderObjectType.Normal Then
                                oStoreFolderDatabase = New StoreFolderDataBaseXML
                            Else
                                oStoreFolderDatabase = New StoreFolderDataBaseDataView
                            End If

                            oStoreFolderDatabase.GetFolderItems(oPathDetails)

                            EWSSOAPRequest.LogDebug("SyncFolderItems: " + oPathDetails.RelativePath +
                                     ", State: " + oSyncState.ClientSyncState + ", PreviousClientSyncState: " + oSyncState.PreviousClientSyncState, oRequest.User, oRequest.RequestId)

                            ' If the store could not be populated the folder is treated as
                            ' missing: it is recorded as orphaned and ErrorFolderNotFound is
                            ' returned.
                            If oStoreFolderDatabase.IsPopulated Then
                                Try
                                    ' Nonzero store classes also enable the meeting-response
                                    ' redirect further down.
                                    Dim storeClass As Integer = GetStoreClassFromItemPath(oPathDetails)

                                    EWSSOAPRequest.LogDebug("Store Count: " + CStr(oStoreFolderDatabase.Count), oRequest.User, oRequest.RequestId)
                                    EWSSOAPRequest.LogDebug("Existing Synced Items: " + CStr(oSyncState.SyncedItems.Count), oRequest.User, oRequest.RequestId)

                                    ' The Id lookup index is rebuilt from SyncedItems whenever it
                                    ' holds fewer entries than the list, so GetSyncedItem can rely
                                    ' on it; duplicate Ids in SyncedItems would make Add throw
                                    ' here.
                                    If oSyncState.SyncedItemsIndex.Count < oSyncState.SyncedItems.Count Then
                                        oSyncState.SyncedItemsIndex.Clear()

                                        For Each oItem As ItemIdType In oSyncState.SyncedItems
                                            oSyncState.SyncedItemsIndex.Add(oItem.Id, oItem)
                                        Next
                                    End If

                                    ' When the store has no Class column, each row's message class
                                    ' is derived from the folder's store class instead.
                                    Dim hasClassProperty As Boolean = oStoreFolderDatabase.HasProperty("Class")
                                    Dim fsiHelper As FileSystemHelper = Nothing

                                    ' A file-system map is used only for large folders when the
                                    ' feature is enabled: a saved map is loaded if possible,
                                    ' otherwise one is built within the configured timeout and
                                    ' saved. If both fail fsiHelper stays Nothing and is passed on
                                    ' as is.
                                    If EWSConfig.FolderHelper.Value AndAlso oStoreFolderDatabase.Count > EWSConfig.FolderHelperThreshold.Value Then
                                        Dim sMapPath = oPathDetails.GetStoreFolderPath
                                        EWSSOAPRequest.LogDebug("Loading Folder Map: " + sMapPath, oRequest.User, oRequest.RequestId)
                                        If Not FileSystemHelper.Load(sMapPath, fsiHelper) Then
                                            If FileSystemHelper.GetFileMap(oPathDetails.GetStoreFolderPath, fsiHelper, EWSConfig.FolderHelperTimeout.Value) Then
                                                fsiHelper.Save()
                                                EWSSOAPRequest.LogDebug("Updated Folder Map [fsiHelper loaded " + CStr(fsiHelper.Count) + "]", oRequest.User, oRequest.RequestId)
                                            Else
                                                EWSSOAPRequest.LogDebug("Could not load Folder Map (timeout)", oRequest.User, oRequest.RequestId)
                                            End If
                                        End If
                                        If Not fsiHelper Is Nothing Then
                                            EWSSOAPRequest.LogDebug("Completed Folder Map [fsiHelper loaded " + CStr(fsiHelper.Count) + "]", oRequest.User, oRequest.RequestId)
                                        Else
                                            EWSSOAPRequest.LogDebug("Completed Folder Map [empty set]", oRequest.User, oRequest.RequestId)
                                        End If
                                    End If

                                    ' Only Normal and Notes containers take item dates from the
                                    ' file system when building item ids.
                                    Dim hasFileSystemDates As Boolean = oPathDetails.ContainerObjectType = EWSFolderObjectType.Normal Or oPathDetails.ContainerObjectType = EWSFolderObjectType.Notes

                                    Dim FolderFetchDetails As Stopwatch = New Stopwatch()
                                    FolderFetchDetails.Start()

                                    EWSSOAPRequest.LogDebug("Calculating Additions and Modifications", oRequest.User, oRequest.RequestId)
                                    Dim fetchElapsed As Stopwatch = New Stopwatch()
                                    fetchElapsed.Start()
                                    ' Each store row becomes an item id and is classified as new
                                    ' (Create), changed (Update) or unchanged by comparing its
                                    ' ChangeKey with the one stored in the sync state.
                                    For Each oRow As ItemRow In oStoreFolderDatabase.GetRows
                                        Dim oLoopPathDetails = oPathDetails
                                        ' The row's MessageID becomes the file name used for item
                                        ' ids, item objects and log lines.
                                        oLoopPathDetails.FileName = oRow.GetProperty("MessageID", "")

                                        Dim strMessageClass As String = String.Empty

                                        If hasClassProperty Then
                                            strMessageClass = StoreFolderDataBase.GetRowProp(oRow, "Class", "")
                                            ' Store appointment classes are normalised, so both
                                            ' APPOINTMENT.PERSONAL and APPOINTMENT.MEETING become
                                            ' IPM.Appointment.
                                            If strMessageClass = "APPOINTMENT.PERSONAL" Or
                                                        strMessageClass = "APPOINTMENT.MEETING" Then strMessageClass = "IPM.Appointment"
                                        Else
                                            strMessageClass = GetIndexClassFromFolderClass(storeClass)
                                        End If

                                        ' Everything in a sticky-note folder is reported as
                                        ' IPM.StickyNote, whatever the row's class.
                                        If sFolderClass = "IPF.StickyNote" Then strMessageClass = "IPM.StickyNote"
                                        Dim strMessageSubject As String = String.Empty
                                        ' Contacts rows are given no subject here.
                                        If oPathDetails.ContainerObjectType <> EWSFolderObjectType.Contacts Then strMessageSubject = StoreFolderDataBase.GetRowProp(oRow, "Subject", "")

                                        ' On a first sync (empty index) of a mail-type folder
                                        ' other than Deleted Items, the folder's container-class
                                        ' option is set from the item class, for example an item
                                        ' of class IPM.Contact sets "IPF.Contact"; classes that
                                        ' map to nothing leave the option untouched.
                                        If oSyncState.SyncedItemsIndex.Count = 0 AndAlso
                                            (oPathDetails.RelativePath <> "/Deleted Items" And
                                            (sFolderClass = "IPM.Note" Or sFolderClass = String.Empty)) Then

                                            Dim strFolderClass As String = strMessageClass

                                            If String.IsNullOrEmpty(strFolderClass) Then
                                                ' Rows without a usable class fall back to a class
                                                ' derived from the message id.
                                                strFolderClass = GetMessageClassFromId(oLoopPathDetails.FileName)
                                            End If

                                            If strFolderClass <> "IPF.Note" Then
                                                Dim strContainerClass As String = GetContainerClass(strFolderClass)
                                                If Not String.IsNullOrEmpty(strContainerClass) Then
                                                    CylaTia.Folders.MailFolder.FolderProperties.SetFolderOption(oPathDetails.Postoffice, oPathDetails.Mailbox,
                                                                                                                   oPathDetails.RelativePath, "container-class",
                                                                                                                   strContainerClass)
                                                End If
                                            End If
                                        End If

                                        Dim oItemId As ItemIdType = Nothing
                                        ' Builds the item id and change key from the row, using
                                        ' file-system dates only when both the store class setting
                                        ' and hasFileSystemDates allow it, and the folder map when
                                        ' one was loaded.
                                        StoreFolderDataBase.SetItemIdFromRow(oItemId, oRow, oLoopPathDetails,
                                                                    EWSConfig.UseFileSystemDate(storeClass), hasFileSystemDates, fsiHelper)

                                        ' Ignored items are still tracked in the sync state and
                                        ' still count toward MaxChangesReturned; they are only
                                        ' left out of the transaction list.
                                        Dim bIgnoreItem As Boolean = IgnoreItem(oItemId)

                                        ' Meeting Responses ..
                                        If storeClass Then
                                            ' Meeting responses in stores with a nonzero class are
                                            ' built from the object returned by GetClone, so the
                                            ' "/inbox" path and Normal type set next are used for
                                            ' this row's item only, not written into oPathDetails
                                            ' for later rows; the item id was already computed
                                            ' from the original path.
                                            If strMessageClass.StartsWith("IPM.Schedule.Meeting.Resp") Then
                                                oLoopPathDetails = oPathDetails.GetClone()
                                                oLoopPathDetails.RelativePath = "/inbox"
                                                oLoopPathDetails.ContainerObjectType = EWSFolderObjectType.Normal
                                            End If
                                        End If

                                        ' Check for Deletion Later..
                                        oSyncState.AddServerItem(oItemId)

                                        ' Nothing here means the client has never received this
                                        ' item, so it is sent as a Create.
                                        Dim oSyncedItem As ItemIdType = oSyncState.GetSyncedItem(oItemId)

                                        If oSyncedItem Is Nothing Then
                                            ' New items are built with the requested item shape
                                            ' and the content level chosen above.
                                            Dim oItem As ItemType = EWSItemBase.CreateFolderItemObject(oLoopPathDetails,
                                                                                           strMessageClass, strMessageSubject)
                                            oItem.ItemId = oItemId

                                            EWSSOAPRequest.LogDebug("New: " + oLoopPathDetails.FileName + "-" + oItemId.Id + " (" + oItemId.ChangeKey + ")", oRequest.User, oRequest.RequestId)

                                            Dim oAddedItem As New SyncFolderItemsCreateOrUpdateType()
                                            Dim omExtProperties As New List(Of ExtendedPropertyType)()

                                            ' Set.. Base..
                                            StoreFolderDataBase.SetItemPropsFromRow(oItem, oRow, oLoopPathDetails, Request.ItemShape, omExtProperties)
                                            ' Set.. Extended ..
                                            StoreFolderDataBase.SetItemUnindexedProps(oItem, oRow, oLoopPathDetails, Request.ItemShape, omExtProperties, LoadContent)

                                            ' ExtendedProperty is set only when at least one
                                            ' extended property was collected, so an empty list
                                            ' leaves it unset.
                                            If Not omExtProperties Is Nothing AndAlso omExtProperties.Count > 0 Then
                                                oItem.ExtendedProperty = omExtProperties.ToArray
                                            End If

                                            oAddedItem.Item = oItem
                                            If Not bIgnoreItem Then oItemTransactions.AddItem(oAddedItem, ItemsChoiceType1.Create)

                                            ' The id is recorded as synced even when the item is
                                            ' ignored, so it is not offered again as new on the
                                            ' next run.
                                            oSyncState.AddSyncedItem(oAddedItem.Item.ItemId)

                                            iItemsAdded += 1
                                        Else
                                            ' An equal ChangeKey means the client already has this
                                            ' version and nothing is sent for the row.
                                            If oSyncedItem.ChangeKey <> oItemId.ChangeKey Then
                                                EWSSOAPRequest.LogDebug("Update: " + oLoopPathDetails.FileName + "-" + oItemId.Id + " (" + oSyncedItem.ChangeKey + ") -> " + oItemId.ChangeKey, oRequest.User, oRequest.RequestId)

                                                Dim oChangedItemType As New SyncFolderItemsCreateOrUpdateType()
                                                Dim oUpdateItem As ItemType = EWSItemBase.CreateFolderItemObject(oLoopPathDetails,
                                                                                               strMessageClass, strMessageSubject)
                                                oUpdateItem.ItemId = oItemId

                                                Dim omExtProperties As New List(Of ExtendedPropertyType)

                                                ' Updates use no item shape for the base properties
                                                ' and the default load context for the unindexed
                                                ' ones, unlike creates, which honour the shape and
                                                ' content level.
                                                StoreFolderDataBase.SetItemPropsFromRow(oUpdateItem, oRow, oLoopPathDetails, Nothing, omExtProperties)
                                                StoreFolderDataBase.SetItemUnindexedProps(oUpdateItem, oRow, oLoopPathDetails, Request.ItemShape, omExtProperties, MessageLoadContext.Default)

                                                If Not omExtProperties Is Nothing AndAlso omExtProperties.Count > 0 Then
                                                    oUpdateItem.ExtendedProperty = omExtProperties.ToArray
                                                End If

                                                oChangedItemType.Item = oUpdateItem
                                                If Not bIgnoreItem Then oItemTransactions.AddItem(oChangedItemType, ItemsChoiceType1.Update)
                                                ' Updates count toward the change limit as well as
                                                ' toward the update total.
                                                iItemsAdded += 1

                                                ' Storing the new key in the synced entry keeps the
                                                ' same change from being sent again on the next run.
                                                oSyncedItem.ChangeKey = oUpdateItem.ItemId.ChangeKey
                                                iItemsUpdated += 1
                                            End If
                                        End If

                                        ' Once the change count reaches MaxChangesReturned the
                                        ' loop stops and the run becomes interim; for example with
                                        ' a limit of 2 and three new rows, the third row is left
                                        ' for the next request.
                                        If iItemsAdded >= Request.MaxChangesReturned Then
                                            IsInterimSyncState = True
                                            Exit For
                                        Else
                                            ' A value of zero disables the connection check;
                                            ' otherwise it is the number of seconds between
                                            ' checks.
                                            Dim checkClientConnection As Integer = EWSConfig.CheckClientConnection.Value

                                            If checkClientConnection Then
                                                Dim fetchElapsedTime = fetchElapsed.Elapsed
                                                ' The check compares the seconds component of the
                                                ' elapsed time with the setting and restarts the
                                                ' stopwatch each time it fires, so with a setting of
                                                ' 5 the connection is tested roughly every five
                                                ' seconds.
                                                If fetchElapsedTime.Seconds >= checkClientConnection Then
                                                    fetchElapsed.Restart()
                                                    If oRequest.oContext.Response.IsClientConnected = False Then
                                                        ' No point in working on for the disconnected client
                                                        SyncStateIsCurrent = False
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next

                                    Dim foldersFetchElapsedTime = FolderFetchDetails.Elapsed
                                    ' Elapsed time is logged as hours, minutes, seconds and
                                    ' hundredths; 456 ms gives 45.6, which the "00" format writes
                                    ' as 46.
                                    EWSSOAPRequest.LogDebug("Completed Additions and Modifications: " + String.Format("{0:00}:{1:00}:{2:00}.{3:00}", foldersFetchElapsedTime.Hours, foldersFetchElapsedTime.Minutes, foldersFetchElapsedTime.Seconds, foldersFetchElapsedTime.Milliseconds / 10), oRequest.User, oRequest.RequestId)


                                    If SyncStateIsCurrent Then
                                        ' Deletions are calculated only after a complete pass over
                                        ' the store, because ExistsOnServer depends on every row
                                        ' having gone through AddServerItem.
                                        If Not IsInterimSyncState Then
                                            EWSSOAPRequest.LogDebug("Calculating Deletions", oRequest.User, oRequest.RequestId)

                                            Dim oDeletedItems As New List(Of ItemIdType)

                                            ' Synced ids not seen on the server this run become
                                            ' deletions, and they too count against
                                            ' MaxChangesReturned; hitting the limit here also
                                            ' makes the run interim.
                                            For Each oItemId As ItemIdType In oSyncState.SyncedItems
                                                If Not oSyncState.ExistsOnServer(oItemId) Then
                                                    iItemsAdded += 1
                                                    oDeletedItems.Add(oItemId)
                                                    If iItemsAdded >= Request.MaxChangesReturned Then
                                                        IsInterimSyncState = True
                                                        Exit For
                                                    End If
                                                End If
                                            Next

                                            EWSSOAPRequest.LogDebug("Applying Deletions", oRequest.User, oRequest.RequestId)

                                            ' Deletions are gathered first and removed afterwards
                                            ' so that SyncedItems is not modified while it is
                                            ' being enumerated; each Delete entry carries only the
                                            ' item Id.
                                            For Each oItemId As ItemIdType In oDeletedItems
                                                Dim oDeletedMessage As New SyncFolderItemsCreateOrUpdateType
                                                oDeletedMessage.Item = New ItemType
                                                oDeletedMessage.Item.ItemId = New ItemIdType()
                                                oDeletedMessage.Item.ItemId.Id = oItemId.Id
                                                oItemTransactions.AddItem(oDeletedMessage, ItemsChoiceType1.Delete)

                                                oSyncState.SyncedItems.Remove(oItemId)
                                                iItemsDeleted += 1
                                            Next

                                            EWSSOAPRequest.LogDebug("Completed Deletions", oRequest.User, oRequest.RequestId)
                                        Else
                                            ' An interim run stores the change key with a
                                            ' "[Interim]" prefix, for example "abc" becomes
                                            ' "[Interim]abc", and that value is then copied into
                                            ' StoreSyncKey below.
                                            oSyncState.CurrentStoreChangeKey = "[Interim]" + oSyncState.CurrentStoreChangeKey
                                        End If

                                        EWSSOAPRequest.LogDebug("Total Deletes: " + CStr(iItemsDeleted), oRequest.User, oRequest.RequestId)
                                        EWSSOAPRequest.LogDebug("Total Updates: " + CStr(iItemsUpdated), oRequest.User, oRequest.RequestId)
                                        EWSSOAPRequest.LogDebug("Total Changes: " + CStr(iItemsAdded), oRequest.User, oRequest.RequestId)

                                        ' A new client sync state is generated only when at least
                                        ' one change was counted; with none, the client's existing
                                        ' sync key stays valid.
                                        If iItemsAdded > 0 Then
                                            ' Recalculate the store change key
                                            LogActivity("Info: Generating new folder sync key since server dispatched changes to client")
                                            EWSSOAPRequest.LogDebug("New Synced Items: " + CStr(oSyncState.SyncedItems.Count), oRequest.User, oRequest.RequestId)
                                            oSyncState.UpdateSyncState()
                                            EWSSOAPRequest.LogDebug("Info: Generating new folder sync key since server dispatched changes to client. Count= " + CStr(oSyncState.SyncedItems.Count), oRequest.User, oRequest.RequestId)
                                        Else
                                            EWSSOAPRequest.LogDebug("Info: Preserving folder sync key since server observed no changes", oRequest.User, oRequest.RequestId)
                                        End If
                                    Else
                                        EWSSOAPRequest.LogDebug("Error: Client Disconnected whist Syncing", oRequest.User, oRequest.RequestId)
                                        SetErrorResponseMessage(responseMessageType, ResponseCodeType.ErrorClientDisconnected)

                                    End If
                                Catch ex As Exception
                                    ' Any failure while processing rows is logged, with its inner
                                    ' exception if present, and reported as
                                    ' ErrorInternalServerError; the Finally block still disposes
                                    ' the store.
                                    EWSSOAPRequest.LogDebug("Info: ErrorInternalServerError: " + ex.Message + vbCrLf + "Trace: " + ex.StackTrace, oRequest.User, oRequest.RequestId)
                                    If Not ex.InnerException Is Nothing Then
                                        EWSSOAPRequest.LogRequest("Inner Exception: " + ex.InnerException.Message + vbCrLf + ex.InnerException.StackTrace, oRequest.User, oRequest.RequestId)
                                    End If
                                    SetErrorResponseMessage(responseMessageType, ResponseCodeType.ErrorInternalServerError)
                                End Try
                            Else
                                ' Null keys are replaced with empty strings before they are logged
                                ' and before CurrentStoreChangeKey is copied into StoreSyncKey.
                                If String.IsNullOrEmpty(oSyncState.StoreSyncKey) Then oSyncState.StoreSyncKey = ""
                                If String.IsNullOrEmpty(oSyncState.CurrentStoreChangeKey) Then oSyncState.CurrentStoreChangeKey = ""

                                EWSSOAPRequest.LogDebug("SyncFolderItems (Not Found): " + oPathDetails.RelativePath +
                                      ", Current Store Change Key: " + oSyncState.CurrentStoreChangeKey + ", Previous Store Change Key: " + oSyncState.StoreSyncKey, oRequest.User, oRequest.RequestId)

                                SyncFolderHierarchyRequestProcessor.RecordOrphanedCollection(oPathDetails, Request.SyncFolderId.Item)
                                SetErrorResponseMessage(responseMessageType, ResponseCodeType.ErrorFolderNotFound)
                            End If
                        Else
                            ' No enumeration happens on this path, so no changes are sent and the
                            ' sync keys are only normalised and logged.
                            If String.IsNullOrEmpty(oSyncState.StoreSyncKey) Then oSyncState.StoreSyncKey = ""
                            If String.IsNullOrEmpty(oSyncState.CurrentStoreChangeKey) Then oSyncState.CurrentStoreChangeKey = ""
                            EWSSOAPRequest.LogDebug("SyncFolderItems (No Changes): " + oPathDetails.RelativePath +
                                     ", Current Store Change Key: " + oSyncState.CurrentStoreChangeKey + ", Previous Store Change Key: " + oSyncState.StoreSyncKey, oRequest.User, oRequest.RequestId)
                        End If

                        ' Ensure we tag the last store change that we received this item at
                        oSyncState.StoreSyncKey = oSyncState.CurrentStoreChangeKey
                    Catch InnerException As Exception

                    Finally
                        ' The store database exists only if enumeration began, so it is disposed
                        ' only when it was created.
                        If (Not oStoreFolderDatabase Is Nothing) Then
                            oStoreFolderDatabase.Dispose()
                        End If
                    End Try

                    ' Status drives the next request: "Partial" forces enumeration again at the
                    ' condition above, and an empty status lets only server changes trigger it.
                    If IsInterimSyncState Then
                        oSyncState.Status = "Partial"
                        EWSSOAPRequest.LogDebug("Sync State: Partial", oRequest.User, oRequest.RequestId)
                    Else
                        oSyncState.Status = ""
                        EWSSOAPRequest.LogDebug("Sync State: Complete", oRequest.User, oRequest.RequestId)
                    End If

                    Dim bIsNew As Boolean = False
                    ' The sync state is written only when the folder was enumerated, the run was
                    ' interim or changes were sent; the success path touches the state file and
                    ' the failure path only logs a warning.
                    If Not oSyncState.Save(oRequest.User, IsUpdatedFolderSyncState Or IsInterimSyncState Or iItemsAdded > 0, bIsNew) Then
                        EWSSOAPRequest.LogDebug("Warning: Changes to sync state could not be saved to: " + EWSSyncState.FolderSyncState.GetSyncStatePath(oSyncState, False, False) + ". Count= " + CStr(oSyncState.SyncedItems.Count), oRequest.User, oRequest.RequestId)
                    Else
                        EWSSyncState.FolderSyncState.TouchSyncState(oSyncState)
                    End If
                End If
            End If
        End If

        ' The client receives whatever ClientSyncState now holds, which is new only if
        ' UpdateSyncState ran during this call or in Execute.
        responseMessageType.SyncState = oSyncState.ClientSyncState
        ' The range is complete only when this run was not capped and the state is not Partial, so
        ' a new sync state that hit an error before enumerating still reports false.
        responseMessageType.IncludesLastItemInRange = (IsInterimSyncState Or oSyncState.Status = "Partial") = False
        responseMessageType.IncludesLastItemInRangeSpecified = True

        responseMessageType.Changes = New SyncFolderItemsChangesType()
        ' Items and ItemsElementName are built from the same transaction list, so their positions
        ' match one to one.
        responseMessageType.Changes.Items = oItemTransactions.CreateOrUpdateTypeList.ToArray()
        responseMessageType.Changes.ItemsElementName = oItemTransactions.Choice.ToArray

        oResponses.Add(responseMessageType)

        ' The response message is wrapped with one matching element name, keeping Items and
        ' ItemsElementName the same length.
        itemsChoiceType4List.Add(ItemsChoiceType4.SyncFolderItemsResponseMessage)
        Response.ResponseMessages = New ArrayOfResponseMessagesType()
        Response.ResponseMessages.Items = oResponses.ToArray
        Response.ResponseMessages.ItemsElementName = itemsChoiceType4List.ToArray
    End Function

    ''' <summary>
    ''' Entry point after parsing: checks read access, loads the client's sync state or prepares a
    ''' new one, then either runs ProcessSyncRequest or sends back the error message alone. Always
    ''' returns True.
    ''' </summary>
    Public Overrides Function Execute() As Boolean
        Execute = True

        Dim ContinueProcessing As Boolean = True
        Response = New SyncFolderItemsResponseType

        ' The shared message starts as NoError; the check further down relies on only the error
        ' helpers changing it.
        responseMessageType.ResponseCode = ResponseCodeType.NoError
        Response = New SyncFolderItemsResponseType
        Response.ResponseMessages = New ArrayOfResponseMessagesType()

        Dim oSyncState As EWSSyncState.FolderSyncState = Nothing
        Dim oAccessUser As New CylaTiaUtility.ResourceUserAccess(oRequest.User)

        Dim oPathDetails As ItemPathDetailsType = GetItemPathDetailsFromFolderId(Request.SyncFolderId, oRequest.User)
        ' The folder id is resolved and checked for read access before any sync state is loaded,
        ' so a denied request never touches sync state storage.
        oAccessUser.ValidateAccess(oPathDetails, True)

        If oAccessUser.HasAccess("R") = False Then
            EWSSOAPRequest.LogDebug("Access Denied (Error=ErrorAccessDenied): returning ErrorSyncFolderNotFound :Path=" +
                               oPathDetails.RelativePath + ", Mailbox=" + oPathDetails.Mailbox +
                               ", Postoffice=" + oPathDetails.Postoffice, oRequest.User, oRequest.RequestId)

            ContinueProcessing = False
            SetErrorResponseMessage(responseMessageType, ResponseCodeType.ErrorSyncFolderNotFound, "Not found or access denied")
        Else
            EWSSOAPRequest.LogDebug("Access Permitted:Path=" +
                                       oPathDetails.RelativePath + ", Mailbox=" + oPathDetails.Mailbox +
                                       ", Postoffice=" + oPathDetails.Postoffice, oRequest.User, oRequest.RequestId)

            ' A supplied SyncState must resolve to stored state: an orphaned one gives
            ' ErrorFolderNotFound, and a missing one gives ErrorInvalidSyncStateData. An empty
            ' SyncState means an initial full sync.
            If Not String.IsNullOrEmpty(Request.SyncState) Then
                Dim fss As EWSSyncState.SyncStateStatus = EWSSyncState.TryGetFolderSyncState(oSyncState,
                                                                                            Request.SyncFolderId, Request.SyncState, oRequest.User, oRequest.GetSessionId, False, oRequest.RequestId)

                If fss = EWSSyncState.SyncStateStatus.Orphaned Then
                    EWSSOAPRequest.LogDebug("Missing SyncState (Error=FolderNotFound): " + Request.SyncState, oRequest.User, oRequest.RequestId)

                    ContinueProcessing = False
                    SetErrorResponseMessage(responseMessageType, ResponseCodeType.ErrorFolderNotFound)

                    If Not oPathDetails Is Nothing Then
                        ' The orphaned collection is recorded only when path details were
                        ' resolved.
                        SyncFolderHierarchyRequestProcessor.RecordOrphanedCollection(oPathDetails, Request.SyncFolderId.Item)
                    End If

                ElseIf oSyncState Is Nothing Then
                    EWSSOAPRequest.LogDebug("Missing SyncState (Error): " + Request.SyncState, oRequest.User, oRequest.RequestId)

                    ContinueProcessing = False
                    SetErrorResponseMessage(responseMessageType, ResponseCodeType.ErrorInvalidSyncStateData)
                End If
            Else
                EWSSOAPRequest.LogDebug("(Intial/Full Sync Requested). No SyncState supplied:Path=" +
                                         oPathDetails.RelativePath + ", Mailbox=" + oPathDetails.Mailbox +
                                         ", Postoffice=" + oPathDetails.Postoffice, oRequest.User, oRequest.RequestId)
            End If
        End If

        If responseMessageType.ResponseCode = ResponseCodeType.NoError Then
            ' A fresh state starts as "Partial" so that ProcessSyncRequest enumerates the whole
            ' folder on the first call, even if the server reports no changes.
            If oSyncState Is Nothing Then
                oSyncState = New EWSSyncState.FolderSyncState
                oSyncState.InitSyncState(Request.SyncFolderId, oRequest.User, Nothing, oRequest.GetSessionId)
                oSyncState.Status = "Partial"

                ' The postoffice is always taken from the request context, and the mailbox only
                ' when InitSyncState left it empty.
                oSyncState.PathDetails.Postoffice = GetPostoffice()
                If String.IsNullOrEmpty(oSyncState.PathDetails.Mailbox) Then
                    oSyncState.PathDetails.Mailbox = GetMailbox()
                End If

                ' A client sync key is generated immediately, so even a first sync that sends
                ' nothing returns a non-empty SyncState.
                oSyncState.UpdateSyncState()
            End If

            ProcessSyncRequest(oSyncState)
        Else
            ' On error the response carries only the error message, built the same way as at the
            ' end of ProcessSyncRequest, with no Changes element.
            Dim oResponses As New List(Of ResponseMessageType)
            oResponses.Add(responseMessageType)
            itemsChoiceType4List.Add(ItemsChoiceType4.SyncFolderItemsResponseMessage)
            Response.ResponseMessages = New ArrayOfResponseMessagesType()
            Response.ResponseMessages.Items = oResponses.ToArray
            Response.ResponseMessages.ItemsElementName = itemsChoiceType4List.ToArray
        End If

    End Function

    ''' <summary>
    ''' Parses an ItemShape element into oType, creating it when Nothing; child names are compared
    ''' case-insensitively, and unknown children raise an assertion and are otherwise skipped.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As System.Xml.XmlElement, ByRef oType As CylaTia.Protocols.EWS.ItemResponseShapeType,
            ByRef nm As System.Xml.XmlNamespaceManager) As Boolean
        Parse = True

        If oType Is Nothing Then oType = New CylaTia.Protocols.EWS.ItemResponseShapeType

        For Each xChild As System.Xml.XmlElement In xItem.ChildNodes
            Select Case xChild.LocalName.ToLowerInvariant
                Case "baseshape"
                    TypeParser.Parse(xChild, oType.BaseShape)
                Case "additionalproperties"
                    TypeParser.Parse(xChild, oType.AdditionalProperties, nm)
                Case "includemimecontent"
                    ' IncludeMimeContentSpecified takes StringToInt's return value, while the
                    ' parsed number goes into IncludeMimeContent through the ByRef argument.
                    oType.IncludeMimeContentSpecified = EWSUtility.StringToInt(xChild.InnerText, oType.IncludeMimeContent)
                Case Else
                    DoAssert("Not Implemented")
            End Select
        Next
    End Function

    ''' <summary>
    ''' Rebuilds Request from the SOAP method node's children, matched by lower-cased local name;
    ''' each child overwrites any earlier one of the same name, and unknown children only assert.
    ''' </summary>
    Public Overrides Function ParseRequest() As Boolean
        ParseRequest = True

        Request = New SyncFolderItemsType
        For Each xItem As System.Xml.XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case xItem.LocalName.ToLower
                Case "itemshape"
                    ' ItemShape is passed by reference, so Parse creates it when the request had
                    ' none so far.
                    Parse(xItem, Request.ItemShape, oRequest.nm)
                Case "syncfolderid"
                    TypeParser.Parse(xItem, Request.SyncFolderId, oRequest.nm)
                Case "maxchangesreturned"
                    TypeParser.Parse(xItem, Request.MaxChangesReturned, oRequest.nm)
                    ' MaxChangesReturned is passed through RestrictRange with bounds 1 and 512,
                    ' which limits how many changes ProcessSyncRequest counts before stopping.
                    EWSUtility.RestrictRange(Request.MaxChangesReturned, 1, 512)
                Case "syncscope"
                    TypeParser.Parse(xItem, Request.SyncScope, oRequest.nm)
                Case "syncstate"
                    ' The sync state is kept as raw text; Execute resolves it to stored state
                    ' later.
                    Request.SyncState = xItem.InnerText
                Case "ignore"
                    TypeParser.Parse(xItem, Request.Ignore, oRequest.nm)
                Case Else
                    DoAssert("ParseRequest: warning")
            End Select
        Next

    End Function

    ''' <summary>
    ''' Writes the Changes element, with one child per change chosen by its matching element name;
    ''' items whose element name matches none of the cases produce no child.
    ''' </summary>
    Public Sub WriteItemChangesType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal Changes As CylaTia.Protocols.EWS.SyncFolderItemsChangesType)
        xmlWriter.WriteStartElement("m", "Changes", "http://schemas.microsoft.com/exchange/services/2006/messages")

        ' Children are written only when Items and ItemsElementName have the same length;
        ' otherwise an empty Changes element is written.
        If Changes.Items.Length = Changes.ItemsElementName.Length Then
            For Index As Integer = 0 To Changes.Items.Length - 1
                Dim item As CylaTia.Protocols.EWS.SyncFolderItemsCreateOrUpdateType
                Dim omItem As CylaTia.Protocols.EWS.SyncFolderItemsDeleteType

                Select Case Changes.ItemsElementName(Index)
                    Case CylaTia.Protocols.EWS.ItemsChoiceType2.Delete
                        xmlWriter.WriteStartElement("Delete", "http://schemas.microsoft.com/exchange/services/2006/types")
                        ' Delete entries are written with only the ItemId taken from the stored
                        ' item.
                        item = Changes.Items(Index)
                        omItem = New SyncFolderItemsDeleteType
                        omItem.ItemId = item.Item.ItemId
                        EWSTypeWriter.WriteType(xmlWriter, omItem.ItemId, "ItemId")
                        xmlWriter.WriteEndElement()

                    Case CylaTia.Protocols.EWS.ItemsChoiceType2.Create
                        xmlWriter.WriteStartElement("Create", "http://schemas.microsoft.com/exchange/services/2006/types")
                        EWSTypeWriter.WriteType(xmlWriter, Changes.Items(Index), Request.ItemShape)
                        xmlWriter.WriteEndElement()

                    Case CylaTia.Protocols.EWS.ItemsChoiceType2.ReadFlagChange
                        xmlWriter.WriteStartElement("Update", "http://schemas.microsoft.com/exchange/services/2006/types")
                        EWSTypeWriter.WriteType(xmlWriter, Changes.Items(Index), Request.ItemShape)
                        xmlWriter.WriteEndElement()
                End Select
            Next
        End If

        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes one SyncFolderItemsResponseMessage: a success message carries ResponseClass,
    ''' ResponseCode, SyncState, IncludesLastItemInRange and Changes, and any other code writes only
    ''' the error details.
    ''' </summary>
    Public Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal oType As CylaTia.Protocols.EWS.SyncFolderItemsResponseMessageType)
        Const xmlRoot As String = "SyncFolderItemsResponseMessage"

        ' SUCCESS RESPONSECODE
        xmlWriter.WriteStartElement("m", xmlRoot, "http://schemas.microsoft.com/exchange/services/2006/messages")

        If oType.ResponseCode = CylaTia.Protocols.EWS.ResponseCodeType.NoError Then
            xmlWriter.WriteAttributeString("ResponseClass", oType.ResponseClass.ToString)
            xmlWriter.WriteElementString("m", "ResponseCode", "http://schemas.microsoft.com/exchange/services/2006/messages", oType.ResponseCode.ToString)

            ' A missing SyncState raises an assertion and is written as an empty element.
            If String.IsNullOrEmpty(oType.SyncState) Then
                DoAssert("Unusual")
                oType.SyncState = ""
            End If

            xmlWriter.WriteElementString("m", "SyncState", "http://schemas.microsoft.com/exchange/services/2006/messages", oType.SyncState)
            xmlWriter.WriteElementString("m", "IncludesLastItemInRange", "http://schemas.microsoft.com/exchange/services/2006/messages", EWSUtility.BoolToString(oType.IncludesLastItemInRange))
            WriteItemChangesType(xmlWriter, oType.Changes)
        Else
            EWSTypeWriter.WriteResponseMessageErrorDetails(xmlWriter, oType)
        End If

        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes the SyncFolderItemsResponse element with a ResponseMessages child holding each
    ''' response message; when ResponseMessages is Nothing that element is left empty.
    ''' </summary>
    Public Sub WriteResult(ByVal xmlWriter As System.Xml.XmlWriter)
        xmlWriter.WriteStartElement("m", "SyncFolderItemsResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")

        If Not Response.ResponseMessages Is Nothing Then
            Dim oType As CylaTia.Protocols.EWS.SyncFolderItemsResponseMessageType

            ' Each entry is converted to SyncFolderItemsResponseMessageType for the loop, which
            ' matches the only message type Execute and ProcessSyncRequest add.
            For Each oType In Response.ResponseMessages.Items
                WriteType(xmlWriter, oType)
            Next
        End If

        ' ResponseMessages
        xmlWriter.WriteEndElement()
        ' <SyncFolderItemsResponse>
        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes the full SOAP envelope in order: envelope start, header, body start, result, body
    ''' end. Always returns True.
    ''' </summary>
    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        WriteResponse = True

        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)

        WriteResult(xmlWriter)

        WriteBodyEnd(xmlWriter)

        ' Clean up..
        Me.Request = Nothing
        ' Request and Response are released after writing, so WriteResult cannot run again on this
        ' instance without a new Execute.
        Me.Response = Nothing
    End Function

End Class
