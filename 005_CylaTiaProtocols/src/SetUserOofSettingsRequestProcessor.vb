' Applies SetUserOofSettings to the caller's mailbox auto-responder. The shared Parse overloads
' turn the UserOofSettings XML into EWS objects, with ReplyBody and Duration nested inside it, and
' ParseRequest uses them. Execute opens the mailbox and picks a reply text: the external reply, or
' the internal one if the external has no readable text. It reduces that text from HTML to plain
' text. It stores a header block together with that text as the auto-responder contents. It then
' sets the restriction state, the optional schedule and the on/off flag from OofState. A single
' success ResponseMessage is created after that work, and WriteResponse writes it.
Imports System.Xml
Imports CylaTia.Protocols.ItemSharing
Imports CylaTia.Administration
Public Class SetUserOofSettingsRequestProcessor
    Inherits SOAPRequestProcessor

    Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    Public Request As EWS.SetUserOofSettingsRequest = Nothing
    Public Response As EWS.SetUserOofSettingsResponse = Nothing

    ''' <summary>
    ''' An existing Duration is reused, and a new one is created only when Nothing is passed. Only
    ''' the StartTime and EndTime children are read.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType As EWS.Duration) As Boolean
        Dim result As Boolean = True

        If (oType Is Nothing) Then
            oType = New EWS.Duration
        End If
        For Each xNode As XmlElement In xElement.ChildNodes
            Select Case xNode.LocalName.ToLowerInvariant()
                Case "starttime"
                    TypeParser.Parse(xNode, oType.StartTime)
                Case "endtime"
                    TypeParser.Parse(xNode, oType.EndTime)
            End Select
        Next
        Return result
    End Function

    ''' <summary>
    ''' A new ReplyBody always replaces whatever was passed in. Only the inner text of its Message
    ''' child is kept.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType As EWS.ReplyBody) As Boolean
        Dim result As Boolean = True

        oType = New EWS.ReplyBody
        For Each xNode As XmlElement In xElement.ChildNodes
            Select Case xNode.LocalName.ToLowerInvariant()
                Case "message"
                    oType.Message = xNode.InnerText
            End Select
        Next
        Return result
    End Function

    ''' <summary>
    ''' [Enum].Parse with no ignoreCase argument is case-sensitive and throws on a name it doesn't
    ''' know. The nested Parse calls receive properties ByRef, and VB copies the assigned object
    ''' back into the property.
    ''' </summary>
    Public Shared Function Parse(ByVal xElement As XmlElement, ByRef oType As EWS.UserOofSettings) As Boolean
        oType = New EWS.UserOofSettings
        Dim result As Boolean = True

        For Each xNode As XmlElement In xElement.ChildNodes
            Select Case xNode.LocalName.ToLowerInvariant()
                Case "oofstate"
                    oType.OofState = CType([Enum].Parse(GetType(EWS.OofState), xNode.InnerText), EWS.OofState)
                Case "externalaudience"
                    oType.ExternalAudience = CType([Enum].Parse(GetType(EWS.ExternalAudience), xNode.InnerText), EWS.ExternalAudience)
                Case "externalreply"
                    Parse(xNode, oType.ExternalReply)
                Case "internalreply"
                    Parse(xNode, oType.InternalReply)
                Case "declinemeetingreply"
                    Parse(xNode, oType.DeclineMeetingReply)
                Case "duration"
                    Parse(xNode, oType.Duration)
            End Select
        Next
        Return result
    End Function

    ''' <summary>
    ''' Only Mailbox and UserOofSettings are read. If UserOofSettings is absent,
    ''' Request.UserOofSettings stays Nothing.
    ''' </summary>
    Public Overrides Function ParseRequest() As Boolean
        Dim result As Boolean = True
        Dim oElement As XmlElement
        Request = New EWS.SetUserOofSettingsRequest
        For Each oElement In Me.oRequest.xMethodNode.ChildNodes

            Select Case oElement.LocalName.ToLower()
                Case "mailbox"
                    TypeParser.Parse(oElement, Me.Request.Mailbox)
                Case "useroofsettings"
                    Parse(oElement, Me.Request.UserOofSettings)


            End Select
        Next

        Return result
    End Function

    ''' <summary>
    ''' Drops every character from a '&lt;' up to and including the next '&gt;'. The output can
    ''' never be longer than the input, so a buffer of the source's length is enough. For example,
    ''' "&lt;p&gt;Hi&lt;/p&gt; there" gives "Hi there".
    ''' </summary>
    Private Function StripTags(ByVal source As String) As String

        Dim array As Char() = New Char(source.Length - 1) {}

        Dim arrayIndex As Integer = 0
        Dim inside As Boolean = False

        For i As Integer = 0 To source.Length - 1
            Dim [let] As Char = source(i)
            If [let] = "<"c Then
                inside = True
                Continue For
            End If
            If [let] = ">"c Then
                inside = False
                Continue For
            End If
            If Not inside Then
                array(arrayIndex) = [let]
                arrayIndex += 1
            End If
        Next
        Return New String(array, 0, arrayIndex)
    End Function
    ''' <summary>
    ''' InStr returns a 1-based position, or 0 when the text is absent. CompareMethod.Text makes the
    ''' search ignore case. Any one of "&lt;html", "&lt;body" or "&lt;/b&gt;" marks the content as
    ''' HTML, so "Away &lt;b&gt;now&lt;/b&gt;" counts through "&lt;/b&gt;".
    ''' </summary>
    Public Function StringIsHTML(ByVal sContent As String) As Boolean
        If (InStr(sContent, "<html", CompareMethod.Text) <= 0) AndAlso (InStr(sContent, "<body", CompareMethod.Text) <= 0) AndAlso (InStr(sContent, "</b>", CompareMethod.Text) <= 0) Then Return False
        Return True
    End Function

    Public Function ConvertHTMLToText(ByVal sContent As String) As String
        Dim sHtml As String = String.Empty
        If (StringIsHTML(sContent)) Then
            ' Contains is case-sensitive and needs the exact "<body>". "<BODY>" or "<body
            ' class=...>" therefore skips the GetSubString cut, and the whole content is stripped
            ' instead.
            If (sContent.Contains("<body>")) Then
                sContent = PriraTo.modStrings.GetSubString(sContent, "<body>", "</body>")
            End If
            sHtml = StripTags(sContent).Trim()
        Else
            ' Non-HTML input is returned as is, without trimming.
            sHtml = sContent
        End If
        Return sHtml
    End Function

    ''' <summary>
    ''' Returns True only if something remains after removing CR, LF, tab and space characters. A
    ''' string of only spaces and line breaks gives False, and so does Nothing.
    ''' </summary>
    Function HasReadableText(ByVal sContent As String) As Boolean
        If (Not String.IsNullOrEmpty(sContent)) Then
            Return Not (String.IsNullOrEmpty(sContent.Replace(vbCrLf, "").Replace(vbCr, "").Replace(vbLf, "").Replace(vbTab, "").Replace(" ", "")))
        End If
        Return False

    End Function


    Public Overrides Function Execute() As Boolean
        Dim result As Boolean = True

        Response = New EWS.SetUserOofSettingsResponse

        Try
            Using mb As New Mailbox
                mb.Postoffice = oRequest.User.Account
                mb.MailboxName = oRequest.User.GetMailboxName
                mb.Status = -1
                ' The auto-responder is changed only when GetMailbox returns 1.
                If (mb.GetMailbox = 1) Then

                    Dim sHttpMessage As String = ""
                    ' For example, an external reply of "<html><body> </body></html>" strips and
                    ' trims to "". That has no readable text, so the internal reply's text is used
                    ' instead.
                    If (Request.UserOofSettings.ExternalReply IsNot Nothing) Then
                        sHttpMessage = ConvertHTMLToText(Request.UserOofSettings.ExternalReply.Message)
                    End If

                    If (Request.UserOofSettings.InternalReply IsNot Nothing) Then
                        If Not HasReadableText(sHttpMessage) Then
                            sHttpMessage = ConvertHTMLToText(Request.UserOofSettings.InternalReply.Message)
                        End If
                    End If


                    Dim sSubject As String = "Out of Office"
                    ' The sender address comes from GetDefaultSender, and the display name from
                    ' the mailbox's DisplayName system option.
                    Dim sFromDefault As String = Mailbox.GetDefaultSender(mb.Postoffice, mb.MailboxName, 0)

                    Dim sDisplayName As String = SystemOption.GetSystemOption(CStr(2), mb.Postoffice & "/" & mb.MailboxName, "DisplayName", "", "", Nothing)
                    Dim sFrom As String = String.Empty
                    ' With no display name, the header is just "From: " plus the address.
                    ' Otherwise it has the form From: "Name" <address>.
                    If (String.IsNullOrEmpty(sDisplayName)) Then
                        sFrom = "From: " & sFromDefault
                    Else
                        sFrom = "From: " & Chr(34) & sDisplayName & Chr(34) & " <" + sFromDefault + ">"
                    End If

                    ' The subject is MIME-encoded as UTF-8. Header lines are joined with CRLF, and
                    ' this block goes to SetAutoResponderContents along with the plain-text body.
                    sFrom = sFrom & vbCrLf & "Subject: " & PriraTo.TransferEncoding.EncodeMIMEHeader(sSubject, "UTF-8", False, False)
                    sFrom = sFrom & vbCrLf & "Reply-To: <" & sFromDefault & ">"

                    mb.SetAutoResponderContents(sFrom, sHttpMessage)

                    ' Enabled sets restriction state 0 and switches the responder on. Scheduled
                    ' sets state 1, adds times if a Duration is given, and switches it on.
                    ' Disabled sets state 0 and switches it off. Any other value leaves the
                    ' mailbox state unchanged.
                    Select Case Request.UserOofSettings.OofState
                        Case EWS.OofState.Enabled
                            mb.SetMailboxStringValue("AutoResponderRestrictionState", CStr(0))
                            mb.SetAutoResponderStatus(True)
                        Case EWS.OofState.Scheduled
                            mb.SetMailboxStringValue("AutoResponderRestrictionState", CStr(1))
                            If (Request.UserOofSettings.Duration IsNot Nothing) Then
                                ' The bias is looked up separately for each endpoint's own instant
                                ' in the mailbox time zone. It is then subtracted in minutes, so a
                                ' bias of 60 turns a start of 09:00:00 into 08:00:00. The stored
                                ' value uses the "yyyyMMddTHHmmss" pattern with a literal T.
                                Dim sTimezone As String = mb.GetTimeZone()
                                Dim iStart As Integer = CInt(CylaTia.Administration.modTimeZone.GetTimeZoneBias(sTimezone, Request.UserOofSettings.Duration.StartTime))
                                Dim iEnd As Integer = CInt(CylaTia.Administration.modTimeZone.GetTimeZoneBias(sTimezone, Request.UserOofSettings.Duration.EndTime))
                                'Strip off time difference ..

                                mb.SetMailboxStringValue("AutoResponderStartTime", Request.UserOofSettings.Duration.StartTime.AddMinutes(-1 * iStart).ToString("yyyyMMddTHHmmss"))
                                mb.SetMailboxStringValue("AutoResponderFinishTime", Request.UserOofSettings.Duration.EndTime.AddMinutes(-1 * iEnd).ToString("yyyyMMddTHHmmss"))
                            End If
                            mb.SetAutoResponderStatus(True)
                        Case EWS.OofState.Disabled
                            mb.SetMailboxStringValue("AutoResponderRestrictionState", CStr(0))
                            mb.SetAutoResponderStatus(False)
                    End Select


                End If
            End Using
        Catch exp As Exception
        End Try
        ' The response message is created after the Try block, so WriteResponse has it even when
        ' the mailbox work throws.
        Response.ResponseMessage = New EWS.ResponseMessageType

        EWSUtility.SetSuccessResponseMessage(Response.ResponseMessage, Nothing)

        Return result
    End Function

    ''' <summary>
    ''' The response element goes between the SOAP body start and end, after the envelope and
    ''' header.
    ''' </summary>
    Public Overrides Function WriteResponse(ByRef xmlWriter As System.Xml.XmlWriter) As Boolean
        Dim result As Boolean = True

        SOAPRequestProcessor.WriteEnvelopeStart(xmlWriter)
        SOAPRequestProcessor.WriteHeader(xmlWriter)
        SOAPRequestProcessor.WriteBodyStart(xmlWriter, True, True)

        xmlWriter.WriteStartElement("m", "SetUserOofSettingsResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")

        EWSTypeWriter.WriteResponseMessage(xmlWriter, Response.ResponseMessage, "ResponseMessage")

        xmlWriter.WriteEndElement()

        SOAPRequestProcessor.WriteBodyEnd(xmlWriter)
        Return result
    End Function
End Class
