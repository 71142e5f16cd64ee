' Keeps per-mailbox state on disk. Sessions are stored as XML files under the mailbox's sync root,
' and the folder map is a tab-separated text file that links folder paths to the IDs given out for
' them. EWSSession.Load finds or creates a session and records its file path, which Save then
' reuses. EWSFolderMap is a dictionary guarded by one private lock object: Load fills it from
' disk, the Add, Move, Rename and Remove methods change it and can call Save, and shared helpers
' build entries for well-known and "$" folders without storing them.
Imports CylaTia.Protocols.ConfigurationManager
Imports System.IO
Imports System.Xml.Serialization
Imports System.Web


''' <summary>
''' Only CreationDate, LastIssueDate, UserAgent and UserHostAddress go into the XML. The cookie,
''' file path and namespace string are marked XmlIgnore.
''' </summary>
<XmlRoot(Namespace:="cylatia:ews:session", ElementName:="session", DataType:="string", IsNullable:=True)> _
  Public Class EWSSession
  <XmlIgnore()> _
  Public Cookie As HttpCookie = Nothing

  <XmlElement(ElementName:="CreationDate")> _
  Public CreationDate As DateTime

  <XmlElement(ElementName:="LastIssueDate")> _
  Public LastIssueDate As DateTime

  <XmlElement(ElementName:="UserAgent")> _
  Public UserAgent As String

  <XmlElement(ElementName:="UserHostAddress")> _
  Public UserHostAddress As String

  ''' <summary>
  ''' Set by Load to the XML file's location. Save writes to this path, so a session must come from
  ''' Load before it is saved.
  ''' </summary>
  <XmlIgnore()> _
  Public FilePath As String

  <XmlIgnore()> _
  Public Shared NameSpaceQualifier As String = "cylatia:ews:session"

  ''' <summary>
  ''' Builds "&lt;sync root&gt;\_sessions\&lt;SessionId&gt;.xml". A failure to create the folder is
  ''' ignored here, so it only shows up later when the file is read or written.
  ''' </summary>
  Private Shared Function GetPath(User As EWSUser, SessionId As String) As String
    Dim sPath As String

    sPath = EWSSyncState.GetSyncRoot(User.GetMailboxName(), User.Account, True)

    Try
      sPath = sPath & "\_sessions"
      System.IO.Directory.CreateDirectory(sPath)
    Catch ex As Exception

    End Try

    sPath = sPath & "\" & SessionId & ".xml"

    Return sPath
  End Function

  ''' <summary>
  ''' Returns True with a fresh session when no file exists or the file cannot be deserialized,
  ''' because the inner catch leaves oSession Nothing and the fallback below fills it in. It returns
  ''' False, with oSession Nothing, only when something outside the inner block throws, such as
  ''' GetPath.
  ''' </summary>
  Public Shared Function Load(ByRef oSession As EWSSession, User As EWSUser, SessionId As String) As Boolean
    Dim bResult As Boolean

    bResult = True
    oSession = Nothing

    Try
      Dim sPath As String

      sPath = GetPath(User, SessionId)

      If File.Exists(sPath) Then
        Dim serializer As XmlSerializer
        Dim reader As TextReader

        serializer = New XmlSerializer(GetType(EWSSession), NameSpaceQualifier)
        reader = Nothing

        ' The reader is closed on both the success path and the failure path, so a bad file does
        ' not stay locked.
        Try
          reader = New StreamReader(sPath)
          oSession = serializer.Deserialize(reader)

          reader.Close()
        Catch ex As Exception
          If reader IsNot Nothing Then
            reader.Close()
          End If
        End Try
      End If

      ' A new session gets the current time for both dates and empty client strings.
      If oSession Is Nothing Then
        oSession = New EWSSession
        oSession.CreationDate = Now()
        oSession.LastIssueDate = Now
        oSession.UserAgent = ""
        oSession.UserHostAddress = ""
      End If

      oSession.FilePath = sPath
    Catch ex As Exception
      oSession = Nothing
      bResult = False
    End Try

    Return bResult
  End Function

  ''' <summary>
  ''' Overwrites the file at FilePath with the serialized session. It returns False on any
  ''' exception, including a FilePath that is Nothing or empty.
  ''' </summary>
  Public Shared Function Save(oSession As EWSSession) As Boolean
    Dim bResult As Boolean

    bResult = True

    Try
      Dim sPath As String
      Dim serializer As XmlSerializer
      sPath = oSession.FilePath

      serializer = New XmlSerializer(GetType(EWSSession), NameSpaceQualifier)

      Using writer As TextWriter = New StreamWriter(sPath)
        serializer.Serialize(writer, oSession)
        writer.Close()
      End Using
    Catch ex As Exception
      bResult = False
    End Try

    Return bResult
  End Function
