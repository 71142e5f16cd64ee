' Receives and answers SOAP requests in the Exchange Web Services format over ASP.NET.
' EWSSOAPRequest reads the HTTP body and parses the envelope into header, body and method node. It
' also sets up the session and back-end cookies and provides the logging helpers that everything
' else calls. SOAPRequestProcessor is the base for per-method handlers: a subclass parses,
' executes and writes its response, and the base supplies the envelope, header and body writers,
' fault output and delivery. EWSSOAPRequest.TryParse must run before the processor reads the
' session id or cookies. Output must follow the order envelope start, header, body start, content,
' body end.
Imports System
Imports System.IO
Imports System.Xml

Imports System.Net
Imports System.Web
Imports CylaTia.Administration
Imports CylaTia.Protocols.EWS.SessionCache
Imports CylaTia.Protocols.EWS.EWSTypeWriter


#Region " SOAPRequestProcessor "

''' <summary>
''' Base for one handler per SOAP method. A subclass fills in ParseRequest, Execute and
''' WriteResponse. The shared members write the fixed parts of the envelope, so subclasses only emit
''' the method-specific response element.
''' </summary>
Public MustInherit Class SOAPRequestProcessor

    ''' <summary>
    ''' The parsed request this processor serves; user, request id and session cookie are all read
    ''' through it.
    ''' </summary>
    Public oRequest As EWSSOAPRequest

    Public bSendResponse As Boolean = True

    ''' <summary>
    ''' Subclasses implement this parse/execute/write trio; WriteResponse is the one
    ''' SerialiseResponse and SendResponse call to produce the output XML.
    ''' </summary>
    Public MustOverride Function ParseRequest() As Boolean

    Public MustOverride Function Execute() As Boolean

    Public MustOverride Function WriteResponse(ByRef xmlWriter As XmlWriter) As Boolean

    ''' <summary>
    ''' Returns the session cookie value, or an empty string if the request has no cookie yet.
    ''' </summary>
    Public Function GetSessionId() As String
        Return oRequest.GetSessionId()
    End Function

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        oRequest = oSOAPRequest
    End Sub

    Public Function GetPostoffice() As String
        Return oRequest.User.Account
    End Function

    Public Function GetMailbox() As String
        Return oRequest.User.GetMailboxName
    End Function

    ''' <summary>
    ''' Opens soap:Envelope and declares the soap prefix, so later elements can pass Nothing as
    ''' namespace and still get that prefix. It is closed by the second WriteEndElement in
    ''' WriteBodyEnd.
    ''' </summary>
    Public Shared Sub WriteEnvelopeStart(ByVal xmlWriter As XmlWriter)
        xmlWriter.WriteStartElement(EWSSOAPRequest.nsSoap, "Envelope", EWSSOAPRequest.nsSoapURI)
    End Sub

    ''' <summary>
    ''' Only writes the message to the activity log, without user or request id; it never throws or
    ''' stops execution.
    ''' </summary>
    Public Shared Sub DoAssert(Optional ByVal message As String = "")
        EWSSOAPRequest.LogActivity(message, Nothing)
    End Sub

    Public Sub LogActivity(ByVal message As String)
        EWSSOAPRequest.LogActivity(message, oRequest.User, oRequest.RequestId)
    End Sub

    ''' <summary>
    ''' Writes a complete soap:Header holding t:ServerVersionInfo, with version attributes taken
    ''' from EWSConfig; both elements are closed here, unlike Body.
    ''' </summary>
    Public Shared Sub WriteHeader(ByVal xmlWriter As XmlWriter)
        xmlWriter.WriteStartElement(EWSSOAPRequest.nsSoap, "Header", Nothing)
        xmlWriter.WriteStartElement(EWSSOAPRequest.nsType, "ServerVersionInfo", EWSSOAPRequest.nsTypeURI)
        xmlWriter.WriteAttributeString("MajorVersion", EWSConfig.MajorVersion.Value.ToString)
        xmlWriter.WriteAttributeString("MinorVersion", EWSConfig.MinorVersion.Value.ToString)
        xmlWriter.WriteAttributeString("MajorBuildNumber", EWSConfig.MajorBuildNumber.Value)
        xmlWriter.WriteAttributeString("MinorBuildNumber", EWSConfig.MinorBuildNumber.Value.ToString)
        xmlWriter.WriteAttributeString("Version", EWSConfig.Version.Value)
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Opens soap:Body and leaves it open for the caller's content. Declaring the m, t and e
    ''' prefixes here lets content inside be written with a namespace URI alone and still get the
    ''' short prefix.
    ''' </summary>
    Public Shared Sub WriteBodyStart(ByVal xmlWriter As XmlWriter, Optional ByVal bPreloadMessageNamespace As Boolean = True, Optional ByVal bPreloadTypeNamespace As Boolean = True)
        xmlWriter.WriteStartElement(EWSSOAPRequest.nsSoap, "Body", Nothing)
        If bPreloadMessageNamespace Then
            xmlWriter.WriteAttributeString("xmlns", EWSSOAPRequest.nsMessages, Nothing, EWSSOAPRequest.nsMessagesURI)
        End If
        If bPreloadMessageNamespace Then
            xmlWriter.WriteAttributeString("xmlns", EWSSOAPRequest.nsType, Nothing, EWSSOAPRequest.nsTypeURI)
        End If
        If bPreloadMessageNamespace Then
            xmlWriter.WriteAttributeString("xmlns", EWSSOAPRequest.nsErrors, Nothing, EWSSOAPRequest.nsErrorsURI)
        End If
        ' The xsi and xsd prefixes are declared in every case, whatever the flags.
        xmlWriter.WriteAttributeString("xmlns", "xsi", Nothing, EWSSOAPRequest.nsInstanceURI)
        xmlWriter.WriteAttributeString("xmlns", "xsd", Nothing, "http://www.w3.org/2001/XMLSchema")
    End Sub

    ''' <summary>
    ''' Closes two elements, Body and then Envelope, so it must pair with exactly one
    ''' WriteEnvelopeStart and one WriteBodyStart. It flushes so buffered output reaches the
    ''' underlying stream.
    ''' </summary>
    Public Shared Sub WriteBodyEnd(ByVal xmlWriter As XmlWriter)
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()
        xmlWriter.Flush()
    End Sub

    ''' <summary>
    ''' Writes a whole error envelope in one of two shapes. With no command it writes a SOAP Fault.
    ''' With a command it writes an EWS response of the form &lt;command&gt;Response whose
    ''' ResponseClass is Error.
    ''' </summary>
    Public Shared Sub WriteError(ByRef xmlWriter As XmlWriter, ByVal ResponseCode As EWS.ResponseCodeType, Optional ByVal sDescription As String = Nothing, Optional ByVal sCommand As String = Nothing)

        WriteEnvelopeStart(xmlWriter)

        WriteHeader(xmlWriter)

        WriteBodyStart(xmlWriter, True, True)

        ' The enum member's name becomes the error code text used in faultcode and ResponseCode.
        Dim sCode As String = System.Enum.GetName(GetType(EWS.ResponseCodeType), ResponseCode)

        Dim sMessage As String
        If Not String.IsNullOrEmpty(sDescription) Then
            sMessage = sDescription
        Else
            sMessage = sCode
        End If

        ' Fault shape: faultcode is "t:" plus the code name, and faultstring is a fixed sentence.
        ' The detail element carries the code and the caller's description in the errors
        ' namespace.
        If String.IsNullOrEmpty(sCommand) Then
            xmlWriter.WriteStartElement(EWSSOAPRequest.nsSoap, "Fault", Nothing)

            xmlWriter.WriteElementString("faultcode", "t:" + sCode)

            xmlWriter.WriteElementString("faultstring", "Unable to access an account or mailbox.")

            xmlWriter.WriteStartElement("detail")

            xmlWriter.WriteElementString(EWSSOAPRequest.nsErrors, "ResponseCode", EWSSOAPRequest.nsErrorsURI, sCode)

            xmlWriter.WriteElementString(EWSSOAPRequest.nsErrors, "Message", EWSSOAPRequest.nsErrorsURI, sDescription)
            xmlWriter.WriteEndElement()

            xmlWriter.WriteEndElement()

        Else

            ' The ResponseMessageType object carries code, text and class into EWSTypeWriter,
            ' which writes the inner elements.
            Dim ResponseMessage As New EWS.ResponseMessageType
            ResponseMessage.ResponseCodeSpecified = True
            ResponseMessage.ResponseCode = ResponseCode
            ResponseMessage.MessageText = sDescription
            ResponseMessage.ResponseClass = EWS.ResponseClassType.Error

            ResponseMessage.MessageXml = New EWS.ResponseMessageTypeMessageXml

            ' For example, sCommand "GetItem" gives
            ' m:GetItemResponse/m:ResponseMessages/m:GetItemResponseMessage. The inner elements
            ' are written by URI only and pick up the m prefix declared on Body.
            xmlWriter.WriteStartElement(EWSSOAPRequest.nsMessages, sCommand + "Response", EWSSOAPRequest.nsMessagesURI)

            xmlWriter.WriteStartElement("ResponseMessages", EWSSOAPRequest.nsMessagesURI)

            xmlWriter.WriteStartElement(sCommand + "ResponseMessage", EWSSOAPRequest.nsMessagesURI)


            xmlWriter.WriteAttributeString("ResponseClass", ResponseMessage.ResponseClass.ToString)


            EWSTypeWriter.WriteResponseErrorMessage(xmlWriter, ResponseMessage)
            xmlWriter.WriteEndElement()

            xmlWriter.WriteEndElement()

            xmlWriter.WriteEndElement()


        End If


        WriteBodyEnd(xmlWriter)


    End Sub

    ''' <summary>
    ''' Replaces whatever was buffered with an error envelope and an HTTP status string, 403
    ''' Forbidden by default. It works without a processor instance, so it suits failures before a
    ''' handler exists.
    ''' </summary>
    Public Shared Sub SendHTTPSoapResponse(ByRef Context As HttpContext, ByRef oRequest As EWSSOAPRequest, ByVal ResponseCode As EWS.ResponseCodeType, ByVal sDescription As String, Optional ByVal sStatus As String = "403 Forbidden", Optional ByVal sCommand As String = Nothing)

        Dim Response As HttpResponse = Context.Response

        ' Clear drops any earlier buffered output so only the error envelope is sent.
        Response.Clear()
        Response.Buffer = True
        Response.Status = sStatus
        Response.ContentType = "text/xml"
        Response.Charset = "utf-8"

        Dim xmlSettings As XmlWriterSettings
        xmlSettings = New XmlWriterSettings
        xmlSettings.NewLineChars = "&#xD;" & ControlChars.Lf

        xmlSettings.OmitXmlDeclaration = True
        xmlSettings.Encoding = System.Text.Encoding.UTF8


        ' With CheckCharacters off, the writer does not throw on characters outside the XML
        ' character range.
        xmlSettings.CheckCharacters = False
        ' The XML is built in memory first so the finished text can be logged and then written as
        ' UTF-8 bytes.
        Using ms As New IO.MemoryStream
            Using xmlWriter As XmlWriter = XmlWriter.Create(ms, xmlSettings)

                WriteError(xmlWriter, ResponseCode, sDescription, sCommand)

            End Using


            ' Rewind after the writer is disposed so the reader starts at the first byte written.
            ms.Seek(0, SeekOrigin.Begin)


            Dim reader As New IO.StreamReader(ms)
            Try

                Dim xmlOut As String = reader.ReadToEnd
                ' Logging needs the request's user and id, so it is skipped when no request object
                ' was given.
                If Not (oRequest Is Nothing) Then

                    EWSSOAPRequest.LogSend(xmlOut, oRequest.User, oRequest.RequestId, Nothing, EWSConfig.TruncationPoint.Value)

                End If

                If Not String.IsNullOrEmpty(xmlOut) Then
                    Response.BinaryWrite(System.Text.UTF8Encoding.UTF8.GetBytes(xmlOut))
                End If
            Finally
                If Not reader Is Nothing Then DirectCast(reader, IDisposable).Dispose()

            End Try

        End Using
    End Sub


    ''' <summary>
    ''' Same in-memory serialization as SendResponse, but it only returns the text and neither logs
    ''' nor sends it.
    ''' </summary>
    Function SerialiseResponse() As String

        Dim xmlSettings As XmlWriterSettings
        xmlSettings = New XmlWriterSettings
        xmlSettings.NewLineChars = "&#xD;" & ControlChars.Lf

        xmlSettings.OmitXmlDeclaration = True
        xmlSettings.Encoding = System.Text.Encoding.UTF8


        xmlSettings.CheckCharacters = False
        Using ms As New IO.MemoryStream
            Using xmlWriter As XmlWriter = XmlWriter.Create(ms, xmlSettings)

                WriteResponse(xmlWriter)

            End Using


            ms.Seek(0, SeekOrigin.Begin)


            Dim reader As New IO.StreamReader(ms)
            Try

                Return reader.ReadToEnd
            Finally
                If Not reader Is Nothing Then DirectCast(reader, IDisposable).Dispose()

            End Try


        End Using

    End Function

    ''' <summary>
    ''' Guards SetResponseHeaders so the content type and session cookie are applied only once per
    ''' processor.
    ''' </summary>
    Public bHeadersSet As Boolean = False

    ''' <summary>
    ''' Sets text/xml UTF-8 and appends the session cookie, if any, then marks headers as set. Any
    ''' exception is swallowed, so a failure here never stops the response body.
    ''' </summary>
    Public Sub SetResponseHeaders(ByVal oResponse As HttpResponse)
        Try

            If Not bHeadersSet Then
                oResponse.ContentType = "text/xml"
                oResponse.Charset = "utf-8"

                If Not (oRequest.SessionCookie Is Nothing) Then
                    oResponse.AppendCookie(oRequest.SessionCookie)
                    EWSSOAPRequest.LogDebug("set-session: " + oRequest.SessionCookie.Value, oRequest.User, oRequest.RequestId)

                End If

            End If
            bHeadersSet = True
        Catch ex1 As Exception


        End Try
    End Sub


    ''' <summary>
    ''' Applies headers if not yet done, serializes WriteResponse into memory, logs it with
    ''' EWSConfig.TruncationPoint and writes it as UTF-8 bytes. By default the XML declaration is
    ''' included, unlike the error path.
    ''' </summary>
    Public Sub SendResponse(ByVal oResponse As HttpResponse, Optional ByVal bOmitDeclaration As Boolean = False)
        If Not bHeadersSet Then
            SetResponseHeaders(oResponse)
        End If

        Dim xmlSettings As XmlWriterSettings
        xmlSettings = New XmlWriterSettings
        xmlSettings.NewLineChars = "&#xD;" & ControlChars.Lf
        xmlSettings.OmitXmlDeclaration = bOmitDeclaration
        xmlSettings.Encoding = System.Text.Encoding.UTF8


        xmlSettings.CheckCharacters = False

        Dim bWriteOutput As Boolean = True

        If bWriteOutput Then
            Using ms As New IO.MemoryStream
                Using xmlWriter As XmlWriter = XmlWriter.Create(ms, xmlSettings)
                    Me.WriteResponse(xmlWriter)
                    ms.Seek(0, SeekOrigin.Begin)
                End Using
                Dim reader As New IO.StreamReader(ms)
                Try
                    Dim sxmlOutput As String
                    sxmlOutput = reader.ReadToEnd
                    ' When the client has disconnected nothing is written. The response is still
                    ' logged, after a debug note, so the outcome stays traceable.
                    If oResponse.IsClientConnected Then
                        EWSSOAPRequest.LogSend(sxmlOutput, Me.oRequest.User, Me.oRequest.RequestId, Nothing, EWSConfig.TruncationPoint.Value)

                        If Not String.IsNullOrEmpty(sxmlOutput) Then
                            oResponse.BinaryWrite(System.Text.UTF8Encoding.UTF8.GetBytes(sxmlOutput))
                        End If

                    Else
                        EWSSOAPRequest.LogDebug("Unable to send: Client is not connected", Me.oRequest.User, Me.oRequest.RequestId)
                        EWSSOAPRequest.LogSend(sxmlOutput, Me.oRequest.User, Me.oRequest.RequestId, Nothing, EWSConfig.TruncationPoint.Value)

                    End If

                Finally
                    If Not reader Is Nothing Then DirectCast(reader, IDisposable).Dispose()
                End Try
            End Using


        Else


            Using xmlWriter As XmlWriter = XmlWriter.Create(oResponse.OutputStream, xmlSettings)

                If oResponse.IsClientConnected Then
                    Me.WriteResponse(xmlWriter)
                End If

            End Using

        End If

    End Sub

