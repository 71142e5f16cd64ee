' Converts between EWS distribution list items and CylaTia contact groups kept in each mailbox's
' \Contacts folder. Creating an item adds a group, takes its ListID as the item's file name and
' builds the EWS item id from that path. Updates walk the EWS change list and apply only display
' name and member changes to the stored group. Reads fetch the group and rebuild the EWS member
' list. Members travel as one-off entries packed into "X-CN=name:mailto:address" strings, which
' SetMembers writes and GetGroupMembers parses back.
#Region " Imports "

Imports CylaTia.Protocols.EWS

#End Region

Public Class EWSItemDistributionList

#Region " Create "

	Private Shared Sub SetMembers(ByRef item As DistributionListType, oContactGroup As CylaTia.MailboxContact.ContactGroup)

		Dim sMembers As String = String.Empty

		If Not (item.Members Is Nothing) Then

			For Each oMember As MemberType In item.Members

				If Not (oMember.Mailbox Is Nothing) AndAlso oMember.Mailbox.MailboxTypeSpecified = True Then
					Select Case oMember.Mailbox.MailboxType
						Case MailboxTypeType.OneOff
							If Not String.IsNullOrEmpty(sMembers) Then
								sMembers += ";"
							End If
							sMembers += "X-CN=" & oMember.Mailbox.Name & ":mailto:" & CylaTiaUtility.NormalizeEmailAddress(oMember.Mailbox.EmailAddress)
						Case MailboxTypeType.Mailbox
					End Select
				End If
			Next

			oContactGroup.SetMembers(sMembers, True)

		End If

	End Sub

	''' <summary>
	''' The group must be added before the item id is built, because GetEncodedPath uses
	''' pathDetails.FileName and that is set to the new group's ListID. If AddGroup returns Nothing,
	''' no members are written and the id is encoded from whatever FileName already held. The
	''' function always returns True.
	''' </summary>
	Public Shared Function CreateCylaTiaItem(ByRef item As DistributionListType, oStoreItem As StoreItem, ByRef pathDetails As ItemPathDetailsType) As Boolean
		Dim bResult As Boolean = True
		item.ItemClass = "IPM.DistList"

		Dim oContactGroup As CylaTia.MailboxContact.ContactGroup

		Dim sContactRelativeFolderPath As String = "\Contacts"

		Dim oContactGroups As New CylaTia.MailboxContact.ContactGroups
		oContactGroups.Postoffice = oStoreItem.Postoffice
		oContactGroups.UserName = oStoreItem.Mailbox
		oContactGroups.RelativeFolderPath = sContactRelativeFolderPath
		oContactGroup = oContactGroups.AddGroup(item.DisplayName)

		If Not IsNothing(oContactGroup) Then
			pathDetails.FileName = oContactGroup.ListID
			oContactGroup.Postoffice = oStoreItem.Postoffice
			oContactGroup.UserName = oStoreItem.Mailbox
			oContactGroup.RelativeFolderPath = "\Contacts"
			oContactGroup.ListID = oContactGroup.ListID

			SetMembers(item, oContactGroup)

		End If

		If item.ItemId Is Nothing Then
			item.ItemId = New ItemIdType
		End If
		item.ItemId.Id = pathDetails.GetEncodedPath(True, "")

		Return bResult
	End Function

	''' <summary>
	''' Only the single field named by FieldURI is applied. Any exception is swallowed and the
	''' result stays True. When item is Nothing, as on a field delete, a new empty list is used. Its
	''' DisplayName is empty and its Members is Nothing, so neither branch writes anything.
	''' </summary>
	Private Shared Function SetDistListUnindexedProperty(oStoreItem As StoreItem, sStoreItemId As String, PropertyItem As PathToUnindexedFieldType, item As ItemType) As Boolean

		If item Is Nothing Then
			item = New DistributionListType
		End If

		Dim bResult As Boolean = True

		Try

			Dim distList As DistributionListType = Nothing

			distList = TryCast(item, DistributionListType)
			If distList IsNot Nothing Then


				Dim bSetAll As Boolean = False
				bResult = True

				'Name
				If bSetAll Or PropertyItem.FieldURI = UnindexedFieldURIType.contactsDisplayName Then
					If Not String.IsNullOrEmpty(distList.DisplayName) Then
						' The name is MIME-header encoded as UTF-8 and written both to the store's
						' NAME property and to the group record, so both places hold the same
						' value.
						oStoreItem.SetProperty(sStoreItemId, "NAME", PriraTo.TransferEncoding.EncodeMIMEHeader(distList.DisplayName, "UTF-8", False, False), -1)
						Dim oContactGroups As New CylaTia.MailboxContact.ContactGroups
						oContactGroups.Postoffice = oStoreItem.Postoffice
						oContactGroups.UserName = oStoreItem.Mailbox
						oContactGroups.RelativeFolderPath = "\Contacts"
						oContactGroups.UpdateGroup(sStoreItemId, PriraTo.TransferEncoding.EncodeMIMEHeader(distList.DisplayName, "UTF-8", False, False), Nothing)

					End If
				End If

				'Distribution List Members
				If bSetAll Or PropertyItem.FieldURI = UnindexedFieldURIType.distributionlistMembers Then

					' A fresh group object is bound to the existing list by setting ListID to the
					' store item id, so SetMembers replaces the members of that stored group.
					Dim oContactGroup As New CylaTia.MailboxContact.ContactGroup
					oContactGroup.Postoffice = oStoreItem.Postoffice
					oContactGroup.UserName = oStoreItem.Mailbox
					oContactGroup.RelativeFolderPath = "\Contacts"
					oContactGroup.ListID = sStoreItemId
					SetMembers(distList, oContactGroup)

				End If


			End If
		Catch ex As Exception

		End Try
		Return bResult
	End Function

	''' <summary>
	''' Types are matched exactly with GetType() Is, so subclasses of the change or path types are
	''' not picked up. Indexed fields, extended fields and append changes are ignored. The per-field
	''' result is discarded, and the function always returns True.
	''' </summary>
	Public Shared Function UpdateCylaTiaItemProperties(
													 ByVal ItemChanges() As ChangeDescriptionType,
													 ByVal oStoreItem As StoreItem,
													 ByVal pathDetails As ItemPathDetailsType
												) As Boolean

		Dim bResult As Boolean = True

		Dim sDefaultItemClass As String = EWSUtility.GetDefaultItemClass(pathDetails)
		Dim sStoreItemId As String = pathDetails.FileName

		'Process each type of property update and assign according
		'to the item type we have like contact or calendar
		For Each desc As ItemChangeDescriptionType In ItemChanges
			' For each property in the current item... --> update the property with what is
			' specified.
			If desc.GetType() Is GetType(SetItemFieldType) Then
				Dim fld As SetItemFieldType = DirectCast(desc, SetItemFieldType)
				If desc.Item.GetType() Is GetType(PathToUnindexedFieldType) Then
					Dim prop As PathToUnindexedFieldType = DirectCast(desc.Item, PathToUnindexedFieldType)
					SetDistListUnindexedProperty(oStoreItem, sStoreItemId, prop, fld.Item1)
				ElseIf desc.Item.GetType() Is GetType(PathToIndexedFieldType) Then

				ElseIf desc.Item.GetType() Is GetType(PathToExtendedFieldType) Then

				End If

			ElseIf desc.GetType() Is GetType(DeleteItemFieldType) Then

				Dim fld As DeleteItemFieldType = DirectCast(desc, DeleteItemFieldType)
				If desc.Item.GetType() Is GetType(PathToUnindexedFieldType) Then
					Dim prop As PathToUnindexedFieldType = DirectCast(desc.Item, PathToUnindexedFieldType)
					SetDistListUnindexedProperty(oStoreItem, sStoreItemId, prop, Nothing)
				ElseIf desc.Item.GetType() Is GetType(PathToIndexedFieldType) Then

				ElseIf desc.Item.GetType() Is GetType(PathToExtendedFieldType) Then

				End If

			ElseIf desc.GetType() Is GetType(AppendToItemFieldType) Then
				'Not Implemented

			End If

		Next

		Return bResult
	End Function

