Imports System.Xml

''' <summary>
''' Handles the Autodiscover GetUserSettings request sent to the EWS endpoint. For each
''' requested mailbox it answers the display name and the EWS URLs; any other setting is listed
''' in UserSettingErrors as InvalidSetting.
''' </summary>
Public Class AutoDiscoverRequestProcessor
    Inherits SOAPRequestProcessor

    Public Mailboxes As New List(Of String)
    Public RequestedSettings As New List(Of String)

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.New(oSOAPRequest)
    End Sub

    Public Overrides Function ParseRequest() As Boolean
        For Each xNode As XmlNode In oRequest.xMethodNode.SelectNodes(".//*[local-name()='Mailbox']")
            Mailboxes.Add(xNode.InnerText.Trim())
        Next
        For Each xNode As XmlNode In oRequest.xMethodNode.SelectNodes(".//*[local-name()='Setting']")
            RequestedSettings.Add(xNode.InnerText.Trim())
        Next
        Return True
    End Function

    Public Overrides Function Execute() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The configured "EWS URL" when set, else the URL this request came in on.
    ''' </summary>
    Private Function GetEwsUrl() As String
        Dim sUrl As String = EWSConfig.GetEWSURL.Value
        If String.IsNullOrEmpty(sUrl) AndAlso oRequest.RequestUrl IsNot Nothing Then
            sUrl = oRequest.RequestUrl.GetLeftPart(UriPartial.Path)
        End If
        Return sUrl
    End Function

    Private Function GetSettingValue(ByVal sMailbox As String, ByVal sSetting As String) As String
        Select Case sSetting
            Case "UserDisplayName" : Return sMailbox.Split("@"c)(0)
            Case "InternalEwsUrl", "ExternalEwsUrl" : Return GetEwsUrl()
        End Select
        Return Nothing
    End Function

    Public Overrides Function WriteResponse(ByRef xmlWriter As XmlWriter) As Boolean
        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)

        xmlWriter.WriteStartElement("GetUserSettingsResponseMessage", EWSSOAPRequest.nsDiscoURI)
        xmlWriter.WriteStartElement("Response", EWSSOAPRequest.nsDiscoURI)
        xmlWriter.WriteElementString("ErrorCode", EWSSOAPRequest.nsDiscoURI, "NoError")
        xmlWriter.WriteElementString("ErrorMessage", EWSSOAPRequest.nsDiscoURI, "")
        xmlWriter.WriteStartElement("UserResponses", EWSSOAPRequest.nsDiscoURI)

        For Each sMailbox As String In Mailboxes
            xmlWriter.WriteStartElement("UserResponse", EWSSOAPRequest.nsDiscoURI)
            xmlWriter.WriteElementString("ErrorCode", EWSSOAPRequest.nsDiscoURI, "NoError")
            xmlWriter.WriteElementString("ErrorMessage", EWSSOAPRequest.nsDiscoURI, "No error.")

            xmlWriter.WriteStartElement("UserSettingErrors", EWSSOAPRequest.nsDiscoURI)
            For Each sSetting As String In RequestedSettings
                If GetSettingValue(sMailbox, sSetting) Is Nothing Then
                    xmlWriter.WriteStartElement("UserSettingError", EWSSOAPRequest.nsDiscoURI)
                    xmlWriter.WriteElementString("ErrorCode", EWSSOAPRequest.nsDiscoURI, "InvalidSetting")
                    xmlWriter.WriteElementString("ErrorMessage", EWSSOAPRequest.nsDiscoURI, "The requested setting is not supported.")
                    xmlWriter.WriteElementString("SettingName", EWSSOAPRequest.nsDiscoURI, sSetting)
                    xmlWriter.WriteEndElement()
                End If
            Next
            xmlWriter.WriteEndElement()

            xmlWriter.WriteStartElement("UserSettings", EWSSOAPRequest.nsDiscoURI)
            For Each sSetting As String In RequestedSettings
                Dim sValue As String = GetSettingValue(sMailbox, sSetting)
                If sValue IsNot Nothing Then
                    xmlWriter.WriteStartElement("UserSetting", EWSSOAPRequest.nsDiscoURI)
                    xmlWriter.WriteAttributeString("type", EWSSOAPRequest.nsInstanceURI, "StringSetting")
                    xmlWriter.WriteElementString("Name", EWSSOAPRequest.nsDiscoURI, sSetting)
                    xmlWriter.WriteElementString("Value", EWSSOAPRequest.nsDiscoURI, sValue)
                    xmlWriter.WriteEndElement()
                End If
            Next
            xmlWriter.WriteEndElement()

            xmlWriter.WriteEndElement()
        Next

        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()

        WriteBodyEnd(xmlWriter)
        Return True
    End Function
End Class
