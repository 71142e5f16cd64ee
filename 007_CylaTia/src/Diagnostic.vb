' Writes informational messages to the Windows Application event log under a fixed source. Log
' calls Init every time, and Init reads a registry option only once, registering the source when
' that option is on.
Imports System
Imports System.Diagnostics

Public Class Diagnostic

    Public Shared bIsInitialized As Boolean = False
    Public Shared bLog As Boolean = False

    Public Shared Source As String = "CylaTia WebMail Library"

    Public Shared Sub Init()

        If Not bIsInitialized Then

            ' Only a stored value of exactly 1 turns bLog on.
            bLog = (Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Profile", 0, "") = 1)

            If bLog Then
                If Not System.Diagnostics.EventLog.SourceExists(Source) Then
                    System.Diagnostics.EventLog.CreateEventSource(Source, "Application")
                End If
            End If

            ' Set even when logging is off, so later calls skip the registry read.
            bIsInitialized = True
        End If

    End Sub


    Public Shared Sub Log(ByVal sMessage As String)

        Dim sLogName As String = "Application"

        ''Initialize the cylatia diagnostic log
        Init()

        'Create an instance of EventLog
        Dim oEventLog As New EventLog(sLogName, ".", Source)

        'Write an informational entry to the event log.    
        oEventLog.WriteEntry(sMessage)

    End Sub


End Class
