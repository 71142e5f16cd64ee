' Reports the out-of-office settings of the authenticated user's mailbox. ParseRequest reads the
' request, Execute builds Response from the mailbox's stored auto-responder values, and
' WriteResponse serializes Response, so they run in that order. The state, the start and end times
' and the reply text all come from mailbox values; the times are shifted by the mailbox time-zone
' bias and marked as UTC. The response is always marked successful. When the mailbox cannot be
' loaded, the settings keep only the defaults set before the lookup.
Imports CylaTia.Protocols.EWS
Imports System.Xml
Imports CylaTia.Administration
Imports PriraTo
Imports PriraTo.DAVLIB
Imports CylaTia.Protocols.CylaTiaUtility

Public Class GetUserOofSettingsRequestProcessor
    Inherits SOAPRequestProcessor

    ''' <summary>
    ''' Filled by ParseRequest; Execute does not read it.
    ''' </summary>
    Public Request As GetUserOofSettingsRequest = Nothing
    ''' <summary>
    ''' Replaced by a new object on every Execute call and read by WriteResponse.
    ''' </summary>
    Public Response As GetUserOofSettingsResponse = Nothing

    Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

#Region "Parse"
    ''' <summary>
    ''' Only the mailbox child is read, matched case-insensitively; other children are ignored. The
    ''' result is always True.
    ''' </summary>
    Public Overrides Function ParseRequest() As Boolean
        Dim bReturn As Boolean = True
        Request = New GetUserOofSettingsRequest

        Dim xmlMethodNode As XmlElement

        For Each xmlMethodNode In oRequest.xMethodNode.ChildNodes
            Select Case xmlMethodNode.LocalName.ToLower
                Case "mailbox"
                    TypeParser.Parse(xmlMethodNode, Request.Mailbox)

            End Select
        Next
        Return bReturn
    End Function
#End Region

