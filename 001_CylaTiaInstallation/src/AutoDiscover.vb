Imports CylaTia.Platform
Imports CylaTia.Administration.Web.Servers


''' <summary>
''' This class is used to configure a domain SRV record for autodiscovery
''' </summary>
Public Module AutoDiscover
	
	''' <summary>
	''' Configures a domain for autodiscovery
	''' </summary>
	Public Function ConfigureAutodiscoveryForDomain(ByVal ManagerFactory As IWebServerManagerFactory, ByVal DomainName As String, ByVal DNSManager As DNSManagement, Optional ByVal SSLSecureHostName As String = "", Optional ByRef Message As String = Nothing) As Integer
		
		' Starts as success; only the outer handler changes it to 0.
		Dim iRetCode As Integer = 1
           ' Updated before each step so the outer handler can say which step was running when an
           ' exception escaped.
           Dim sAction As String = ""
		
		Try
			
			sAction = "Installing Srv Record for " & DomainName
               
			' Without a connected DNS manager the SRV step is skipped silently, while the address
			' lookup and web binding still run.
			If Not DNSManager Is Nothing AndAlso DNSManager.IsConnected Then
				Try
					' Points the domain's autodiscover SRV lookup name at SSLSecureHostName on
					' port 443.
					DNSManager.ConfigureSRVRecord(DomainName, DNSManagement.GetAutoDiscoverLookupForDomain(DomainName), SSLSecureHostName, 443)
				Catch e As Exception
					If Message IsNot Nothing Then
						Message += "Exception occurred when configuring SRV record. Exception: " & e.Message
					End If
				End Try
			End If

               Dim sAutoDiscoverName = "autodiscover." & DomainName
               sAction = "Detecting a potential public autodicovery IP Address for " & DomainName
               Dim autodiscoverAddress As String = ""

			Try

				Dim IpEntry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry("www." & DomainName)
				Dim iAddress As System.Net.IPAddress
				For Each iAddress In IpEntry.AddressList
                       autodiscoverAddress = iAddress.ToString()
					Exit For
				Next
				
			Catch sockete As System.Net.Sockets.SocketException
				
			Catch e As Exception
				
			End Try

               sAction = "Creating Autodicovery DNS Entry for " & DomainName
               If autodiscoverAddress.Length > 0 Then
                   If Not DNSManager Is Nothing AndAlso DNSManager.IsConnected Then
                       ' Not wrapped in its own Try, so a failure here goes to the outer handler
                       ' and yields 0 with this step's sAction.
                       DNSManager.ConfigureARecord(DomainName, "autodiscover", autodiscoverAddress)
                   End If
               Else
                   Message += "Could not resolve IP Address for domain: " & DomainName
               End If

               If ManagerFactory IsNot Nothing Then
                   sAction = "Adding Autodicovery binding against CylaTia Protcools web site for " & DomainName

                   Using WebSiteManager As IWebServerManager = ManagerFactory.InstantiateManager()
                       ' If no site has exactly this key, no binding is added and nothing is
                       ' reported.
                       If WebSiteManager.Sites.ContainsKey("CylaTia Protocols") Then
                           Dim Site As IWebSite = WebSiteManager.Sites("CylaTia Protocols")
                           Try
                               Site.AddBinding("http", 80, "", sAutoDiscoverName)
                               WebSiteManager.CommitChanges()
                           Catch e As Exception
                           End Try
                       End If
                   End Using
               End If
		
		Catch e As Exception
			iRetCode = 0
			' Errors whose message starts with "Invalid namespace" are rethrown to the caller
			' instead of becoming a 0 result.
			If e.Message.StartsWith("Invalid namespace") Then Throw e

               If Not Message Is Nothing Then
                   ' A line break separates this report from any text already in Message.
                   If Not String.IsNullOrEmpty(Message) Then
                       Message &= ControlChars.CrLf
                   End If

                   Message &= String.Format("Failed to configure the local DNS server for domain: {0}. Action = {1}" & ControlChars.CrLf & "The domain is likely to be managed by an external provider." & ControlChars.CrLf & ControlChars.CrLf & "Exception was: {2}", DomainName, sAction, e.Message)
               End If
		End Try

           Return iRetCode
       End Function

   End Module
