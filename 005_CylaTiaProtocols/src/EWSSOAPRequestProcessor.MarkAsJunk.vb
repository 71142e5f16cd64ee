' Serves a MarkAsJunk call. ParseRequest reads the IsJunk and MoveItem flags and the item ids. For
' each item the user may access, Execute loads the message and finds its sender. It adds that
' address to the mailbox's blacklist when marking as junk, or to its whitelist otherwise, and then
' optionally moves the message to the Junk E-Mail or Inbox folder. One response message is built
' per item id, and WriteResponse serializes them inside the SOAP envelope. The three methods must
' run in that order, because each uses the field the previous one set.
Option Explicit On
Imports CylaTia.MIME
Imports CylaTia.Protocols
Imports CylaTia.Protocols.EWS
Imports TypeParser = CylaTia.Protocols.TypeParser

Public Class MarkAsJunkRequestProcessor
    Inherits SOAPRequestProcessor

    Private Request As MarkAsJunkType
    Private Response As MarkAsJunkResponseType

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

#Region " Request Processing "

    Public Overrides Function ParseRequest() As Boolean
        Dim returnValue As Boolean = True

        Request = New MarkAsJunkType()
        ' The two flags are XML attributes of the method element, not child elements; absent
        ' attributes leave the flags at the values the new MarkAsJunkType holds.
        For Each xmlAttribute As System.Xml.XmlAttribute In oRequest.xMethodNode.Attributes
            Select Case xmlAttribute.LocalName.ToLowerInvariant
                Case "moveitem"
                    EWSUtility.StringToBool(xmlAttribute.Value, Request.MoveItem)
                Case "isjunk"
                    EWSUtility.StringToBool(xmlAttribute.Value, Request.IsJunk)

            End Select
        Next

        For Each xmlNode As System.Xml.XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case xmlNode.LocalName.ToLower
                Case "itemids"
                    TypeParser.Parse(xmlNode, Request.ItemIds, oRequest.nm)
            End Select
        Next
        Return returnValue
    End Function


    Public Overrides Function Execute() As Boolean
        Dim returnValue As Boolean = True

        Response = New MarkAsJunkResponseType
        Response.ResponseMessages = New ArrayOfResponseMessagesType
        Dim lrm = New List(Of ResponseMessageType)()
        Dim lit = New List(Of ItemsChoiceType4)()
        'get the item
        For Each oItemId As ItemIdType In Request.ItemIds
            lit.Add(ItemsChoiceType4.MarkAsJunkResponseMessage)
            Dim pathInfo = New ItemPathDetailsType()
            pathInfo.Parse(oItemId.Id, ItemPathDetailsType.PathObjectType.Unspecified)

            Dim rm = New MarkAsJunkResponseMessageType()

            ' check access to source mailbox
            Dim oMailUserAccess = New CylaTiaUtility.ResourceUserAccess(oRequest.User)
            ' Access is checked against the mailbox and folder encoded in the id. Without "F"
            ' access the item is neither listed nor moved, and its response message is added as
            ' created.
            oMailUserAccess.ValidateAccess(pathInfo, True)
            If oMailUserAccess.HasAccess("F") Then
                Dim sourceMail As New CylaTia.Messages.MailMessage
                sourceMail.Postoffice = GetPostoffice()
                sourceMail.UserName = pathInfo.Mailbox
                sourceMail.RelativeFolderPath = pathInfo.RelativePath
                sourceMail.MessageID = pathInfo.FileName
                ' Ids that encode no mailbox refer to the requesting user's own mailbox.
                If String.IsNullOrEmpty(sourceMail.UserName) Then
                    sourceMail.UserName = GetMailbox()
                End If

                ' Any failure while loading the message or updating the lists is swallowed, so the
                ' move step below still runs.
                Try
                    If sourceMail.GetMessage(True, True, False, False, True, False, False, "") Then

                        Dim senderAddress As Recipient = Nothing
                        ' The sender is taken from the first non-empty header among
                        ' X-Envelope-Sender, Return-Path and From, so the envelope sender wins
                        ' over the displayed From address.
                        Dim sFrom As String = sourceMail.GetHeaderValue("X-Envelope-Sender")
                        If Not String.IsNullOrEmpty(sFrom) Then
                            senderAddress = New Recipient(sFrom)
                        Else
                            sFrom = sourceMail.GetHeaderValue("Return-Path")
                            If Not String.IsNullOrEmpty(sFrom) Then
                                senderAddress = New Recipient(sFrom)
                            Else
                                sFrom = sourceMail.GetHeaderValue("From")
                                If Not String.IsNullOrEmpty(sFrom) Then
                                    senderAddress = New Recipient(sFrom)
                                End If
                            End If
                        End If
                        ' Without a sender address no list entry is made, but the move below still
                        ' happens.
                        If senderAddress IsNot Nothing AndAlso Not String.IsNullOrEmpty(senderAddress.EMailAddress) Then
                            If (Request.IsJunk) Then
                                Dim blacklist = New CylaTia.Administration.MailboxBlacklist
                                blacklist.Account = sourceMail.Postoffice
                                blacklist.Mode = 0 'sender
                                blacklist.User = sourceMail.UserName
                                blacklist.Value = senderAddress.EMailAddress
                                Dim newID As Long = blacklist.Add
                            Else
                                Dim whitelist = New CylaTia.Administration.MailboxWhitelist
                                whitelist.Account = sourceMail.Postoffice
                                whitelist.Mode = 0 'sender
                                whitelist.User = sourceMail.UserName
                                whitelist.Value = senderAddress.EMailAddress
                                Dim newID As Long = whitelist.Add
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try

                'prepare move
                Dim pathInfoDst = pathInfo.GetClone()
                ' The destination keeps the source mailbox and file name and changes only the
                ' folder.
                If Request.IsJunk Then
                    pathInfoDst.RelativePath = "/Junk E-Mail"
                Else
                    pathInfoDst.RelativePath = "/Inbox"

                End If

                'check if move is required
                If Request.MoveItem Then
                    Dim r = New CylaTia.Messages.MailMessage.MoveItemsResult()

                    'move item
                    Dim result As Integer = sourceMail.MoveMessages(pathInfoDst.RelativePath, r)
                    ' MoveMessages returns a count; a positive value means the message reached the
                    ' destination, whose encoded path becomes the new item id.
                    If result > 0 Then
                        rm.MovedItemId = New ItemIdType()
                        rm.MovedItemId.Id = pathInfoDst.GetEncodedPath(True, "")
                        ' The change key is derived from the destination path and from the flags
                        ' of the first moved item reported in r.
                        rm.MovedItemId.ChangeKey = EWSUtility.GetStoreItemChangeKey(pathInfoDst, r.Items.FirstOrDefault().Flags, Nothing, False)
                        EWSSOAPRequest.LogDebug("Moved: " & pathInfo.GetFullyQualifiedPath(True, Nothing) & "->" & pathInfoDst.GetFullyQualifiedPath(True, Nothing) & " (" & rm.MovedItemId.ChangeKey & ")", oRequest.User, oRequest.RequestId, Nothing)

                        EWSUtility.SetSuccessResponseMessage(rm, Nothing)
                    Else
                        EWSSOAPRequest.LogDebug("Move Failed: " & pathInfo.GetFullyQualifiedPath(True, Nothing), oRequest.User, oRequest.RequestId, Nothing)
                        EWSUtility.SetErrorResponseMessage(rm, ResponseCodeType.ErrorItemNotFound, Nothing)
                    End If
                End If
            End If
            lrm.Add(rm)
        Next

        Response.ResponseMessages.Items = lrm.ToArray()
        Response.ResponseMessages.ItemsElementName = lit.ToArray()
        Return returnValue
    End Function

#End Region

#Region " Response Functions "
    ''' <summary>
    ''' Writes MarkAsJunkResponse wrapping ResponseMessages, with each message emitted by the shared
    ''' base-type writer; the two end calls close those elements innermost first.
    ''' </summary>
    Public Sub WriteResult(ByVal xmlWriter As Xml.XmlWriter)

        xmlWriter.WriteStartElement("m", "MarkAsJunkResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")

        xmlWriter.WriteStartElement("ResponseMessages",
                            "http://schemas.microsoft.com/exchange/services/2006/messages")

        For Each oType As ResponseMessageType In Response.ResponseMessages.Items
            EWSTypeWriter.WriteBaseType(xmlWriter, CType(oType, MarkAsJunkResponseMessageType))

        Next
        xmlWriter.WriteEndElement()

        xmlWriter.WriteEndElement()
    End Sub

    Public Overrides Function WriteResponse(ByRef xmlWriter As Xml.XmlWriter) As Boolean
        Dim returnValue As Boolean = True

        ' The envelope, header and body are opened before the result and the body is closed after
        ' it, so the elements nest.
        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)

        WriteResult(xmlWriter)

        WriteBodyEnd(xmlWriter)

        Return returnValue
    End Function
#End Region
End Class