#End Region

	''' <summary>
	''' The loop walks DVContactGroup.Table.Rows, the underlying table, so any filter or sort on the
	''' view does not apply. A row that throws, for example when casting a DBNull column to String,
	''' is skipped rather than ending the loop.
	''' </summary>
	Public Shared Function GetGroupMembers(oContactGroup As CylaTia.MailboxContact.ContactGroup, PathDetails As ItemPathDetailsType) As List(Of MemberType)
		Dim lstMembers As New List(Of MemberType)

		Dim DVContactGroup As DataView = oContactGroup.ListMembers("", 1)
		If DVContactGroup IsNot Nothing Then

			For Each tableRowContact As DataRow In DVContactGroup.Table.Rows
				Try

					Dim sContactId As String = CType(tableRowContact("ContactId"), String)

					Dim oMember As New CylaTia.Protocols.EWS.MemberType

					oMember.Mailbox = New EmailAddressType()
					oMember.Mailbox.RoutingType = "SMTP"
					If sContactId.StartsWith("X-CN=") Then

						Dim sResults() As String = sContactId.Split(New String() {":mailto:"}, StringSplitOptions.None)
						If sResults.Length = 2 Then
							oMember.Mailbox.EmailAddress = sResults(1)
							Try
								oMember.Mailbox.Name = sResults(0).Substring(5)
							Catch ex As Exception
								oMember.Mailbox.Name = "Blank"
							End Try
						End If

						oMember.Mailbox.OriginalDisplayName = oMember.Mailbox.Name

						oMember.Mailbox.MailboxTypeSpecified = True
						oMember.Mailbox.MailboxType = MailboxTypeType.OneOff
					Else

						' Any other id is treated as a contact in the same folder. The item id is
						' the caller's path cloned with the contact id as the file name, so
						' PathDetails itself is not changed.
						Dim pathContact As ItemPathDetailsType = PathDetails.GetClone
						pathContact.FileName = sContactId

						oMember.Mailbox.ItemId = New ItemIdType()
						oMember.Mailbox.ItemId.Id = pathContact.GetEncodedPath(True, "")

						oMember.Mailbox.MailboxType = MailboxTypeType.Contact
						oMember.Mailbox.MailboxTypeSpecified = True
						oMember.Mailbox.Name = CType(tableRowContact("FullName"), String)

						' When FullName is empty, Nickname is used as the display name.
						If String.IsNullOrEmpty(oMember.Mailbox.Name) Then
							oMember.Mailbox.Name = CType(tableRowContact("Nickname"), String)
						End If
						oMember.Mailbox.EmailAddress = CType(tableRowContact("Email"), String)

						oMember.Mailbox.OriginalDisplayName = oMember.Mailbox.Name
					End If

					lstMembers.Add(oMember)
				Catch ex As Exception

				End Try
			Next
		End If

		Return lstMembers
	End Function

	''' <summary>
	''' The display name falls back in order: the PR_GROUP_NAME property, then the NAME property,
	''' then the fetched group's GroupName. Subject and FileAs then mirror the chosen value.
	''' </summary>
	Public Shared Function SetItemProperties(ByRef item As DistributionListType, oStore As StoreItemBase, pathDetails As ItemPathDetailsType, itemShape As ItemResponseShapeType, bShowMailboxType As Boolean) As Boolean

		Dim bResult As Boolean = True

		item.ItemClass = "IPM.DistList"

		' The parent folder id is filled only when the caller has not already set one. It is
		' encoded with False, unlike the item ids, which use True.
		If item.ParentFolderId Is Nothing Then
			item.ParentFolderId = New FolderIdType
			item.ParentFolderId.Id = pathDetails.GetEncodedPath(False, "")
			item.ParentFolderId.ChangeKey = EWSUtility.GetStoreFolderChangeKey(pathDetails)
		End If
		item.LastModifiedTimeSpecified = True
		item.LastModifiedTime = EWSUtility.GetItemLastModifiedDateTime(pathDetails)
		item.ReminderIsSetSpecified = False

		item.Preview = Nothing

		Dim sStoreItemId As String = pathDetails.FileName

		'-----------------Set default/unindexed properties--------------
		item.DisplayName = CType(oStore.GetProperty(sStoreItemId, "PR_GROUP_NAME"), String)

		If String.IsNullOrEmpty(item.DisplayName) Then
			item.DisplayName = CType(oStore.GetProperty(sStoreItemId, "NAME"), String)
		End If

		Dim oContactGroup As New CylaTia.MailboxContact.ContactGroup
		oContactGroup.Postoffice = pathDetails.Postoffice
		oContactGroup.UserName = pathDetails.Mailbox
		' This read uses pathDetails.RelativePath, while the create and update paths always use
		' "\Contacts".
		oContactGroup.RelativeFolderPath = pathDetails.RelativePath
		oContactGroup.ListID = pathDetails.FileName
		oContactGroup.Fetch()

		If String.IsNullOrEmpty(item.DisplayName) Then
			item.DisplayName = oContactGroup.GroupName
		End If

		item.Subject = item.DisplayName

		item.FileAs = item.DisplayName


		item.Members = GetGroupMembers(oContactGroup, pathDetails).ToArray

		Return bResult
	End Function

End Class
