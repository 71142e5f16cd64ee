' Serves the EWS GetAttachment operation. ParseRequest reads the attachment shape and IDs from the
' SOAP method node into Request. Execute passes them to GetAttachments and turns the
' per-attachment results into Response, and WriteResponse writes Response inside the SOAP
' envelope. GetAttachments reads contact attachments through the store, calendar attachments
' through the calendar item helper, and all other attachments by loading the message's MIME and
' picking boundaries by ordinal. Calls have to run in the order ParseRequest, Execute,
' WriteResponse, because each one reads the field the previous one filled.
Imports CylaTia.Protocols.EWSUtility
Imports System.Xml
Imports CylaTia.Protocols.EWS

Public Class GetAttachmentRequestProcessor
  Inherits SOAPRequestProcessor

  ''' <summary>
  ''' Filled by ParseRequest and read by Execute. Response is filled by Execute and read by
  ''' WriteResult.
  ''' </summary>
  Public Request As GetAttachmentType = Nothing
  Public Response As GetAttachmentResponseType = Nothing

  Public Class AttachmentResults
    Inherits List(Of AttachmentResult)

    ''' <summary>
    ''' Marks every collected item as inline, setting both IsInline and its Specified flag, before
    ''' returning the items as an array.
    ''' </summary>
    Public Function GetAttachmentArray() As AttachmentType()
      Dim att As New List(Of AttachmentType)
      For Each r As AttachmentResult In Me
        r.Item.IsInlineSpecified = True
        r.Item.IsInline = True
        att.Add(r.Item)
      Next
      Return att.ToArray()
    End Function

  End Class

  ''' <summary>
  ''' Pairs an attachment with its lookup outcome. A failed lookup keeps Item as Nothing and sets
  ''' ResponseCode to ErrorItemNotFound.
  ''' </summary>
  Public Class AttachmentResult
    Public Item As AttachmentType
    Public ResponseCode As ResponseCodeType
  End Class

  Public Sub New(oSOAPRequest As EWSSOAPRequest)
    MyBase.New(oSOAPRequest)
  End Sub
  ''' <summary>
  ''' Matches each child of the method element by its lower-cased local name, so "AttachmentIds" and
  ''' "attachmentids" both parse. Any other element only raises a warning assert and is skipped.
  ''' Always returns True.
  ''' </summary>
  Public Overrides Function ParseRequest() As Boolean
    Dim success As Boolean = True

    Request = New GetAttachmentType
    With Request
      Dim oChildNode As XmlElement
      For Each oChildNode In oRequest.xMethodNode.ChildNodes
        Select Case oChildNode.LocalName.ToLower
          Case "attachmentshape"
            Call TypeParser.Parse(oChildNode, .AttachmentShape, oRequest.nm)

          Case "attachmentids"
            Call TypeParser.Parse(oChildNode, .AttachmentIds, oRequest.nm)

          Case Else
            DoAssert("warning")

        End Select
      Next
    End With
    Return success
  End Function

  ''' <summary>
  ''' Always returns True. Failure for a single attachment is reported through ResponseCode in
  ''' attachments, which is replaced with a fresh list even when nothing was requested.
  ''' </summary>
  Public Function GetAttachments(attachmentIds() As AttachmentIdType, ByRef attachments As AttachmentResults, attachmentShape As AttachmentResponseShapeType) As Boolean
    Dim success As Boolean = True
    Dim attResults As New AttachmentResults

    ' Groups the requested IDs. Each entry in ItemsFolders carries the PathDetails of one stored
    ' item and enumerates the IDs requested from it. If Parse fails, the result list stays empty.
    Dim collatedIds As New CylaTiaUtility.FolderCollatedAttachmentIdList
    If Not collatedIds.Parse(attachmentIds) Then
      ' nothing requested, nothing found
    Else
      For Each i In collatedIds.ItemsFolders
        Dim valid As Boolean = True

        Dim messageFilePath As String = i.Value.PathDetails.GetMessageFilePath
        Dim folderClass As String = i.Value.PathDetails.GetFolderClass

        ' Contact attachments come from the store instead of from MIME. Every attachment of the
        ' contact is added, not only the requested IDs.
        If folderClass = "IPF.Contact" Then ' We can get to contacts a different way
          Dim availableAttachments As List(Of AttachmentType) = Nothing
          Dim store As New StoreItem
          store.Postoffice = i.Value.PathDetails.Postoffice
          store.Mailbox = i.Value.PathDetails.Mailbox
          store.Folder = i.Value.PathDetails.GetStoreRelativeFolderPath
          store.MessageClass = GetStoreClassFromItemPath(i.Value.PathDetails)

          ' A failure at any step (opening the folder, selecting the item, reading the
          ' attachments) marks the whole group invalid. CloseFolder runs in every case.
          If store.OpenFolder() > 0 Then
            If store.SelectItem(i.Value.PathDetails.FileName) > 0 Then
              Dim path As String = i.Value.PathDetails.GetEncodedPath(True)
              If EWSItemContact.GetStoreContactAttachments(availableAttachments, store, i.Value.PathDetails.FileName, path, True) Then
                For Each a As AttachmentType In availableAttachments
                  Dim r As New AttachmentResult
                  r.Item = a
                  r.ResponseCode = ResponseCodeType.NoError
                  attResults.Add(r)
                Next
              Else
                valid = False
              End If
            Else
              valid = False
            End If
          Else
            valid = False
          End If
          store.CloseFolder()
        ElseIf folderClass = "IPF.Appointment" Then
          Dim availableAttachments As List(Of AttachmentType) = Nothing
          ' The full list of requested IDs is passed along. A missing or empty result list counts
          ' as not found.
          If EWSItemCalendar.GetStoreAttachments(availableAttachments, i.Value.PathDetails, Nothing, True, attachmentIds, oRequest) Then
            If availableAttachments IsNot Nothing AndAlso availableAttachments.Count > 0 Then
              For Each a As AttachmentType In availableAttachments
                Dim r As New AttachmentResult
                r.Item = a
                r.ResponseCode = ResponseCodeType.NoError
                attResults.Add(r)
              Next
            Else
              valid = False
            End If
          Else
            valid = False
          End If
        Else
          Dim oMIME As New CylaTia.MIME.MIMEMessage
          Dim messageDirectory As New IO.DirectoryInfo(messageFilePath)
          If oMIME.Load(messageDirectory, True) Then
            Dim attBoundaries As New List(Of MIME.MIMEBoundary)

            ' For items with these extensions that have exactly two boundaries, the second
            ' boundary is given an attachment disposition before the boundaries are listed.
            Select Case i.Value.PathDetails.GetExtension.ToLower
              Case "tsk", ".cal"
                If oMIME.BoundaryList.Count = 2 Then
                  oMIME.BoundaryList(1).ContentDisposition = "attachment"
                End If
            End Select

            CylaTiaUtility.ListBoundaries(oMIME, attBoundaries, True, True)

            For Each rmItem As RequestAttachmentIdType In i.Value
              Dim oItemId As AttachmentIdType = DirectCast(rmItem, AttachmentIdType)
              Dim attachmentKey As String = CylaTiaUtility.FolderCollatedAttachmentIdList.GetAttachmentKey(oItemId)
              Dim attachmentIndex As Integer = -1
              ' The attachment key is an ordinal into attBoundaries, so key "2" selects the third
              ' listed boundary. A non-numeric key leaves the index at -1, so no boundary matches
              ' and no result is added for that ID.
              If IsNumeric(attachmentKey) Then
                attachmentIndex = CInt(attachmentKey)
              Else
                DoAssert("suspicious")
              End If

              Dim index As Integer = 0
              For Each b As MIME.MIMEBoundary In attBoundaries
                If attachmentIndex = index Then
                  Dim oFileAttachment As New FileAttachmentType


                  GetAttachmentFromBoundary(b, oFileAttachment, attachmentShape, True)
                  With oFileAttachment
                    ' The returned ID echoes the requested Id and RootItemId, which lets the
                    ' caller match each result to its request.
                    .AttachmentId = New AttachmentIdType
                    .AttachmentId.Id = oItemId.Id
                    .AttachmentId.RootItemId = oItemId.RootItemId


                    ' A Content-ID such as "<img1@host>" is stored as "img1@host". Any non-empty
                    ' Content-ID also marks the attachment as inline.
                    If b.ContentId IsNot Nothing AndAlso b.ContentId.Length > 0 Then
                      If b.ContentId.StartsWith("<") Then
                        .ContentId = b.ContentId.Substring(1).TrimEnd(">"c)
                      Else
                        .ContentId = b.ContentId
                      End If
                      .IsInlineSpecified = True
                      .IsInline = True
                    End If

                    .LastModifiedTimeSpecified = True
                    ' The last write time of the message directory is used as the attachment's
                    ' modification time.
                    .LastModifiedTime = messageDirectory.LastWriteTimeUtc
                    ' The name falls back from the ordinal name to the Content-Disposition name,
                    ' then to the Content-Type name, and ends as an empty string rather than
                    ' Nothing.
                    .Name = EWSItemMessage.GetOrdinalAttachmentNameFromContentId(.ContentId, index)
                    If String.IsNullOrEmpty(.Name) Then
                      .Name = b.ContentDispositionName
                    End If

                    If String.IsNullOrEmpty(.Name) Then
                      .Name = b.ContentTypeName
                    End If

                    If String.IsNullOrEmpty(.Name) Then
                      .Name = ""
                    End If

                  End With

                  Dim r As New AttachmentResult
                  r.Item = oFileAttachment
                  r.ResponseCode = ResponseCodeType.NoError
                  attResults.Add(r)
                  ' Only the boundary at the requested ordinal is used, and the scan stops there.
                  Exit For
                End If
                index = index + 1
              Next
            Next
          Else
            valid = False
          End If
        End If

        ' Every requested ID in the failed group gets an ErrorItemNotFound result. Exit For then
        ' stops the folder loop, so later groups produce no results.
        If Not valid Then
          For Each rmItem As RequestAttachmentIdType In i.Value
            Dim oItemId As AttachmentIdType = DirectCast(rmItem, AttachmentIdType)
            Dim r As New AttachmentResult
            r.Item = Nothing
            r.ResponseCode = ResponseCodeType.ErrorItemNotFound
            attResults.Add(r)
          Next
          Exit For
        End If
      Next

    End If
    attachments = attResults
    Return success
  End Function
  Public Overrides Function Execute() As Boolean
    Dim success As Boolean = True

    Dim attResults As New AttachmentResults
    GetAttachments(Request.AttachmentIds, attResults, Request.AttachmentShape)

    Response = New GetAttachmentResponseType
    Dim iList As New List(Of AttachmentInfoResponseMessageType)
    Dim t As New List(Of ItemsChoiceType4)
    Response.ResponseMessages = New ArrayOfResponseMessagesType
    Dim messagePerAttachment As Boolean = True
    ' Builds one response message per result. A failed result still gets a message holding a
    ' Nothing attachment, and any code other than NoError is reported as
    ' ErrorCannotOpenFileAttachment.
    If messagePerAttachment Then
      For Each r As AttachmentResult In attResults
        Dim imsg As New AttachmentInfoResponseMessageType
        Dim oItemAttachments As New List(Of AttachmentType)
        oItemAttachments.Add(r.Item)
        imsg.Attachments = oItemAttachments.ToArray

        If r.ResponseCode = ResponseCodeType.NoError Then
          SetSuccessResponseMessage(imsg)
        Else
          If r.Item IsNot Nothing Then
            EWSSOAPRequest.LogDebug("Attachment Missing: " & r.Item.AttachmentId.Id, oRequest.User, oRequest.RequestId, Nothing)
          Else
            EWSSOAPRequest.LogDebug("Attachment Missing", oRequest.User, oRequest.RequestId, Nothing)
          End If
          SetErrorResponseMessage(imsg, ResponseCodeType.ErrorCannotOpenFileAttachment)
        End If
        iList.Add(imsg)

        ' ItemsElementName is a parallel array, so each added message needs an element-name entry
        ' at the same index.
        t.Add(ItemsChoiceType4.GetAttachmentResponseMessage)
      Next
    Else
      ' Builds a single combined message that succeeds only when the number of results equals the
      ' number of requested IDs. Contacts can return more results than were requested, and that
      ' also counts as a mismatch.
      Dim imsg As New AttachmentInfoResponseMessageType
      imsg.Attachments = attResults.GetAttachmentArray
      If attResults.Count = Request.AttachmentIds.Count Then
        SetSuccessResponseMessage(imsg)
      Else
        EWSSOAPRequest.LogDebug("Error Attachment Mismatch: " & Request.AttachmentIds.Count & " attachments were requested, " & attResults.Count & " were found", oRequest.User, oRequest.RequestId, Nothing)
        SetErrorResponseMessage(imsg, ResponseCodeType.ErrorCannotOpenFileAttachment)
      End If
      iList.Add(imsg)
      t.Add(ItemsChoiceType4.GetAttachmentResponseMessage)
    End If

    Response.ResponseMessages.Items = iList.ToArray
    Response.ResponseMessages.ItemsElementName = t.ToArray

    Return success
  End Function

  ''' <summary>
  ''' Needs Response set by Execute. Writes each response message as GetAttachmentResponseMessage
  ''' inside m:GetAttachmentResponse/ResponseMessages, in the EWS messages namespace.
  ''' </summary>
  Public Sub WriteResult(xmlWriter As System.Xml.XmlWriter)
    xmlWriter.WriteStartElement("m", "GetAttachmentResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")

    xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")
    For Each r As AttachmentInfoResponseMessageType In Response.ResponseMessages.Items
      EWSTypeWriter.WriteType(xmlWriter, r, "GetAttachmentResponseMessage")
    Next
    xmlWriter.WriteEndElement()

    xmlWriter.WriteEndElement()
  End Sub
  ''' <summary>
  ''' Opens the envelope, header and body before writing the result, then closes the body. Always
  ''' returns True.
  ''' </summary>
  Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
    Dim success As Boolean = True

    WriteEnvelopeStart(xmlWriter)
    WriteHeader(xmlWriter)
    WriteBodyStart(xmlWriter, True, True)

    WriteResult(xmlWriter)

    WriteBodyEnd(xmlWriter)

    Return success
  End Function

End Class
