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
    ''' start with "-"; seen ones have \Seen in FLAGSTATUS). 1 when found, 0 when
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

    ''' <summary>
    ''' The folders below RelativePath of the mailbox (of PUBROOT for \PUBLIC...), all levels when
    ''' Recursive, whose name contains Filter. Table 0 has one row per folder: FolderName,
    ''' FolderRelativePath (from the tree's root, names decoded), ServerRelativeFolder (as on disk),
    ''' FolderParentRelativePath(Encoded), FolderType (the folder class, "" when unknown), NumMessages,
    ''' NumUnReadMessages, NumChildren, LastChangedKey and FolderParentLastChangeKey (MS-DOS date and
    ''' time of the last change), MODIFIEDDATE.
    ''' </summary>
    Public Function GetFolders(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Filter As String, ByVal RelativePath As String, ByVal Recursive As Boolean) As DataSet
        Dim ds As New DataSet("Folders")
        Dim dt As DataTable = ds.Tables.Add("Folders")
        For Each sColumn In New String() {"FolderName", "FolderRelativePath", "ServerRelativeFolder", "FolderParentRelativePath", "FolderParentRelativePathEncoded", "FolderType", "LastChangedKey", "FolderParentLastChangeKey"}
            dt.Columns.Add(sColumn, GetType(String))
        Next
        For Each sColumn In New String() {"NumMessages", "NumUnReadMessages", "NumChildren"}
            dt.Columns.Add(sColumn, GetType(Integer))
        Next
        dt.Columns.Add("MODIFIEDDATE", GetType(Date))

        Dim sFolder As String = If(RelativePath, "").Replace("/", "\").TrimEnd("\"c)
        If sFolder.Contains("..") OrElse If(Mailbox, "").Contains("..") Then Return ds
        Dim sRoot As String
        Dim sStart As String
        If FolderRootMatches(sFolder, "PUBLIC") Then
            sRoot = Common.GetPostofficeRoot(Postoffice) & "\PUBROOT"
            sStart = sFolder.TrimStart("\"c).Substring(6)
        Else
            sRoot = Common.GetPostofficeRoot(Postoffice) & "\MAILROOT\" & Mailbox
            sStart = sFolder
        End If
        AddFolderRows(dt, Postoffice, Mailbox, If(FolderRootMatches(sFolder, "PUBLIC"), "\PUBLIC", ""), sRoot, sStart, Filter, Recursive)
        Return ds
    End Function

    Private Sub AddFolderRows(ByVal dt As DataTable, ByVal Postoffice As String, ByVal Mailbox As String, ByVal sStatusPrefix As String, ByVal sRoot As String, ByVal sParent As String, ByVal Filter As String, ByVal Recursive As Boolean)
        Dim sParentDir As String = sRoot & sParent
        If Not System.IO.Directory.Exists(sParentDir) Then Return
        Dim sParentKey As String = CStr(Store.LibraryAPI.StoreLibrary.DateTimeToDosDateTime(System.IO.Directory.GetLastWriteTimeUtc(sParentDir)))
        For Each sDir In System.IO.Directory.GetDirectories(sParentDir).OrderBy(Function(d) d, StringComparer.OrdinalIgnoreCase)
            Dim sName As String = Path.GetFileName(sDir)
            Dim sServerPath As String = sParent & "\" & sName
            If String.IsNullOrEmpty(Filter) OrElse sName.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Dim oStatus As IFOLDERSTATUSTYPE
                GetCachedStatus(Postoffice, Mailbox, sStatusPrefix & sServerPath, oStatus)
                Dim r As DataRow = dt.NewRow()
                r("FolderName") = Global.CylaTia.Mailbox.RFC3501_DecodeMailbox(sName)
                r("FolderRelativePath") = Global.CylaTia.Mailbox.RFC3501_DecodeMailbox(sServerPath)
                r("ServerRelativeFolder") = sServerPath
                r("FolderParentRelativePath") = Global.CylaTia.Mailbox.RFC3501_DecodeMailbox(If(sParent = "", "\", sParent))
                r("FolderParentRelativePathEncoded") = If(sParent = "", "\", sParent)
                r("FolderType") = ""
                r("NumMessages") = oStatus.NumMessages
                r("NumUnReadMessages") = Math.Max(0, oStatus.NumMessages - oStatus.NumSeen)
                r("NumChildren") = System.IO.Directory.GetDirectories(sDir).Length
                r("LastChangedKey") = CStr(Store.LibraryAPI.StoreLibrary.DateTimeToDosDateTime(System.IO.Directory.GetLastWriteTimeUtc(sDir)))
                r("FolderParentLastChangeKey") = sParentKey
                r("MODIFIEDDATE") = System.IO.Directory.GetLastWriteTimeUtc(sDir)
                dt.Rows.Add(r)
            End If
            If Recursive Then AddFolderRows(dt, Postoffice, Mailbox, sStatusPrefix, sRoot, sServerPath, Filter, Recursive)
        Next
    End Sub

End Class
