' Stores EWS folder synchronization state as XML files on disk, one directory per mailbox and
' folder, and reads it back on later sync requests. FolderSyncState holds two kinds of data. The
' serialized part is the store key, the previous and next client keys, the session id, the status
' and the synced item ids. The runtime-only part includes the user, the path details and the
' server item list. A typical cycle goes through TryGetFolderSyncState or GetFolderSyncState into
' Load, which resolves the file through GetSyncStatePath, deserializes it and rebuilds the index;
' the caller then calls UpdateSyncState to rotate keys and Save to write the new file. The shared
' helpers find a state file in a folder by session id or newest write time, and remove files that
' have aged out.
Imports CylaTia.Administration

Public Class EWSSyncState

	''' <summary>
	''' Returned by TryGetFolderSyncState: Found after a successful load, Orphaned when the folder's
	''' path context is orphaned, and Unspecified otherwise.
	''' </summary>
	Public Enum SyncStateStatus
		Unspecified
		Found
		Orphaned
		Missing
	End Enum

	''' <summary>
	''' Matched is given the value 3 explicitly, so Uninitialized is 0, Mismatch is 1, and 2 has no
	''' name.
	''' </summary>
	Public Enum ClientSyncStateStatus
		Uninitialized
		Mismatch
		Matched = 3
	End Enum

	Public Postoffice As String
	Public Mailbox As String

	' root for all sync state files
	' [ME]\EWS\[Postoffice]\[mailboxName]
	Public Shared Function GetSyncRoot(sMailbox As String, sPostoffice As String, Optional bCreate As Boolean = True) As String
		' Directory creation errors are swallowed, so the path string is returned even when the
		' folder could not be created.
		GetSyncRoot = Common.GetConfigRoot(sPostoffice) & "\EWS\" & sPostoffice & "\" & sMailbox
		If bCreate Then
			Try
				System.IO.Directory.CreateDirectory(GetSyncRoot)
			Catch ex As Exception
			End Try
		End If
	End Function

	''' <summary>
	''' Only the attribute and element mapped members reach the file. Every XmlIgnore field starts
	''' with its default after deserializing, which is why Load sets the user, path details, folder,
	''' client key and session again afterwards.
	''' </summary>
	<System.Xml.Serialization.XmlRoot("items", Namespace:="cylatia:ews:syncstate", DataType:="string", IsNullable:=True)>
	Public Class FolderSyncState
		''' <summary>
		''' Compared by ServerHasChanges against CurrentStoreChangeKey, which is never persisted and
		''' must be set by the caller for each request.
		''' </summary>
		<System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="LastStoreSyncKey")>
		Public StoreSyncKey As String
		<System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="PreviousClientSyncState")>
		Public PreviousClientSyncState As String
		<System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="NextClientSyncState")>
		Public NextClientSyncState As String
		<System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="SessionId")>
		Public SessionId As String = String.Empty
		<System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="Status")>
		Public Status As String = String.Empty

		<System.Xml.Serialization.XmlIgnore()>
		Public CurrentStoreChangeKey As String

		''' <summary>
		''' Persisted list, paired with SyncedItemsIndex keyed by item Id. The index is not
		''' serialized and is rebuilt by PopulateIndex after a load.
		''' </summary>
		<System.Xml.Serialization.XmlElementAttribute(ElementName:="item")>
		Public SyncedItems As New List(Of EWS.ItemIdType)
		<System.Xml.Serialization.XmlIgnore()>
		Public SyncedItemsIndex As New Dictionary(Of String, CylaTia.Protocols.EWS.ItemIdType)

		<System.Xml.Serialization.XmlIgnore()>
		Public PathDetails As ItemPathDetailsType
		<System.Xml.Serialization.XmlIgnore()>
		Public targetFolder As EWS.TargetFolderIdType
		<System.Xml.Serialization.XmlIgnore()>
		Public ClientSyncState As String = String.Empty
		<System.Xml.Serialization.XmlIgnore()>
		Public ServerItems As New List(Of EWS.ItemIdType)

		<System.Xml.Serialization.XmlIgnore()>
		Public ServerItemsIndex As New Dictionary(Of String, CylaTia.Protocols.EWS.ItemIdType)

		<System.Xml.Serialization.XmlIgnore()>
		Public ClientSyncKeyState As ClientSyncStateStatus
		<System.Xml.Serialization.XmlIgnore()>
		Public User As EWSUser

		''' <summary>
		''' The index add runs first, so a duplicate Id (or a Nothing item) throws before the list
		''' changes. The method then returns False with both collections untouched. AddSyncedItem
		''' below follows the same pattern.
		''' </summary>
		Public Function AddServerItem(NewItem As EWS.ItemIdType) As Boolean
			Try
				ServerItemsIndex.Add(NewItem.Id, NewItem)
				ServerItems.Add(NewItem)
				Return True
			Catch ex As Exception
				Return False
			End Try
		End Function
		Public Function AddSyncedItem(NewItem As EWS.ItemIdType) As Boolean
			Try
				SyncedItemsIndex.Add(NewItem.Id, NewItem)
				SyncedItems.Add(NewItem)
				Return True
			Catch ex As Exception
				Return False
			End Try
		End Function
		''' <summary>
		''' VB string equality treats Nothing and "" as equal, so with no stored key and no current
		''' key the result is False. With no stored key and a current key of "k1", the result is
		''' True.
		''' </summary>
		Public Function ServerHasChanges() As Boolean
			Try
				Return Not StoreSyncKey = CurrentStoreChangeKey
			Catch ex As Exception
				Return True
			End Try
		End Function

		''' <summary>
		''' Uses the dictionary when it holds entries. Otherwise it scans the list, which covers
		''' items placed in ServerItems directly without going through AddServerItem.
		''' </summary>
		Public Function ExistsOnServer(itemId As EWS.ItemIdType) As Boolean
			ExistsOnServer = False

			Dim item As EWS.ItemIdType = Nothing
			If ServerItemsIndex.Count > 0 Then
				Return ServerItemsIndex.TryGetValue(itemId.Id, item)
			Else
				For Each srvItem In ServerItems
					If srvItem.Id = itemId.Id Then
						ExistsOnServer = True
					End If
				Next
			End If
		End Function

		''' <summary>
		''' Returns Nothing when the Id is absent. The index is preferred when populated, as it is
		''' after Load runs PopulateIndex.
		''' </summary>
		Public Function GetSyncedItem(itemId As EWS.ItemIdType) As EWS.ItemIdType
			GetSyncedItem = Nothing

			If SyncedItemsIndex.Count > 0 Then
				SyncedItemsIndex.TryGetValue(itemId.Id, GetSyncedItem)
			Else
				For Each syncItem In SyncedItems
					If syncItem.Id = itemId.Id Then
						Return syncItem
					End If
				Next
			End If

		End Function

		''' <summary>
		''' For example, "abc" becomes "abc.xml", "ABC.XML" is returned unchanged because the check
		''' is case-insensitive, and Nothing or "" gives "".
		''' </summary>
		Public Shared Function GetSyncStateFileName(sSyncStateId As String) As String
			If Not String.IsNullOrEmpty(sSyncStateId) Then
				If sSyncStateId.ToLowerInvariant.EndsWith(".xml") Then
					Return sSyncStateId
				Else
					Return sSyncStateId & ".xml"
				End If
			Else
				Return ""
			End If
		End Function

		Public Function GetSyncStateFilePath(sFileName As String, Optional bCreate As Boolean = True) As String
			Return CombineWithinFolder(Me.GetSyncStateFolderPath(bCreate), GetSyncStateFileName(sFileName))
		End Function

		''' <summary>
		''' Returns the combined path only when its full form lies under the folder. For folder
		''' C:\s\f and name 1.xml resolving to C:\s\f\1.xml, the full path starts with "C:\s\f\" and
		''' is returned. A name resolving elsewhere, for example through ..\, yields Nothing. If
		''' either input is empty, the combined value is passed through unchecked.
		''' </summary>
		Private Shared Function CombineWithinFolder(sFolder As String, sFileName As String) As String
			Dim sPath As String = ItemPathDetailsType.AppendPhysicalFolderPath(sFolder, sFileName)
			If String.IsNullOrEmpty(sFolder) OrElse String.IsNullOrEmpty(sFileName) OrElse String.IsNullOrEmpty(sPath) Then
				Return sPath
			End If
			Try
				' Trailing separators are trimmed so that exactly one separator is appended before
				' the prefix test, which stops C:\s\fx from matching folder C:\s\f.
				Dim sBase As String = System.IO.Path.GetFullPath(sFolder).TrimEnd("\"c, "/"c)
				Dim sFull As String = System.IO.Path.GetFullPath(sPath)
				If sFull.StartsWith(sBase & System.IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
					Return sPath
				End If
			Catch ex As Exception
			End Try
			Return Nothing
		End Function

		''' <summary>
		''' Uses the file name already chosen in PathDetails, which Load, InitSyncState and
		''' UpdateSyncState keep pointed at the current client key.
		''' </summary>
		Public Function GetSyncStateFilePath(Optional bCreate As Boolean = True) As String
			Return GetSyncStateFilePath(PathDetails.FileName, bCreate)
		End Function

		''' <summary>
		''' Deletes every top-level .xml file in this folder's state directory, covering all key
		''' generations kept there. The result is always True, and delete failures propagate to the
		''' caller.
		''' </summary>
		Public Function ClearCache() As Boolean
			ClearCache = True
			For Each syncStateFile In System.IO.Directory.GetFiles(GetSyncStateFolderPath(True), "*.xml")
				System.IO.File.Delete(syncStateFile)
			Next
		End Function

		''' <summary>
		''' Comparisons are case-insensitive. A different postoffice always counts as delegate
		''' access; on the same postoffice, only a different mailbox does. With no user set, the
		''' result is False.
		''' </summary>
		Public Function IsDelegate() As Boolean
			IsDelegate = False
			If Not User Is Nothing Then
				If User.GetPostoffice.ToLower = PathDetails.Postoffice.ToLower Then
					Return User.GetMailboxName.ToLower <> PathDetails.Mailbox.ToLower
				Else
					Return True
				End If
			End If
		End Function

		''' <summary>
		''' Builds root\[SessionId]\[Shares$\[mailbox@po]]\encoded-relative-path\file. The session
		''' segment appears only when UseSessionSyncState is 1 and a session id is present. Returns
		''' Nothing when PathDetails has no mailbox.
		''' </summary>
		Public Shared Function GetSyncStatePath(ByRef syncState As CylaTia.Protocols.EWSSyncState.FolderSyncState, Optional bCreate As Boolean = True, Optional bAllowSeek As Boolean = False) As String
			Dim AccessUser = syncState.User

			' syncState could have: mailbox, postoffice, folder - but not necessarily user details.
			' syncstate file would be $root\$postoffice\$mailbox\$folder\$acoount

			If Not String.IsNullOrEmpty(syncState.PathDetails.Mailbox) Then
				If syncState.IsDelegate Then
					' Delegate state lives under the accessing user's own root. For example, user
					' alice on po1 opening bob on po2 gives ...\EWS\po1\alice\Shares$\[bob@po2].
					' If bob were on po1, the segment would be [bob] without the @ part.
					GetSyncStatePath = GetSyncRoot(syncState.User.GetMailboxName, syncState.User.GetPostoffice, bCreate)
					If EWSConfig.UseSessionSyncState.Value = 1 AndAlso Not String.IsNullOrEmpty(syncState.SessionId) Then
						GetSyncStatePath &= "\" & syncState.SessionId
					End If

					GetSyncStatePath &= "\Shares$\[" & syncState.PathDetails.Mailbox
					If syncState.User.GetPostoffice.ToLower <> syncState.PathDetails.Postoffice.ToLower Then
						GetSyncStatePath &= "@" & syncState.PathDetails.Postoffice
					End If
					GetSyncStatePath &= "]"
				Else
					GetSyncStatePath = GetSyncRoot(syncState.PathDetails.Mailbox, syncState.PathDetails.Postoffice, bCreate)
					If EWSConfig.UseSessionSyncState.Value = 1 AndAlso Not String.IsNullOrEmpty(syncState.SessionId) Then
						GetSyncStatePath &= "\" & syncState.SessionId
					End If
				End If
				If bCreate Then
					Try
						System.IO.Directory.CreateDirectory(GetSyncStatePath)
					Catch ex As Exception
					End Try
				End If

				' The folder's relative path is passed through EWSUtility.EncodeTo64 to form one
				' directory name per folder below the mailbox or share directory.
				GetSyncStatePath &= "\" & EWSUtility.EncodeTo64(syncState.PathDetails.RelativePath)
				If bCreate Then
					Try
						System.IO.Directory.CreateDirectory(GetSyncStatePath)
					Catch ex As Exception
					End Try
				End If

				' get file here if possible
				If bAllowSeek Then
					Dim syncStateFolderPath = syncState.GetSyncStateFolderPath
					If String.IsNullOrEmpty(syncState.PathDetails.FileName) Then
						syncState.PathDetails.FileName = EWSSyncState.GetSessionFolderSyncStateFile(syncStateFolderPath, syncState.SessionId)
						If String.IsNullOrEmpty(syncState.PathDetails.FileName) Then
							syncState.PathDetails.FileName = EWSSyncState.GetLastFolderSyncStateFile(syncStateFolderPath)
						End If
					End If
					If String.IsNullOrEmpty(syncState.PathDetails.FileName) Then
						syncState.PathDetails.FileName = GetSyncStateFileName("default")
					End If
				End If

				Return CombineWithinFolder(GetSyncStatePath, syncState.PathDetails.FileName)
			Else
				Return Nothing
			End If
		End Function

		''' <summary>
		''' Produces the same directory as GetSyncStatePath without a file name, except that the
		''' root is built from the user's mailbox name and the target's postoffice. User must be
		''' set, because its mailbox name is read first. Returns Nothing when that name is empty.
		''' </summary>
		Public Function GetSyncStateFolderPath(Optional bCreate As Boolean = True) As String
			Dim syncRoot As String = Nothing
			If Not String.IsNullOrEmpty(User.GetMailboxName) Then
				syncRoot = GetSyncRoot(User.GetMailboxName, PathDetails.Postoffice, bCreate)

				' <id>\Shares$\[<mailbox>@<PostOffice>]\relativepath
				' <id>\relative path
				If EWSConfig.UseSessionSyncState.Value = 1 AndAlso Not String.IsNullOrEmpty(SessionId) Then
					syncRoot &= "\" & SessionId
					If bCreate Then
						Try
							System.IO.Directory.CreateDirectory(syncRoot)
						Catch ex As Exception
						End Try
					End If
				End If

				If IsDelegate() Then
					syncRoot &= "\Shares$\[" & PathDetails.Mailbox
					If Not User Is Nothing AndAlso User.GetPostoffice.ToLower <> PathDetails.Postoffice.ToLower Then
						syncRoot &= "@" & PathDetails.Postoffice
					End If
					syncRoot &= "]"
				End If

				syncRoot &= "\" & EWSUtility.EncodeTo64(PathDetails.RelativePath)
				If bCreate Then
					Try
						System.IO.Directory.CreateDirectory(syncRoot)
					Catch ex As Exception
					End Try
				End If
			End If

			Return syncRoot
		End Function

		Public Function Exists() As Boolean
			' Resolving the path with bCreate True also creates the intermediate directories as a
			' side effect.
			Dim fileName As String = GetSyncStatePath(Me, True)
			Return System.IO.File.Exists(fileName)

		End Function

		''' <summary>
		''' The write time is refreshed only when it is more than 7 days old. A file last written 8
		''' days ago gets the current time and so stays well under the 30-day age used by
		''' PurgeSyncStateFiles. Any error gives False, while an unresolvable path still gives True.
		''' </summary>
		Public Shared Function TouchSyncState(ByRef syncState As FolderSyncState) As Boolean
			TouchSyncState = True
			Dim syncStatePath As String = FolderSyncState.GetSyncStatePath(syncState)
			If Not String.IsNullOrEmpty(syncStatePath) Then
				Try
					Dim dateNow As Date = Now.ToUniversalTime
					Dim fileDate = System.IO.File.GetLastWriteTimeUtc(syncStatePath)

					If (dateNow - fileDate).TotalDays > 7 Then
						System.IO.File.SetLastWriteTimeUtc(syncStatePath, dateNow)
					End If
				Catch ex As Exception
					TouchSyncState = False
				End Try
			End If
		End Function

		''' <summary>
		''' Returns True when the file was read, and also when bAllowSeek is set but no file exists,
		''' so paging can continue with fresh state. It returns False on a read failure, a missing
		''' file without seek, or missing path details. On success, oSyncState may be replaced by a
		''' newly deserialized object.
		''' </summary>
		Public Shared Function Load(targetFolder As EWS.TargetFolderIdType, sSyncState As String, ByRef oSyncState As FolderSyncState, oUser As EWSUser, SessionId As String, Optional bAllowSeek As Boolean = False, Optional sRequestId As String = "") As Boolean
			Load = True

			' The runtime fields are set on the incoming object first because GetSyncStatePath
			' reads User, SessionId and PathDetails from it to build the path.
			oSyncState.targetFolder = targetFolder
			oSyncState.ClientSyncState = sSyncState
			oSyncState.SessionId = SessionId
			oSyncState.User = oUser

			Dim oPathDetails As ItemPathDetailsType = oSyncState.PathDetails
			' When no target folder is given, the path details set by the caller (as in
			' GetFolderSyncState) are kept and used.
			If Not oSyncState.targetFolder Is Nothing Then
				oPathDetails = EWSUtility.GetItemPathDetailsFromFolderId(targetFolder, oUser)
				oSyncState.PathDetails = oPathDetails
			End If

			If Not oSyncState.PathDetails Is Nothing Then ' if we don't have sync state details, then we are trying to get sync state for host. in this case, we need to have set the path details manually
				' Without seeking, an empty client key has no file to name, so there is nothing to
				' load.
				If bAllowSeek OrElse Not String.IsNullOrEmpty(sSyncState) Then
					Dim sFileName As String = GetSyncStateFileName(sSyncState)
					oSyncState.PathDetails.FileName = sFileName
					Dim syncStatePath = GetSyncStatePath(oSyncState, True, bAllowSeek)
					sFileName = oSyncState.PathDetails.FileName

					If Not String.IsNullOrEmpty(sRequestId) Then
						EWSSOAPRequest.LogDebug("Sync State Path: " & syncStatePath, oUser, sRequestId, Nothing)
					End If

					If System.IO.File.Exists(syncStatePath) Then
						Dim objReader As System.IO.TextReader
						Dim xmlSerializer As New System.Xml.Serialization.XmlSerializer(GetType(FolderSyncState), "cylatia:ews:syncstate")

						objReader = Nothing
						Try
							objReader = New System.IO.StreamReader(syncStatePath)
							' This replaces the caller's object with the deserialized one. If
							' Deserialize throws, the assignment never happens and the caller
							' keeps the pre-filled object, with Load returning False.
							oSyncState = xmlSerializer.Deserialize(objReader)
							objReader.Close()
						Catch ex As Exception
							If Not objReader Is Nothing Then
								objReader.Close()
							End If
							Load = False
						Finally
							If Not objReader Is Nothing Then
								objReader.Dispose()
							End If
						End Try

						' The runtime fields are restored from the saved locals because the
						' deserialized object carries only the persisted attributes and items.
						oSyncState.PathDetails = oPathDetails
						oSyncState.targetFolder = targetFolder
						oSyncState.ClientSyncState = sSyncState
						oSyncState.SessionId = SessionId

						oSyncState.User = oUser

						' Rebuilds the index so that GetSyncedItem can use dictionary lookups, and
						' drops duplicate ids read from the file.
						PopulateIndex(oSyncState)
					Else

						If Not String.IsNullOrEmpty(sRequestId) Then
							EWSSOAPRequest.LogDebug("Sync State Path does not exist: " & syncStatePath, oUser, sRequestId, Nothing)
						End If

						If bAllowSeek Then
							' We have to allow this
							' If we don't seek - then we won't be able to continue enumerating (paging).
							' in which case we want to keep track of all items in the folder's store so that we can detect the delta state
							Load = True
							oSyncState.PathDetails = oPathDetails
							oSyncState.targetFolder = targetFolder
							oSyncState.ClientSyncState = sSyncState
							oSyncState.SessionId = SessionId
							oSyncState.User = oUser
						Else
							Load = False
						End If
					End If
				Else
					Load = False
					If Not String.IsNullOrEmpty(sRequestId) Then
						EWSSOAPRequest.LogDebug("Error: Impossible case, syncstate should be set", oUser, sRequestId, Nothing)
					End If
				End If
			Else
				Load = False
				If Not String.IsNullOrEmpty(sRequestId) Then
					EWSSOAPRequest.LogDebug("Error: If we want to get sync state for folder hierarchy, we need to manually have set the path details", oUser, sRequestId, Nothing)
				End If
			End If
		End Function

		''' <summary>
		''' Keeps the first item for each Id and removes later duplicates from SyncedItems. Any
		''' exception gives False, leaving the index partly filled.
		''' </summary>
		Public Shared Function PopulateIndex(ByRef oSyncState As CylaTia.Protocols.EWSSyncState.FolderSyncState) As Boolean
			Dim bResult As Boolean = True
			Try
				' check for duplicates
				Dim listToRemove As New List(Of CylaTia.Protocols.EWS.ItemIdType)
				For Each itemId In oSyncState.SyncedItems
					' write to index
					Dim indexItem As CylaTia.Protocols.EWS.ItemIdType = Nothing
					If oSyncState.SyncedItemsIndex.TryGetValue(itemId.Id, indexItem) Then
						' ignore, already exists
						listToRemove.Add(itemId)
					Else
						oSyncState.SyncedItemsIndex.Add(itemId.Id, itemId)
					End If
				Next

				' Removal happens after the first loop because a List cannot be changed while its
				' For Each runs.
				For Each itemId In listToRemove
					oSyncState.SyncedItems.Remove(itemId)
				Next
			Catch ex As Exception
				bResult = False
			End Try
			Return bResult
		End Function

		''' <summary>
		''' Path details are resolved only when missing, so details already set by Load are not
		''' overwritten. The file name comes from the ClientSyncState field, not from the sSyncState
		''' argument.
		''' </summary>
		Public Sub InitSyncState(targetFolder As EWS.TargetFolderIdType, oUser As EWSUser, Optional sSyncState As String = Nothing, Optional SessionId As String = Nothing)
			If Me.PathDetails Is Nothing Then
				Me.SessionId = SessionId
				Me.targetFolder = targetFolder
				Me.PathDetails = EWSUtility.GetItemPathDetailsFromFolderId(targetFolder, oUser)
			End If

			If Not Me.PathDetails Is Nothing AndAlso Not String.IsNullOrEmpty(Me.ClientSyncState) Then
				Me.PathDetails.FileName = Me.GetSyncStateFileName(ClientSyncState)
			End If
			User = oUser
		End Sub

		''' <summary>
		''' Deletes the file for the given key, or for PreviousClientSyncState when no key is
		''' passed. Errors, including a missing file, are ignored.
		''' </summary>
		Public Sub PurgePreviousSyncState(Optional sPreviousClientSyncState As String = "")
			Try
				If String.IsNullOrEmpty(sPreviousClientSyncState) Then
					sPreviousClientSyncState = PreviousClientSyncState
				End If
				If Not String.IsNullOrEmpty(sPreviousClientSyncState) Then
					System.IO.File.Delete(Me.GetSyncStateFilePath(sPreviousClientSyncState, True))
				End If
			Catch ex As Exception
			End Try
		End Sub
		''' <summary>
		''' The argument is not passed on, so this always purges by the PreviousClientSyncState
		''' field.
		''' </summary>
		Public Sub PurgeSyncState(Optional sPreviousStateKey As String = "")

			Dim bCanPurge As Boolean = True
			If bCanPurge Then
				Me.PurgePreviousSyncState()
			End If
		End Sub
		''' <summary>
		''' Without an explicit key, the new key is the current UTC time in round-trip "o" format
		''' with invariant culture, passed through EWSUtility.EncodeTo64, so the key text does not
		''' depend on the server's locale.
		''' </summary>
		Public Sub GenerateNextSyncStateKey(Optional sStateKey As String = "")
			If String.IsNullOrEmpty(sStateKey) Then
				NextClientSyncState = EWSUtility.EncodeTo64 _
				  (System.DateTime.UtcNow.ToString("o", System.Globalization.CultureInfo.InvariantCulture))
			Else
				NextClientSyncState = sStateKey
			End If

		End Sub
		''' <summary>
		''' Deletes the file for the given key in this folder's state directory. Failures are
		''' swallowed.
		''' </summary>
		Public Sub ClearSyncState(Optional sStateKey As String = "")
			Try
				System.IO.File.Delete(GetSyncStateFilePath(sStateKey, True))
			Catch ex As Exception
			End Try
		End Sub
		''' <summary>
		''' The order matters. With previous P and current C, this deletes P.xml, then sets previous
		''' to C, generates N, and makes N current with FileName N.xml. After Save, C.xml and N.xml
		''' remain, so a client still holding C can be served once more.
		''' </summary>
		Public Sub UpdateSyncState(Optional sStateKey As String = "")
			Me.PurgeSyncState(sStateKey)
			Me.PreviousClientSyncState = ClientSyncState
			Me.GenerateNextSyncStateKey(sStateKey)
			ClientSyncState = NextClientSyncState

			If Not Me.PathDetails Is Nothing AndAlso Not String.IsNullOrEmpty(Me.ClientSyncState) Then
				Me.PathDetails.FileName = Me.GetSyncStateFileName(ClientSyncState)
			End If
		End Sub
		''' <summary>
		''' Writes the state to the file named by PathDetails.FileName, resolving path details from
		''' targetFolder if they are missing. Returns True once a write succeeds, or False after ten
		''' failures.
		''' </summary>
		Public Function Save(oUser As EWSUser, Optional bForceSave As Boolean = True, Optional bClearCacheOnEmpty As Boolean = True) As Boolean

			Dim oAccessUser = Me.User

			If PathDetails Is Nothing Then
				Me.PathDetails = EWSUtility.GetItemPathDetailsFromFolderId(targetFolder, oUser)
			End If

			Dim syncStatePath As String = GetSyncStatePath(Me, True)
			Dim bSuccess As Boolean = False

			Dim maxAttempts As Integer = 10
			Dim count As Integer = 0

			' Failures such as a file locked by another request are retried up to 10 times with a
			' one-second pause, so the call can block for about ten seconds before returning
			' False.
			Do While Not bSuccess And count < maxAttempts
				Try
					' An empty item list can first delete every .xml file in the folder, including
					' the current one. It then forces a write, so the current key still has a file
					' afterwards.
					If SyncedItems.Count <= 0 Then
						' Trouble here is that if we don't save on a sync status, then when we do 'check this folder', 
						' we will get full folder contents synced. so clearing cache not good.
						If bClearCacheOnEmpty Then
							Me.ClearCache()
						End If
						bForceSave = True
					End If

					' Combined with the checks around it, every path ends in a write: a non-empty
					' list always writes, and an empty list has already forced bForceSave.
					If Not bForceSave AndAlso Me.Exists Then
						bForceSave = False
					Else
						bForceSave = True
					End If

					If SyncedItems.Count > 0 Or bForceSave Then
						Dim xmlSerializer As New System.Xml.Serialization.XmlSerializer(GetType(FolderSyncState), "cylatia:ews:syncstate")
						' StreamWriter overwrites any existing file at this path, replacing the
						' previous contents for this key.
						Using itemWriter As System.IO.TextWriter = New System.IO.StreamWriter(syncStatePath)
							xmlSerializer.Serialize(itemWriter, Me)
							itemWriter.Close()
						End Using
					End If

					bSuccess = True
				Catch ex As Exception
					bSuccess = False
				End Try
				If Not bSuccess Then
					System.Threading.Thread.Sleep(1000)
					count = count + 1
				End If
			Loop
			Save = bSuccess
		End Function

	End Class


	''' <summary>
	''' Loads host-level state with an empty relative path under the user's own mailbox. Returns
	''' Nothing for an empty key, because the function value is never assigned in that case, and
	''' also when the load fails and creation is not allowed.
	''' </summary>
	Public Shared Function GetFolderSyncState(sSyncState As String, oUser As EWSUser, SessionId As String, Optional bAllowCreation As Boolean = False, Optional sRequestId As String = "") As FolderSyncState
		If Not String.IsNullOrEmpty(sSyncState) Then
			GetFolderSyncState = New FolderSyncState

			' this call itself might have a sync state attached. for instance, delegate user 1
			' creates a folder, then user 2 (acting for user 1) needs to have sync state stored under user 2's identity in user 1's area.
			GetFolderSyncState.PathDetails = New ItemPathDetailsType() With {.Postoffice = oUser.GetPostoffice, .Mailbox = oUser.GetMailboxName, .RelativePath = ""}

			If FolderSyncState.Load(Nothing, sSyncState, GetFolderSyncState, oUser, SessionId, , sRequestId) Then
				GetFolderSyncState.ClientSyncState = sSyncState
				' Load may have swapped in a deserialized object that has no path details, so they
				' are rebuilt with the file name from the client key.
				GetFolderSyncState.PathDetails = New ItemPathDetailsType() With {.Postoffice = oUser.GetPostoffice, .Mailbox = oUser.GetMailboxName, .RelativePath = ""}
				GetFolderSyncState.PathDetails.FileName = FolderSyncState.GetSyncStateFileName(sSyncState)
				GetFolderSyncState.User = oUser
			Else
				If bAllowCreation Then
					If String.IsNullOrEmpty(sSyncState) Then
						sSyncState = "default"
					End If
					GetFolderSyncState.PathDetails = New ItemPathDetailsType() With {.Postoffice = oUser.GetPostoffice, .Mailbox = oUser.GetMailboxName, .RelativePath = ""}
					GetFolderSyncState.PathDetails.FileName = FolderSyncState.GetSyncStateFileName(sSyncState)
					GetFolderSyncState.User = oUser
				Else
					Return Nothing
				End If
			End If

		End If
	End Function

	''' <summary>
	''' Returns the bare file name (not the full path) of the first file whose opening lines contain
	''' SessionId="id". It returns an empty string when no session id is given or nothing matches.
	''' </summary>
	Public Shared Function GetSessionFolderSyncStateFile(sContainer As String, sSessionId As String) As String
		GetSessionFolderSyncStateFile = String.Empty
		If Not String.IsNullOrEmpty(sSessionId) Then
			GetSessionFolderSyncStateFile = ""

			Dim dir As New System.IO.DirectoryInfo(sContainer)
			If Not dir Is Nothing Then
				For Each fileItem As System.IO.FileInfo In dir.GetFiles()
					Dim sFirstLine As String = String.Empty

					Dim reader As System.IO.TextReader = System.IO.File.OpenText(fileItem.FullName)
					If Not reader Is Nothing Then
						Try
							' XmlSerializer writes the XML declaration on the first line and the
							' root element with its attributes on the next, so both lines are
							' joined before matching.
							Dim oneLine As String = reader.ReadLine
							If Not oneLine Is Nothing Then
								sFirstLine = oneLine
							End If
							oneLine = reader.ReadLine
							If Not oneLine Is Nothing Then
								sFirstLine = sFirstLine & oneLine
							End If
						Catch ex As Exception
						End Try
						reader.Close()
					End If

					If sFirstLine.Contains("SessionId=""" & sSessionId & """") Then
						GetSessionFolderSyncStateFile = fileItem.Name
						Exit For
					End If
				Next
			End If

		End If
	End Function

	''' <summary>
	''' Deletes files in the container whose last write was more than 30 days ago. Errors on single
	''' files are skipped, and only a failure to list the folder gives False.
	''' </summary>
	Public Shared Function PurgeSyncStateFiles(sContainer As String) As Boolean
		PurgeSyncStateFiles = True
		Try
			Dim dir As New System.IO.DirectoryInfo(sContainer)

			If Not dir Is Nothing Then
				Dim oldFile As System.IO.FileInfo = Nothing

				For Each fileItem As System.IO.FileInfo In dir.GetFiles()
					' CInt rounds the day count, so 30.6 days becomes 31 and the file is deleted,
					' while 30.4 becomes 30 and the file is kept.
					Dim diff As Integer = CInt((Now.ToUniversalTime - fileItem.LastWriteTimeUtc).TotalDays)
					If diff > 30 Then
						Try
							fileItem.Delete()
						Catch ex As Exception
						End Try
					End If
				Next
			End If
		Catch ex As Exception
			PurgeSyncStateFiles = False
		End Try
	End Function


	''' <summary>
	''' Returns the name of the most recently written file, or an empty string for an empty folder.
	''' </summary>
	Public Shared Function GetLastFolderSyncStateFile(sContainer As String) As String
		GetLastFolderSyncStateFile = ""

		Dim dir As New System.IO.DirectoryInfo(sContainer)
		If Not dir Is Nothing Then
			Dim oldFile As System.IO.FileInfo = Nothing

			For Each fileItem As System.IO.FileInfo In dir.GetFiles()
				' Using <= lets a later file with an equal timestamp win the tie.
				If oldFile Is Nothing OrElse oldFile.LastWriteTimeUtc <= fileItem.LastWriteTimeUtc Then
					oldFile = fileItem
				End If
			Next

			If Not oldFile Is Nothing Then
				GetLastFolderSyncStateFile = oldFile.Name
			End If

		End If
	End Function

	''' <summary>
	''' On success, SyncState holds the loaded (possibly replaced) object. On failure, SyncState is
	''' set to Nothing and the returned status tells an orphaned folder apart from an unspecified
	''' failure.
	''' </summary>
	Public Shared Function TryGetFolderSyncState(ByRef SyncState As FolderSyncState, targetFolder As EWS.TargetFolderIdType, sSyncState As String, oUser As EWSUser, SessionId As String, Optional bAllowSeek As Boolean = False, Optional sRequestId As String = "") As SyncStateStatus
		TryGetFolderSyncState = SyncStateStatus.Unspecified
		If SyncState Is Nothing Then
			SyncState = New FolderSyncState
		End If

		If EWSSyncState.FolderSyncState.Load(targetFolder, sSyncState, SyncState, oUser, SessionId, bAllowSeek, sRequestId) Then
			SyncState.ClientSyncState = sSyncState
			' After a successful load, PathDetails is already set, so InitSyncState only realigns
			' the file name with the client key and sets the user.
			SyncState.InitSyncState(targetFolder, oUser, sSyncState, SessionId)
			Return SyncStateStatus.Found
		Else
			If Not SyncState Is Nothing Then
				Select Case SyncState.PathDetails.Context
					Case ItemPathDetailsType.RelativePathContext.Orphaned
						TryGetFolderSyncState = SyncStateStatus.Orphaned
				End Select
			End If
			SyncState = Nothing
		End If
	End Function

End Class
