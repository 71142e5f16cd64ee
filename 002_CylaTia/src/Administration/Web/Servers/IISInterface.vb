' Declares what a web-server back end must offer to host the program's web applications: checking
' and creating application pools; creating, configuring and removing web directories; finding or
' creating the application site; managing its bindings; and reading host headers. Every parameter
' except GetSiteHostHeaders' is passed ByRef, so implementations may change the caller's
' variables. Pool and directory setup return Boolean, while removal, site lookup and binding calls
' return Long.
Imports System.Runtime.InteropServices

Namespace Administration.Web.Servers
Public Interface IISInterface

    Function AppPoolExists(ByRef AppPoolName As String) As Boolean

    Function CreateNewAppPool(ByRef AppPoolName As String, ByRef UserName As String, ByRef Password As String) As Boolean

    Function CreateWebDirectory(ByRef WebRoot As String, ByRef WebDirectoryName As String, _
            ByRef DirectoryPath As String, ByRef AppName As String, Optional ByRef AppPoolMode As Integer = 3, Optional ByRef AppPoolName As String = "CylaTiaAppPool") As Boolean

    Function SetWebProxyUserAccount(ByRef WebRoot As String, ByRef WebDirectoryName As String, _
            ByRef AccountName As String, ByRef AccountPassword As String, Optional ByRef bForceAppCreate As Boolean = True) As Boolean

    Function SetDefaultDocument(ByRef WebRoot As String, ByRef WebDirectoryName As String, ByRef ApplicationType As String, _
            Optional ByRef DefDoc As String = "") As Boolean

    Function SetDefaultFooter(ByRef WebRoot As String, ByRef WebDirectoryName As String, ByRef bStatus As Boolean) As Boolean

    Function RemoveWebDirectory(ByRef WebRoot As String, ByRef WebDirectoryName As String) As Long


    Function GetCylaTiaAppSite(ByRef AppName As String, Optional ByRef bAllowCreation As Boolean = True) As Long
    Function WebSite_AddBinding(ByRef sWebSite As String, ByRef strIP As String, ByRef strPort As String, ByRef strHostHeader As String) As Long
    Function WebSite_RemoveBinding(ByRef sWebSite As String, ByRef strIP As String, ByRef strPort As String, ByRef strHostHeader As String) As Long
    Function GetMEAppSiteID(ByRef AppName As String) As String
    Function GetSiteHostHeaders(WebSiteID As String) As List(Of String)

End Interface

''' <summary>
''' Unknown is -1 so it stays distinct from the zero-based application values.
''' </summary>
Friend Enum CylaTiaApplication As Integer
    Unknown = -1
    WebMail = 0
    WebAdmin = 1
    Mobile = 2
    Stats = 3
End Enum
End Namespace
