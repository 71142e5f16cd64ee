' Serves EWS SOAP calls that arrive over HTTP. ProcessEWSHTTPRequest wraps the HTTP context in an
' EWSSOAPRequest, checks the active product license, works out which mailbox user and acting
' account the request runs as, parses the SOAP body, and hands it to a processor chosen by the
' operation name. Every processor works on that same EWSSOAPRequest in a fixed order:
' ParseRequest, Execute, then SendResponse when it asks for one. Five heavier operations are
' registered with EWSData.Users before dispatch and must be removed afterwards, on both the normal
' path and the exception path. Rejections before dispatch go through SendHTTPResponse, which
' replaces any buffered output with a plain status line and text body and ends the response.
Imports System.Web
Imports System.Xml.XPath
Imports CylaTia.HybridEngine
Imports CylaTia.Administration

Public Class HTTPProcessorEWS

    ''' <summary>
    ''' Logs through EWSSOAPRequest.LogActivity with no user or request id, passing DetailLevel
    ''' through (10 when omitted); any failure inside logging is swallowed, so a logging problem
    ''' cannot abort request handling.
    ''' </summary>
    Public Shared Sub LogActivity(ByVal sMessage As String, Optional ByVal DetailLevel As Integer = 10)
        Try
            EWSSOAPRequest.LogActivity(sMessage, Nothing, "", Nothing, DetailLevel)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Entry point for one HTTP request. UserCredentials supplies the authenticated login, whose
    ''' UserName may hold two names separated by '|' for impersonation, and State is not read here.
    ''' The outermost Catch logs errors and does not rethrow them, so callers do not receive
    ''' exceptions raised during processing.
    ''' </summary>
    Public Shared Sub ProcessEWSHTTPRequest(ByRef Context As System.Web.HttpContext, _
                                 ByVal State As Object, _
                                 ByVal UserCredentials As CylaTia.Configuration.Providers.Login.UserDetails)

        ' The caller's host address is logged first, before any check, so even requests that are
        ' refused later leave a trace.
        LogActivity("ProcessEWSHTTPRequest:: " & Context.Request.UserHostAddress)

        ' Built from the whole context; the user fields and RequestUrl set below are filled in on
        ' this same object before TryParse runs.
        Dim oRequest As EWSSOAPRequest = New EWSSOAPRequest(Context)
        Dim httpRequest As System.Web.HttpRequest = Context.Request

        Try
            ' Without a login nothing is written to the response here; the method only logs and
            ' returns.
            If UserCredentials Is Nothing Then
                EWSSOAPRequest.LogActivity("##### Error: Login Object Required")
                Exit Sub
            End If

            'Initial check of software license state. 
            'This check is performed here to minimise the performance impact
            'from redoing the check on each operation.
            'Refer to cached nature of active license check within ValidateLicense()
            Dim license As EWSLicensing.ProductLicense
            Dim licenseState As EWSLicensing.LicenseStatus


            ' Settings are loaded on every request before use; the license manager and
            ' AllowImpersonation below are both read from EWSConfig.
            EWSConfig.LoadSettings()

            ' Three steps in order: fetch the active license, validate it, then read the resulting
            ' state; license may be Nothing, which is why the logging below tests it before use.
            license = EWSConfig.LicenseManager.GetActiveLicense(True)
            EWSConfig.LicenseManager.ValidateLicenseState(license)
            licenseState = EWSConfig.LicenseManager.GetLicenseState(license)

            If Not licenseState.IsValid Then

                    EWSSOAPRequest.LogActivity("License validation Failed. Validation details follow: ")

                    ' The configuration root and the size of the license pool are logged only when
                    ' a license manager exists.
                    If EWSConfig.LicenseManager Is Nothing = False Then
                        EWSSOAPRequest.LogActivity("License ConfigurationRoot: " & EWSConfig.LicenseManager.ConfigurationRoot.ToString())
                        EWSSOAPRequest.LogActivity("License Pool Count: " & EWSConfig.LicenseManager.Licenses.Count.ToString())
                    End If

                EWSSOAPRequest.LogActivity("License Status isValid: " & licenseState.IsValid.ToString())
                EWSSOAPRequest.LogActivity("License Status Expiry: " & licenseState.Expiry.ToString())
                EWSSOAPRequest.LogActivity("License Status ProductName: " & licenseState.ProductName.ToString())

                ' License details are dumped only when a license was found; otherwise the log
                ' records that none exists.
                If license Is Nothing = False Then

                    If String.IsNullOrEmpty(license.LastValidationRequestMessage) = False Then
                        EWSSOAPRequest.LogActivity("License Validation Message: " & license.LastValidationRequestMessage)
                    End If

                    EWSSOAPRequest.LogActivity("Active License: " & license.LicenseId)
                    EWSSOAPRequest.LogActivity("IsEvaluation: " & license.IsEvaluation.ToString())
                    EWSSOAPRequest.LogActivity("ProductName: " & license.ProductName.ToString())
                    EWSSOAPRequest.LogActivity("Expiry: " & license.Expiry.ToString())
                    EWSSOAPRequest.LogActivity("NextValidationTime: " & license.NextValidationTime.ToString())

                Else
                    EWSSOAPRequest.LogActivity("Active License: None (License not found)")
                End If

                    ' An invalid license ends the request with a 403 before any credential or SOAP
                    ' parsing happens.
                    SendForbidden(Context, "License Expired")
                    Exit Sub
            End If

            'Notice the stale state of the license might still indicate a license is valid, 
            'However the subsequent connection deny message will look nasty due to operating in a degraded state

            Dim oRequestProcessor As SOAPRequestProcessor = Nothing
            Dim lTryParseRequestResult As Boolean = False
            Dim pass As Boolean = True

            Dim aryUserCred() As String = UserCredentials.UserName.Split("|")
            ' With one part, three or more parts, or impersonation disabled, the regular branch
            ' runs and only the first part is used.
            If aryUserCred.Length = 2 AndAlso EWSConfig.AllowImpersonation.Value() > 0 Then

                'For EWS Impersonation: The semantics of EWS impersonation on mailbox is different from IMAP impersonation.
                'In EWS Impersonation, the Username is the account executing the request and the Impersonator has rights to access the mailbox of that user being accessed. 

                oRequest.User.Impersonator = aryUserCred(0)
                ' The first part is the account acting on behalf of another user, and the second
                ' is the mailbox owner that the request runs as.
                oRequest.User.UserName = aryUserCred(1)


                'Look up The rights on the shared folder to ensue the Impersonator can access the mailbox of the account
                'in which the emails will be visible.


                Dim uaccessimpersonated As CylaTiaUtility.ResourceUserAccess = New CylaTiaUtility.ResourceUserAccess(oRequest.User)

                ' The access check targets the root folder '/' of the mailbox owner, using the
                ' part of UserName before '@' together with the user's post office.
                Dim paths As ItemPathDetailsType = New ItemPathDetailsType("/", oRequest.User.UserName.Split("@")(0), oRequest.User.GetPostoffice())
                uaccessimpersonated.ValidateAccess(paths, True)

                ' Only the 'F' right lets the impersonator in; otherwise pass stays False and the
                ' request is refused with a 403 after parsing.
                pass = uaccessimpersonated.HasAccess("F")

                If pass Then
                    oRequest.User.UserName = oRequest.User.UserName.Split("@")(0)

                    If oRequest.User.UserName.Contains("@") = False Then
                        oRequest.User.UserName &= "@" & oRequest.User.GetPostoffice
                    End If

                End If

            Else
                'Reqular authentication
                oRequest.User.Impersonator = aryUserCred(0)

                'The Impersonator needs to be fully qualified in EWS so we append the domain to the username if required
                If oRequest.User.Impersonator.Contains("@") = False Then
                    oRequest.User.Impersonator &= "@" & oRequest.User.GetPostoffice
                End If

                ' In regular authentication the acting account and the mailbox owner are the same
                ' address.
                oRequest.User.UserName = oRequest.User.Impersonator

            End If
            ' Account is copied in both branches, after the user names are settled.
            oRequest.User.Account = UserCredentials.Account

            oRequest.RequestUrl = httpRequest.Url

            ' TryParse runs on a request that already carries its user and URL; on False the 400
            ' branch below reports LastException when there is one.
            lTryParseRequestResult = oRequest.TryParse

            If lTryParseRequestResult Then
                Dim bThrottle As Boolean = False

                If pass Then

                    ' Runs only for requests that parsed and passed the access check.
                    EWSConfig.DoGarbageCollectionAsRequired()

                    Try

                        'Throttling only applied to methods that can potentially harm the clustered resources 
                        'These methods even though going to eventually be routed to an underlying node are subject to the throttling engine
                        Select Case oRequest.sMethod
                            ' Only these five operations are counted per user; every other
                            ' operation skips the concurrency limit.
                            Case "SyncFolderItems", "SyncFolderHierarchy", "GetItem", "GetAttachment", "FindFolder"
                                bThrottle = True
                        End Select

                    ' OrElse short-circuits, so AddUserRequest is called only when bThrottle is
                    ' True; a method that is not throttled counts as success without touching
                    ' EWSData.Users.
                    Dim bAddUserRequestSuccess As Boolean = Not bThrottle OrElse EWSData.Users.AddUserRequest(oRequest)

                    If bAddUserRequestSuccess Then

                        ' Maps the parsed operation name to its processor by exact string. Names
                        ' not listed leave oRequestProcessor as Nothing, and many listed names map
                        ' to EWSUnhandledRequest. 'SetUserOofSettingsRequest' and
                        ' 'SetUserOofSettings' are separate cases and reach different processors.
                        Select Case oRequest.sMethod
                            Case "GetUserSettingsRequestMessage" : oRequestProcessor = New AutoDiscoverRequestProcessor(oRequest)
                            Case "AddDelegate" : oRequestProcessor = New AddDelegateRequestProcessor(oRequest)
                            Case "AddDistributionGroupToImList" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "AddEntityFeedback" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "AddImContactToGroup" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "AddImGroup" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "AddNewImContactToGroup" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "AddNewTelUriContactToGroup" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "ApplyConversationAction" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "ArchiveItem" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "ConvertId" : oRequestProcessor = New ConvertIdRequestProcessor(oRequest)
                            Case "CopyFolder" : oRequestProcessor = New CopyFolderRequestProcessor(oRequest)
                            Case "CopyItem" : oRequestProcessor = New CopyItemRequestProcessor(oRequest)
                            Case "CreateAttachment" : oRequestProcessor = New CreateAttachmentRequestProcessor(oRequest)
                            Case "CreateFolder" : oRequestProcessor = New CreateFolderRequestProcessor(oRequest)
                            Case "CreateFolderPath" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "CreateItem" : oRequestProcessor = New CreateItemRequestProcessor(oRequest)
                            Case "CreateManagedFolder" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "CreateUserConfiguration" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "DeleteAttachment" : oRequestProcessor = New DeleteAttachmentRequestProcessor(oRequest)
                            Case "DeleteFolder" : oRequestProcessor = New DeleteFolderRequestProcessor(oRequest)
                            Case "DeleteItem" : oRequestProcessor = New DeleteItemRequestProcessor(oRequest)
                            Case "DeleteUserConfiguration" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "DisableApp" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "DisconnectPhoneCall" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "EmptyFolder" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "ExpandDL" : oRequestProcessor = New ExpandDLRequestProcessor(oRequest)
                            Case "ExportItems" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "FindConversation" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "FindFolder" : oRequestProcessor = New FindFolderRequestProcessor(oRequest)
                            Case "FindItem" : oRequestProcessor = New FindItemRequestProcessor(oRequest)
                            Case "FindMessageTrackingReport" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetClutterState" : oRequestProcessor = New GetClutterStateRequestProcessor(oRequest)
                            Case "FindPeople" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetAppManifests" : oRequestProcessor = New GetAppManifestsRequestProcessor(oRequest)
                            Case "GetAppMarketplaceUrl" : oRequestProcessor = New GetAppMarketplaceUrlRequestProcessor(oRequest)
                            Case "GetAttachment" : oRequestProcessor = New GetAttachmentRequestProcessor(oRequest)
                            Case "GetClientAccessToken" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetConversationItems" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetDelegate" : oRequestProcessor = New GetDelegateRequestProcessor(oRequest)
                            Case "GetDiscoverySearchConfiguration" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetEvents" : oRequestProcessor = New GetEventsRequestProcessor(oRequest)
                            Case "GetFolder" : oRequestProcessor = New GetFolderRequestProcessor(oRequest)
                            Case "GetHoldOnMailboxes" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetImItemList" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetImItems" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetInboxRules" : oRequestProcessor = New GetInboxRulesRequestProcessor(oRequest)
                            Case "GetItem" : oRequestProcessor = New GetItemRequestProcessor(oRequest)
                            Case "GetMailTips" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetMessageTrackingReport" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetNonIndexableItemDetails" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetNonIndexableItemStatistics" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetPasswordExpirationDate" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetPersona" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetPhoneCallInformation" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetReminders" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetRoomLists" : oRequestProcessor = New GetRoomListsRequestProcessor(oRequest)
                            Case "GetRooms" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetSearchableMailboxes" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetServerTimeZones" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetServiceConfiguration" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetSharingFolder" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetSharingMetadata" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "GetStreamingEvents" : oRequestProcessor = New GetStreamingEventsRequestProcessor(oRequest)
                            Case "GetUserAvailabilityRequest" : oRequestProcessor = New GetUserAvailablityRequestProcessor(oRequest)
                            Case "GetUserConfiguration" : oRequestProcessor = New GetUserConfigurationRequestProcessor(oRequest)
                            Case "GetUserOofSettingsRequest" : oRequestProcessor = New GetUserOofSettingsRequestProcessor(oRequest)
                            Case "SetUserOofSettingsRequest" : oRequestProcessor = New SetUserOofSettingsRequestProcessor(oRequest)
                            Case "GetUserPhoto" : oRequestProcessor = New GetUserPhotoRequestProcessor(oRequest)
                            Case "GetUserRetentionPolicyTags" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "InstallApp" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "MarkAllItemsAsRead" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "MarkAsJunk" : oRequestProcessor = New MarkAsJunkRequestProcessor(oRequest)
                            Case "MoveFolder" : oRequestProcessor = New MoveFolderRequestProcessor(oRequest)
                            Case "MoveItem" : oRequestProcessor = New MoveItemRequestProcessor(oRequest)
                            Case "PerformReminderAction" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "PlayOnPhone" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "RefreshSharingFolder" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "RemoveContactFromImList" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "RemoveDelegate" : oRequestProcessor = New RemoveDelegateRequestProcessor(oRequest)
                            Case "RemoveDistributionGroupFromImList" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "RemoveImContactFromGroup" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "RemoveImGroup" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "ResolveNames" : oRequestProcessor = New ResolveNamesRequestProcessor(oRequest)
                            Case "SearchMailboxes" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "SendItem" : oRequestProcessor = New SendItemRequestProcessor(oRequest)
                            Case "SetHoldOnMailboxes" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "SetImGroup" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "SetImListMigrationCompleted" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "SetUserOofSettings" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "Subscribe" : oRequestProcessor = New SubsribeRequestProcessor(oRequest)
                            Case "SyncFolderHierarchy" : oRequestProcessor = New SyncFolderHierarchyRequestProcessor(oRequest)
                            Case "SyncFolderItems" : oRequestProcessor = New SyncFolderItemsRequestProcessor(oRequest)
                            Case "UninstallApp" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "Unsubscribe" : oRequestProcessor = New UnsubsribeRequestProcessor(oRequest)
                            Case "UpdateDelegate" : oRequestProcessor = New UpdateDelegateRequestProcessor(oRequest)
                            Case "UpdateFolder" : oRequestProcessor = New UpdateFolderRequestProcessor(oRequest)
                            Case "UpdateInboxRules" : oRequestProcessor = New UpdateInboxRulesRequestProcessor(oRequest)
                            Case "UpdateItem" : oRequestProcessor = New UpdateItemRequestProcessor(oRequest)
                            Case "UpdateUserConfiguration" : oRequestProcessor = New EWSUnhandledRequest(oRequest)
                            Case "UploadItems" : oRequestProcessor = New EWSUnhandledRequest(oRequest)

                        End Select

                            ' When a processor exists, request metadata is logged under that
                            ' processor's user and RequestId before any processing starts.
                            If Not (oRequestProcessor Is Nothing) Then

                                If Not oRequestProcessor.oRequest Is Nothing Then
                                    EWSSOAPRequest.LogRequest("Cmd: " & oRequest.sMethod, oRequestProcessor.oRequest.User, oRequestProcessor.oRequest.RequestId)
                                    EWSSOAPRequest.LogRequest("UserAgent: " & oRequest.oContext.Request.UserAgent, oRequestProcessor.oRequest.User, oRequestProcessor.oRequest.RequestId)
                                    EWSSOAPRequest.LogRequest("UserHostAddress: " & oRequest.oContext.Request.UserHostAddress, oRequestProcessor.oRequest.User, oRequestProcessor.oRequest.RequestId)

                                    ' The session line is written only when the request carries a
                                    ' session cookie.
                                    If Not oRequest.SessionCookie Is Nothing Then
                                        EWSSOAPRequest.LogRequest("Session: " & oRequest.SessionCookie.Value, oRequestProcessor.oRequest.User, oRequestProcessor.oRequest.RequestId)
                                    End If

                                    EWSSOAPRequest.LogRequest("Headers: " & oRequestProcessor.oRequest.oContext.Request.Headers.ToString(), oRequestProcessor.oRequest.User, oRequestProcessor.oRequest.RequestId)
                                End If

                                ' ParseRequest must run before Execute. SendResponse runs only
                                ' when the processor leaves bSendResponse True, so a processor
                                ' that clears the flag sends nothing from here.
                                Try
                                    oRequestProcessor.ParseRequest()
                                    oRequestProcessor.Execute()

                                    If oRequestProcessor.bSendResponse = True Then
                                        oRequestProcessor.SendResponse(oRequest.oContext.Response, False)
                                    End If

                                Catch ex As Exception
                                    ' Logs the message and stack trace, plus the inner exception's
                                    ' below, then rethrows so the enclosing Catch can release the
                                    ' throttle slot.
                                    EWSSOAPRequest.LogRequest("Exception Processing Cmd: " & oRequest.sMethod & ". Exception: " & ex.Message & vbCrLf & ex.StackTrace, oRequest.User, oRequest.RequestId)

                                    If Not ex.InnerException Is Nothing Then
                                        EWSSOAPRequest.LogRequest("Inner Exception: " & ex.InnerException.Message & vbCrLf & ex.InnerException.StackTrace, oRequest.User, oRequest.RequestId)
                                    End If

                                    Throw
                                End Try
                            Else
                                ' An operation with no processor is logged, but this method writes
                                ' no response body for it.
                                EWSSOAPRequest.LogActivity("##### Unable to allocate request processor")
                            End If

                            ' Releases the slot taken by AddUserRequest on the normal path. On an
                            ' exception this line is skipped and the enclosing Catch does the
                            ' release instead, so each added request is removed once.
                            If bThrottle Then
                                EWSData.Users.RemoveUserRequest(oRequest)
                            End If

                        Else
                        ' Reached only for throttled methods whose AddUserRequest call refused the
                        ' request.
                        EWSSOAPRequest.LogRequest("Throttling: " & oRequest.sMethod & ". Busy - User has too many active requests", oRequest.User, oRequest.RequestId)

                        Dim requests As String = String.Empty
                        ' requests is filled with the user's active requests for the log line that
                        ' follows.
                        EWSData.Users.ListUserRequests(oRequest, requests)

                        EWSSOAPRequest.LogRequest("Active Requests: " & requests, oRequest.User, oRequest.RequestId)
                        ' The rejection goes out as an EWS SOAP response with
                        ' ErrorExceededConnectionCount and HTTP status '200 OK', not as a plain
                        ' HTTP error.
                        SOAPRequestProcessor.SendHTTPSoapResponse(Context, oRequest, EWS.ResponseCodeType.ErrorExceededConnectionCount, "User has too many active requests", "200 OK", oRequest.sMethod)
                        End If

                    Catch ex As Exception 

                        'Remove the user request on error
                        If bThrottle Then
                            ' Frees the slot when processing fails after the request was counted,
                            ' then rethrows to the outermost Catch, which logs the error.
                            EWSData.Users.RemoveUserRequest(oRequest)
                        End If

                        Throw
                    End Try

                Else

                    EWSSOAPRequest.LogRequest("Access Denied: " & oRequest.sMethod & ". 403 Forbidden (" & oRequest.User.Impersonator & " requires full access to " & oRequest.User.UserName & "'s mailbox)", oRequest.User, oRequest.RequestId)
                    ' A failed impersonation check ends with a plain 403 through SendForbidden.
                    SendForbidden(Context, "License Expired")
                End If
            Else

                EWSSOAPRequest.LogRequest("HTTPResponse: " & oRequest.sMethod & ". 400 Bad Request", oRequest.User, oRequest.RequestId)

                ' Defaults to 'Bad Request' and is replaced by the text of LastException when
                ' parsing recorded one.
                Dim sMessage As String = "Bad Request"
                If Not oRequest.LastException Is Nothing Then
                    sMessage = oRequest.LastException.ToString()
                End If

                SendBadRequest(Context, sMessage)
            End If

        Catch ex As Exception
            ' The final catch logs the message and stack trace and does not rethrow.
            EWSSOAPRequest.LogActivity("##### Exception: " & ex.Message & vbCrLf & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Sends a plain 400 with sResponse as the body.
    ''' </summary>
    Public Shared Sub SendBadRequest(ByRef Context As System.Web.HttpContext, _
                              Optional ByVal sResponse As String = "Bad Request")

        SendHTTPResponse(Context, "400 Bad Request", sResponse)

    End Sub

    ''' <summary>
    ''' Sends a plain 403; the default body text is used whenever the caller omits sResponse.
    ''' </summary>
    Public Shared Sub SendForbidden(ByRef Context As System.Web.HttpContext, _
                                Optional ByVal sResponse As String = "License Expired")

        SendHTTPResponse(Context, "403 Forbidden", sResponse)

    End Sub

    ''' <summary>
    ''' Both helpers above use this method. sStatus carries the code and reason together, for
    ''' example '400 Bad Request', which HttpResponse.Status splits into status code and
    ''' description.
    ''' </summary>
    Public Shared Sub SendHTTPResponse(ByRef Context As System.Web.HttpContext, _
                            Optional ByVal sStatus As String = "403 Forbidden", _
                            Optional ByVal sResponse As String = "Forbidden")

        Dim oResponse As System.Web.HttpResponse = Context.Response

        ' Clear drops any buffered output and headers, so only this status and text go out; Buffer
        ' holds the write until End.
        oResponse.Clear()
        oResponse.Buffer = True
        oResponse.Status = sStatus
        oResponse.Write(sResponse)
        ' End sends the buffered output and, in ASP.NET, stops the rest of the request's
        ' processing, so code placed after a call to these helpers cannot be relied on to run.
        oResponse.End()

    End Sub

End Class
