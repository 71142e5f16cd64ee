' Handles the SOAP Subscribe request and feeds mailbox change notices to the subscription
' register. The base class calls ParseRequest, Execute and WriteResponse in that order:
' ParseRequest fills Request, Execute registers a pull or streaming subscription in
' SubscriptionRegister and builds Response, and WriteResponse serialises Response. Execute also
' makes sure the mailbox's store directory is watched. RegisterSubscriber attaches a
' FileSystemWatcher whose events PostStoreNotice turns into tab-separated notices for the shared
' handler, which is EventResponseHandler once the subsystem is initialised. ProcessEvent splits
' each notice and passes add, mod, del and new notices to
' SubscriptionRegister.SubscriptionsList.TriggerEvents.
Imports CylaTia.Administration.MailboxManager
Imports CylaTia.Administration
Imports CylaTia.Subscriptions
Imports System.Collections.Generic
Imports System.Xml
Imports CylaTia.Protocols.EWS

Public Class SubsribeRequestProcessor
    Inherits SOAPRequestProcessor

    ''' <summary>
    ''' Set by ParseRequest and read by Execute, which switches on the concrete type of
    ''' Request.Item.
    ''' </summary>
    Public Request As SubscribeType = Nothing
    ''' <summary>
    ''' Built by Execute and read by WriteResult, so WriteResponse must run after Execute.
    ''' </summary>
    Public Response As SubscribeResponseType = Nothing

    Public Sub New(ByVal oSOAPRequest As EWSSOAPRequest)
        MyBase.new(oSOAPRequest)
    End Sub

    ''' <summary>
    ''' Positions in a notice after splitting on tabs. ProcessEvent reads Method (3) and Ids (9);
    ''' PostStoreNotice writes its fields at these same positions and leaves 1 and 2 blank.
    ''' </summary>
    Enum NotifificationFieldIndex
        NotificationType = 0
        Field1 = 1
        SessionId = 2
        Method = 3
        ObjectType = 4
        Postoffice = 5
        Mailbox = 6
        Folder = 7
        Flags = 8
        [Ids] = 9
    End Enum

#Region "Store notifications"

    ' The store notifications that HTTPMailLib.DLL delivered, made in process: a registered
    ' mailbox's store directory is watched, and each change of a message file or folder is handed
    ' to the handler given to InitializeSubscriptions as a tab-separated notice (index 3
    ' operation add/mod/del, 4 msg or fld, 5 postoffice, 6 mailbox, 7 folder, 8 old folder,
    ' 9 file name). Index files, whose names start with "_", are not reported.
    Private Shared NotificationHandler As EventResponseHandlerDelegate = Nothing
    ''' <summary>
    ''' Keyed by the lower-cased "postoffice/mailbox" string, so "PO/Bob" and "po/bob" share one
    ''' watcher. The dictionary keeps each watcher alive until it is deregistered, and every read or
    ''' write of it happens inside SyncLock on the dictionary itself.
    ''' </summary>
    Private Shared ReadOnly MailboxWatchers As New Dictionary(Of String, IO.FileSystemWatcher)

    ''' <summary>
    ''' A later call replaces the handler for every watcher already running, because PostStoreNotice
    ''' reads the shared field each time it fires. Always returns 1.
    ''' </summary>
    Public Shared Function InitializeSubscriptions(ByVal Handler As EventResponseHandlerDelegate) As Integer
        NotificationHandler = Handler
        Return 1
    End Function

    ''' <summary>
    ''' Returns 1 if the mailbox is already watched or a new watcher was started, and 0 if its store
    ''' directory does not exist. Calling it again for the same mailbox does nothing, so Execute can
    ''' call it freely.
    ''' </summary>
    Public Shared Function RegisterSubscriber(ByVal sMailbox As String, ByVal sPostoffice As String, ByVal InstanceName As String, ByVal Flags As Integer) As Integer
        Dim sKey As String = (sPostoffice & "/" & sMailbox).ToLowerInvariant()
        Dim sRoot As String = IO.Path.Combine(CylaTia.Administration.modConfig.GetMailRoot(), sPostoffice, "MAILROOT", sMailbox)
        SyncLock MailboxWatchers
            If MailboxWatchers.ContainsKey(sKey) Then Return 1
            If Not IO.Directory.Exists(sRoot) Then Return 0
            ' IncludeSubdirectories lets changes in nested folders such as Inbox\Sub be reported
            ' too.
            Dim oWatcher As New IO.FileSystemWatcher(sRoot) With {.IncludeSubdirectories = True}
            ' Each lambda captures sRoot so that PostStoreNotice can strip it from the full path.
            ' Watcher events arrive on thread-pool threads, so the handler runs off the request
            ' thread.
            AddHandler oWatcher.Created, Sub(s, e) PostStoreNotice("add", sPostoffice, sMailbox, sRoot, e.FullPath, Nothing)
            AddHandler oWatcher.Changed, Sub(s, e) PostStoreNotice("mod", sPostoffice, sMailbox, sRoot, e.FullPath, Nothing)
            AddHandler oWatcher.Deleted, Sub(s, e) PostStoreNotice("del", sPostoffice, sMailbox, sRoot, e.FullPath, Nothing)
            ' A rename is posted as "mod" and carries the old path, which becomes the old-folder
            ' field of the notice.
            AddHandler oWatcher.Renamed, Sub(s, e) PostStoreNotice("mod", sPostoffice, sMailbox, sRoot, e.FullPath, e.OldFullPath)
            ' Events start only after this is set; the watcher is added to the table while the
            ' lock is still held, so two concurrent registrations cannot both create one.
            oWatcher.EnableRaisingEvents = True
            MailboxWatchers.Add(sKey, oWatcher)
        End SyncLock
        Return 1
    End Function

    ''' <summary>
    ''' Returns 0 when no watcher exists for the key. The watcher is disposed after the lock is
    ''' released so that the lock is not held during disposal.
    ''' </summary>
    Public Shared Function DeregisterSubscriber(ByVal sMailbox As String, ByVal sPostoffice As String, ByVal InstanceName As String, ByVal Flags As Integer) As Integer
        Dim sKey As String = (sPostoffice & "/" & sMailbox).ToLowerInvariant()
        Dim oWatcher As IO.FileSystemWatcher = Nothing
        SyncLock MailboxWatchers
            If Not MailboxWatchers.TryGetValue(sKey, oWatcher) Then Return 0
            MailboxWatchers.Remove(sKey)
        End SyncLock
        oWatcher.Dispose()
        Return 1
    End Function

    Private Shared Sub PostStoreNotice(ByVal sOperation As String, ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sRoot As String, ByVal sPath As String, ByVal sOldPath As String)
        If NotificationHandler Is Nothing OrElse IO.Path.GetFileName(sPath).StartsWith("_") Then Exit Sub
        ' A deleted path no longer exists on disk, so a delete is taken to be a folder when the
        ' name has no extension: deleting "\Inbox\Sub" gives fld, deleting "\Inbox\1.msg" gives
        ' msg.
        Dim bFolder As Boolean = IO.Directory.Exists(sPath) OrElse (sOperation = "del" AndAlso IO.Path.GetExtension(sPath) = "")
        ' Strips the root and normalises separators. With sRoot "...\MAILROOT\bob" and sPath sRoot
        ' & "\Inbox\1.msg", sRelative becomes "\Inbox\1.msg".
        Dim sRelative As String = "\" & sPath.Substring(sRoot.Length).Trim(IO.Path.DirectorySeparatorChar).Replace(IO.Path.DirectorySeparatorChar, "\"c)
        Dim sOldRelative As String = ""
        If sOldPath IsNot Nothing Then sOldRelative = "\" & sOldPath.Substring(sRoot.Length).Trim(IO.Path.DirectorySeparatorChar).Replace(IO.Path.DirectorySeparatorChar, "\"c)

        Dim sFolder As String = sRelative
        Dim sFile As String = ""
        If Not bFolder Then
            ' For a message, the path is split at the last backslash: "\Inbox\1.msg" gives folder
            ' "\Inbox" and file "1.msg"; a message directly in the root gives an empty folder.
            sFolder = sRelative.Substring(0, Math.Max(0, sRelative.LastIndexOf("\"c)))
            sFile = sRelative.Substring(sRelative.LastIndexOf("\"c) + 1)
            ' The old path of a renamed message is cut down to its folder, so a move between
            ' folders reports the source folder.
            If sOldRelative <> "" Then sOldRelative = sOldRelative.Substring(0, Math.Max(0, sOldRelative.LastIndexOf("\"c)))
        End If

        ' The ten fields are placed so that ProcessEvent finds the operation at Method (3) and the
        ' file name at Ids (9).
        NotificationHandler(String.Join(vbTab, New String() {"EVENTID", "", "", sOperation, If(bFolder, "fld", "msg"), sPostoffice, sMailbox, sFolder, sOldRelative, sFile}))
    End Sub

#End Region
    Delegate Function EventResponseHandlerDelegate(ByVal Id As String) As Integer

    ''' <summary>
    ''' Holding the delegate in a shared field gives IntialiseSubscriptionSubsystem one fixed
    ''' instance to register with InitializeSubscriptions.
    ''' </summary>
    Public Shared EventResponseHandlerInstance As EventResponseHandlerDelegate = AddressOf EventResponseHandler

    ''' <summary>
    ''' Removes any run of trailing CR and LF characters, so "mod" &amp; vbCrLf becomes "mod". Null
    ''' or empty input is returned unchanged.
    ''' </summary>
    Private Shared Function TrimTrailingLineFeeds(ByVal sIn As String) As String
        Try
            If Not String.IsNullOrEmpty(sIn) Then
                Dim delimStr As Char() = New Char(1) {Chr(13), Chr(10)}
                sIn = sIn.TrimEnd(delimStr)
            End If
        Catch ex As Exception
            sIn = sIn
        End Try

        Return sIn

    End Function

    Private Shared Function ProcessEvent(ByVal sLocalNotification As String) As Integer

        Dim hr As Integer = 0
        EWSSOAPRequest.LogActivity("Notification Received: " & sLocalNotification, Nothing, "", Nothing, 5)
        ' Notices need at least four fields because the operation is read at index 3; shorter
        ' notices are logged and then dropped.
        Dim sa As String() = sLocalNotification.Split(vbTab)
        If sa.Count >= 4 Then
            ' Trailing line feeds are trimmed before matching, so an operation of "del" followed
            ' by CR LF still matches.
            Select Case TrimTrailingLineFeeds(sa(NotifificationFieldIndex.Method)).ToLowerInvariant()
                ' Commit notices are accepted but trigger nothing.
                Case "commit"
                Case "mod", "add", "del", "new"
                    ' The Ids field is trimmed only when the notice has that many fields; shorter
                    ' notices are passed on as they are.
                    If sa.Length > NotifificationFieldIndex.Ids Then
                        sa(NotifificationFieldIndex.Ids) = TrimTrailingLineFeeds(sa(NotifificationFieldIndex.Ids))
                    End If
                    SubscriptionRegister.SubscriptionsList.TriggerEvents(sa)
                Case Else
                    DoAssert("Warning: AssertTriggered")
            End Select
        End If
        Return hr

    End Function


    ''' <summary>
    ''' Returns 1 whatever ProcessEvent reports.
    ''' </summary>
    Public Shared Function EventResponseHandler(ByVal Notification As String) As Integer
        Dim hr As Integer = 1

        Dim sLocalNotification As String = Notification
        ProcessEvent(sLocalNotification)
        Return hr
    End Function


