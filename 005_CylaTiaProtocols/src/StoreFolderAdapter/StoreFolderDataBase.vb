' Reads the items of a mail store folder and turns each one into EWS item properties, item ids and
' change keys. Two back ends derive from an abstract base. One loads a DataView from the contacts,
' appointments, tasks or messages list that matches the folder type. The other loads the folder's
' XML index and walks its binary sort index. GetFolderItems must run first, because the other
' members read the source it loads; GetRows then wraps each source row in an ItemRow that reads
' values by name and falls back to a default. The base class's shared helpers read those rows to
' fill item fields, flags, dates and change keys.
Imports CylaTia.Store
Imports CylaTia.Protocols.EWS

Namespace StoreFolderAdapter
''' <summary>
''' Lets callers read one folder item's fields by name, whichever back end produced it; only one of
''' the two fields is set, depending on which SetItem overload ran.
''' </summary>
Friend Class ItemRow

    Private DataRow As System.Data.DataRow

    Private IndexItem As StoreIndex.XMLIndex.IndexItem

    ''' <summary>
    ''' Index mode: builds a fresh IndexItem from the record's elements within the index buffer
    ''' string. The result tells whether the record could be read, and
    ''' StoreFolderDataBaseXML.GetRows drops rows that return False.
    ''' </summary>
    Public Function SetItem(ByVal sElements As String, Record As StoreIndex.BinaryIndex.Record) As Boolean
        IndexItem = New StoreIndex.XMLIndex.IndexItem
        Dim bResult = IndexItem.GetRecordElements(sElements, Record)
        Return bResult
    End Function

    Public Sub SetItem(Item As DataRow)
        DataRow = Item
    End Sub

    ''' <summary>
    ''' In index mode the column name is first mapped with MapProviderProperty, so "Read Status"
    ''' looks up "READ" and "Subject" looks up "SUBJECT". A missing property yields DefaultValue,
    ''' and this path returns at once and never yields DBNull. In DataRow mode a DBNull value
    ''' becomes DefaultValue. Any exception, such as an unknown column or a row with neither field
    ''' set, also returns DefaultValue.
    ''' </summary>
    Public Function GetProperty(ByVal columnName As String, Optional ByVal DefaultValue As String = "") As Object
        Try
            Dim oItemPropVal As Object
            If IndexItem IsNot Nothing Then
                Dim sPropName As String = StoreFolderDataBaseXML.MapProviderProperty(columnName)
                Dim sValue As String = String.Empty
                If Not IndexItem.GetProperty(sPropName, sValue) Then
                    sValue = DefaultValue
                End If
                Return sValue
            Else
                oItemPropVal = DataRow(columnName)
            End If

            If IsDBNull(oItemPropVal) Then
                oItemPropVal = DefaultValue
            End If
            Return oItemPropVal
        Catch ex As Exception
            Return DefaultValue
        End Try
    End Function


    ''' <summary>
    ''' The indexer always passes an empty string as the default, so oRow("x") gives "" instead of
    ''' Nothing or DBNull for missing values.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal columnName As String) As Object
        Get
            Return GetProperty(columnName)
        End Get
    End Property

End Class

''' <summary>
''' DataView back end: GetFolderItems fills oDVItems from the list source that matches the folder
''' type, and Count, HasProperty, Sort and GetRows dereference it, so they throw until
''' GetFolderItems has run.
''' </summary>
Friend Class StoreFolderDataBaseDataView
    Inherits StoreFolderDataBase
    Public Sub New()
        MyBase.New()
    End Sub
    Private oDVItems As System.Data.DataView = Nothing

    ''' <summary>
    ''' Walks the rows of the table underlying the loaded view and wraps each one in a
    ''' DataRow-backed ItemRow.
    ''' </summary>
    Public Overrides Function GetRows() As List(Of ItemRow)
        Dim oRowItems As New List(Of ItemRow)
        For Each oRow As DataRow In oDVItems.Table.Rows
            Dim oItemRow As New ItemRow
            oItemRow.SetItem(oRow)
            oRowItems.Add(oItemRow)
        Next
        Return oRowItems
    End Function


    Public Overrides Function IsPopulated() As Boolean
        Return Not (oDVItems Is Nothing)
    End Function

    Public Overrides Function HasProperty(ByVal PropName As String) As Boolean
        Dim bHasProp As Boolean = False
        If oDVItems.Table.Columns.Contains(PropName) Then
            bHasProp = True
        End If
        Return bHasProp
    End Function

    ''' <summary>
    ''' Uses the name unchanged, exactly like the base helper; the XML back end's version maps the
    ''' name first.
    ''' </summary>
    Public Shared Function GetRowProp(ByVal oRow As ItemRow, ByVal sPropName As String, Optional ByVal sDefault As String = Nothing) As String
        Try
            Dim sprop As String = sPropName
            If Not IsDBNull(oRow(sprop)) Then
                Return CType(oRow(sprop), String)
            Else
                Return sDefault
            End If
        Catch ex As Exception
            Return sDefault
        End Try
    End Function

    ''' <summary>
    ''' Sets the view's sort expression, for example "Subject ASC".
    ''' </summary>
    Public Overrides Sub Sort(ByVal sOrder As String)
        oDVItems.Sort = sOrder
    End Sub

    Public Overrides Function Count() As Integer
        Return oDVItems.Table.Rows.Count
    End Function

    ''' <summary>
    ''' Resolves the container type from the relative path and stores it on LocationDetails, then
    ''' asks the matching list source for a DataView. Returns True whenever it completes; a failing
    ''' list source surfaces as an exception.
    ''' </summary>
    Public Overrides Function GetFolderItems(ByVal LocationDetails As ItemPathDetailsType) As Boolean
        LocationDetails.ContainerObjectType = EWSUtility.GetFolderObjectTypeFromRelativePath(LocationDetails.RelativePath, LocationDetails.Postoffice, LocationDetails.Mailbox)
        Select Case LocationDetails.ContainerObjectType
            Case EWSUtility.EWSFolderObjectType.Contacts
                Dim objContactsDV As New CylaTia.MailboxContact.ContactsEx
                objContactsDV.Postoffice = LocationDetails.Postoffice
                objContactsDV.UserName = LocationDetails.Mailbox
                ' Store paths use backslashes, so "$X/Y" becomes "$X\Y", and the next step
                ' prefixes a backslash to give "\$X\Y".
                objContactsDV.RelativeFolderPath = LocationDetails.RelativePath.Replace("/", "\")
                If objContactsDV.RelativeFolderPath.StartsWith("$") Then
                    objContactsDV.RelativeFolderPath = objContactsDV.RelativeFolderPath.Insert(0, "\")
                End If
                objContactsDV.GroupMode = 1
                oDVItems = objContactsDV.ListContacts(False)
            Case EWSUtility.EWSFolderObjectType.Calendar
                Dim objAppointmentsDV As New AppointmentItems
                objAppointmentsDV.Postoffice = LocationDetails.Postoffice
                objAppointmentsDV.Mailbox = LocationDetails.Mailbox
                ' An empty relative path falls back to the "Calendar" folder; the contacts and
                ' tasks branches have no such fallback and call Replace directly, which throws on
                ' Nothing.
                If Not String.IsNullOrEmpty(LocationDetails.RelativePath) Then
                    objAppointmentsDV.RelativeFolderPath = LocationDetails.RelativePath.Replace("/", "\")
                Else
                    objAppointmentsDV.RelativeFolderPath = "Calendar"
                End If
                oDVItems = objAppointmentsDV.ListAppointments(0L, -1L, #1/1/1970#, 0L, #1/1/1970#, #1/1/1970#)
            Case EWSUtility.EWSFolderObjectType.Tasks
                Dim objTaskListDV As New CylaTia.MailboxTaskList.TaskList
                objTaskListDV.Postoffice = LocationDetails.Postoffice
                objTaskListDV.UserName = LocationDetails.Mailbox
                objTaskListDV.RelativeFolderPath = LocationDetails.RelativePath.Replace("/", "\")
                oDVItems = objTaskListDV.ListTasks(0)
            Case Else
                Dim objMailMessagesDV As New CylaTia.Messages.MailMessages
                objMailMessagesDV.Postoffice = LocationDetails.Postoffice
                objMailMessagesDV.UserName = LocationDetails.Mailbox
                ' Unlike the other branches, the path comes from ReplacePathSymbols applied to the
                ' whole LocationDetails, not from a plain slash replacement.
                objMailMessagesDV.RelativeFolderPath = EWSUtility.ReplacePathSymbols(LocationDetails)
                oDVItems = objMailMessagesDV.ListMessages("", "")
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Disposes the view loaded by GetFolderItems and does nothing when none was loaded.
    ''' </summary>
    Public Sub Cleanup()
        If oDVItems IsNot Nothing Then oDVItems.Dispose()
    End Sub

End Class

''' <summary>
''' XML index back end: GetFolderItems loads the folder's XMLIndex, and rows come from its binary
''' sort index, with each record decoded into an index-backed ItemRow.
''' </summary>
Friend Class StoreFolderDataBaseXML
    Inherits StoreFolderDataBase

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Set only when a Load succeeds; Count and GetRows dereference it, so they throw until
    ''' GetFolderItems has loaded an index.
    ''' </summary>
    Private IndexReader As StoreIndex.XMLIndex = Nothing

    ''' <summary>
    ''' Translates caller column names into index property names. Three names have special mappings
    ''' and any other is upper-cased, so "Subject" becomes "SUBJECT". The result is always upper
    ''' case and none of the special inputs is, so mapping twice gives the same name, as in
    ''' "MessageID" to "ID" to "ID". A Nothing name throws in ToUpperInvariant.
    ''' </summary>
    Public Shared Function MapProviderProperty(ByVal sPropName As String) As String
        Select Case sPropName
            Case "MessageID"
                Return "ID"
            Case "Read Status"
                Return "READ"
            Case "Flags Status"
                Return "FLAGSTATUS"
            Case Else
                Return sPropName.ToUpperInvariant()
        End Select
    End Function

    ''' <summary>
    ''' Maps the name before indexing the row; ItemRow maps index rows again, which changes nothing
    ''' because the mapping is idempotent.
    ''' </summary>
    Public Shared Function GetRowProp(ByVal oRow As ItemRow, ByVal sPropName As String, Optional ByVal sDefault As String = Nothing) As String
        Try
            Dim sprop As String = MapProviderProperty(sPropName)
            If Not IsDBNull(oRow(sprop)) Then
                Return CType(oRow(sprop), String)
            Else
                Return sDefault
            End If
        Catch ex As Exception
            Return sDefault
        End Try
    End Function

    ''' <summary>
    ''' Follows the binary index's sort order, so Sort has nothing to do here; records whose
    ''' elements cannot be read from the index buffer are skipped.
    ''' </summary>
    Public Overrides Function GetRows() As List(Of ItemRow)
        Dim oRowItems As New List(Of ItemRow)
        For Each oRecord As StoreIndex.BinaryIndex.Record In IndexReader.BinaryIndex.SortIndex
            Dim oItemRow As New ItemRow
            If oItemRow.SetItem(IndexReader.Buffer, oRecord) Then
                oRowItems.Add(oItemRow)
            End If
        Next
        Return oRowItems
    End Function


    Public Overrides Function IsPopulated() As Boolean
        Return Not (IndexReader Is Nothing)
    End Function

    ''' <summary>
    ''' Reports every property as present; a property missing from a record still reads as the
    ''' caller's default through ItemRow.GetProperty.
    ''' </summary>
    Public Overrides Function HasProperty(ByVal PropName As String) As Boolean
        Dim bHasProp As Boolean = False
        bHasProp = True
        Return bHasProp
    End Function

    Public Function AppendCalendarInboxRows(ByVal LocationDetails As ItemPathDetailsType) As Boolean
        Dim bSuccess As Boolean = True
        Return bSuccess
    End Function

    Public Overrides Sub Sort(ByVal sOrder As String)
        'Do nothing, always sorted based on delivery time
    End Sub

    ''' <summary>
    ''' Counts every record in the sort index, including any that GetRows would skip, so it can
    ''' exceed the number of rows GetRows returns.
    ''' </summary>
    Public Overrides Function Count() As Integer
        Return IndexReader.BinaryIndex.SortIndex.Count
    End Function

    ''' <summary>
    ''' Loads the index for the folder type recorded on LocationDetails: contacts from the fully
    ''' qualified path, other folders from the store folder path. Only a failed load of the second
    ''' kind returns False; a failed contacts load returns True and keeps any earlier reader.
    ''' </summary>
    Public Overrides Function GetFolderItems(ByVal LocationDetails As ItemPathDetailsType) As Boolean
        Dim bSuccess As Boolean = True
        LocationDetails.ContainerObjectType = EWSUtility.GetFolderObjectTypeFromRelativePath(LocationDetails.RelativePath, LocationDetails.Postoffice, LocationDetails.Mailbox)
        bSuccess = True
        Select Case LocationDetails.ContainerObjectType
            Case EWSUtility.EWSFolderObjectType.Contacts
                Dim IndexReaderContacts As New CylaTia.StoreIndex.XMLIndex
                If IndexReaderContacts.Load(LocationDetails.GetFullyQualifiedPath(False, Nothing), True, True) Then
                    IndexReader = IndexReaderContacts
                End If
            Case Else
                Dim IndexReaderCollection As New CylaTia.StoreIndex.XMLIndex
                If IndexReaderCollection.Load(LocationDetails.GetStoreFolderPath(), True, True) Then
                    IndexReader = IndexReaderCollection
                Else
                    bSuccess = False
                End If
        End Select

        Return bSuccess

    End Function

    Public Sub CleanUp()
        'We no longer open a reader in this class
    End Sub


End Class

''' <summary>
''' Shared contract for both back ends, plus shared helpers that turn ItemRow values into EWS item
''' properties and ids and that work the same for either back end.
''' </summary>
Friend MustInherit Class StoreFolderDataBase
    Implements IDisposable

    Public MustOverride Function Count() As Integer
    Public MustOverride Function IsPopulated() As Boolean
    Public MustOverride Function GetFolderItems(ByVal LocationDetails As ItemPathDetailsType) As Boolean
    Public MustOverride Function HasProperty(ByVal PropName As String) As Boolean
    Public MustOverride Function GetRows() As List(Of ItemRow)
    Public MustOverride Sub Sort(ByVal sOrder As String)
    ''' <summary>
    ''' ItemRow's indexer already turns DBNull and lookup errors into "", so a missing column
    ''' returns "" and not sDefault. sDefault comes back only when the value cannot be converted to
    ''' String.
    ''' </summary>
    Public Shared Function GetRowProp(ByVal oRow As ItemRow, ByVal sPropName As String, Optional ByVal sDefault As String = Nothing) As String
        Try
            If Not IsDBNull(oRow(sPropName)) Then
                Return CType(oRow(sPropName), String)
            Else
                Return sDefault
            End If
        Catch ex As Exception
            Return sDefault
        End Try
    End Function

    ''' <summary>
    ''' Numeric values convert with CType, which rounds to even, so "2.5" gives 2 and "3.5" gives 4.
    ''' A value beyond the Integer range overflows into the catch and returns iDefault. A missing
    ''' column reads as "", fails both tests and also returns iDefault.
    ''' </summary>
    Public Shared Function GetRowPropAsInteger(ByVal oRow As ItemRow, ByVal sPropName As String, Optional ByVal iDefault As Integer = 0) As Integer
        Try
            If Not IsDBNull(oRow(sPropName)) Then
                Dim oObj = oRow(sPropName)
                If IsNumeric(oObj) Then
                    Return CType(oObj, Integer)
                Else
                    Dim iVal As Integer
                    If Not Integer.TryParse(oObj.ToString, iVal) Then
                        Return iDefault
                    End If
                    Return iVal
                End If
            Else
                Return iDefault
            End If
        Catch ex As Exception
            Return iDefault
        End Try
    End Function

    Public Shared Function GetRowProp(ByVal oRow As ItemRow, ByVal PropOrdinal As Integer, Optional ByVal sDefault As String = Nothing) As String
        Try
            If Not IsDBNull(oRow(PropOrdinal)) Then
                Return CType(oRow(PropOrdinal), String)
            Else
                Return sDefault
            End If
        Catch ex As Exception
            Return sDefault
        End Try
    End Function

    ''' <summary>
    ''' DataColumnCollection returns Nothing for an unknown name, so reading Ordinal throws and the
    ''' catch turns that into -1.
    ''' </summary>
    Public Shared Function GetColumnOrdinal(ByVal oTable As DataTable, ByVal sPropName As String) As Integer
        Try
            Return oTable.Columns(sPropName).Ordinal
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Acts only when the item's runtime type is exactly MessageType, so subclasses such as
    ''' MeetingRequestMessageType are left alone. Message properties beyond the index row are added
    ''' only when LoadContext is at least the Headers value. The gathered extended properties are
    ''' then copied onto the item.
    ''' </summary>
    Public Shared Function SetItemUnindexedProps(ByRef item As ItemType, oRow As ItemRow, pathDetails As ItemPathDetailsType, ItemShape As ItemResponseShapeType, ByRef extendedProperties As List(Of ExtendedPropertyType), LoadContext As EWSUtility.MessageLoadContext) As Boolean
        Dim bSuccess As Boolean = True
        If item.GetType Is GetType(MessageType) Then
            If extendedProperties Is Nothing Then
                extendedProperties = New List(Of ExtendedPropertyType)
            End If


            If LoadContext >= EWSUtility.MessageLoadContext.Headers Then
                bSuccess = EWSItemMessage.SetMessageItemProperties(item, extendedProperties, pathDetails, ItemShape, Nothing, LoadContext)
            End If

            'The following code is added here only because this function is called early on in this method (see ItemMessage property sets)
            If extendedProperties IsNot Nothing AndAlso extendedProperties.Count > 0 Then
                item.ExtendedProperty = extendedProperties.ToArray
            End If
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Returns True only when item and pathDetails are both given and no exception escapes. Any
    ''' failure returns False with the item possibly half filled.
    ''' </summary>
    Public Shared Function SetItemPropsFromRow(ByRef item As ItemType, oRow As ItemRow, pathDetails As ItemPathDetailsType, ItemShape As ItemResponseShapeType, ByRef extendedProperties As List(Of ExtendedPropertyType)) As Boolean
        Try
            'We only set message or pathitem based properties here. Properties that require reading the message file
            'should be added to ResetUnindexedProperties

            If item IsNot Nothing Then
                If pathDetails IsNot Nothing Then
                    If extendedProperties Is Nothing Then
                        extendedProperties = New List(Of ExtendedPropertyType)
                    End If

                    ' Only Normal folders take their fields from the row; Calendar folders get
                    ' only the file size and the class defaulting below.
                    If pathDetails.ContainerObjectType = EWSUtility.EWSFolderObjectType.Normal Then

                        If Not IsDBNull(oRow("Subject")) Then
                            ' Index rows never hold DBNull, so for them a missing subject decodes
                            ' as "". "[No Subject]" is reached only for DataRow rows.
                            item.Subject = PriraTo.TransferEncoding.DecodeMIMEHeader(CType(oRow("Subject"), String), "", False, False)
                        Else

                            item.Subject = "[No Subject]"
                        End If

                        Dim sItemClass As String = GetRowProp(oRow, "Class", "")
                        If Not String.IsNullOrEmpty(sItemClass) Then
                            item.ItemClass = sItemClass
                        End If
                        ' "Appointment" and any class starting with "IPM.Schedule"
                        ' (case-sensitive) are resolved using the subject. Any other class not
                        ' starting with "ipm." in any case is cleared, so "Note" later becomes
                        ' "IPM.Note" for a message.
                        If Not String.IsNullOrEmpty(item.ItemClass) Then
                            If item.ItemClass = "Appointment" Or item.ItemClass.StartsWith("IPM.Schedule") Then
                                item.ItemClass = EWSItemBase.GetAppointmentClass(item.ItemClass, item.Subject)
                            ElseIf Not item.ItemClass.ToLowerInvariant.StartsWith("ipm.") Then
                                item.ItemClass = String.Empty
                            End If
                        End If


                        'Indicates whether the item has attachments.
                        item.HasAttachments = (GetRowPropAsInteger(oRow, "Attachments", 0) <> 0)

                        item.Size = GetRowPropAsInteger(oRow, "SIZE", 0)
                        ' The "Flags Status" value is split on spaces, so "\SEEN \FLAGGED" yields
                        ' two flags that are tested below.
                        Dim oFlags As New CylaTiaUtility.Flags(GetRowProp(oRow, "Flags Status", ""), " "c)
                        If item.GetType Is GetType(MessageType) Then
                            EWSItemMessage.SetFlagProperties(item, oFlags, extendedProperties, ItemShape, Nothing)
                        End If


                        ' Flag is created if still missing, then FlagStatus is set from \FLAGGED
                        ' alone, replacing any status assigned above.
                        If item.Flag Is Nothing Then
                            item.Flag = New FlagType
                        End If

                        'also use values set in mime
                        If oFlags.FlagExists("\FLAGGED") Then
                            item.Flag.FlagStatus = FlagStatusType.Flagged
                        Else
                            item.Flag.FlagStatus = FlagStatusType.NotFlagged
                        End If

                        Dim dtdateModified As DateTime = DateTime.MinValue

                        Try
                            ' MODIFIEDDATE holds a DOS date-time number that is parsed as Long and
                            ' narrowed with CInt. A non-numeric value, one beyond the Integer
                            ' range, or a failed conversion all fall back to the current UTC time.
                            If Not StoreIndexUtility.DosDateTimeToDate(dtdateModified, CInt(Long.Parse(GetRowProp(oRow, "MODIFIEDDATE", "0"))), DateTimeKind.Unspecified) Then
                                dtdateModified = Date.UtcNow
                            End If
                        Catch ex As Exception
                            dtdateModified = Date.UtcNow
                        End Try

                        item.LastModifiedTimeSpecified = dtdateModified > Date.MinValue
                        item.LastModifiedTime = dtdateModified


                        ' Created time reuses the modified time but is marked UTC, while
                        ' LastModifiedTime keeps the Unspecified kind.
                        item.DateTimeCreatedSpecified = dtdateModified > Date.MinValue
                        item.DateTimeCreated = DateTime.SpecifyKind(dtdateModified, DateTimeKind.Utc)

                        ' Received time applies only to exact MessageType and
                        ' MeetingRequestMessageType. For index rows RECEIVED is never DBNull, so a
                        ' missing value is parsed from "", fails and leaves
                        ' DateTimeReceivedSpecified False. Only DataRow rows with DBNull fall back
                        ' to the modified time or the current UTC time.
                        If item.GetType Is GetType(MessageType) Or item.GetType Is GetType(MeetingRequestMessageType) Then
                            If Not IsDBNull(oRow("RECEIVED")) Then
                                item.DateTimeReceivedSpecified = Date.TryParse(GetRowProp(oRow, "RECEIVED", ""), item.DateTimeReceived)
                            Else
                                If item.DateTimeCreatedSpecified Then
                                    item.DateTimeReceived = dtdateModified
                                Else
                                    item.DateTimeReceived = Date.UtcNow
                                End If
                            End If
                        End If

                        If item.GetType Is GetType(MessageType) Then
                            Dim msg As MessageType = DirectCast(item, MessageType)

                            ' Only the first To recipient's decoded display name is used; a parse
                            ' error leaves DisplayTo unset.
                            If Not IsDBNull(oRow("To")) Then
                                Try
                                    Dim oTORecipients As New CylaTia.MIME.MIMERecipients(GetRowProp(oRow, "To", ""))
                                    If oTORecipients.Items().Count > 0 AndAlso oTORecipients.Items().FirstOrDefault() IsNot Nothing Then
                                        msg.DisplayTo = PriraTo.TransferEncoding.DecodeMIMEHeader(oTORecipients.Items().FirstOrDefault().DisplayName, "", False, False)
                                    End If
                                Catch ex As Exception

                                End Try
                            End If

                            ' The recipients object is built before the inner Try, so an error
                            ' while parsing From reaches the outer handler and the method returns
                            ' False.
                            If Not IsDBNull(oRow("From")) Then
                                Dim oFromRecipients As New CylaTia.MIME.MIMERecipients(GetRowProp(oRow, "From", ""))
                                Try
                                    If oFromRecipients.Items().Count > 0 AndAlso oFromRecipients.Items().FirstOrDefault() IsNot Nothing Then
                                        msg.From = New SingleRecipientType() With {.Item = EWSItemMessage.GetRecipientObject(oFromRecipients.Items().FirstOrDefault().EMailAddress, PriraTo.TransferEncoding.DecodeMIMEHeader(oFromRecipients.Items().FirstOrDefault().DisplayName, "", False, False))}
                                    End If
                                Catch ex As Exception

                                End Try
                            End If

                            ' Read state comes from the \SEEN flag, and IsReadSpecified is set so
                            ' that the value is serialized even when False.
                            msg.IsReadSpecified = True
                            msg.IsRead = oFlags.FlagExists("\SEEN")

                        End If
                    End If

                    ' Calendar items take their size from the message file on disk.
                    ' pathDetails.FileName, which SetItemIdFromRow sets from the row, feeds this
                    ' path. If the file cannot be read, SizeSpecified is turned off.
                    If pathDetails.ContainerObjectType = EWSUtility.EWSFolderObjectType.Calendar Then
                        Try
                            item.SizeSpecified = True
                            item.Size = New System.IO.FileInfo(pathDetails.GetMessageFilePath).Length
                        Catch ex As Exception
                            item.SizeSpecified = False
                        End Try
                    End If

                    ' An item still without a class becomes "IPM.Note" when it is exactly
                    ' MessageType; other types derive it from the file name.
                    If String.IsNullOrEmpty(item.ItemClass) Then
                        If item.GetType Is GetType(MessageType) Then
                            item.ItemClass = "IPM.Note"
                        Else
                            item.ItemClass = EWSUtility.GetMessageClassFromId(pathDetails.FileName)
                        End If
                    End If

                    If extendedProperties IsNot Nothing AndAlso extendedProperties.Count > 0 Then
                        item.ExtendedProperty = extendedProperties.ToArray
                    End If

                    Return True
                End If
                Return False
            End If

            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Fills the id and change key for one row and writes the row's MessageID into
    ''' pathDetails.FileName, which the Calendar and class-defaulting steps of SetItemPropsFromRow
    ''' read. The change key comes from up to four sources in turn, each used only while the key is
    ''' still empty: GetStoreItemChangeKey on the store file when bUseFileDate is set, the row's
    ''' MODIFIEDDATE, the file's last write time, and a fixed marker. Always returns True.
    ''' </summary>
    Public Shared Function SetItemIdFromRow(ByRef ItemId As ItemIdType, oRow As ItemRow, ByRef pathDetails As ItemPathDetailsType, ByVal bUseFileDate As Boolean, ByVal bCollectionSupportsFlags As Boolean, Optional fsiHelper As EWSUtility.FileSystemHelper = Nothing) As Boolean
        Dim bSuccess As Boolean = True
        If ItemId Is Nothing Then
            ItemId = New ItemIdType
        End If
        ' Index rows never hold DBNull, so a missing id gives an empty FileName and an encoded
        ' path, not "ERROR".
        If Not IsDBNull(oRow("MessageID")) Then
            pathDetails.FileName = CType(oRow("MessageID"), String)
            ItemId.Id = pathDetails.GetEncodedPath(True, "")
        Else
            ItemId.Id = "ERROR"
        End If

        Dim dtFileModified As DateTime = DateTime.MinValue
        Dim sFlags As String = String.Empty
        ' The flag hash joins the change key only when the collection supports flags and the
        ' config enables it; otherwise sFlags stays empty and the key depends on the date alone.
        If bCollectionSupportsFlags Then
            If EWSConfig.ItemChangeKeyIncludesFlagHash() Then
                Try
                    sFlags = StoreIndexUtility.GetChangeFlags(TryCast(oRow("FLAGS STATUS"), String))
                Catch ex As Exception
                    sFlags = String.Empty
                End Try
            End If
        End If

        If bUseFileDate AndAlso Not String.IsNullOrEmpty(pathDetails.FileName) Then
            ItemId.ChangeKey = EWSUtility.GetStoreItemChangeKey(pathDetails, sFlags, fsiHelper, bUseFileDate)
        End If

        'The code below is a fall back for file change key gen 
        'For that hits in binary index file, but the actual file has been pruned
        If Not bUseFileDate Or String.IsNullOrEmpty(ItemId.ChangeKey) Then
            ' The value must parse as an Integer and convert as a DOS date-time; otherwise this
            ' source is skipped and the next one is tried.
            If Not IsDBNull(oRow("MODIFIEDDATE")) Then
                Dim DosDate As Integer = 0
                If Integer.TryParse(oRow("MODIFIEDDATE"), DosDate) Then
                    If StoreIndexUtility.DosDateTimeToDate(dtFileModified, DosDate, DateTimeKind.Unspecified) Then
                        ItemId.ChangeKey = EWSUtility.GetStoreItemChangeKey(dtFileModified, sFlags)
                    End If
                End If
            End If
        End If

        ' Next to last source: the message file's last write time in UTC. Errors such as a missing
        ' file are ignored, which leaves the marker below.
        If String.IsNullOrEmpty(ItemId.ChangeKey) Then
            Try
                If Not String.IsNullOrEmpty(pathDetails.FileName) Then
                    ItemId.ChangeKey = EWSUtility.GetStoreItemChangeKey(System.IO.File.GetLastWriteTimeUtc(pathDetails.GetMessageFilePath), sFlags)
                End If
            Catch ex As Exception
            End Try
        End If

        If String.IsNullOrEmpty(ItemId.ChangeKey) Then
            ItemId.ChangeKey = "NoModifiedDateInIndexError"
        End If

        Return bSuccess
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Set by the first call to Dispose.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region

End Class

End Namespace
