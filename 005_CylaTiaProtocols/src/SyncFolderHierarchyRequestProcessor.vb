' Answers a SyncFolderHierarchy SOAP request. ParseRequest fills Request from the method node.
' Execute then runs CylaTiaProcessRequest, which checks read access, loads or creates a
' FolderSyncState, and decides whether the hierarchy changed; it fills Response through either
' ProcessSyncRequest or ProcessNoChangesSyncRequest. WriteResponse serializes Response as XML.
' ProcessSyncRequest compares the store's folders with the client's synced ids to build Create,
' Update and Delete changes, and it reads ids left in an orphan.txt file. The instance fields hold
' one response message and two change lists that must stay index-aligned, so each instance serves
' a single request.
Imports System.Xml
Imports System.IO

''' <summary>
''' Request processor for hierarchy sync; the shared helpers below turn folder index rows into
''' folder objects and are usable without an instance.
''' </summary>
Public Class SyncFolderHierarchyRequestProcessor
    Inherits SOAPRequestProcessor

    ''' <summary>
    ''' Filled by ParseRequest and read by CylaTiaProcessRequest, SetFolderExtendedFields' caller
    ''' and WriteHierarchyChangesType (for the folder shape).
    ''' </summary>
    Public Request As CylaTia.Protocols.EWS.SyncFolderHierarchyType = Nothing
    ''' <summary>
    ''' Created in CylaTiaProcessRequest; WriteResponse dereferences it, so Execute must run before
    ''' WriteResponse.
    ''' </summary>
    Public Response As CylaTia.Protocols.EWS.SyncFolderHierarchyResponseType = Nothing

    ''' <summary>
    ''' Collects the response messages that become Response.ResponseMessages.Items; every path adds
    ''' exactly one message.
    ''' </summary>
    Dim responseMessageTypeList As List(Of CylaTia.Protocols.EWS.ResponseMessageType) = New List(Of CylaTia.Protocols.EWS.ResponseMessageType)
    ''' <summary>
    ''' Parallel to responseMessageTypeList: entry i names the element kind of message i, so one
    ''' entry is added per message.
    ''' </summary>
    Dim itemsChoiceType4List As List(Of CylaTia.Protocols.EWS.ItemsChoiceType4) = New List(Of Global.CylaTia.Protocols.EWS.ItemsChoiceType4)

    ''' <summary>
    ''' The single response message shared by all processing paths; its Changes object is created at
    ''' the start of CylaTiaProcessRequest.
    ''' </summary>
    Dim responseMessageType As CylaTia.Protocols.EWS.SyncFolderHierarchyResponseMessageType = New CylaTia.Protocols.EWS.SyncFolderHierarchyResponseMessageType()
    ''' <summary>
    ''' Change objects (create/update or delete) in output order; entry i must pair with entry i of
    ''' itemsChoiceType1List or WriteHierarchyChangesType writes no changes at all.
    ''' </summary>
    Dim syncFolderHierarchyChanges As New List(Of Object)
    ''' <summary>
    ''' Element kind (Create, Update or Delete) for each entry of syncFolderHierarchyChanges,
    ''' appended in the same step as its change.
    ''' </summary>
    Dim itemsChoiceType1List As New List(Of CylaTia.Protocols.EWS.ItemsChoiceType1)

    ''' <summary>
    ''' Fills the common properties of a folder object: an encoded FolderId, a change key, a display
    ''' name, a lowercase-encoded parent id with its change key, the folder class, the message count
    ''' and the child count. An empty optional string leaves the matching property as the caller or
    ''' a store lookup sets it.
    ''' </summary>
    Public Shared Sub SetFolderBaseProps(ByVal Folder As CylaTia.Protocols.EWS.BaseFolderType, ByVal sMailbox As String, ByVal sPostoffice As String, _
             ByVal FolderRelativePath As String, ByVal FolderName As String, ByVal FolderParentRelativePath As String, Optional ByVal FolderType As String = "IPF.Note", _
             Optional ByVal LastChangeKey As String = "", Optional ByVal FolderParentLastChangeKey As String = "", Optional ByVal NumMessages As Integer = 0, Optional ByVal NumChildren As Integer = 0)
        ' A fresh FolderId replaces any id the caller's object already had, so Id stays Nothing
        ' when FolderRelativePath is empty.
        Folder.FolderId = New CylaTia.Protocols.EWS.FolderIdType()

        Dim Pd As ItemPathDetailsType = Nothing
        If String.IsNullOrEmpty(FolderRelativePath) = False Then
            Pd = New ItemPathDetailsType(FolderRelativePath, sMailbox, sPostoffice)
            Folder.FolderId.Id = Pd.GetEncodedPath(True, "")
        End If

        ' An explicit LastChangeKey wins; otherwise the change key is looked up from the store for
        ' the folder's path details.
        If String.IsNullOrEmpty(LastChangeKey) = False Then
            Folder.FolderId.ChangeKey = LastChangeKey
        End If

        If String.IsNullOrEmpty(Folder.FolderId.ChangeKey) Then
            Folder.FolderId.ChangeKey = EWSUtility.GetStoreFolderChangeKey(Pd)
        End If

        Dim CachedStatus As MailFolders.IFOLDERSTATUSTYPE = Nothing
        If (MailFolders.GetCachedStatus(sPostoffice, sMailbox, Pd.RelativePath, CachedStatus) <> 0) Then
            Folder.TotalCountSpecified = True
            Folder.TotalCount = CachedStatus.NumMessages
        End If

        ' With no name, the relative path serves as the display name, for example "A\B".
        If String.IsNullOrEmpty(FolderName) = False Then
            Folder.DisplayName = FolderName
        Else
            Folder.DisplayName = FolderRelativePath
        End If

        Folder.ParentFolderId = New CylaTia.Protocols.EWS.FolderIdType()
        If String.IsNullOrEmpty(FolderParentRelativePath) = False Then
            Dim ParentPd As ItemPathDetailsType = New ItemPathDetailsType(FolderParentRelativePath.ToLowerInvariant, sMailbox, sPostoffice)
            'BTS 11487 Folder Ids case-sensitive (from folder list uses lowercase and should be lowercase throughout for subsequent operations)
            Folder.ParentFolderId.Id = ParentPd.GetEncodedPath(True, "")
            If String.IsNullOrEmpty(FolderParentLastChangeKey) = False Then
                Folder.ParentFolderId.ChangeKey = FolderParentLastChangeKey
            Else
                ' A failed parent change-key lookup leaves the parent ChangeKey unset rather than
                ' failing the whole folder.
                Try
                    Folder.ParentFolderId.ChangeKey = EWSUtility.GetStoreItemChangeKey(ParentPd, "", Nothing, False)
                Catch ex As Exception
                End Try
            End If
        End If

        ' An empty FolderType keeps whatever FolderClass the object already had; the caller's
        ' default is "IPF.Note".
        If String.IsNullOrEmpty(FolderType) = False Then
            Folder.FolderClass = FolderType
        End If

        Folder.TotalCountSpecified = True
        Folder.TotalCount = NumMessages

        ' A negative NumChildren marks the child count as unknown, so it is omitted from the
        ' output; for example, -1 gives ChildFolderCountSpecified = False, while 0 is written as
        ' zero children.
        If NumChildren >= 0 Then
            Folder.ChildFolderCount = NumChildren
            Folder.ChildFolderCountSpecified = True
        Else
            Folder.ChildFolderCountSpecified = False
        End If
    End Sub

    ''' <summary>
    ''' Drops exactly one trailing backslash but keeps the root "\" intact: "A\B\" becomes "A\B",
    ''' "\" stays "\", "A\\" becomes "A\", and "" is returned unchanged.
    ''' </summary>
    Public Shared Function RemoveSuprlusTrailingSlash(ByVal sRelativePath As String) As String
        If (sRelativePath.Length > 1 And sRelativePath.EndsWith("\")) Then
            Return sRelativePath.Substring(0, sRelativePath.Length - 1)
        Else
            Return sRelativePath
        End If
    End Function

    ''' <remarks>
    ''' Root folder will have "\" as FolderRelativePath and "\" as FolderParentRelativePath
    ''' Inbox will have "\" as FolderRelativePath and "\" as FolderParentRelativePath
    ''' Folder "A" will have "A" as FolderRelativePath and "\" as FolderParentRelativePath
    ''' Folder "AB" will have "A\B" and "A" as FolderParentRelativePath
    ''' </remarks>
    Public Shared Function SetBaseFolderPropsFromRow(ByRef folder As CylaTia.Protocols.EWS.BaseFolderType, ByVal oRow As DataRow, ByVal sMailbox As String, ByVal sPostoffice As String, Optional ByVal RelativeFolderPathPrefix As String = "") As Boolean
        ' The result is always True; problems in the row show up as empty strings passed on to
        ' SetFolderBaseProps.
        SetBaseFolderPropsFromRow = True
        Dim RelativeFolderPath As String = String.Empty
        ' The Boolean result is ignored here, so a row whose path cannot be resolved goes through
        ' with an empty RelativeFolderPath.
        GetRelativePathFromRow(RelativeFolderPath, oRow, True, "", "")
        Dim relativeParentFolderPath As String = String.Empty

        ' The pre-encoded parent column is preferred; a missing column or any read error falls
        ' back to encoding the raw FolderParentRelativePath column.
        Try
            relativeParentFolderPath = StoreIndexUtility.GetRowString(oRow, "FolderParentRelativePathEncoded")
        Catch ex As Exception
            relativeParentFolderPath = String.Empty
        End Try

        If (String.IsNullOrEmpty(relativeParentFolderPath)) Then
            relativeParentFolderPath = Mailbox.RFC3501_EncodeMailbox(StoreIndexUtility.GetRowString(oRow, "FolderParentRelativePath"), True)
        End If
        ' The prefix has forward slashes turned into backslashes before joining. For example,
        ' prefix "X/" with parent "A" gives "X\A"; with an empty prefix and parent "\", the result
        ' stays "\".
        relativeParentFolderPath = RemoveSuprlusTrailingSlash(RelativeFolderPathPrefix.Replace("/", "\") + relativeParentFolderPath)

        RelativeFolderPath = RemoveSuprlusTrailingSlash(RelativeFolderPathPrefix.Replace("/", "\") + RelativeFolderPath)
        Dim FolderParentLastChangeKey As String = StoreIndexUtility.GetRowString(oRow, "FolderParentLastChangeKey")
        ' Column names read here: FolderName, FolderType, LastChangedKey,
        ' FolderParentLastChangeKey, NumMessages and NumChildren.
        SetFolderBaseProps(folder, sMailbox, sPostoffice, RelativeFolderPath, StoreIndexUtility.GetRowString(oRow, "FolderName"), relativeParentFolderPath, StoreIndexUtility.GetRowString(oRow, "FolderType"), StoreIndexUtility.GetRowString(oRow, "LastChangedKey"), FolderParentLastChangeKey, StoreIndexUtility.GetRowInteger(oRow, "NumMessages"), StoreIndexUtility.GetRowInteger(oRow, "NumChildren"))
    End Function

    ''' <summary>
    ''' Resolves the folder object kind from the row's FolderType and relative path; the path
    ''' lookup's success flag is not consulted.
    ''' </summary>
    Public Shared Function GetEWSFolderObjectType(oRow As DataRow, Postoffice As String, Mailbox As String) As EWSUtility.EWSFolderObjectType
        Dim RelativeFolderPath As String = String.Empty
        Dim bRes As Boolean = GetRelativePathFromRow(RelativeFolderPath, oRow, True, "", "")
        Return EWSUtility.GetEWSFolderObjectType(StoreIndexUtility.GetRowString(oRow, "FolderType"), RelativeFolderPath, Postoffice, Mailbox)
    End Function

    ''' <summary>
    ''' Builds a complete folder object for one index row. The class-specific object comes from
    ''' EWSUtility.CreateFolderObject. Unread counts are set for mail folders, then the common
    ''' properties come from the row, and last the distinguished folder type is set from the
    ''' normalized lowercase path.
    ''' </summary>
    Public Shared Function CreateFolderObject(ByVal oRow As DataRow, ByVal sMailbox As String, ByVal sPostoffice As String, Optional ByVal RelativeFolderPathPrefix As String = "") As CylaTia.Protocols.EWS.BaseFolderType
        Dim RelativeFolderPath As String = String.Empty
        Dim bRes As Boolean = GetRelativePathFromRow(RelativeFolderPath, oRow, True, "", "")

        CreateFolderObject = EWSUtility.CreateFolderObject(StoreIndexUtility.GetRowString(oRow, "FolderType"), RelativeFolderPath, sPostoffice, sMailbox)

        ' Only "IPF.Note" folders get unread counts; the narrowing assignment below relies on such
        ' objects being FolderType instances.
        If CreateFolderObject.FolderClass = "IPF.Note" Then
            Dim FolderObject As CylaTia.Protocols.EWS.FolderType = CreateFolderObject
            ' Cleared here; SetDistinguishedFolderType runs afterwards at the end of this
            ' function.
            FolderObject.DistinguishedFolderIdSpecified = False
            FolderObject.UnreadCount = StoreIndexUtility.GetRowInteger(oRow, "NumUnReadMessages")
            FolderObject.UnreadCountSpecified = True
        End If

        SetBaseFolderPropsFromRow(CreateFolderObject, oRow, sMailbox, sPostoffice, RelativeFolderPathPrefix)
        EWSUtility.SetDistinguishedFolderType(CreateFolderObject, EWSUtility.NormalizeRelativePath(RelativeFolderPathPrefix + RelativeFolderPath).ToLowerInvariant)
    End Function

    ''' <summary>
    ''' Returns the row's encoded relative path through sRelativePath. The ServerRelativeFolder
    ''' column is used as is and returns True without any check. Otherwise FolderRelativePath is
    ''' encoded, and with bCheckIfExists the store directory must exist. A missing directory returns
    ''' False but keeps the path. An exception returns False with an empty path.
    ''' </summary>
    Public Shared Function GetRelativePathFromRow(ByRef sRelativePath As String, ByVal oRow As DataRow, Optional ByVal bCheckIfExists As Boolean = True, Optional ByVal sMailbox As String = "", Optional ByVal sPostoffice As String = "") As Boolean
        GetRelativePathFromRow = True
        Try
            sRelativePath = String.Empty
            ' A missing column or read failure yields an empty string, which sends control to the
            ' fallback below.
            sRelativePath = StoreIndexUtility.GetRowString(oRow, "ServerRelativeFolder")
        Catch ex As Exception
            sRelativePath = String.Empty
        End Try

        If (String.IsNullOrEmpty(sRelativePath)) Then
            Try
                sRelativePath = Mailbox.RFC3501_EncodeMailbox(StoreIndexUtility.GetRowString(oRow, "FolderRelativePath"), True)

                'include check here otherwise some Outlook 2010 unexpected creation of folders are possible.                
                If (bCheckIfExists) Then
                    Dim PathDetails As New ItemPathDetailsType(sRelativePath, sMailbox, sPostoffice)
                    Dim sPath As String = PathDetails.GetStoreFolderPath(sRelativePath)
                    ' Uses the mailbox and postoffice given by the caller to locate the directory;
                    ' callers passing empty strings get whatever location ItemPathDetailsType
                    ' derives from them.
                    If System.IO.Directory.Exists(sPath) = False Then
                        GetRelativePathFromRow = False
                    End If
                End If
            Catch ex As Exception
                sRelativePath = String.Empty
                GetRelativePathFromRow = False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Attaches the requested extended properties to a folder. Exactly two property tags are given
    ''' fixed placeholder values; any other requested tag only raises DoAssert and is left out. When
    ''' ExtendedFields is Nothing, the folder's ExtendedProperty is left untouched.
    ''' </summary>
    Public Sub SetFolderExtendedFields(ByVal oBF As CylaTia.Protocols.EWS.BaseFolderType, ByVal CategorizedFields As EWSTypeWriter.CategorizedFieldList)
        If (CategorizedFields.ExtendedFields IsNot Nothing) Then
            Dim eps As List(Of CylaTia.Protocols.EWS.ExtendedPropertyType) = New List(Of CylaTia.Protocols.EWS.ExtendedPropertyType)
            For Each ExtendedField As CylaTia.Protocols.EWS.PathToExtendedFieldType In CategorizedFields.ExtendedFields
                Select Case ExtendedField.PropertyTag
                    Case "0xfff"
                        EWSUtility.AddExtendedPropertyTag(eps, ExtendedField.PropertyTag, CylaTia.Protocols.EWS.MapiPropertyTypeType.Binary, 1, False, CylaTia.Protocols.EWS.DistinguishedPropertySetType.Meeting)

                        DoAssert("Investigate SyncFolderHierarchy: 0xfff")
                    Case "0x10f4"
                        EWSUtility.AddExtendedPropertyTag(eps, ExtendedField.PropertyTag, CylaTia.Protocols.EWS.MapiPropertyTypeType.Boolean, False, False, CylaTia.Protocols.EWS.DistinguishedPropertySetType.Meeting)

                    Case Else
                        DoAssert("Investigate SyncFolderHierarchy: " & ExtendedField.PropertyTag)

                End Select
            Next
            ' Replaces the folder's extended properties; an empty request list produces an empty
            ' array rather than Nothing.
            oBF.ExtendedProperty = eps.ToArray
        End If
    End Sub

    ''' <summary>
    ''' Performs a full hierarchy sync for the mailbox in oSyncState. It lists the store folders
    ''' from the root and adds default Contacts, Calendar, Tasks and optional GAL folders. Each
    ''' folder is compared against the client's synced index to queue Create or Update changes, and
    ''' Delete changes are queued for orphaned ids. It then saves the folder map and sync state and
    ''' fills Response. It always returns True.
    ''' </summary>
    Public Function ProcessSyncRequest(ByRef oSyncState As EWSSyncState.FolderSyncState, ByRef UserAccess As CylaTiaUtility.ResourceUserAccess) As Boolean
        ProcessSyncRequest = True
        Dim MasterFolders As New List(Of CylaTia.Protocols.EWS.BaseFolderType)
        Dim oCursor As MailFolders = New MailFolders()

        ' Folders are listed from the root "\"; the DataSet is disposed at End Using, so all row
        ' work happens inside this block.
        Using dsResults As DataSet = oCursor.GetFolders(GetPostoffice, oSyncState.PathDetails.Mailbox, "", "\", True)
            Dim bHasContacts As Boolean = False
            Dim bHasCalendar As Boolean = False
            Dim bHasTasks As Boolean = False
            Dim bHasGal As Boolean = False

            ' The requested folder shape decides which extended fields SetFolderExtendedFields
            ' adds to each folder.
            Dim CategorizedFields As EWSTypeWriter.CategorizedFieldList = EWSTypeWriter.ShapeFolderFields(Me.Request.FolderShape)

            Dim ews_mbox As EWSMailbox = EWSOrganizationCollection.GetMailbox(EWSData.Organizations, GetPostoffice(), oSyncState.PathDetails.Mailbox, True)
            ' The mailbox's folder map is updated with every folder reported below and persisted
            ' by EWSFolders.Save near the end of the Using block.
            Dim EWSFolders As EWSFolderMap = ews_mbox.LoadFolderMap(True)

            For Each oRow As DataRow In dsResults.Tables(0).Rows
                Dim RelativeFolderPath As String = String.Empty
                ' Rows whose path cannot be resolved or whose store directory is missing are
                ' skipped and logged, so they never reach the client.
                Dim bRes As Boolean = GetRelativePathFromRow(RelativeFolderPath, oRow, True, oSyncState.PathDetails.Mailbox, GetPostoffice)
                If (bRes) Then
                    EWSFolders.AddFolderMap(RelativeFolderPath, True)

                    Dim oBaseFolderType As CylaTia.Protocols.EWS.BaseFolderType = CreateFolderObject(oRow, oSyncState.PathDetails.Mailbox, GetPostoffice, "")
                    EWSSOAPRequest.LogDebug("Info: Server reported folder: " & oBaseFolderType.DisplayName, oRequest.User, oRequest.RequestId, Nothing)
                    With oBaseFolderType
                        ' Every reported folder carries the same effective rights, taken from the
                        ' requesting user's access to the sync target.
                        EWSUtility.GetEffectiveRights(UserAccess, .EffectiveRights)
                    End With

                    MasterFolders.Add(oBaseFolderType)

                    ' Each flag latches: once a folder of that class is seen, later rows cannot
                    ' reset it. Comparison is on the lowercase class, so "IPF.Contact" and
                    ' "ipf.contact" both match.
                    If (bHasContacts = False) Then
                        bHasContacts = (oBaseFolderType.FolderClass.ToLowerInvariant = "ipf.contact")
                    End If
                    If (bHasCalendar = False) Then
                        bHasCalendar = (oBaseFolderType.FolderClass.ToLowerInvariant = "ipf.appointment")
                    End If
                    If (bHasTasks = False) Then
                        bHasTasks = (oBaseFolderType.FolderClass.ToLowerInvariant = "ipf.task")
                    End If
                    SetFolderExtendedFields(oBaseFolderType, CategorizedFields)
                Else

                    EWSSOAPRequest.LogDebug("Error: Folder Encoding/Integrity Problem", oRequest.User, oRequest.RequestId, Nothing)
                End If
            Next

            ' A missing Contacts folder is created on disk and in the folder index. If creation
            ' fails, the error is only logged and the folder is still reported to the client.
            If bHasContacts = False Then
                EWSSOAPRequest.LogDebug("Info: Creating Contacts Folder", oRequest.User, oRequest.RequestId, Nothing)

                Try
                    Dim PathDetails As New ItemPathDetailsType("\Contacts", oSyncState.PathDetails.Mailbox, GetPostoffice)
                    System.IO.Directory.CreateDirectory(PathDetails.GetStoreFolderPath)
                    CylaTia.Folders.MailFolder.AddToIndexFolder(ItemPathDetailsType.GetStoreUserRootPath(oSyncState.PathDetails.Mailbox, GetPostoffice), "Contacts")
                Catch ex As Exception
                    EWSSOAPRequest.LogDebug("Error: Unable to create Contacts folder: " & ex.Message, oRequest.User, oRequest.RequestId, Nothing)
                End Try

                ' The FolderType argument passed to SetFolderBaseProps sets FolderClass, so this
                ' object ends up with the class given there.
                Dim oBaseFolderType As CylaTia.Protocols.EWS.BaseFolderType = EWSUtility.CreateFolderObject("IPF.Contact", "\Contacts", GetPostoffice(), oSyncState.PathDetails.Mailbox)
                SetFolderBaseProps(oBaseFolderType, oSyncState.PathDetails.Mailbox, GetPostoffice, "\Contacts", "Contacts", "\", "IPF.Contact", "", "", 0, 0)
                EWSUtility.SetDistinguishedFolderType(oBaseFolderType, EWSUtility.NormalizeRelativePath("\Contacts").ToLowerInvariant)
                SetFolderExtendedFields(oBaseFolderType, CategorizedFields)
                MasterFolders.Add(oBaseFolderType)
                EWSFolders.AddFolderMap("\Contacts", True)
            End If
            If bHasCalendar = False Then
                EWSSOAPRequest.LogDebug("Info: Creating Calendar Folder", oRequest.User, oRequest.RequestId, Nothing)

                Try
                    Dim PathDetails As New ItemPathDetailsType("\Calendar", oSyncState.PathDetails.Mailbox, GetPostoffice)
                    System.IO.Directory.CreateDirectory(PathDetails.GetStoreFolderPath)
                    CylaTia.Folders.MailFolder.AddToIndexFolder(ItemPathDetailsType.GetStoreUserRootPath(oSyncState.PathDetails.Mailbox, GetPostoffice), "Calendar")
                Catch ex As Exception
                    EWSSOAPRequest.LogDebug("Error: Unable to create Calendar folder: " & ex.Message, oRequest.User, oRequest.RequestId, Nothing)
                End Try

                ' The object is created with "IPF.Calendar" but SetFolderBaseProps then sets
                ' FolderClass to "IPF.Appointment", the class the row check above looks for.
                Dim oBaseFolderType As CylaTia.Protocols.EWS.BaseFolderType = EWSUtility.CreateFolderObject("IPF.Calendar", "\Calendar", GetPostoffice(), oSyncState.PathDetails.Mailbox)
                SetFolderBaseProps(oBaseFolderType, oSyncState.PathDetails.Mailbox, GetPostoffice, "\Calendar", "Calendar", "\", "IPF.Appointment", "", "", 0, 0)
                SetFolderExtendedFields(oBaseFolderType, CategorizedFields)
                EWSUtility.SetDistinguishedFolderType(oBaseFolderType, EWSUtility.NormalizeRelativePath("\Calendar").ToLowerInvariant)
                MasterFolders.Add(oBaseFolderType)
                EWSFolders.AddFolderMap("\Calendar", True)
            End If
            If bHasTasks = False Then
                EWSSOAPRequest.LogDebug("Info: Creating Tasks Folder", oRequest.User, oRequest.RequestId, Nothing)

                Try
                    Dim PathDetails As New ItemPathDetailsType("\Tasks", oSyncState.PathDetails.Mailbox, GetPostoffice)
                    System.IO.Directory.CreateDirectory(PathDetails.GetStoreFolderPath)
                    CylaTia.Folders.MailFolder.AddToIndexFolder(ItemPathDetailsType.GetStoreUserRootPath(oSyncState.PathDetails.Mailbox, GetPostoffice), "Tasks")
                Catch ex As Exception
                    EWSSOAPRequest.LogDebug("Error: Unable to create Tasks folder: " & ex.Message, oRequest.User, oRequest.RequestId, Nothing)
                End Try

                Dim oBaseFolderType As CylaTia.Protocols.EWS.BaseFolderType = EWSUtility.CreateFolderObject("IPF.Task", "\Tasks", GetPostoffice(), oSyncState.PathDetails.Mailbox)
                SetFolderBaseProps(oBaseFolderType, oSyncState.PathDetails.Mailbox, GetPostoffice, "\Tasks", "Tasks", "\", "IPF.Task", "", "", 0, 0)
                SetFolderExtendedFields(oBaseFolderType, CategorizedFields)
                EWSUtility.SetDistinguishedFolderType(oBaseFolderType, EWSUtility.NormalizeRelativePath("\Tasks").ToLowerInvariant)
                MasterFolders.Add(oBaseFolderType)
                EWSFolders.AddFolderMap("\Tasks", True)
            End If

            ' No row sets bHasGal, so the configuration flag alone decides whether the GAL folder
            ' is reported. Unlike the other defaults, nothing is created on disk for it.
            If EWSConfig.GlobalAddressList.Value Then
                If bHasGal = False Then
                    Dim oBaseFolderType As CylaTia.Protocols.EWS.BaseFolderType = EWSUtility.CreateFolderObject("IPF.Contact.GalContacts", "$VCFROOT", GetPostoffice(), oSyncState.PathDetails.Mailbox)
                    SetFolderBaseProps(oBaseFolderType, oSyncState.PathDetails.Mailbox, GetPostoffice, "$VCFROOT", "GAL Contacts", "\", "IPF.Contact.GalContacts", "", "", 0, 0)
                    EWSUtility.SetDistinguishedFolderType(oBaseFolderType, EWSUtility.NormalizeRelativePath("$VCFROOT").ToLowerInvariant)
                    MasterFolders.Add(oBaseFolderType)
                    EWSFolders.AddFolderMap("$VCFROOT", True)
                End If
            End If

            ' Records each folder as a server item and queues a change only where the client
            ' differs. For example, an id absent from SyncedItemsIndex gives Create, and an id
            ' present with key "K1" while the server has "K2" gives Update. The same key gives no
            ' change.
            For Each Folder As CylaTia.Protocols.EWS.BaseFolderType In MasterFolders
                Dim change As CylaTia.Protocols.EWS.SyncFolderHierarchyCreateOrUpdateType = New CylaTia.Protocols.EWS.SyncFolderHierarchyCreateOrUpdateType()
                change.Item = Folder

                Dim itemId As CylaTia.Protocols.EWS.ItemIdType = New CylaTia.Protocols.EWS.ItemIdType()

                itemId.Id = change.Item.FolderId.Id
                itemId.ChangeKey = change.Item.FolderId.ChangeKey

                EWSSOAPRequest.LogDebug("oSyncState.AddServerItem:" & itemId.Id, oRequest.User, oRequest.RequestId, Nothing)
                oSyncState.AddServerItem(itemId)
                EWSSOAPRequest.LogDebug("oSyncState.SyncedItemsIndex: Count=" & oSyncState.SyncedItemsIndex.Count, oRequest.User, oRequest.RequestId, Nothing)

                ' If item already exists on client
                Dim iid As CylaTia.Protocols.EWS.ItemIdType = Nothing
                If (oSyncState.SyncedItemsIndex.TryGetValue(itemId.Id, iid)) Then
                    If (itemId.ChangeKey <> iid.ChangeKey) Then
                        itemsChoiceType1List.Add(CylaTia.Protocols.EWS.ItemsChoiceType1.Update)
                        ' The change and its kind are appended together so both lists keep equal
                        ' lengths for WriteHierarchyChangesType.
                        syncFolderHierarchyChanges.Add(change)
                    End If
                Else
                    EWSSOAPRequest.LogDebug("oSyncState.SyncedItemsIndex: Adding Item to Sync State: " & itemId.Id, oRequest.User, oRequest.RequestId, Nothing)
                    itemsChoiceType1List.Add(CylaTia.Protocols.EWS.ItemsChoiceType1.Create)
                    syncFolderHierarchyChanges.Add(change)
                End If

            Next 'Item
            ' For every FolderId in the Client's Hierarchy
            ' ===============================================================================
            ' If Item.FolderId is not found in the current list of Available Folders
            ' Then Add the folder to the list of Folders to delete from the client (Must Check Windows Mobile response)
            Dim FoldersToDelete As Dictionary(Of String, CylaTia.Protocols.EWS.ItemIdType) = New Dictionary(Of String, Global.CylaTia.Protocols.EWS.ItemIdType)

            ' A synced id becomes a Delete only when its store directory no longer exists and its
            ' parsed path context is Orphaned; other missing folders are only logged.
            For Each syncedItem As CylaTia.Protocols.EWS.ItemIdType In oSyncState.SyncedItems

                Dim PathDetails As New ItemPathDetailsType()
                PathDetails.Parse(syncedItem.Id, ItemPathDetailsType.PathObjectType.Folder)
                If System.IO.Directory.Exists(PathDetails.GetStoreFolderPath) = False Then
                    EWSSOAPRequest.LogDebug("ItemsToDelete (NoStoreFolder): " & PathDetails.RelativePath & ", FolderId=" & syncedItem.Id, oRequest.User, oRequest.RequestId, Nothing)
                    Try

                        If PathDetails.Context = ItemPathDetailsType.RelativePathContext.Orphaned Then
                            ' A repeated id makes Dictionary.Add throw; the empty Catch skips it,
                            ' so each id is deleted once.
                            FoldersToDelete.Add(syncedItem.Id, syncedItem)
                        End If
                    Catch ex As Exception

                    End Try
                End If
            Next


            ' Delete changes carry only the folder id, with no change key. The id is also dropped
            ' from the folder map and from SyncedItems, and failures in either removal are
            ' ignored.
            For Each delItemPair As KeyValuePair(Of String, CylaTia.Protocols.EWS.ItemIdType) In FoldersToDelete
                Dim delChange As CylaTia.Protocols.EWS.SyncFolderHierarchyDeleteType = New CylaTia.Protocols.EWS.SyncFolderHierarchyDeleteType()
                Dim folderId As CylaTia.Protocols.EWS.FolderIdType = New CylaTia.Protocols.EWS.FolderIdType()
                folderId.Id = delItemPair.Value.Id
                delChange.FolderId = folderId
                syncFolderHierarchyChanges.Add(delChange)
                itemsChoiceType1List.Add(CylaTia.Protocols.EWS.ItemsChoiceType1.Delete)

                ' And remove it from the synced items
                Try
                    Dim bResult As Boolean = EWSFolders.RemoveByKey(delItemPair.Key)

                    Try
                        oSyncState.SyncedItems.Remove(delItemPair.Value)
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try
            Next

            Try
                EWSSOAPRequest.LogDebug("Checking for orphaned Ids:" & oSyncState.PathDetails.RelativePath, oRequest.User, oRequest.RequestId, Nothing)
                ' Passing True deletes orphan.txt after reading, so each recorded id is sent as a
                ' Delete only once. These ids are not checked against the folders reported above.
                Dim oOrphanFolderIds() As String = GetOrphanedFolderIds(oSyncState.PathDetails, True)

                If (oOrphanFolderIds IsNot Nothing) Then
                    'Send Client folder Deletes
                    EWSSOAPRequest.LogDebug("Sending client folder deletions: " & oOrphanFolderIds.Count, oRequest.User, oRequest.RequestId, Nothing)

                    For Each orphanFolderId As String In oOrphanFolderIds
                        Dim delChange As CylaTia.Protocols.EWS.SyncFolderHierarchyDeleteType = New CylaTia.Protocols.EWS.SyncFolderHierarchyDeleteType()

                        Dim folderId As New CylaTia.Protocols.EWS.FolderIdType
                        folderId.Id = orphanFolderId
                        delChange.FolderId = folderId
                        syncFolderHierarchyChanges.Add(delChange)
                        itemsChoiceType1List.Add(CylaTia.Protocols.EWS.ItemsChoiceType1.Delete)
                    Next

                End If
            Catch ex As Exception

            End Try

            'Save Folder Map
            EWSFolders.Save((FoldersToDelete.Count > 0))
        End Using

        ' The client is now taken to hold exactly what the server just reported, and the next sync
        ' compares against that.
        oSyncState.SyncedItems = oSyncState.ServerItems

        ' If server changed require client to synchronize, push the latest sync state back to the client
        If (MasterFolders.Count > 0) Then
            LogActivity("Info: Generating new client sync key since server dispatched changes to client")
            oSyncState.UpdateSyncState("")
        End If

        oSyncState.Save(oRequest.User, True, True)

        If String.IsNullOrEmpty(oSyncState.ClientSyncState) Then
            DoAssert("Server should not send empty sync state to client - having generated changes")
        End If

        ' The whole hierarchy is sent in one response, so IncludesLastFolderInRange is always
        ' True.
        responseMessageType.SyncState = oSyncState.ClientSyncState
        responseMessageType.ResponseClass = CylaTia.Protocols.EWS.ResponseClassType.Success
        responseMessageType.ResponseCode = CylaTia.Protocols.EWS.ResponseCodeType.NoError
        responseMessageType.ResponseCodeSpecified = True
        responseMessageType.IncludesLastFolderInRange = True
        responseMessageType.IncludesLastFolderInRangeSpecified = True

        responseMessageType.Changes.Items = syncFolderHierarchyChanges.ToArray
        responseMessageType.Changes.ItemsElementName = itemsChoiceType1List.ToArray

        responseMessageTypeList.Add(responseMessageType)
        Response.ResponseMessages = New CylaTia.Protocols.EWS.ArrayOfResponseMessagesType
        Response.ResponseMessages.Items = responseMessageTypeList.ToArray
        itemsChoiceType4List.Add(CylaTia.Protocols.EWS.ItemsChoiceType4.SyncFolderHierarchyResponseMessage)
        Response.ResponseMessages.ItemsElementName = itemsChoiceType4List.ToArray

        Return ProcessSyncRequest
    End Function

    ''' <summary>
    ''' Orphaned ids are pending exactly when the orphan file exists; any error reading its location
    ''' counts as none.
    ''' </summary>
    Public Function HasOrphanedFolderIds(ByVal PathDetails As ItemPathDetailsType) As Boolean
        HasOrphanedFolderIds = False

        Try
            Dim OrphanPath As String = GetOrphanPath(PathDetails)
            Dim FileName As String = OrphanPath + "\" + "orphan.txt"
            HasOrphanedFolderIds = File.Exists(FileName)
        Catch ex As Exception
            HasOrphanedFolderIds = False
        End Try

    End Function
    ''' <summary>
    ''' Returns one folder id per line of orphan.txt, or Nothing when the file is absent or cannot
    ''' be read. With bDelete, a failed delete is ignored, so the same ids can be returned again
    ''' later.
    ''' </summary>
    Public Function GetOrphanedFolderIds(ByVal PathDetails As ItemPathDetailsType, Optional ByVal bDelete As Boolean = False) As String()

        GetOrphanedFolderIds = Nothing

        Try

            Dim OrphanPath As String = GetOrphanPath(PathDetails)
            Dim FileName As String = OrphanPath + "\" + "orphan.txt"

            If File.Exists(FileName) Then
                GetOrphanedFolderIds = File.ReadAllLines(FileName)
                If bDelete Then
                    Try
                        File.Delete(FileName)
                    Catch ex As Exception

                    End Try
                End If
            End If
        Catch ex As Exception
            GetOrphanedFolderIds = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Appends the folder id as one line of orphan.txt for a later sync to send as a Delete.
    ''' Nothing as the id writes nothing and returns True. Any failure, including an id that is not
    ''' a FolderIdType, returns False.
    ''' </summary>
    Public Shared Function RecordOrphanedCollection(ByVal PathDetails As ItemPathDetailsType, ByVal FolderId As CylaTia.Protocols.EWS.BaseFolderIdType) As Boolean
        RecordOrphanedCollection = True
        Try
            Dim OrphanPath As String = GetOrphanPath(PathDetails)

            Dim oFolderId As CylaTia.Protocols.EWS.FolderIdType = FolderId
            If Not (oFolderId Is Nothing) Then
                File.AppendAllText(OrphanPath + "\" + "orphan.txt", oFolderId.Id & Environment.NewLine)
            End If

        Catch ex As Exception
            RecordOrphanedCollection = False
        End Try
    End Function
    ''' <summary>
    ''' The orphan folder sits under the mailbox's sync root as "\_orphans". It is created on
    ''' demand, and a failed creation is ignored, so the path is still returned.
    ''' </summary>
    Public Shared Function GetOrphanPath(ByVal PathDetails As ItemPathDetailsType) As String
        GetOrphanPath = EWSSyncState.GetSyncRoot(PathDetails.Mailbox, PathDetails.Postoffice, True)
        Try
            GetOrphanPath = GetOrphanPath + "\_orphans"
            System.IO.Directory.CreateDirectory(GetOrphanPath)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Builds a success response that echoes the client's own sync state. The change lists are
    ''' still empty on this path, so Changes is written with no entries.
    ''' </summary>
    Public Function ProcessNoChangesSyncRequest() As Boolean
        ProcessNoChangesSyncRequest = True
        responseMessageType.SyncState = Request.SyncState
        responseMessageType.ResponseClass = CylaTia.Protocols.EWS.ResponseClassType.Success
        responseMessageType.ResponseCode = CylaTia.Protocols.EWS.ResponseCodeType.NoError
        responseMessageType.ResponseCodeSpecified = True
        responseMessageType.IncludesLastFolderInRange = True
        responseMessageType.IncludesLastFolderInRangeSpecified = True

        Response.ResponseMessages = New CylaTia.Protocols.EWS.ArrayOfResponseMessagesType

        ' Return the same sync state back to the client
        responseMessageType.SyncState = Request.SyncState
        responseMessageType.ResponseClass = CylaTia.Protocols.EWS.ResponseClassType.Success
        responseMessageType.ResponseCode = CylaTia.Protocols.EWS.ResponseCodeType.NoError
        responseMessageType.ResponseCodeSpecified = True
        responseMessageType.IncludesLastFolderInRange = True
        responseMessageType.IncludesLastFolderInRangeSpecified = True
        responseMessageType.Changes.Items = syncFolderHierarchyChanges.ToArray
        responseMessageType.Changes.ItemsElementName = itemsChoiceType1List.ToArray
        responseMessageTypeList.Add(responseMessageType)
        Response.ResponseMessages.Items = responseMessageTypeList.ToArray
        itemsChoiceType4List.Add(CylaTia.Protocols.EWS.ItemsChoiceType4.SyncFolderHierarchyResponseMessage)
        Response.ResponseMessages.ItemsElementName = itemsChoiceType4List.ToArray

    End Function

    ''' <summary>
    ''' Entry point from Execute; works from the Request field filled by ParseRequest. It validates
    ''' read access, resolves the sync state, chooses between a full and a no-change sync, and
    ''' without access builds an ErrorItemNotFound response.
    ''' </summary>
    Public Sub CylaTiaProcessRequest(ByVal folderRequest As CylaTia.Protocols.EWS.SyncFolderHierarchyType)
        ' Changes must exist before either sync path assigns its Items and ItemsElementName
        ' arrays.
        responseMessageType.Changes = New CylaTia.Protocols.EWS.SyncFolderHierarchyChangesType
        Response = New CylaTia.Protocols.EWS.SyncFolderHierarchyResponseType
        Response.ResponseMessages = New CylaTia.Protocols.EWS.ArrayOfResponseMessagesType

        Dim PathDetails As ItemPathDetailsType
        ' Without a SyncFolderId, access is checked against the root of the requesting user's own
        ' mailbox.
        If (Request.SyncFolderId IsNot Nothing) Then
            PathDetails = EWSUtility.GetItemPathDetailsFromFolderId(Request.SyncFolderId, oRequest.User)
        Else
            PathDetails = New ItemPathDetailsType With {.Postoffice = GetPostoffice, .Mailbox = GetMailbox, .RelativePath = ""}
        End If

        Dim UserAccess As New CylaTiaUtility.ResourceUserAccess(oRequest.User)
        UserAccess.ValidateAccess(PathDetails, False)

        If (UserAccess.HasAccess("R")) Then
            Dim oSyncState As EWSSyncState.FolderSyncState = Nothing
            Dim sessionid As String

            'Retail Client's Sync Key
            If Not (String.IsNullOrEmpty(Request.SyncState)) Then
                oSyncState = EWSSyncState.GetFolderSyncState(Request.SyncState, oRequest.User, oRequest.GetSessionId, False, "")

                If Not (oSyncState Is Nothing) Then
                    LogActivity("Client passed sync state of: " & Request.SyncState & " which was found in cache")
                    EWSSOAPRequest.LogDebug("Client passed valid sync state of: " & Request.SyncState, oRequest.User, oRequest.RequestId, Nothing)
                    oSyncState.ClientSyncKeyState = EWSSyncState.ClientSyncStateStatus.Matched
                Else
                    LogActivity(Request.SyncState & " has expired or was purged. Assuming new sync state")
                    oSyncState = New EWSSyncState.FolderSyncState()
                    oSyncState.SessionId = oRequest.GetSessionId
                    oSyncState.PathDetails = New ItemPathDetailsType With {.Postoffice = GetPostoffice, .Mailbox = UserAccess.ResourceUser.GetMailboxName, .RelativePath = ""}
                    oSyncState.ClientSyncKeyState = EWSSyncState.ClientSyncStateStatus.Mismatch
                    oSyncState.User = oRequest.User
                End If
            Else
                'Client FolderSync doesn't specify a SyncState. (usually first call only)
                LogActivity("Client passed no sync state - indicating full resync is required")
                EWSSOAPRequest.LogDebug("Client passed no sync state - indicating full resync is required", oRequest.User, oRequest.RequestId, Nothing)

                oSyncState = New EWSSyncState.FolderSyncState()
                oSyncState.SessionId = oRequest.GetSessionId
                oSyncState.PathDetails = New ItemPathDetailsType With {.Postoffice = UserAccess.ResourceUser.GetPostoffice, .Mailbox = UserAccess.ResourceUser.GetMailboxName, .RelativePath = ""}
                oSyncState.ClientSyncKeyState = EWSSyncState.ClientSyncStateStatus.Uninitialized
                oSyncState.User = oRequest.User
            End If

            ' When the store reports no hierarchy change key, the client's key is reused;
            ' otherwise a Base64 form of the current UTC time text is used, so the key is never
            ' left empty.
            CylaTiaUtility.GetStoreLastHierarchyChangeKey(oSyncState.CurrentStoreChangeKey, UserAccess.ResourceUser.GetMailboxName, UserAccess.ResourceUser.GetPostoffice)

            If String.IsNullOrEmpty(oSyncState.CurrentStoreChangeKey) Then
                If (String.IsNullOrEmpty(Request.SyncState) = False) Then
                    oSyncState.CurrentStoreChangeKey = Request.SyncState
                Else
                    oSyncState.CurrentStoreChangeKey = EWSUtility.EncodeTo64(Date.UtcNow.ToString(System.Globalization.CultureInfo.CurrentCulture))
                End If
            End If


            'OutLook 2003: Outlook 2003 POP3 User receiving a WebService SyncFolderHieararchy response using a FolderId=[InboxPath] - which yields No Response Message Error


            sessionid = oRequest.GetSessionId()
            ' Defaults to True; only the Matched branch can set it to False, and then only when
            ' the server reports no changes and no orphan file exists.
            Dim HasHierarchyChanges As Boolean = True

            Select Case oSyncState.ClientSyncKeyState
                Case EWSSyncState.ClientSyncStateStatus.Matched
                    'Matched, determine if we should check/sync for hierarchy changes
                    If oSyncState.ServerHasChanges() = False Then
                        HasHierarchyChanges = HasOrphanedFolderIds(oSyncState.PathDetails)
                        If (HasHierarchyChanges) Then
                            EWSSOAPRequest.LogDebug("Server Hierarchy Has Orphaned Folders", oRequest.User, oRequest.RequestId, Nothing)
                        Else
                            EWSSOAPRequest.LogDebug("Server Hierarchy Has No Changes", oRequest.User, oRequest.RequestId, Nothing)
                        End If
                    Else
                        EWSSOAPRequest.LogDebug("Server Hierarchy Changed Detected", oRequest.User, oRequest.RequestId, Nothing)
                    End If
                Case EWSSyncState.ClientSyncStateStatus.Mismatch
                    'Mismatched from last sync
                    oSyncState.SyncedItems.Clear()
                    ' The session id is used for sync state storage only if IsValidSessionId
                    ' accepts it; otherwise a new key is generated with no session.
                    If Me.IsValidSessionId(sessionid) Then
                        oSyncState.ClearSyncState(sessionid)
                        oSyncState.UpdateSyncState(sessionid)
                    Else
                        oSyncState.UpdateSyncState("")
                    End If
                Case EWSSyncState.ClientSyncStateStatus.Uninitialized
                    'Cleared
                    oSyncState.ClearCache()
                    oSyncState.SyncedItems.Clear()

                    If Me.IsValidSessionId(sessionid) Then
                        oSyncState.ClearSyncState(sessionid)
                        oSyncState.UpdateSyncState(sessionid)
                    Else
                        oSyncState.UpdateSyncState("")
                    End If
            End Select

            ' If none of the branches produced a client key, the inbound key is reused so the
            ' response never carries an empty SyncState.
            If String.IsNullOrEmpty(oSyncState.ClientSyncState) Then
                If String.IsNullOrEmpty(Request.SyncState) = False Then
                    oSyncState.ClientSyncState = Request.SyncState
                    EWSSOAPRequest.LogDebug("Warning: SyncKey Last Resort Recovery Enforced", oRequest.User, oRequest.RequestId, Nothing)
                    LogActivity("Warning: SyncKey Last Resort Recovery Enforced")
                End If
            End If

            If HasHierarchyChanges Then

                LogActivity("Folder Sync Changes detected. Inbound Key: " & EWSSOAPRequest.LogString(Request.SyncState) & ", New key is: " & EWSSOAPRequest.LogString(oSyncState.ClientSyncState))
                EWSSOAPRequest.LogDebug("Folder Sync Changes detected. Inbound Key: " & EWSSOAPRequest.LogString(Request.SyncState) & ", New key is: " & EWSSOAPRequest.LogString(oSyncState.ClientSyncState), oRequest.User, oRequest.RequestId, Nothing)

                ' The store key from this request is recorded as the one the full sync is based
                ' on.
                oSyncState.StoreSyncKey = oSyncState.CurrentStoreChangeKey
                ProcessSyncRequest(oSyncState, UserAccess)

            Else
                EWSSOAPRequest.LogDebug("No Changes Detected", oRequest.User, oRequest.RequestId, Nothing)
                ProcessNoChangesSyncRequest()
            End If

        Else
            'No Access
            EWSUtility.SetErrorResponseMessage(responseMessageType, CylaTia.Protocols.EWS.ResponseCodeType.ErrorItemNotFound, Nothing)
            Response.ResponseMessages = New CylaTia.Protocols.EWS.ArrayOfResponseMessagesType
            responseMessageTypeList.Add(responseMessageType)
            Response.ResponseMessages.Items = responseMessageTypeList.ToArray
            itemsChoiceType4List.Add(CylaTia.Protocols.EWS.ItemsChoiceType4.SyncFolderHierarchyResponseMessage)
            Response.ResponseMessages.ItemsElementName = itemsChoiceType4List.ToArray
        End If
    End Sub

    ''' <summary>
    ''' Accepts a session key shorter than 40 characters made only of letters and digits: "abc123"
    ''' passes, "abc-123" fails, and any 40-character key fails. An empty string passes because the
    ''' loop never runs.
    ''' </summary>
    Public Function IsValidSessionId(ByVal sSessionKey As String) As Boolean
        IsValidSessionId = True
        If (sSessionKey.Length < 40) Then
            For Each c As Char In sSessionKey
                If Char.IsLetterOrDigit(c) = False Then
                    IsValidSessionId = False
                    Exit For
                End If
            Next

        Else
            IsValidSessionId = False
        End If

    End Function

    ''' <summary>
    ''' Always returns True; the outcome, including access errors, is carried in Response.
    ''' </summary>
    Public Overrides Function Execute() As Boolean
        Execute = True

        CylaTiaProcessRequest(Request)

    End Function


    ''' <summary>
    ''' Rebuilds Request from the SOAP method node's children, matched by local name ignoring case.
    ''' FolderShape and SyncFolderId go through TypeParser and SyncState takes the element text. Any
    ''' other element raises DoAssert and is otherwise ignored.
    ''' </summary>
    Public Overrides Function ParseRequest() As Boolean
        ParseRequest = True

        Request = New CylaTia.Protocols.EWS.SyncFolderHierarchyType

        For Each m As XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case m.LocalName.ToLower
                Case "foldershape"
                    TypeParser.Parse(m, Request.FolderShape, oRequest.nm)
                Case "syncfolderid"
                    TypeParser.Parse(m, Request.SyncFolderId, oRequest.nm)
                Case "syncstate"
                    Request.SyncState = m.InnerText
                Case Else
                    DoAssert("warning")
            End Select
        Next
    End Function

    ''' <summary>
    ''' Writes the SOAP envelope with a SyncFolderHierarchyResponse holding one
    ''' SyncFolderHierarchyResponseMessage per stored message. If Items is Nothing, an empty
    ''' ResponseMessages element is written.
    ''' </summary>
    Public Overrides Function WriteResponse(ByRef xmlWriter As XmlWriter) As Boolean
        WriteResponse = True
        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)
        xmlWriter.WriteStartElement("m", "SyncFolderHierarchyResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")

        xmlWriter.WriteStartElement("m", "ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")

        If (Response.ResponseMessages.Items IsNot Nothing) Then
            For Each rm As CylaTia.Protocols.EWS.SyncFolderHierarchyResponseMessageType In Response.ResponseMessages.Items
                WriteHierarchyResponseType(xmlWriter, rm)
            Next
        End If

        xmlWriter.WriteEndElement() ' ResponseMessages
        xmlWriter.WriteEndElement() ' SyncFolderHierarchyResponse
        WriteBodyEnd(xmlWriter)
    End Function

    ''' <summary>
    ''' Writes the Changes element. Its children are written only when the change list and the kind
    ''' list have the same length; otherwise an empty Changes element is written. Create and Update
    ''' entries are written with the requested folder shape, and Delete entries are written with
    ''' only their id.
    ''' </summary>
    Public Sub WriteHierarchyChangesType(ByRef xmlWriter As XmlWriter, ByRef Changes As CylaTia.Protocols.EWS.SyncFolderHierarchyChangesType)
        xmlWriter.WriteStartElement("Changes", "http://schemas.microsoft.com/exchange/services/2006/messages")

        If Changes.Items.Length = Changes.ItemsElementName.Length Then
            For iCount As Integer = 0 To Changes.Items.Length - 1

                Select Case Changes.ItemsElementName(iCount)

                    Case CylaTia.Protocols.EWS.ItemsChoiceType1.Create
                        xmlWriter.WriteStartElement("Create", "http://schemas.microsoft.com/exchange/services/2006/types")
                        EWSTypeWriter.WriteType(xmlWriter, CType(Changes.Items(iCount), CylaTia.Protocols.EWS.SyncFolderHierarchyCreateOrUpdateType), Request.FolderShape)
                        xmlWriter.WriteEndElement()

                    Case CylaTia.Protocols.EWS.ItemsChoiceType1.Update
                        xmlWriter.WriteStartElement("Update", "http://schemas.microsoft.com/exchange/services/2006/types")
                        EWSTypeWriter.WriteType(xmlWriter, CType(Changes.Items(iCount), CylaTia.Protocols.EWS.SyncFolderHierarchyCreateOrUpdateType), Request.FolderShape)
                        xmlWriter.WriteEndElement()

                    Case CylaTia.Protocols.EWS.ItemsChoiceType1.Delete
                        xmlWriter.WriteStartElement("Delete", "http://schemas.microsoft.com/exchange/services/2006/types")
                        EWSTypeWriter.WriteType(xmlWriter, CType(Changes.Items(iCount), CylaTia.Protocols.EWS.SyncFolderHierarchyDeleteType))
                        xmlWriter.WriteEndElement()

                End Select
            Next

        End If

        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' For NoError, writes the ResponseClass attribute, ResponseCode, SyncState,
    ''' IncludesLastFolderInRange as lowercase "true" or "false", and the changes. Any other code is
    ''' written as error details instead. It always returns True.
    ''' </summary>
    Public Function WriteHierarchyResponseType(ByRef xmlWriter As XmlWriter, ByVal hierarchyResponse As CylaTia.Protocols.EWS.SyncFolderHierarchyResponseMessageType) As Boolean
        WriteHierarchyResponseType = True

        xmlWriter.WriteStartElement("m", "SyncFolderHierarchyResponseMessage", "http://schemas.microsoft.com/exchange/services/2006/messages")

        If hierarchyResponse.ResponseCode = CylaTia.Protocols.EWS.ResponseCodeType.NoError Then
            xmlWriter.WriteAttributeString("ResponseClass", hierarchyResponse.ResponseClass.ToString)
            xmlWriter.WriteElementString("ResponseCode", "http://schemas.microsoft.com/exchange/services/2006/messages", hierarchyResponse.ResponseCode.ToString)
            xmlWriter.WriteElementString("SyncState", "http://schemas.microsoft.com/exchange/services/2006/messages", hierarchyResponse.SyncState)
            xmlWriter.WriteElementString("IncludesLastFolderInRange", "http://schemas.microsoft.com/exchange/services/2006/messages", hierarchyResponse.IncludesLastFolderInRange.ToString.ToLowerInvariant)
            WriteHierarchyChangesType(xmlWriter, hierarchyResponse.Changes)

        Else

            EWSTypeWriter.WriteResponseMessageErrorDetails(xmlWriter, hierarchyResponse)
        End If

        xmlWriter.WriteEndElement() 'SyncFolderHierarchyResponseMessage

    End Function

    ''' <summary>
    ''' Passes the SOAP request to SOAPRequestProcessor.
    ''' </summary>
    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)

        MyBase.New(oSOAPRequest)
    End Sub


End Class
