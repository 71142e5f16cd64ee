' Shared account helpers. UserBase holds a user's mailbox name, postoffice and optional
' impersonator, and derives the mailbox part, postoffice, time zone and default address from them.
' ResourceSharing loads per-resource access lists from an owner's store into a user-to-resource
' map, and grants, revokes or clears access through Security. It addresses resources as
' "SF:postoffice/mailbox/path", built from a UserBase via GetPostoffice and GetMailboxName.
' SessionCache keeps the most recently stored MIME message for each web session in the ASP.NET
' cache, keyed by session ID.
Option Explicit On 
Imports System.DirectoryServices
Imports System.Web
Imports System.Xml
Imports System.IO
Imports System.Net.Mail
Imports CylaTia.Administration
Imports CylaTia.MIME
Imports System.Collections.Generic
''' <summary>
''' Identifies a mail user. UserName may be a bare mailbox or "mailbox@postoffice", and Account
''' holds the postoffice once it is known.
''' </summary>
Public Class UserBase
    Public UserName As String
    Public Account As String
    ''' <summary>
    ''' Used by GetMailboxIdentity in place of the mailbox name, and by GetPostoffice as a second
    ''' source for the postoffice.
    ''' </summary>
    Public Impersonator As String

    Public Sub New()

    End Sub
    ''' <summary>
    ''' The postoffice goes straight into Account, so GetPostoffice returns it without parsing
    ''' UserName.
    ''' </summary>
    Public Sub New(ByVal sMailbox As String, ByVal sPostoffice As String)
        UserName = sMailbox
        Account = sPostoffice
    End Sub
    ''' <summary>
    ''' Nothing means not looked up yet. GetDefaultEMailAddress fills it on first use.
    ''' </summary>
    Public DefaultEMailAddress As String = Nothing


    ''' <summary>
    ''' Returns the text before the first "@": "anna@sales" gives "anna", and a name with no "@"
    ''' comes back whole. An exception yields "".
    ''' </summary>
    Public Function GetMailboxName() As String
        Dim sName As String = ""
        Try
            sName = Split(UserName, "@")(0)
        Catch ex As Exception
            sName = ""
        End Try
        Return sName
    End Function

    ''' <summary>
    ''' Fills Account lazily and keeps the result. With Account empty and UserName "anna@sales",
    ''' Account becomes "sales". If UserName does not split into exactly two parts, Impersonator is
    ''' tried the same way. If neither qualifies, Account is returned unchanged, possibly empty or
    ''' Nothing.
    ''' </summary>
    Public Function GetPostoffice() As String
        If String.IsNullOrEmpty(Account) Then
            Dim arr() As String = Split(UserName, "@")
            If arr.Length = 2 Then
                Account = arr(1)
            Else
                arr = Split(Impersonator, "@")
                If arr.Length = 2 Then
                    Account = arr(1)
                End If
            End If
        End If
        Return Account
    End Function

    ''' <summary>
    ''' Accepts either a storage-format URI (prefix "SF:", any case) or "postoffice/mailbox". For
    ''' example, "sales/anna" sets Account "sales" and UserName "anna@sales". Any other number of
    ''' "/" parts returns False.
    ''' </summary>
    Public Function Parse(ByVal sURI As String) As Boolean
        Dim bResult As Boolean = True
        If sURI.ToUpperInvariant.StartsWith("SF:") Then
            ' Storage format URI
            Account = Security.GetPostofficeFromURI(sURI)
            UserName = Security.GetMailboxFromURI(sURI)
        Else
            Dim parts() As String = sURI.Split("/"c)
            If parts.Length = 2 Then
                Account = parts(0)
                UserName = parts(1)
                bResult = True
            Else
                bResult = False
            End If
        End If

        ' This runs even when the split failed, so an Account already set earlier is still
        ' appended to the old UserName.
        If Not String.IsNullOrEmpty(Account) Then
            UserName = UserName & "@" & Account
        End If
        Return bResult
    End Function
    Public Function GetTimeZone() As String
        ' Using disposes the Mailbox once the time zone has been read.
        Using oMailbox As New Administration.Mailbox With {.Postoffice = Account, .MailboxName = GetMailboxName()}
            Return oMailbox.GetTimeZone()
        End Using
    End Function

    ''' <summary>
    ''' An impersonator, when set, takes precedence over the mailbox name.
    ''' </summary>
    Public Function GetMailboxIdentity() As String
        If Not (String.IsNullOrEmpty(Impersonator)) Then
            Return Impersonator
        Else
            Return GetMailboxName()
        End If
    End Function

    Public Function GetDefaultEMailAddress() As String
        ' Only Nothing triggers a lookup. An empty string returned once stays cached, while a
        ' Nothing result is looked up again on every call.
        If DefaultEMailAddress Is Nothing Then
            DefaultEMailAddress = Mailbox.GetDefaultAddress(Account, GetMailboxName)
        End If
        Return DefaultEMailAddress
    End Function

End Class
''' <summary>
''' Reads and changes delegate permissions on an owner's resources (Calendar, Inbox and so on).
''' </summary>
Public Class ResourceSharing
    Public Class ResourceAccess
        Public Resource As String
        Public Access As String
    End Class

    Public Class UserAccess
        Public User As String
        Public Resources As New Dictionary(Of String, ResourceAccess)
    End Class

    ''' <summary>
    ''' Maps each grantee user to a UserAccess, whose Resources map each resource name to its ACL
    ''' text.
    ''' </summary>
    Public Class DelegateAccess
        Inherits Dictionary(Of String, UserAccess)

    End Class

    ''' <summary>
    ''' Always returns True. The user entry is created even when the ACL is empty, so a user listed
    ''' with no access still appears in the map. A second ACL for the same user and resource is
    ''' dropped by the swallowed Add exception, so the first one read stays.
    ''' </summary>
    Public Shared Function AddResourceAccess(ByRef DelegateAccess As DelegateAccess, sResource As String, sUser As String, sACL As String) As Boolean
        Dim bResult As Boolean = True
        Dim ra As ResourceAccess
        Dim ua As UserAccess = Nothing

        ra = New ResourceAccess
        ra.Resource = sResource
        ra.Access = sACL

        If Not DelegateAccess.TryGetValue(sUser, ua) Then
            ua = New UserAccess
            DelegateAccess.Add(sUser, ua)
        End If
        If Not String.IsNullOrEmpty(ra.Access) Then
            Try
                ua.Resources.Add(ra.Resource, ra)
            Catch ex As Exception

            End Try
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Always returns True. Without a Security object it reads nothing.
    ''' </summary>
    Public Shared Function GetResourceAccess(ByRef DelegateAccess As DelegateAccess, sResource As String, Optional ByVal sec As Security = Nothing) As Boolean
        Dim bResult As Boolean = True
        If sec Is Nothing Then Return bResult
        Try
            ' The access list is the "_Access.XML" file inside the owner's store folder for this
            ' resource.
            Dim sPath As String = sec.GetStorePathFromResource(sResource, sec.CurrentUser) & "\_Access.XML"
            Dim aclfile As New XmlDocument
            ' With no resolver set, external DTDs or entities referenced by the file are not
            ' fetched.
            aclfile.XmlResolver = Nothing

            If File.Exists(sPath) Then
                aclfile.Load(sPath)
                ' Each child of the root must carry a USER attribute and an ACL child element. A
                ' malformed entry raises an exception that ends reading of the remaining entries
                ' without error.
                For Each nxml As XmlElement In aclfile.DocumentElement.ChildNodes
                    Dim sUser As String = nxml.Attributes.GetNamedItem("USER").InnerText
                    AddResourceAccess(DelegateAccess, sResource, sUser, nxml.SelectSingleNode("ACL").InnerText)
                Next
            End If

        Catch ex As Exception

        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Builds a fresh map for the owner across the given resources, or across the six default
    ''' folders when none are passed.
    ''' </summary>
    Public Shared Function GetDelegateAccess(ByVal OwnerMailbox As String, ByVal OwnerPostoffice As String, Optional Resources() As String = Nothing) As DelegateAccess
        Dim da As DelegateAccess
        Dim sec As Security
        Dim r As String

        sec = New Security
        sec.CurrentPostoffice = OwnerPostoffice
        sec.CurrentUser = OwnerMailbox

        da = New DelegateAccess

        If Resources Is Nothing Then
            Resources = New String() {"Calendar", "Contacts", "Notes", "Journal", "Inbox", "Tasks"}
        End If

        For Each r In Resources
            GetResourceAccess(da, r, sec)
        Next

        Return da

    End Function

    ' Alter permissions for resource
    Public Shared Function ClearAccess(ByVal Owner As UserBase, ByVal sResourcePath As String) As Boolean
        Dim bResult As Boolean = True
        Dim sAlias As String
        Dim sec As Security

        Try
            sec = New Security
            sec.CurrentPostoffice = Owner.GetPostoffice
            sec.CurrentUser = Owner.GetMailboxName
            sAlias = "SF:" & sec.CurrentPostoffice & "/" & sec.CurrentUser & "/" & sResourcePath
            sec.ClearAccess(sAlias)
        Catch ex As Exception
            bResult = False
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Turns backslashes into forward slashes and drops a single leading "/". For example,
    ''' "\Calendar\Work" becomes "Calendar/Work", "//x" becomes "/x", and "/" alone is kept. Null or
    ''' empty input gives "".
    ''' </summary>
    Public Shared Function StripLeadingSlash(ByVal sResource As String) As String
        Dim sResult As String

        If Not String.IsNullOrEmpty(sResource) Then
            sResult = Replace(sResource, "\", "/")
            If Left(sResult, 1) = "/" And sResult <> "/" Then
                sResult = Mid(sResult, 2)
            End If
        Else
            sResult = ""
        End If

        Return sResult
    End Function
    ''' <summary>
    ''' Always returns True, and exceptions from Security propagate. Unlike GrantAccess, the
    ''' resource path is used as given, neither stripped nor uppercased. The grantee is named within
    ''' the owner's postoffice.
    ''' </summary>
    Public Shared Function RevokeAccess(ByVal Owner As UserBase, ByVal sResourcePath As String, ByVal sMailbox As String) As Boolean
        Dim sec As Security = New Security
        Dim bResult As Boolean = True

        sec.CurrentPostoffice = Owner.GetPostoffice
        sec.CurrentUser = Owner.GetMailboxName
        Dim sAddress As String = "SF:" & sec.CurrentPostoffice & "/" & sec.CurrentUser & "/" & sResourcePath

        sec.RemoveAccess(sAddress, sec.CurrentPostoffice & "/" & sMailbox)

        Return bResult
    End Function

    ''' <summary>
    ''' Needs both a mailbox and a path, otherwise it returns False. The resource is first
    ''' registered as a share, then the grantee gets sAccess ("R" by default). For owner
    ''' "anna@sales", path "/Calendar" and mailbox "bob", the address is "SF:SALES/ANNA/CALENDAR"
    ''' and the grantee is "SALES/BOB".
    ''' </summary>
    Public Shared Function GrantAccess(ByVal Owner As UserBase, ByVal sResourcePath As String, ByVal sMailbox As String, Optional ByVal sAccess As String = "R") As Boolean
        Dim sec As Security = New Security
        Dim bResult As Boolean
        sec.CurrentPostoffice = Owner.GetPostoffice
        sec.CurrentUser = Owner.GetMailboxName
        If Not String.IsNullOrEmpty(sMailbox) Then
            If Not String.IsNullOrEmpty(sResourcePath) Then
                Dim sResource As String
                sResource = StripLeadingSlash(sResourcePath)
                sec.AddShare(sResource, "")
                Dim sAddress As String = "SF:" & Owner.GetPostoffice.ToUpperInvariant & "/" & Owner.GetMailboxName.ToUpperInvariant & "/" & sResource.ToUpperInvariant
                Dim sMbx As String = Owner.GetPostoffice.ToUpperInvariant & "/" & sMailbox.ToUpperInvariant
                sec.SetAccess(sAddress, sMbx, sAccess)
                bResult = True
            Else
                bResult = False
            End If
        Else
            bResult = False
        End If
        Return bResult
    End Function
