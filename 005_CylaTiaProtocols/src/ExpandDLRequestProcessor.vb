' Carries out an EWS ExpandDL request, returning the member addresses of a private distribution
' list that is stored as a contact group. ParseRequest reads the Mailbox element, Execute resolves
' its ItemId, checks the user's access and builds a single ExpandDLResponseMessage, and
' WriteResponse writes it inside the SOAP envelope. Each step reads the field set by the one
' before, so they must run in that order.
Imports CylaTia.Protocols.EWSUtility
Imports System.Xml
Imports System.Web
Imports CylaTia.Protocols.EWS

Public Class ExpandDLRequestProcessor
    Inherits SOAPRequestProcessor

    ''' <summary>
    ''' Filled by ParseRequest; Execute reads only its Mailbox.
    ''' </summary>
    Public Request As ExpandDLType = Nothing
    ''' <summary>
    ''' Built by Execute and read by WriteResult.
    ''' </summary>
    Public Response As ExpandDLResponseType = Nothing

    Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    Public Overrides Function ParseRequest() As Boolean
        ParseRequest = True

        Request = New ExpandDLType

        For Each oXmlElement As XmlElement In Me.oRequest.xMethodNode.ChildNodes
            Select Case oXmlElement.LocalName.ToLower
                Case "mailbox"
                    TypeParser.Parse(oXmlElement, Request.Mailbox, Me.oRequest.nm)
                Case Else
                    ' Any element other than Mailbox only raises a warning, and parsing still
                    ' returns True.
                    DoAssert("Warning: Unmapped CopyItem Parse Element")
            End Select
        Next
    End Function

    Public Overrides Function Execute() As Boolean
        Execute = True

        Response = New ExpandDLResponseType

        Dim oExpandDLResponseType As New ExpandDLResponseType

        Response.ResponseMessages = New ArrayOfResponseMessagesType

        Dim listResponseMessages As New List(Of ResponseMessageType)
        Dim listResponseElementName As New List(Of ItemsChoiceType4)

        ' Exactly one message is built, whatever happens, and the branches below set its success
        ' or error state.
        Dim oExpandDLResponseMessageType As New ExpandDLResponseMessageType

        ' A missing Mailbox is reported as ErrorAccessDenied, and a Mailbox without an ItemId as
        ' ErrorInvalidReferenceItem.
        If Request.Mailbox IsNot Nothing Then


            If Request.Mailbox.ItemId IsNot Nothing Then

                Dim oPathDetails As New ItemPathDetailsType

                ' Parses the ItemId into postoffice, mailbox, relative path and file name, which
                ' are used both for the access check and to find the group.
                oPathDetails.Parse(Request.Mailbox.ItemId)


                Dim access As New CylaTiaUtility.ResourceUserAccess(Me.oRequest.User)

                access.ValidateAccess(oPathDetails, True)

                If access.HasAccess("F") Then
                    ' Yay, we got access! Let's retrieve this mailbox contact (get it??)

                    If Request.Mailbox.MailboxTypeSpecified Then

                        Dim memberList As List(Of MemberType)
                        Dim addressList As List(Of EmailAddressType)

                        ' Only a PrivateDL mailbox is expanded here.
                        If Request.Mailbox.MailboxType = MailboxTypeType.PrivateDL Then

                            Dim oContactGroup As New CylaTia.MailboxContact.ContactGroup
                            oContactGroup.Postoffice = oPathDetails.Postoffice
                            oContactGroup.UserName = oPathDetails.Mailbox
                            oContactGroup.RelativeFolderPath = oPathDetails.RelativePath
                            ' The item's file name serves as the list identifier within the
                            ' folder.
                            oContactGroup.ListID = oPathDetails.FileName

                            memberList = EWSItemDistributionList.GetGroupMembers(oContactGroup, oPathDetails)

                            addressList = New List(Of EmailAddressType)

                            ' Member addresses are copied in the order GetGroupMembers returns
                            ' them; three members give three Mailbox entries.
                            For Each member As MemberType In memberList

                                addressList.Add(member.Mailbox)

                            Next

                            ' Fill the DLExpansion result properties
                            oExpandDLResponseMessageType.DLExpansion = New ArrayOfDLExpansionType

                            oExpandDLResponseMessageType.DLExpansion.TotalItemsInViewSpecified = True
                            ' The Specified flag is set together with the count so that the count
                            ' is treated as present; it equals the number of members collected.
                            oExpandDLResponseMessageType.DLExpansion.TotalItemsInView = memberList.Count

                            oExpandDLResponseMessageType.DLExpansion.Mailbox = addressList.ToArray

                            ' Set any error states that may have occured
                            SetSuccessResponseMessage(oExpandDLResponseMessageType, Nothing)
                        End If

                    End If
                Else
                    SetErrorResponseMessage(oExpandDLResponseMessageType, ResponseCodeType.ErrorAccessDenied, Nothing)
                End If
            Else
                SetErrorResponseMessage(oExpandDLResponseMessageType, ResponseCodeType.ErrorInvalidReferenceItem, Nothing)
            End If

        Else
            SetErrorResponseMessage(oExpandDLResponseMessageType, ResponseCodeType.ErrorAccessDenied, Nothing)

        End If

        ' Add the response ('synthesized' above)
        listResponseElementName.Add(ItemsChoiceType4.ExpandDLResponseMessage)
        ' Both lists hold one entry each, so the order of the two Add calls does not affect their
        ' pairing.
        listResponseMessages.Add(oExpandDLResponseMessageType)


        Response.ResponseMessages.Items = listResponseMessages.ToArray
        Response.ResponseMessages.ItemsElementName = listResponseElementName.ToArray

    End Function

    Public Sub WriteResult(ByVal xmlWriter As XmlWriter)

        xmlWriter.WriteStartElement("m", "ExpandDLResponse", EWS_MSG_NAMESPACE)
        xmlWriter.WriteStartElement("ResponseMessages", EWS_MSG_NAMESPACE)


        ' Each item is cast to ExpandDLResponseMessageType, the only type Execute adds.
        For Each oResponseMessage As ExpandDLResponseMessageType In Response.ResponseMessages.Items
            EWSTypeWriter.WriteType(xmlWriter, oResponseMessage, "ExpandDLResponseMessage")
        Next

        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()

    End Sub

    ' Given the Soap Message Request, build the response Soap Message
    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        ' Same envelope sequence as the other processors: envelope start, header, body start, the
        ' ExpandDLResponse element, then the body end.
        WriteResponse = True

        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)

        WriteResult(xmlWriter)

        WriteBodyEnd(xmlWriter)
    End Function

End Class