#Region "Execute"
    Public Overrides Function Execute() As Boolean
        Dim bReturn As Boolean = True

        ' Create the reply object
        Response = New GetUserOofSettingsResponse
        ' Set Default OOF Settings
        Response.AllowExternalOof = ExternalAudience.All
        ' Set before the mailbox lookup, so AllowExternalOof is written even when the mailbox
        ' cannot be loaded.
        Response.AllowExternalOofSpecified = True
        ' Created before the lookup so that WriteType, which does not check it for Nothing, always
        ' receives an object.
        Response.OofSettings = New UserOofSettings

        ' This Feature is Not Currently Suported on CylaTia
        Response.OofSettings.AutoDeclineFutureRequestsWhenOOF = False
        ' Each unsupported flag has its Specified companion set to False, marking the flag as
        ' absent.
        Response.OofSettings.AutoDeclineFutureRequestsWhenOOFSpecified = False
        Response.OofSettings.CreateOOFEvent = False
        Response.OofSettings.CreateOOFEventSpecified = False
        Response.OofSettings.DeclineAllEventsForScheduledOOF = False
        Response.OofSettings.DeclineAllEventsForScheduledOOFSpecified = False
        Response.OofSettings.DeclineEventsForScheduledOOF = False
        Response.OofSettings.DeclineEventsForScheduledOOFSpecified = False

        Using oMailbox As New Mailbox
            ' The mailbox is located by the user's account and mailbox name, not by the parsed
            ' Request.Mailbox.
            oMailbox.Postoffice = oRequest.User.Account
            oMailbox.MailboxName = oRequest.User.GetMailboxName
            oMailbox.Status = -1 ' Module Resource

            ' A return value of 1 means the mailbox loaded. Any other value leaves Duration and
            ' the replies as Nothing and OofState at its default; the writers then skip the parts
            ' that are Nothing.
            If oMailbox.GetMailbox = 1 Then

                ' Does the User have their AutoResponder Enabled
                If oMailbox.GetAutoResponderStatus = True Then

                    ' Check if we are within the Time Range of the Auto Responder
                    If oMailbox.GetMailboxStringValue("AutoResponderRestrictionState", "0") = "1" Then
                        Response.OofSettings.OofState = OofState.Scheduled
                    Else
                        Response.OofSettings.OofState = OofState.Enabled
                    End If
                Else
                    Response.OofSettings.OofState = OofState.Disabled
                End If

                Dim MessageContents As String = oMailbox.GetAutoResponderContents
                Dim TimeZoneData As String = oMailbox.GetTimeZone

                Response.OofSettings.Duration = New Duration

                ' Set the starttime
                Try
                    Dim dtStartDate As New DateElements
                    dtStartDate.Parse(oMailbox.GetMailboxStringValue("AutoResponderStartTime", ""))
                    Dim iBias As Integer = 0
                    ' A date later than Date.MinValue gets the bias computed for that date from
                    ' the mailbox time-zone data. Otherwise the time becomes now with a bias of 0.
                    ' For example, a stored 09:00 with a bias of 300 gives 14:00 UTC.
                    If dtStartDate.value > Date.MinValue Then
                        iBias = modTimeZone.GetTimeZoneBias(TimeZoneData, dtStartDate.value)
                    Else
                        dtStartDate.value = Date.UtcNow()
                    End If
                    ' SpecifyKind only labels the value as UTC; it does not convert it.
                    Response.OofSettings.Duration.StartTime = DateTime.SpecifyKind(dtStartDate.value.AddMinutes(iBias), DateTimeKind.Utc)
                Catch ex As Exception
                    ' Any failure while parsing or computing the bias falls back to the current
                    ' UTC time.
                    Response.OofSettings.Duration.StartTime = Date.UtcNow()
                End Try

                ' Set the Finish time
                Try
                    Dim dtFinishDate As New DateElements
                    dtFinishDate.Parse(oMailbox.GetMailboxStringValue("AutoResponderFinishTime", ""))
                    Dim iBias As Integer = 0
                    ' Same rule as the start time: a parsed date gets its own bias, and an empty
                    ' value becomes now.
                    If dtFinishDate.value > Date.MinValue Then
                        iBias = modTimeZone.GetTimeZoneBias(TimeZoneData, dtFinishDate.value)
                    Else
                        dtFinishDate.value = Date.UtcNow()
                    End If
                    Response.OofSettings.Duration.EndTime = DateTime.SpecifyKind(dtFinishDate.value.AddMinutes(iBias), DateTimeKind.Utc)
                Catch ex As Exception
                    ' Any failure while parsing or computing the bias falls back to the current
                    ' UTC time.
                    Response.OofSettings.Duration.EndTime = Date.UtcNow()

                End Try

                ' We do not support delete on these events
                Response.OofSettings.EventsToDeleteIDs = Nothing

                ' Set the messages to be external
                Response.OofSettings.ExternalAudience = ExternalAudience.All

                ' Set the External OOF Message
                Response.OofSettings.ExternalReply = New ReplyBody
                Response.OofSettings.ExternalReply.lang = ""
                If Not String.IsNullOrEmpty(MessageContents) Then
                    ' Text is HTML-encoded unless it already contains "<br" or "<b>" in any case,
                    ' in which case it is kept as HTML.
                    If Not MessageContents.ToLowerInvariant.Contains("<br") AndAlso Not MessageContents.ToLowerInvariant.Contains("<b>") Then
                        MessageContents = modStrings.HTMLEncode(MessageContents, False)
                    End If
                    ' show line breaks
                    MessageContents = MessageContents.Replace(vbCrLf, "<br/>")
                    ' Runs after encoding, so the inserted tags are not encoded. CRLF is replaced
                    ' before LF, so "Away\r\nBack" becomes "Away<br/>Back" with no stray CR left
                    ' over.
                    MessageContents = MessageContents.Replace(vbLf, "<br/>")
                Else
                    MessageContents = ""
                End If


                Response.OofSettings.ExternalReply.Message = MessageContents

                Response.OofSettings.InternalReply = New ReplyBody
                Response.OofSettings.InternalReply.lang = ""
                ' The internal reply reuses exactly the external reply's text.
                Response.OofSettings.InternalReply.Message = MessageContents

                Response.OofSettings.OOFEventID = ""
                Response.OofSettings.OOFEventSubject = ""
            End If
        End Using


        ' SET THE RESPONSE
        Response.ResponseMessage = New ResponseMessageType
        ' Set to success even when the mailbox did not load.
        EWSUtility.SetSuccessResponseMessage(Response.ResponseMessage, Nothing)


        Return bReturn
    End Function