End Class

''' <summary>
''' One per session, stored in the ASP.NET cache under "SessionID|Objects". It holds only the last
''' message stored.
''' </summary>
Public Class SessionCache
    Public Class CachedMessage
        Public oMessage As CylaTia.MIME.MIMEMessage = Nothing
        Public sMessageId As String
        Public sFolder As String
        Public TimeStamp As Date
    End Class

    Public Message As CachedMessage

    ''' <summary>
    ''' The cache entry is inserted only when absent, so its absolute 60-minute expiry counts from
    ''' the first call and is not extended by later calls. Each call replaces the held message. A
    ''' null MessageId or folder, or a missing session, throws inside the Try and returns False.
    ''' </summary>
    Public Shared Function SetSessionCache(ByRef oContext As System.Web.HttpContext, ByVal oMessage As MIMEMessage, ByVal MessageId As String, ByVal sFolder As String) As Boolean
        Dim m As Integer = 60
        ' Cache Duration (minutes)
        Dim oSessionCache As SessionCache = Nothing
        Dim result As Boolean = False
        Try
            If Not TryGetSessionCache(oContext, oSessionCache) Then
                oSessionCache = New SessionCache
                oContext.Cache.Insert(oContext.Session.SessionID & "|" & "Objects", oSessionCache, Nothing, DateTime.Now.AddMinutes(m), System.Web.Caching.Cache.NoSlidingExpiration, Caching.CacheItemPriority.Normal, Nothing)
            End If
            oSessionCache.Message = New CachedMessage
            oSessionCache.Message.oMessage = oMessage
            ' Lowercased here so that TryGetCachedObject's lowercased comparison matches
            ' regardless of case.
            oSessionCache.Message.sMessageId = MessageId.ToLowerInvariant
            oSessionCache.Message.TimeStamp = Now.ToUniversalTime
            oSessionCache.Message.sFolder = sFolder.ToLowerInvariant
            result = True
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Succeeds only when the cached object is exactly of type SessionCache. A missing session
    ''' throws and yields False.
    ''' </summary>
    Public Shared Function TryGetSessionCache(ByRef oContext As System.Web.HttpContext, ByRef oSessionCache As SessionCache) As Boolean
        Dim result As Boolean = False
        Try
            Dim oObject As Object = oContext.Cache.Get(oContext.Session.SessionID & "|" & "Objects")
            If (Not oObject Is Nothing) AndAlso (oObject.GetType() Is GetType(SessionCache)) Then
                oSessionCache = CType(oObject, SessionCache)
                result = True
            End If
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns True only when the cached message ID equals MessageId, ignoring case. On a mismatch
    ''' oMessage is set to Nothing. When there is no cache or no message, oMessage is left as passed
    ''' in.
    ''' </summary>
    Public Shared Function TryGetCachedObject(ByRef oContext As System.Web.HttpContext, ByRef oMessage As MIMEMessage, ByVal MessageId As String, Optional ByVal RelativeFolder As String = Nothing) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim oSessionCache As SessionCache = Nothing

            If TryGetSessionCache(oContext, oSessionCache) Then
                If Not oSessionCache.Message Is Nothing Then
                    If oSessionCache.Message.sMessageId = MessageId.ToLowerInvariant Then
                        bResult = True
                        oMessage = oSessionCache.Message.oMessage
                    Else
                        oMessage = Nothing
                    End If
                End If
            End If
        Catch ex As Exception
            bResult = False
        End Try
        Return bResult
    End Function

End Class