End Class


Public Class EWSOrganizationCollection
  Inherits ConfigurationManager.OrganizationsCollection


  ''' <summary>
  ''' Looks up the organization for the postoffice, creating it from a new EWSOrganization when it
  ''' is absent. The exact-type test means that an organization of any other type, a subclass
  ''' included, yields Nothing instead of a mailbox.
  ''' </summary>
  Shared Function GetMailbox(ByVal Organizations As EWSOrganizationCollection, ByVal PostofficeName As String, ByVal MailboxName As String, Optional bCreate As Boolean = True) As EWSMailbox
    Dim oResult As EWSMailbox = Nothing
    Dim Organization As ConfigurationManager.Organization = ConfigurationManager.OrganizationsCollection.GetByPostoffice(Organizations, PostofficeName, True, New EWSOrganization(PostofficeName))

    If Organization.GetType Is GetType(EWSOrganization) Then
      Dim EWSOrganization As EWSOrganization = Organization
      oResult = EWSMailboxCollection.GetByName(EWSOrganization.Mailboxes, MailboxName, True)
    Else
      oResult = Nothing
    End If

    Return oResult
  End Function

End Class


''' <summary>
''' Id is what clients see, and Path is the folder's mailbox-relative path. IsDistinguished marks
''' entries built on demand by the shared helpers. ObjectID is only set by
''' GetDistinguishedFolderMapByPath, to 1–13 for well-known folders and 0 for the root.
''' </summary>
Public Class EWSFolderMapEntry
  Public Id As String = ""
  Public Path As String = ""
  Public IsDistinguished As Boolean = False
  Public ObjectID As ULong
End Class


