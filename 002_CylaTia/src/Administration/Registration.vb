' Checks this installation's registration with a remote licensing service over HTTP.
' ValidateInstance skips the check when a standard install is detected. Otherwise it loads
' RegistrationDetails from the registry, creating and saving a client identity if none exists, and
' stops unless the registry enables validation. If enabled, it POSTs the details as XML to the URL
' from GetValidationURL and turns the status and message in the XML reply into a
' ValidationResponse. RegistrationDetails handles both the registry reads and the conversion to
' and from XML.
Imports CylaTia.Administration
Imports System.Net
Imports System.Text
Imports System.Security.Cryptography
Imports System.Xml
Imports System
Imports System.Xml.Serialization

Namespace Administration
Public Class Registration

    ''' <summary>
    ''' Outcome of a check: Valid or Invalid come from the reply's status, UnValidated from any
    ''' other status text, and Failure when there was no usable reply or validation is turned off.
    ''' </summary>
    Public Enum ValidationResult
        UnValidated
        Valid
        Invalid
        Failure
    End Enum

    ''' <summary>
    ''' Status holds the raw status text from the reply, Result the value mapped from it, and
    ''' Message the reply's message text when there is one.
    ''' </summary>
    Public Class ValidationResponse
        Public Status As String
        Public Result As ValidationResult
        Public Message As String
    End Class

    ''' <summary>
    ''' Builds the verify URL with the current UTC time, in milliseconds since 1 January 1970, as
    ''' the dt query value.
    ''' </summary>
    Public Shared Function GetValidationURL() As String
        Dim validationURL As String
        Dim dateNow As DateTime = (DateTime.UtcNow)
        Dim dateEpoc As DateTime = New DateTime(1970, 1, 1)

        '// epoc is accurate in the milisec
        Dim epoc As Long = CLng(dateNow.Subtract(dateEpoc).TotalMilliseconds)


        validationURL = "http://www.cylatia.com/licensing/validate.aspx"
        ' For example, 1.5 seconds after the start of 1970 gives epoc 1500 and a query of
        ' "?cmd=verify&dt=1500".
        validationURL = validationURL & "?cmd=verify&dt=" & epoc
        Return validationURL
    End Function

    ''' <summary>
    ''' Returns a response on every path and never throws; any error inside the check shows up as
    ''' Result = Failure.
    ''' </summary>
    Public Shared Function ValidateInstance(Optional ByRef sMessage As String = Nothing) As ValidationResponse
        Dim oDetails As New RegistrationDetails

        Dim oRes As New ValidationResponse
        ' Failure is the starting result, so an early return, or a reply without a status node,
        ' reports Failure.
        oRes.Result = ValidationResult.Failure

        ' When a standard install is detected, no request is sent and the result is Valid.
        If Not Licensing.IsStandardInstalled("") Then
            Try
                ' Loading with generation on means a new identity may be written to the registry
                ' even when validation is then found to be turned off.
                oDetails.Load(True)

                ' The Validation value defaults to 1, so the check runs unless the registry holds
                ' some other number.
                If 1 <> RegistryAccess.GetRegistryLong("Software\CylaTia\CylaTia\Registration", "Validation", 1, "") Then
                    ' not enabled
                    Return oRes
                End If

                '// Create a request for the URL.   
                Dim request As WebRequest = WebRequest.Create(GetValidationURL)
                ' Timeout in milliseconds; without a registry value it is 3000, i.e. three
                ' seconds.
                request.Timeout = RegistryAccess.GetRegistryLong("Software\CylaTia\CylaTia\Registration", "Timeout", 3000, "")

                '// POST details
                request.Method = "POST"
                request.ContentType = "text/xml"
                ' The request body is the XmlSerializer form of the loaded details, sent as UTF-8
                ' bytes.
                Dim strData As String = RegistrationDetails.SerializeDetails(oDetails)
                Dim byteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(strData)
                Dim dataStream As System.IO.Stream = request.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
                dataStream.Close()

                '// Get the response.  
                Dim response As WebResponse = request.GetResponse()
                ' The cast throws if the response is not an HTTP response; the Catch below then
                ' reports Failure.
                Console.WriteLine(CType(response, HttpWebResponse).StatusDescription)

                '// Get the reader.  
                dataStream = response.GetResponseStream()
                Dim strRes As New System.IO.StreamReader(dataStream)

                '// Read the resstringe.
                Dim sRes As String = strRes.ReadToEnd()
                strRes.Close()
                dataStream.Close()
                response.Close()

                '// split the response throwing errors when it occurs
                '// we dont bother the user with errors when validating

                Console.WriteLine(sRes)
                Dim doc As New XmlDocument()
                ' With no resolver, the parser does not fetch external resources that the reply
                ' may reference.
                doc.XmlResolver = Nothing
                doc.LoadXml(sRes)
                Dim statusNode As XmlNode
                ' The path is relative to the root element, so the reply must have a verification
                ' element directly under its root.
                statusNode = doc.DocumentElement.SelectSingleNode("verification/status")
                If statusNode IsNot Nothing Then
                    oRes.Status = statusNode.InnerText
                    ' Status "1" maps to Valid and "2" to Invalid; any other text, including
                    ' empty, maps to UnValidated.
                    If oRes.Status = "2" Then
                        oRes.Result = ValidationResult.Invalid
                    ElseIf oRes.Status = "1" Then
                        oRes.Result = ValidationResult.Valid
                    Else
                        oRes.Result = ValidationResult.UnValidated
                    End If

                End If

                Dim messageNode As XmlNode
                ' Message is set only when the node is present; otherwise it stays Nothing.
                messageNode = doc.DocumentElement.SelectSingleNode("verification/message")
                If (messageNode IsNot Nothing) Then
                    oRes.Message = messageNode.InnerText
                End If

            Catch ex As Exception
                ' Network, timeout, HTTP and XML errors all end here and are reported only as
                ' Failure.
                oRes.Result = ValidationResult.Failure

            End Try

        Else
            oRes.Result = ValidationResult.Valid
        End If
        Return oRes

    End Function

    ''' <summary>
    ''' Holds the data sent for validation; its public fields are the elements XmlSerializer writes
    ''' and reads.
    ''' </summary>
    <Serializable()> Public Class RegistrationDetails

        Public ClientIdentity As String
        Public ClientInstance As String
        Public InstallKey As String
        Public LicenseKey As String
        Public ProductCode As Integer
        Public VersionString As String
        Public DefaultDomainName As String
        Public ComputerName As String
        Public NumCPUs As Integer
        Public Credentials As String

