' Turns EWS note items into stored MIME message files and applies EWS property changes to existing
' store items. CreateCylaTiaItem sends an item through SerializeItem, which either decodes the
' client's own MIME content or builds a new MIME message with SetItemProperties. It then writes
' the text to the mailbox path and records an ITEM-ADD entry in the index cache.
' UpdateCylaTiaItemProperties dispatches each change, by the exact type of its field path, to the
' unindexed, indexed or extended setter.
Imports CylaTia.Administration
Imports CylaTia.Protocols.EWS
Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Services.Description
Imports System.Xml.Serialization
Imports System.IO
Imports System.Xml.Schema
Imports PriraTo.TransferEncoding
Imports CylaTia.MIME

Imports System.Web.HttpRequest



''' <summary>
'''  Contains the common features for the Exchange Web Services for items that are an IPM.Note type
''' </summary>
''' <remarks></remarks>
Public Class EWSItemNote

#Region "CreateEWSItemNote"

    ''' <summary>
    ''' A non-empty ItemClass is replaced with "IPM.Note", while a missing one stays Nothing. The
    ''' generated file name is written back into pathDetails, so the caller and the index entry both
    ''' see the same name. Returns False, after an assert, when serialization yields nothing or when
    ''' writing the file or the index update throws.
    ''' </summary>
    Public Shared Function CreateCylaTiaItem(ByRef item As EWS.ItemType, ByVal oStoreItem As StoreItem, ByRef pathDetails As ItemPathDetailsType) As Boolean


        If Not item.ItemClass Is Nothing Then
            item.ItemClass = "IPM.Note"
        End If

        Dim bResult As Boolean = True

        Dim sMessage As String
        ' A fresh GUID plus the ".MAI" extension gives each created item its own file name.
        Dim szFileName As String = StoreLibrary.getGUID() & ".MAI"
        pathDetails.FileName = szFileName

        sMessage = SerializeItem(item)

        If Not String.IsNullOrEmpty(sMessage) Then
            Try
                ' The write and the index update share one Try, so a failed write means no
                ' ITEM-ADD entry is recorded for the file.
                System.IO.File.WriteAllText(pathDetails.GetMessageFilePath, sMessage)

                Dim oFlags As CylaTiaUtility.Flags
                Dim sFlags As String = ""
                ' The flags are built from an empty string, so the index entry carries whatever an
                ' empty flag set serializes to.
                oFlags = New CylaTiaUtility.Flags(sFlags, " "c)
                modStore.UpdateIndexCache(pathDetails.Postoffice, pathDetails.Mailbox, "", pathDetails.RelativePath, "ITEM-ADD", pathDetails.FileName, oFlags.Serialize, "WEBMAIL")
            Catch ex As Exception
                bResult = False
                SOAPRequestProcessor.DoAssert("CreateItem Failed")
            End Try
        Else
            bResult = False
            SOAPRequestProcessor.DoAssert("CreateItem Failed (no content)")
        End If

        Return bResult

    End Function

#End Region