Public Class EWSFolderMap
  Inherits Dictionary(Of String, EWSFolderMapEntry)
  ''' <summary>
  ''' Full path of FolderMap.txt, set by Load, or set to "" when Load fails.
  ''' </summary>
  Public FileName As String
  ''' <summary>
  ''' Set by AddFolderMap. Save writes when this is set or when bForce is passed, and bForce
  ''' defaults to True.
  ''' </summary>
  Public HasChanges As Boolean = False

  ''' <summary>
  ''' Lock for every member that reads or changes the dictionary. SyncLock is re-entrant, so the
  ''' locked methods can call Save or RemoveByKey while already holding it.
  ''' </summary>
  Dim mut As New Object

#Region "Thread Safe Methods"
  Public Overloads Sub Clear()
    SyncLock mut
      MyBase.Clear()
    End SyncLock
  End Sub

  Public Overloads Function TryGetValue(key As String, ByRef value As EWSFolderMapEntry)
    SyncLock mut
      Return MyBase.TryGetValue(key, value)
    End SyncLock
  End Function

  ''' <summary>
  ''' Linear scan by Id rather than by key, returning the first match. value is left untouched when
  ''' nothing matches.
  ''' </summary>
  Public Function TryGetValueById(MappedValue As String, ByRef value As EWSFolderMapEntry) As Boolean
    Dim bFound As Boolean = False

    SyncLock mut
      For Each oknv As KeyValuePair(Of String, EWSFolderMapEntry) In Me
        If oknv.Value.Id = MappedValue Then
          value = oknv.Value
          bFound = True
          Exit For
        End If
      Next
    End SyncLock

    Return bFound
  End Function

  ''' <summary>
  ''' Strips one leading "/" or "\" and lowercases the key, matching how Load builds keys. It
  ''' returns True even when no entry was removed.
  ''' </summary>
  Public Function RemoveByKey(sPath As String) As Boolean
    If sPath.StartsWith("/") Or sPath.StartsWith("\") Then
      sPath = sPath.Substring(1)
    End If
    SyncLock mut
      MyBase.Remove(sPath.ToLowerInvariant)
    End SyncLock

    Return True
  End Function
#End Region

  ''' <summary>
  ''' Builds "&lt;config root&gt;\ActiveSync\&lt;postoffice&gt;\&lt;mailbox&gt;\FolderMap.txt",
  ''' creating the folder first. Each line is "path&lt;TAB&gt;id", keyed by the lowercased path.
  ''' Lines with no tab, repeated paths or, when Validate is set, folders missing on disk are
  ''' skipped and flag bInvalidEntries.
  ''' </summary>
  Public Sub Load(sPostoffice As String, sMailbox As String, Optional Validate As Boolean = True)
    Dim bInvalidEntries As Boolean = False
    Try
      SyncLock mut
        Me.FileName = String.Concat(Common.GetConfigRoot(sPostoffice), "\ActiveSync\", sPostoffice, "\", sMailbox)
        System.IO.Directory.CreateDirectory(Me.FileName)
        Me.FileName = Me.FileName & "\FolderMap.txt"

        If File.Exists(Me.FileName) Then
          Dim fmlines As String()
          fmlines = File.ReadAllLines(Me.FileName)

          For Each sLine As String In fmlines
            Try
              ' A line without a tab has only one field, so reading sarrEntry(1) throws. The catch
              ' below then counts the line as invalid.
              Dim sarrEntry As String() = sLine.Split(vbTab)

              Dim sPath As String = sarrEntry(0).ToLowerInvariant()
              Dim bPathExists As Boolean = True
              If Validate Then
                bPathExists = PhysicalPathExists(sPostoffice, sMailbox, sarrEntry(0))
              End If

              If bPathExists Then
                ' Add throws on a path already loaded, so only the first line for a given path
                ' survives.
                Add(sPath, New EWSFolderMapEntry With {.Path = sarrEntry(0), .Id = sarrEntry(1)})
              Else
                bInvalidEntries = True
              End If
            Catch ex As Exception
              bInvalidEntries = True
            End Try
          Next

          ' Rewriting the file drops the skipped lines. Save's default bForce writes even though
          ' HasChanges is still False.
          Try
            If bInvalidEntries Then
              ' Need to remove invalid entries
              Me.Save()
            End If
          Catch ex As Exception

          End Try
        End If
      End SyncLock
    Catch ex As Exception
      FileName = ""
    End Try
  End Sub

  ''' <summary>
  ''' Paths containing ":" or starting with "$" are not real folders under the mail root, so they
  ''' count as existing. Any exception also counts as existing, so a failed check never removes an
  ''' entry.
  ''' </summary>
  Function PhysicalPathExists(sPostoffice As String, sMailbox As String, sRelativePath As String) As Boolean
    Dim sFullPath As String
    Try
      If Not sRelativePath.Contains(":") And Not sRelativePath.StartsWith("$") Then
        sFullPath = String.Concat(Common.GetMailRoot(), "\", sPostoffice, "\MAILROOT\", sMailbox)
        sFullPath &= StoreLibrary.MatchFolderCase(sFullPath, EWSUtility.NormalizeFolderPath(sRelativePath))
        Return System.IO.Directory.Exists(sFullPath)
      Else
        Return True
      End If
    Catch ex As Exception
      Return True
    End Try
  End Function

  ''' <summary>
  ''' Compares the normalized, lowercased path against each entry's lowercased Path and returns the
  ''' first hit or Nothing. The scan is linear because keys and paths are not kept in step.
  ''' </summary>
  Function FolderMapExists(sPath As String) As EWSFolderMapEntry
    With Me
      Dim sKeyPath As String = String.Empty
      If Not sPath.Contains(":") And Not sPath.StartsWith("$") Then
        sKeyPath = ItemPathDetailsType.NormalizeRelativePath(sPath.ToLowerInvariant)
      Else
        sKeyPath = sPath
      End If
      Dim oResult As EWSFolderMapEntry = Nothing

      SyncLock mut
        For Each oknv As KeyValuePair(Of String, EWSFolderMapEntry) In Me
          If oknv.Value.Path.ToLowerInvariant = sKeyPath Then
            oResult = oknv.Value
            Exit For
          End If
        Next
      End SyncLock

      Return oResult
    End With
  End Function

  ''' <summary>
  ''' Only sPath loses its leading slash. The target must already be given without one.
  ''' </summary>
  Shared Function RelativeFolderMatches(sPath As String, sTarget As String) As Boolean
    Return (ItemPathDetailsType.RemoveLeadingSlash(sPath).ToLowerInvariant = sTarget.ToLowerInvariant)
  End Function

  ''' <summary>
  ''' A plain prefix test, so "$publicroot/x" is also a child of "$public".
  ''' </summary>
  Shared Function RelativeFolderIsChildOf(sPath As String, sTarget As String) As Boolean
    Return ItemPathDetailsType.RemoveLeadingSlash(sPath).ToLowerInvariant.StartsWith(sTarget.ToLowerInvariant)
  End Function

  ''' <summary>
  ''' Maps an ID to a well-known folder with a case-sensitive match. "0" or an empty ID gives the
  ''' root, and "$" IDs give Nothing. Save uses this to leave out well-known IDs.
  ''' </summary>
  Shared Function GetDistinguishedFolderMapByUID(sUIDPath As String) As EWSFolderMapEntry
    Dim sNormalisedPath As String = ItemPathDetailsType.RemoveLeadingSlash(sUIDPath)

    If sNormalisedPath.StartsWith("$") Then
      Return Nothing
    End If

    If sNormalisedPath = "Inbox" _
      Or sNormalisedPath = "Drafts" _
      Or sNormalisedPath = "Deleted Items" _
      Or sNormalisedPath = "Sent Items" _
      Or sNormalisedPath = "Outbox" _
      Or sNormalisedPath = "Tasks" _
      Or sNormalisedPath = "Calendar" _
      Or sNormalisedPath = "Contacts" _
      Or sNormalisedPath = "Notes" _
      Or sNormalisedPath = "Journal" _
      Or sNormalisedPath = "Junk E-Mail" _
      Or sNormalisedPath = "RSS Feeds" _
      Or sNormalisedPath = "RecipientInfo" Then

      Return New EWSFolderMapEntry With {.Id = sNormalisedPath, _
                                         .Path = "/" & sNormalisedPath, _
                                         .IsDistinguished = True}
    ElseIf sNormalisedPath = "0" Or sNormalisedPath = "" Then
      Return New EWSFolderMapEntry With {.Id = "0", _
                                         .Path = "/", _
                                         .IsDistinguished = True}
    End If

    Return Nothing
  End Function

  ''' <summary>
  ''' Because any "$publicroot" path also starts with "$public", the "$public" branch takes it
  ''' first. Both branches build the same entry, keeping the caller's casing in Id and Path.
  ''' </summary>
  Shared Function GetSpecialFolderMapByPath(sRelativePath As String) As EWSFolderMapEntry
    Dim sNormalisedPath As String = ItemPathDetailsType.RemoveLeadingSlash(sRelativePath)

    If RelativeFolderMatches(sNormalisedPath, "$vcfroot") Then
      Return New EWSFolderMapEntry With {.Id = "$VCFROOT", _
                                         .Path = "/$VCFROOT", _
                                         .IsDistinguished = True}
    ElseIf RelativeFolderIsChildOf(sNormalisedPath, "$public") Then
      Return New EWSFolderMapEntry With {.Id = sNormalisedPath, _
                                         .Path = "/" & sNormalisedPath, _
                                         .IsDistinguished = True}
    ElseIf RelativeFolderIsChildOf(sNormalisedPath, "$publicroot") Then
      Return New EWSFolderMapEntry With {.Id = sNormalisedPath, _
                                         .Path = "/" & sNormalisedPath, _
                                         .IsDistinguished = True}
    ElseIf RelativeFolderMatches(sNormalisedPath, "$root") Then
      Return New EWSFolderMapEntry With {.Id = "$ROOT", _
                                         .Path = "/", _
                                         .IsDistinguished = True}
    End If

    Return Nothing
  End Function

  ''' <summary>
  ''' Case-insensitive match on the slash-stripped path. Id gets the canonical name while Path keeps
  ''' the caller's casing. For example, "/inbox" gives Id "Inbox", Path "/inbox" and ObjectID 1.
  ''' </summary>
  Shared Function GetDistinguishedFolderMapByPath(sRelativePath As String) As EWSFolderMapEntry
    Dim sNormalisedPath As String = ItemPathDetailsType.RemoveLeadingSlash(sRelativePath)

    If sNormalisedPath.StartsWith("$") Then
      Return GetSpecialFolderMapByPath(sRelativePath)
    End If

    If RelativeFolderMatches(sNormalisedPath, "Inbox") Then
      Return New EWSFolderMapEntry With {.Id = "Inbox", _
                                         .Path = "/" & sNormalisedPath, _
                                         .IsDistinguished = True, _
                                         .ObjectID = 1}
    ElseIf RelativeFolderMatches(sNormalisedPath, "Drafts") Then
      Return New EWSFolderMapEntry With {.Id = "Drafts", _
                                         .Path = "/" & sNormalisedPath, _
                                         .IsDistinguished = True, _
                                         .ObjectID = 2}
    ElseIf RelativeFolderMatches(sNormalisedPath, "Deleted Items") Then
      Return New EWSFolderMapEntry With {.Id = "Deleted Items", _
                                         .Path = "/" & sNormalisedPath, _
                                         .IsDistinguished = True, _
                                         .ObjectID = 3}
    ElseIf RelativeFolderMatches(sNormalisedPath, "Sent Items") Then
      Return New EWSFolderMapEntry With {.Id = "Sent Items", _
                                         .Path = "/" & sNormalisedPath, _
                                         .IsDistinguished = True, _
                                         .ObjectID = 4}
    ElseIf RelativeFolderMatches(sNormalisedPath, "Outbox") Then
      Return New EWSFolderMapEntry With {.Id = "Outbox", _
                                         .Path = "/" & sNormalisedPath, _
                                         .IsDistinguished = True, _
                                         .ObjectID = 5}
    ElseIf RelativeFolderMatches(sNormalisedPath, "Tasks") Then
      Return New EWSFolderMapEntry With {.Id = "Tasks", _
                                         .Path = "/" & sNormalisedPath, _
                                         .IsDistinguished = True, _
                                         .ObjectID = 6}
    ElseIf RelativeFolderMatches(sNormalisedPath, "Calendar") Then
      Return New EWSFolderMapEntry With {.Id = "Calendar", _
                                         .Path = "/" & sNormalisedPath, _
                                         .IsDistinguished = True, _
                                         .ObjectID = 7}
    ElseIf RelativeFolderMatches(sNormalisedPath, "Contacts") Then
      Return New EWSFolderMapEntry With {.Id = "Contacts", _
                                         .Path = "/" & sNormalisedPath, _
                                         .IsDistinguished = True, _
                                         .ObjectID = 8}
    ElseIf RelativeFolderMatches(sNormalisedPath, "Notes") Then
      Return New EWSFolderMapEntry With {.Id = "Notes", _
                                         .Path = "/" & sNormalisedPath, _
                                         .IsDistinguished = True, _
                                         .ObjectID = 9}
    ElseIf RelativeFolderMatches(sNormalisedPath, "Journal") Then
      Return New EWSFolderMapEntry With {.Id = "Journal", _
                                         .Path = "/" & sNormalisedPath, _
                                         .IsDistinguished = True, _
                                         .ObjectID = 10}
    ElseIf RelativeFolderMatches(sNormalisedPath, "Junk E-Mail") Then
      Return New EWSFolderMapEntry With {.Id = "Junk E-Mail", _
                                         .Path = "/" & sNormalisedPath, _
                                         .IsDistinguished = True, _
                                         .ObjectID = 11}
    ElseIf RelativeFolderMatches(sNormalisedPath, "RSS Feeds") Then
      Return New EWSFolderMapEntry With {.Id = "RSS Feeds", _
                                         .Path = "/" & sNormalisedPath, _
                                         .IsDistinguished = True, _
                                         .ObjectID = 12}
    ElseIf RelativeFolderMatches(sNormalisedPath, "RecipientInfo") Then
      Return New EWSFolderMapEntry With {.Id = "RecipientInfo", _
                                         .Path = "/" & sNormalisedPath, _
                                         .IsDistinguished = True, _
                                         .ObjectID = 13}
    ElseIf sNormalisedPath = "/" Or sNormalisedPath = "\" Or sNormalisedPath = "" Then
      Return New EWSFolderMapEntry With {.Id = "0", _
                                         .Path = "/", _
                                         .IsDistinguished = True, _
                                         .ObjectID = 0}
    End If

    Return Nothing
  End Function

  ''' <summary>
  ''' Any path that is not well-known gets a new Id: a GUID in "N" format, which is 32 hex digits
  ''' with no hyphens, wrapped in braces.
  ''' </summary>
  Shared Function GenerateFolderUID(sPath As String) As EWSFolderMapEntry
    Dim oResult As EWSFolderMapEntry = GetDistinguishedFolderMapByPath(sPath)

    If oResult Is Nothing Then
      oResult = New EWSFolderMapEntry With {.Id = "{" & Guid.NewGuid.ToString("N") & "}", _
                                            .Path = sPath, _
                                            .IsDistinguished = False}
    End If

    Return oResult
  End Function

  ''' <summary>
  ''' Builds the new path from the parent segment and NewFolderName, then calls MoveFolderMap with
  ''' both commit and rename set. The map is therefore saved whatever bCommit holds.
  ''' </summary>
  Function RenameFolderName(sExistingPath As String, NewFolderName As String, Optional bCommit As Boolean = True) As Boolean
    Dim sParentPath As String = ItemPathDetailsType.GetParentFolderPathSegment(sExistingPath)
    Dim bResult As Boolean
    Dim sNewFullPath As String = ItemPathDetailsType.AppendFolderPath(sParentPath, NewFolderName)

    bResult = Me.MoveFolderMap(sExistingPath, sNewFullPath, True, True)

    Return bResult
  End Function

  ''' <summary>
  ''' Rewrites Path on the folder and on every descendant, matched on a "/" boundary so "/inbox"
  ''' does not catch "/inbox2". Dictionary keys and IDs stay as they are. Returns False if anything
  ''' throws.
  ''' </summary>
  Function MoveFolderMap(sExistingPath As String, sTargetPath As String, Optional bCommit As Boolean = True, Optional bIsRename As Boolean = False) As Boolean
    Dim bResult As Boolean = True

    Try
      Dim sNormalisedPath As String = String.Empty

      If Not sExistingPath.Contains(":") And Not sExistingPath.StartsWith("$") Then
        sNormalisedPath = ItemPathDetailsType.NormalizeRelativePath(sExistingPath.ToLowerInvariant)
      Else
        sNormalisedPath = sExistingPath
      End If
      Dim toBeDeleted As New List(Of String)

      SyncLock mut
        For Each oPair As KeyValuePair(Of String, EWSFolderMapEntry) In Me
          Dim sFolderMapPath As String = oPair.Value.Path.ToLowerInvariant()

          If sFolderMapPath = sNormalisedPath OrElse sFolderMapPath.StartsWith(sNormalisedPath & "/") Then
            Dim sParentPath As String = String.Empty
            ' A rename replaces the whole old path, so with target "/Projects/New" the entry
            ' "/Projects/Old/Sub" becomes "/Projects/New/Sub". A move replaces only the parent
            ' segment.
            If bIsRename Then
              sParentPath = sExistingPath
            Else
              sParentPath = ItemPathDetailsType.GetParentFolderPathSegment(sExistingPath)
            End If
            Dim sNewPath As String = String.Empty

            If String.IsNullOrEmpty(sParentPath) Then
              sNewPath = ItemPathDetailsType.AppendRelativeFolderPath(sTargetPath, oPair.Value.Path)
            Else
              ' Only the first case-insensitive occurrence is replaced, so a repeat of the same
              ' text deeper in the path is kept.
              sNewPath = Replace(oPair.Value.Path, sParentPath, sTargetPath, 1, 1, CompareMethod.Text)
            End If
            oPair.Value.Path = sNewPath
          End If
        Next

        If bCommit Then
          Me.Save()
        End If
      End SyncLock
    Catch ex As Exception
      bResult = False
    End Try

    Return bResult
  End Function

  ''' <summary>
  ''' Removes the folder and, unless bIncludeChildren is False, every descendant on a "/" boundary.
  ''' Returns False if anything throws.
  ''' </summary>
  Function RemoveFolderMap(sRawPath As String, Optional bIncludeChildren As Boolean = True, Optional bCommit As Boolean = True) As Boolean
    Dim bResult As Boolean = True

    Try
      Dim sNormalisedPath As String = String.Empty

      If Not sRawPath.Contains(":") And Not sRawPath.StartsWith("$") Then
        sNormalisedPath = ItemPathDetailsType.NormalizeRelativePath(sRawPath.ToLowerInvariant)
      Else
        sNormalisedPath = sRawPath
      End If
      Dim toBeDeleted As New List(Of String)

      SyncLock mut
        For Each oPair As KeyValuePair(Of String, EWSFolderMapEntry) In Me
          Dim sFolderMapPath As String = oPair.Value.Path.ToLowerInvariant()

          If sFolderMapPath = sNormalisedPath OrElse _
             (bIncludeChildren AndAlso sFolderMapPath.StartsWith(sNormalisedPath & "/")) Then
            toBeDeleted.Add(oPair.Key)
          End If
        Next

        ' Keys are gathered first and removed afterwards, because removing entries while the For
        ' Each is still running would break the enumerator.
        For Each key As String In toBeDeleted
          Me.RemoveByKey(key)
        Next

        If bCommit Then
          Me.Save()
        End If
      End SyncLock
    Catch ex As Exception
      bResult = False
    End Try

    Return bResult
  End Function

  ''' <summary>
  ''' Returns the existing entry when bCheckIfExists finds one. Otherwise it builds one with
  ''' GenerateFolderUID. Well-known entries are handed back without being stored, while new ones are
  ''' stored under their Id. Nothing is written to disk here, so callers must call Save.
  ''' </summary>
  Function AddFolderMap(sRawPath As String, Optional bCheckIfExists As Boolean = True) As EWSFolderMapEntry
    Dim oResult As EWSFolderMapEntry = Nothing
    Dim sPath As String = String.Empty
    If Not sPath.Contains(":") And Not sPath.StartsWith("$") Then
      sPath = ItemPathDetailsType.NormalizeRelativePath(sRawPath)
    End If

    SyncLock mut
      If bCheckIfExists Then
        oResult = FolderMapExists(sPath)
      End If

      If oResult Is Nothing Then
        oResult = EWSFolderMap.GenerateFolderUID(sPath)

        If Not oResult.IsDistinguished Then
          ' INFO : Folder Map now performs an addition operation
          '        Client still receives a response with reference to the ID of the added folder
          '        http://technet.microsoft.com/en-us/library/ff181412.aspx
          '        ex.: CreateFolder response
          HasChanges = True
          Add(oResult.Id, oResult)
        End If
      End If
    End SyncLock

    Return oResult
  End Function
  ''' <summary>
  ''' Writes one "path&lt;TAB&gt;id" line per entry, ending with CRLF, and leaves out "/$" paths and
  ''' well-known IDs because the shared helpers rebuild those. An empty map writes an empty file.
  ''' Errors are swallowed, including a FileName left "" by a failed Load.
  ''' </summary>
  Public Sub Save(Optional bForce As Boolean = True)
    With Me
      Try
        If HasChanges Or bForce Then
          SyncLock mut
            Dim flctContent As String = ""
            Dim bFirst As Boolean
            bFirst = True
            If .Count > 0 Then
              For Each oknvNVPair As KeyValuePair(Of String, EWSFolderMapEntry) In Me
                If Not oknvNVPair.Value.Path.StartsWith("/$") Then
                  If EWSFolderMap.GetDistinguishedFolderMapByUID(oknvNVPair.Value.Id) Is Nothing Then
                    If bFirst Then
                      bFirst = False
                    Else
                      flctContent = flctContent & vbCrLf
                    End If
                    flctContent = flctContent & oknvNVPair.Value.Path & vbTab & oknvNVPair.Value.Id
                  End If
                End If
              Next

              Dim bWriteCRNL As Boolean = True
              If bWriteCRNL Then
                flctContent = flctContent & vbCrLf
              End If
            End If
            File.WriteAllText(FileName, flctContent)
          End SyncLock
        End If
      Catch ex As Exception

      End Try
    End With
  End Sub
End Class
