' Keeps a process-wide register of mailbox event subscriptions, queues change notifications for
' them and wakes threads waiting on them. Notifications arrive as string arrays in TriggerEvents.
' It finds every subscription whose lowercase "postoffice/mailbox" key matches, turns the
' notification into an EWS change event in each one's EventQueue, then sets the signal handle of
' those with queued events. Waiting callers block in WaitForEvent on that signal handle or on an
' abandon handle. AddSubscription purges expired entries before adding, and a purge abandons waits
' and closes handles before dropping entries, all under the list's lock object.
Imports System.Net
Imports CylaTia.Protocols.EWS

Public Class SubscriptionRegister

    Public Enum NotificationState As Short
        Idle = 0
        Active = 1
        Waiting = 2
        Abandoned = 3
        Closed = 4
    End Enum

    ''' <summary>
    ''' Pairs a queued notification with the time it was queued; the one-argument constructor stamps
    ''' the current UTC time.
    ''' </summary>
    Class MailboxEventItem
        Public oEvent As GetEventsRequestProcessor.Notification
        Public TimeStamp As DateTime
        Public Sub New(ByVal oNotification As GetEventsRequestProcessor.Notification)
            oEvent = oNotification
            TimeStamp = DateTime.UtcNow
        End Sub

        Public Sub New(ByVal oNotification As GetEventsRequestProcessor.Notification, ByVal CurrentTimeStamp As DateTime)
            oEvent = oNotification
            TimeStamp = CurrentTimeStamp
        End Sub
    End Class

    ''' <summary>
    ''' Dictionary from subscription ID to Subscription, guarded by the private mut object.
    ''' AddSubscription, GetSubscription and RemoveSubscription read and write the shared
    ''' SubscriptionRegister.Subscriptions instance, while the enumerating members use Me, so both
    ''' touch the same data only when Me is that shared instance.
    ''' </summary>
    Class SubscriptionsList
        Inherits Dictionary(Of String, Subscription)

        ''' <summary>
        ''' Besides these members, TriggerEvents also returns -1, cast to this type, for
        ''' notification kinds other than "msg" and "fld".
        ''' </summary>
        Public Enum TriggerResult
            Failure = 0
            Success = 1
            NoClients = 3
        End Enum

        ''' <summary>
        ''' Keyed by PostofficeMailboxKey; PurgeSubscriptions removes expired entries from it only
        ''' when it has been assigned.
        ''' </summary>
        Public MailboxSubsciptions As Dictionary(Of String, Subscription)

        ''' <summary>
        ''' Lock for every enumeration and change of the list; GetMailboxSubscriptions, though
        ''' Shared, takes it too through the shared instance.
        ''' </summary>
        Private mut As Object = New Object()
        ''' <summary>
        ''' Starts at construction time, so the first unforced purge waits one full
        ''' SubscriptionPurgeInterval.
        ''' </summary>
        Public LastPurge As DateTime = DateTime.UtcNow

        ''' <summary>
        ''' Returns one entry per subscription as ID, tab, then GetAsString. GetAsString already
        ''' ends in CRLF and another is appended, so entries are separated by blank lines. Returns
        ''' an empty string when there are none.
        ''' </summary>
        Public Function GetSubscriptionList() As String
            Dim objSubscription As KeyValuePair(Of String, Subscription)
            Dim sResponse As String = String.Empty

            ' The lock is held for the whole walk, so a concurrent Add or Remove cannot invalidate
            ' the enumerator.
            SyncLock (mut)
                For Each objSubscription In Me
                    sResponse &= (objSubscription.Key & vbTab & objSubscription.Value.GetAsString() & vbCrLf)
                Next
            End SyncLock

            Return sResponse
        End Function

        ''' <summary>
        ''' Drops expired subscriptions at most once per SubscriptionPurgeInterval seconds unless
        ''' bForce is True. Example: with an interval of 60 and the last purge 45 seconds ago, an
        ''' unforced call returns True without scanning. Returns False only when an exception
        ''' escapes the per-entry handling.
        ''' </summary>
        Public Function PurgeSubscriptions(Optional ByVal bForce As Boolean = False) As Boolean
            Dim bSuccess As Boolean = True
            Dim arrSubscriptions As List(Of KeyValuePair(Of String, Subscription))
            Dim objSubscription As KeyValuePair(Of String, Subscription)
            Dim oMailbox As EWSMailbox

            Try
                SyncLock (mut)
                    If bForce Or (DateTime.UtcNow - LastPurge).TotalSeconds >= EWSConfig.SubscriptionPurgeInterval.Value() Then

                        ' Expired entries are collected first and removed in a second loop,
                        ' because removing from a Dictionary while For Each walks it throws
                        ' InvalidOperationException.
                        arrSubscriptions = New List(Of KeyValuePair(Of String, Subscription))

                        For Each objSubscription In Me
                            ' Each entry has its own Try, so a failure on one subscription does
                            ' not stop the scan. Such an entry stays in the list unless it was
                            ' already added to arrSubscriptions.
                            Try
                                If objSubscription.Value.HasExpired() Then
                                    ' Wakes any thread blocked in WaitForEvent with Abandoned
                                    ' before the handles are closed. AbandonWait sleeps three
                                    ' seconds while this lock is held, so each expired
                                    ' subscription delays other users of the list by that long.
                                    objSubscription.Value.AbandonWait()

                                    arrSubscriptions.Add(objSubscription)

                                    If MailboxSubsciptions IsNot Nothing Then MailboxSubsciptions.Remove(objSubscription.Value.PostofficeMailboxKey)

                                    ' Looks up the mailbox so its own list of subscription IDs
                                    ' drops this ID as well.
                                    oMailbox = EWSOrganizationCollection.GetMailbox(EWSData.Organizations, objSubscription.Value.Postoffice, objSubscription.Value.Mailbox, True)

                                    If oMailbox IsNot Nothing Then oMailbox.Subscriptions.Remove(objSubscription.Key)
                                End If
                            Catch ex As Exception

                            End Try
                        Next

                        ' CloseEvent runs before removal so the subscription's wait handles are
                        ' released along with the entry.
                        For Each objSubscription In arrSubscriptions
                            objSubscription.Value.CloseEvent()
                            Remove(objSubscription.Key)
                        Next

                        ' Updated only when a purge actually ran, so skipped calls don't push back
                        ' the next one.
                        LastPurge = DateTime.UtcNow
                    End If
                End SyncLock
            Catch ex As Exception
                bSuccess = False
            End Try

            Return bSuccess
        End Function

        ''' <summary>
        ''' Creates and registers a subscription after an unforced purge. A hanging subscription
        ''' gets a signal handle and others do not (see Configure). A duplicate sSubscriptionId
        ''' makes Dictionary.Add throw ArgumentException out of this method, after the purge but
        ''' before the mailbox is touched. A failure to add the ID to the mailbox's own list is
        ''' ignored.
        ''' </summary>
        Public Function AddSubscription(ByVal sSubscriptionId As String, ByVal Postoffice As String, ByVal Mailbox As String, ByVal bIsHangingSubscription As Boolean,
            Optional ByVal sClientId As String = "") As Subscription
            Dim objSubscription As Subscription
            Dim oMailbox As EWSMailbox

            PurgeSubscriptions()

            objSubscription = New Subscription(bIsHangingSubscription)

            objSubscription.Postoffice = Postoffice
            objSubscription.Mailbox = Mailbox
            ' Lowercased with the invariant culture so matching ignores case: postoffice "PO1" and
            ' mailbox "Alice" give "po1/alice", the same key GetMailboxSubscriptions builds.
            objSubscription.PostofficeMailboxKey = Postoffice.ToLowerInvariant() & "/" & Mailbox.ToLowerInvariant()

            objSubscription.SubscriptionId = sSubscriptionId
            objSubscription.ClientId = sClientId

            SyncLock (mut)
                Subscriptions.Add(sSubscriptionId, objSubscription)
            End SyncLock

            ' The mailbox lookup happens outside the lock; if no mailbox is found, the
            ' subscription is still registered and returned.
            oMailbox = EWSOrganizationCollection.GetMailbox(EWSData.Organizations, Postoffice, Mailbox, True)

            If oMailbox IsNot Nothing Then
                Try
                    oMailbox.Subscriptions.Add(sSubscriptionId)
                Catch ex As Exception

                End Try
            End If

            Return objSubscription
        End Function

        ''' <summary>
        ''' On success sets LastTriggered to now, which restarts HasExpired's trigger timeout. On
        ''' failure TryGetValue leaves the ByRef argument as Nothing.
        ''' </summary>
        Public Function GetSubscription(ByVal sSubscriptionId As String, ByRef subscription As Subscription) As Boolean
            Dim bSuccess As Boolean

            SyncLock (mut)
                bSuccess = Subscriptions.TryGetValue(sSubscriptionId, subscription)
                If bSuccess Then subscription.LastTriggered = DateTime.UtcNow
            End SyncLock

            Return bSuccess
        End Function

        ''' <summary>
        ''' Closes the subscription's handles before removing it and returns False when the ID is
        ''' unknown. Returning inside SyncLock still releases the lock.
        ''' </summary>
        Public Function RemoveSubscription(ByVal sSubscriptionId As String) As Boolean
            Dim objSubscription As Subscription

            SyncLock (mut)
                objSubscription = Nothing

                If Subscriptions.TryGetValue(sSubscriptionId, objSubscription) Then
                    objSubscription.CloseEvent()
                    Return Subscriptions.Remove(sSubscriptionId)
                End If

                Return False
            End SyncLock
        End Function

        ''' <summary>
        ''' Collects every subscription whose key matches the lowercase postoffice/mailbox pair. The
        ''' list is a snapshot, so entries can be purged after it is returned. It is empty when none
        ''' match.
        ''' </summary>
        Public Shared Function GetMailboxSubscriptions(ByVal Postoffice As String, ByVal Mailbox As String) As List(Of Subscription)
            Dim objSubscriptions As New List(Of Subscription)
            Dim strMailbox As String
            Dim objSubscriptionKVP As KeyValuePair(Of String, Subscription)

            strMailbox = Postoffice.ToLowerInvariant() & "/" & Mailbox.ToLowerInvariant()

            SyncLock (SubscriptionRegister.Subscriptions.mut)
                For Each objSubscriptionKVP In SubscriptionRegister.Subscriptions
                    If objSubscriptionKVP.Value.PostofficeMailboxKey = strMailbox Then
                        objSubscriptions.Add(objSubscriptionKVP.Value)
                    End If
                Next
            End SyncLock

            Return objSubscriptions
        End Function

        ''' <summary>
        ''' The code reads index 4 as the kind ("msg" or "fld", any case) and 5 and 6 as postoffice
        ''' and mailbox. QueueMailboxEvent reads index 3 as the operation, 7 as relative path, 8 as
        ''' old path and 9 as file name. A "msg" or "fld" array shorter than seven elements raises
        ''' IndexOutOfRangeException here.
        ''' </summary>
        Public Shared Function TriggerEvents(ByVal arrNotification() As String) As TriggerResult
            Dim sNotificationType As String
            Dim objSubscription As Subscription
            Dim objSubscriptions As List(Of Subscription)
            Dim objSubscriber As Subscription

            ' [operation(new, del, mod, add),action(msg/fld),event_type (file/dir),change_ts,modifiedtime,old_modifiedtime,foldersize,filesize,old_foldername,old_filename,old_filesize,
            '  old_foldersize,rasterized_notification,file_ts,overallfoldersize,ipaddress,login_type,queue_time,localipaddress]

            TriggerEvents = TriggerResult.Success

            sNotificationType = arrNotification(4).ToLower()

            If sNotificationType = "msg" Or sNotificationType = "fld" Then
                objSubscriptions = GetMailboxSubscriptions(arrNotification(5), arrNotification(6))

                ' Events are queued for all matching subscribers first and signalled in a second
                ' pass, so when a waiter wakes, its queue already holds this notification.
                If objSubscriptions.Count > 0 Then
                    For Each objSubscriber In objSubscriptions
                        EWSSOAPRequest.LogActivity("Publishing notification to: " & objSubscriber.GetAsString(), Nothing, "", Nothing, 5)

                        ' The subscriber is passed as both target and argument, so the queue
                        ' written and the LastQueued updated belong to the same subscription. A
                        ' False result is only logged.
                        If Not objSubscriber.QueueMailboxEvent(arrNotification, objSubscriber) Then
                            EWSSOAPRequest.LogActivity("Skipped Queueing: " & objSubscriber.GetAsString(), Nothing, "", Nothing, 5)
                        End If
                    Next

                    For Each objSubscriber In objSubscriptions
                        ' Any non-empty queue is signalled, including events left from earlier
                        ' calls. Non-streaming subscriptions without a signal handle are not
                        ' signalled and keep their events queued.
                        If objSubscriber.EventQueue.Count > 0 Then
                            If objSubscriber.oSignalEvent IsNot Nothing Then
                                EWSSOAPRequest.LogActivity("Signalling Event Listener:" & objSubscriber.SubscriptionId & "-" & objSubscriber.ClientId, Nothing, "", Nothing, 5)

                                objSubscriber.SignalEvent()
                            Else
                                If objSubscriber.SubscriptionType = Subscription.SubscriptionTypes.Streaming Then
                                    EWSSOAPRequest.LogActivity("Programatic Error: " & objSubscriber.GetAsString(), Nothing, "", Nothing, 5)

                                    ' A streaming subscription without a signal handle gets a new
                                    ' one, set at once, so its next WaitForEvent returns
                                    ' immediately.
                                    objSubscriber.oSignalEvent = New Threading.AutoResetEvent(False)
                                    objSubscriber.SignalEvent()
                                End If
                            End If
                        End If
                    Next
                Else
                    TriggerEvents = TriggerResult.NoClients
                    EWSSOAPRequest.LogActivity("No client subscriptions", Nothing, "", Nothing, 5)
                End If

                ' Leaves with Success or NoClients; only other kinds reach the -1 below.
                Exit Function
            End If

            ' -1 is not a named TriggerResult member, so it matches none of the enum's values.
            TriggerEvents = CType(-1, TriggerResult)
        End Function
    End Class

    ''' <summary>
    ''' One subscriber: its mailbox, queued events, expiry timestamps and the two handles that
    ''' WaitForEvent blocks on.
    ''' </summary>
    Class Subscription
        Public Enum SubscriptionTypes As Int16
            Pull = 0
            Streaming = 1
            Push = 2
        End Enum

        ''' <summary>
        ''' Maps what WaitHandle.WaitAny returns for the two-handle array: index 0 (signal), index 1
        ''' (abandon), or WaitHandle.WaitTimeout, which is &amp;H102 (258). WaitAny never returns
        ''' TimeOut (-1).
        ''' </summary>
        Public Enum WaitState
            Signalled = 0
            Abandoned = 1
            TimeOut = -1
            AlternateTimeOut = &H102
        End Enum

        ''' <summary>
        ''' Copied into each queued notification for non-streaming subscriptions; streaming ones get
        ''' an empty watermark.
        ''' </summary>
        Public Watermark As String
        Public SubscriptionId As String
        ''' <summary>
        ''' In minutes: HasExpired multiplies it by 60.
        ''' </summary>
        Public PullRequestTimeout As Integer
        ''' <summary>
        ''' Passed to WaitAny: -1 (Timeout.Infinite) waits without limit and 0 returns at once.
        ''' </summary>
        Public WaitTimeoutInMilliSeconds As Integer

        Public Postoffice As String
        Public Mailbox As String
        ''' <summary>
        ''' Lowercase "postoffice/mailbox", the key GetMailboxSubscriptions matches on.
        ''' </summary>
        Public PostofficeMailboxKey As String

        Public TimeCreated As DateTime
        ''' <summary>
        ''' Refreshed by SubscriptionsList.GetSubscription; HasExpired measures the trigger timeout
        ''' from it.
        ''' </summary>
        Public LastTriggered As DateTime
        ''' <summary>
        ''' Refreshed whenever QueueMailboxEvent handles a "msg" or "fld" notification; HasExpired
        ''' compares it with MaxSubscriptionAge in minutes.
        ''' </summary>
        Public LastQueued As DateTime

        Public ClientId As String

        ''' <summary>
        ''' Twenty or more queued events make HasExpired report expiry.
        ''' </summary>
        Public EventQueue As New Queue(Of MailboxEventItem)

        ''' <summary>
        ''' When Nothing, WaitForEvent returns Signalled without waiting.
        ''' </summary>
        Public oSignalEvent As Threading.AutoResetEvent = Nothing
        ''' <summary>
        ''' Set by AbandonWait to release a waiter with Abandoned.
        ''' </summary>
        Public oAbandonEvent As New Threading.AutoResetEvent(False)

        Public SubscriptionType As SubscriptionTypes

        Public Function GetAsString() As String
            Return SubscriptionId & vbTab & ClientId & vbTab & EventQueue.Count & vbTab & SubscriptionType.ToString() & vbCrLf
        End Function

        ''' <summary>
        ''' Reports expiry when any of three limits is crossed. These are: no GetSubscription for
        ''' longer than max(PullRequestTimeout*60, 30) seconds, no queued notification for more than
        ''' MaxSubscriptionAge minutes, or 20 or more undelivered events. Example:
        ''' PullRequestTimeout 0 gives a 30-second limit and 5 gives 300 seconds, so with 0 a
        ''' subscription fetched every 40 seconds expires.
        ''' </summary>
        Public Function HasExpired() As Boolean
            Dim objTimeSpanTrigger As TimeSpan
            Dim objTimeSpanQueued As TimeSpan
            Dim intMaxSubscriptionAge As Integer
            Dim intLimit As Integer

            objTimeSpanTrigger = DateTime.UtcNow.Subtract(LastTriggered)
            objTimeSpanQueued = DateTime.UtcNow.Subtract(LastQueued)

            intLimit = Math.Max(PullRequestTimeout * 60, 30)

            intMaxSubscriptionAge = EWSConfig.MaxSubscriptionAge.Value()

            If objTimeSpanTrigger.TotalSeconds > intLimit Then
                Return True
            End If

            If objTimeSpanQueued.TotalMinutes > intMaxSubscriptionAge Then
                Return True
            End If

            If EventQueue.Count >= 20 Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Blocks until the signal or abandon handle is set or the timeout passes, then maps
        ''' WaitAny's result to WaitState. The order of objWaitHandles is what makes index 0 mean
        ''' Signalled and 1 mean Abandoned. With no signal handle it returns Signalled immediately.
        ''' </summary>
        Public Function WaitForEvent() As WaitState
            Dim eWaitState As WaitState = WaitState.Signalled

            If oSignalEvent IsNot Nothing Then
                Dim objWaitHandles(1) As Threading.WaitHandle

                objWaitHandles(0) = oSignalEvent
                objWaitHandles(1) = oAbandonEvent

                ' If both handles are set, WaitAny reports the lowest index, so a pending signal
                ' wins over an abandon.
                eWaitState = CType(Threading.WaitHandle.WaitAny(objWaitHandles, WaitTimeoutInMilliSeconds), WaitState)
            End If

            Return eWaitState
        End Function

        ''' <summary>
        ''' Sets the abandon handle, gives a waiting thread three seconds to wake on it, then by
        ''' default clears it so a later WaitForEvent doesn't return Abandoned at once. An
        ''' AutoResetEvent clears itself when it releases a waiter; Reset covers the case where none
        ''' was waiting.
        ''' </summary>
        Public Sub AbandonWait(Optional bReset As Boolean = True)
            oAbandonEvent.Set()
            Threading.Thread.Sleep(3000)
            If bReset Then oAbandonEvent.Reset()
        End Sub

        Public Function GetModifiedEventDetails(ByVal pathDetails As ItemPathDetailsType) As ModifiedEventType
            Dim objModifiedEvent As ModifiedEventType = New ModifiedEventType

            Return objModifiedEvent
        End Function

        ''' <summary>
        ''' Builds the change event for one path. With a file name, the item is an ItemIdType with
        ''' the item change key, and the parent ID is encoded from pathDetails itself. Without one,
        ''' the path is a folder: the item is a FolderIdType for it, and the parent comes from
        ''' GetParentRelativePath.
        ''' </summary>
        Public Function GetChangeEventDetails(ByVal pathDetails As ItemPathDetailsType, Optional ByVal targetPathDetails As ItemPathDetailsType = Nothing) As BaseObjectChangedEventType
            Dim objChangeEvent As BaseObjectChangedEventType = New BaseObjectChangedEventType
            Dim objItemID As ItemIdType
            Dim pathParent As ItemPathDetailsType
            Dim objFolderID As FolderIdType
            Dim objFolderItemID As FolderIdType

            ' A non-empty FileName selects the item branch; Nothing or "" selects the folder
            ' branch.
            If Not String.IsNullOrEmpty(pathDetails.FileName) Then
                objItemID = New ItemIdType
                objItemID.Id = pathDetails.GetEncodedPath(True, "")
                objItemID.ChangeKey = EWSUtility.GetStoreItemChangeKey(pathDetails, "", Nothing, False)

                objChangeEvent.Item = objItemID

                pathParent = New ItemPathDetailsType() With {
                    .Postoffice = pathDetails.Postoffice,
                    .Mailbox = pathDetails.Mailbox,
                    .ContainerObjectType = pathDetails.ContainerObjectType,
                    .Context = pathDetails.Context,
                    .Scheme = pathDetails.Scheme,
                    .FolderMappingScheme = pathDetails.FolderMappingScheme,
                    .RelativePath = pathDetails.RelativePath
                }

                objChangeEvent.ParentFolderId = New FolderIdType()
                objChangeEvent.ParentFolderId.Id = pathDetails.GetEncodedPath(False, "")
                objChangeEvent.ParentFolderId.ChangeKey = EWSUtility.GetStoreFolderChangeKey(pathDetails)
            Else
                pathParent = New ItemPathDetailsType() With {
                    .Postoffice = pathDetails.Postoffice,
                    .Mailbox = pathDetails.Mailbox,
                    .ContainerObjectType = pathDetails.ContainerObjectType,
                    .Context = pathDetails.Context,
                    .Scheme = pathDetails.Scheme,
                    .FolderMappingScheme = pathDetails.FolderMappingScheme
                }

                ' For a folder event the parent is one level up; the folder's own ID comes from
                ' the full pathDetails below.
                pathParent.RelativePath = ItemPathDetailsType.GetParentRelativePath(pathDetails.RelativePath)

                objFolderID = New FolderIdType
                objFolderID.Id = pathParent.GetEncodedPath(False, "")
                objFolderID.ChangeKey = EWSUtility.GetStoreFolderChangeKey(pathParent)

                objChangeEvent.ParentFolderId = objFolderID

                objFolderItemID = New FolderIdType
                objFolderItemID.Id = pathDetails.GetEncodedPath(True, "")
                objFolderItemID.ChangeKey = EWSUtility.GetStoreFolderChangeKey(pathDetails)

                objChangeEvent.Item = objFolderItemID
            End If

            ' Stamped when the event is built, not when the store changed.
            objChangeEvent.TimeStamp = Date.UtcNow

            Return objChangeEvent
        End Function

        ''' <summary>
        ''' Leaves the timestamps at DateTime.MinValue; unless Configure is called, HasExpired
        ''' reports such an instance expired at once.
        ''' </summary>
        Public Sub New()
            oSignalEvent = Nothing
            oSignalEvent = Nothing

        End Sub

        Public Sub New(ByVal bIsHangingSubscription As Boolean)
            Configure(bIsHangingSubscription)
        End Sub

        ''' <summary>
        ''' Resets all three timestamps to now, so every expiry clock starts together. Hanging
        ''' subscriptions get an unset signal handle and others get none.
        ''' </summary>
        Public Sub Configure(ByVal bIsHangingSubscription As Boolean)
            TimeCreated = DateTime.UtcNow
            LastTriggered = TimeCreated
            LastQueued = TimeCreated

            If bIsHangingSubscription Then
                oSignalEvent = New Threading.AutoResetEvent(False)
            Else
                oSignalEvent = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Converts one notification into an EWS event and appends it to subscription's EventQueue.
        ''' It returns True when an event was enqueued for "msg" new, del or mod, or for "fld" add,
        ''' del or mod. Unknown kinds or operations are logged and return False, and any exception
        ''' is logged with the subscription ID and also returns False.
        ''' </summary>
        Public Function QueueMailboxEvent(ByVal arrNotification() As String, ByVal subscription As Subscription) As Boolean
            Dim objPath As ItemPathDetailsType
            Dim objPathMade As ItemPathDetailsType
            Dim objNotification As GetEventsRequestProcessor.Notification
            Dim sNotificationType As String
            Dim objNotificationItem As GetEventsRequestProcessor.Notification
            Dim sFolderNotification As String
            Dim bIsFolderMoveRename As Boolean
            Dim pathOldItemDetails As ItemPathDetailsType

            QueueMailboxEvent = False

            Try
                ' The path starts from the subscription's postoffice and mailbox, not from indices
                ' 5 and 6 of the array.
                objPathMade = New ItemPathDetailsType() With {
                    .Postoffice = subscription.Postoffice,
                    .Mailbox = subscription.Mailbox
                }

                objPath = objPathMade

                ' Comparison ignores case; message paths take the relative path from index 7 and
                ' the file name from index 9.
                If arrNotification(4).ToLowerInvariant() = "msg" Then
                    objPath.RelativePath = EWSUtility.NormalizeRelativePath(arrNotification(7))
                    objPath.FileName = arrNotification(9)

                    sNotificationType = arrNotification(3).ToLowerInvariant

                    objNotification = New GetEventsRequestProcessor.Notification()

                    objNotification.NotificationData = GetChangeEventDetails(objPath)

                    ' Streaming subscriptions send an empty watermark; others carry the
                    ' subscription's stored Watermark.
                    If subscription.SubscriptionType <> SubscriptionTypes.Streaming Then
                        objNotification.NotificationData.Watermark = subscription.Watermark
                    Else
                        objNotification.NotificationData.Watermark = String.Empty
                    End If

                    ' Maps the operation to an EWS event: new to NewMailEvent, add to
                    ' CreatedEvent, del to DeletedEvent and mod to ModifiedEvent.
                    Select Case sNotificationType

                        Case "new"
                            EWSSOAPRequest.LogActivity("Queueing Event [" & subscription.SubscriptionId & "]: " & sNotificationType, Nothing, "", Nothing, 5)

                            objNotification.NotificationType = ItemsChoiceType.NewMailEvent
                            subscription.EventQueue.Enqueue(New MailboxEventItem(objNotification, DateTime.UtcNow))

                            QueueMailboxEvent = True
                        Case "add"
                            EWSSOAPRequest.LogActivity("Queueing Event [" & subscription.SubscriptionId & "]: " & sNotificationType, Nothing, "", Nothing, 5)

                            objNotification.NotificationType = ItemsChoiceType.CreatedEvent
                            subscription.EventQueue.Enqueue(New MailboxEventItem(objNotification, DateTime.UtcNow))

                        Case "del"
                            EWSSOAPRequest.LogActivity("Queuing Event [" & subscription.SubscriptionId & "]: " & sNotificationType, Nothing, "", Nothing, 5)

                            objNotification.NotificationType = ItemsChoiceType.DeletedEvent
                            subscription.EventQueue.Enqueue(New MailboxEventItem(objNotification, DateTime.UtcNow))
                            QueueMailboxEvent = True
                        Case "mod"
                            EWSSOAPRequest.LogActivity("Queueing Event [" & subscription.SubscriptionId & "]: " & sNotificationType, Nothing, "", Nothing, 5)

                            objNotification.NotificationType = ItemsChoiceType.ModifiedEvent
                            subscription.EventQueue.Enqueue(New MailboxEventItem(objNotification, DateTime.UtcNow))
                            QueueMailboxEvent = True
                        Case Else
                            EWSSOAPRequest.LogActivity("Unhandled Event [" & subscription.SubscriptionId & "]: " & sNotificationType, Nothing, "", Nothing, 5)
                    End Select

                    ' Updated even when the operation was unhandled, which keeps the subscription
                    ' clear of the MaxSubscriptionAge limit.
                    LastQueued = DateTime.UtcNow
                Else
                    ' Folder events set no file name, so GetChangeEventDetails takes its folder
                    ' branch.
                    If arrNotification(4).ToLowerInvariant() = "fld" Then
                        objPath.RelativePath = EWSUtility.NormalizeRelativePath(arrNotification(7))

                        sFolderNotification = arrNotification(3).ToLowerInvariant

                        objNotificationItem = New GetEventsRequestProcessor.Notification()

                        Select Case sFolderNotification
                            Case "add"
                                EWSSOAPRequest.LogActivity("Queuing Event [" & subscription.SubscriptionId & "]: " & sFolderNotification, Nothing, "", Nothing, 5)

                                objNotificationItem.NotificationData = GetChangeEventDetails(objPath)

                                If subscription.SubscriptionType <> SubscriptionTypes.Streaming Then
                                    objNotificationItem.NotificationData.Watermark = subscription.Watermark
                                Else
                                    objNotificationItem.NotificationData.Watermark = String.Empty
                                End If

                                objNotificationItem.NotificationType = ItemsChoiceType.CreatedEvent
                                subscription.EventQueue.Enqueue(New MailboxEventItem(objNotificationItem, DateTime.UtcNow))

                                QueueMailboxEvent = True
                            Case "del"
                                EWSSOAPRequest.LogActivity("Queuing Event [" & subscription.SubscriptionId & "]: " & sFolderNotification, Nothing, "", Nothing, 5)

                                objNotificationItem.NotificationData = GetChangeEventDetails(objPath)

                                If subscription.SubscriptionType <> SubscriptionTypes.Streaming Then
                                    objNotificationItem.NotificationData.Watermark = subscription.Watermark
                                Else
                                    objNotificationItem.NotificationData.Watermark = String.Empty
                                End If

                                objNotificationItem.NotificationType = ItemsChoiceType.DeletedEvent
                                subscription.EventQueue.Enqueue(New MailboxEventItem(objNotificationItem, DateTime.UtcNow))
                                QueueMailboxEvent = True
                            ' Also reads the old path from index 8. If building it fails, the old
                            ' path is dropped and the event goes out as ModifiedEvent.
                            Case "mod"
                                EWSSOAPRequest.LogActivity("Queuing Event [" & subscription.SubscriptionId & "]: " & sFolderNotification, Nothing, "", Nothing, 5)

                                bIsFolderMoveRename = False
                                pathOldItemDetails = Nothing

                                Try
                                    objPathMade = New ItemPathDetailsType() With {
                                        .Postoffice = subscription.Postoffice,
                                        .Mailbox = subscription.Mailbox
                                    }

                                    pathOldItemDetails = objPathMade

                                    pathOldItemDetails.RelativePath = EWSUtility.NormalizeRelativePath(arrNotification(8))

                                    bIsFolderMoveRename = ItemPathDetailsType.GetParentRelativePath(objPath.RelativePath) <> ItemPathDetailsType.GetParentRelativePath(objPath.RelativePath)
                                Catch ex As Exception
                                    pathOldItemDetails = Nothing
                                    bIsFolderMoveRename = False
                                End Try

                                objNotificationItem.NotificationData = GetChangeEventDetails(objPath, pathOldItemDetails)

                                If subscription.SubscriptionType <> SubscriptionTypes.Streaming Then
                                    objNotificationItem.NotificationData.Watermark = subscription.Watermark
                                Else
                                    objNotificationItem.NotificationData.Watermark = String.Empty
                                End If

                                If bIsFolderMoveRename Then
                                    objNotificationItem.NotificationType = ItemsChoiceType.MovedEvent
                                Else
                                    objNotificationItem.NotificationType = ItemsChoiceType.ModifiedEvent
                                End If

                                subscription.EventQueue.Enqueue(New MailboxEventItem(objNotificationItem, DateTime.UtcNow))

                                QueueMailboxEvent = True
                            Case Else
                                EWSSOAPRequest.LogActivity("Unhandled Event [" & subscription.SubscriptionId & "]: " & sFolderNotification, Nothing, "", Nothing, 5)
                        End Select

                        LastQueued = DateTime.UtcNow

                    Else
                        ' Kinds other than "msg" and "fld" queue nothing and leave LastQueued
                        ' unchanged.
                        EWSSOAPRequest.LogActivity("Ignoring Notification Type", Nothing, "", Nothing, 5)
                    End If
                End If
            Catch ex As Exception
                EWSSOAPRequest.LogActivity("Exception [" & subscription.SubscriptionId & "]: " & ex.Message, Nothing, "", Nothing, 5)
            End Try
        End Function

        ''' <summary>
        ''' Sets the signal handle, releasing one waiter or leaving it set for the next
        ''' WaitForEvent. It throws NullReferenceException if the handle is Nothing, which is why
        ''' TriggerEvents checks for or creates the handle first. Always returns True.
        ''' </summary>
        Public Function SignalEvent() As Boolean
            Dim bSuccess As Boolean = True

            oSignalEvent.Set()
            Return bSuccess
        End Function

        ''' <summary>
        ''' Closes and clears both handles; a second call finds both Nothing and does nothing.
        ''' Always returns True, and afterwards WaitForEvent returns Signalled without waiting.
        ''' </summary>
        Public Function CloseEvent() As Boolean
            Dim bSuccess As Boolean = True

            If oAbandonEvent IsNot Nothing Then
                oAbandonEvent.Close()
                oAbandonEvent = Nothing
            End If

            If oSignalEvent IsNot Nothing Then
                oSignalEvent.Close()
                oSignalEvent = Nothing
            End If

            Return bSuccess
        End Function
    End Class

    ''' <summary>
    ''' The one register that every shared member above reads and writes.
    ''' </summary>
    Public Shared Subscriptions As New SubscriptionsList()
    Public Shared RPCCallbackInitialized As Boolean = False


End Class