#Region "Request"

    ''' <summary>
    ''' Keeps only the children that TypeParser accepts, in document order, and always returns True;
    ''' an element with no valid children yields an empty array.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef oType As NotificationEventTypeType(), ByRef nm As XmlNamespaceManager) As Boolean
        Dim bRes As Boolean = True

        Dim list As New List(Of NotificationEventTypeType)
        For Each xChildNode As XmlElement In xItem.ChildNodes
            Dim oTarget As NotificationEventTypeType
            If TypeParser.Parse(xChildNode, oTarget, nm) Then
                list.Add(oTarget)
            End If
        Next

        oType = list.ToArray()

        Return bRes
    End Function


    ''' <summary>
    ''' Integer.TryParse stores 0 when the text is not a valid integer, so an unparsable Timeout
    ''' later becomes the 30-second minimum in Execute.
    ''' </summary>
    Public Shared Function ParseInt(ByVal xItem As XmlElement, ByRef iInt As Integer)
        Dim bRes As Boolean = Integer.TryParse(xItem.InnerText, iInt)
        Return bRes
    End Function

    ''' <summary>
    ''' Children are matched on their lower-cased local name, so any namespace prefix is ignored. An
    ''' unknown child raises an assert warning, but parsing goes on with the remaining children.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef oType As PullSubscriptionRequestType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bRes As Boolean = True

        For Each xChildNode As XmlElement In xItem.ChildNodes
            Select Case xChildNode.LocalName.ToLower
                Case "folderids"
                    TypeParser.Parse(xChildNode, oType.FolderIds, nm)
                Case "eventtypes"
                    Parse(xChildNode, oType.EventTypes, nm)
                Case "timeout"
                    ParseInt(xChildNode, oType.Timeout)
                Case Else
                    DoAssert("Warning: AssertTriggered")
            End Select
        Next

        Return bRes
    End Function

    ''' <summary>
    ''' Same pattern as the pull parser, with StatusFrequency and URL in place of Timeout.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef oType As PushSubscriptionRequestType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bRes As Boolean = True


        For Each xChildNode As XmlElement In xItem.ChildNodes
            Select Case xChildNode.LocalName.ToLower
                Case "folderids"
                    TypeParser.Parse(xChildNode, oType.FolderIds, nm)
                Case "eventtypes"
                    Parse(xChildNode, oType.EventTypes, nm)
                Case "statusfrequency"
                    ParseInt(xChildNode, oType.StatusFrequency)
                Case "url"
                    oType.URL = xChildNode.InnerText
                Case Else
                    DoAssert("Warning: AssertTriggered")
            End Select
        Next

        Return bRes
    End Function

    ''' <summary>
    ''' The SubscribeToAllFolders attribute is read before the child elements; Execute later tests
    ''' the Specified flag together with the value.
    ''' </summary>
    Public Shared Function Parse(ByVal xItem As XmlElement, ByRef oType As StreamingSubscriptionRequestType, ByRef nm As XmlNamespaceManager) As Boolean
        Dim bRes As Boolean = True

        With oType
            .SubscribeToAllFoldersSpecified = EWSUtility.StringToBool(TypeParser.GetAttributeValueByLocalName(xItem, "SubscribeToAllFolders"), .SubscribeToAllFolders)
        End With

        For Each xChildNode As XmlElement In xItem.ChildNodes
            Select Case xChildNode.LocalName.ToLower
                Case "folderids"
                    TypeParser.Parse(xChildNode, oType.FolderIds, nm)
                Case "eventtypes"
                    Parse(xChildNode, oType.EventTypes, nm)
                Case Else
                    DoAssert("Warning: AssertTriggered")
            End Select
        Next

        Return bRes
    End Function

    ''' <summary>
    ''' Only the three subscription element names are recognised; other children are skipped without
    ''' a warning. If several are present, the last one wins.
    ''' </summary>
    Public Overrides Function ParseRequest() As Boolean
        Dim bRes As Boolean = True

        Request = New SubscribeType

        For Each xChildNode As XmlElement In oRequest.xMethodNode.ChildNodes
            Select Case xChildNode.LocalName.ToLower
                Case "pullsubscriptionrequest"
                    Dim oPullSubscriptionRequestType As New PullSubscriptionRequestType
                    Parse(xChildNode, oPullSubscriptionRequestType, oRequest.nm)
                    Request.Item = oPullSubscriptionRequestType
                Case "streamingsubscriptionrequest"
                    Dim oStreamingSubscriptionRequestType As New StreamingSubscriptionRequestType
                    Parse(xChildNode, oStreamingSubscriptionRequestType, oRequest.nm)
                    Request.Item = oStreamingSubscriptionRequestType
                Case "pushsubscriptionrequest"
                    Dim oPushSubscriptionRequestType As New PushSubscriptionRequestType
                    Parse(xChildNode, oPushSubscriptionRequestType, oRequest.nm)
                    Request.Item = oPushSubscriptionRequestType
            End Select
        Next

        Return bRes
    End Function

