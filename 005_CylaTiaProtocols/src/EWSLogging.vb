''' <summary>
''' Writes debug activity lines to the per-user log file under the debug log directory, for
''' example "...\EWS\bob@example.com\Activity.log"; lines without a user go to "...\EWS\Activity.log".
''' A failure to write is dropped so that logging never breaks a request.
''' </summary>
Public Class EWSLogging
    Private Shared LogLock As New Object

    Public Shared Sub WriteToLog(ByVal sText As String, ByVal oUser As EWSUser)
        Try
            Dim sDirectory As String = EWSConfig.GetDebugLogDirectory() & "\EWS"
            If oUser IsNot Nothing AndAlso Not String.IsNullOrEmpty(oUser.UserName) Then
                sDirectory = sDirectory & "\" & oUser.UserName
            End If
            SyncLock LogLock
                System.IO.Directory.CreateDirectory(sDirectory)
                System.IO.File.AppendAllText(sDirectory & "\Activity.log", sText & vbCrLf)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub
End Class