#Region "Constructors"

        ''' <summary>
        ''' XmlSerializer needs this parameterless constructor to build instances when
        ''' deserializing.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region

#Region "Detail Methods"
        ''' <summary>
        ''' Fills every field from the registry and the machine; missing string values become empty,
        ''' and with bGenerate a missing identity is created and saved.
        ''' </summary>
        Public Sub Load(Optional bGenerate As Boolean = False)
            ClientIdentity = RegistryAccess.GetRegistryString("Software\CylaTia\CylaTia\Registration", "Identity", "", "")
            If bGenerate AndAlso String.IsNullOrEmpty(ClientIdentity) Then SetIdentity()
            InstallKey = RegistryAccess.GetRegistryString("Software\CylaTia\CylaTia\Registration", "Install Key", "", "")
            ClientInstance = RegistryAccess.GetRegistryString("Software\CylaTia\CylaTia\Registration", "Instance", "", "")
            LicenseKey = RegistryAccess.GetRegistryString("Software\CylaTia\CylaTia\Registration", "License Key", "", "")
            ' A missing product code becomes 0.
            ProductCode = RegistryAccess.GetRegistryLong("Software\CylaTia\CylaTia\Registration", "Product Code", 0, "")
            VersionString = RegistryAccess.GetRegistryString("Software\CylaTia\CylaTia\Registration", "Product Version String", "", "")
            DefaultDomainName = RegistryAccess.GetRegistryString("Software\CylaTia\CylaTia\Connectors\SMTP", "Local Domain Name", "", "")
            ComputerName = Environment.MachineName()
            NumCPUs = modConfig.GetProcessorCount(True)
        End Sub

        Public Sub SetIdentity()
            ' Format "D" gives 32 hex digits in hyphen-separated groups, and the value is saved at
            ' once so later loads reuse it.
            ClientIdentity = Guid.NewGuid().ToString("D")
            RegistryAccess.SetRegistryString("Software\CylaTia\CylaTia\Registration", "Identity", ClientIdentity, &H80000002)
        End Sub
#End Region

#Region "XMl Serialization Methods"

        ''' <summary>
        ''' Returns Nothing instead of throwing when the XML is malformed or does not describe a
        ''' RegistrationDetails.
        ''' </summary>
        Public Shared Function DeSerialize(ByVal sXML As String) As RegistrationDetails
            Dim oRes As RegistrationDetails
            Try
                Dim serializer As New XmlSerializer(GetType(RegistrationDetails))
                Using reader As New IO.StringReader(sXML)
                    oRes = DirectCast(serializer.Deserialize(reader), RegistrationDetails)
                End Using
            Catch ex As Exception
                oRes = Nothing
            End Try
            Return oRes
        End Function

        ''' <summary>
        ''' Writes the details to XML in memory; ValidateInstance sends this text as its request
        ''' body.
        ''' </summary>
        Public Shared Function SerializeDetails(ByVal oDetails As RegistrationDetails) As String
            Dim serializer As New XmlSerializer(oDetails.GetType())
            Dim sRes As String
            Using writer As New IO.StringWriter()
                serializer.Serialize(writer, oDetails)
                sRes = writer.ToString
            End Using
            Return sRes
        End Function

#End Region

    End Class

End Class
End Namespace