End Class

#End Region

''' <summary>
''' Holds one incoming SOAP request: its HTTP context, user, request id, cookies and parsed envelope
''' parts. It also supplies the shared logging used by both classes.
''' </summary>
Public Class EWSSOAPRequest


    Public sMethod As String = ""
    Public xDoc As XmlDocument = Nothing
    Public oContext As System.Web.HttpContext = Nothing
    Public User As EWSUser = New EWSUser
    Public RequestUrl As Uri

    Public RequestId As String = ""
    ''' <summary>
    ''' Value of the "exchangecookie" cookie. TryParse creates one with a new GUID if the client
    ''' sent none, and SetResponseHeaders sends it back.
    ''' </summary>
    Public SessionCookie As HttpCookie = Nothing
    Public BackEndCookie As HttpCookie = Nothing
    Public xEnvelope As System.Xml.XmlElement = Nothing
    Public xHeader As System.Xml.XmlElement = Nothing
    Public xBody As System.Xml.XmlElement = Nothing
    Public xMethodNode As System.Xml.XmlElement = Nothing

    ''' <summary>
    ''' Built by TryParse with the t, soap and m prefixes mapped, enough for the envelope XPath
    ''' queries and for handlers querying the body.
    ''' </summary>
    Public nm As XmlNamespaceManager = Nothing
    ''' <summary>
    ''' The short prefixes are shared by parsing and writing, so changing one alters both the XPath
    ''' queries and the output prefixes.
    ''' </summary>
    Public Const nsMessages As String = "m"
    Public Const nsSoap As String = "soap"
    Public Const nsType As String = "t"
    Public Const nsInstance As String = "i"
    Public Const nsDisco As String = "a"
    Public Const nsErrors As String = "e"
    Public Const nsMessagesURI As String = "http://schemas.microsoft.com/exchange/services/2006/messages"
    Public Const nsSoapURI As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Public Const nsTypeURI As String = "http://schemas.microsoft.com/exchange/services/2006/types"
    Public Const nsInstanceURI As String = "http://www.w3.org/2001/XMLSchema-instance"
    Public Const nsDiscoURI As String = "http://schemas.microsoft.com/exchange/2010/Autodiscover"
    Public Const nsErrorsURI As String = "http://schemas.microsoft.com/exchange/services/2006/errors"


    ''' <summary>
    ''' Each request gets a 32-hex-digit id (GUID "N" format, no hyphens); it tags log lines and log
    ''' file names.
    ''' </summary>
    Public Sub New(ByVal Context As System.Web.HttpContext)
        oContext = Context
        RequestId = System.Guid.NewGuid.ToString("N")
    End Sub

    Public Sub New()
        RequestId = System.Guid.NewGuid.ToString("N")
    End Sub

    ''' <summary>
    ''' Ignores the call when no request is given, since user and id come from it.
    ''' </summary>
    Public Shared Sub LogDebug(ByVal sMessage As String, ByVal Requestor As EWSSOAPRequest)
        If Not Requestor Is Nothing Then
            LogDebug(sMessage, Requestor.User, Requestor.RequestId)
        End If
    End Sub

    Function GetSessionId() As String
        Dim sID As String = ""
        If Not SessionCookie Is Nothing Then
            sID = SessionCookie.Value
        End If
        Return sID

    End Function

    ''' <summary>
    ''' Logs the raw XML, then loads it and locates Envelope, Header, Body and the first child of
    ''' Body, whose local name becomes sMethod. It returns True whenever an Envelope exists, even if
    ''' Body or the method element is missing, in which case sMethod stays empty. Malformed XML
    ''' throws from LoadXml.
    ''' </summary>
    Function TryParse(ByRef sXML As String) As Boolean
        EWSSOAPRequest.LogReceive(sXML, User, RequestId)

        xDoc = New XmlDocument()
        ' With no resolver, the document does not fetch external DTDs or entities referenced by
        ' the input.
        xDoc.XmlResolver = Nothing
        xDoc.LoadXml(sXML)

        nm = New XmlNamespaceManager(xDoc.NameTable)

        nm.AddNamespace(EWSSOAPRequest.nsType, EWSSOAPRequest.nsTypeURI)
        nm.AddNamespace(EWSSOAPRequest.nsSoap, EWSSOAPRequest.nsSoapURI)
        nm.AddNamespace(EWSSOAPRequest.nsMessages, EWSSOAPRequest.nsMessagesURI)

        ' The XPath is relative to the document node, so Envelope must be the root element in the
        ' SOAP 1.1 namespace.
        xEnvelope = xDoc.SelectSingleNode(EWSSOAPRequest.nsSoap & ":Envelope", nm)

        If Not xEnvelope Is Nothing Then
            xHeader = xEnvelope.SelectSingleNode(EWSSOAPRequest.nsSoap & ":Header", nm)
            xBody = xEnvelope.SelectSingleNode(EWSSOAPRequest.nsSoap & ":Body", nm)


            If Not xBody Is Nothing Then
                xMethodNode = xBody.FirstChild
                If Not xMethodNode Is Nothing Then
                    sMethod = xBody.FirstChild.LocalName
                End If
            End If
            Return True
        End If

        Return False


    End Function


    ''' <summary>
    ''' Reads a stored request from a fixed folder and runs it through the same string parser; a
    ''' missing file throws.
    ''' </summary>
    Function TestParse(ByVal sFileName As String) As Boolean

        Dim sXml As String = IO.File.ReadAllText("C:\Soap\" & sFileName)

        Return TryParse(sXml)

    End Function

    ''' <summary>
    ''' Set by the parameterless TryParse when it catches an exception; a later successful parse
    ''' does not clear it.
    ''' </summary>
    Public LastException As Exception

    ''' <summary>
    ''' Reads the whole HTTP body as UTF-8, parses it and then sets up cookies. It returns False
    ''' instead of throwing, keeping the exception in LastException.
    ''' </summary>
    Function TryParse() As Boolean
        Dim bSuccess As Boolean = False
        Try


            Dim request As HttpRequest = oContext.Request

            Dim sSoap As String
            ' VB array bounds are upper indexes, so Length - 1 gives exactly Length bytes; a
            ' 10-byte body gives New Byte(9), ten elements.
            Dim buffer As Byte() = New Byte(request.InputStream.Length - 1) {}

            ' Rewind first because the input stream may already have been read by earlier code.
            request.InputStream.Seek(0, IO.SeekOrigin.Begin)
            request.InputStream.Read(buffer, 0, request.InputStream.Length)

            sSoap = System.Text.UTF8Encoding.UTF8.GetString(buffer)

            bSuccess = TryParse(sSoap)

            ' Runs whether or not parsing succeeded, so a session id exists even for an unparsed
            ' body.
            SessionCookie = request.Cookies("exchangecookie")

            If SessionCookie Is Nothing Then
                Dim sSession As String = System.Guid.NewGuid.ToString("N")
                SessionCookie = New HttpCookie("exchangecookie", sSession)
            End If

            If Not String.IsNullOrEmpty(sMethod) Then


                ' Only the two sync methods create a server-side session entry keyed by the cookie
                ' value.
                Select Case sMethod.ToLowerInvariant

                    Case "syncfolderitems", "syncfolderhierarchy"

                        Dim Session As EWSSession = Nothing
                        ' A new session is registered in EWSData.Sessions only on a cache miss,
                        ' and its cookie gets an expiry of SessionExpiry days from now.
                        If Not EWSData.Sessions.TryGetValue(SessionCookie.Value, Session) Then

                            Session = New EWSSession()

                            Session.Cookie = SessionCookie

                            SessionCookie.Expires = DateTime.UtcNow.AddDays(EWSConfig.SessionExpiry.Value)


                            EWSData.Sessions.Add(SessionCookie.Value, Session)

                            Dim ses As EWSSession = Nothing
                            ' Stores the client's user agent and address in the session if
                            ' EWSSession.Load finds one for this user and cookie.
                            If EWSSession.Load(ses, Me.User, Session.Cookie.Value) Then
                                ses.UserAgent = request.UserAgent
                                ses.UserHostAddress = request.UserHostAddress
                                EWSSession.Save(ses)
                            End If

                        End If

                        ' Renews the cookie when fewer whole days remain than
                        ' SessionRenewThreshold. For example, with a threshold of 7 and expiry 5
                        ' days away, expiry becomes now plus SessionExpiry days.
                        If DateAndTime.DateDiff(Microsoft.VisualBasic.DateInterval.Day, Microsoft.VisualBasic.DateAndTime.Now, Session.Cookie.Expires) < EWSConfig.SessionRenewThreshold.Value Then
                            SessionCookie.Expires = DateTime.UtcNow.AddDays(EWSConfig.SessionExpiry.Value)
                        End If

                End Select


                ' The back-end cookie is reused if sent, otherwise created with a new GUID and a
                ' 300-day expiry; this happens only when a method name was parsed.
                BackEndCookie = request.Cookies("X-BackEndCookie")

                If BackEndCookie Is Nothing Then
                    Dim sSession As String = System.Guid.NewGuid.ToString("N")
                    BackEndCookie = New HttpCookie("X-BackEndCookie", sSession)
                    BackEndCookie.Expires = DateTime.UtcNow.AddDays(300)

                End If


            End If
        Catch ex As Exception
            ' Any failure in reading, parsing or session setup makes the whole parse fail, and no
            ' exception escapes.
            bSuccess = False
            LastException = ex
        End Try


        Return bSuccess

    End Function

    ''' <summary>
    ''' Appends text to a per-request file when RequestLogging is 1 and a user is given. The path is
    ''' &lt;debug dir&gt;\EWS\&lt;user folder&gt;\&lt;request
    ''' id&gt;-[mailbox-]&lt;activity&gt;&lt;ext&gt;. All I/O errors are swallowed, so logging never
    ''' breaks a request.
    ''' </summary>
    Public Shared Sub LogTransaction(ByVal sOut As String, Optional ByVal oUser As EWSUser = Nothing, Optional ByVal sRequestId As String = "", Optional ByVal sActivity As String = "Request", Optional ByVal FileExtension As String = ".xml", Optional ByVal bLogUserInFileName As Boolean = True)

        If EWSConfig.RequestLogging.Value = 1 AndAlso Not (oUser Is Nothing) Then
            Try

                Dim sDebugDirectoryPath As String

                sDebugDirectoryPath = EWSConfig.GetDebugLogDirectory

                sDebugDirectoryPath = sDebugDirectoryPath & "\EWS"

                System.IO.Directory.CreateDirectory(sDebugDirectoryPath)

                ' A user name without "@" is qualified with the account when one exists; for
                ' example, name "a" and account "b" give folder "a@b".
                Dim sSafeUserName As String = oUser.UserName
                If Not sSafeUserName.Contains("@") AndAlso Not String.IsNullOrEmpty(oUser.Account) Then
                    sDebugDirectoryPath = sDebugDirectoryPath & "\" & oUser.UserName & "@" & oUser.Account
                Else
                    sDebugDirectoryPath = sDebugDirectoryPath & "\" & oUser.UserName
                End If


                System.IO.Directory.CreateDirectory(sDebugDirectoryPath)

                ' Files are appended to, so Request, Response and Debug entries for one request
                ' each collect in their own file.
                Dim sFileName As String = sRequestId & "-"

                If bLogUserInFileName Then
                    sFileName = sFileName & oUser.GetMailboxName() & "-"
                End If

                sFileName = sFileName & sActivity & FileExtension

                System.IO.File.AppendAllText(sDebugDirectoryPath & "\" & sFileName, sOut)

            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Turns Nothing into the visible text "{Nothing}" so log lines can show a missing value.
    ''' </summary>
    Shared Function LogString(ByVal sString As String) As String

        If sString Is Nothing Then

            Return "{Nothing}"
        Else
            Return sString
        End If

    End Function

    ''' <summary>
    ''' Debug lines carry a UTC time-of-day prefix and a tab, and go to the request's .txt file.
    ''' </summary>
    Public Shared Sub LogDebug(ByVal sOut As String, ByVal oUser As EWSUser, Optional ByVal sRequestId As String = "", Optional ByVal Address As System.Net.IPAddress = Nothing)
        LogTransaction(Date.UtcNow.ToString("hh:mm:ss.fff") & vbTab & sOut & vbNewLine, oUser, sRequestId, "Debug", ".txt", True)

    End Sub
    Public Shared Sub LogRequest(ByVal sOut As String, ByVal oUser As EWSUser, Optional ByVal sRequestId As String = "", Optional ByVal Address As System.Net.IPAddress = Nothing)
        LogTransaction(sOut & vbNewLine, oUser, sRequestId, "Request", ".txt", True)

    End Sub
    Public Sub LogDebug(ByVal sOut As String)
        If Not User Is Nothing Then
            LogTransaction(Date.UtcNow.ToString("hh:mm:ss.fff") & vbTab & sOut & vbNewLine, User, RequestId, "Debug", ".txt", True)
        End If
    End Sub
    ''' <summary>
    ''' Incoming XML goes both to the request file and, untruncated, to the activity log with a
    ''' "--&gt;" marker.
    ''' </summary>
    Public Shared Sub LogReceive(ByVal sOut As String, Optional ByVal oUser As EWSUser = Nothing, Optional ByVal sRequestId As String = "", Optional ByVal Address As System.Net.IPAddress = Nothing)
        LogTransaction(sOut, oUser, sRequestId, "Request", ".xml", True)
        LogActivity("-->" & sOut, oUser, sRequestId, Nothing, 5)
    End Sub

    ''' <summary>
    ''' The file log always gets the full text. The activity log gets only the first TruncationPoint
    ''' characters when that is positive; for example, 500 keeps the first 500 characters of a
    ''' 2000-character response. Errors are swallowed.
    ''' </summary>
    Public Shared Sub LogSend(ByVal sOut As String, Optional ByVal oUser As EWSUser = Nothing, Optional ByVal sRequestId As String = "", Optional ByVal Address As System.Net.IPAddress = Nothing, Optional ByVal TruncationPoint As Integer = 0)
        Try

            LogTransaction(sOut, oUser, sRequestId, "Response", ".xml", True)

            If TruncationPoint > 0 Then
                LogActivity("<--" & Left(sOut, TruncationPoint), oUser, sRequestId, Nothing, 5)
            Else

                LogActivity("<--" & sOut, oUser, sRequestId, Nothing, 5)
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Builds one log line from a local timestamp, optional address, a "**" marker, an optional
    ''' [user-requestId] tag and the text. It is built only when debugging is on and DebugLogLevel
    ''' is at least LogLevel.
    ''' </summary>
    Public Shared Sub LogActivity(ByVal sOut As String, Optional ByVal oUser As EWSUser = Nothing, Optional ByVal sRequestId As String = "", Optional ByVal Address As System.Net.IPAddress = Nothing, Optional ByVal LogLevel As Integer = 5)

        If Not (EWSConfig.DebugEnabled.Value = 0) AndAlso EWSConfig.DebugLogLevel.Value >= LogLevel Then

            Dim data As System.Text.StringBuilder = New System.Text.StringBuilder()

            data.Append(System.DateTime.Now.ToString("MM/dd/yyyy hh:mm:ss.fff"))
            data.Append(" ")

            If Not Address Is Nothing Then
                data.Append(Address.ToString())
                data.Append(" ")
            End If

            data.Append("** ")

            ' The request id is appended to the user tag only when it is non-empty, giving
            ' [user-id] or [user].
            data.Append(If(oUser Is Nothing, "", "[" & oUser.UserName & If(Not String.IsNullOrEmpty(sRequestId), "-" & sRequestId, "") & "] "))


            data.Append(" ")

            ' With LogFormat 1, a line break follows every ">", placing each XML tag on its own
            ' line in the log.
            If EWSConfig.LogFormat.Value = 1 Then

                data.Append(sOut.Replace(">", ">" & vbCrLf) & vbCrLf)
            Else
                data.Append(sOut)

            End If

            ' The line is written through EWSLogging only when DebugEnabled is exactly 1; other
            ' non-zero values build the text but write nothing.
            Select Case EWSConfig.DebugEnabled.Value

                Case 1
                    EWSLogging.WriteToLog(data.ToString(), oUser)
            End Select

        End If


    End Sub

End Class