#Region "UpdateEWSItemNote"
    ''' <summary>
    ''' Delete changes pass Nothing as the item, which is then replaced by an empty ItemType. The
    ''' subject and body writes below therefore take that object's unset values. The result is True
    ''' in every case, because exceptions from the store are swallowed.
    ''' </summary>
    Private Shared Function SetUnindexedProperty(ByVal oStoreItem As StoreItem, sStoreItemId As String, ByVal PropertyItem As EWS.PathToUnindexedFieldType, ByVal item As EWS.ItemType) As Boolean

        Dim bResult As Boolean = True
        Dim bRequiresModfication As Boolean
        If item Is Nothing Then
            item = New EWS.ItemType
        End If

        bResult = True

        Try
            bRequiresModfication = False
            bResult = True

            'Then specific cases.
            If bRequiresModfication = True OrElse PropertyItem.FieldURI = UnindexedFieldURIType.itemSubject Then
                ' The subject is stored as an encoded MIME header using UTF-8, not as raw text.
                oStoreItem.SetProperty(sStoreItemId, "PR_SUBJECT", PriraTo.TransferEncoding.EncodeMIMEHeader(item.Subject, "UTF-8", False, False), -1)
            End If

            If bRequiresModfication = True OrElse PropertyItem.FieldURI = UnindexedFieldURIType.itemBody Then
                ' The body is handed to the shared EWSItemBase helper, so body storage matches the
                ' other item kinds.
                EWSItemBase.SetCylaTiaBodyProperty(oStoreItem, sStoreItemId, item.Body, True)
            End If


        Catch ex As Exception
        End Try


        Return bResult

    End Function


    ''' <summary>
    ''' UpdateCylaTiaItemProperties calls this for indexed field paths and ignores its True result.
    ''' </summary>
    Private Shared Function SetIndexedProperty(ByVal oStoreItem As StoreItem, sStoreItemId As String, ByVal PropertyItem As EWS.PathToIndexedFieldType, ByVal Item As EWS.ItemType) As Boolean

        Dim bResult As Boolean = True

        Try
            Select Case PropertyItem.FieldURI
            End Select
        Catch ex As Exception

        End Try

        Return bResult

    End Function


    ''' <summary>
    ''' Acts only on contact items that carry exactly one extended property; any other item falls
    ''' straight through to return True.
    ''' </summary>
    Public Shared Function SetExtendedProperty(ByVal oStoreItem As StoreItem, sStoreItemId As String, ByVal extendedPropertyField As EWS.PathToExtendedFieldType, ByVal Item As EWS.ItemType) As Boolean

        Dim bResult As Boolean = True

        If Not Item Is Nothing Then
            Dim itemAsContactItem As EWS.ContactItemType = Nothing
            itemAsContactItem = TryCast(Item, EWS.ContactItemType)
            If Not itemAsContactItem Is Nothing Then

                If Not itemAsContactItem.ExtendedProperty Is Nothing Then

                    If itemAsContactItem.ExtendedProperty.Count = 1 Then
                        Select Case extendedPropertyField.PropertyTag
                            Case Else

                        End Select
                    End If
                End If

            End If

        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Changes are matched with GetType Is, so only these exact classes are handled and derived
    ''' types are skipped. Set changes pass the new values from Item1, while delete changes pass
    ''' Nothing so the setter clears the field. The setters' results are not checked, so this
    ''' returns True for every input.
    ''' </summary>
    Public Shared Function UpdateCylaTiaItemProperties(ByVal ItemChanges() As EWS.ChangeDescriptionType, ByVal oStoreItem As StoreItem, pathDetails As ItemPathDetailsType) As Boolean
        Dim bResult As Boolean = True

        Dim sStoreItemID As String = pathDetails.FileName
        Dim sDefaultItemClass As String = EWSUtility.GetDefaultItemClass(pathDetails)

        For Each change As EWS.ItemChangeDescriptionType In ItemChanges
            If change.GetType() Is GetType(EWS.SetItemFieldType) Then
                Dim ChangeDescription As EWS.SetItemFieldType = DirectCast(change, EWS.SetItemFieldType)
                If change.Item.GetType Is GetType(EWS.PathToUnindexedFieldType) Then
                    SetUnindexedProperty(oStoreItem, sStoreItemID, DirectCast(change.Item, EWS.PathToUnindexedFieldType), ChangeDescription.Item1)

                ElseIf change.Item.GetType Is GetType(EWS.PathToIndexedFieldType) Then
                    SetIndexedProperty(oStoreItem, sStoreItemID, DirectCast(change.Item, EWS.PathToIndexedFieldType), ChangeDescription.Item1)

                ElseIf change.Item.GetType Is GetType(EWS.PathToExtendedFieldType) Then
                    SetExtendedProperty(oStoreItem, sStoreItemID, DirectCast(change.Item, EWS.PathToExtendedFieldType), ChangeDescription.Item1)
                End If
            ElseIf change.GetType() Is GetType(EWS.DeleteItemFieldType) Then
                Dim change1 As EWS.DeleteItemFieldType = DirectCast(change, EWS.DeleteItemFieldType)
                If change.Item.GetType Is GetType(EWS.PathToUnindexedFieldType) Then
                    SetUnindexedProperty(oStoreItem, sStoreItemID, DirectCast(change.Item, EWS.PathToUnindexedFieldType), Nothing)
                ElseIf change.Item.GetType Is GetType(EWS.PathToIndexedFieldType) Then
                    SetIndexedProperty(oStoreItem, sStoreItemID, DirectCast(change.Item, EWS.PathToIndexedFieldType), Nothing)

                ElseIf change.Item.GetType Is GetType(EWS.PathToExtendedFieldType) Then

                    SetExtendedProperty(oStoreItem, sStoreItemID, DirectCast(change.Item, EWS.PathToExtendedFieldType), Nothing)
                End If
            ElseIf change.GetType() Is GetType(EWS.AppendToItemFieldType) Then

            End If
        Next change
        Return bResult
    End Function
