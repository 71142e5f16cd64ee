' Answers an EWS FindFolder SOAP request. ParseRequest fills Request from the method node's
' traversal attribute and its ParentFolderIds, FolderShape and Restriction elements. Execute
' resolves each parent id to a store path, lists subfolders through MailFolders, filters them by
' parent and restriction, and stores a single FindFolderResponseMessage in Response. WriteResponse
' then writes that message inside the SOAP envelope, using the requested folder shape. Execute
' reads Request and WriteResult reads Response, so ParseRequest, Execute and WriteResponse must
' run in that order.
Imports System
Imports System.Data
Imports System.Xml
Imports System.IO
Imports CylaTia.Administration
Imports CylaTia.Protocols.EWS
Imports System.Collections.Generic

Public Class FindFolderRequestProcessor
    Inherits SOAPRequestProcessor

    ''' <summary>
    ''' Stays Nothing until ParseRequest runs; Execute and WriteResult both read it.
    ''' </summary>
    Public Request As FindFolderType = Nothing
    ''' <summary>
    ''' Built by Execute; WriteResult iterates its ResponseMessages.Items, so it must be set before
    ''' a response is written.
    ''' </summary>
    Public Response As FindFolderResponseType = Nothing

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    ''' <summary>
    ''' Always returns True. Unknown child elements only raise a DoAssert warning and are skipped,
    ''' while an unrecognised traversal value makes Enum.Parse throw rather than return False.
    ''' </summary>
    Public Overrides Function ParseRequest() As Boolean
        Dim bSuccess As Boolean = True

        Request = New FindFolderType()

        If (oRequest.xMethodNode.Attributes IsNot Nothing) Then
            For Each Attrib As XmlAttribute In oRequest.xMethodNode.Attributes
                Dim tagName As String = Attrib.LocalName.ToLower

                ' Only the attribute name is lowercased. The value goes to the case-sensitive
                ' Enum.Parse overload, so it must match a member name exactly, such as "Shallow"
                ' or "Deep". Without the attribute, Traversal keeps FindFolderType's default.
                If (tagName = "traversal") Then Request.Traversal = CType([Enum].Parse(GetType(FolderQueryTraversalType), Attrib.Value), FolderQueryTraversalType)
            Next
        End If

        ' Element names are matched case-insensitively. The parsed values land in Request, where
        ' Execute reads them.
        For Each el As XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case el.LocalName.ToLower
                Case "parentfolderids" : TypeParser.Parse(el, Request.ParentFolderIds, oRequest.nm)
                Case "foldershape" : TypeParser.Parse(el, Request.FolderShape, oRequest.nm)
                Case "restriction" : TypeParser.Parse(el, Request.Restriction, oRequest.nm)
                Case Else : DoAssert("Warning: FindFolder Unhandled Element")
            End Select
        Next

        Return bSuccess
    End Function

    ''' <summary>
    ''' Normalises a store path to one with a leading slash, for example "/$root/Inbox" to "/Inbox",
    ''' "/$ROOT" to "/", and "Inbox" to "/Inbox". Nothing or "" yields "". The $root test ignores
    ''' case, but the kept remainder keeps its original case.
    ''' </summary>
    Public Shared Function ItemPathToRelativePath(ByVal ItemPath As String) As String
        If (String.IsNullOrEmpty(ItemPath) = False) Then
            Dim pathLower = ItemPath.ToLowerInvariant()

            If (pathLower.ToLower.StartsWith("/$root")) Then
                ItemPathToRelativePath = ItemPath.Substring(6)
                If (String.IsNullOrEmpty(ItemPathToRelativePath)) Then ItemPathToRelativePath = "/"
            ElseIf (pathLower.StartsWith("/") = False) Then
                ItemPathToRelativePath = "/" & ItemPath
            Else
                ItemPathToRelativePath = ItemPath
            End If
        Else
            ItemPathToRelativePath = ""
        End If

    End Function

    ''' <summary>
    ''' Resolves id to a path and compares it with each requested parent. Deep uses a case-sensitive
    ''' prefix test, so "/Inbox/Sub" matches parent "/Inbox". Other traversals need case-insensitive
    ''' equality. The result is False when id cannot be resolved or arrIds is Nothing, and once True
    ''' it stays True for the remaining iterations.
    ''' </summary>
    Public Shared Function FolderMatches(ByVal id As BaseFolderIdType, ByVal arrIds() As BaseFolderIdType, ByVal Traversal As FolderQueryTraversalType, ByVal oUser As EWSUser) As Boolean
        FolderMatches = False
        Dim oParenID As ItemPathDetailsType = EWSUtility.GetItemPathDetailsFromFolderId(id, oUser, False)

        If (oParenID Is Nothing) = False Then
            Dim urlFolderIdRelative As String = ItemPathToRelativePath(oParenID.RelativePath)

            If (arrIds Is Nothing = False) Then
                For Each ParentFolderId As BaseFolderIdType In arrIds
                    Dim oFolderId As ItemPathDetailsType = EWSUtility.GetItemPathDetailsFromFolderId(ParentFolderId, oUser, False)

                    If (Traversal = FolderQueryTraversalType.Deep) Then
                        If (urlFolderIdRelative.StartsWith(ItemPathToRelativePath(oFolderId.RelativePath))) Then FolderMatches = True
                    ElseIf (ItemPathToRelativePath(oParenID.RelativePath.ToLowerInvariant()) = ItemPathToRelativePath(oFolderId.RelativePath.ToLowerInvariant())) Then
                        FolderMatches = True
                    End If
                Next
            End If
        End If
    End Function

    ''' <summary>
    ''' Only two restriction shapes are evaluated: an Or of Contains tests on FolderClass, and
    ''' IsGreaterThan on TotalCount against a constant. No restriction, or any other top-level type,
    ''' lets every folder through.
    ''' </summary>
    Public Function FolderMatchesRestriction(ByVal oFolder As EWS.BaseFolderType, ByVal oRestriction As RestrictionType) As Boolean
        FolderMatchesRestriction = False

        If (oRestriction Is Nothing = False) Then
            If (oRestriction.Item.GetType() Is GetType(OrType)) Then
                Dim OrClause As OrType = CType(oRestriction.Item, OrType)
                Dim bMatch As Boolean = False

                For Each se As SearchExpressionType In OrClause.Items
                    If (se.GetType Is GetType(ContainsExpressionType)) Then
                        Dim FieldValue As String = ""
                        Dim containsType As ContainsExpressionType = CType(se, ContainsExpressionType)
                        ' A direct cast, so the Contains target must be an unindexed field path.
                        ' For any field other than folderFolderClass, FieldValue stays "" and is
                        ' compared as such.
                        Dim ptuft As PathToUnindexedFieldType = CType(containsType.Item, PathToUnindexedFieldType)

                        If (ptuft.FieldURI = UnindexedFieldURIType.folderFolderClass) Then
                            FieldValue = oFolder.FolderClass
                        End If

                        ' ExactPhrase is case-sensitive equality and Prefixed a case-sensitive
                        ' StartsWith. FullString is a case-insensitive substring test, so
                        ' "ipf.note" matches FolderClass "IPF.Note". Any other mode leaves bMatch
                        ' as set by the previous expression.
                        Select Case (containsType.ContainmentMode)
                            Case ContainmentModeType.ExactPhrase : bMatch = (FieldValue = containsType.Constant.Value)
                            Case ContainmentModeType.Prefixed : bMatch = (FieldValue.StartsWith(containsType.Constant.Value))
                            Case ContainmentModeType.FullString : bMatch = (FieldValue.ToLower().Contains(containsType.Constant.Value.ToLower()))
                        End Select

                        If (bMatch) Then
                            FolderMatchesRestriction = True
                            Exit For
                        End If
                    End If

                Next

            ElseIf (oRestriction.Item.GetType() Is GetType(IsGreaterThanType)) Then
                Dim oIsGreaterThan As IsGreaterThanType = CType(oRestriction.Item, IsGreaterThanType)
                ' The left side must also be an unindexed field path. Only folderTotalCount with a
                ' constant comparand can yield True; every other comparand branch leaves the
                ' result False.
                Dim piop As PathToUnindexedFieldType = CType(oIsGreaterThan.Item, PathToUnindexedFieldType)

                If (piop.FieldURI = UnindexedFieldURIType.folderTotalCount) Then
                    If (oIsGreaterThan.FieldURIOrConstant.Item.GetType() Is GetType(ConstantValueType)) Then
                        Dim constant As ConstantValueType = CType(oIsGreaterThan.FieldURIOrConstant.Item, ConstantValueType)

                        ' The constant is parsed with Integer.Parse, so "3" keeps a folder with
                        ' TotalCount 5, and a non-numeric value throws FormatException.
                        If (oFolder.TotalCount > Integer.Parse(constant.Value)) Then
                            FolderMatchesRestriction = True
                        End If
                    ElseIf (oIsGreaterThan.FieldURIOrConstant.Item.GetType() Is GetType(PathToExtendedFieldType)) Then
                    ElseIf (oIsGreaterThan.FieldURIOrConstant.Item.GetType() Is GetType(PathToUnindexedFieldType)) Then
                    ElseIf (oIsGreaterThan.FieldURIOrConstant.Item.GetType() Is GetType(PathToIndexedFieldType)) Then
                    ElseIf (oIsGreaterThan.FieldURIOrConstant.Item.GetType() Is GetType(BasePathToElementType)) Then
                    End If
                End If

            Else
                FolderMatchesRestriction = True
            End If
        Else
            FolderMatchesRestriction = True
        End If

    End Function

    ''' <summary>
    ''' Always returns True. Overwrites oBF.ExtendedProperty with three fixed tags built here and
    ''' fills EffectiveRights only when it is still Nothing, so rights set earlier are kept.
    ''' </summary>
    Public Shared Function GetExtendedFolderProperties(ByRef pathDetails As ItemPathDetailsType, ByRef oBF As EWS.BaseFolderType, ByVal UserAccess As CylaTiaUtility.ResourceUserAccess) As Boolean
        GetExtendedFolderProperties = True

        Dim creationTime As DateTime
        ' The store's _index.xml write time stands in for the timestamp; when that file is
        ' missing, the current UTC time is used.
        If (System.IO.File.Exists(pathDetails.GetStoreFolderPath & "\_index.xml")) Then
            creationTime = System.IO.File.GetLastWriteTimeUtc(pathDetails.GetStoreFolderPath & "\_index.xml")
        Else
            creationTime = Now.ToUniversalTime
        End If

        Dim extProps As New List(Of ExtendedPropertyType)

        ' Last Modified
        EWSUtility.AddExtendedPropertyTag(extProps, "0x670A", EWS.MapiPropertyTypeType.SystemTime, creationTime, False, EWS.DistinguishedPropertySetType.Meeting)
        EWSUtility.AddExtendedPropertyTag(extProps, "0x670b", EWS.MapiPropertyTypeType.Integer, "0", False, EWS.DistinguishedPropertySetType.Meeting)
        EWSUtility.AddExtendedPropertyTag(extProps, "0x10F4", EWS.MapiPropertyTypeType.Boolean, False, False, EWS.DistinguishedPropertySetType.Meeting)

        oBF.ExtendedProperty = extProps.ToArray()

        If (oBF.EffectiveRights Is Nothing) Then
            EWSUtility.GetEffectiveRights(UserAccess, oBF.EffectiveRights)
        End If

    End Function

    ''' <summary>
    ''' Runs in three phases: collect target paths, read their subfolders into
    ''' DirectoryBaseFolderList, then filter into FinalBaseFolderList. Always returns True with one
    ''' success message, whatever the number of parents.
    ''' </summary>
    Public Overrides Function Execute() As Boolean
        Execute = True

        Response = New FindFolderResponseType

        Dim responses As New List(Of EWS.ResponseMessageType)
        Dim rmTypes As New List(Of ItemsChoiceType4)

        Dim ffr As New FindFolderResponseMessageType()
        Dim FoldersList As New List(Of ItemPathDetailsType)


        If (Request.ParentFolderIds IsNot Nothing) Then

            For Each pfIdBase As EWS.BaseFolderIdType In Request.ParentFolderIds
                Dim FolderItemPath As ItemPathDetailsType = EWSUtility.GetItemPathDetailsFromFolderId(pfIdBase, oRequest.User, False)

                ' The exact-case root aliases Nothing, "", "/" and "/$ROOT" all become "\", the
                ' store's root path; a lowercase "/$root" is not rewritten here.
                If (String.IsNullOrEmpty(FolderItemPath.RelativePath) Or FolderItemPath.RelativePath = "/" Or FolderItemPath.RelativePath = "/$ROOT") Then
                    FolderItemPath.RelativePath = "\"
                End If

                FoldersList.Add(FolderItemPath)
            Next

        End If

        ' With no parent ids, the search starts at the root of this request's own postoffice and
        ' mailbox.
        If (FoldersList.Count = 0) Then
            Dim folderItemPathDetail As New ItemPathDetailsType()
            folderItemPathDetail.RelativePath = "\"
            folderItemPathDetail.Postoffice = Me.GetPostoffice
            folderItemPathDetail.Mailbox = Me.GetMailbox
            FoldersList.Add(folderItemPathDetail)
        End If

        Dim DirectoryBaseFolderList As New List(Of EWS.BaseFolderType)
        Dim FinalBaseFolderList As New List(Of EWS.BaseFolderType)

        For Each pathDetail As ItemPathDetailsType In FoldersList

            Dim bGetChildFolders As Boolean = True
            Dim oParentFolderId As String = ""
            Dim fp As New CylaTia.Folders.MailFolder.FolderProperties()

            ' The public root has no store folder of its own, so a root folder object is built
            ' here with a child count of 1. Its subfolders are listed only for Deep traversal.
            If (pathDetail.RelativePath.ToLowerInvariant = "$publicroot") Then
                Dim oBFT As EWS.BaseFolderType = New EWS.FolderType()
                SyncFolderHierarchyRequestProcessor.SetFolderBaseProps(oBFT, pathDetail.Mailbox, Me.GetPostoffice, "$PUBLIC", "Root", "$publicroot", "IPF.Note", "", "", 0, 0)

                oBFT.ChildFolderCountSpecified = True
                oBFT.ChildFolderCount = 1

                bGetChildFolders = (Request.Traversal = FolderQueryTraversalType.Deep)

                DirectoryBaseFolderList.Add(oBFT)
            Else
                ' Public paths carry "/$PUBLIC" as the parent id prefix, which CreateFolderObject
                ' receives and which is prepended to each child's relative path below.
                If (ItemPathDetailsType.IsPublicFolder(pathDetail.RelativePath)) Then
                    oParentFolderId = "/$PUBLIC"
                End If

                ' The shallow public request is checked against the user's access before the path
                ' is rewritten to the store's "\PUBLIC" folder.
                If (pathDetail.RelativePath.ToLowerInvariant = "\public" Or pathDetail.RelativePath.ToLowerInvariant = "$public") Then
                    ' Requesting to get shallow list of public folders
                    Dim oPermissions As New CylaTiaUtility.ResourceUserAccess(oRequest.User)
                    oPermissions.ValidateAccess(pathDetail, True)
                    pathDetail.RelativePath = "\PUBLIC"

                End If
            End If

            If (bGetChildFolders) Then
                Dim mfs As New MailFolders()
                ' The last argument is True for any traversal other than Shallow, so Deep lists
                ' all descendants rather than just the direct children.
                Dim ds As DataSet = mfs.GetFolders(Me.GetPostoffice, pathDetail.Mailbox, "", pathDetail.RelativePath, (Request.Traversal <> FolderQueryTraversalType.Shallow))

                Try
                    For Each dr As DataRow In ds.Tables(0).Rows
                        Dim oBFT As EWS.BaseFolderType = SyncFolderHierarchyRequestProcessor.CreateFolderObject(dr, pathDetail.Mailbox, Me.GetPostoffice, oParentFolderId)
                        ' The path is lowercased before building the ItemPathDetailsType used for
                        ' folder details, permissions and logging.
                        Dim strRelativePath As String = EWSUtility.NormalizeRelativePath(oParentFolderId & StoreIndexUtility.GetRowString(dr, "FolderRelativePath")).ToLowerInvariant
                        Dim path As New ItemPathDetailsType(strRelativePath, pathDetail.Mailbox, Me.GetPostoffice)

                        ' ChildFolderCount is set only when folder details are found; otherwise
                        ' ChildFolderCountSpecified keeps whatever CreateFolderObject set.
                        If (CylaTia.Folders.MailFolder.GetFolderDetails(fp, ItemPathDetailsType.GetStoreFolderPath(path.Postoffice, path.Mailbox, path.RelativePath, False), "")) Then
                            oBFT.ChildFolderCountSpecified = True
                            oBFT.ChildFolderCount = fp.NumChildren
                        End If

                        ' Extended properties and rights are computed only when a FolderShape was
                        ' sent, since each needs an access check per folder.
                        If (Request.FolderShape IsNot Nothing) Then
                            Dim permissions As New CylaTiaUtility.ResourceUserAccess(oRequest.User)
                            permissions.ValidateAccess(path, False)

                            GetExtendedFolderProperties(path, oBFT, permissions)
                        End If

                        EWSSOAPRequest.LogDebug("Resource Path: " & path.Postoffice & "/" & path.Mailbox & path.RelativePath & " [" & oBFT.DisplayName & "]", oRequest.User, oRequest.RequestId, Nothing)

                        DirectoryBaseFolderList.Add(oBFT)
                    Next
                Finally
                    ' Disposes the DataSet even when building a folder object throws.
                    If (ds IsNot Nothing) Then ds.Dispose()
                End Try
            End If

        Next

        ' Keeps a folder when no parent ids were sent, when it has no parent id, or when it is the
        ' root or message-folder root; otherwise FolderMatches decides. Survivors must then pass
        ' the restriction.
        For Each bf As EWS.BaseFolderType In DirectoryBaseFolderList
            Dim bMatchParentFolder As Boolean = False

            If (Request.ParentFolderIds Is Nothing) Then
                bMatchParentFolder = True
            ElseIf (Request.ParentFolderIds.Count = 0) Then
                bMatchParentFolder = True
            ElseIf (bf.ParentFolderId Is Nothing) Then
                bMatchParentFolder = True
            ElseIf (bf.DistinguishedFolderIdSpecified AndAlso (bf.DistinguishedFolderId = DistinguishedFolderIdNameType.root Or bf.DistinguishedFolderId = DistinguishedFolderIdNameType.msgfolderroot)) Then
                bMatchParentFolder = True
            Else
                bMatchParentFolder = FolderMatches(bf.ParentFolderId, Request.ParentFolderIds, Request.Traversal, oRequest.User)
            End If

            If (bMatchParentFolder) Then
                If (FolderMatchesRestriction(bf, Request.Restriction)) Then
                    FinalBaseFolderList.Add(bf)
                End If
            End If
        Next

        ffr.ResponseClass = EWS.ResponseClassType.Success
        ffr.ResponseCode = EWS.ResponseCodeType.NoError
        ffr.ResponseCodeSpecified = True
        ffr.RootFolder = New EWS.FindFolderParentType()

        ffr.RootFolder.IndexedPagingOffsetSpecified = True
        ' Paging is not applied: the offset and total both equal the result count and
        ' IncludesLastItemInRange is True, so every match is returned at once.
        ffr.RootFolder.IndexedPagingOffset = FinalBaseFolderList.Count

        ffr.RootFolder.TotalItemsInViewSpecified = True
        ffr.RootFolder.TotalItemsInView = FinalBaseFolderList.Count

        ffr.RootFolder.Folders = FinalBaseFolderList.ToArray()
        ffr.RootFolder.IncludesLastItemInRange = True
        ffr.RootFolder.IncludesLastItemInRangeSpecified = True

        responses.Add(ffr)
        rmTypes.Add(EWS.ItemsChoiceType4.FindFolderResponseMessage)

        Response.ResponseMessages = New ArrayOfResponseMessagesType()
        Response.ResponseMessages.Items = responses.ToArray
        Response.ResponseMessages.ItemsElementName = rmTypes.ToArray

    End Function

    ''' <summary>
    ''' Writes FindFolderResponse with the "m" prefix and ResponseMessages in the same messages
    ''' namespace. Each item is cast to FindFolderResponseMessageType, which holds because Execute
    ''' adds only that type. FolderShape is passed so the writer can choose which folder properties
    ''' to emit.
    ''' </summary>
    Public Sub WriteResult(ByVal xmlWriter As XmlWriter)
        xmlWriter.WriteStartElement("m", "FindFolderResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")

        For Each oResponse As EWS.FindFolderResponseMessageType In Response.ResponseMessages.Items
            EWSTypeWriter.WriteType(xmlWriter, oResponse, Request.FolderShape)
        Next

        ' The two end calls close ResponseMessages and then FindFolderResponse, in reverse order
        ' of opening.
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes envelope start, header, body start, the result and body end in that order, and always
    ''' returns True.
    ''' </summary>
    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        WriteResponse = True

        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)

        WriteResult(xmlWriter)

        WriteBodyEnd(xmlWriter)
    End Function

End Class
