' Keeps a mailbox's folder tree as directories under the mail root, at
' "<root>\<postoffice>\MAILROOT\<mailbox>". Each folder can hold three files: _folder.xml lists
' its child folder names, _folder.dty marks that list as stale, and _options.xml holds per-folder
' options such as the container class. Create, move, rename and delete work on the directories and
' then write the dirty marker into the parent. ListChildren and ReIndexFolder rebuild stale lists
' when the tree is read. Path containment checks keep targets inside the mailbox directory, and
' after a successful change modStore.MakeMailboxFoldersDirty is called.
Imports System.Runtime.InteropServices

Namespace Folders
    Public Class MailFolder
        ''' <summary>
        ''' Instance cache filled by GetPostofficeRootPath. It is the only instance state in the
        ''' class; every other member is Shared.
        ''' </summary>
        Public PostofficeRootPath As String

        ''' <summary>
        ''' Describes one folder as reported by GetFolderDetails and ListChildren: its path relative
        ''' to the mailbox, its container class and its child count. The shared helpers build folder
        ''' paths and read and write the folder's _options.xml.
        ''' </summary>
        Class FolderProperties
            ''' <summary>
            ''' Holds the same option name that callers in this file pass as a literal when they
            ''' read or write the container class.
            ''' </summary>
            Public Const ContainerClassTag As String = "container-class"
            Public RelativePath As String
            Public FolderClass As String

            Public HasChildren As Boolean
            ''' <summary>
            ''' Starts as True. ListChildren sets it to False on every entry it builds.
            ''' </summary>
            Public HasNextSibling As Boolean = True
            Public NumChildren As Integer

            ''' <summary>
            ''' Returns the text before the last backslash, but only when that backslash is past
            ''' position 0. For example, "\Inbox\Sub" gives "\Inbox", while "\Inbox" and "Inbox"
            ''' both give "".
            ''' </summary>
            Public Function GetRelativeParent() As String
                Dim sRet As String = ""
                Dim iPos = Me.RelativePath.LastIndexOf("\")
                If iPos > 0 Then
                    sRet = Me.RelativePath.Substring(0, iPos)
                End If
                Return sRet
            End Function

            ''' <summary>
            ''' Returns the text after the last backslash, so "\Inbox\Sub" gives "Sub". A path with
            ''' no backslash at all gives "", not the whole path.
            ''' </summary>
            Public Function GetFolderName() As String
                Dim sRet As String = ""
                Dim iPos = Me.RelativePath.LastIndexOf("\")
                If iPos >= 0 Then
                    sRet = Me.RelativePath.Substring(iPos + 1)
                End If
                Return sRet
            End Function

            ''' <summary>
            ''' Builds "&lt;mailroot&gt;\&lt;postoffice&gt;\MAILROOT\&lt;mailbox&gt;" and appends
            ''' the folder path with forward slashes turned into backslashes. For example, ("po",
            ''' "bob", "Inbox/Sub") gives "&lt;mailroot&gt;\po\MAILROOT\bob\Inbox\Sub". The
            ''' configured mail root is used when sMailRoot is empty.
            ''' </summary>
            Public Shared Function GetMailboxFolderPath(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sFolderPath As String, Optional ByVal sMailRoot As String = Nothing) As String
                If String.IsNullOrEmpty(sMailRoot) Then
                    sMailRoot = CylaTia.Administration.modConfig.GetMailRoot()
                End If

                Dim sRet As String = sMailRoot

                sRet += "\"
                sRet += sPostoffice
                sRet += "\MAILROOT\"
                sRet += sMailbox

                ' A separator is added only when the folder path does not already start with one.
                ' An empty folder path therefore yields the mailbox directory with a trailing
                ' backslash, which the containment checks later trim off.
                If Not (sFolderPath.StartsWith("\") Or sFolderPath.StartsWith("/")) Then
                    sRet += "\"
                End If

                sRet += sFolderPath.Replace("/", "\")

                Return sRet
            End Function

            ''' <summary>
            ''' Path of the folder's options file, for example
            ''' "...\MAILROOT\bob\Calendar\_options.xml".
            ''' </summary>
            Public Shared Function GetFolderOptionFilePath(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sFolderPath As String, Optional ByVal sMailRoot As String = Nothing) As String
                Dim sRet As String = GetMailboxFolderPath(sPostoffice, sMailbox, sFolderPath.Replace("/", "\"), sMailRoot)
                sRet += "\_options.xml"
                Return sRet
            End Function

            ''' <summary>
            ''' Creates the option element, or overwrites its text, and saves the file. If no
            ''' options file exists, it starts from an empty &lt;options&gt; root. Returns 1 on save
            ''' and 0 on any failure.
            ''' </summary>
            Public Shared Function SetFolderOption(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sFolderPath As String, ByVal sOptionName As String, ByVal sOptionValue As String, Optional ByVal sMailRoot As String = Nothing, Optional ByVal sNamespace As String = Nothing) As Integer
                Dim OptionsFilePath As String = GetFolderOptionFilePath(sPostoffice, sMailbox, sFolderPath, sMailRoot)

                Dim doc As New Xml.XmlDocument
                Dim OptionName As String = sOptionName
                Dim iRet As Integer = 0

                Try
                    If IO.File.Exists(OptionsFilePath) Then
                        Try
                            ' Turning off the resolver stops the load from fetching any external
                            ' resource the options file refers to.
                            doc.XmlResolver = Nothing
                            doc.Load(OptionsFilePath)
                        Catch ex As Exception
                            ' An options file that exists but cannot be parsed leaves doc as
                            ' Nothing. The method then returns 0 and does not overwrite that file.
                            doc = Nothing
                        End Try
                    Else
                        doc.LoadXml("<options></options>")
                    End If

                    If Not (doc Is Nothing) Then
                        ' The option name is used as an XPath expression relative to the root
                        ' element. A name that is not a valid expression throws, and the outer
                        ' handler turns that into 0.
                        Dim optionNode As Xml.XmlNode = doc.DocumentElement.SelectSingleNode(OptionName)
                        If (optionNode IsNot Nothing) Then
                            optionNode.InnerText = sOptionValue
                        Else
                            optionNode = doc.CreateElement(sOptionName)
                            optionNode.InnerText = sOptionValue
                            doc.DocumentElement.AppendChild(optionNode)
                        End If

                        doc.Save(OptionsFilePath)
                        iRet = 1
                    End If
                Catch ex As Exception
                    ' There is an unknown error in obtaining the folder option
                    iRet = 0
                End Try

                Return iRet
            End Function

            ''' <summary>
            ''' Returns 1 and sets sOptionValue only when the file exists, loads, and contains the
            ''' named element. A missing file, missing element or load error all give 0, and in
            ''' every such case sOptionValue keeps whatever value the caller passed in.
            ''' </summary>
            Public Shared Function GetFolderOption(ByVal sOptionsFilePath As String, ByVal sOptionName As String, ByRef sOptionValue As String) As Integer
                If IO.File.Exists(sOptionsFilePath) Then
                    Dim OptionName As String = sOptionName
                    Try
                        Dim options As New Xml.XmlDocument
                        If Not (options Is Nothing) Then
                            Try
                                options.XmlResolver = Nothing
                                options.Load(sOptionsFilePath)
                                ' SelectSingleNode looks only under the document element, matching
                                ' the structure that SetFolderOption writes.
                                Dim selectedOption As Xml.XmlNode = options.DocumentElement.SelectSingleNode(OptionName)
                                If (selectedOption IsNot Nothing) Then
                                    sOptionValue = selectedOption.InnerText
                                    Return 1
                                End If
                            Catch ex As Exception
                                ' Unable to locate the option specified
                                Return 0
                            End Try
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End Function

            ''' <summary>
            ''' Resolves the options file for the mailbox folder and then delegates to the
            ''' path-based overload, so the two overloads share the same return codes.
            ''' </summary>
            Public Shared Function GetFolderOption(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sFolderPath As String, ByVal sOptionName As String, ByRef sOptionValue As String, Optional ByVal sMailRoot As String = Nothing, Optional ByVal sNamespace As String = Nothing) As Integer
                Dim iRet = 0

                Dim OptionsFilePath As String = GetFolderOptionFilePath(sPostoffice, sMailbox, sFolderPath, sMailRoot)

                iRet = GetFolderOption(OptionsFilePath, sOptionName, sOptionValue)

                Return iRet
            End Function
        End Class

        ''' <summary>
        ''' Native entry point that CreateFolder uses for folders outside the mailbox tree. The
        ''' folder record is passed by reference, and a result of 1 is treated as success.
        ''' </summary>
        Private Declare Auto Function StoreFolderAdd Lib "MEAISP.DLL" (ByRef lpStoreFolder As modStore.ISTOREFOLDERTYPE) As Integer

        ''' <summary>Deletes a folder of the mailbox (never the mailbox itself) with its content and marks its parent's folder list dirty. 1 when done.</summary>
        Private Shared Function StoreFolderRemove(ByRef lpStoreFolder As modStore.ISTOREFOLDERTYPE) As Integer
            Dim sMailbox As String = FolderProperties.GetMailboxFolderPath(lpStoreFolder.Postoffice, lpStoreFolder.Mailbox, "")
            Dim di As New IO.DirectoryInfo(FolderProperties.GetMailboxFolderPath(lpStoreFolder.Postoffice, lpStoreFolder.Mailbox, lpStoreFolder.RelativeFolderPath))
            ' Rejects a folder that does not exist or that resolves outside the mailbox. The
            ' second containment test also rejects the mailbox directory itself, because a path
            ' equal to the mailbox is within it in both directions. For example, "" or "\" resolve
            ' to the mailbox root and return 0.
            If Not di.Exists OrElse Not IsPathWithinFolder(sMailbox, di.FullName) OrElse IsPathWithinFolder(di.FullName, sMailbox) Then Return 0
            If Not DeleteFileSystemInfo(di) Then Return 0
            MarkParentFolderListDirty(lpStoreFolder)
            Return 1
        End Function

        ''' <summary>Moves (or renames) a folder of the mailbox to the target path and marks both parents' folder lists dirty. 1 when done.</summary>
        Private Shared Function StoreFolderEdit(ByRef lpSourceFolder As modStore.ISTOREFOLDERTYPE, ByRef lpTargetFolder As modStore.ISTOREFOLDERTYPE) As Integer
            Dim sMailbox As String = FolderProperties.GetMailboxFolderPath(lpSourceFolder.Postoffice, lpSourceFolder.Mailbox, "")
            Dim sSource As String = FolderProperties.GetMailboxFolderPath(lpSourceFolder.Postoffice, lpSourceFolder.Mailbox, lpSourceFolder.RelativeFolderPath)
            Dim sTarget As String = FolderProperties.GetMailboxFolderPath(lpTargetFolder.Postoffice, lpTargetFolder.Mailbox, lpTargetFolder.RelativeFolderPath)
            ' The move goes ahead only if the source exists and is strictly inside the mailbox,
            ' the target does not exist yet, the target lies inside the mailbox, and the target is
            ' not inside the source. The last check stops a folder from being moved into its own
            ' subtree.
            If Not IO.Directory.Exists(sSource) OrElse IO.Directory.Exists(sTarget) OrElse Not IsPathWithinFolder(sMailbox, sSource) OrElse
                IsPathWithinFolder(sSource, sMailbox) OrElse Not IsPathWithinFolder(sMailbox, sTarget) OrElse IsPathWithinFolder(sSource, sTarget) Then Return 0
            Try
                IO.Directory.Move(sSource, sTarget)
            Catch ex As IO.IOException
                Return 0
            End Try
            MarkParentFolderListDirty(lpSourceFolder)
            MarkParentFolderListDirty(lpTargetFolder)
            Return 1
        End Function

        Private Shared Sub MarkParentFolderListDirty(ByVal sf As modStore.ISTOREFOLDERTYPE)
            ' Trailing separators are dropped so that the last backslash found belongs to the
            ' parent. For example, "\Inbox\Sub\" becomes "\Inbox\Sub", whose parent is "\Inbox\".
            Dim sPath As String = sf.RelativeFolderPath.Replace("/", "\").TrimEnd("\"c)
            ' Writes an empty _folder.dty into the parent directory, and ReIndexFolder rebuilds
            ' that parent's _folder.xml when it sees the file. A top-level path such as "\Inbox"
            ' or "Inbox" gives a parent of "\" or "", which both point at the mailbox directory.
            IO.File.WriteAllText(FolderProperties.GetMailboxFolderPath(sf.Postoffice, sf.Mailbox, Left(sPath, InStrRev(sPath, "\"))) & "\_folder.dty", "")
        End Sub

        Private Shared Function IsPathWithinFolder(ByVal sBaseFolder As String, ByVal sPath As String) As Boolean
            Try
                ' Both paths are made absolute and then end in exactly one separator, so "...\bob"
                ' does not match "...\bobby\". An equal path counts as within.
                Dim sFullBase As String = IO.Path.GetFullPath(sBaseFolder).TrimEnd("\"c, "/"c) + IO.Path.DirectorySeparatorChar
                Dim sFullPath As String = IO.Path.GetFullPath(sPath).TrimEnd("\"c, "/"c) + IO.Path.DirectorySeparatorChar
                ' The comparison ignores case. Any path that GetFullPath rejects falls into the
                ' handler and is treated as outside.
                Return sFullPath.StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Joins two paths with one backslash, converting forward slashes. For example, ("C:\root",
        ''' "/Inbox/Sub") gives "C:\root\Inbox\Sub". An empty p2, or a p2 of just "\", returns p1
        ''' unchanged apart from slash conversion.
        ''' </summary>
        Public Shared Function JoinPath(ByVal p1 As String, ByVal p2 As String) As String
            Dim tmp As String = p1.Replace("/", "\")

            ' Only one leading separator is removed. A p2 such as "\\x" keeps its second
            ' backslash.
            If (p2.StartsWith("\") Or p2.StartsWith("/")) Then
                p2 = p2.Substring(1).Replace("/", "\")
            Else
                p2 = p2.Replace("/", "\")
            End If

            If Not (String.IsNullOrEmpty(p2)) Then
                If Not tmp.EndsWith("\") Then tmp += "\"
                tmp += p2
            End If

            Return tmp
        End Function

        ''' <summary>
        ''' Adds a &lt;folder&gt;&lt;name&gt; entry to the container's _folder.xml. It returns True
        ''' only when a new entry was appended and saved. A name that already exists, compared
        ''' without case, gives False and the file is not saved.
        ''' </summary>
        Public Shared Function AddToIndexFolder(ByVal sContainerFolderPath As String, ByVal FolderName As String) As Boolean
            Dim FolderIndexPath As String = sContainerFolderPath + "\_folder.xml"
            Dim bRet As Boolean = False
            Try
                Dim doc As New System.Xml.XmlDocument
                Dim folderIndex As System.Xml.XmlNode = Nothing
                Dim xml_folder As System.Xml.XmlNode
                Dim xml_name As System.Xml.XmlNode

                ' With no index file yet, a fresh <folderindex> root is created and the new name
                ' becomes its first entry.
                If Not IO.File.Exists(FolderIndexPath) Then
                    xml_folder = doc.CreateNode(Xml.XmlNodeType.Element, "folderindex", Nothing)
                    folderIndex = doc.AppendChild(xml_folder)
                    ' Commit the xml file back to disk
                    bRet = True
                Else
                    doc.XmlResolver = Nothing
                    doc.Load(FolderIndexPath)
                    folderIndex = doc.DocumentElement
                    Dim sLowerName As String = FolderName.ToLowerInvariant
                    bRet = True
                    ' The loop scans every existing name instead of stopping early. Any
                    ' case-insensitive match clears bRet.
                    For Each existingName As System.Xml.XmlNode In folderIndex.SelectNodes("folder/name")
                        If existingName.InnerText.ToLowerInvariant = sLowerName Then bRet = False
                    Next
                End If

                If bRet Then
                    xml_folder = doc.CreateNode(Xml.XmlNodeType.Element, "folder", Nothing)
                    xml_name = doc.CreateNode(Xml.XmlNodeType.Element, "name", Nothing)
                    xml_name.InnerText = FolderName
                    xml_folder.AppendChild(xml_name)
                    folderIndex.AppendChild(xml_folder)

                    ' Commit the xml file back to disk
                    doc.Save(FolderIndexPath)
                End If
            Catch ex As Exception
                ' There is an unknown error in indexing the folder
                bRet = False

                ' On any error the index file is removed. ReIndexFolder then finds it missing and
                ' rebuilds it from the directories on the next read.
                IO.File.Delete(FolderIndexPath)
            End Try

            Return bRet
        End Function

        ''' <summary>
        ''' Rebuilds _folder.xml from the folder's immediate subdirectories when the index is
        ''' missing or a _folder.dty marker exists. The return value says whether a rebuild was
        ''' attempted, not whether the save succeeded.
        ''' </summary>
        Public Shared Function ReIndexFolder(ByVal sFolderPath As String, Optional ByVal bForce As Boolean = False) As Boolean
            Dim FolderIndex As String = sFolderPath + "\_folder.xml"
            Dim DirtyFilePath As String = sFolderPath + "\_folder.dty"

            ' Forcing deletes the current index first, so the check below always finds it missing
            ' and rebuilds.
            If bForce Then
                Try
                    IO.File.Delete(FolderIndex)
                Catch ex As Exception

                End Try
            End If
            Dim bDirtyFileExists As Boolean = IO.File.Exists(DirtyFilePath)
            ' The existence of the dirty marker is read before the rebuild. That lets the method
            ' delete exactly the marker it saw once the new index is saved.
            Dim bRet As Boolean = Not (IO.File.Exists(FolderIndex)) Or bDirtyFileExists

            If bRet Then
                Try
                    Dim doc As New System.Xml.XmlDocument
                    Dim xml_index As System.Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, "folderindex", Nothing)
                    Dim folderIndexNode = doc.AppendChild(xml_index)

                    ' Get the subdirectories of this folder
                    Dim dirs = System.IO.Directory.GetDirectories(sFolderPath, "*", IO.SearchOption.TopDirectoryOnly)
                    Dim xml_folder As Xml.XmlNode
                    Dim xml_name As Xml.XmlNode
                    Dim aDir As String

                    For Each aDir In dirs
                        Dim di As New IO.DirectoryInfo(aDir)
                        xml_folder = doc.CreateNode(Xml.XmlNodeType.Element, "folder", Nothing)
                        xml_name = doc.CreateNode(Xml.XmlNodeType.Element, "name", Nothing)
                        xml_name.InnerText = di.Name
                        xml_folder.AppendChild(xml_name)
                        folderIndexNode.AppendChild(xml_folder)
                    Next

                    ' Commit the xml file back to disk
                    doc.Save(FolderIndex)
                    ' The marker is cleared only after the save succeeds. If the save throws, the
                    ' marker stays and the next call tries again.
                    If bDirtyFileExists Then
                        Try
                            IO.File.Delete(DirtyFilePath)
                        Catch ex As Exception
                            ' This file may already have been deleted in a race condition
                        End Try
                    End If
                Catch ex As Exception
                    ' There is an unknown error in indexing the folder
                End Try
            End If

            Return bRet
        End Function

        ''' <summary>
        ''' Matches the six fixed names, ignoring case, and only when the parent is the mailbox root
        ''' ("", "\" or "/"). For example, ("\", "Inbox") gives True but ("\Inbox", "Drafts") gives
        ''' False.
        ''' </summary>
        Public Shared Function IsSpecialFolder(ByVal RelativeFolderPath As String, ByVal FolderName As String) As Boolean
            If RelativeFolderPath = "" Or RelativeFolderPath = "\" Or RelativeFolderPath = "/" Then ' at root level...
                Select Case FolderName.ToUpperInvariant
                    Case "INBOX"
                        Return True
                    Case "CONTACTS"
                        Return True
                    Case "DELETED ITEMS"
                        Return True
                    Case "SENT ITEMS"
                        Return True
                    Case "DRAFTS"
                        Return True
                    Case "JUNK E-MAIL"
                        Return True
                End Select
            End If

            Return False
        End Function

        ''' <summary>
        ''' Exact, case-sensitive match against three container classes. Any other class, including
        ''' "IPF.Note", or an empty value gives "".
        ''' </summary>
        Public Shared Function GetFlagsFromFolderClass(ByVal sFolderClass As String) As String
            Dim ret = ""
            If Not (String.IsNullOrEmpty(sFolderClass)) Then
                Select Case sFolderClass
                    Case "IPF.Contact"
                        ret = "\Contacts"
                    Case "IPF.Appointment"
                        ret = "\Calendar"
                    Case "IPF.Task"
                        ret = "\Tasks"
                End Select
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Fills FolderDetails, creating it if needed, with the container class and the child count
        ''' taken from the existing _folder.xml. Unlike ListChildren, it does not reindex first. It
        ''' returns False when the index is missing or reading fails, even though some fields may
        ''' already be set.
        ''' </summary>
        Public Shared Function GetFolderDetails(ByRef FolderDetails As FolderProperties, ByVal sRoot As String, ByVal sRelativeFolderPath As String) As Boolean
            Dim bRet As Boolean = True
            Try
                If (FolderDetails Is Nothing) Then
                    FolderDetails = New FolderProperties
                End If

                Dim fullFolderPath = JoinPath(sRoot, sRelativeFolderPath)
                FolderDetails.FolderClass = GetContainerClassFromRelativeFolderPath(sRelativeFolderPath)
                If String.IsNullOrEmpty(FolderDetails.FolderClass) Then
                    ' The options file is only consulted when the path is not one of the
                    ' well-known top-level folders handled by
                    ' GetContainerClassFromRelativeFolderPath.
                    FolderProperties.GetFolderOption(fullFolderPath + "\_options.xml", "container-class", FolderDetails.FolderClass)
                End If
                FolderDetails.RelativePath = sRelativeFolderPath

                Dim FolderIndexFile As String = fullFolderPath + "\_folder.xml"
                If IO.File.Exists(FolderIndexFile) Then
                    Dim xmlFolderIndex As New System.Xml.XmlDocument
                    xmlFolderIndex.XmlResolver = Nothing
                    xmlFolderIndex.Load(FolderIndexFile)
                    Dim folders = xmlFolderIndex.SelectNodes("//folderindex/folder")
                    If Not (folders Is Nothing) Then
                        If folders.Count > 0 Then
                            FolderDetails.HasChildren = True
                            FolderDetails.NumChildren = folders.Count
                        Else
                            FolderDetails.HasChildren = False
                            FolderDetails.NumChildren = 0
                        End If
                    End If

                    bRet = True
                Else
                    bRet = False
                End If
            Catch ex As Exception
                bRet = False
            End Try
            Return bRet
        End Function

        ''' <summary>
        ''' Walks the folder tree depth-first and appends each folder before its descendants. The
        ''' starting folder itself is added only when bIncludeSelf is set, and every recursive call
        ''' sets it. The result is True unless a recursive call returns False, and the value from
        ''' the last child visited overwrites earlier ones.
        ''' </summary>
        Public Shared Function ListChildren(ByRef FolderList As List(Of FolderProperties), ByVal sRoot As String, ByVal sRelativeFolderPath As String, Optional ByVal bIncludeSelf As Boolean = False, Optional ByVal ExcludeSpecialFolders As Boolean = False, Optional Postoffice As String = Nothing, Optional Mailbox As String = Nothing) As Boolean
            Dim bRet As Boolean = True
            Dim fullFolderPath = JoinPath(sRoot, sRelativeFolderPath)

            Dim thisFolder As New FolderProperties With {.RelativePath = sRelativeFolderPath}
            With thisFolder
                .FolderClass = GetContainerClassFromRelativeFolderPath(sRelativeFolderPath)
                If String.IsNullOrEmpty(.FolderClass) Then
                    FolderProperties.GetFolderOption(fullFolderPath + "\_options.xml", "container-class", .FolderClass)
                End If

                If bIncludeSelf Then
                    FolderList.Add(thisFolder)
                End If

                ' Brings _folder.xml up to date, if it is missing or marked dirty, before it is
                ' read. A failure while loading the index below is not caught here and reaches the
                ' caller.
                Dim bFolderReindexed As Boolean = ReIndexFolder(fullFolderPath)

                Dim FolderIndexFile As String = fullFolderPath + "\_folder.xml"

                Dim xmlFolderIndex As New System.Xml.XmlDocument
                Dim bContainsInvalidEntries As Boolean = False
                If IO.File.Exists(FolderIndexFile) Then
                    xmlFolderIndex.XmlResolver = Nothing
                    xmlFolderIndex.Load(FolderIndexFile)
                    Dim folders = xmlFolderIndex.SelectNodes("//folderindex/folder")
                    If Not (folders Is Nothing) Then
                        If folders.Count > 0 Then
                            .HasChildren = True
                            .NumChildren = folders.Count

                            Dim folderNames As New Dictionary(Of String, String)
                            For Each node As Xml.XmlNode In folders
                                Dim sFolderName As String = String.Empty
                                Try
                                    ' An entry without a <name> child makes SelectSingleNode
                                    ' return Nothing. The name becomes Nothing, and using it below
                                    ' throws, so the entry is counted as invalid.
                                    sFolderName = node.SelectSingleNode("name").InnerText
                                Catch ex As Exception
                                    sFolderName = Nothing
                                End Try

                                Try

                                    ' Because IsSpecialFolder only matches at the mailbox root,
                                    ' exclusion skips the standard folders at the top level and
                                    ' never below it.
                                    If Not (ExcludeSpecialFolders) OrElse (ExcludeSpecialFolders And Not (IsSpecialFolder(sRelativeFolderPath, sFolderName))) Then
                                        ' Adding to the dictionary throws on a duplicate name
                                        ' compared without case. The catch below then flags the
                                        ' index as invalid, and the rebuild after the loop leaves
                                        ' one entry per directory.
                                        folderNames.Add(sFolderName.ToLowerInvariant, sFolderName)
                                        If Not (String.IsNullOrEmpty(sFolderName)) Then
                                            Dim subFolderRelativePath As String = JoinPath(sRelativeFolderPath, sFolderName)
                                            ' An index entry with no matching directory is skipped
                                            ' and triggers a forced rebuild after the loop, so
                                            ' stale names drop out of the next listing.
                                            If System.IO.Directory.Exists(JoinPath(sRoot, subFolderRelativePath)) Then
                                                bRet = ListChildren(FolderList, sRoot, subFolderRelativePath, True, ExcludeSpecialFolders, Postoffice, Mailbox)
                                            Else
                                                bContainsInvalidEntries = True
                                            End If

                                        End If
                                    End If

                                Catch ex As Exception
                                    bContainsInvalidEntries = True
                                End Try
                            Next

                        End If

                        ' The forced rebuild affects later calls. The list produced by this call
                        ' has already been built from the old index.
                        If bContainsInvalidEntries Then
                            ReIndexFolder(fullFolderPath, True)
                        End If
                    End If
                End If

                .HasNextSibling = False
            End With
            Return bRet
        End Function

        ''' <summary>
        ''' Deletes a file or directory tree depth-first and keeps going past failures. With
        ''' DeleteContentOnly, only the top directory is kept, because every child is deleted
        ''' entirely by the recursive call.
        ''' </summary>
        Private Shared Function DeleteFileSystemInfo(ByVal fsi As System.IO.FileSystemInfo, Optional ByVal DeleteContentOnly As Boolean = False) As Boolean
            Dim bRet As Boolean = True

            ' Clearing the attributes, such as read-only, lets Delete succeed. An exception from
            ' this line is not caught here.
            fsi.Attributes = IO.FileAttributes.Normal

            Dim di As IO.DirectoryInfo = TryCast(fsi, IO.DirectoryInfo)
            If Not (di Is Nothing) Then
                ' Only exceptions count as failures in this loop. A child that cannot be removed
                ' also makes this directory's own Delete throw later, which marks the result
                ' False.
                For Each subFSI In di.GetFileSystemInfos
                    Try
                        DeleteFileSystemInfo(subFSI)
                    Catch ex As Exception
                        bRet = False
                    End Try
                Next
            End If

            If Not DeleteContentOnly Then
                Try
                    fsi.Delete()
                Catch ex As Exception
                    bRet = False
                End Try
            End If

            Return bRet
        End Function

        ''' <summary>
        ''' Maps the standard top-level folder names, ignoring case and leading slashes, to a
        ''' container class. Nested paths such as "\Inbox\Sub" and trailing slashes give "".
        ''' </summary>
        Public Shared Function GetContainerClassFromRelativeFolderPath(ByVal sRelativeFolderPath As String) As String
            Dim ret = String.Empty

            Dim TrimPath = sRelativeFolderPath.TrimStart(New Char() {"\"c, "/"c})
            Select Case TrimPath.ToLowerInvariant
                ' The mail folders share the default message class.
                Case "inbox", "drafts", "deleted items", "sent items", "junk e-mail"
                    ' default...
                    ret = "IPF.Note"
                Case "calendar"
                    ret = "IPF.Appointment"
                Case "contacts"
                    ret = "IPF.Contact"
                Case "tasks"
                    ret = "IPF.Task"
                Case "notes"
                    ret = "IPF.StickyNote"
                Case Else
                    ret = ""
            End Select

            Return ret
        End Function

        ''' <summary>
        ''' Tries the well-known name mapping first and falls back to the folder's _options.xml. A
        ''' null or empty path, or any error, gives "".
        ''' </summary>
        Public Shared Function GetContainerClassFromRelativeFolderPath(ByVal sRelativeFolderPath As String, ByVal sPostoffice As String, ByVal sMailbox As String) As String
            Dim ret = ""

            Try
                If Not (String.IsNullOrEmpty(sRelativeFolderPath)) Then
                    Dim TrimPath = sRelativeFolderPath.TrimStart(New Char() {"\"c, "/"c})

                    ret = GetContainerClassFromRelativeFolderPath(sRelativeFolderPath)

                    If String.IsNullOrEmpty(ret) Then
                        FolderProperties.GetFolderOption(sPostoffice, sMailbox, sRelativeFolderPath, "container-class", ret)
                    End If
                End If
            Catch ex As Exception
                ret = ""
            End Try

            Return ret
        End Function

        ''' <summary>
        ''' The relative path is appended directly, so it must start with a backslash. For example,
        ''' "\Inbox" gives "...\MAILROOT\bob\Inbox".
        ''' </summary>
        Public Shared Function FolderExists(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String) As Boolean
            Dim sMailboxRoot As String = Common.GetPostofficeRoot(Postoffice) + "\MAILROOT\" + UserName
            ' DirectoryInfo resolves "..", and the containment check makes anything outside the
            ' mailbox report False instead of being probed.
            Dim fsFolderToCheck As New IO.DirectoryInfo(sMailboxRoot + RelativeFolderPath)
            If Not IsPathWithinFolder(sMailboxRoot, fsFolderToCheck.FullName) Then
                Return False
            End If
            Return fsFolderToCheck.Exists
        End Function

        ''' <summary>
        ''' Removes everything inside the folder but keeps the folder itself. The relative path
        ''' needs a leading backslash, just as in FolderExists.
        ''' </summary>
        Public Shared Function EmptyFolder(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String) As Boolean
            Dim sMailboxRoot As String = Common.GetPostofficeRoot(Postoffice) + "\MAILROOT\" + UserName
            Dim dirFolder As New IO.DirectoryInfo(sMailboxRoot + RelativeFolderPath)
            Dim bRet As Boolean = True

            If Not IsPathWithinFolder(sMailboxRoot, dirFolder.FullName) Then
                Return False
            End If

            Try
                ' Errors raised before the per-item handlers, such as when the attributes cannot
                ' be set, are mapped to False here.
                bRet = DeleteFileSystemInfo(dirFolder, True)
            Catch ex As Exception
                bRet = False
            End Try

            Return bRet
        End Function

        ''' <summary>
        ''' Rewrites a "$public" prefix, checked without case after slashes become backslashes, to
        ''' "PUBLIC". For example, "$public/Shared" gives "\PUBLIC\Shared", or "PUBLIC\Shared"
        ''' without the leading slash. Other paths only have their slashes converted.
        ''' </summary>
        Public Shared Function NormaliseSpecialPath(ByVal sPath As String, Optional ByVal bLeadingSlash As Boolean = True) As String
            sPath = sPath.Replace("/", "\")

            If sPath.ToLowerInvariant.StartsWith("$public") Then
                ' The seven characters of "$public" are cut off, and whatever follows, including
                ' its separator, is kept.
                Return IIf(bLeadingSlash, "\", "") & "PUBLIC" & sPath.Substring(7)
            End If

            Return sPath
        End Function

        ''' <summary>
        ''' Removes a mailbox folder and its content. It refuses the root and the system folders
        ''' matched by IsSystemRelativePath, and returns True only when StoreFolderRemove reports 1.
        ''' </summary>
        Public Shared Function DeleteFolder(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String) As Boolean
            Dim iSC As Integer = 0
            Dim sf As modStore.ISTOREFOLDERTYPE

            ' Paths with extended characters are replaced by the result of
            ' modStore.GetShortRelativePath before being used on disk.
            If PriraTo.TransferEncoding.HasExtendedChars(RelativeFolderPath) Then
                RelativeFolderPath = modStore.GetShortRelativePath(Postoffice, UserName, RelativeFolderPath)
            End If

            sf.FolderName = ""
            sf.Mailbox = UserName
            sf.Postoffice = Postoffice
            sf.RelativeFolderPath = RelativeFolderPath

            Try
                ' For a system path, iSC stays 0 and the method returns False without touching the
                ' disk.
                If Not IsSystemRelativePath(RelativeFolderPath) Then
                    RelativeFolderPath = NormaliseSpecialPath(RelativeFolderPath)
                    iSC = StoreFolderRemove(sf)
                End If
                If (iSC = 1) Then
                    modStore.MakeMailboxFoldersDirty(Postoffice, UserName, Password)
                    Return True
                End If
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Only these exact forms count, ignoring case: "\", "\inbox", "\drafts" and "\sent items".
        ''' Forms such as "inbox" without the leading backslash or "\inbox\" do not match.
        ''' </summary>
        Private Shared Function IsSystemRelativePath(ByVal RelativeFolderPath As String) As Boolean
            If RelativeFolderPath = "\" Then
                Return True
            End If

            Dim sLowerPath As String = RelativeFolderPath.ToLowerInvariant
            ' Deleted Items and the other standard folders are not in this list, so they can still
            ' be moved, renamed or deleted.
            Return sLowerPath = "\inbox" OrElse sLowerPath = "\drafts" OrElse sLowerPath = "\sent items"
        End Function

        ''' <summary>
        ''' Moves a folder to another path in the same mailbox. A system source path skips all work
        ''' and returns the default False.
        ''' </summary>
        Public Shared Function MoveFolder(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal SourceFolderPath As String, ByVal TargetFolderPath As String) As Boolean
            Dim iSC As Integer = 0

            If PriraTo.TransferEncoding.HasExtendedChars(SourceFolderPath) Then
                SourceFolderPath = modStore.GetShortRelativePath(Postoffice, UserName, SourceFolderPath)
            End If

            If PriraTo.TransferEncoding.HasExtendedChars(TargetFolderPath) Then
                TargetFolderPath = modStore.GetShortRelativePath(Postoffice, UserName, TargetFolderPath)
            End If

            Try
                If Not IsSystemRelativePath(SourceFolderPath) Then
                    Dim sfSource As modStore.ISTOREFOLDERTYPE
                    sfSource.FolderName = ""
                    sfSource.Mailbox = UserName
                    sfSource.Postoffice = Postoffice
                    sfSource.RelativeFolderPath = SourceFolderPath

                    Dim sfTarget As modStore.ISTOREFOLDERTYPE
                    sfTarget.FolderName = ""
                    sfTarget.Mailbox = UserName
                    sfTarget.Postoffice = Postoffice
                    sfTarget.RelativeFolderPath = TargetFolderPath

                    iSC = StoreFolderEdit(sfSource, sfTarget)
                    ' The function's own return variable is passed by reference, so the helper
                    ' both sets the result and marks the mailbox folders dirty. This happens even
                    ' when the move failed.
                    MakeMailboxFoldersDirtyAndReturn(iSC, Postoffice, UserName, Password, MoveFolder)
                End If
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Any nonzero store result counts as success.
        ''' </summary>
        Private Shared Sub MakeMailboxFoldersDirtyAndReturn(ByVal iSC As Integer, ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByRef bResult As Boolean)
            bResult = Not (iSC = 0)
            modStore.MakeMailboxFoldersDirty(Postoffice, UserName, Password)
        End Sub

        ''' <summary>
        ''' Renames by moving the folder to a sibling path. For example, "\Inbox\Old" with "New"
        ''' becomes "\Inbox\New". A system path returns the default False.
        ''' </summary>
        Public Shared Function RenameFolder(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String, ByVal NewFolderName As String) As Boolean
            Dim iSC As Integer = 0
            RelativeFolderPath = NormaliseSpecialPath(RelativeFolderPath)
            ' The parent keeps its trailing backslash, so joining it to the new name needs no
            ' separator. A path with no backslash gives an empty parent, which leaves the renamed
            ' folder at the mailbox root.
            Dim idx = InStrRev(RelativeFolderPath, "\")
            Dim sParentFolder = Left(RelativeFolderPath, idx)

            If PriraTo.TransferEncoding.HasExtendedChars(RelativeFolderPath) Then
                RelativeFolderPath = modStore.GetShortRelativePath(Postoffice, UserName, RelativeFolderPath)
            End If
            If PriraTo.TransferEncoding.HasExtendedChars(sParentFolder) Then
                sParentFolder = modStore.GetShortRelativePath(Postoffice, UserName, sParentFolder)
            End If

            If PriraTo.TransferEncoding.HasExtendedChars(NewFolderName) Then
                NewFolderName = modStore.GetShortRelativePath(Postoffice, UserName, NewFolderName)
            End If

            Try
                If Not IsSystemRelativePath(RelativeFolderPath) Then
                    Dim sfSource As modStore.ISTOREFOLDERTYPE
                    sfSource.FolderName = ""
                    sfSource.Mailbox = UserName
                    sfSource.Postoffice = Postoffice
                    sfSource.RelativeFolderPath = RelativeFolderPath

                    Dim sfTarget As modStore.ISTOREFOLDERTYPE
                    sfTarget.FolderName = ""
                    sfTarget.Mailbox = UserName
                    sfTarget.Postoffice = Postoffice
                    ' The parent and the new name are each converted for extended characters
                    ' separately before being joined here.
                    sfTarget.RelativeFolderPath = sParentFolder + NewFolderName

                    iSC = StoreFolderEdit(sfSource, sfTarget)
                    If (iSC = 1) Then
                        modStore.MakeMailboxFoldersDirty(Postoffice, UserName, Password)
                        Return True
                    End If

                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Joins with at most one separator between the parts, using "/" when neither part has one.
        ''' For example, ("\Inbox", "Sub") gives "\Inbox/Sub", and ("\", "/Sub") gives "\Sub".
        ''' GetMailboxFolderPath later turns "/" into "\".
        ''' </summary>
        Public Shared Function AppendRelativePath(ByVal sRoot As String, ByVal sSegment As String) As String
            If (sRoot.EndsWith("/") Or sRoot.EndsWith("\")) Then
                If (sSegment.StartsWith("\") Or sSegment.StartsWith("/")) Then
                    Return sRoot + sSegment.Substring(1)
                End If

                Return sRoot + sSegment
            End If

            If (sSegment.StartsWith("\") Or sSegment.StartsWith("/")) Then
                Return sRoot + sSegment
            End If

            Return sRoot + "/" + sSegment
        End Function

        ''' <summary>
        ''' A case-insensitive substring test. Because plain "public" is among the markers, any path
        ''' containing that text anywhere returns True. A null path gives False.
        ''' </summary>
        Public Shared Function IsNotMailRootFolder(ByVal ParentRelativeFolderPath As String) As Boolean
            Dim ret As Boolean
            Try
                Dim sParentFolder As String = ParentRelativeFolderPath.ToLowerInvariant
                ret = sParentFolder.Contains("$fileroot") Or sParentFolder.Contains("$public") Or sParentFolder.Contains("public$") Or sParentFolder.Contains("public") Or sParentFolder.Contains("$vcfroot")
            Catch ex As Exception
                ret = False
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Creates a subfolder and records a non-default container class. Paths inside the mailbox
        ''' tree become directories on disk, while paths with the listed markers go through the
        ''' native StoreFolderAdd. It returns True only when creation reports success.
        ''' </summary>
        Public Shared Function CreateFolder(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal ParentRelativeFolderPath As String, ByVal sFolderName As String, Optional ByVal FolderClass As String = "IPF.Note") As Boolean
            Dim iSC As Integer = 0
            Dim sfFolder As modStore.ISTOREFOLDERTYPE
            Dim NewFolderName As String = sFolderName

            If PriraTo.TransferEncoding.HasExtendedChars(ParentRelativeFolderPath) Then
                ParentRelativeFolderPath = modStore.GetShortRelativePath(Postoffice, UserName, ParentRelativeFolderPath)
            End If

            If PriraTo.TransferEncoding.HasExtendedChars(NewFolderName) Then
                NewFolderName = modStore.GetShortRelativePath(Postoffice, UserName, NewFolderName)
            End If

            ParentRelativeFolderPath = NormaliseSpecialPath(ParentRelativeFolderPath)

            ' Names of two or more characters that start or end with ".." are refused. For
            ' example, "..x" and "a.." fail, while "a.b" and "." pass.
            If NewFolderName.Length > 1 AndAlso (Mid(NewFolderName, 1, 2) = ".." Or Mid(NewFolderName, Len(NewFolderName) - 1) = "..") Then
                ' Ensure that we don't create folders like
                ' In Win2k3 Server, folder names like '..' are not permitted
                Return False
            End If

            Try
                Dim bNotMailRoot As Boolean = IsNotMailRootFolder(ParentRelativeFolderPath)
                ' The mailbox branch handles any parent path for which IsNotMailRootFolder is
                ' False.
                If Not bNotMailRoot Then
                    Dim sFileSystemPath As String = FolderProperties.GetMailboxFolderPath(Postoffice, UserName, ParentRelativeFolderPath)
                    Dim sMailboxPath As String = FolderProperties.GetMailboxFolderPath(Postoffice, UserName, "")
                    ' Both the parent and the new folder must resolve inside the mailbox. A name
                    ' containing "..\" segments that escape the mailbox is rejected here.
                    If Not (IsPathWithinFolder(sMailboxPath, sFileSystemPath) AndAlso IsPathWithinFolder(sMailboxPath, sFileSystemPath + "\" + NewFolderName)) Then
                        Return False
                    End If
                    Try
                        IO.Directory.CreateDirectory(sFileSystemPath + "\" + NewFolderName)
                        ' The new name is recorded in the parent's _folder.xml, so listings see it
                        ' without waiting for a reindex.
                        If AddToIndexFolder(sFileSystemPath, NewFolderName) Then
                            ' For folders below the top level, the mailbox root's _folder.xml gets
                            ' a new write time so that changes anywhere in the tree show up on the
                            ' root index's timestamp.
                            If Not (ParentRelativeFolderPath = "\") Then
                                IO.File.SetLastWriteTime(FolderProperties.GetMailboxFolderPath(Postoffice, UserName, "") + "\_folder.xml", DateAndTime.Now)
                            End If
                        End If
                        ' Success rests on the directory being created. A false result from the
                        ' index update does not change it.
                        iSC = 1
                    Catch exc As Exception
                        iSC = 0
                    End Try
                Else
                    sfFolder.FolderName = NewFolderName
                    sfFolder.Mailbox = UserName
                    sfFolder.Postoffice = Postoffice
                    sfFolder.RelativeFolderPath = ParentRelativeFolderPath

                    ' Folders under the special roots are created by the native store routine,
                    ' which receives the parent path and the new name separately.
                    iSC = StoreFolderAdd(sfFolder)
                End If

                If iSC = 1 Then
                    ' Set the folder class on the folder
                    If (Not (FolderClass Is Nothing)) AndAlso FolderClass.ToLowerInvariant <> "ipf.note" Then
                        FolderProperties.SetFolderOption(Postoffice, UserName, AppendRelativePath(ParentRelativeFolderPath, NewFolderName), "container-class", FolderClass)
                    End If

                    CreateFolder = True
                    modStore.MakeMailboxFoldersDirty(Postoffice, UserName, Password)
                Else
                    CreateFolder = False
                End If
            Catch ex As Exception
                CreateFolder = False
            End Try
        End Function

        ''' <summary>
        ''' Returns the cached root once it is set. After that the Postoffice argument is ignored,
        ''' so one instance serves a single postoffice.
        ''' </summary>
        Private Function GetPostofficeRootPath(ByVal Postoffice As String) As String
            If Len(PostofficeRootPath) > 0 Then
                Return PostofficeRootPath
            End If
            PostofficeRootPath = Common.GetPostofficeRoot(Postoffice)
            Return PostofficeRootPath
        End Function

        ''' <summary>
        ''' Passes straight through to modStore.UpdateIndexCache. The protocol defaults to
        ''' "WEBMAIL".
        ''' </summary>
        Public Shared Sub UpdateIndexCache(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String, ByVal Mode As String, ByVal sName As String, ByVal sData As String, Optional ByVal Protocol As String = "WEBMAIL")
            modStore.UpdateIndexCache(Postoffice, UserName, Password, RelativeFolderPath, Mode, sName, sData, Protocol)
        End Sub


    End Class
End Namespace
