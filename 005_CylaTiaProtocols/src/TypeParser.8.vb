' Builds EWS request objects from XML elements: search restrictions, folder and item response
' shapes, user configuration names, folder ids, attachment ids, indexed page views and item id
' lists. Each parser walks an element's attributes or children, matches local names
' case-insensitively without checking namespaces, and fills the object passed ByRef, usually
' creating it when it is Nothing. Search expressions recurse: the RestrictionType parser hands
' each child to ParseSearchExpression, which sends And and Or back into ParseAndType and
' ParseOrType, so nested groups become a tree of SearchExpressionType. List parsers gather matches
' into a List and replace the ByRef array with its contents, giving an empty array when nothing
' matches. The namespace manager is never read here, only handed down, and every function except
' the ItemIdType list parser returns True whenever it completes.
Imports System.Xml
Imports System.Xml.Serialization
Imports CylaTia.Protocols.EWS

Partial Public Class TypeParser

    ''' <summary>
    ''' Turns each child of an Or element into one search expression, so the resulting Items array
    ''' keeps the children in document order.
    ''' </summary>
    Public Shared Function ParseOrType(xItem As XmlElement, ByRef oType As OrType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bRet As Boolean = True
        If oType Is Nothing Then oType = New OrType

        Dim lstItems As New List(Of SearchExpressionType)

        For Each xChild As XmlElement In xItem.ChildNodes
            Dim item As SearchExpressionType = Nothing
            ParseSearchExpression(xChild, item, nm)
            ' A child whose name ParseSearchExpression does not match leaves item as Nothing, and
            ' that Nothing is still added to the list.
            lstItems.Add(item)
        Next

        ' Items is replaced, not appended to, so parsing into an existing OrType discards its
        ' earlier operands.
        oType.Items = lstItems.ToArray()
        Return bRet
    End Function

    ''' <summary>
    ''' Works exactly like ParseOrType but builds an AndType; an And with three children yields an
    ''' Items array of length three.
    ''' </summary>
    Public Shared Function ParseAndType(xItem As XmlElement, ByRef oType As AndType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bRet As Boolean = True
        If oType Is Nothing Then oType = New AndType

        Dim lstItems As New List(Of SearchExpressionType)

        For Each xChild As XmlElement In xItem.ChildNodes
            Dim item As SearchExpressionType = Nothing
            ParseSearchExpression(xChild, item, nm)
            lstItems.Add(item)
        Next

        oType.Items = lstItems.ToArray()
        Return bRet
    End Function

    ''' <summary>
    ''' Dispatches on the element's lowercased local name, so "Or" and "or" both reach ParseOrType;
    ''' an unmatched name leaves oType untouched and still returns True.
    ''' </summary>
    Public Shared Function ParseSearchExpression(xItem As XmlElement, ByRef oType As SearchExpressionType, ByRef nm As XmlNamespaceManager) As Boolean
        Select Case xItem.LocalName.ToLower

            Case "contains"
                ' oType is declared as the base type, and VB converts it on the way into the
                ' narrower ByRef parameter and copies the new subtype object back on return.
                ParseContainsType(xItem, oType, nm)
                Exit Select

            Case "or"
                ' Or and And recurse through this method, so an Or inside an And produces an
                ' AndType whose Items contain an OrType.
                ParseOrType(xItem, oType, nm)
                Exit Select

            Case "isgreaterthanorequalto"
                ' All four comparison names go to the same parser, which receives the element
                ' itself and can read which comparison it is.
                ParseTwoOperandExpression(xItem, oType, nm)
                Exit Select

            Case "isgreaterthan"
                ParseTwoOperandExpression(xItem, oType, nm)
                Exit Select

            Case "islessthan"
                ParseTwoOperandExpression(xItem, oType, nm)
                Exit Select

            Case "isequalto"
                ParseTwoOperandExpression(xItem, oType, nm)
                Exit Select

            Case "and"
                ParseAndType(xItem, oType, nm)
                Exit Select
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Parses a Restriction element into its single root expression.
    ''' </summary>
    Public Shared Function Parse(oRootElement As XmlElement, ByRef oType As RestrictionType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bRet As Boolean = True
        If oType Is Nothing Then oType = New RestrictionType

        For Each xElement As XmlElement In oRootElement.ChildNodes

            ' Every child writes into the same Item slot, so when several recognized children
            ' appear the last one wins; unrecognized ones leave the slot as it was.
            ParseSearchExpression(xElement, oType.Item, nm)

        Next

        Return bRet
    End Function

    ''' <summary>
    ''' Fills a folder response shape from BaseShape and AdditionalProperties children and ignores
    ''' any other child.
    ''' </summary>
    Public Shared Function Parse(oRootElement As XmlElement, ByRef foldershape As FolderResponseShapeType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bRet As Boolean = True
        If foldershape Is Nothing Then foldershape = New FolderResponseShapeType
        Dim tmp As New FolderResponseShapeType

        For Each xChild As XmlElement In oRootElement.ChildNodes

            Select Case xChild.LocalName.ToLower

                Case "baseshape"
                    ' BaseShape goes to an overload without the namespace manager; VB writes the
                    ' ByRef property back after the call, so the shape is updated in place.
                    Parse(xChild, foldershape.BaseShape)
                    Exit Select

                Case "additionalproperties"
                    Parse(xChild, foldershape.AdditionalProperties, nm)
                    Exit Select

            End Select
        Next

        Return bRet
    End Function

    ''' <summary>
    ''' Fills an item response shape; besides the shape children it reads three optional flags, each
    ''' paired with its Specified property.
    ''' </summary>
    Public Shared Function Parse(xElement As XmlElement, ByRef itemShape As ItemResponseShapeType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bRet As Boolean = True
        If itemShape Is Nothing Then itemShape = New ItemResponseShapeType
        Dim tmp As New FolderResponseShapeType

        For Each xChild As XmlElement In xElement.ChildNodes

            Select Case xChild.LocalName.ToLower

                Case "baseshape"
                    Parse(xChild, itemShape.BaseShape)
                    Exit Select

                Case "additionalproperties"
                    Parse(xChild, itemShape.AdditionalProperties, nm)
                    Exit Select

                Case "includemimecontent"
                    ' StringToBool writes the parsed value through the ByRef property, and its
                    ' Boolean result becomes the Specified flag, so the flag is set only as far as
                    ' that call reports success.
                    itemShape.IncludeMimeContentSpecified = EWSUtility.StringToBool(xChild.InnerText, itemShape.IncludeMimeContent)
                    Exit Select

                Case "bodytype"
                    ' The BodyType overload likewise returns the flag that marks BodyType as
                    ' present.
                    itemShape.BodyTypeSpecified = Parse(xChild, itemShape.BodyType)
                    Exit Select

                Case "filterhtmlcontent"
                    itemShape.FilterHtmlContentSpecified = EWSUtility.StringToBool(xChild.InnerText, itemShape.FilterHtmlContent)
                    Exit Select

            End Select
        Next

        Return bRet
    End Function

    Public Shared Function Parse(xElement As XmlElement, ByRef oType As UserConfigurationNameType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bRet As Boolean = True
        ' Unlike the other parsers, this one always starts from a new object, discarding whatever
        ' the caller passed in.
        oType = New UserConfigurationNameType

        For Each xAtt As XmlAttribute In xElement.Attributes

            Select Case xAtt.LocalName.ToLower
                Case "name"
                    oType.Name = xAtt.Value
                    Exit Select
            End Select

        Next

        For Each xChild As XmlElement In xElement.ChildNodes

            Select Case xChild.LocalName.ToLower

                Case "distinguishedfolderid", "folderid"
                    ' Both folder id kinds share one slot; if both appear, the later child
                    ' replaces the earlier one.
                    ParseBase(xChild, oType.Item, nm)
                    Exit Select

            End Select
        Next

        Return bRet
    End Function

    ''' <summary>
    ''' Chooses the concrete folder id subtype from the element name, parses into a new instance,
    ''' then stores it in fid; any other name leaves fid unchanged.
    ''' </summary>
    Public Shared Function ParseBase(xItem As XmlElement, ByRef fid As BaseFolderIdType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bRet As Boolean = True

        Select Case xItem.LocalName.ToLower
            Case "distinguishedfolderid"
                Dim dfid As New DistinguishedFolderIdType
                Parse(xItem, dfid, nm)
                fid = dfid
                Exit Select

            Case "folderid"
                Dim ffid As New FolderIdType
                Parse(xItem, ffid, nm)
                fid = ffid
                Exit Select
        End Select

        Return bRet
    End Function

    ''' <summary>
    ''' Collects FolderId and DistinguishedFolderId children into one mixed array in document order,
    ''' skipping children with other names.
    ''' </summary>
    Public Shared Function Parse(oRootElement As XmlElement, ByRef folderIds As BaseFolderIdType(), ByRef nm As XmlNamespaceManager) As Boolean
        Dim bRet As Boolean = True
        Dim tmp As New List(Of BaseFolderIdType)

        For Each xChild As XmlElement In oRootElement.ChildNodes
            Select Case xChild.LocalName.ToLower

                Case "folderid"
                    Dim item As New FolderIdType
                    Parse(xChild, item, nm)
                    tmp.Add(item)
                    Exit Select

                Case "distinguishedfolderid"
                    Dim item As New DistinguishedFolderIdType
                    Parse(xChild, item, nm)
                    tmp.Add(item)
                    Exit Select

            End Select
        Next

        ' The caller's array is always replaced, becoming empty when no child matched.
        folderIds = tmp.ToArray
        bRet = True

        Return bRet
    End Function

    ''' <summary>
    ''' Copies the three attachment id attributes; attributes with other names are ignored and
    ''' missing ones leave the existing values in place.
    ''' </summary>
    Public Shared Function Parse(xElement As XmlElement, ByRef attachmentId As AttachmentIdType) As Boolean
        Dim bRet As Boolean = True
        If attachmentId Is Nothing Then attachmentId = New AttachmentIdType

        For Each xAttribute As XmlAttribute In xElement.Attributes

            Select Case xAttribute.LocalName.ToLowerInvariant
                Case "id"
                    attachmentId.Id = xAttribute.Value
                    Exit Select

                Case "rootitemid"
                    attachmentId.RootItemId = xAttribute.Value
                    Exit Select

                Case "rootitemchangekey"
                    attachmentId.RootItemChangeKey = xAttribute.Value
                    Exit Select
            End Select

        Next

        Return bRet
    End Function
    ''' <summary>
    ''' Builds one AttachmentIdType per AttachmentId child, ignoring other children.
    ''' </summary>
    Public Shared Function ParseAttachmentIds(xElement As XmlElement, ByRef attachmentIds As AttachmentIdType(), ByRef nm As XmlNamespaceManager) As Boolean
        Dim bRet As Boolean = True

        Dim lst As New List(Of AttachmentIdType)
        For Each xChild As XmlElement In xElement.ChildNodes

            Select Case xChild.LocalName.ToLower
                Case "attachmentid"
                    Dim foldershape As New AttachmentIdType
                    Parse(xChild, foldershape)
                    lst.Add(foldershape)
                    Exit Select

            End Select

        Next
        attachmentIds = lst.ToArray()
        Return bRet
    End Function

    ''' <summary>
    ''' Reads paging settings from attributes; none of the conversions is guarded, so a non-numeric
    ''' number or an unknown base point name throws out of this method.
    ''' </summary>
    Public Shared Function Parse(oRootElement As XmlElement, ByRef indexedPageView As IndexedPageViewType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bRet As Boolean = True
        If indexedPageView Is Nothing Then indexedPageView = New IndexedPageViewType

        For Each xnode As XmlNode In oRootElement.Attributes
            Select Case xnode.LocalName.ToLower

                Case "maxentriesreturned"
                    indexedPageView.MaxEntriesReturned = Integer.Parse(xnode.Value)
                    ' Only a positive value counts as specified: "25" sets 25 and True, while "0"
                    ' or "-3" is stored but left unspecified.
                    indexedPageView.MaxEntriesReturnedSpecified = (indexedPageView.MaxEntriesReturned > 0)
                    Exit Select

                Case "offset"
                    indexedPageView.Offset = Integer.Parse(xnode.Value)
                    Exit Select

                Case "basepoint"
                    ' Enum.Parse is case-sensitive here, so the attribute text must match a member
                    ' name exactly.
                    indexedPageView.BasePoint = CType([Enum].Parse(GetType(IndexBasePointType), xnode.Value), IndexBasePointType)
                    Exit Select

            End Select

        Next

        Return bRet
    End Function

    ''' <summary>
    ''' Reads only the Id attribute; other attributes are ignored.
    ''' </summary>
    Public Shared Function ParseRequestAttachmentId(oRootElement As XmlElement, ByRef oType As RequestAttachmentIdType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bRet As Boolean = True
        If oType Is Nothing Then oType = New RequestAttachmentIdType

        For Each xnode As XmlNode In oRootElement.Attributes
            Select Case xnode.LocalName.ToLower

                Case "id"
                    oType.Id = xnode.Value
                    Exit Select

            End Select

        Next

        Return bRet
    End Function

    ''' <summary>
    ''' Gathers AttachmentId children into request attachment ids and ignores other names.
    ''' </summary>
    Public Shared Function Parse(oRootElement As XmlElement, ByRef itemIds As RequestAttachmentIdType(), ByRef nm As XmlNamespaceManager) As Boolean
        Dim bRet As Boolean = True
        Dim tmp As New List(Of RequestAttachmentIdType)

        For Each xnode As XmlNode In oRootElement.ChildNodes
            ' The exact type check skips text, whitespace and comment nodes before the node is
            ' handed on as an element.
            If xnode.GetType Is GetType(XmlElement) Then

                Select Case xnode.LocalName.ToLower
                    Case "attachmentid"
                        Dim item As New RequestAttachmentIdType
                        ParseRequestAttachmentId(xnode, item, nm)
                        tmp.Add(item)
                        Exit Select
                End Select

            End If
        Next

        itemIds = tmp.ToArray
        bRet = True

        Return bRet
    End Function

    ''' <summary>
    ''' Parses every child node, with no name check, as an item id and keeps only those whose Parse
    ''' call returns True.
    ''' </summary>
    Public Shared Function Parse(oRootElement As XmlElement, ByRef itemIds As ItemIdType(), ByRef nm As XmlNamespaceManager) As Boolean
        Dim bRet As Boolean = True

        Try
            Dim tmp As New List(Of ItemIdType)

            For Each xItem As XmlNode In oRootElement.ChildNodes
                Dim item As New ItemIdType
                If Parse(xItem, item, nm) Then tmp.Add(item)
            Next

            itemIds = tmp.ToArray

        Catch ex As Exception
            ' On any exception the method returns False and itemIds keeps its previous value,
            ' because the array is assigned only after the loop finishes.
            bRet = False
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Builds a mixed array of plain and occurrence item ids in document order, skipping
    ''' non-element nodes and unmatched names.
    ''' </summary>
    Public Shared Function Parse(oRootElement As XmlElement, ByRef itemIds As BaseItemIdType(), ByRef nm As XmlNamespaceManager) As Boolean
        Dim bRet As Boolean = True
        Dim tmp As New List(Of BaseItemIdType)

        For Each xnode As XmlNode In oRootElement.ChildNodes
            If xnode.GetType Is GetType(XmlElement) Then

                Select Case xnode.LocalName.ToLower
                    Case "itemid"
                        Dim item As New ItemIdType
                        Parse(xnode, item, nm)
                        tmp.Add(item)
                        Exit Select
                    Case "occurrenceitemid"
                        Dim item As New OccurrenceItemIdType
                        ' Occurrence ids use their own parser, so each entry keeps the concrete
                        ' type matching its element name.
                        ParseOccurence(xnode, item, nm)
                        tmp.Add(item)
                        Exit Select
                End Select

            End If
        Next
        itemIds = tmp.ToArray
        bRet = True

        Return bRet
    End Function

End Class
