' Handles an ID conversion SOAP request. ParseRequest reads the destination format attribute and
' the SourceIds list into Request, using the shared Parse overloads for each AlternateId element.
' Execute turns each source id into one response message and stores them in Response; a message
' holds a converted id only for an EwsId source converted to HexEntryId, and an error otherwise.
' WriteResponse serialises Response through WriteResult and the shared WriteType overloads, so
' ParseRequest, Execute and WriteResponse must run in that order on one instance.
Imports CylaTia.Administration
Imports CylaTia.Protocols.EWS
Imports CylaTia.Messages
Imports System.Xml

Public Class ConvertIdRequestProcessor
    Inherits SOAPRequestProcessor

    ''' <summary>
    ''' Request is filled by ParseRequest and read by Execute. Response is built by Execute and read
    ''' by WriteResult, which cannot run on Nothing, so Execute must run first.
    ''' </summary>
    Dim Request As ConvertIdType
    Dim Response As ConvertIdResponseType

    Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    ''' <summary>
    ''' Fills one alternate id from the attributes of its element, and creates the object when the
    ''' caller passes Nothing. Attribute names are matched case-insensitively by local name, unknown
    ''' ones are ignored, and the result is always True.
    ''' </summary>
    Public Shared Function Parse(ByVal oRootElement As XmlElement, ByRef alternateid As EWS.AlternateIdType, ByRef nm As Xml.XmlNamespaceManager) As Boolean
        Dim bExternalSuccess As Boolean = True

        If alternateid Is Nothing Then alternateid = New CylaTia.Protocols.EWS.AlternateIdType

        Dim oAttribute As XmlAttribute

        For Each oAttribute In oRootElement.Attributes
            Select Case oAttribute.LocalName.ToLower
                Case "format"
                    ' Enum.Parse without an ignoreCase argument is case-sensitive and throws for a
                    ' name that is not an IdFormatType member. A bad Format value therefore ends
                    ' the whole parse with an exception.
                    alternateid.Format = System.Enum.Parse(GetType(IdFormatType), oAttribute.Value)
                Case "mailbox"
                    alternateid.Mailbox = oAttribute.Value
                Case "id"
                    alternateid.Id = oAttribute.Value
            End Select
        Next oAttribute

        Return bExternalSuccess
    End Function

    ''' <summary>
    ''' Collects every AlternateId child of the element into a new array that replaces whatever
    ''' alternateids held. With no such children the array is empty, not Nothing. Each child is cast
    ''' to XmlElement, so a comment or text node among them makes the loop throw.
    ''' </summary>
    Public Shared Function Parse(ByVal oRootElement As XmlElement, ByRef alternateids() As CylaTia.Protocols.EWS.AlternateIdBaseType, ByRef nm As Xml.XmlNamespaceManager) As Boolean
        Dim bExternalSuccess As Boolean = True
        Dim folderIdList As New List(Of CylaTia.Protocols.EWS.AlternateIdBaseType)
        Dim folderId As EWS.AlternateIdType

        For Each oNode As XmlElement In oRootElement.ChildNodes
            folderId = Nothing
            Select Case oNode.LocalName.ToLower
                Case "alternateid"
                    folderId = New EWS.AlternateIdType()
                    Parse(oNode, folderId, nm)
                    folderIdList.Add(folderId)
            End Select
        Next oNode
        alternateids = folderIdList.ToArray
        Return bExternalSuccess
    End Function


    Public Overrides Function Execute() As Boolean
        EWSSOAPRequest.LogDebug("BeginExecute", oRequest.User, oRequest.RequestId, Nothing)

        Dim bExternalSuccess As Boolean = True
        Response = New ConvertIdResponseType

        Dim responseMessages As New List(Of EWS.ResponseMessageType)
        Dim responseClasses As New List(Of EWS.ItemsChoiceType4)
        Dim moveItemResult As New ConvertIdResponseMessageType

        Dim folderTypeList As New List(Of EWS.ItemType)


        Try

            ' Each source id that completes adds one message and one ConvertIdResponseMessage tag
            ' in step, which keeps Items and ItemsElementName parallel. A request without
            ' SourceIds gives empty arrays.
            If Request.SourceIds IsNot Nothing Then
                For Each Id As CylaTia.Protocols.EWS.AlternateIdType In Request.SourceIds
                    moveItemResult = New ConvertIdResponseMessageType
                    Select Case Id.Format
                        Case EWS.IdFormatType.EwsId
                            ' The id string is handed to ItemPathDetailsType, and its Postoffice
                            ' and Mailbox are used below to resolve the address.
                            Dim ewsId As New ItemPathDetailsType(Id.Id)
                            Select Case Request.DestinationFormat
                                Case IdFormatType.HexEntryId
                                    Dim destid As New EWS.AlternateIdType
                                    Dim aid As New EWSUtility.EntryId

                                    ewsId.GetEntryId(aid)
                                    ' GetEntryId fills aid from the decoded path, and its hex form
                                    ' is upper-cased before it becomes the new id.
                                    destid.Id = (aid.GetHexString()).ToUpperInvariant

                                    ' The address comes from a user built with the postoffice as
                                    ' account and mailbox@postoffice as user name. For example,
                                    ' mailbox "sales" on postoffice "po1" is looked up as
                                    ' "sales@po1".
                                    Dim mailUser As EWSUser = New EWSUser With {
                                        .Account = ewsId.Postoffice,
                                        .UserName = ewsId.Mailbox & "@" & ewsId.Postoffice
                                    }
                                    destid.Mailbox = mailUser.GetDefaultEMailAddress
                                    moveItemResult.AlternateId = destid
                                    moveItemResult.AlternateId.Format = IdFormatType.HexEntryId
                                    EWSUtility.SetSuccessResponseMessage(moveItemResult, Nothing)
                                ' Any other destination format, like any non-EwsId source below,
                                ' gets the same corrupt-data error instead of a conversion.
                                Case Else
                                    EWSUtility.SetErrorResponseMessage(moveItemResult, ResponseCodeType.ErrorCorruptData, "Data is corrupt. Store ID isn't an ID of a folder, item or mailbox.")
                            End Select
                        Case Else
                            EWSUtility.SetErrorResponseMessage(moveItemResult, ResponseCodeType.ErrorCorruptData, "Data is corrupt. Store ID isn't an ID of a folder, item or mailbox.")
                    End Select
                    EWSSOAPRequest.LogDebug("ConvertId", oRequest.User, oRequest.RequestId, Nothing)
                    responseMessages.Add(moveItemResult)
                    responseClasses.Add(EWS.ItemsChoiceType4.ConvertIdResponseMessage)
                Next Id
            End If
        Catch ex As Exception
            ' An exception in any step ends the loop. The message being built for that id is
            ' marked as corrupt data and appended, earlier results stay, and the remaining source
            ' ids get no message.
            EWSUtility.SetErrorResponseMessage(moveItemResult, ResponseCodeType.ErrorCorruptData, "Data is corrupt. Store ID isn't an ID of a folder, item or mailbox.")
            EWSSOAPRequest.LogDebug("ConvertId Exception", oRequest.User, oRequest.RequestId, Nothing)
            responseMessages.Add(moveItemResult)
            responseClasses.Add(EWS.ItemsChoiceType4.ConvertIdResponseMessage)
        End Try

        Response.ResponseMessages = New Protocols.EWS.ArrayOfResponseMessagesType
        Response.ResponseMessages.Items = responseMessages.ToArray
        Response.ResponseMessages.ItemsElementName = responseClasses.ToArray

        EWSSOAPRequest.LogDebug("EndExecute", oRequest.User, oRequest.RequestId, Nothing)
        Return bExternalSuccess
    End Function

    Public Overrides Function ParseRequest() As Boolean
        Dim bExternalSuccess As Boolean = True

        ' A fresh request object is made on each call. DestinationFormat keeps the new object's
        ' starting value if the attribute is absent, and SourceIds is not assigned here if no
        ' SourceIds element is present.
        Request = New ConvertIdType

        For Each oAttribute As Xml.XmlAttribute In oRequest.xMethodNode.Attributes
            Select Case oAttribute.LocalName.ToLower
                Case "destinationformat"
                    Request.DestinationFormat = System.Enum.Parse(GetType(IdFormatType), oAttribute.Value)
            End Select
        Next

        For Each oNode As XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case oNode.LocalName.ToLower
                Case "sourceids"
                    ' SourceIds is passed by reference so that the array overload can replace it
                    ' with the parsed array.
                    Parse(oNode, Request.SourceIds, oRequest.nm)
            End Select
        Next oNode

        Return bExternalSuccess
    End Function

    ''' <summary>
    ''' Writes one AlternateId element with an explicit xsi:type, and writes Format as the enum
    ''' member name. Id and Mailbox are read with ToString, so both must be set. IsArchive is
    ''' written only when its Specified flag is set.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal oType As EWS.AlternateIdType)
        xmlWriter.WriteStartElement("m", "AlternateId", "http://schemas.microsoft.com/exchange/services/2006/messages")
        xmlWriter.WriteAttributeString("xsi", "type", Nothing, "t:AlternateIdType")

        xmlWriter.WriteAttributeString("Format", oType.Format.ToString)
        xmlWriter.WriteAttributeString("Id", oType.Id.ToString)
        xmlWriter.WriteAttributeString("Mailbox", oType.Mailbox.ToString)

        If oType.IsArchiveSpecified Then
            xmlWriter.WriteAttributeString("IsArchive", EWSUtility.BoolToString(oType.IsArchive))
        End If

        xmlWriter.WriteEndElement()
    End Sub

    Public Shared Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal oType As EWS.ConvertIdResponseMessageType)
        Dim responseMessageElementName As String = "ConvertIdResponseMessage"
        xmlWriter.WriteStartElement("m", responseMessageElementName, "http://schemas.microsoft.com/exchange/services/2006/messages")
        ' Success messages carry the response class attribute, the code element and the converted
        ' id. Any other code is written entirely by the shared error writer.
        If oType.ResponseCode = EWS.ResponseCodeType.NoError Then
            xmlWriter.WriteAttributeString("ResponseClass", oType.ResponseClass.ToString)
            xmlWriter.WriteElementString("m", "ResponseCode", "http://schemas.microsoft.com/exchange/services/2006/messages", oType.ResponseCode.ToString)

            If Not (oType.AlternateId Is Nothing) Then
                WriteType(xmlWriter, oType.AlternateId)
            End If
        Else
            EWSTypeWriter.WriteResponseMessageErrorDetails(xmlWriter, oType)
        End If


        xmlWriter.WriteEndElement()
    End Sub

    Public Sub WriteResult(ByVal xmlWriter As XmlWriter)
        xmlWriter.WriteStartElement("m", "ConvertIdResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")

        ' No prefix is given here, so the writer reuses the prefix that the enclosing element
        ' already bound to the same namespace.
        xmlWriter.WriteStartElement("ResponseMessages", "http://schemas.microsoft.com/exchange/services/2006/messages")
        For Each msg As EWS.ConvertIdResponseMessageType In Response.ResponseMessages.Items
            WriteType(xmlWriter, msg)
        Next

        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()
    End Sub

    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        Dim bExternalSuccess As Boolean = True

        ' The envelope, header and body start come before the result, and WriteBodyEnd comes after
        ' it. The result is always True.
        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)

        WriteResult(xmlWriter)
        WriteBodyEnd(xmlWriter)

        Return bExternalSuccess
    End Function
End Class