#End Region

#Region "WriteType"
    ''' <summary>
    ''' Skipped when Duration is Nothing, which happens whenever the mailbox did not load.
    ''' </summary>
    Public Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal oType As Duration)
        If Not oType Is Nothing Then
            xmlWriter.WriteStartElement("t", "Duration", "http://schemas.microsoft.com/exchange/services/2006/types")
            EWSTypeWriter.WriteType(xmlWriter, oType.StartTime, "StartTime", "", True)
            EWSTypeWriter.WriteType(xmlWriter, oType.EndTime, "EndTime", "", True)
            xmlWriter.WriteEndElement()
        End If
    End Sub

    ''' <summary>
    ''' Only Message is written; lang is not emitted. oType must not be Nothing.
    ''' </summary>
    Public Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal oType As ReplyBody, ByVal sElementName As String)
        xmlWriter.WriteStartElement("t", sElementName, "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteElementString("Message", "http://schemas.microsoft.com/exchange/services/2006/types", oType.Message)
        xmlWriter.WriteEndElement()
    End Sub


    ''' <summary>
    ''' Elements are written in a fixed order: OofState, ExternalAudience, Duration, then each reply
    ''' that is present. Enum.GetName turns each value into its member name.
    ''' </summary>
    Public Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal oType As UserOofSettings)
        xmlWriter.WriteStartElement("t", "OofSettings", "http://schemas.microsoft.com/exchange/services/2006/types")
        xmlWriter.WriteElementString("OofState", "http://schemas.microsoft.com/exchange/services/2006/types", [Enum].GetName(GetType(OofState), oType.OofState))
        xmlWriter.WriteElementString("ExternalAudience", "http://schemas.microsoft.com/exchange/services/2006/types", [Enum].GetName(GetType(ExternalAudience), oType.ExternalAudience))
        WriteType(xmlWriter, oType.Duration)
        If Not oType.DeclineMeetingReply Is Nothing Then
            WriteType(xmlWriter, oType.DeclineMeetingReply, "DeclineMeetingReply")
        End If
        If Not oType.InternalReply Is Nothing Then
            WriteType(xmlWriter, oType.InternalReply, "InternalReply")
        End If
        If Not oType.ExternalReply Is Nothing Then
            WriteType(xmlWriter, oType.ExternalReply, "ExternalReply")
        End If
        xmlWriter.WriteEndElement()
    End Sub

    Public Sub WriteType(ByVal xmlWriter As XmlWriter, ByVal oType As GetUserOofSettingsResponse)
        xmlWriter.WriteStartElement("m", "GetUserOofSettingsResponse", "http://schemas.microsoft.com/exchange/services/2006/messages")
        ' The response message is written before the settings.
        EWSTypeWriter.WriteResponseMessage(xmlWriter, oType.ResponseMessage, "ResponseMessage")
        WriteType(xmlWriter, oType.OofSettings)
        ' Execute always sets this flag to True, so AllowExternalOof is always written.
        If oType.AllowExternalOofSpecified Then
            xmlWriter.WriteElementString("AllowExternalOof", "http://schemas.microsoft.com/exchange/services/2006/messages", [Enum].GetName(GetType(ExternalAudience), oType.AllowExternalOof))
        End If
        xmlWriter.WriteEndElement()
    End Sub


    ''' <summary>
    ''' Writes the envelope start, header and body start, then the response, then the body end.
    ''' Execute must have run first, because Response is Nothing before that.
    ''' </summary>
    Public Overrides Function WriteResponse(ByRef xmlWriter As XmlWriter) As Boolean
        SOAPRequestProcessor.WriteEnvelopeStart(xmlWriter)
        SOAPRequestProcessor.WriteHeader(xmlWriter)
        SOAPRequestProcessor.WriteBodyStart(xmlWriter, True, True)

        WriteType(xmlWriter, Response)

        SOAPRequestProcessor.WriteBodyEnd(xmlWriter)

        Dim bReturn As Boolean = True
        Return bReturn
    End Function
#End Region

End Class
