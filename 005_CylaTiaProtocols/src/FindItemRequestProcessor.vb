' Serves an EWS FindItem SOAP call: ParseRequest fills Request from the method node's child
' elements, Execute loads, sorts, access-checks and filters folder items into one list, and the
' Write methods serialise Response inside the SOAP envelope. The calls must run in that order,
' since Execute reads Request and WriteResult reads both Request and Response. Filtering goes
' through ItemMatchesRestriction, which hands the restriction tree to MatchSearchExpression, and
' that pulls comparable item values from GetItemFieldAsObject. ConfigureView then cuts the
' gathered list to the requested page, and WriteType writes the resulting paging figures as
' RootFolder attributes.
Imports System.Xml
Public Class FindItemRequestProcessor
    Inherits SOAPRequestProcessor

    ''' <summary>
    ''' Filled by ParseRequest and read by Execute, GetSortCriteria, ConfigureView and WriteResult,
    ''' so it stays Nothing until ParseRequest has run.
    ''' </summary>
    Public Request As EWS.FindItemType = Nothing
    ''' <summary>
    ''' Built by Execute; WriteResult iterates its ResponseMessages, so Execute has to run before
    ''' any writing.
    ''' </summary>
    Public Response As EWS.FindItemResponseType = Nothing

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    ''' <summary>
    ''' Walks each child element of the method node and dispatches on its lower-cased local name, so
    ''' element matching ignores case. Unknown elements only raise a DoAssert warning, and the
    ''' function returns True on every path.
    ''' </summary>
    Public Overrides Function ParseRequest() As Boolean
        Dim bRet As Boolean = True

        'Translate the folder information from the request
        Request = New EWS.FindItemType
        For Each oChild As XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case oChild.LocalName.ToLower
                Case "parentfolderids"
                    TypeParser.Parse(oChild, Request.ParentFolderIds, oRequest.nm)
                Case "itemshape"
                    TypeParser.Parse(oChild, Request.ItemShape, oRequest.nm)
                Case "restriction"
                    TypeParser.Parse(oChild, Request.Restriction, oRequest.nm)
                Case "sortorder"
                    TypeParser.Parse(oChild, Request.SortOrder, oRequest.nm)
                Case "indexedpageitemview"
                    ' A concrete IndexedPageViewType is created first so Request.Item carries that
                    ' runtime type, which ConfigureView tests for before it applies paging.
                    Request.Item = New EWS.IndexedPageViewType
                    TypeParser.Parse(oChild, Request.Item, oRequest.nm)
                Case Else
                    DoAssert("Warning: FindFolder Unhandled Element:" & oChild.LocalName.ToLower)
            End Select
        Next

        Return bRet
    End Function

    ''' <summary>
    ''' Parses the given id and each id in arrIds into path details and returns True when any
    ''' RelativePath is equal. Only ItemIdType entries take part, so other id kinds on either side
    ''' never match, and a Nothing array yields False.
    ''' </summary>
    Public Function ItemMatches(ByVal baseItemId As EWS.BaseItemIdType, ByVal arrIds As EWS.BaseItemIdType()) As Boolean
        Dim bRet As Boolean = False
        If baseItemId.GetType Is GetType(EWS.ItemIdType) Then
            Dim oItemId As EWS.ItemIdType
            oItemId = baseItemId
            Dim ipd2 As New ItemPathDetailsType
            ipd2.Parse(oItemId.Id, ItemPathDetailsType.PathObjectType.Unspecified)

            If arrIds IsNot Nothing Then
                For Each id As EWS.BaseItemIdType In arrIds
                    Dim ipd1 As New ItemPathDetailsType
                    oItemId = TryCast(id, EWS.ItemIdType)
                    If oItemId IsNot Nothing Then
                        ipd1.Parse(oItemId.Id, ItemPathDetailsType.PathObjectType.Unspecified)

                        If ipd1.RelativePath = ipd2.RelativePath Then bRet = True
                    End If
                Next
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Maps a field path to the item's value for the comparison branches of MatchSearchExpression.
    ''' FieldDescriptor is cast to PathToUnindexedFieldType, and only received date, created date
    ''' and item class are supported; any other field raises DoAssert and returns Nothing, which the
    ''' callers treat as no match.
    ''' </summary>
    Public Function GetItemFieldAsObject(ByVal oItem As EWS.ItemType, _
                                         ByVal FieldDescriptor As EWS.BasePathToElementType) As Object
        Dim oRet As Object = Nothing

        Dim oItemPathToUnindexedFieldType As EWS.PathToUnindexedFieldType
        oItemPathToUnindexedFieldType = FieldDescriptor

        Select Case oItemPathToUnindexedFieldType.FieldURI
            Case EWS.UnindexedFieldURIType.itemDateTimeReceived
                oRet = oItem.DateTimeReceived
            Case EWS.UnindexedFieldURIType.itemDateTimeCreated
                oRet = oItem.DateTimeCreated
            Case EWS.UnindexedFieldURIType.itemItemClass
                oRet = oItem.ItemClass
            Case Else
                DoAssert("Missing Field for Validation")
        End Select

        Return oRet
    End Function
    ''' <summary>
    ''' Evaluates one node of a restriction tree against an item. And recurses into each child and
    ''' stops at the first False; Or evaluates only Contains children and stops at the first match;
    ''' the comparison branches need a value from GetItemFieldAsObject. Any expression type not
    ''' listed here falls to the final Else and counts as a match.
    ''' </summary>
    Public Function MatchSearchExpression(ByVal SearchExpression As EWS.SearchExpressionType, _
                                          ByVal oItem As EWS.ItemType) As Boolean
        Dim bRet As Boolean = False

        If SearchExpression.GetType Is GetType(EWS.OrType) Then
            Dim oOrExpression As EWS.OrType
            oOrExpression = SearchExpression
            Dim bMatches As Boolean = False

            For Each SearchExpr As EWS.SearchExpressionType In oOrExpression.Items
                If SearchExpr.GetType Is GetType(EWS.ContainsExpressionType) Then
                    Dim ContainsExpression As EWS.ContainsExpressionType
                    Dim strItemFieldValue As String = ""

                    ContainsExpression = SearchExpr
                    Dim oItemPathToUnindexedFieldType As EWS.PathToUnindexedFieldType
                    ' Only the item class field is read; for any other field strItemFieldValue
                    ' stays empty and is compared as an empty string.
                    oItemPathToUnindexedFieldType = ContainsExpression.Item

                    Select Case oItemPathToUnindexedFieldType.FieldURI
                        Case EWS.UnindexedFieldURIType.itemItemClass
                            strItemFieldValue = oItem.ItemClass
                    End Select

                    ' ExactPhrase and Prefixed compare case-sensitively, while FullString
                    ' lowercases both sides and looks for a substring, so FullString with "note"
                    ' matches an item class of "IPM.Note" but ExactPhrase with "ipm.note" does
                    ' not.
                    Select Case ContainsExpression.ContainmentMode
                        Case EWS.ContainmentModeType.ExactPhrase
                            bMatches = (strItemFieldValue = ContainsExpression.Constant.Value)
                        Case EWS.ContainmentModeType.Prefixed
                            bMatches = strItemFieldValue.StartsWith(ContainsExpression.Constant.Value)
                        Case EWS.ContainmentModeType.FullString
                            bMatches = (strItemFieldValue.ToLower.Contains(ContainsExpression.Constant.Value.ToLower))
                    End Select

                    If bMatches Then
                        bRet = True
                        Exit For
                    End If
                Else
                    DoAssert("Missing Criteria Evaluation")
                End If
            Next
        ElseIf SearchExpression.GetType Is GetType(EWS.AndType) Then
            Dim oAndExpression As EWS.AndType
            Dim bMatches As Boolean = False

            oAndExpression = SearchExpression
            ' Starts True so an And with an empty Items array matches; any child that fails clears
            ' it.
            bRet = True
            For Each SearchExpr As EWS.SearchExpressionType In oAndExpression.Items
                If MatchSearchExpression(SearchExpr, oItem) = False Then bRet = False : Exit For
            Next

        ElseIf SearchExpression.GetType Is GetType(EWS.IsGreaterThanOrEqualToType) Then
            Dim oExpression As EWS.IsGreaterThanOrEqualToType
            Dim oItemValue As Object
            oExpression = SearchExpression
            oItemValue = GetItemFieldAsObject(oItem, oExpression.Item)

            If oItemValue IsNot Nothing Then
                ' A constant right-hand side is parsed with EWSUtility.ParseDate and compared only
                ' when the item value is a Date; a field-to-field comparison is not evaluated and
                ' counts as a match.
                If oExpression.FieldURIOrConstant.Item.GetType Is GetType(EWS.ConstantValueType) Then
                    Dim oConstantValueType As EWS.ConstantValueType
                    oConstantValueType = oExpression.FieldURIOrConstant.Item

                    If oItemValue.GetType Is GetType(Date) Then
                        If oItemValue >= EWSUtility.ParseDate(oConstantValueType.Value) Then
                            bRet = True
                        End If
                    End If
                ElseIf oExpression.FieldURIOrConstant.Item.GetType Is GetType(EWS.PathToUnindexedFieldType) Then
                    bRet = True
                End If
            Else
                bRet = False
            End If
        ElseIf SearchExpression.GetType Is GetType(EWS.IsGreaterThanType) Then
            Dim oExpression As EWS.IsGreaterThanType
            Dim oItemValue As Object
            oExpression = SearchExpression
            oItemValue = GetItemFieldAsObject(oItem, oExpression.Item)

            If oItemValue IsNot Nothing Then
                If oExpression.FieldURIOrConstant.Item.GetType Is GetType(EWS.ConstantValueType) Then
                    Dim oConstantValueType As EWS.ConstantValueType
                    oConstantValueType = oExpression.FieldURIOrConstant.Item

                    If oItemValue > oConstantValueType.Value Then
                        bRet = True
                    End If
                ElseIf oExpression.FieldURIOrConstant.Item.GetType Is GetType(EWS.PathToUnindexedFieldType) Then
                    ' As in the greater-or-equal branch, a comparison against another field is
                    ' treated as a match.
                    bRet = True
                End If
            Else
                bRet = False
            End If
        ElseIf SearchExpression.GetType Is GetType(EWS.IsLessThanType) Then
            Dim oExpression As EWS.IsLessThanType
            Dim oItemValue As Object
            oExpression = SearchExpression
            oItemValue = GetItemFieldAsObject(oItem, oExpression.Item)

            If oItemValue IsNot Nothing Then
                ' Only Date values are compared, and the right-hand side is cast to a constant and
                ' parsed with EWSUtility.ParseDate, so an item class value never satisfies
                ' IsLessThan.
                If oItemValue.GetType Is GetType(Date) Then

                    Dim oConstantValueType As EWS.ConstantValueType
                    oConstantValueType = oExpression.FieldURIOrConstant.Item

                    If oItemValue < EWSUtility.ParseDate(oConstantValueType.Value) Then
                        bRet = True
                    End If
                End If
            Else
                bRet = False
            End If
        Else
            bRet = True
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' A missing restriction, or one with no expression, matches every item; otherwise the verdict
    ''' comes from MatchSearchExpression.
    ''' </summary>
    Public Function ItemMatchesRestriction(ByVal oItem As EWS.ItemType, ByVal oRestriction As EWS.RestrictionType) As Boolean
        Dim bRet As Boolean = False

        If oRestriction IsNot Nothing Then
            If oRestriction.Item IsNot Nothing Then
                bRet = MatchSearchExpression(oRestriction.Item, oItem)
            Else
                bRet = True
            End If
        Else
            bRet = True
        End If

        Return bRet
    End Function
    ''' <summary>
    ''' Builds the sort string handed to the folder database's Sort. Received and created dates both
    ''' map to the same RECEIVED key; when several sort fields qualify the last one wins, and with
    ''' no usable field the order falls back to RECEIVED Asc.
    ''' </summary>
    Public Function GetSortCriteria() As String
        Dim strSortCriteria As String = ""

        If Request.SortOrder IsNot Nothing Then
            For Each oFieldOrderType As EWS.FieldOrderType In Request.SortOrder
                If oFieldOrderType.Item.GetType Is GetType(EWS.PathToUnindexedFieldType) Then
                    Dim oPathToUnindexedFieldType As EWS.PathToUnindexedFieldType

                    oPathToUnindexedFieldType = oFieldOrderType.Item

                    Select Case oPathToUnindexedFieldType.FieldURI
                        Case EWS.UnindexedFieldURIType.itemDateTimeReceived, EWS.UnindexedFieldURIType.itemDateTimeCreated
                            If oFieldOrderType.Order = EWS.SortDirectionType.Ascending Then
                                strSortCriteria = "RECEIVED Asc"
                            Else
                                strSortCriteria = "RECEIVED Desc"
                            End If
                    End Select
                End If
            Next
        End If

        If String.IsNullOrEmpty(strSortCriteria) Then
            strSortCriteria = "RECEIVED Asc"
        End If

        Return strSortCriteria
    End Function
    ''' <summary>
    ''' Copies the requested page out of CompleteList into the response's RootFolder and sets its
    ''' paging attributes. Without a page view, or without MaxEntriesReturned, nMaxCount stays -1
    ''' and the loop copies every item from the start index to the end.
    ''' </summary>
    Public Function ConfigureView(ByVal responseMessageType As EWS.FindItemResponseMessageType, _
                               ByVal CompleteList As System.Collections.Generic.List(Of EWS.ItemType)) As Boolean
        Dim bRet As Boolean = True

        Dim bIsPaginated As Boolean = False
        Dim nCountEntries As Integer
        Dim nOffset As Integer
        Dim nMaxCount As Integer = -1
        Dim nOffsetItemIndex As Integer = 0

        Dim oPageView As EWS.IndexedPageViewType = Nothing

        ' Paging applies only when Request.Item is an IndexedPageViewType, and Offset is read only
        ' when MaxEntriesReturned is specified, so an offset given alone is ignored.
        If Request.Item IsNot Nothing Then
            If Request.Item.GetType Is GetType(EWS.IndexedPageViewType) Then
                bIsPaginated = True
                oPageView = Request.Item
                If oPageView.MaxEntriesReturnedSpecified Then
                    nMaxCount = oPageView.MaxEntriesReturned
                    nOffsetItemIndex = oPageView.Offset
                End If
            End If
        End If

        'Known Issue: EWS+Webdav all use a cached set of items. If items are deleted from the folder
        'since the request information was cached, then navigating may yield unexpected results.

        Dim bIncludesLastItemInView As Boolean = False
        Dim oCurrentView As New Generic.List(Of EWS.ItemType)

        Dim nEndIndex As Integer
        ' For a Beginning base point the copy starts at Offset - 1, floored at 0; with 20 items,
        ' Offset 0 and MaxEntriesReturned 5, the loop adds indices 0 to 4, stops with the iterator
        ' at 4 below the last index 19, so IncludesLastItemInRange is False and
        ' IndexedPagingOffset becomes 5.
        If oPageView Is Nothing OrElse oPageView.BasePoint = EWS.IndexBasePointType.Beginning Then
            nEndIndex = Math.Max(nOffsetItemIndex - 1, 0)
            ' For an empty list this is -1, so the loop body never runs, IndexedPagingOffset stays
            ' 0 and IncludesLastItemInRange is True.
            nCountEntries = CompleteList.Count - 1
        Else
            nEndIndex = Math.Min(CompleteList.Count - nOffsetItemIndex - 1, CompleteList.Count - nMaxCount - 1)
            nCountEntries = CompleteList.Count - 1
        End If

        'Only requested number of items count
        nOffset = 0
        For nIterator As Integer = nEndIndex To nCountEntries
            oCurrentView.Add(CompleteList(nIterator))
            nOffset = nIterator + 1

            If nMaxCount > 0 Then
                If (oCurrentView.Count >= nMaxCount) Then
                    ' Hitting the cap on the final index leaves the flag False, so the range is
                    ' reported as reaching the end; hitting it earlier sets the flag, which the
                    ' response inverts.
                    If nIterator >= nCountEntries Then
                        Exit For
                    Else
                        bIncludesLastItemInView = True
                        Exit For
                    End If
                End If
            End If
        Next

        'Apply Item View Information for the response
        responseMessageType.RootFolder.IndexedPagingOffsetSpecified = True
        ' nOffset is one past the last index copied into the page.
        responseMessageType.RootFolder.IndexedPagingOffset = nOffset
        responseMessageType.RootFolder.TotalItemsInViewSpecified = True
        ' TotalItemsInView reports the size of the whole gathered list, not just this page.
        responseMessageType.RootFolder.TotalItemsInView = CompleteList.Count
        responseMessageType.RootFolder.Item = oCurrentView.ToArray
        responseMessageType.RootFolder.IncludesLastItemInRangeSpecified = True
        responseMessageType.RootFolder.IncludesLastItemInRange = Not bIncludesLastItemInView

        Return bRet
    End Function
    ''' <summary>
    ''' Gathers matching items from every parent folder into one list, then builds a single
    ''' FindItemResponseMessage and lets ConfigureView page it. Folder loading runs inside a Try, so
    ''' an exception there ends gathering with the items collected so far, and the response is still
    ''' marked Success with NoError.
    ''' </summary>
    Public Overrides Function Execute() As Boolean
        EWSSOAPRequest.LogDebug("BeginExecute", oRequest.User, oRequest.RequestId, Nothing)

        Dim bRet As Boolean = True

        'Apply basefolder to each resource access message
        Response = New EWS.FindItemResponseType 'With virtual folders containing the full responses
        Dim oItemsToShow As New Generic.List(Of EWS.ItemType)
        ' Load context derived once from the requested item shape and passed to
        ' SetItemUnindexedProps for every item of every folder.
        Dim oLoadContext = EWSUtility.GetLoadContext(Request.ItemShape)

        Try

            If Request.ParentFolderIds IsNot Nothing Then
                For Each baseFolderId As EWS.BaseFolderIdType In Request.ParentFolderIds
                    'Retrieve all items recursively to a certain level
                    Dim ipd As ItemPathDetailsType = EWSUtility.GetItemPathDetailsFromFolderId(baseFolderId, oRequest.User, False)
                    Dim oFolderDB As StoreFolderAdapter.StoreFolderDataBase = Nothing
                    ' Normal containers are read through the XML-backed folder database, every
                    ' other container type through the DataView-backed one.
                    If ipd.ContainerObjectType = EWSUtility.EWSFolderObjectType.Normal Then
                        oFolderDB = New StoreFolderAdapter.StoreFolderDataBaseXML
                    Else
                        oFolderDB = New StoreFolderAdapter.StoreFolderDataBaseDataView
                    End If

                    ' A folder id that resolves without a post office takes its post office and
                    ' mailbox from GetPostoffice and GetMailbox.
                    If String.IsNullOrEmpty(ipd.Postoffice) Then
                        ipd.Postoffice = GetPostoffice()
                        ipd.Mailbox = GetMailbox()
                    End If

                    EWSSOAPRequest.LogRequest("Resource: " & ipd.Mailbox, oRequest.User, oRequest.RequestId, Nothing)

                    EWSSOAPRequest.LogDebug("GetFolderItems", oRequest.User, oRequest.RequestId, Nothing)

                    ' Loads the folder's rows; IsPopulated below decides whether this folder adds
                    ' anything to the result.
                    oFolderDB.GetFolderItems(ipd)

                    If oFolderDB.IsPopulated Then
                        EWSSOAPRequest.LogDebug("SortItems", oRequest.User, oRequest.RequestId, Nothing)
                        ' Sorting before iteration matters: the item cap below keeps the first
                        ' matching rows in this order, so the sort decides which items survive.
                        oFolderDB.Sort(GetSortCriteria)

                        EWSSOAPRequest.LogDebug("RestrictItems", oRequest.User, oRequest.RequestId, Nothing)

                        'Update the information about the folder whether public or private
                        ' if check is implemented but the business logic to enforce the folder permissions
                        ' should not reside in this layer.
                        Dim ipdItem As ItemPathDetailsType = ipd.GetClone
                        Dim nItemStoreClass As Integer = EWSUtility.GetStoreClassFromItemPath(ipdItem, 0)
                        Dim oAccessHandler As New CylaTiaUtility.ResourceUserAccess(oRequest.User)
                        ' Access is validated on the cloned path, and the R check below gates all
                        ' item reading for this folder; without that right the folder contributes
                        ' no items.
                        oAccessHandler.ValidateAccess(ipdItem, True)

                        Dim nIterator As Integer = 0
                        ' Default cap of 500 matching items, replaced by MaxEntriesReturned when
                        ' the request gives one. The cap counts items that passed the restriction
                        ' and is shared by all parent folders, because oItemsToShow is.
                        Dim nMaxCount As Integer = 500
                        If Request.Item IsNot Nothing Then
                            If Request.Item.MaxEntriesReturnedSpecified Then
                                nMaxCount = Request.Item.MaxEntriesReturned
                            End If
                        End If

                        'These folders do not expose non-message types so sanity check their types here.
                        Dim bNoteContainerFolders As Boolean = (ipdItem.ContainerObjectType = EWSUtility.EWSFolderObjectType.Normal Or ipdItem.ContainerObjectType = EWSUtility.EWSFolderObjectType.Notes)

                        'r (read) permission is required to display the items
                        If oAccessHandler.HasAccess("R") Then
                            ' Each row becomes an ItemType, gets its id, properties and unindexed
                            ' properties, and is kept only when it passes the restriction.
                            For Each oFolderItem As CylaTia.Protocols.StoreFolderAdapter.ItemRow In oFolderDB.GetRows
                                Try
                                    'Emulating MAPI based pagination, exchange paginates
                                    'over the complete set, not the ones that match the criteria.

                                    'Apply Paging Filters to the results
                                    If oItemsToShow.Count < nMaxCount Then
                                        Dim strItemClass As String = StoreFolderAdapter.StoreFolderDataBase.GetRowProp(oFolderItem, "Class", "")
                                        Dim oItem As EWS.ItemType = EWSItemBase.CreateFolderItemObject(ipdItem, strItemClass, "")

                                        'Populate Item Properties
                                        StoreFolderAdapter.StoreFolderDataBase.SetItemIdFromRow(oItem.ItemId, oFolderItem, ipdItem, EWSConfig.UseFileSystemDate(nItemStoreClass), bNoteContainerFolders, Nothing)
                                        Dim oExtendedProperty As New Generic.List(Of EWS.ExtendedPropertyType)
                                        ' Extended properties collected here are passed on to
                                        ' SetItemUnindexedProps, so both calls share one list.
                                        StoreFolderAdapter.StoreFolderDataBase.SetItemPropsFromRow(oItem, oFolderItem, ipdItem, Request.ItemShape, oExtendedProperty)

                                        StoreFolderAdapter.StoreFolderDataBase.SetItemUnindexedProps(oItem, oFolderItem, ipdItem, Request.ItemShape, oExtendedProperty, oLoadContext)

                                        ' The restriction is tested only after all properties are
                                        ' set, since MatchSearchExpression reads ItemClass and the
                                        ' dates from oItem.
                                        If ItemMatchesRestriction(oItem, Request.Restriction) Then
                                            EWSSOAPRequest.LogDebug("Item: " & ipdItem.RelativePath & "/" & ipdItem.FileName & _
                                                     " (" & oItem.ItemId.ChangeKey & ")", oRequest.User, oRequest.RequestId, Nothing)
                                            oItemsToShow.Add(oItem)
                                        End If
                                    Else
                                        ' Once the cap is reached the remaining rows of this
                                        ' folder are skipped; later folders still load and sort
                                        ' but leave their loop at the first row.
                                        Exit For
                                    End If
                                Catch ex As Exception
                                    ' A failure on one row is reported through DoAssert and the
                                    ' loop goes on with the next row.
                                    DoAssert("Error iterating items")
                                End Try
                            Next
                        End If
                    End If
                Next
            End If
        Catch ex As Exception

        End Try


        'Responses (Success / Error) support each response implement, 'they are treated here
        'as list of response elements that conform to the response type 
        Dim oResponseMessages As New System.Collections.Generic.List(Of EWS.ResponseMessageType)
        ' Element names run parallel to oResponseMessages: entries at the same index belong
        ' together, so both lists must be added to in the same order.
        Dim oResponseMessagesElementName As New System.Collections.Generic.List(Of EWS.ItemsChoiceType4)


        'Create the response messages
        Dim FindItemResponseMessage As EWS.FindItemResponseMessageType
        FindItemResponseMessage = New EWS.FindItemResponseMessageType
        FindItemResponseMessage.ResponseClass = EWS.ResponseClassType.Success
        FindItemResponseMessage.ResponseCode = EWS.ResponseCodeType.NoError
        FindItemResponseMessage.ResponseCodeSpecified = True
        FindItemResponseMessage.RootFolder = New EWS.FindItemParentType

        EWSSOAPRequest.LogDebug("ConfigurePaginatedView", oRequest.User, oRequest.RequestId, Nothing)
        'If paging is configured, update the rootfolder attributes
        ConfigureView(FindItemResponseMessage, oItemsToShow)

        EWSSOAPRequest.LogDebug("SendItems", oRequest.User, oRequest.RequestId, Nothing)
        oResponseMessages.Add(FindItemResponseMessage)
        oResponseMessagesElementName.Add(EWS.ItemsChoiceType4.FindItemResponseMessage)

        Response.ResponseMessages = New EWS.ArrayOfResponseMessagesType
        Response.ResponseMessages.Items = oResponseMessages.ToArray
        Response.ResponseMessages.ItemsElementName = oResponseMessagesElementName.ToArray

        EWSSOAPRequest.LogDebug("EndExecute", oRequest.User, oRequest.RequestId, Nothing)
        Return bRet
    End Function

    ''' <summary>
    ''' Writes one FindItemResponseMessage. Attributes are written straight after each start element
    ''' because XmlWriter accepts attributes only before child content, so ResponseClass precedes
    ''' the ResponseCode element and the RootFolder paging attributes precede Items. Any response
    ''' code other than NoError is written through WriteResponseMessageErrorDetails instead.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter, _
                            ByVal oType As EWS.FindItemResponseMessageType, _
                            ByVal oShape As EWS.ItemResponseShapeType)

        Dim strMethodName As String = "FindItemResponseMessage"
        xmlWriter.WriteStartElement("m", strMethodName, "http://schemas.microsoft.com/exchange/services/2006/messages")

        If oType.ResponseCode = EWS.ResponseCodeType.NoError Then
            xmlWriter.WriteAttributeString("ResponseClass", oType.ResponseClass.ToString)
            xmlWriter.WriteElementString("m", "ResponseCode", "http://schemas.microsoft.com/exchange/services/2006/messages", oType.ResponseCode.ToString)

            If oType.RootFolder IsNot Nothing Then
                xmlWriter.WriteStartElement("m", "RootFolder", "http://schemas.microsoft.com/exchange/services/2006/messages")
                If oType.RootFolder.IndexedPagingOffsetSpecified Then
                    xmlWriter.WriteAttributeString("IndexedPagingOffset", oType.RootFolder.IndexedPagingOffset.ToString)
                End If
                If oType.RootFolder.TotalItemsInViewSpecified Then
                    xmlWriter.WriteAttributeString("TotalItemsInView", oType.RootFolder.TotalItemsInView.ToString)
                End If
                If oType.RootFolder.IncludesLastItemInRangeSpecified Then
                    xmlWriter.WriteAttributeString("IncludesLastItemInRange", EWSUtility.BoolToString(oType.RootFolder.IncludesLastItemInRange))
                End If
                If oType.RootFolder.NumeratorOffsetSpecified Then
                    xmlWriter.WriteAttributeString("NumeratorOffset", oType.RootFolder.NumeratorOffset.ToString)
                End If

                ' Each item is written by EWSTypeWriter with the requested shape, so the shape
                ' decides which properties appear.
                If oType.RootFolder.Item IsNot Nothing Then
                    xmlWriter.WriteStartElement("t", "Items", "http://schemas.microsoft.com/exchange/services/2006/types")
                    For Each oItem As EWS.ItemType In oType.RootFolder.Item
                        EWSTypeWriter.WriteType(xmlWriter, oItem, oShape)
                    Next
                    xmlWriter.WriteEndElement()
                End If
                xmlWriter.WriteEndElement()
            End If

        Else
            EWSTypeWriter.WriteResponseMessageErrorDetails(xmlWriter, oType)
        End If
        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Wraps each response message in FindItemResponse and ResponseMessages elements; it needs
    ''' Response from Execute and Request.ItemShape from ParseRequest.
    ''' </summary>
    Public Sub WriteResult(ByVal xmlWriter As System.Xml.XmlWriter)
        Const MethodName As String = "FindItem"
        xmlWriter.WriteStartElement("m", MethodName & "Response", "http://schemas.microsoft.com/exchange/services/2006/messages")
        ' ResponseMessages is given the messages namespace without a prefix, so XmlWriter reuses
        ' the m prefix already declared for that namespace on the enclosing element.
        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")
        For Each oResponse As EWS.FindItemResponseMessageType In Response.ResponseMessages.Items
            WriteType(xmlWriter, oResponse, Request.ItemShape)
        Next
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Writes the SOAP envelope, header and body start, then the result, then the body end; the
    ''' result has to sit between the two body calls.
    ''' </summary>
    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        Dim bRet As Boolean = True

        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)

        WriteResult(xmlWriter)

        WriteBodyEnd(xmlWriter)

        Return bRet
    End Function

End Class
