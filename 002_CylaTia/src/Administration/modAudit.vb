' Declares audit severity levels and event-type codes, and wraps two native functions in
' MEAISO.DLL. Each wrapper returns the native result, or 0 if the call throws, for example when
' the DLL or entry point cannot be loaded. So a 0 return cannot tell a failed call from a native
' result of 0.
Namespace Administration
Public Module modAudit
    ''' <summary>
    ''' Severities rise from 1 through 3 and 5 to 10.
    ''' </summary>
    Public Const AUDIT_SEVERITY_LOWEST As Integer = 1
    Public Const AUDIT_SEVERITY_LOW As Integer = 3
    Public Const AUDIT_SEVERITY_NORMAL As Integer = 5
    Public Const AUDIT_SEVERITY_HIGH As Integer = 10

    Public Const AUDIT_EVENT_SYSTEM_AGENT_ACTION As Integer = 1
    Public Const AUDIT_EVENT_AUTHENTICATION As Integer = 2
    Public Const AUDIT_EVENT_MESSAGE_DELETION As Integer = 3
    Public Const AUDIT_EVENT_FOLDER_RENAME As Integer = 4
    Public Const AUDIT_EVENT_FOLDER_DELETE As Integer = 5
    Public Const AUDIT_EVENT_SEND_MESSAGE As Integer = 6
    Public Const AUDIT_EVENT_MESSAGE_DELIVERY As Integer = 7
    Public Const AUDIT_EVENT_MESSAGE_SPAMDETECTED As Integer = 8
    Public Const AUDIT_EVENT_AUTHENTICATION_FAILED As Integer = 9
    Public Const AUDIT_EVENT_SECURITY_ABUSE As Integer = 10
    Public Const AUDIT_EVENT_QUOTA As Integer = 11
    Public Const AUDIT_EVENT_DISPATCH_MESSAGE As Integer = 12
    Public Const AUDIT_EVENT_FOLDER_CREATE As Integer = 13

    ''' <summary>
    ''' Mailbox administration events are numbered from 111, apart from the 1 to 13 range above.
    ''' </summary>
    Public Const AUDIT_EVENT_CREATE_MAILBOX As Integer = 111
    Public Const AUDIT_EVENT_DELETE_MAILBOX As Integer = 112
    Public Const AUDIT_EVENT_EDIT_MAILBOX As Integer = 113

    ' Global audit function only - Usually provided by the audit service
    Public Declare Function AddAuditEntry Lib "MEAISO.DLL" (ByVal Id As Integer, ByVal Postoffice As String, ByVal Mailbox As String, ByVal EntryData As String, ByVal Severity As Integer, ByVal EventType As Integer) As Integer
    ''' <summary>
    ''' Declare without Ansi, Unicode or Auto marshals these strings as ANSI.
    ''' </summary>
    Public Declare Function AddRecordEntry Lib "MEAISO.DLL" (ByVal Postoffice As String, ByVal Mailbox As String, ByVal CountryCode As String, ByVal IPAddress As String, ByVal EventAction As String) As Integer
    ''' <summary>
    ''' Any exception from the native call, such as a load failure, becomes a return of 0.
    ''' </summary>
    Public Function RecordEntry(ByVal Postoffice As String, ByVal Mailbox As String, ByVal CountryCode As String, ByVal IPAddress As String, ByVal EventAction As String) As Integer
        Dim iRet As Integer = 0

        Try
            iRet = AddRecordEntry(Postoffice, Mailbox, CountryCode, IPAddress, EventAction)

        Catch ex As Exception
            iRet = 0

        End Try

        Return iRet

    End Function

    ''' <summary>
    ''' Uses the same pattern as RecordEntry: the native result is returned, or 0 on any exception.
    ''' </summary>
    Public Function AuditEntry(ByVal Id As Integer, ByVal Postoffice As String, ByVal Mailbox As String, ByVal EntryData As String, ByVal Severity As Integer, ByVal EventType As Integer) As Integer
        Dim iRet As Integer = 0

        Try
            iRet = AddAuditEntry(Id, Postoffice, Mailbox, EntryData, Severity, EventType)

        Catch ex As Exception
            iRet = 0

        End Try

        Return iRet

    End Function
End Module
End Namespace
