' Serializes Exchange Web Services item data into XML through an XmlWriter, one requested field at
' a time. The contact and message writers map a single unindexed field URI to at most one element
' in the types namespace. Helper functions keep only plain field paths and compare property tags
' written either as hex or as decimal. WriteBaseType drives a meeting message: it opens the item
' element, builds a CategorizedFieldList from the response shape, and writes each listed field. It
' then writes MIME content and the extended properties that pass the id, tag or name filter, and
' finally closes the element.
Imports System.Xml
Imports CylaTia.Protocols.EWS
Imports CylaTia.Administration
Imports CylaTia.Protocols.EWS.Enumerations
Imports System.Web
Imports System.Security.Cryptography
Imports PriraTo.DAVLIB
Imports PriraTo.DAVLIB.DAV
Imports System.Security.Cryptography.X509Certificates
Partial Public Class EWSTypeWriter

    ''' <summary>
    ''' Writes the one contact field named by itemShape.FieldURI; several URIs have an empty case
    ''' and produce no output.
    ''' </summary>
    Public Shared Function WriteContactProperties(ByVal xmlWriter As System.Xml.XmlWriter, ByVal item As CylaTia.Protocols.EWS.ContactItemType, ByVal itemShape As CylaTia.Protocols.EWS.PathToUnindexedFieldType) As Boolean
        ' This flag is never set to False here, so the function returns True for every URI,
        ' including ones with no case at all.
        Dim bWrotePropery As Boolean = True

        Select Case itemShape.FieldURI
            ' Empty cases such as this one match the URI but write nothing, which leaves the
            ' response without that element.
            Case UnindexedFieldURIType.contactsAlias
            Case UnindexedFieldURIType.contactsAssistantName
                WriteType(xmlWriter, item.AssistantName, "AssistantName", "http://schemas.microsoft.com/exchange/services/2006/types", False)
            Case UnindexedFieldURIType.contactsBirthday
                ' The Specified flag guards the value-type date, so an unset birthday is not
                ' emitted as a default date.
                If item.BirthdaySpecified Then WriteType(xmlWriter, item.Birthday, "Birthday", "", True)
            Case UnindexedFieldURIType.contactsBusinessHomePage
                WriteType(xmlWriter, item.BusinessHomePage, "BusinessHomePage", "http://schemas.microsoft.com/exchange/services/2006/types", False)
            Case UnindexedFieldURIType.contactsChildren
            Case UnindexedFieldURIType.contactsCompanies
            Case UnindexedFieldURIType.contactsCompanyName
                WriteType(xmlWriter, item.CompanyName, "CompanyName", "http://schemas.microsoft.com/exchange/services/2006/types", False)
            Case UnindexedFieldURIType.contactsCompleteName
                WriteType(xmlWriter, item.CompleteName, "CompleteName")
            Case UnindexedFieldURIType.contactsContactSource
                ' The enum is written as its member name, obtained through Enum.GetName, rather
                ' than as its numeric value.
                If item.ContactSourceSpecified Then WriteType(xmlWriter, [Enum].GetName(GetType(ContactSourceType), item.ContactSource), "ContactSource", "http://schemas.microsoft.com/exchange/services/2006/types", True)
            Case UnindexedFieldURIType.contactsCulture
                ' Culture is omitted entirely when it is Nothing or an empty string.
                If Not String.IsNullOrEmpty(item.Culture) Then WriteType(xmlWriter, item.Culture, "Culture", "http://schemas.microsoft.com/exchange/services/2006/types", True)
            Case UnindexedFieldURIType.contactsDepartment
                WriteType(xmlWriter, item.Department, "Department", "http://schemas.microsoft.com/exchange/services/2006/types", False)
            Case UnindexedFieldURIType.contactsDisplayName
                WriteType(xmlWriter, item.DisplayName, "DisplayName", "http://schemas.microsoft.com/exchange/services/2006/types", True)
            Case UnindexedFieldURIType.contactsDirectoryId
                WriteType(xmlWriter, item.DirectoryId, "DirectoryId", "http://schemas.microsoft.com/exchange/services/2006/types", True)
            Case UnindexedFieldURIType.contactsDirectReports
            Case UnindexedFieldURIType.contactsEmailAddresses
            Case UnindexedFieldURIType.contactsAbchEmailAddresses
            Case UnindexedFieldURIType.contactsFileAs
                WriteType(xmlWriter, item.FileAs, "FileAs", "http://schemas.microsoft.com/exchange/services/2006/types", True)
            Case UnindexedFieldURIType.contactsFileAsMapping
                If item.FileAsMappingSpecified Then WriteType(xmlWriter, [Enum].GetName(GetType(FileAsMappingType), item.FileAsMapping), "FileAsMapping", "http://schemas.microsoft.com/exchange/services/2006/types", True)
            Case UnindexedFieldURIType.contactsGeneration
            Case UnindexedFieldURIType.contactsGivenName
                WriteType(xmlWriter, item.GivenName, "GivenName", "http://schemas.microsoft.com/exchange/services/2006/types", False)
            Case UnindexedFieldURIType.contactsImAddresses
            Case UnindexedFieldURIType.contactsInitials
                WriteType(xmlWriter, item.Initials, "Initials", "http://schemas.microsoft.com/exchange/services/2006/types", False)
            Case UnindexedFieldURIType.contactsJobTitle
                WriteType(xmlWriter, item.JobTitle, "JobTitle", "http://schemas.microsoft.com/exchange/services/2006/types", False)
            Case UnindexedFieldURIType.contactsManager
                WriteType(xmlWriter, item.Manager, "Manager", "http://schemas.microsoft.com/exchange/services/2006/types", False)
            Case UnindexedFieldURIType.contactsManagerMailbox
            Case UnindexedFieldURIType.contactsMiddleName
                WriteType(xmlWriter, item.MiddleName, "MiddleName", "http://schemas.microsoft.com/exchange/services/2006/types", False)
            Case UnindexedFieldURIType.contactsMileage
            Case UnindexedFieldURIType.contactsMSExchangeCertificate
            Case UnindexedFieldURIType.contactsNickname
                WriteType(xmlWriter, item.Nickname, "Nickname", "http://schemas.microsoft.com/exchange/services/2006/types", False)
            Case UnindexedFieldURIType.contactsNotes
            Case UnindexedFieldURIType.contactsOfficeLocation
                WriteType(xmlWriter, item.OfficeLocation, "OfficeLocation", "http://schemas.microsoft.com/exchange/services/2006/types", False)
            Case UnindexedFieldURIType.contactsPhoneNumbers
            Case UnindexedFieldURIType.contactsPhoneticFullName
            Case UnindexedFieldURIType.contactsPhoneticFirstName
            Case UnindexedFieldURIType.contactsPhoneticLastName
            Case UnindexedFieldURIType.contactsPhoto
                ' Photo bytes are Base64-encoded and written directly with WriteElementString,
                ' bypassing the WriteType overloads.
                If item.Photo IsNot Nothing Then xmlWriter.WriteElementString("Photo", "http://schemas.microsoft.com/exchange/services/2006/types", Convert.ToBase64String(item.Photo))
            Case UnindexedFieldURIType.contactsPhysicalAddresses
            Case UnindexedFieldURIType.contactsPostalAddressIndex
                ' Like the other enum fields, this is written by name and only when its Specified
                ' flag is set.
                If item.PostalAddressIndexSpecified Then WriteType(xmlWriter, [Enum].GetName(GetType(PhysicalAddressIndexType), item.PostalAddressIndex), "PostalAddressIndex", "http://schemas.microsoft.com/exchange/services/2006/types", True)
            Case UnindexedFieldURIType.contactsProfession
                WriteType(xmlWriter, item.Profession, "Profession", "http://schemas.microsoft.com/exchange/services/2006/types", True)
            Case UnindexedFieldURIType.contactsSpouseName
                WriteType(xmlWriter, item.SpouseName, "SpouseName", "http://schemas.microsoft.com/exchange/services/2006/types", True)
            Case UnindexedFieldURIType.contactsSurname
                WriteType(xmlWriter, item.Surname, "Surname", "http://schemas.microsoft.com/exchange/services/2006/types", False)
            Case UnindexedFieldURIType.contactsWeddingAnniversary
                If item.WeddingAnniversarySpecified Then WriteType(xmlWriter, item.WeddingAnniversary, "WeddingAnniversary", "", True)
            Case UnindexedFieldURIType.contactsUserSMIMECertificate
            Case UnindexedFieldURIType.contactsHasPicture
            Case UnindexedFieldURIType.contactsAccountName
            Case UnindexedFieldURIType.contactsIsAutoUpdateDisabled
            Case UnindexedFieldURIType.contactsIsMessengerEnabled
            Case UnindexedFieldURIType.contactsComment
            Case UnindexedFieldURIType.contactsContactShortId
            Case UnindexedFieldURIType.contactsContactType
            Case UnindexedFieldURIType.contactsCreatedBy
            Case UnindexedFieldURIType.contactsGender
            Case UnindexedFieldURIType.contactsIsHidden
            Case UnindexedFieldURIType.contactsObjectId
            Case UnindexedFieldURIType.contactsPassportId
            Case UnindexedFieldURIType.contactsIsPrivate
            Case UnindexedFieldURIType.contactsSourceId
            Case UnindexedFieldURIType.contactsTrustLevel
            Case UnindexedFieldURIType.contactsUrls
            Case UnindexedFieldURIType.contactsCid
            Case UnindexedFieldURIType.contactsSkypeAuthCertificate
            Case UnindexedFieldURIType.contactsSkypeContext
            Case UnindexedFieldURIType.contactsSkypeId
            Case UnindexedFieldURIType.contactsXboxLiveTag
            Case UnindexedFieldURIType.contactsSkypeRelationship
            Case UnindexedFieldURIType.contactsYomiNickname
            Case UnindexedFieldURIType.contactsInviteFree
            Case UnindexedFieldURIType.contactsHidePresenceAndProfile
            Case UnindexedFieldURIType.contactsIsPendingOutbound
            Case UnindexedFieldURIType.contactsSupportGroupFeeds
            Case UnindexedFieldURIType.contactsUserTileHash
            Case UnindexedFieldURIType.contactsUnifiedInbox
            Case UnindexedFieldURIType.contactsMris
            Case UnindexedFieldURIType.contactsWlid
            Case UnindexedFieldURIType.contactsAbchContactId
            Case UnindexedFieldURIType.contactsNotInBirthdayCalendar
            Case UnindexedFieldURIType.contactsShellContactType
            Case UnindexedFieldURIType.contactsImMri
            Case UnindexedFieldURIType.contactsPresenceTrustLevel
            Case UnindexedFieldURIType.contactsOtherMri
            Case UnindexedFieldURIType.contactsProfileLastChanged
            Case UnindexedFieldURIType.contactsMobileIMEnabled
            Case UnindexedFieldURIType.contactsPartnerNetworkProfilePhotoUrl
            Case UnindexedFieldURIType.contactsPartnerNetworkThumbnailPhotoUrl
            Case UnindexedFieldURIType.contactsPersonId
            Case UnindexedFieldURIType.contactsConversationGuid
        End Select

        Return bWrotePropery
    End Function

    ''' <summary>
    ''' Writes the one message field named by itemShape.FieldURI and reports whether the URI was
    ''' recognised as a message field.
    ''' </summary>
    Public Shared Function WriteMessageProperties(ByVal xmlWriter As System.Xml.XmlWriter, ByVal item As CylaTia.Protocols.EWS.MessageType, ByVal itemShape As CylaTia.Protocols.EWS.PathToUnindexedFieldType) As Boolean
        ' Unlike the contact writer, this returns False through Case Else. Listed but empty cases,
        ' such as ConversationTopic, still return True while writing nothing.
        Dim bWrotePropery As Boolean = True
        Try
            Select Case itemShape.FieldURI
                Case UnindexedFieldURIType.messageBccRecipients
                    ' Recipient lists and mailbox fields use the overload that takes only an
                    ' element name.
                    WriteType(xmlWriter, item.BccRecipients, "BccRecipients")

                Case UnindexedFieldURIType.messageCcRecipients
                    WriteType(xmlWriter, item.CcRecipients, "CcRecipients")

                Case UnindexedFieldURIType.messageConversationIndex
                Case UnindexedFieldURIType.messageConversationTopic
                Case UnindexedFieldURIType.messageFrom
                    WriteType(xmlWriter, item.From, "From")

                Case UnindexedFieldURIType.messageInternetMessageId
                    WriteType(xmlWriter, item.InternetMessageId, "InternetMessageId", "http://schemas.microsoft.com/exchange/services/2006/types", True)

                Case UnindexedFieldURIType.messageIsRead
                    ' Booleans are converted to text by EWSUtility.BoolToString before they are
                    ' written as element content.
                    WriteType(xmlWriter, EWSUtility.BoolToString(item.IsRead), "IsRead", "http://schemas.microsoft.com/exchange/services/2006/types", True)

                Case UnindexedFieldURIType.messageIsReadReceiptRequested
                    WriteType(xmlWriter, EWSUtility.BoolToString(item.IsReadReceiptRequested), "IsReadReceiptRequested", "http://schemas.microsoft.com/exchange/services/2006/types", True)

                Case UnindexedFieldURIType.messageReceivedBy
                    WriteType(xmlWriter, item.ReceivedBy, "ReceivedBy")

                Case UnindexedFieldURIType.messageReceivedRepresenting
                    WriteType(xmlWriter, item.ReceivedRepresenting, "ReceivedRepresenting")

                Case UnindexedFieldURIType.messageReferences
                    WriteType(xmlWriter, item.References, "References", "http://schemas.microsoft.com/exchange/services/2006/types", True)

                Case UnindexedFieldURIType.messageReplyTo
                    WriteType(xmlWriter, item.ReplyTo, "ReplyTo")

                Case UnindexedFieldURIType.messageSender
                    WriteType(xmlWriter, item.Sender, "Sender")

                Case UnindexedFieldURIType.messageToRecipients
                    WriteType(xmlWriter, item.ToRecipients, "ToRecipients")


                ' Two item-level fields are also served here, through overloads that take no
                ' element name.
                Case UnindexedFieldURIType.itemInternetMessageHeaders
                    WriteType(xmlWriter, item.InternetMessageHeaders)

                Case UnindexedFieldURIType.itemEffectiveRights
                    WriteType(xmlWriter, item.EffectiveRights)

                Case Else
                    bWrotePropery = False
            End Select
        Catch ex As Exception
            ' Any failure is rethrown with the field URI and the item id in the message, keeping
            ' the original exception as the inner one.
            Throw New Exception("Property Error: " & itemShape.FieldURI.ToString & ",Id=" & item.ItemId.Id, ex)
        End Try
        Return bWrotePropery
    End Function

    ''' <summary>
    ''' Returns the unindexed and indexed field paths from a mixed array and drops every other path
    ''' kind, such as extended fields.
    ''' </summary>
    Public Shared Function GetFieldsExcludingExtended(ByVal additionalProperties() As BasePathToElementType) As Generic.List(Of CylaTia.Protocols.EWS.BasePathToElementType)
        ' A Nothing or empty input yields a new empty list, so callers never receive Nothing.
        If additionalProperties Is Nothing OrElse additionalProperties.Count = 0 Then Return New System.Collections.Generic.List(Of BasePathToElementType)

        Dim output As New System.Collections.Generic.List(Of CylaTia.Protocols.EWS.BasePathToElementType)

        For Each item As BasePathToElementType In additionalProperties
            ' The exact-type test with GetType Is means a subclass of either path type is dropped,
            ' not kept.
            If item.GetType Is GetType(PathToUnindexedFieldType) Then
                Dim uf As PathToUnindexedFieldType = DirectCast(item, PathToUnindexedFieldType)
                If uf IsNot Nothing Then output.Add(uf)

            ElseIf item.GetType Is GetType(PathToIndexedFieldType) Then
                Dim uf As PathToIndexedFieldType = DirectCast(item, PathToIndexedFieldType)
                If uf IsNot Nothing Then output.Add(uf)

            End If
        Next

        Return output

    End Function

    ''' <summary>
    ''' Normalises a property tag to lower-case "0x" hex form, so decimal and hex spellings of a tag
    ''' can be compared as text.
    ''' </summary>
    Public Shared Function GetTagAsHex(ByVal sTag1 As String) As String
        ' The prefix test is case-sensitive, so "0X1A" fails it and also fails to parse, and is
        ' returned unchanged.
        If sTag1.StartsWith("0x") Then Return sTag1.ToLowerInvariant
        Dim iTag As Integer = 0
        If Integer.TryParse(sTag1, iTag) Then
            ' Decimal input is padded to at least four hex digits. "26" becomes "0x001a", "4096"
            ' becomes "0x1000", and 70000 becomes "0x11170".
            Return "0x" & iTag.ToString("X4").ToLowerInvariant
        End If

        Return sTag1
    End Function

    ''' <summary>
    ''' Compares two property tags case-insensitively, converting the decimal one to hex when the
    ''' other is already hex.
    ''' </summary>
    Public Shared Function TagsMatch(ByVal sTag1 As String, ByVal sTag2 As String) As Boolean
        ' Lowercasing first lets an upper-case "0X" prefix reach the hex branches below.
        sTag1 = sTag1.ToLowerInvariant
        sTag2 = sTag2.ToLowerInvariant
        Try

            If sTag1.StartsWith("0x") Then
                ' Example: "0x001A" against "26" gives "0x001a" = "0x001a", a match. "0x1a"
                ' against "26" does not match, because the comparison is textual and the padding
                ' must agree.
                Return (sTag1.ToLowerInvariant = GetTagAsHex(sTag2))
            End If

            If sTag2.StartsWith("0x") Then
                Return (sTag2 = GetTagAsHex(sTag1))
            End If

            ' When neither tag is hex, the comparison is plain text equality of the lowered
            ' strings.
            Return (sTag2.Equals(sTag1))
        Catch ex As Exception
            ' Any exception inside the comparison counts as no match.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes the extended properties of an item. When a CategorizedFieldList is given, only those
    ''' matching one of its extended-field paths are written. The function always returns True.
    ''' </summary>
    Public Shared Function WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal oType As ExtendedPropertyType(), Optional ByRef CategorizedFields As CategorizedFieldList = Nothing) As Boolean
        Dim bWritten As Boolean = True
        If oType IsNot Nothing Then
            For Each itemExtended As ExtendedPropertyType In oType
                Dim bShouldWrite As Boolean = False
                Try

                    ' With no filter list supplied, every extended property on the item is
                    ' written.
                    If CategorizedFields IsNot Nothing Then
                        ' If a filter list exists but has no extended fields, bShouldWrite stays
                        ' False and nothing is written.
                        If CategorizedFields.ExtendedFields IsNot Nothing Then
                            For Each ef As PathToExtendedFieldType In CategorizedFields.ExtendedFields
                                ' Errors while testing one filter entry are swallowed, and the
                                ' loop moves on to the next entry.
                                Try

                                    ' Each entry is judged by the first criterion it carries:
                                    ' property id, then property tag, then property name. An entry
                                    ' with an id is never compared by tag or name.
                                    If ef.PropertyIdSpecified Then
                                        If ef.PropertyId <> itemExtended.ExtendedFieldURI.PropertyId Then Continue For
                                        bShouldWrite = True
                                        Exit For

                                    ElseIf Not String.IsNullOrEmpty(ef.PropertyTag) Then
                                        ' An item without a tag cannot match a tag-based entry, so
                                        ' that entry is skipped.
                                        If String.IsNullOrEmpty(itemExtended.ExtendedFieldURI.PropertyTag) Then Continue For
                                        If TagsMatch(ef.PropertyTag, itemExtended.ExtendedFieldURI.PropertyTag) Then
                                            bShouldWrite = True
                                            Exit For
                                        End If


                                    ElseIf Not String.IsNullOrEmpty(ef.PropertyName) AndAlso Not String.IsNullOrEmpty(itemExtended.ExtendedFieldURI.PropertyName) Then
                                        ' Names are compared case-insensitively, and only when
                                        ' both sides have a non-empty name.
                                        If ef.PropertyName.ToLowerInvariant = itemExtended.ExtendedFieldURI.PropertyName.ToLowerInvariant Then
                                            bShouldWrite = True
                                            Exit For
                                        End If
                                        Continue For


                                    End If
                                Catch ex As Exception
                                End Try
                            Next
                        End If
                    Else
                        bShouldWrite = True
                    End If
                Catch ex As Exception
                    ' A failure while reading the filter list suppresses this property instead of
                    ' aborting the remaining ones.
                    bShouldWrite = False
                End Try
                ' The first matching entry causes exactly one write, so a property matched by
                ' several entries is still written once.
                If bShouldWrite Then WriteType(xmlWriter, itemExtended)
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes a meeting message as a single element whose children follow the base shape, the
    ''' additional properties, the MIME flag and the extended-field filter.
    ''' </summary>
    Public Shared Function WriteBaseType(ByRef xmlWriter As System.Xml.XmlWriter, ByVal item As CylaTia.Protocols.EWS.MeetingMessageType, ByVal itemShape As CylaTia.Protocols.EWS.ItemResponseShapeType) As Boolean
        Dim bWrote As Boolean = True

        ' A missing shape is treated as IdOnly, so only the item id and any later extras are
        ' written.
        If itemShape Is Nothing Then
            itemShape = New ItemResponseShapeType()
            itemShape.BaseShape = DefaultShapeNamesType.IdOnly
        End If

        ' The element name is derived from the item's ItemClass by GetElementNameFromItemClass.
        ' The start element opened below must be closed by the WriteEndElement at the end.
        Dim sElement As String = GetElementNameFromItemClass(item.ItemClass, "Message")
        xmlWriter.WriteStartElement(sElement, "http://schemas.microsoft.com/exchange/services/2006/types")

        Dim cfl As New CategorizedFieldList
        ' The item id is ensured before the requested properties are loaded, so it is part of
        ' every shape.
        cfl.EnsureField(UnindexedFieldURIType.itemItemId)
        cfl.LoadFromBase(itemShape.AdditionalProperties)

        ' AllProperties adds the item, message, meeting and calendar field groups on top of any
        ' additional properties.
        If itemShape.BaseShape = DefaultShapeNamesType.AllProperties Then
            cfl.AddAllItemFields()
            cfl.AddAllMessageFields()
            cfl.AddAllMeetingFields()
            cfl.AddAllCalendarFields()
        ElseIf itemShape.BaseShape <> DefaultShapeNamesType.IdOnly Then
            ' Every shape other than IdOnly and AllProperties gets Subject. The Default shape
            ' additionally gets Attachments.
            cfl.EnsureField(UnindexedFieldURIType.itemSubject)
            If itemShape.BaseShape = DefaultShapeNamesType.Default Then
                cfl.EnsureField(UnindexedFieldURIType.itemAttachments)
            End If
        End If


        ' Each collected unindexed field is written in turn through the field-level WriteType
        ' overload.
        For Each itemShapeProp As PathToUnindexedFieldType In cfl.GetFieldURIList
            WriteType(xmlWriter, item, itemShapeProp)
        Next

        ' MIME content is written here only when it was not already among the listed fields, which
        ' avoids a second MimeContent element.
        If itemShape.IncludeMimeContent AndAlso Not cfl.FieldExists(UnindexedFieldURIType.itemMimeContent) Then WriteType(xmlWriter, item.MimeContent)

        ' Extended properties are written only when extended fields were requested. Passing cfl
        ' applies the id, tag or name filter above.
        If cfl.ExtendedFields IsNot Nothing AndAlso cfl.ExtendedFields.Count > 0 Then WriteType(xmlWriter, item.ExtendedProperty, cfl)

        ' This closes the element opened with WriteStartElement. Skipping it would leave the
        ' writer inside this item for whatever the caller writes next.
        xmlWriter.WriteEndElement()

        ' bWrote is never changed, so the function returns True.
        Return bWrote
    End Function
End Class
