' Builds and sends client notifications. BuildGenericResponseHeader joins an action, object type,
' account, user, folder, data and message list into one tab-separated line.
' FormatDelimitedMessageList turns a delimited ID list into CRLF-separated lines followed by a
' blank line. SendToAllClients hands a finished notification to NotifyAllClients. The class keeps
' no state, so its methods may be called in any order.
Namespace Connections
    Public Class Notify

        Public Const ME_ACTION_NFY_DEL As String = "DEL"
        Public Const ME_ACTION_NFY_BDEL As String = "BDEL"
        Public Const ME_ACTION_NFY_ADD As String = "ADD"
        Public Const ME_ACTION_NFY_MOD As String = "MOD"
        Public Const ME_ACTION_NFY_NEW As String = "NEW"
        Public Const ME_ACTION_NFY_COMMIT As String = "COMMIT"
        Public Const ME_ACTION_NFY_NFY As String = "NFY"
        Public Const ME_NFY_OBJ_MSG As String = "MSG"
        Public Const ME_NFY_OBJ_FLD As String = "FLD"
        Public Const ME_NFY_OBJ_VCF As String = "VCF"

        ''' <summary>
        ''' Example: "a,b" with "," gives "a", CRLF, "b", then two more CRLFs. If Replace throws,
        ''' the error is swallowed and only the two trailing CRLFs are returned.
        ''' </summary>
        Public Function FormatDelimitedMessageList(ByVal sIDList As String, ByVal sDelim As String) As String

            Dim s As String

            s = ""

            Try
                If sDelim <> vbCrLf Then
                    s = Replace(sIDList, sDelim, vbCrLf)
                Else
                    s = sIDList
                End If
            Catch oEx As Exception
            End Try

            Return s & vbCrLf & vbCrLf

        End Function

        Public Function BuildGenericResponseHeader(ByVal Action As String, _
                                                   ByVal ObjectType As String, _
                                                   ByVal AccountName As String, _
                                                   ByVal UserID As String, _
                                                   ByVal FolderPath As String, _
                                                   ByVal Data As String, _
                                                   ByVal MessageIDList As String) As String
            ' Folder paths go out with backslashes, so "Inbox/Sub" is sent as "Inbox\Sub".
            If Not String.IsNullOrEmpty(FolderPath) AndAlso FolderPath.Contains("/") Then
                FolderPath = FolderPath.Replace("/", "\")
            End If

            ' Field order is fixed and nothing is escaped, so no argument may contain a tab, or a
            ' reader splitting on tabs would see extra fields.
            Return Action & vbTab & ObjectType & vbTab & AccountName & vbTab & UserID & _
                 vbTab & FolderPath & vbTab & Data & vbTab & MessageIDList


        End Function

        Public Function SendToAllClients(ByVal AccountName As String, _
                                     ByVal Mailbox As String, _
                                     ByVal sFolder As String, _
                                     ByVal Protocol As String, _
                                     ByVal Notification As String, _
                                     ByVal cbNotification As Integer) As Integer
            Dim lResult As Integer

            Try
                ' The fifth argument is always passed as 0, and any exception reaches the caller
                ' as a result of 0.
                lResult = NotifyAllClients(AccountName, Mailbox, sFolder, Protocol, 0, Notification, cbNotification)
            Catch oEx As Exception
                lResult = 0
            End Try

            Return lResult


        End Function
    End Class
End Namespace