#End Region

#Region "Attachments"
    ''' <summary>
    ''' MIME content supplied by the client wins: it is decoded from base64 as UTF-8 and returned
    ''' unchanged. Otherwise a message is built from the item's fields. A null or empty MimeContent
    ''' value takes the build path.
    ''' </summary>
    Public Shared Function SerializeItem(ByRef item As ItemType, Optional ByVal bAddReceived As Boolean = False) As String
        Dim strResult As String = ""

        If Not item.MimeContent Is Nothing AndAlso Not String.IsNullOrEmpty(item.MimeContent.Value) Then
            strResult = EWSUtility.DecodeFrom64(item.MimeContent.Value, "UTF-8")
        Else
            Dim oMessage As New MIMEMessage
            SetItemProperties(oMessage, item)
            If bAddReceived Then
                ' Inserting at index 0 makes the Received header the first header in the message.
                ' It names the configured receiving IP, the local domain and the current time.
                oMessage.HeaderValues.Insert(0, New HeaderItem("Received", String.Concat("from (", EWSConfig.ReceivedIPAddress.Value, ") by ", Common.GetLocalDomainName(""), " with CylaTia EWS; ", Common.FormatMailTime(Now))))
            End If
            strResult = oMessage.SerialiseMessage(False, 0)
        End If

        Return strResult

    End Function

    ''' <summary>
    ''' Each call stamps a new UID and the current date, so building the same item twice produces
    ''' two distinct messages. Returns True whatever the input.
    ''' </summary>
    Public Shared Function SetItemProperties(ByRef oMessage As CylaTia.MIME.MIMEMessage, ByRef item As EWS.ItemType) As Boolean

        Dim bResult As Boolean = True

        'Body
        oMessage.Subject = item.Subject
        oMessage.UID = Guid.NewGuid()
        oMessage.SetDate(Now)

        ' Body takes precedence: TextBody is used only when Body is Nothing. Body types other than
        ' HTML or Text add no body at all.
        If Not item.Body Is Nothing Then

            Select Case item.Body.BodyType1
                Case EWS.BodyTypeType.HTML
                    oMessage.SetBodyHTML(item.Body.Value, False, "utf-8")

                Case EWS.BodyTypeType.Text
                    oMessage.SetBodyText(item.Body.Value, False, "utf-8")

            End Select
        Else
            If Not item.TextBody Is Nothing Then
                Select Case item.TextBody.BodyType1
                    Case EWS.BodyTypeType.HTML
                        oMessage.SetBodyHTML(item.TextBody.Value, False, "utf-8")

                    Case EWS.BodyTypeType.Text
                        oMessage.SetBodyText(item.TextBody.Value, False, "utf-8")

                End Select
            End If
        End If

        ' Attachments are added only when HasAttachments is True and the list exists. Only exact
        ' FileAttachmentType entries are included, and their Name is passed for both name
        ' arguments.
        If item.HasAttachments = True Then
            If Not item.Attachments Is Nothing Then
                For Each attachmentData As EWS.AttachmentType In item.Attachments
                    If attachmentData.GetType Is GetType(EWS.FileAttachmentType) Then
                        Dim attachment As EWS.FileAttachmentType = DirectCast(attachmentData, EWS.FileAttachmentType)
                        oMessage.AddAttachment(attachment.Content, attachment.Name, attachment.Name, attachment.ContentType)
                    End If
                Next
            End If
        End If

        Return bResult

    End Function

#End Region



End Class