#End Region

    ''' <summary>
    ''' Runs once per process: the RPCCallbackInitialized flag skips later calls. A failure in
    ''' logging is swallowed so that it cannot stop the handler from being registered, and any other
    ''' exception makes the function return False.
    ''' </summary>
    Public Shared Function IntialiseSubscriptionSubsystem(Optional ByVal sInstanceName As String = "") As Boolean
        Dim bRes As Boolean = True

        Try
            If Not SubscriptionRegister.RPCCallbackInitialized Then
                Try
                    EWSSOAPRequest.LogActivity("##### Initialising RPC Callback Subsystem", Nothing, "", Nothing, 7)
                Catch ex As Exception
                End Try
                ' An application pool name that has already been set is kept; the instance name
                ' only fills an empty one.
                If String.IsNullOrEmpty(EWSConfig.AppPoolName) Then
                    EWSConfig.AppPoolName = sInstanceName
                End If
                InitializeSubscriptions(EventResponseHandlerInstance)
                SubscriptionRegister.RPCCallbackInitialized = True
            End If
        Catch ex As Exception
            bRes = False
        End Try

        Return bRes
    End Function

#Region "Execute"

    Public Overrides Function Execute() As Boolean

        EWSSOAPRequest.LogDebug("Begin Subscribe::Execute", Me.oRequest.User, Me.oRequest.RequestId, Nothing)
        Dim bRes As Boolean = True
        Response = New SubscribeResponseType

        Response.ResponseMessages = New ArrayOfResponseMessagesType
        Dim sError = ""

        ' Initialisation comes first so that the notification handler is in place before any
        ' watcher can post notices.
        IntialiseSubscriptionSubsystem()

        ' When the mailbox lookup returns Nothing, no watcher is registered and the watermark is
        ' not recorded against the mailbox, but the subscription itself is still created below.
        Dim oMailbox As EWSMailbox = EWSOrganizationCollection.GetMailbox(EWSData.Organizations, Me.GetPostoffice, Me.GetMailbox, True)

        'Register this mailbox for notifications
        If Not oMailbox Is Nothing Then
            ' Register mailbox to recieve notifications - if not already registered.
            If oMailbox.Subscriptions.Count = 0 Then
                ' A mailbox with no recorded subscriptions is watched now; the watermark added
                ' near the end of Execute makes the count non-zero, so later Subscribe calls for
                ' this mailbox take the Else branch.
                RegisterSubscriber(Me.GetMailbox, Me.GetPostoffice, EWSConfig.GetSubscriptionInstance, 0)
            Else
                Dim sFile As String = CylaTia.Administration.modConfig.GetMailRoot & "\" & Me.GetPostoffice & "\MAILROOT\" & Me.GetMailbox & "\_activity.tab"

                ' ###HACK Workaround for HTTP folder update issue and subscription for TMA
                ' Sometimes a HTTP DAV client may update a folder on a seperate thread prior to registering a subscription.
                ' For example: Outlook will HTTP Lock a folder to set an expiry date, directly after registering subscription.
                ' This workaround simulates a handle to the folder so activity registers.

                If Not IO.File.Exists(sFile) Then
                    ' RegisterSubscriber returns at once if the mailbox is already watched, so
                    ' this call only starts a watcher when none exists.
                    RegisterSubscriber(Me.GetMailbox, Me.GetPostoffice, EWSConfig.GetSubscriptionInstance, 0)
                End If
            End If
        End If

        Dim lResponseMessageType As New List(Of ResponseMessageType)
        Dim oSubscribeResponseMessageType As New SubscribeResponseMessageType
        ' A fresh GUID is used both as the key passed to AddSubscription and as the entry recorded
        ' in the mailbox's subscription list.
        Dim Watermark As String = Guid.NewGuid.ToString()
        Dim sAgent As String = ""

        Try
            ' A missing context or header leaves the agent empty instead of failing the request.
            sAgent = oRequest.oContext.Request.Headers.Get("User-Agent")
        Catch ex As Exception
        End Try

        If Request.Item.GetType Is GetType(PullSubscriptionRequestType) Then
            Dim pull As PullSubscriptionRequestType = CType(Request.Item, PullSubscriptionRequestType)
            Dim FolderIdType As String = Nothing
            If pull.SubscribeToAllFoldersSpecified AndAlso pull.SubscribeToAllFolders Then
                FolderIdType = "*"
            Else

                If Not pull.FolderIds Is Nothing Then
                    For Each item As BaseFolderIdType In pull.FolderIds
                    Next
                End If
            End If

            Dim oSubscriptionRegister As SubscriptionRegister.Subscription = Nothing
            oSubscriptionRegister = SubscriptionRegister.Subscriptions.AddSubscription(Watermark, Me.GetPostoffice, GetMailbox, False, sAgent)
            ' The pull timeout is at least 30: a requested Timeout of 10, or 0 when it did not
            ' parse, becomes 30, while 60 stays 60.
            oSubscriptionRegister.PullRequestTimeout = Math.Max(pull.Timeout, 30)
            oSubscriptionRegister.WaitTimeoutInMilliSeconds = 30000
            oSubscriptionRegister.SubscriptionType = SubscriptionRegister.Subscription.SubscriptionTypes.Pull

            oSubscriptionRegister.Watermark = Watermark

            oSubscribeResponseMessageType.SubscriptionId = oSubscriptionRegister.SubscriptionId
            oSubscribeResponseMessageType.Watermark = oSubscriptionRegister.Watermark

            EWSSOAPRequest.LogRequest("Adding Subscription: " & Watermark & ", Client=" & sAgent & ", Count=" & SubscriptionRegister.Subscriptions.Count, Me.oRequest.User, Me.oRequest.RequestId, Nothing)
        ElseIf Request.Item.GetType Is GetType(StreamingSubscriptionRequestType) Then
            Dim streaming As StreamingSubscriptionRequestType = CType(Request.Item, StreamingSubscriptionRequestType)
            Dim FolderIdType As String = Nothing
            If streaming.SubscribeToAllFoldersSpecified AndAlso streaming.SubscribeToAllFolders Then
                FolderIdType = "*"
            Else
                If Not streaming.FolderIds Is Nothing Then
                    For Each item As BaseFolderIdType In streaming.FolderIds
                    Next
                End If
            End If

            Dim oSubscriptionRegister As SubscriptionRegister.Subscription = Nothing

            EWSSOAPRequest.LogRequest("Adding Streaming Subscription: " & Watermark & ", Client=" & sAgent & ", Count=" & SubscriptionRegister.Subscriptions.Count, Me.oRequest.User, Me.oRequest.RequestId, Nothing)

            ' The flag passed here is True for streaming and False for pull.
            oSubscriptionRegister = SubscriptionRegister.Subscriptions.AddSubscription(Watermark, Me.GetPostoffice, GetMailbox, True, sAgent)
            oSubscriptionRegister.SubscriptionType = SubscriptionRegister.Subscription.SubscriptionTypes.Streaming
            oSubscriptionRegister.WaitTimeoutInMilliSeconds = 30000
            oSubscriptionRegister.PullRequestTimeout = 30

            oSubscribeResponseMessageType.SubscriptionId = oSubscriptionRegister.SubscriptionId
            ' The streaming watermark is left empty, so WriteType writes no Watermark element for
            ' it.
            oSubscribeResponseMessageType.Watermark = String.Empty

        ElseIf Request.Item.GetType Is GetType(PushSubscriptionRequestType) Then
            Dim pull As PushSubscriptionRequestType = CType(Request.Item, PushSubscriptionRequestType)
            ' For a push request no subscription is registered, the HTTP status is set to 401 and
            ' bSendResponse is cleared.
            oRequest.oContext.Response.StatusCode = "401"
            bSendResponse = False
        Else
            DoAssert("Warning: AssertTriggered")
        End If

        ' Every branch reaches this point, so the response message is marked Success and the
        ' watermark is recorded on the mailbox whichever branch ran.
        oSubscribeResponseMessageType.ResponseClass = ResponseClassType.Success

        If Not oMailbox Is Nothing Then
            oMailbox.Subscriptions.Add(Watermark)
        End If

        oSubscribeResponseMessageType.Watermark = oSubscribeResponseMessageType.Watermark
        lResponseMessageType.Add(oSubscribeResponseMessageType)

        Response.ResponseMessages.Items = lResponseMessageType.ToArray
        EWSSOAPRequest.LogDebug("End Subscribe::Execute Count=" & SubscriptionRegister.Subscriptions.Count, Me.oRequest.User, Me.oRequest.RequestId, Nothing)
        Return bRes

    End Function

#End Region

#Region "Response"

    ''' <summary>
    ''' The ResponseClass attribute and the SubscriptionId and Watermark elements are written only
    ''' when ResponseCode is NoError; an empty SubscriptionId or Watermark is left out. Any other
    ''' code goes to the shared error-detail writer.
    ''' </summary>
    Public Sub WriteType(ByVal xmlWriter As System.Xml.XmlWriter, ByVal subscribeResponseMessageType As Protocols.EWS.SubscribeResponseMessageType)

        Dim SubscribeResponseMessage_LocalName As String = "SubscribeResponseMessage"

        xmlWriter.WriteStartElement("m", SubscribeResponseMessage_LocalName, "http://schemas.microsoft.com/exchange/services/2006/messages")
        If subscribeResponseMessageType.ResponseCode = ResponseCodeType.NoError Then
            xmlWriter.WriteAttributeString("ResponseClass", subscribeResponseMessageType.ResponseClass.ToString)
            xmlWriter.WriteElementString("m", "ResponseCode", "http://schemas.microsoft.com/exchange/services/2006/messages", subscribeResponseMessageType.ResponseCode.ToString)
            If Not String.IsNullOrEmpty(subscribeResponseMessageType.SubscriptionId) Then
                xmlWriter.WriteElementString("m", "SubscriptionId", "http://schemas.microsoft.com/exchange/services/2006/messages", subscribeResponseMessageType.SubscriptionId.ToString)
            End If

            If Not String.IsNullOrEmpty(subscribeResponseMessageType.Watermark) Then
                xmlWriter.WriteElementString("m", "Watermark", "http://schemas.microsoft.com/exchange/services/2006/messages", subscribeResponseMessageType.Watermark.ToString)
            End If

        Else
            EWSTypeWriter.WriteResponseMessageErrorDetails(xmlWriter, subscribeResponseMessageType)
        End If
        xmlWriter.WriteEndElement()

    End Sub

    Public Sub WriteResult(ByVal xmlWriter As Xml.XmlWriter)
        Dim SubscribeResponse_LocalName As String = "SubscribeResponse"
        Dim ResponseMessages_LocalName As String = "ResponseMessages"

        xmlWriter.WriteStartElement("m", SubscribeResponse_LocalName, "http://schemas.microsoft.com/exchange/services/2006/messages")
        ' Written with the namespace only, so the writer reuses the m prefix already bound on the
        ' enclosing element.
        xmlWriter.WriteStartElement(ResponseMessages_LocalName, "http://schemas.microsoft.com/exchange/services/2006/messages")

        ' Each item is cast to SubscribeResponseMessageType; Execute only adds items of that type.
        For Each item As Protocols.EWS.SubscribeResponseMessageType In Me.Response.ResponseMessages.Items
            WriteType(xmlWriter, item)
        Next
        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndElement()
    End Sub


    ''' <summary>
    ''' The envelope, header and body are opened in order before the result is written, and
    ''' WriteBodyEnd then closes the body after the SubscribeResponse element.
    ''' </summary>
    Public Overrides Function WriteResponse(ByRef xmlWriter As Xml.XmlWriter) As Boolean
        Dim bRes As Boolean = True

        WriteEnvelopeStart(xmlWriter)
        WriteHeader(xmlWriter)
        WriteBodyStart(xmlWriter, True, True)
        Me.WriteResult(xmlWriter)
        WriteBodyEnd(xmlWriter)

        Return bRes
    End Function

#End Region

End Class
