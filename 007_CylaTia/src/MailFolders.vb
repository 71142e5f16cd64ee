Imports System.IO
Imports System.Xml

''' <summary>
''' Folder helpers shared by the message list and the EWS folder calls: the root a folder path names
''' and each folder's cached message counts.
''' </summary>
Public Class MailFolders

    ''' <summary>Message counts of a folder.</summary>
    Public Structure IFOLDERSTATUSTYPE
        Public NumMessages As Integer
        Public NumSeen As Integer
        Public NumRecent As Integer
    End Structure

    Private Shared ReadOnly StatusCache As New Dictionary(Of String, IFOLDERSTATUSTYPE)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>True when the first name of FolderPath ("\PUBLIC\Sales" gives PUBLIC) is Root, in any letter case.</summary>
    Public Shared Function FolderRootMatches(ByVal FolderPath As String, ByVal Root As String) As Boolean
        If String.IsNullOrEmpty(FolderPath) Then Return False
        Dim sFirst As String = FolderPath.Replace("/", "\").TrimStart("\"c).Split("\"c)(0)
        Return String.Equals(sFirst, Root, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function CacheKey(ByVal Postoffice As String, ByVal Mailbox As String, ByVal FolderPath As String) As String
        Return Postoffice & "|" & Mailbox & "|" & If(FolderPath, "").Replace("/", "\").TrimEnd("\"c)
    End Function

    ''' <summary>
    ''' The folder's counts: those last set, else counted from its _index.xml (items whose UID does not
    ''' start with "-"; seen ones have \Seen in FLAGSTATUS, recent ones \Recent). 1 when found, 0 when
    ''' the folder has no index.
    ''' </summary>
    Public Shared Function GetCachedStatus(ByVal Postoffice As String, ByVal Mailbox As String, ByVal FolderPath As String, ByRef Status As IFOLDERSTATUSTYPE) As Integer
        Dim sKey As String = CacheKey(Postoffice, Mailbox, FolderPath)
        SyncLock StatusCache
            If StatusCache.TryGetValue(sKey, Status) Then Return 1
        End SyncLock
        Status = New IFOLDERSTATUSTYPE
        Dim sFolder As String = If(FolderPath, "").Replace("/", "\")
        If Not sFolder.StartsWith("\") Then sFolder = "\" & sFolder
        Dim sIndex As String
        If FolderRootMatches(sFolder, "PUBLIC") Then
            sIndex = Common.GetPostofficeRoot(Postoffice) & "\PUBROOT" & sFolder.Substring(7) & "\_index.xml"
        Else
            sIndex = Common.GetPostofficeRoot(Postoffice) & "\MAILROOT\" & Mailbox & sFolder & "\_index.xml"
        End If
        sIndex = sIndex.Replace("\"c, Path.DirectorySeparatorChar)
        If Not File.Exists(sIndex) Then Return 0
        Dim oDoc As New XmlDocument
        Try
            oDoc.Load(sIndex)
        Catch ex As XmlException
            Return 0
        End Try
        For Each e As XmlElement In oDoc.SelectNodes("/*/ELEMENT")
            If e.GetAttribute("UID").StartsWith("-") Then Continue For
            Status.NumMessages += 1
            Dim sFlags As String = If(e("FLAGSTATUS")?.InnerText, "")
            If sFlags.IndexOf("\SEEN", StringComparison.OrdinalIgnoreCase) >= 0 Then Status.NumSeen += 1
            If sFlags.IndexOf("\RECENT", StringComparison.OrdinalIgnoreCase) >= 0 Then Status.NumRecent += 1
        Next
        SetCachedStatus(Postoffice, Mailbox, FolderPath, Status)
        Return 1
    End Function

    Public Shared Function SetCachedStatus(ByVal Postoffice As String, ByVal Mailbox As String, ByVal FolderPath As String, ByVal Status As IFOLDERSTATUSTYPE) As Integer
        SyncLock StatusCache
            StatusCache(CacheKey(Postoffice, Mailbox, FolderPath)) = Status
        End SyncLock
        Return 1
    End Function

End Class
