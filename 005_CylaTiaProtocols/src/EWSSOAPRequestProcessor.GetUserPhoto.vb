' Serves a GetUserPhoto call. ParseRequest fills Request with the target e-mail address and the
' requested size. Execute resolves that address to a mailbox, looks up its single directory entry,
' decodes the stored Base64 contact photo, rescales it and re-encodes it as JPEG into one response
' message. WriteResponse then serializes that message inside the SOAP envelope. ParseRequest,
' Execute and WriteResponse must run in that order, because each reads the Request or Response
' field the previous step set.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Xml
Imports PriraTo.DAVLIB
Imports CylaTia.Administration
Imports CylaTia.Protocols
Imports CylaTia.Protocols.EWS

Public Class GetUserPhotoRequestProcessor
    Inherits SOAPRequestProcessor

    ''' <summary>
    ''' Filled by ParseRequest and read by Execute; it is Nothing until ParseRequest runs.
    ''' </summary>
    Public Request As GetUserPhotoType = Nothing
    ''' <summary>
    ''' Built by Execute and read by WriteResult, so WriteResponse must not be called before
    ''' Execute.
    ''' </summary>
    Public Response As GetUserPhotoResponseType = Nothing

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

#Region " Request Processing "

    Public Overrides Function ParseRequest() As Boolean
        Dim returnValue As Boolean = True

        Request = New GetUserPhotoType

        returnValue = True

        ' Children are matched by lower-cased local name, so element case and namespace prefix do
        ' not matter; unknown children only raise a debug assertion.
        For Each xmlNode As System.Xml.XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case xmlNode.LocalName.ToLower
                Case "email"
                    Request.Email = xmlNode.InnerText
                Case "sizerequested"
                    Try
                        ' A size name that fails to parse is ignored, and SizeRequested keeps the
                        ' value the new GetUserPhotoType holds, which Execute then uses to choose
                        ' the scale.
                        Request.SizeRequested = System.Enum.Parse(GetType(UserPhotoSizeType), xmlNode.InnerText)
                    Catch ex As Exception

                    End Try
                Case Else
                    DoAssert("Warning: Unknowm Member")
            End Select
        Next

        Return returnValue
    End Function


    ''' <summary>
    ''' Resize an image while maintaining aspect ratio
    ''' </summary>
    Public Shared Function ResizeImage(ByVal image As Image, ByVal height As Integer, ByVal width As Integer) As Bitmap

        ' The whole source is drawn into a width-by-height rectangle, so the output is exactly the
        ' requested size and the source is stretched when its proportions differ; the height
        ' argument comes before width.
        Dim destRect As Rectangle = New Rectangle(0, 0, width, height)
        Dim destImage As Bitmap = New Bitmap(width, height)

        ' Copying the source DPI keeps the resolution metadata of the scaled bitmap equal to the
        ' original's.
        destImage.SetResolution(image.HorizontalResolution, image.VerticalResolution)

        Using canvas = Graphics.FromImage(destImage)
            ' SourceCopy overwrites destination pixels, including alpha, instead of blending them
            ' with the blank bitmap.
            canvas.CompositingMode = CompositingMode.SourceCopy
            canvas.CompositingQuality = CompositingQuality.HighQuality
            canvas.InterpolationMode = InterpolationMode.HighQualityBicubic
            canvas.SmoothingMode = SmoothingMode.HighQuality
            canvas.PixelOffsetMode = PixelOffsetMode.HighQuality

            Using attributes = New ImageAttributes()
                ' TileFlipXY gives the bicubic filter mirrored pixels to sample beyond the image
                ' edges, which avoids a faint dark border around the result.
                attributes.SetWrapMode(WrapMode.TileFlipXY)
                canvas.DrawImage(image, destRect, 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, attributes)
            End Using
        End Using

        Return destImage
    End Function

    ''' <summary>
    ''' Convert an image to array of bytes
    ''' </summary>
    Public Shared Function imgToByteConverter(ByVal inImg As Image, ByVal imgFormat As ImageFormat) As Byte()

        If (imgFormat.GetType() Is ImageFormat.Png) Then
            Dim converter As ImageConverter = New ImageConverter
            Return CType(converter.ConvertTo(inImg, GetType(Byte())), Byte())
        Else
            ' Formats other than the first branch are encoded by Image.Save into a memory stream
            ' in the requested format.
            Dim m As MemoryStream = New MemoryStream
            inImg.Save(m, imgFormat)
            m.Position = 0
            Return m.GetBuffer()
        End If
    End Function

    Public Overrides Function Execute() As Boolean
        Dim returnValue As Boolean = True

        ' Exactly one response message is produced per call, whatever the outcome.
        Response = New GetUserPhotoResponseType
        Response.ResponseMessages = New ArrayOfResponseMessagesType

        'Results
        Dim oResponseMessages As New System.Collections.Generic.List(Of ResponseMessageType)
        ' Items and ItemsElementName are parallel arrays: entry i of the second names the element
        ' type of entry i of the first, so both lists are appended together.
        Dim oResponseMessagesType As New System.Collections.Generic.List(Of ItemsChoiceType4)

        Dim ResponseMessage As GetUserPhotoResponseMessageType
        ResponseMessage = New GetUserPhotoResponseMessageType()
        oResponseMessages.Add(ResponseMessage)
        oResponseMessagesType.Add(ItemsChoiceType4.GetUserPhotoResponseMessage)

        ' Stays empty unless the address maps to a mailbox, and an empty name leads straight to
        ' ErrorItemNotFound.
        Dim userName As String = ""
        'check for email address
        If Not String.IsNullOrEmpty(Request.Email) Then
            Dim sTargetSender As String = ""
            ' The address is resolved only within the requesting user's post office; the mapped
            ' target address comes back through sTargetSender and is then turned into a mailbox
            ' name.
            If AddressMap.SMTPMappingExists(Request.Email, oRequest.User.GetPostoffice, sTargetSender, "") Then
                userName = AddressMap.GetMailboxFromAddress(sTargetSender)
            End If
        End If

        'get the dli from the address book ( username )
        If Not String.IsNullOrEmpty(userName) Then
            Dim oDirectory As New PriraTo.DAVLIB.Directory
            oDirectory.Account = oRequest.User.GetPostoffice
            With oDirectory
                .DirectoryEntry_Clear()
                .Directory_ClearFilter()

                .Directory_SetFilterProperty("POSTOFFICE", oRequest.User.GetPostoffice)
                ' Filtering on post office and on the mailbox's DLID narrows the directory to that
                ' user's entry.
                .Directory_SetFilterProperty("DLID", Mailbox.GetMailboxDLI(oRequest.User.GetPostoffice, userName))

                'Scan the address list for a matching user
                Dim iCount As Integer = .Directory_GetEntry

                ' Only a unique match is accepted; zero or several entries give ErrorItemNotFound.
                If iCount = 1 Then
                    ' The contact photo is read as a Base64 string property of the matched
                    ' directory entry.
                    Dim imageStr As String = .GetProperty("", "PR_ATTACHMENT_CONTACTPHOTO")
                    Dim imageBytes As Byte() = Nothing
                    Dim OuputBytes As Byte() = Nothing
                    ' PictureData starts as Nothing, so a failed decode leaves no picture in the
                    ' reply.
                    ResponseMessage.PictureData = imageBytes
                    Dim imgStr As String = imageStr
                    Try
                        ' Strings of 20 characters or fewer count as no photo; a Nothing value
                        ' throws here and is caught below, giving the same ErrorItemNotFound
                        ' reply.
                        If (imageStr.Length > 20) Then
                            imageBytes = Convert.FromBase64String(imageStr)
                            Dim img As Image = Nothing
                            Try
                                ' An undecodable image leaves img as Nothing, which skips scaling
                                ' and ends in ErrorItemNotFound.
                                img = Image.FromStream(New MemoryStream(imageBytes))
                            Catch ex As Exception
                            End Try

                            If img IsNot Nothing Then
                                Dim scaledImage As Image = Nothing
                                ' The fixed sizes produce square images; the two HRnnnnxN cases
                                ' fix the height and derive the width from the source aspect
                                ' ratio.
                                Select Case Request.SizeRequested
                                    Case UserPhotoSizeType.HR48x48
                                        scaledImage = ResizeImage(img, 48, 48)
                                    Case UserPhotoSizeType.HR64x64
                                        scaledImage = ResizeImage(img, 64, 64)
                                    Case UserPhotoSizeType.HR96x96
                                        scaledImage = ResizeImage(img, 96, 96)
                                    Case UserPhotoSizeType.HR120x120
                                        scaledImage = ResizeImage(img, 120, 120)
                                    Case UserPhotoSizeType.HR240x240
                                        scaledImage = ResizeImage(img, 240, 240)
                                    Case UserPhotoSizeType.HR360x360
                                        scaledImage = ResizeImage(img, 360, 360)
                                    Case UserPhotoSizeType.HR432x432
                                        scaledImage = ResizeImage(img, 432, 432)
                                    Case UserPhotoSizeType.HR504x504
                                        scaledImage = ResizeImage(img, 504, 504)
                                    Case UserPhotoSizeType.HR648x648
                                        scaledImage = ResizeImage(img, 648, 648)
                                    Case UserPhotoSizeType.HR1024xN
                                        ' For example, an 800x600 source gives 800 * (1024 / 600)
                                        ' ≈ 1365.3, which is passed to ResizeImage as width 1365
                                        ' with height 1024.
                                        Dim wid = img.Width * (1024.0 / img.Height)
                                        scaledImage = ResizeImage(img, 1024, wid)
                                    Case UserPhotoSizeType.HR1920xN
                                        Dim wid2 = img.Width * (1920.0 / img.Height)
                                        scaledImage = ResizeImage(img, 1920, wid2)
                                End Select

                                ' If SizeRequested matched no case, scaledImage is still Nothing,
                                ' the conversion throws and the Catch below leaves OuputBytes as
                                ' Nothing. The output is always JPEG, matching the ContentType
                                ' that WriteType emits.
                                OuputBytes = imgToByteConverter(scaledImage, ImageFormat.Jpeg)
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                    ' OuputBytes is set only after a full decode, scale and encode, so its
                    ' presence alone decides success.
                    If OuputBytes IsNot Nothing Then
                        ResponseMessage.PictureData = OuputBytes
                        ResponseMessage.HasChanged = True
                        EWSUtility.SetSuccessResponseMessage(ResponseMessage, Nothing)
                    Else
                        EWSUtility.SetErrorResponseMessage(ResponseMessage, ResponseCodeType.ErrorItemNotFound, Nothing)
                    End If

                Else
                    EWSUtility.SetErrorResponseMessage(ResponseMessage, ResponseCodeType.ErrorItemNotFound, Nothing)
                End If
            End With
        Else
            EWSUtility.SetErrorResponseMessage(ResponseMessage, ResponseCodeType.ErrorItemNotFound, Nothing)
        End If


        ' Both arrays are assigned together so the writer can pair each message with its element
        ' name by index.
        Response.ResponseMessages.Items = oResponseMessages.ToArray()
        Response.ResponseMessages.ItemsElementName = oResponseMessagesType.ToArray()

        Return returnValue
    End Function

#End Region

#Region " Response Functions "

    ''' <summary>
    ''' Writes one GetUserPhotoResponse element. On success it emits the response class, code and
    ''' HasChanged flag and, when present, the Base64 picture with a fixed image/jpeg content type;
    ''' otherwise it delegates to the shared error-details writer.
    ''' </summary>
    Public Shared Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter,
                                 ByVal oType As GetUserPhotoResponseMessageType,
                                 ByVal sElement As String)

        Dim sMessageElement As String = "GetUserPhotoResponse"

        xmlWriter.WriteStartElement("m", sMessageElement, "http://schemas.microsoft.com/exchange/services/2006/messages")

        If oType.ResponseCode = ResponseCodeType.NoError Then

            xmlWriter.WriteAttributeString("ResponseClass", oType.ResponseClass.ToString())
            xmlWriter.WriteElementString("m", "ResponseCode", "http://schemas.microsoft.com/exchange/services/2006/messages", oType.ResponseCode.ToString())

            xmlWriter.WriteElementString("m", "HasChanged", "http://schemas.microsoft.com/exchange/services/2006/messages", EWSUtility.BoolToString(oType.HasChanged))

            If oType.PictureData IsNot Nothing Then
                xmlWriter.WriteElementString("PictureData", "http://schemas.microsoft.com/exchange/services/2006/messages",
                                             Convert.ToBase64String(oType.PictureData))

                xmlWriter.WriteElementString("ContentType", "http://schemas.microsoft.com/exchange/services/2006/messages",
                                             "image/jpeg")

            End If

        Else
            EWSTypeWriter.WriteResponseMessageErrorDetails(xmlWriter, oType)
        End If

        xmlWriter.WriteEndElement()
    End Sub


    ''' <summary>
    ''' Walks the parallel Items and ItemsElementName arrays and writes only entries tagged
    ''' GetUserPhotoResponseMessage; entries with other tags are skipped. Returns True in every
    ''' case.
    ''' </summary>
    Public Shared Function WriteType(ByRef xmlWriter As XmlWriter, ByVal oType As ArrayOfResponseMessagesType) As Boolean

        Dim bReturnValue As Boolean = True

        If oType.Items IsNot Nothing Then

            For iItemCount As Integer = 0 To oType.Items.Length - 1

                Dim sElement As String = System.Enum.GetName(GetType(ItemsChoiceType4), oType.ItemsElementName(iItemCount))

                Select Case oType.ItemsElementName(iItemCount)
                    Case ItemsChoiceType4.GetUserPhotoResponseMessage
                        ' Only the three-argument overload fits this call, so the
                        ' ResponseMessageType item is narrowed to GetUserPhotoResponseMessageType
                        ' at run time.
                        WriteType(xmlWriter, oType.Items(iItemCount), sElement)
                End Select
            Next
        End If

        Return bReturnValue
    End Function

    Public Sub WriteResult(ByVal xmlWriter As System.Xml.XmlWriter)

        ' Nothing is written inside the body if Execute built no response messages.
        If Response.ResponseMessages IsNot Nothing Then
            WriteType(xmlWriter, Response.ResponseMessages)
        End If
    End Sub

    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        Dim returnValue As Boolean = True

        ' The envelope, header and body are opened in this order and the body is closed after the
        ' result, so the XML elements nest correctly.
        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)

        WriteResult(xmlWriter)

        WriteBodyEnd(xmlWriter)

        Return returnValue
    End Function

#End Region

End Class
