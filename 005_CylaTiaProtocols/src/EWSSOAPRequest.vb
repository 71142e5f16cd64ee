' Requests in flight are tracked per user, so the number a single user may run at the same time
' can be capped. AddUserRequest registers a request under the user's key, and RemoveUserRequest
' takes it out again. ListUserRequests reports what is still running for that user. All three
' methods work on the shared EWSData.Users dictionary rather than on the instance they are called
' on.
Imports CylaTia.Protocols.StoreIndexUtility
Imports CylaTia.Protocols.Diagnostics.PerformanceMonitor

Public Class EWSData
    '
    ' Organization is used as a level of indirection to prevent dictionary collisions
    Public Shared Organizations As New EWSOrganizationCollection

    ' Sessions are determined by GUID and securely correlated to their originating credentials
    Public Shared Sessions As New EWSSessions

    '
    ' Maintain EWSUsers for subscription management
    Public Shared Users As New EWSUsers
End Class

' uuid to EWSSessions
Public Class EWSSessions
    Inherits Dictionary(Of String, EWSSession)
End Class

Public Class EWSUserRequests
    Inherits Dictionary(Of String, EWSSOAPRequest)

    ''' <summary>
    ''' Only Add and Remove take this lock. Count and enumeration run without it.
    ''' </summary>
    Private mut As New Object
    Public Overloads Sub Add(key As String, value As EWSSOAPRequest)
        SyncLock mut
            MyBase.Add(key, value)
        End SyncLock
    End Sub
    Public Overloads Function Remove(key As String) As Boolean
        SyncLock mut
            Return MyBase.Remove(key)
        End SyncLock
    End Function
End Class

Public Class EWSUserData
    Public Requests As New EWSUserRequests

    ' Subscribed - this becomes true only if at least one subscription has been made
    Public Subscribed As Boolean
End Class

' Requests are indexed by user (NOT session), and consume resources
Public Class EWSUsers
    Inherits Dictionary(Of String, EWSUserData)

    ''' <summary>
    ''' The user entry is created on the first request. With the default MaxUserRequestConcurrency
    ''' of 5, a sixth request is refused until RemoveUserRequest frees a slot. A duplicate
    ''' RequestId, or any other exception, also gives False.
    ''' </summary>
    Public Function AddUserRequest(ByRef Request As EWSSOAPRequest) As Boolean
        Try
            AddUserRequest = False

            Dim sUserKey As String = Request.User.GetUserKey()
            Dim UserData As EWSUserData = Nothing
            If (Not EWSData.Users.TryGetValue(sUserKey, UserData)) Then

                UserData = New EWSUserData()
                EWSData.Users.Add(sUserKey, UserData)
            End If

            If (UserData.Requests.Count < EWSConfig.MaxUserRequestConcurrency.Value()) Then

                UserData.Requests.Add(Request.RequestId, Request)
                Return True
            End If

            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Each request is written as "[id:method]" with CRLF separators, and a CRLF is added first if
    ''' sOut already has text. A known user with no requests still gives True.
    ''' </summary>
    Public Function ListUserRequests(ByRef Request As EWSSOAPRequest, ByRef sOut As String) As Boolean
        Try
            ListUserRequests = False

            Dim sUserKey As String = Request.User.GetUserKey()
            Dim UserData As EWSUserData = Nothing
            If (EWSData.Users.TryGetValue(sUserKey, UserData)) Then

                For Each kvRequest As KeyValuePair(Of String, EWSSOAPRequest) In UserData.Requests
                    If Not String.IsNullOrEmpty(sOut) Then
                        sOut += vbCrLf
                    End If

                    sOut += "[" + kvRequest.Key + ":" + kvRequest.Value.sMethod + "]"
                Next
                Return True
            End If
        Catch ex As Exception
            ListUserRequests = False
        End Try
    End Function
    ''' <summary>
    ''' Returns True whenever the user is known, even if the RequestId was absent. The user entry
    ''' itself is left in place.
    ''' </summary>
    Public Function RemoveUserRequest(ByRef Request As EWSSOAPRequest) As Boolean
        Try
            RemoveUserRequest = False

            Dim sUserKey As String = Request.User.GetUserKey()
            Dim UserData As EWSUserData = Nothing
            If (EWSData.Users.TryGetValue(sUserKey, UserData)) Then

                UserData.Requests.Remove(Request.RequestId)
                Return True
            End If
        Catch ex As Exception
            RemoveUserRequest = False
        End Try
    End Function
End Class
