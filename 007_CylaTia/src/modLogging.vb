' Records web mail actions according to registry options that are read on the first call.
' LogAction loads the logging mode and the list of enabled action numbers once into module fields.
' It then checks the given event type against that comma-separated list. A matching action is
' written either as a tab-separated line through the native LogActivity entry point or as a
' multi-line entry in the Windows event log through LogActivityToEventLog and WriteToEventLog. The
' current Windows identity is looked up once and appended to each entry.
Imports System.Threading
Imports CylaTia.Administration

Public Module modLogging

    Public Const Action_Auth As Long = 1
    Public Const Action_ListMessages As Long = 2
    Public Const Action_ListFolders As Long = 3
    Public Const Action_Send As Long = 4
    Public Const Action_Read As Long = 5
    Public Const Action_GetSummary As Long = 6
    Public Const Action_GetMessageDetails As Long = 7
    Public Const Action_GetMessageSummary As Long = 8
    Public Const Action_Delete As Long = 9
    Public Const Action_Move As Long = 10
    Public Const Action_Errors As Long = 11
    Public Const Action_Debug As Long = 12

    ''' <summary>Action numbers of LogAction for message details (the Action_ values).</summary>
    Public Enum LogActionTypes
        ActionMessageGetDetails = Action_GetMessageDetails
        ''' <summary>
        ''' Shares value 12 with Action_Debug and LogAreaNumber.Message, so these names cannot be
        ''' told apart once converted to a number.
        ''' </summary>
        ActionMessageGetDetailsCompleted = Action_Debug
    End Enum

    ''' <summary>Action numbers of LogAction for message copying.</summary>
    Public Enum LogAreaNumber
        Message = Action_Debug
        MessageError = Action_Errors
    End Enum

    ''' <summary>Action numbers of LogAction for web mail events.</summary>
    Public Enum Events
        WebMailError = Action_Errors
    End Enum

    ''' <summary>
    ''' Comma-separated action numbers, loaded once from the registry. The value becomes "1,2" when
    ''' the registry value is empty.
    ''' </summary>
    Public gSystemLogActions As String
    ''' <summary>
    ''' Zero means the options are not loaded yet. A value of 1 selects the native audit log and 2
    ''' the event log. Any other value, including the 20 set when logging is off, writes nothing.
    ''' </summary>
    Public LoggingStatus As Long = 0
    Public sIdentity As String
    Public Declare Function LogActivity Lib "MELPWMTF.dll" (ByVal EventDetail As String) As Integer

    ''' <summary>
    ''' Registers AppName as an event source under LogName when it does not exist, then writes the
    ''' entry. Any exception, during registration or writing, makes the result False.
    ''' </summary>
    Public Function WriteToEventLog(ByVal Entry As String, Optional ByVal AppName As String = "CylaTia WebMail", Optional ByVal EventType As System.Diagnostics.EventLogEntryType = System.Diagnostics.EventLogEntryType.Information, Optional ByVal LogName As String = "Application") As Boolean
        Dim objEventLog As New System.Diagnostics.EventLog()
        Try
            'Register the App as an Event Source
            If Not System.Diagnostics.EventLog.SourceExists(AppName) Then
                System.Diagnostics.EventLog.CreateEventSource(AppName, LogName)
            End If
            objEventLog.Source = AppName
            objEventLog.WriteEntry(Entry, EventType)
            WriteToEventLog = True
        Catch ex As Exception
            WriteToEventLog = False
        End Try
    End Function
    ''' <summary>
    ''' Returns 1 whatever WriteToEventLog reports.
    ''' </summary>
    Function LogActivityToEventLog(ByVal EventDetail As String) As Integer
        WriteToEventLog(EventDetail)
        LogActivityToEventLog = 1
    End Function

    Function LogAction(ByVal EventType As String, ByVal Method As String, ByVal Postoffice As String, ByVal Mailbox As String, ByVal Data As String, ByVal BytesSent As Long, ByVal BytesRecv As Long) As Long
        On Error Resume Next
        Dim EventDetail As String
        Dim P1 As String
        Dim p2 As String
        Dim lenp As Long
        Dim IsReportType As Boolean
        If LoggingStatus = 0 Then
            'Log activity
            LoggingStatus = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "Logging Status", 0, "")
            ' A stored 0 is replaced by 20 so that later calls neither read the registry again nor
            ' log anything.
            If LoggingStatus = 0 Then
                LoggingStatus = 20
            Else
                gSystemLogActions = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "Log Events", "", "")
                If Len(gSystemLogActions) = 0 Then
                    gSystemLogActions = "1,2"
                End If
            End If
        End If
        If (LoggingStatus = 1 Or LoggingStatus = 2) Then
            P1 = EventType & ","
            p2 = "," & EventType
            lenp = Len(EventType)
            'Need to check that the supplied eventtype is marked for recording in the log
            IsReportType = False
            ' Matches the type only as a whole list item. With the list "1,2,11", "1" matches the
            ' "1," prefix, "2" the ",2," middle and "11" the ",11" suffix, while "1" never matches
            ' inside "11".
            If (EventType = gSystemLogActions) Then
                IsReportType = True
            ElseIf (Left(gSystemLogActions, lenp + 1) = P1) Then
                IsReportType = True
            ElseIf (Right(gSystemLogActions, lenp + 1) = p2) Then
                IsReportType = True
            ElseIf (InStr(gSystemLogActions, "," & EventType & ",") > 0) Then
                IsReportType = True
            End If

            If (IsReportType) Then
                On Error Resume Next  ' Catch err if no identity

                ' The identity is cached in the module field after the first lookup. Fetching it
                ' also replaces the current thread's principal with one built from the current
                ' Windows identity.
                If (sIdentity = "") Then
                    Thread.CurrentPrincipal = New System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent())
                    sIdentity = Thread.CurrentPrincipal.Identity.Name
                End If

                On Error Resume Next
                Select Case LoggingStatus
                    Case 1  'WebMail Audit Logging
                        ' Fields are tab-separated in a fixed order. The identity is appended as a
                        ' last field only when it is known.
                        EventDetail = Method & vbTab & Postoffice & vbTab & Mailbox & vbTab & Data & vbTab & BytesSent & vbTab & BytesRecv
                        If (sIdentity <> "") Then EventDetail = EventDetail & vbTab & sIdentity
                        'Dump the data to disk
                        On Error Resume Next
                        LogActivity(EventDetail)
                        ' Errors from the native call are cleared so that a failed write does not
                        ' reach the caller.
                        If (Err.Number <> 0) Then Err.Clear()
                    Case 2  'WebMail Event Viewer Logging
                        ' One labelled field per line, written with the default source "CylaTia
                        ' WebMail" in the Application log.
                        EventDetail = "Method: " & Method & vbCrLf & "Postoffice: " & Postoffice & vbCrLf & "Mailbox: " & Mailbox & vbCrLf & "Data: " & Data
                        EventDetail = EventDetail & vbCrLf & "Bytes Sent: " & BytesSent
                        EventDetail = EventDetail & vbCrLf & "Bytes Received: " & BytesRecv
                        If (sIdentity <> "") Then EventDetail = EventDetail & vbCrLf & "Identity: " & sIdentity
                        LogActivityToEventLog(EventDetail)

                End Select
            End If
        End If

        On Error Resume Next
    End Function

End Module
