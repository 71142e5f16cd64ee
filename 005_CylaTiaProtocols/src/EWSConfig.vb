Imports CylaTia.Administration.RegistryAccess
Imports CylaTia.Protocols.EWSConfigManager
Imports PriraTo.Core.Helper

''' <summary>
''' Static settings and process-wide services for the EWS application. Each setting object reads
''' the registry on first use and then at most once every 300 seconds, so a registry edit can
''' take about five minutes to apply.
''' </summary>
Public Class EWSConfig
    ' Root Key for EWS.  The expectation is that each of the general settings are configured under this registry hive
    ' 
    ' (32bit) HKLM\Software\CylaTia\CylaTia\Services\EWS
    ' (64bit) HKLM\Software\Wow6432Node\CylaTia\CylaTia\Services\EWS
    Public Shared CylaTiaRegRoot As String = "SOFTWARE\CylaTia\CylaTia"

    ' Prevents thread timeouts if EVENTID notifications are going to HTTP (Queue) instead of GENERIC
    Public Shared ServiceNotifyProtocol As String = "HTTP(IIS)"
    Public Shared ClientNotifyProtocol As String = "GENERIC"

    ' Specifies physical request URL e.g. "/EWS.CylaTia/EWS.asmx" which is defined mapped by reverse proxy rule such that external visible URL is different
    Public Shared GetEWSURL As EWSGlobalStringSetting = New EWSGlobalStringSetting("EWS URL")

    ' This may be used to change the application response format.  Default: 1
    Public Shared LogFormat As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("LogFormat", 1)

    ' This may be configured to log the raw request and response messages exchanged with the client in separate files for manual analysis.  Default: 0
    Public Shared RequestLogging As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("Request Logging")

    ' This may be used to change the item id format
    ' if a value of 1 is used, then a legacy format which facilitate backward UID compatibility is used.
    Public Shared ItemIdFormat As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("ItemIdFormat", 1)

    ' Specifies whether to use a behind-the-scenes folder mapper thread to preemptively map and expand message dataset
    Public Shared FolderHelper As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("FolderHelper", 1)

    ' Specifies threshold for folder mapper indexing
    Public Shared FolderHelperThreshold As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("FolderThreshold", 10000)

    ' Specifies the time period for the folder to timeout after last access
    Public Shared FolderHelperTimeout As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("FolderThreshold", 60000)

    ' Specifies whether to permit impersonation header requests
    Public Shared AllowImpersonation As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("AllowImpersonation")

    ' Specifies whether to impose concurrency limits on requests per user.
    Public Shared MaxUserRequestConcurrency As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("MaxUserRequestConcurrency", 5)

    ' Configuration Parameters for EWS Subscription Model
    '

    ' Subscription Purge Interval
    Public Shared SubscriptionPurgeInterval As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("SubscriptionPurgeInterval", 60)

    ' Specifies the maximum allowed subscription age in minutes (year) 
    Public Shared MaxSubscriptionAge As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("MaxSubscriptionAge", 525600)

    ' Trigger Garbage Collection regularly (e.g. every 30 minutes): GarbageCollectionInterval = 1800  
    Public Shared GarbageCollectionInterval As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("GarbageCollectionInterval")

    ' Trigger Garbage Collection if working set memory exceeds 1GB: MaxMemoryInKilobytes = 1048576 
    Public Shared MaxMemoryInKilobytes As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("MaxMemoryInKilobytes")

    ' Applies only to clients that change the [Watermark+LastModified] sync state format by implementing a custom sync state watermark defined by the service
    ' e.g. Microsoft Outlook, will pick up in sequence ascending records according to last modified consistently
    Public Shared AddToSyncStateOnCreate As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("AddToSyncStateOnCreate", 1)

    ' Debug Setting.
    ' A value of 1 enables very verbose logging during sync. Typically this is only appropriate for debugging a specific client sync issue
    Public Shared DebugEnabled As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("Debug Enabled")

    Public Shared AutoPurgeMeetingRequests As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("Auto Purge Meeting Requests", 1)

    ' Connection Check
    Public Shared CheckClientConnection As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("Check Client Connection")

    ' Global Address List
    Public Shared GlobalAddressList As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("Global Address List")

    ' Useful settings if a client cannot manage releases V2014
    Public Shared FolderMappingMode As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("Folder Mapping Mode", 2)

    ' Configure an arbitary integer value between 3000 and 3000000 to use as the MajorBuild Version in the SOAP version header for compatibility with particular clients
    Public Shared MajorBuildNumber As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("MajorBuildNumber", 1415)
    Public Shared MinorBuildNumber As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("MinorBuildNumber", 2)

    ' Configuration must stay in step with WSDL namespace and version header Version
    Public Shared MajorVersion As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("MajorVersion", 15)
    Public Shared MinorVersion As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("MinorVersion", 1)

    ' Configure version of the PIM data model and associated conversion logic that is suited to emulated clients
    Public Shared Version As EWSGlobalStringSetting = New EWSGlobalStringSetting("Version", "V2017_07_11")


    Public Shared ReceivedIPAddress As EWSGlobalStringSetting = New EWSGlobalStringSetting("Received Address", "[127.0.0.1]")
    ' Licensing Validation Parameters.  In Production Licensing will throttle unlicensed/expired accounts
    Public Shared ValidationURL As EWSGlobalStringSetting = New EWSGlobalStringSetting("Validation URL", "https://licensing.vendor.example/licensing/validate.aspx")
    ' Specifies the maximum size for logging exceptions
    Public Shared TruncationPoint As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("LogTruncationPoint", 2048)
    ' Specifies the maximum level for generating log output
    Public Shared DebugLogLevel As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("Debug Log Level", 5)

    Public Shared FolderCacheMode As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("Folder Cache Mode")


    ' Deprecated.  May be used to suppress use of client sync state
    Public Shared UseSessionSyncState As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("Use Session Cookie")

    ' Configuration for session expiry and renewal
    Public Shared SessionExpiry As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("Session Expiry", 90)
    Public Shared SessionRenewThreshold As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("Session Renew Threshold", 90)

    Public Shared ProxyCalendarInbox As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("ProxyCalendarInbox")

    ' Preview Mode.
    ' A value of 0 specifies the mode to remain consistent with legacy UID and date modified values.

    ' A value of 1 specifies an optimised profile to strip out all dynamic text and date content from an item that is not modified
    ' when reading or navigating between items, but utilises UID and Filesystem modification time BY DEFAULT for the exchange version of the item.
    '
    ' If updated in store but not to version property a logical comparison of the preview item with the last modified will identify a change in mapi properties
    ' Evaluate the item header on change and promote the latest change to the item header such that the value increments for the most recent change back into the store
    Public Shared PreviewMode As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("Preview Mode")
    ' IndexItemModifier. If the value is zero then the server adopts the original mapping behaviour of mapping last modified time and instancekey
    ' into the new itemID modifier and changekey modifier (last modified should be in units of second resolution)

    ' 0: Use Index (UID) in last modified [Watermark+LastModified]
    ' 1: Use Index (UID) based indexing in change key [Watermark+Index] : This is a breaking change to all existing clients
    '
    ' In an urgency situation to resolve a synchronization issue, revert to native search mode [Watermark+LastModified] by setting IndexItemModifier to zero
    Public Shared IndexItemModifier As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("Index Item Modifier")

    ' Render Contact or GAL information inline.  When used as a client configuration change, this setting changes behaviour of client from
    ' GetItem calls required to retrieve GAL or Contact properties and reverts to native properties rendered inline in GetItem.  
    ' In starting with a value of 0 the original behaviour is maintained
    Public Shared RenderContactDataInline As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("Render Contact Data Inline")

    ' Specifies a global configuration control for sending attachment data immediately with the request
    Public Shared UseStreamCompletion As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("Use Stream Completion", 1)

    ' If GetUserAvailbilityRequest is called with this default server setting it determines what the response will be by default
    ' 0 - Free / Busy
    ' 1 - Free / Busy / Tentative
    ' 2 - All Status
    Public Shared FreeBusyDetail As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("FreeBusyDetail")

    ' Enable to specify that the shared access permissions of the calendar / contact folder is public and has write (PublishingEditor) access
    ' If the access level of the shared folder is not specified to PublishingEditor (write-access), then a value of 1 will not permit modification
    Public Shared PublicFoldersModificationPermitted As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("Public Folders Modification Permitted")

    ' Shared Folders
    Public Shared PublicFolders As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("Public Folders Enabled", 1)

    ' Folder Sharing
    Public Shared Sharing As EWSGlobalIntegerSetting = New EWSGlobalIntegerSetting("Sharing")

    ' This class is leveraged by the IIS application to load the license-control class and validate as required
    Public Shared LicenseManager As EWSLicensing.ProductLicenseManager = Nothing

    ' This class manages rootstores and subfolder indexes to allow a higher degree of concurrency in access to different data.
    Public Shared GlobalStoreFolderCacheManager As New StoreIndexUtility.StoreCacheManager()

    ''' <summary>
    ''' When this is empty or equals CylaTiaEASPool, GetSubscriptionInstance reports the shared
    ''' HTTP(IIS) instance.
    ''' </summary>
    Public Shared AppPoolName As String
    ''' <summary>
    ''' Cache for GetDebugLogDirectory. An empty value means it has not been read yet.
    ''' </summary>
    Public Shared _DebugLogDirectory As String = ""
    ''' <summary>
    ''' Serialises the forced collections that DoCollection makes.
    ''' </summary>
    Public Shared CollectionMutex As New Object

    ''' <summary>
    ''' True means item versions follow the store or file-system modification time rather than
    ''' the UID index. Any nonzero store message class forces True whatever IndexItemModifier
    ''' holds. With class 0, only IndexItemModifier 0 gives True.
    ''' </summary>
    Public Shared Function UseFileSystemDate(Optional StoreMessageClass As Integer = 0) As Boolean
        If StoreMessageClass <> 0 Then
            ' Store modified time for all folders
            Return True
        End If
        ' Otherwise the value of the IIS server configuration parameter IndexItemModifier applies
        Return (IndexItemModifier.Value = 0)
    End Function
    ''' <summary>
    ''' Instance name used for subscription routing. An empty pool name or CylaTiaEASPool gives
    ''' "HTTP(IIS)", which matches ServiceNotifyProtocol. Any other pool, such as "Pool2", gives
    ''' "HTTP(Pool2)", so separate pools do not share an instance.
    ''' </summary>
    Public Shared Function GetSubscriptionInstance() As String
        If String.IsNullOrEmpty(AppPoolName) OrElse AppPoolName = "CylaTiaEASPool" Then
            Return "HTTP(IIS)"
        End If

        ' Each application pool has its own instance id
        Return "HTTP(" + AppPoolName + ")"
    End Function
    ''' <summary>
    ''' With ItemIdFormat 1, the default, attachments use '%'. Any other value uses '|', which
    ''' is the same character InstanceDelimiter returns.
    ''' </summary>
    Public Shared Function AttachmentDelimiter() As Char
        If ItemIdFormat.Value() = 1 Then
            Return "%"c
        End If

        Return "|"c
    End Function
    Public Shared Function IndexDelimiter() As Char
        Return "&"c
    End Function
    Public Shared Function InstanceDelimiter() As Char
        Return "|"c
    End Function

    ''' <summary>
    ''' Read from the CylaTiaRegRoot key, not the EWS services key, and falls back to the
    ''' process current directory. A nonempty result is kept for the life of the process.
    ''' </summary>
    Public Shared Function GetDebugLogDirectory() As String
        If String.IsNullOrEmpty(_DebugLogDirectory) Then
            _DebugLogDirectory = GetRegistryString(CylaTiaRegRoot, "Debug Log File Directory", Environment.CurrentDirectory, "")
        End If
        Return _DebugLogDirectory
    End Function

    ''' <summary>
    ''' The licence manager is created and loaded only on the first call, and later calls reuse
    ''' it. Initialize always runs here with bStart True and no instance name, but it does
    ''' nothing after its first call.
    ''' </summary>
    Public Shared Sub LoadSettings()
        If LicenseManager Is Nothing Then
            LicenseManager = New EWSLicensing.ProductLicenseManager()
            LicenseManager.ConfigurationRoot = Common.GetConfigRoot("") + "\Licensing\CylaTia EWS"
            LicenseManager.Load()
        End If

        Initialize(True, "")
    End Sub

    Public Shared Function ItemChangeKeyIncludesFlagHash() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Writes only when Debug Log Level is at least LogLevel. With both at the default of 5,
    ''' default-level messages are written, while level 10 messages need Debug Log Level 10 or
    ''' higher. Any failure while writing to the event log is discarded, so it never reaches the
    ''' caller.
    ''' </summary>
    Public Shared Sub WriteEvent(sText As String, Optional LogLevel As Integer = 5)
        Try
            If EWSConfig.DebugLogLevel.Value() >= LogLevel Then
                Using oLog As New EventLog("Application")
                    oLog.Source = "Application"
                    oLog.WriteEntry(sText, EventLogEntryType.Information)
                End Using
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Set when the type is initialised, so both the interval and the 10 second guard count
    ''' from startup.
    ''' </summary>
    Public Shared LastGarbageCollection As DateTime = Now.ToUniversalTime()

    ''' <summary>
    ''' Requests a collection when more than GarbageCollectionInterval seconds have passed since
    ''' the last one. Failing that, it requests one when private memory exceeds
    ''' MaxMemoryInKilobytes. A zero or negative setting turns that test off. For example, an
    ''' interval of 1800 collects once the last collection is more than 30 minutes old.
    ''' </summary>
    Public Shared Sub DoGarbageCollectionAsRequired()
        Try
            Dim bRequested As Boolean = False
            ' Initiate a periodic full garbage collection
            Dim iSeconds As Integer = CInt((Now.ToUniversalTime() - LastGarbageCollection).TotalSeconds)
            If Not bRequested Then
                Dim iGarbageCollectionInterval As Integer = GarbageCollectionInterval.Value()
                If iGarbageCollectionInterval > 0 Then
                    ' To reduce memory overhead, proactively schedule a full application garbage collection
                    bRequested = (iSeconds > iGarbageCollectionInterval)
                End If
            End If
            If Not bRequested Then
                ' Assess memory usage and if it exceeds the configured threshold initiate a full garbage collection
                Dim iWorkingSetThreshold As Integer = MaxMemoryInKilobytes.Value()
                If iWorkingSetThreshold > 0 Then
                    ' Obtain the current memory usage of this running process
                    Dim oCurrentProcess As Process = Process.GetCurrentProcess()
                    ' Converts private bytes to kilobytes to match the setting's unit, so
                    ' 1048576 means 1 GB. This measures private memory, not the working set.
                    Dim workingSet As Long = CLng(oCurrentProcess.PrivateMemorySize64 / 1024)
                    bRequested = (workingSet > iWorkingSetThreshold)
                End If
            End If
            If bRequested Then
                ' Assess whether conditions dictate the execution of garbage collection
                DoCollection()
            End If

        Catch ex As Exception
            ' The exception is logged and not rethrown.
            EWSSOAPRequest.LogActivity("##### Application GC.Collect caused exception: " + ex.ToString(), Nothing, "", Nothing, 5)
        End Try

    End Sub

    ' Initiate a force full garbage collection
    Public Shared Sub DoCollection()
        ' Calls made within 10 seconds of the last collection return without collecting. This
        ' limits how often the worker and the request path together can force a collection.
        Dim iSeconds As Integer = CInt((Now.ToUniversalTime() - LastGarbageCollection).TotalSeconds)
        If iSeconds < 10 Then
            Return
        End If

        Try
            SyncLock CollectionMutex
                GC.Collect()
                EWSSOAPRequest.LogActivity("##### Application Initiated GC.Collect", Nothing, "", Nothing, 5)
            End SyncLock
        Catch ex As Exception

        Finally
            ' Updated even when GC.Collect throws, so a failed attempt still restarts the 10
            ' second guard and the interval.
            LastGarbageCollection = Now.ToUniversalTime()
        End Try
    End Sub

    Public Shared bIsActive As Boolean = True

    Public Shared CleanupThread As Threading.Thread = Nothing

    ''' <summary>
    ''' Runs until Shutdown clears bIsActive. Each pass closes idle folder references and then
    ''' forces a collection, so this thread collects about once a minute regardless of
    ''' GarbageCollectionInterval and MaxMemoryInKilobytes. An exception is logged and the loop
    ''' carries on.
    ''' </summary>
    Public Shared Sub CleanUpWorker()
        While bIsActive

            Try
                ' Uses level 10 so this once-a-minute message appears only when Debug Log
                ' Level is 10 or more.
                WriteEvent("Checking for Idle References", 10)
                GlobalStoreFolderCacheManager.CloseIdleFolderReferences()
                DoCollection()
            Catch ex As Exception
                WriteEvent("Exception Cleaning Idle References")
            End Try
            ' bIsActive is checked only after this sleep, so the thread can keep running for
            ' up to 60 seconds after Shutdown.
            System.Threading.Thread.Sleep(60000)
        End While
    End Sub
    ''' <summary>
    ''' Only signals the worker and does not wait for the thread to exit.
    ''' </summary>
    Public Shared Sub Shutdown()
        bIsActive = False
    End Sub

    Public Shared Sub Initialize(Optional bStart As Boolean = True, Optional sInstanceName As String = "")
        ' Guarded by CleanupThread, so only the first call registers the worker and
        ' initialises subscriptions with its instance name. If that first call passes bStart
        ' False, the thread is created but never started, and later calls will not start it.
        If CleanupThread Is Nothing Then
            WriteEvent("Registering CleanUp Worker")
            CleanupThread = New Threading.Thread(New Threading.ThreadStart(AddressOf CleanUpWorker))
            If bStart Then
                CleanupThread.Start()
            End If
            SubsribeRequestProcessor.IntialiseSubscriptionSubsystem(sInstanceName)
        End If
    End Sub


    ' Values of ItemIdFormat: 1 (the default) is the legacy id layout, 2 the web service item id.
    Public Enum IdFormatType
        Legacy = 1
        WebServiceItemId = 2
    End Enum

    Public Enum ItemIdFormatOptions
        Legacy = 1
        WebServiceFormat = 2
    End Enum

    ' Values of FolderMappingMode: 1 addresses folders by path, 2 (the default) by mapped folder id.
    Public Enum FolderMappingModeType
        Paths = 1
        Folders = 2
    End Enum

    ' Key part of the mailbox's distribution group folder
    Public Const SpecialType_Groups As String = "$Groups"

End Class
