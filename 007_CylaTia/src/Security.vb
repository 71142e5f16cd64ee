' Manages sharing permissions, shared-folder lists and the current user's connections for a mail
' store that is kept as XML files on disk. URI helpers split strings shaped like
' "SF:POSTOFFICE/MAILBOX/resource", and the path helpers map them under the postoffice root's
' MAILROOT or FILEROOT folder, throwing when the resolved path leaves that folder. Each grant is
' stored twice: in an _Access.XML inside the shared folder, listing USER and ACL, and in a
' per-user file under the Security folder, listing URI and ACL. SetAccess, RemoveAccess and
' RemoveShare keep these two records in step, and the listing methods read the per-user side.
' CurrentUser and CurrentPostoffice must be set before almost any call, and the postoffice root
' path is cached on first use.
Imports PriraTo.FileFolderCode.Access
Imports PriraTo.FileFolderCode
Imports PriraTo.FileFolderCode.Shared
Imports PriraTo.modStrings
Imports CylaTia.Administration
Imports CylaTia.Folders
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml

Public Class Security

    ''' <summary>
    ''' Mailbox name of the acting user. Together with CurrentPostoffice it chooses which
    ''' _Connections.XML, _Shares.xml and Security folder are used, and most methods call string
    ''' methods on it without a Nothing check.
    ''' </summary>
    Public CurrentUser As String
    Public CurrentPostoffice As String

    ''' <summary>
    ''' Filled by GetPostofficeRootPath on its first non-empty lookup; from then on that value is
    ''' returned for every later call on this instance, whatever postoffice is passed.
    ''' </summary>
    Private PostofficeRootPath As String


    ''' <summary>
    ''' Splits on "/" and takes the first segment, dropping any scheme prefix before a colon.
    ''' Example: "SF:PO1/BOB/Inbox" splits into ["SF:PO1","BOB","Inbox"], the first part "SF:PO1"
    ''' splits on ":" and "PO1" is returned.
    ''' </summary>
    Public Shared Function GetPostofficeFromURI(ByVal URI As String) As String
        Dim iLoc As Integer
        Dim sPostoffice As String
        Dim sNoPrefix As String
        Dim sArray() As String
        Dim i As Long
        Dim iNextSlash As Long

        'remove prefix
        sArray = Split(URI, "/")
        ' Fewer than three '/'-separated parts do not match the postoffice/mailbox/resource shape,
        ' so "" is returned. "SF:PO1/BOB" gives "", and callers such as UserHasAccess then fall
        ' back to CurrentPostoffice.
        If UBound(sArray) > 1 Then
            sNoPrefix = sArray(0)
            sArray = Split(sNoPrefix, ":")
            ' With no colon the whole first segment is the postoffice. With a colon only the text
            ' between the first and second colons is kept.
            If UBound(sArray) > 0 Then
                GetPostofficeFromURI = sArray(1)
            Else
                GetPostofficeFromURI = sNoPrefix
            End If
        Else
            GetPostofficeFromURI = ""
        End If
    End Function

    ''' <summary>
    ''' Returns the second '/'-separated segment, which is the mailbox in
    ''' "SF:POSTOFFICE/MAILBOX/resource". An empty URI, or one with no colon anywhere, gives "".
    ''' </summary>
    Public Shared Function GetMailboxFromURI(ByVal URI As String) As String
        Dim sNoPostoffice As String, iPostofficeDelimeter As Long

        If String.IsNullOrEmpty(URI) Then Return ""
        If Not URI.Contains(":") Then Return ""

        Dim sArray, sInner, sMBandRes As String()
        Dim sMailbox As String

        ' Backslashes are turned into slashes first, so "SF:PO1\BOB\Inbox" splits the same way as
        ' its forward-slash form.
        URI = Replace(URI, "\", "/")

        sArray = Split(URI, "/")

        sMailbox = ""

        ' At least three parts are required. "SF:PO1/BOB" gives "", but "SF:PO1/BOB/" gives "BOB"
        ' because the trailing slash produces an empty third part.
        If UBound(sArray) > 1 Then
            sMailbox = sArray(1)
        End If

        Return sMailbox
    End Function

    ''' <summary>
    ''' Returns everything after the second slash as a path that starts with "/". A URI with fewer
    ''' than two slashes gives "".
    ''' </summary>
    Public Shared Function GetResourceFromURI(ByVal URI As String) As String
        Dim iLoc, iNumSlashes As Integer
        'request could be
        ' //POSTOFFICE/MAILBOX/PATH/FILE.ext
        ' //POSTOFFICE/PATH/FILE.ext

        'so get the path from this
        ' //POSTOFFICE/MAILBOX/   ->> gets chopped off from above as mailbox

        ' /PATH/FILE.ext

        URI = Replace(URI, "\", "/")

        GetResourceFromURI = ""
        iLoc = 0
        iNumSlashes = 0

        ' InStr is 1-based and returns 0 when nothing is found. The loop stops at the second slash
        ' or when the slashes run out, and iLoc is left on that second slash.
        Do
            iLoc = InStr(iLoc + 1, URI, "/")
            If iLoc <> 0 Then iNumSlashes = iNumSlashes + 1
        Loop Until iNumSlashes >= 2 Or iLoc = 0

        ' Example: in "SF:PO1/BOB/Inbox/Sub" the second slash follows "BOB", so Mid gives
        ' "Inbox/Sub" and the result is "/Inbox/Sub".
        If iNumSlashes = 2 Then
            GetResourceFromURI = Mid(URI, iLoc + 1)
            GetResourceFromURI = Replace(GetResourceFromURI, "\", "/")
            ' A URI that ends right after the mailbox, such as "SF:PO1/BOB/", yields "" at this
            ' point and is returned as "/". The resource listing treats that value as the whole
            ' mailbox.
            If Left(GetResourceFromURI, 1) <> "/" Then
                GetResourceFromURI = "/" & GetResourceFromURI
            End If
        End If
    End Function


    ''' <summary>
    ''' Reads one _Access.XML and returns the stronger of the user's own ACL and an everyone ACL:
    ''' "F", "R" or "". A missing file, an unreadable file or any exception gives "". Other ACL
    ''' values are never returned.
    ''' </summary>
    Private Function GetUserAccessFromFile(ByVal FilePath As String, ByVal sUser As String) As String
        Dim xmlIn As XmlDocument
        Dim xNode As XmlNode
        Dim sAccess As String, sEveryoneAccess As String
        Dim sFilePath As String
        Dim sGroupAccess As String
        Dim sGroup As String
        xmlIn = New Xml.XmlDocument
        sAccess = ""
        sEveryoneAccess = ""
        Try
            ' Locate Security file
            ' Get Group Membership for that user (if pertinent)

            If System.IO.File.Exists(FilePath) Then
                ' have a look for (a) user level access
                ' (b) group access, and (c) Everyone access

                ' optimisation is to get all 3 at once and then work out which permissions apply
                xmlIn.Load(FilePath)
                ' The user entry is found by exact text match on the USER attribute. GetUserAccess
                ' passes "POSTOFFICE/USER" in upper case, which is also how SetAccess stores it.
                xNode = xmlIn.SelectSingleNode("//LIST/ITEM[@USER='" & sUser & "']/ACL") ' user
                If Not xNode Is Nothing Then sAccess = xNode.InnerText

                xNode = xmlIn.SelectSingleNode("//LIST/ITEM[@USER='{$EVERYONE}']/ACL") ' everyone

                ' Only when there is no plain {$EVERYONE} entry does the lookup try an entry of
                ' the form "<item>/{$EVERYONE}", where the item comes from the user name through
                ' GetListItem. If that item is empty or equals the whole user name, no second
                ' lookup is made.
                If xNode Is Nothing Then
                    ' if we are here and not successful then we look for access on parent folders
                    Dim iAclCursor As Integer = 1
                    sGroup = GetListItem(sUser, "/", iAclCursor)
                    If sGroup.Length > 0 AndAlso Not sGroup.Equals(sUser) Then
                        xNode = xmlIn.SelectSingleNode("//LIST/ITEM[@USER='" & sGroup & "/{$EVERYONE}']/ACL") ' no sub -folders
                    End If
                End If
                If Not xNode Is Nothing Then sEveryoneAccess = xNode.InnerText

                ' Chose which one is 'first'

                If sAccess = "F" Or sEveryoneAccess = "F" Then
                    GetUserAccessFromFile = "F"
                    Exit Function
                ElseIf sAccess = "R" Or sEveryoneAccess = "R" Then
                    GetUserAccessFromFile = "R"
                    Exit Function
                End If
                GetUserAccessFromFile = ""
                Exit Function
            End If
            GetUserAccessFromFile = ""
        Catch ex As Exception
            ' A malformed XML file or a failed XPath query falls through to no access instead of
            ' raising.
            GetUserAccessFromFile = ""
        End Try
    End Function

    ''' <summary>
    ''' Decides whether the current user may reach the URI at the requested level. An empty URI, or
    ''' a URI that names the current user's own mailbox and postoffice (compared without case),
    ''' always gives True.
    ''' </summary>
    Public Function UserHasAccess(ByVal User As String, ByVal URI As String, Optional ByVal RequestedAccess As String = "R") As Boolean

        Dim sThisUser As String, sThatUser As String
        Dim sThisPostoffice As String, sThatPostoffice As String

        sThisUser = Me.CurrentPostoffice.ToUpperInvariant & "/" & Me.CurrentUser.ToUpperInvariant
        sThatUser = Security.GetMailboxFromURI(URI)
        sThatPostoffice = Security.GetPostofficeFromURI(URI)

        ' When the URI names no mailbox or postoffice, the current ones are assumed. A URI with no
        ' mailbox part therefore counts as the user's own.
        If String.IsNullOrEmpty(sThatUser) Then sThatUser = Me.CurrentUser
        If String.IsNullOrEmpty(sThatPostoffice) Then sThatPostoffice = Me.CurrentPostoffice

        If String.IsNullOrEmpty(URI) Then
            UserHasAccess = True
            Exit Function
        End If

        ' Normally we would get whether this is is calling their own shared folder
        If sThatUser.ToLowerInvariant = Me.CurrentUser.ToLowerInvariant AndAlso sThatPostoffice.ToLowerInvariant = Me.CurrentPostoffice.ToLowerInvariant Then
            UserHasAccess = True
            Return True
        End If

        Dim sTargetAccess As String

        ' For another user's mailbox the answer comes from GetUserAccess. "F" satisfies any
        ' request, while any other grant must equal RequestedAccess exactly. Example: a grant of
        ' "R" satisfies the default "R" but not "F", and a lower-case "r" request only matches an
        ' "F" grant.
        sTargetAccess = GetUserAccess(URI)

        ' And then we would get the access that the shared folder allows
        UserHasAccess = (sTargetAccess = "F" Or sTargetAccess = RequestedAccess)
        Exit Function
    End Function

    ''' <summary>
    ''' Builds the "POSTOFFICE/USER" form of the current user in upper case and hands the check to
    ''' UserHasAccess.
    ''' </summary>
    Public Function HasAccess(ByVal URI As String, Optional ByVal RequestedAccess As String = "R") As Boolean
        Dim sUser As String
        Dim sPostOffice As String

        sUser = Me.CurrentPostoffice.ToUpperInvariant & "/" & Me.CurrentUser.ToUpperInvariant

        HasAccess = UserHasAccess(sUser, URI, RequestedAccess)
        Exit Function

    End Function



    ''' <summary>
    ''' Looks up the stored DESCRIPTION for a URI in the current user's _Connections.XML. If the
    ''' file cannot be loaded or has no matching CONNECTION, the URI itself is returned as its
    ''' description.
    ''' </summary>
    Public Function GetDescriptionFromURI(ByVal URI As String) As String
        Dim xmlDoc As XmlDocument = New XmlDocument, sConnectionsFile As String

        ' 30/06/10 - remove reference to CMS , was causing ME-12071 and ME-12073
        sConnectionsFile = GetPostofficeRootPath(Me.CurrentPostoffice) & "\MAILROOT\" & Me.CurrentUser & "\_Connections.XML"
        Dim xmlNode As XmlNode

        Try
            xmlDoc.Load(sConnectionsFile)
            ' The match is on the CONNECTION's URI child element, and the URI goes through
            ' FixXPath before it is placed in the expression.
            xmlNode = xmlDoc.SelectSingleNode("//CONNECTIONS/CONNECTION[URI=" & FixXPath(URI) & "]/DESCRIPTION")
            If Not xmlNode Is Nothing Then
                GetDescriptionFromURI = xmlNode.InnerText
                Exit Function
            End If
            GetDescriptionFromURI = URI
        Catch ex As Exception
            GetDescriptionFromURI = URI
        End Try
    End Function

    ''' <summary>
    ''' Deletes the _Access.XML of the folder the URI points to, which drops every grant on it at
    ''' once. The per-user Security files are not touched here.
    ''' </summary>
    Public Function ClearAccess(ByVal URI As String) As Boolean
        Dim sUser As String, sAccessFile As String
        Dim sMailbox As String

        sMailbox = Security.GetMailboxFromURI(URI)

        ' The ArgumentException that GetStorePathFromURI raises for a path outside the store is
        ' thrown outside the Try and reaches the caller. A failed delete is ignored, and True is
        ' still returned.
        sAccessFile = GetStorePathFromURI(URI, sMailbox) & "\_Access.XML"

        Try
            File.Delete(sAccessFile)
        Catch ex As Exception

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Removes one user's grant from the folder's _Access.XML and then from that user's Security
    ''' file through RevokeAccess. It returns False, with nothing changed, when the user is empty,
    ''' the access file cannot be loaded or no entry matches.
    ''' </summary>
    Public Function RemoveAccess(ByVal URI As String, ByVal User As String) As Boolean
        Dim sMailbox As String, sUser As String
        Dim sResource As String
        Dim sAccessFile As String
        Dim sDisplayName As String
        Dim xmlNode As XmlNode, xmlDoc As XmlDocument
        ' An empty user exits here with the Boolean default, False.
        If Not Len(User) > 0 Then Exit Function
        sUser = User.ToUpperInvariant

        sMailbox = Security.GetMailboxFromURI(URI)
        sResource = Security.GetResourceFromURI(URI)
        xmlDoc = New XmlDocument


        sAccessFile = GetStorePathFromURI(URI, sMailbox) & "\_Access.XML"
        ' A missing or unreadable access file means there is nothing to remove.
        Try
            xmlDoc.Load(sAccessFile)
        Catch ex As Exception
            RemoveAccess = False
            Exit Function
        End Try
        Try

            'everyone is stored as @USER={$EVERYONE}

            xmlNode = xmlDoc.SelectSingleNode("//LIST/ITEM[translate(@USER,'abcdefghijklmnopqrstuvwxyz', 'ABCDEFGHIJKLMNOPQRSTUVWXYZ')='" & sUser.ToUpper & "']")

            ' The lookup above upper-cases the stored USER values with translate (ASCII letters
            ' only), so an entry written in mixed case still matches the upper-cased user. Only
            ' the first matching ITEM is removed.
            If xmlNode Is Nothing Then
                RemoveAccess = False
                Exit Function
            End If
            xmlDoc.DocumentElement.RemoveChild(xmlNode)
            ' When the last ITEM is gone, the file is deleted instead of being saved as an empty
            ' LIST. A failed delete is ignored.
            If xmlDoc.DocumentElement.ChildNodes.Count > 0 Then
                xmlDoc.Save(sAccessFile)
            Else
                Try
                    System.IO.File.Delete(sAccessFile)
                Catch ex As Exception

                End Try
            End If

            'Also, revoke access in the user portions of the files
            RevokeAccess(sUser, URI)
            ' Reaching here means the access file was updated. What RevokeAccess found in the
            ' user's Security file does not change this result.
            RemoveAccess = True
        Catch ex As Exception
            RemoveAccess = False
        End Try
    End Function

    ''' <summary>
    ''' Builds the path "&lt;mail config
    ''' dir&gt;\Postoffices\&lt;CurrentPostoffice&gt;\Security\&lt;name&gt;.xml" and creates each
    ''' folder level on the way. The postoffice folder always comes from CurrentPostoffice, never
    ''' from the user string.
    ''' </summary>
    Private Function GetSecurityRoot(ByVal User As String) As String
        Dim sRoot As String
        Dim sThisPostoffice As String

        sRoot = Common.GetMailConfigDirectory("")
        sRoot = sRoot & "\Postoffices"
        Try
            ' Errors from MakeDir are swallowed at every level. A folder that could not be made
            ' shows up later as a load or save failure in the caller.
            Common.MakeDir(sRoot)
        Catch ex As Exception
            'Eat error
        End Try

        'Postoffice List
        sRoot = sRoot & "\" & Me.CurrentPostoffice
        Try
            Common.MakeDir(sRoot)
        Catch ex As Exception
            'Eat error
        End Try


        'AdminDirectory
        sRoot = sRoot & "\Security"
        Try
            Common.MakeDir(sRoot)
        Catch ex As Exception
            'Eat error
        End Try

        'If the user contains "/" it is a group.
        'Else -> we call it a user
        If InStr(1, User, "/") Then
            ' InStr returns a position, and any non-zero position counts as True. A name
            ' containing "/", such as "PO1/BOB", uses the item GetListItem returns at index 2 as
            ' the file name. A plain name such as "{$EVERYONE}" gives "{$EVERYONE}.xml".
            GetSecurityRoot = sRoot & "\" & GetListItem(User, "/", 2) & ".xml"
        Else
            GetSecurityRoot = sRoot & "\" & User & ".xml"
        End If

    End Function

    ''' <summary>
    ''' Removes the ITEM for one URI from a user's Security file, the reverse index that
    ''' PublishAccess writes. A missing file leaves everything unchanged.
    ''' </summary>
    Private Function RevokeAccess(ByVal sUser As String, ByVal Uri As String) As Boolean
        Dim sSecurityXML As String, xmlDoc As New XmlDocument
        Dim xmlNode As XmlNode

        sSecurityXML = GetSecurityRoot(sUser)

        'First, load the xml file
        Try
            xmlDoc.Load(sSecurityXML)
        Catch ex As Exception
            RevokeAccess = False
            Exit Function
        End Try

        ' Backslashes in the URI are turned into slashes before matching. Only an ITEM whose URI
        ' attribute has exactly the same text is found.
        xmlNode = xmlDoc.SelectSingleNode("//LIST/ITEM[@URI=" & FixXPath(Uri.Replace("\", "/")) & "]")
        If xmlNode Is Nothing Then
            RevokeAccess = False
        Else
            xmlDoc.DocumentElement.RemoveChild(xmlNode)
        End If
        ' The file is saved whether or not an ITEM was removed, and it is deleted once it holds no
        ' ITEMs. Save errors are not caught here.
        If xmlDoc.DocumentElement.ChildNodes.Count > 0 Then
            xmlDoc.Save(sSecurityXML)
        Else
            Try
                System.IO.File.Delete(sSecurityXML)
            Catch ex As Exception

            End Try
        End If

    End Function

    ''' <summary>
    ''' Records a grant in the user's Security file, keyed by URI, so that listing methods can find
    ''' what has been shared with that user. Existing entries are updated and new ones are appended.
    ''' </summary>
    Private Function PublishAccess(ByVal sUser As String, ByVal Uri As String, ByVal RequestedAccess As String) As Integer
        Dim sSecurityXML As String, xmlDoc As New XmlDocument
        Dim xmlNode As XmlNode, xmlNewNode As XmlNode, xmlAtt As XmlAttribute

        ' Before the URI is stored, each "//" pair becomes "/"; for example "SF:PO1//BOB/Inbox" is
        ' stored as "SF:PO1/BOB/Inbox". A RevokeAccess call must pass the URI in that same form to
        ' match.
        sSecurityXML = GetSecurityRoot(sUser)
        'Remove all double //
        Uri = Replace(Uri, "//", "/")

        'First, load the xml file
        Try
            xmlDoc.Load(sSecurityXML)
        Catch ex As Exception
            PublishAccess = 0
            ' A missing or unreadable Security file is replaced by an empty LIST, so the first
            ' grant creates the file.
            xmlDoc.LoadXml("<LIST></LIST>")
        End Try

        ' Matching is on the exact URI attribute. A second grant on the same URI overwrites the
        ' ACL text instead of adding a duplicate ITEM.
        xmlNode = xmlDoc.SelectSingleNode("//LIST/ITEM[@URI=" & FixXPath(Uri) & "]/ACL")
        If xmlNode Is Nothing Then
            'Didn't find the user.
            xmlNode = xmlDoc.CreateElement("ITEM")
            xmlNode.Attributes.Append(xmlDoc.CreateAttribute("URI")).Value = Uri


            xmlNewNode = xmlDoc.CreateElement("ACL")
            xmlNewNode.InnerText = RequestedAccess

            xmlNode.AppendChild(xmlNewNode)
            xmlDoc.DocumentElement.AppendChild(xmlNode)
        Else
            'Found the user, just update the ACL node
            xmlNode.InnerText = RequestedAccess
        End If

        'Saves the xml file
        xmlDoc.Save(sSecurityXML)
        ' 1 means the file was saved. A save failure throws to the caller, and SetAccess catches
        ' it there.
        PublishAccess = 1

    End Function

    ''' <summary>
    ''' Appends one MAILBOX fragment for each distinct mailbox found in the user's Security file to
    ''' ExistingList and returns the combined string. The result has no root element, so the caller
    ''' must wrap it.
    ''' </summary>
    Public Function ListUserSharedMailboxesAsXML(ByVal sUser As String, Optional ByVal ExistingList As String = "") As String
        Dim sSecurityXML As String
        Dim xmlOwndoc As New XmlDocument, xmlDoc As New XmlDocument
        Dim xmlNode As XmlNode, xmlNodeList As XmlNodeList
        Dim sMailbox As String, sPostoffice As String, sMailboxInfo As String
        Dim SB As String = ExistingList
        Dim sThisItem As String

        Dim oMailbox As Mailbox
        Dim sMailboxName As String
        Dim sDisplayName As String
        'Example of request is SF:POSTOFFICE/MAILBOX/////////
        'Remove base
        sSecurityXML = GetSecurityRoot(sUser)


        Try
            xmlDoc.Load(sSecurityXML)
            xmlNodeList = xmlDoc.SelectNodes("//LIST/ITEM")
            For Each xmlNode In xmlNodeList
                'Gets mailbox based on URI
                sMailboxInfo = xmlNode.Attributes.GetNamedItem("URI").Value
                ' Entries whose URI contains ".." are skipped and never listed.
                If InStr(sMailboxInfo, "..") = 0 Then
                    'Gets both mailbox and postoffice
                    sMailbox = GetMailboxFromURI(sMailboxInfo)
                    sPostoffice = GetPostofficeFromURI(sMailboxInfo)
                    'Make sure it is not added already.

                    sThisItem = "<MAILBOX ID=""" & sMailbox.ToUpperInvariant & """>"
                    ' Duplicates are detected by searching the accumulated text for the opening
                    ' tag. The ID is upper-cased, so "bob" and "BOB" from different entries are
                    ' listed once.
                    If InStr(1, SB, sThisItem) <= 0 Then
                        'get mailbox display name
                        oMailbox = New Mailbox() With {.Postoffice = sPostoffice, .MailboxName = sMailbox}
                        sDisplayName = oMailbox.GetDisplayName
                        If sDisplayName = "" Then sDisplayName = sMailbox

                        sThisItem = "<MAILBOX ID=""" & sMailbox.ToUpperInvariant & """>" & _
                                    "<NAME>" & sMailbox & "</NAME>" & _
                                     "<DESCRIPTION>" & CDATA(sDisplayName) & "</DESCRIPTION>" & _
                                    "</MAILBOX>"
                        SB &= sThisItem
                    End If
                End If
            Next
            ListUserSharedMailboxesAsXML = SB
            Exit Function
        Catch ex As Exception
            ' Any failure, such as a missing file or an ITEM without a URI attribute, returns what
            ' had been built so far, including ExistingList.
            ListUserSharedMailboxesAsXML = SB
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Merges mailboxes shared with this user and those shared with everyone. Passing the first
    ''' result as ExistingList removes mailboxes that appear in both.
    ''' </summary>
    Public Function ListSharedMailboxesAsXML(ByVal sUser As String) As String
        Dim sSB As String

        sSB = ListUserSharedMailboxesAsXML(sUser, "")
        ListSharedMailboxesAsXML = ListUserSharedMailboxesAsXML("{$EVERYONE}", sSB)
        Exit Function

    End Function

    ''' <summary>
    ''' Lists the resources of one mailbox that the user's Security file grants, as RESOURCE
    ''' fragments appended to ExistingList. Mailbox names are compared without case, and file-root
    ''' and ".." URIs are skipped.
    ''' </summary>
    Public Function GetUserSharedResourcesAsXML(ByVal sUser As String, ByVal sMailbox As String, Optional ByVal ExistingList As String = "") As String
        'Resources are stored as //POSTOFFICE/MAILBOX/RESOURCE

        Dim sSecurityXML As String
        Dim OxmlDoc As New XmlDocument, XmlDoc As New XmlDocument
        Dim xmlNode As XmlNode, xmlNodeList As XmlNodeList
        Dim sResource As String, sPostoffice As String, sMailboxInfo As String
        Dim SB As String = ExistingList
        Dim sResourceXML As String
        Dim sPhysicalResource As String
        Dim sDisplayResource As String
        'Example of request is SF:POSTOFFICE/MAILBOX/////////
        'Remove base
        sSecurityXML = GetSecurityRoot(sUser)

        Try
            XmlDoc.Load(sSecurityXML)
            xmlNodeList = XmlDoc.SelectNodes("//LIST/ITEM")
            For Each xmlNode In xmlNodeList
                'Extract mailbox from URI

                sMailboxInfo = xmlNode.Attributes.GetNamedItem("URI").Value
                ' no longer display resources we locked down the ability for our users to share 
                ' anything other than files or calendars
                If sMailboxInfo.Contains("$FILEROOT") Then
                    Continue For
                End If

                ' Skipping ".." keeps relative path segments out of the list the caller displays.
                If sMailboxInfo.Contains("..") Then Continue For

                'Gets both mailbox and postoffice
                sResource = GetMailboxFromURI(sMailboxInfo)
                sPostoffice = GetPostofficeFromURI(sMailboxInfo)

                'Make sure we only list shared resources for the correct mailbox
                If sMailbox.ToUpperInvariant = sResource.ToUpperInvariant Then
                    ' Each RESOURCE carries the raw resource path in RESOURCE_PHYSICAL and a
                    ' readable form in RESOURCE_DISPLAY, both in CDATA.
                    sResourceXML = "<RESOURCE>"

                    sPhysicalResource = GetResourceFromURI(sMailboxInfo)
                    sDisplayResource = "<RESOURCE_PHYSICAL>" & CDATA(sPhysicalResource) & "</RESOURCE_PHYSICAL>"

                    ' A grant on the mailbox itself has the resource "/", as GetResourceFromURI
                    ' returns for "SF:PO1/BOB/", and is shown as "[Mailbox]". Other paths are
                    ' decoded with Mailbox.RFC3501_DecodeMailbox.
                    If sPhysicalResource = "/" Then
                        sDisplayResource = sDisplayResource & "<RESOURCE_DISPLAY>[Mailbox]</RESOURCE_DISPLAY>"
                    Else
                        sDisplayResource = sDisplayResource & "<RESOURCE_DISPLAY>" & CDATA(Mailbox.RFC3501_DecodeMailbox(sPhysicalResource)) & "</RESOURCE_DISPLAY>"
                    End If

                    ' Duplicates are detected by searching for the complete fragment text, so only
                    ' byte-identical RESOURCE entries are merged.
                    sResourceXML = sResourceXML & sDisplayResource
                    sResourceXML = sResourceXML & "</RESOURCE>"

                    'Add the resource to the list only if it is not already present.
                    If SB.IndexOf(sResourceXML) < 0 Then SB = SB & sResourceXML

                End If
            Next
            GetUserSharedResourcesAsXML = SB
            Exit Function
        Catch ex As Exception
            GetUserSharedResourcesAsXML = SB
            Exit Function
        End Try


    End Function

    ''' <summary>
    ''' Wraps text in a CDATA section and splits any "]]&gt;" in it so the section cannot end early.
    ''' Example: "a]]&gt;b" becomes "&lt;![CDATA[a]]]]&gt;&lt;![CDATA[&gt;b]]&gt;", which parses
    ''' back to "a]]&gt;b". A Nothing argument throws.
    ''' </summary>
    Public Function CDATA(ByVal Data As String) As String
        CDATA = "<![CDATA[" & Data.Replace("]]>", "]]]]><![CDATA[>") & "]]>"
    End Function

    ''' <summary>
    ''' Lists a mailbox's resources granted to the user first and to {$EVERYONE} second. The second
    ''' pass skips fragments the first pass already produced.
    ''' </summary>
    Public Function GetSharedResourcesAsXML(ByVal sUser As String, ByVal sMailbox As String) As String
        Dim sSB As String

        sSB = GetUserSharedResourcesAsXML(sUser, sMailbox, "")
        GetSharedResourcesAsXML = GetUserSharedResourcesAsXML("{$EVERYONE}", sMailbox, sSB)
        Exit Function

    End Function

    ' pass a URI , and a mailbox , this function tries to return the 'base' store directory for that mailbox based on the resource
    ' passed

    Public Function GetMailboxStorePathFromURI(ByVal URI As String, ByVal Mailbox As String, Optional ByVal Postoffice As String = "") As String
        ' Returns the mailbox's base folder, MAILROOT\<Mailbox> or FILEROOT\<Mailbox> under the
        ' postoffice root, based only on whether the resource starts with "$FILEROOT".
        ' GetUserAccess reads the mailbox-level _Access.XML from this folder.
        Dim resource As String
        Dim sStorePath As String

        sStorePath = ""
        If String.IsNullOrEmpty(Postoffice) Then
            Postoffice = Me.CurrentPostoffice
        End If
        resource = GetResourceFromURI(URI)
        If Left(resource, 1) = "/" Then resource = Mid(resource, 2)


        ' The "$FILEROOT" test is case-sensitive here. A Mailbox value that resolves outside the
        ' chosen root makes EnsureInsideFolder throw.
        If Left(resource, 9) = "$FILEROOT" Then
            sStorePath = EnsureInsideFolder(GetPostofficeRootPath(Postoffice) & "\FILEROOT", GetPostofficeRootPath(Postoffice) & "\FILEROOT\" & Mailbox)
        Else
            sStorePath = EnsureInsideFolder(GetPostofficeRootPath(Postoffice) & "\MAILROOT", GetPostofficeRootPath(Postoffice) & "\MAILROOT\" & Mailbox)
        End If
        Return sStorePath
    End Function

    ' returns the path when it stays inside the given base folder, otherwise raises an ArgumentException
    Private Shared Function EnsureInsideFolder(ByVal BaseFolder As String, ByVal CandidatePath As String) As String
        ' Both paths are made absolute and lose trailing backslashes before they are compared. The
        ' unnormalised CandidatePath is what gets returned.
        Dim sBase As String = Path.GetFullPath(BaseFolder).TrimEnd("\"c)
        Dim sFull As String = Path.GetFullPath(CandidatePath).TrimEnd("\"c)
        ' The candidate must equal the base or start with the base plus a separator, ignoring
        ' case. Example: with the base "C:\PO\MAILROOT", "C:\PO\MAILROOT\BOB\..\..\X" resolves to
        ' "C:\PO\X" and throws, and "C:\PO\MAILROOT2\BOB" also throws because the separator is
        ' required.
        If sFull.Equals(sBase, StringComparison.OrdinalIgnoreCase) OrElse sFull.StartsWith(sBase & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
            Return CandidatePath
        End If
        Throw New ArgumentException("The path is outside the store folder.")
    End Function

    ''' <summary>
    ''' Maps a URI's resource to a folder inside a mailbox under the postoffice root. Postoffice
    ''' defaults to CurrentPostoffice, and an ArgumentException is thrown when the result leaves
    ''' MAILROOT or FILEROOT.
    ''' </summary>
    Public Function GetStorePathFromURI(ByVal URI As String, ByVal Mailbox As String, Optional ByVal Postoffice As String = "") As String

        Dim sResource As String
        Dim sMailboxFragment As String
        Dim sStorePath As String

        sStorePath = ""
        sResource = GetResourceFromURI(URI)
        If String.IsNullOrEmpty(Postoffice) Then
            Postoffice = Me.CurrentPostoffice
        End If

        'If URI is SF:POSTOFICE/MAILBOX/resource path
        'then prepend resource with $FOLDERROOT as this 
        'is how shared folders are specified at the highest level
        ' This is to keep with the ACTIVEX DL_

        If Left(sResource, 1) = "/" Then sResource = Mid(sResource, 2)

        ' Mid(...,10) drops the nine characters of "$FILEROOT". Example: "$FILEROOT/Docs" leaves
        ' "/Docs", which becomes "\Docs" under FILEROOT\<Mailbox>.
        If Left(sResource, 9) = "$FILEROOT" Then

            sStorePath = Mid(sResource, 10).Replace("/", "\")
            sStorePath = EnsureInsideFolder(GetPostofficeRootPath(Postoffice) & "\FILEROOT", GetPostofficeRootPath(Postoffice) & "\FILEROOT\" & Mailbox & "\" & sStorePath)
        Else
            ' Example: "SF:PO1/BOB/Inbox/Sub" has the resource "Inbox/Sub", which gives
            ' "<root>\MAILROOT\BOB\Inbox\Sub".
            sStorePath = sResource.Replace("/", "\")
            sStorePath = EnsureInsideFolder(GetPostofficeRootPath(Postoffice) & "\MAILROOT", GetPostofficeRootPath(Postoffice) & "\MAILROOT\" & Mailbox & "\" & sStorePath)
        End If

        Return sStorePath
    End Function


    ' a function to give the store path from a resource path
    Public Function GetStorePathFromResource(ByVal Resource As String, ByVal Mailbox As String) As String
        ' Does the same mapping as GetStorePathFromURI, but takes a resource path instead of a URI
        ' and always uses CurrentPostoffice. It is used for the current user's own shares.
        Dim sResource As String
        Dim sMailboxFragment As String
        Dim sStorePath As String

        sStorePath = ""

        If Left(Resource, 1) = "/" Then Resource = Mid(Resource, 2)

        If Left(Resource, 9) = "$FILEROOT" Then

            sStorePath = Mid(Resource, 10).Replace("/", "\")
            sStorePath = EnsureInsideFolder(GetPostofficeRootPath(Me.CurrentPostoffice) & "\FILEROOT", GetPostofficeRootPath(Me.CurrentPostoffice) & "\FILEROOT\" & Mailbox & "\" & sStorePath)
        Else
            sStorePath = Resource.Replace("/", "\")
            sStorePath = EnsureInsideFolder(GetPostofficeRootPath(Me.CurrentPostoffice) & "\MAILROOT", GetPostofficeRootPath(Me.CurrentPostoffice) & "\MAILROOT\" & Mailbox & "\" & sStorePath)
        End If

        Return sStorePath
    End Function

    ''' <summary>
    ''' Grants or updates a user's ACL on the folder the URI names in its _Access.XML, then mirrors
    ''' the grant into that user's Security file through PublishAccess. It returns True only when
    ''' both writes complete.
    ''' </summary>
    Public Function SetAccess(ByVal URI As String, ByVal User As String, Optional ByVal RequestedAccess As String = "R") As Boolean
        Dim sMailbox As String, sUser As String
        Dim sResource As String
        Dim sAccessFile As String
        Dim sDisplayName As String
        Dim xmlNode As XmlNode, xmlNewNode As XmlNode, xmlDoc As XmlDocument

        ' An empty user exits with the Boolean default, False. The user is then upper-cased, so
        ' both files always store upper-case names.
        If Not Len(User) > 0 Then Exit Function
        sUser = User.ToUpperInvariant

        sMailbox = Security.GetMailboxFromURI(URI)
        sResource = Security.GetResourceFromURI(URI)
        xmlDoc = New XmlDocument

        ' The path check runs outside the Try, so a URI that resolves outside the store throws to
        ' the caller instead of returning False. A missing access file starts as an empty LIST.
        sAccessFile = GetStorePathFromURI(URI, sMailbox) & "\_Access.XML"
        Try
            xmlDoc.Load(sAccessFile)
        Catch ex As Exception
            SetAccess = False
            xmlDoc.LoadXml("<LIST></LIST>")
        End Try
        Try

            'everyone is stored as @USER={$EVERYONE}

            xmlNode = xmlDoc.SelectSingleNode("//LIST/ITEM[@USER='" & sUser & "']/ACL")
            ' The ITEM is matched on the exact upper-cased USER text. "{$EVERYONE}" is stored the
            ' same way as any other user name.
            If xmlNode Is Nothing Then
                'Didn't find the user.
                xmlNode = xmlDoc.CreateElement("ITEM")
                xmlNode.Attributes.Append(xmlDoc.CreateAttribute("USER")).Value = sUser


                xmlNewNode = xmlDoc.CreateElement("ACL")
                xmlNewNode.InnerText = RequestedAccess

                xmlNode.AppendChild(xmlNewNode)
                xmlDoc.DocumentElement.AppendChild(xmlNode)
            Else
                'Found the user, just update the ACL node
                xmlNode.InnerText = RequestedAccess
            End If

            'Saves the xml file
            xmlDoc.Save(sAccessFile)
            ' PublishAccess is called after the access file is saved. If it throws, the catch
            ' below returns False even though the access file already holds the grant.
            PublishAccess(sUser, URI, RequestedAccess)
            SetAccess = True
        Catch ex As Exception
            SetAccess = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the cached root when there is one. Otherwise it asks Common.GetPostofficeRoot and
    ''' caches the answer, so the postoffice passed on later calls has no effect.
    ''' </summary>
    Public Function GetPostofficeRootPath(ByVal Postoffice As String) As String
        If Len(PostofficeRootPath) > 0 Then
            GetPostofficeRootPath = PostofficeRootPath
            Exit Function
        End If
        PostofficeRootPath = Common.GetPostofficeRoot(Postoffice)
        GetPostofficeRootPath = PostofficeRootPath
    End Function

    ' Returns the list of connections
    Public Function GetConnectionsAsFolderList(Optional ByVal SortOrder As String = "") As DataView
        ' Turns the connections list into the columns that folder views read. It adds access
        ' level, mailbox, resource name, relative path, container class and tree flags for each
        ' row. When there are no connections, Nothing is passed through.
        Dim dv As DataView
        Dim row As DataRow
        Dim ThisResource As String
        Dim LastResource As String = ""
        dv = GetConnections(SortOrder)
        If IsNothing(dv) Then Return dv

        ' The sort applies to the returned view. The loop below walks dv.Table.Rows in stored
        ' order and compares each row with the next table row.
        dv.Sort = "URI Asc" 'important to do

        ' folder function expects this
        dv.Table.Columns.Add("Mailbox", GetType(System.String))
        dv.Table.Columns.Add("ResourceName", GetType(System.String))
        dv.Table.Columns.Add("RelativeFolderPath", GetType(System.String))

        dv.Table.Columns.Add("NumMessages", GetType(System.Int32))
        dv.Table.Columns.Add("NumUnReadMessages", GetType(System.Int32))

        dv.Table.Columns.Add("HasChildren", GetType(System.Boolean))
        dv.Table.Columns.Add("HasNextSibling", GetType(System.Boolean))
        dv.Table.Columns.Add("Class", GetType(System.String))
        dv.Table.Columns.Add("AccessLevel", GetType(System.String))
        Dim lIndex As Int32
        For lIndex = 0 To dv.Table.Rows.Count - 1
            row = dv.Table.Rows(lIndex)
            Dim lastIndexOfResource As Integer
            Dim indexOfFirstSlashAfterPostoffice As Integer
            Dim uri As String
            Dim resource As String
            Dim absoluteFolderPath As Regex
            Dim mext As Match
            Dim pathDetails As ItemPathDetailsBase = Nothing
            Dim sLevelAccessType As String
            uri = CType(row("URI"), String)

            ' filter the access level based on what is available.
            sLevelAccessType = ""
            ' A URI with a colon names another store and gets the result of GetUserAccess, with
            ' "X" standing for no access. A URI without a colon gets "F" and empty path details.
            If uri.Contains(":") Then
                pathDetails = New ItemPathDetailsBase(uri)


                sLevelAccessType = GetUserAccess(uri)
                If String.IsNullOrEmpty(sLevelAccessType) Then sLevelAccessType = "X"
            Else
                pathDetails = New ItemPathDetailsBase()
                sLevelAccessType = "F"
            End If
            row("AccessLevel") = sLevelAccessType

            Dim slashChars(2) As Char
            slashChars(0) = "/"c
            slashChars(1) = "\"c

            ' Set this one to nothing in case we fail...
            ' if there is nothing after the slash or backslash at the end of the uri that gets used 
            ' (typically on the share interface)

            lastIndexOfResource = uri.LastIndexOfAny(slashChars)
            resource = Nothing
            ' The resource name is the text after the last "/" or "\". Example: "SF:PO1/BOB/Inbox"
            ' gives "Inbox". A URI ending in a slash gives that slash itself, and a URI with no
            ' slash gives the whole string.
            If (uri.Length > lastIndexOfResource + 1) Then
                resource = uri.Substring(lastIndexOfResource + 1)
            Else
                resource = uri.Substring(lastIndexOfResource)
            End If

            'get the first slash AFTER the postoffice
            indexOfFirstSlashAfterPostoffice = uri.IndexOfAny(slashChars)

            ' eliminates the frist instances of \ or / we only want the ones later in the path name
            If indexOfFirstSlashAfterPostoffice > 0 Then
                ' IndexOfAny is 0-based and Mid is 1-based, so the second slash itself is kept.
                ' Example: for "SF:PO1/BOB/Inbox/Sub" the second slash is at index 10, Mid(uri,
                ' 11) gives "/Inbox/Sub", and the stored path is "\Inbox\Sub".
                LastResource = Mid(uri, uri.IndexOfAny(slashChars, indexOfFirstSlashAfterPostoffice + 1) + 1)
                row("RelativeFolderPath") = Replace(LastResource, "/", "\")
            End If

            ' The captured group is the segment between the postoffice and the next slash, which
            ' is BOB in "SF:PO1/BOB/Inbox". URIs without that shape use CurrentUser.
            absoluteFolderPath = New Regex("SF:[^/]*/([^/]*)/")
            mext = absoluteFolderPath.Match(uri)

            ' also returns the  containing mailbox and resource
            If (mext.Success) Then
                row("Mailbox") = mext.Groups(1)
            Else
                row("Mailbox") = Me.CurrentUser
            End If
            row("ResourceName") = resource
            row("NumMessages") = 0
            row("NumUnReadMessages") = 0

            row("HasChildren") = False
            row("HasNextSibling") = False

            ' LastResource is declared outside the loop, so a row that skips the relative-path
            ' branch keeps the previous row's value. Only an empty value falls back to the
            ' resource name.
            If String.IsNullOrEmpty(LastResource) Then LastResource = resource
            row("Class") = MailFolder.GetContainerClassFromRelativeFolderPath(LastResource, pathDetails.Postoffice, pathDetails.Mailbox)

            Dim nextRow As DataRow
            nextRow = Nothing
            ' The last table row has no next row, and its two tree flags stay False.
            If (lIndex + 1 < dv.Table.Rows.Count) Then
                nextRow = dv.Table.Rows(lIndex + 1)
            End If
            If Not nextRow Is Nothing Then
                Dim nextURI As String
                nextURI = CType(nextRow("URI"), String)
                ' Both URIs are cut at their last slash to get their parents. HasChildren is a
                ' plain prefix test: "…/Inbox" followed by "…/Inbox/Sub" is True, and so is
                ' "…/Inbox" followed by "…/Inbox2". HasNextSibling is True when the parents match,
                ' as with "SF:PO1/BOB/Inbox" and "SF:PO1/BOB/Sent".
                Dim modifiedUri As String = uri.Remove(lastIndexOfResource, uri.Length - lastIndexOfResource)
                Dim lastIndexOfNextResource As Integer
                lastIndexOfNextResource = nextURI.LastIndexOfAny(slashChars)
                Dim modifiedNextUri As String = nextURI.Remove(lastIndexOfNextResource, nextURI.Length - lastIndexOfNextResource)


                ' implied child
                row("HasChildren") = nextURI.StartsWith(uri)
                row("HasNextSibling") = modifiedUri = modifiedNextUri

            End If

        Next
        Return dv

    End Function

    ' Returns the list of all connections the user has access to (eg. shared & delegated mailboxes)
    Public Function GetConnections(Optional ByVal SortOrder As String = "") As DataView
        ' Loads the current user's _Connections.XML into a DataSet with an inferred schema and
        ' returns a view over its first table. A missing file, no tables or any read error gives
        ' Nothing.
        Dim MyConnectionsFile As String
        Dim dv2 As DataView = Nothing
        Dim oDataSet1 As New DataSet

        Try
            ' 30/06/10 - remove reference to CMS , was causing ME-12071 and ME-12073
            MyConnectionsFile = GetPostofficeRootPath(Me.CurrentPostoffice) & "\MAILROOT\" & Me.CurrentUser & "\_Connections.XML"

            If Not Administration.modLibrary.FileExists(MyConnectionsFile) Then Return Nothing
            oDataSet1.ReadXml(MyConnectionsFile, XmlReadMode.InferSchema)
            If oDataSet1.Tables.Count > 0 Then
                dv2 = New DataView(oDataSet1.Tables(0))
            End If
            Return dv2

        Catch ex As Exception
            GetConnections = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Deletes every CONNECTION whose URI starts with the given text, so connections below a folder
    ''' go with it. It returns True only when at least one was removed, and False when the file
    ''' cannot be loaded.
    ''' </summary>
    Public Function RemoveConnection(ByVal URI As String) As Boolean
        Dim xmlDoc As XmlDocument = New XmlDocument, sConnectionsFile As String
        ' 30/06/10 - remove reference to CMS , was causing ME-12071 and ME-12073
        sConnectionsFile = GetPostofficeRootPath(CurrentPostoffice) & "\MAILROOT\" & Me.CurrentUser & "\_Connections.XML"
        Dim xmlNodes As XmlNodeList
        Dim sXPath As String
        Dim xmlNode As XmlNode
        Dim bFound As Boolean = False
        Try
            xmlDoc.Load(sConnectionsFile)
            ' The URI is placed inside double quotes in the starts-with test.
            sXPath = "//CONNECTIONS/CONNECTION[starts-with(./URI,""" & URI & """)]"
            xmlNodes = xmlDoc.SelectNodes(sXPath)
            For Each xmlNode In xmlNodes
                xmlDoc.DocumentElement.RemoveChild(xmlNode)
                bFound = True
            Next
            ' The file is rewritten even when nothing matched. It is deleted once no CONNECTION is
            ' left.
            If xmlDoc.DocumentElement.ChildNodes.Count > 0 Then
                xmlDoc.Save(sConnectionsFile)
            Else
                Try
                    System.IO.File.Delete(sConnectionsFile)
                Catch ex As Exception

                End Try
            End If

        Catch ex As Exception
            RemoveConnection = False
            Exit Function
        End Try
        Return bFound
    End Function

    'Building from different components
    Public Shared Function BuildURI(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Resource As String) As String
        ' Builds the URI form that the parsing helpers read back. Example: ("PO1", "BOB",
        ' "Inbox\Sub") gives "SF:PO1/BOB/Inbox/Sub", for which GetMailboxFromURI returns "BOB" and
        ' GetResourceFromURI returns "/Inbox/Sub".
        Resource = Replace(Resource, "\", "/")
        If Left(Resource, 1) <> "/" Then
            Resource = "/" & Resource
        End If
        BuildURI = "SF:" & Postoffice & "/" & Mailbox & Resource
    End Function

    ''' <summary>
    ''' Appends a CONNECTION to the current user's _Connections.XML unless one with the same URI
    ''' already exists. It returns True only when a new entry was written, and a missing file starts
    ''' as an empty CONNECTIONS root.
    ''' </summary>
    Public Function AddConnection(ByVal URI As String, Optional ByVal Description As String = "") As Boolean
        If Description = "" Then
            ' The default description is the mailbox followed by the decoded resource in brackets.
            ' For example, "SF:PO1/BOB/Inbox" gives "BOB (" plus the decoded form of "/Inbox" plus
            ' ")".
            Description = Security.GetMailboxFromURI(URI) & " (" & Mailbox.RFC3501_DecodeMailbox(Security.GetResourceFromURI(URI)) & ")"
        End If

        Dim xmlDoc As XmlDocument = New XmlDocument, sConnectionsFile As String
        ' 30/06/10 - remove reference to CMS , was causing ME-12071 and ME-12073
        sConnectionsFile = GetPostofficeRootPath(CurrentPostoffice) & "\MAILROOT\" & Me.CurrentUser & "\_Connections.XML"

        Dim xmlNodes As XmlNodeList, xmlNode0 As XmlNode
        Dim bFound As Boolean = False
        Try
            xmlDoc.Load(sConnectionsFile)
        Catch ex As Exception
            xmlDoc.LoadXml("<CONNECTIONS></CONNECTIONS>")
        End Try
        Try

            ' Duplicate detection compares the URI element's text exactly. Both child elements are
            ' written through CDATA, so markup characters in them survive.
            xmlNode0 = xmlDoc.SelectSingleNode("//CONNECTIONS/CONNECTION[URI=" & FixXPath(URI) & "]")
            If xmlNode0 Is Nothing Then
                xmlNode0 = xmlDoc.CreateElement("CONNECTION")
                Dim xmlNModDate As XmlNode = xmlDoc.CreateElement("DESCRIPTION")
                xmlNModDate.InnerXml = CDATA(Description)
                xmlNode0.AppendChild(xmlNModDate)
                xmlNModDate = xmlDoc.CreateElement("URI")
                xmlNModDate.InnerXml = CDATA(URI)
                xmlNode0.AppendChild(xmlNModDate)
                xmlDoc.DocumentElement.AppendChild(xmlNode0)
                xmlDoc.Save(sConnectionsFile)
                AddConnection = True
                Exit Function
            End If
            AddConnection = False
        Catch ex As Exception
            AddConnection = False
        End Try

    End Function

    ''' <summary>
    ''' Returns a view over the grants listed in the _Access.XML of one of the current user's own
    ''' resources. A missing file, a path outside the store or a parse error all give Nothing.
    ''' </summary>
    Public Function GetAccess(ByVal Resource As String, Optional ByVal SortOrder As String = "") As DataView
        Dim MyAccessFile As String
        Dim dv As DataView = Nothing
        Dim oDataSet1 As New DataSet
        Try
            MyAccessFile = GetStorePathFromResource(Resource, Me.CurrentUser) & "\_Access.XML"
            oDataSet1.ReadXml(MyAccessFile, XmlReadMode.InferSchema)
            If oDataSet1.Tables.Count > 0 Then
                dv = New DataView(oDataSet1.Tables(0))
            End If
            Return dv
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works out the current user's ACL on a URI: "F", "R" or "". Missing mailbox or postoffice
    ''' parts default to the current ones, and any exception gives "".
    ''' </summary>
    Public Function GetUserAccess(ByVal URI As String) As String
        ' We want to get the current user's access to this folder.

        ' Possibilities
        ' (1) They are getting their own folder
        ' (2) They are getting a shared folder of their own
        ' (3) They are getting another user's access
        ' (4) They are getting a public folder

        Dim sUser As String, sPostOffice As String
        Dim sAccess As String
        Dim pathDetails As ItemPathDetailsBase

        Try

            sUser = Me.CurrentUser.ToUpperInvariant
            sPostOffice = Me.CurrentPostoffice.ToUpperInvariant

            pathDetails = New ItemPathDetailsBase(URI)

            ' use the current user and postoffice as an option
            If String.IsNullOrEmpty(pathDetails.Mailbox) Then pathDetails.Mailbox = Me.CurrentUser

            If String.IsNullOrEmpty(pathDetails.Postoffice) Then pathDetails.Postoffice = Me.CurrentPostoffice

            ' "$PUBLIC" is compared case-sensitively. It gives full access on the user's own
            ' postoffice and nothing on any other.
            If pathDetails.Mailbox = "$PUBLIC" Then
                ' need not check if postoffice is recognised, as only those recognised are visible through mapping wizard.
                If pathDetails.Postoffice.ToLowerInvariant = Me.CurrentPostoffice.ToLowerInvariant Then Return "F" Else Return String.Empty
            End If

            ' The user's own mailbox on their own postoffice always gets "F", without any file
            ' being read.
            If pathDetails.Mailbox.ToUpperInvariant = sUser And pathDetails.Postoffice.ToUpperInvariant = sPostOffice Then
                GetUserAccess = "F"
                Exit Function
            End If

            Dim iUserAccess As Integer
            Dim sUserAccess As String
            Dim xmlDoc As XmlDocument
            Dim sFullyQualifiedUser As String
            Dim sResource As String
            Dim sAccessFile As String
            Dim sGroupAccess As String

            ' Grants are stored under the upper-case "POSTOFFICE/USER" name, which is the key both
            ' lookups below use.
            sFullyQualifiedUser = sPostOffice & "/" & sUser

            sResource = String.Empty

            ' only get resource when the mailbox is not empty, fix for load in EXC resource error....
            If Not String.IsNullOrEmpty(pathDetails.Mailbox) Then
                sResource = GetResourceFromURI(URI)
            Else
                sResource = URI
            End If


            xmlDoc = New XmlDocument
            sAccessFile = String.Empty
            sUserAccess = String.Empty
            sGroupAccess = String.Empty

            ' ME-13409 
            ' we make two checks, answer the first time where the mailbox in the URI , meaning the 'owner' has granted access to the current user
            ' if not the second time when the postoffice and mailbox owner's user is getting access by virtue of membership of another postoffice/mailbox

            ' calculate which user is used for  checking for security entitlements.
            sAccessFile = GetStorePathFromURI(URI, pathDetails.Mailbox, pathDetails.Postoffice) & "\_Access.XML"

            ' get first access type
            sUserAccess = GetUserAccessFromFile(sAccessFile, sFullyQualifiedUser)

            ' The second lookup reads the _Access.XML at the mailbox's base folder, so a grant on
            ' the whole mailbox also covers its folders. The first lookup used the folder's own
            ' file.
            sAccessFile = GetMailboxStorePathFromURI(URI, pathDetails.Mailbox, pathDetails.Postoffice) & "\_Access.XML"

            sGroupAccess = GetUserAccessFromFile(sAccessFile, sFullyQualifiedUser)


            ' The stronger of the two results wins. Example: "R" on the folder and "F" on the
            ' mailbox give "F".
            If sUserAccess = "F" Or sGroupAccess = "F" Then
                GetUserAccess = "F"
                Exit Function
            ElseIf sUserAccess = "R" Or sGroupAccess = "R" Then
                GetUserAccess = "R"
                Exit Function
            End If
            GetUserAccess = String.Empty
        Catch ex As Exception
            ' Errors such as a path outside the store or an unparsable URI mean no access, never
            ' an exception to the caller.
            GetUserAccess = String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Normalises the resource to a leading-slash, forward-slash form and reports whether the
    ''' current user's _Shares.xml holds a SHARE with exactly that RESOURCE. A missing or unreadable
    ''' file gives False.
    ''' </summary>
    Public Function ShareExists(ByVal Resource As String) As Boolean
        Resource = Replace(Resource, "\", "/")
        If Left(Resource, 1) <> "/" Then
            Resource = "/" & Resource
        End If

        Dim xmlDoc As XmlDocument = New XmlDocument, sSharesXML As String, xmlNode As XmlNode
        Dim bFound As Boolean = False, StoreUtils As StoreUtilities
        Dim sPath As String
        ' 30/06/10 - remove reference to CMS , was causing ME-12071 and ME-12073
        sSharesXML = GetPostofficeRootPath(Me.CurrentPostoffice) & "\MAILROOT\" & Me.CurrentUser & "\_Shares.xml"

        StoreUtils = New StoreUtilities
        ' The existence check through StoreUtilities avoids loading a file that is not there.
        If Not StoreUtils.FileExists(sSharesXML) Then Return False
        Try
            xmlDoc.Load(sSharesXML)
        Catch ex As Exception
            ShareExists = False
            Exit Function
        End Try
        Try

            ' The match is on the RESOURCE child element's text after FixXPath processing.
            ' AddShare stores resources in the same normalised form.
            xmlNode = xmlDoc.SelectSingleNode("//SHARES/SHARE[RESOURCE=" & FixXPath(Resource) & "]")

            If Not xmlNode Is Nothing Then
                ShareExists = True
                Exit Function
            End If

        Catch ex As Exception
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Loads the current user's _Shares.xml and queries it for the resource. A load failure gives
    ''' False.
    ''' </summary>
    Public Function GetUserShare(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Resource As String) As Boolean
        Dim xmlDoc As XmlDocument = New XmlDocument, sSharesXML As String, xmlNode As XmlNode
        Dim bFound As Boolean = False

        sSharesXML = GetPostofficeRootPath(Me.CurrentPostoffice) & "\MAILROOT\" & Me.CurrentUser & "\_Shares.xml"
        Try
            xmlDoc.Load(sSharesXML)
        Catch ex As Exception
            GetUserShare = False
            Exit Function
        End Try
        Try

            xmlNode = xmlDoc.SelectSingleNode("//SHARES/SHARE[RESOURCE=" & FixXPath(Resource) & "]")
            If xmlNode Is Nothing Then
                GetUserShare = False
            Else
                GetUserShare = True
            End If

            GetUserShare = True
        Catch ex As Exception
            GetUserShare = False
        End Try
    End Function

    ''' <summary>
    ''' Records a resource in the current user's _Shares.xml, normalised to forward slashes and a
    ''' leading "/". It returns True only when a new SHARE was written and False for a duplicate or
    ''' any error.
    ''' </summary>
    Public Function AddShare(ByVal Resource As String, Optional ByVal Description As String = "") As Boolean
        Resource = Replace(Resource, "\", "/")
        Dim bIsFileShare As Boolean = False
        ' The file-root test ignores case but runs before the leading slash is added, so only
        ' resources that start directly with "$FILEROOT" count as file shares.
        If Left(Resource.ToUpper, 9) = "$FILEROOT" Then
            bIsFileShare = True
        End If

        ' if the resource we are adding has space in the folder name, the prefix / has been omitited crash....
        If Left(Resource, 1) <> "/" Then
            Resource = "/" & Resource
        End If

        If Description = "" Then
            If bIsFileShare Then
                ' Example: "$FILEROOT/Docs" becomes "/$FILEROOT/Docs", Mid(...,11) gives "/Docs",
                ' and the default description for user BOB is "FILEROOT/BOB/Docs".
                Description = "FILEROOT/" & Me.CurrentUser & Mid(Resource, 11)
            Else
                Description = Resource
            End If
        End If


        Dim xmlDoc As XmlDocument, sSharesXML As String, xmlNode0 As XmlNode
        Dim bFound As Boolean = False
        Dim sShareXML As String = ""

        sShareXML = GetPostofficeRootPath(Me.CurrentPostoffice) & "\MAILROOT\" & Me.CurrentUser & "\_Shares.xml"
        xmlDoc = New XmlDocument
        Try
            xmlDoc.Load(sShareXML)
        Catch ex As Exception
            xmlDoc.LoadXml("<SHARES></SHARES>")
        End Try
        Try

            ' InnerText escapes any markup in the description and resource, unlike the CDATA
            ' wrapping that AddConnection uses.
            xmlNode0 = xmlDoc.SelectSingleNode("//SHARES/SHARE[RESOURCE=" & FixXPath(Resource) & "]")
            If xmlNode0 Is Nothing Then
                xmlNode0 = xmlDoc.CreateElement("SHARE")
                Dim xmlNodeResource As XmlNode = xmlDoc.CreateElement("DESCRIPTION")
                xmlNodeResource.InnerText = Description
                xmlNode0.AppendChild(xmlNodeResource)
                xmlNodeResource = xmlDoc.CreateElement("RESOURCE")
                xmlNodeResource.InnerText = Resource
                xmlNode0.AppendChild(xmlNodeResource)
                xmlDoc.DocumentElement.AppendChild(xmlNode0)
                xmlDoc.Save(sShareXML)
                AddShare = True
                Exit Function
            End If
            AddShare = False
        Catch ex As Exception
            'Return error if exception detected
            AddShare = False
        End Try
    End Function

    ''' <summary>
    ''' Removes a SHARE from the current user's _Shares.xml. When asked, it also revokes every grant
    ''' listed in the resource's _Access.XML from each user's Security file and then deletes that
    ''' access file.
    ''' </summary>
    Public Function RemoveShare(ByVal Resource As String, Optional ByVal bRemoveACLs As Boolean = False) As Boolean
        ' SEC-1680

        If InStr(Resource, "..") > 0 Then
            Return False
        End If

        'This trick does not work if the resource is the file root, 
        'Like $fileroot/user/folder1/.ICS

        If InStr(Resource, ".ICS", CompareMethod.Text) > 0 And InStr(Resource, "/Calendar/", CompareMethod.Text) > 0 Then
            ' delete an ICS file
            ' hack to enable the delete of an ICS file from the share activex
            Dim sPath As String
            ' Calendar files are saved with a leading underscore, which AddICSFilesToShareList
            ' strips for display. Example: "/Calendar/Team.ics" maps back to
            ' "<root>\MAILROOT\BOB/Calendar/_Team.ics", and the result is True whether or not the
            ' delete works.
            sPath = GetPostofficeRootPath(Me.CurrentPostoffice) & "\MAILROOT\" & Me.CurrentUser & Replace(Resource, "/Calendar/", "/Calendar/_")
            Try
                System.IO.File.Delete(sPath)
            Catch ex As Exception

            End Try

            Return True
        End If

        Dim bIsFileShare As Boolean


        bIsFileShare = False
        If Left(Resource.ToUpper, 9) = "$FILEROOT" Then
            bIsFileShare = True
        End If


        Dim xmlDoc As XmlDocument, sSharesXML As String, xmlNode As XmlNode
        Dim bFound As Boolean = False
        Dim sPhysicalResource As String
        Dim sURI As String
        ' 30/06/10 - remove reference to CMS , was causing ME-12071 and ME-12073
        sSharesXML = GetPostofficeRootPath(Me.CurrentPostoffice) & "\MAILROOT\" & Me.CurrentUser & "\_Shares.xml"
        Resource = Replace(Resource, "\", "/")
        If Left(Resource, 1) <> "/" Then
            Resource = "/" & Resource
        End If
        sPhysicalResource = Resource.Replace("/", "\")
        If Left(sPhysicalResource, 1) = "\" Then sPhysicalResource = Mid(sPhysicalResource, 2)


        ' This URI is the one each user's Security entry is revoked under. It matches only entries
        ' stored in this same "SF:PO/USER/resource" form.
        sURI = BuildURI(Me.CurrentPostoffice, Me.CurrentUser, Resource)

        Dim sFilePath As String
        sFilePath = ""

        ' The path check runs outside the Try, so a resource that resolves outside the user's
        ' store throws to the caller.
        sFilePath = GetStorePathFromResource(Resource, Me.CurrentUser) & "\_Access.XML"
        xmlDoc = New XmlDocument
        Dim xmlDocAclToRemove As XmlDocument

        Try
            ' A missing or unreadable _Shares.xml goes to the outer catch and returns False, and
            ' in that case the ACL clean-up below does not run.
            xmlDoc.Load(sSharesXML)
            xmlNode = xmlDoc.SelectSingleNode("//SHARES/SHARE[RESOURCE=" & FixXPath(Resource) & "]")
            Dim sTemp As String
            If xmlNode Is Nothing Then

                xmlNode = xmlDoc.SelectSingleNode("//SHARES/SHARE[RESOURCE=" & FixXPath(Resource) & "]")

            End If
            If Not xmlNode Is Nothing Then
                xmlDoc.DocumentElement.RemoveChild(xmlNode)
                If xmlDoc.DocumentElement.ChildNodes.Count > 0 Then
                    xmlDoc.Save(sSharesXML)
                Else
                    Try
                        System.IO.File.Delete(sSharesXML)
                    Catch ex As Exception

                    End Try
                End If
                RemoveShare = True

            Else
                RemoveShare = False
            End If

            ' bypasses the remove share function , we always return true, even if the shares file does not exist sets objectstate to unchanged.
            RemoveShare = True

            ' The access file is read before it is deleted, so that every listed user's reverse
            ' entry can be revoked first.
            If bRemoveACLs Then
                xmlDocAclToRemove = New XmlDocument
                Try

                    xmlDocAclToRemove.Load(sFilePath)

                    Dim xmlNodeList As XmlNodeList

                    xmlNodeList = xmlDocAclToRemove.SelectNodes("//LIST/ITEM")

                    For Each xmlNode In xmlNodeList

                        Dim sAclUser As String
                        sAclUser = xmlNode.Attributes.GetNamedItem("USER").Value
                        ' Each ITEM must carry a USER attribute; one without it ends the loop in
                        ' the general catch, and the access file is not deleted.
                        RevokeAccess(sAclUser, sURI)

                    Next

                    File.Delete(sFilePath)

                Catch ex As FileNotFoundException
                    ' No access file means there are no grants to clear, so the removal still
                    ' counts as successful.
                    RemoveShare = True
                    Exit Function

                Catch ex As Exception
                    RemoveShare = False
                End Try
            End If

        Catch ex As Exception
            RemoveShare = False
        End Try
    End Function

    ''' <summary>
    ''' Adds a row for each *.ics file in the current user's Calendar folder to the share view. When
    ''' the caller passed Nothing, the view is created on the first file found. Because the view is
    ''' passed ByRef, the caller receives any view created here.
    ''' </summary>
    Private Sub AddICSFilesToShareList(ByRef dvCylaTia As DataView)
        Dim sDir As String
        Dim sFiles() As String, sFile As String, bHasTable As Boolean

        Dim newRow As DataRow
        Dim newColumn As DataColumn
        Dim ioTable As DataTable

        Try
            sDir = GetPostofficeRootPath(Me.CurrentPostoffice) & "\MAILROOT\" & Me.CurrentUser & "\Calendar"
            bHasTable = False

            For Each sFile In System.IO.Directory.GetFiles(sDir, "*.ics")
                ' The table is built only once and only when there is at least one file, so an
                ' empty Calendar folder leaves the view as Nothing.
                If Not bHasTable And dvCylaTia Is Nothing Then
                    ioTable = New DataTable("shares")

                    newColumn = New DataColumn("DESCRIPTION", GetType(System.String))
                    ioTable.Columns.Add(newColumn)

                    newColumn = New DataColumn("RESOURCE", GetType(System.String))
                    ioTable.Columns.Add(newColumn)
                    dvCylaTia = New DataView(ioTable)
                    bHasTable = True  ' we can forget about making new tables. This is a performance optimisation for no shares, but 500 calendars.
                End If

                newRow = dvCylaTia.Table.NewRow()
                ' The first character of the file name is dropped. Example: "_Team.ics" is listed
                ' as "/Calendar/Team.ics", which is the form RemoveShare maps back.
                newRow("RESOURCE") = "/Calendar/" & Mid(System.IO.Path.GetFileName(sFile), 2)
                newRow("DESCRIPTION") = "/Calendar/" & Mid(System.IO.Path.GetFileName(sFile), 2)
                dvCylaTia.Table.Rows.Add(newRow)
            Next
        Catch ex As Exception

        End Try
    End Sub

    ' Returns the list of shared folders/files/etc
    Public Function GetShares(Optional ByVal SortOrder As String = "", Optional ByVal bListPublishedResources As Boolean = False) As DataView
        ' Returns a view over the current user's _Shares.xml, optionally with published calendar
        ' files appended. A missing shares file returns Nothing before any calendar files are
        ' added.
        Dim MySharesFile As String
        Dim dv As DataView = Nothing
        Dim oDataSet1 As New DataSet
        Dim oNewRow As DataRow

        Try
            MySharesFile = GetPostofficeRootPath(Me.CurrentPostoffice) & "\MAILROOT\" & Me.CurrentUser & "\_Shares.xml"
            If Not System.IO.File.Exists(MySharesFile) Then
                Return Nothing
            End If
            oDataSet1.ReadXml(MySharesFile, XmlReadMode.InferSchema)
            If Err.Number = 0 Then
                ' A file with no inferable table leaves dv as Nothing, and AddICSFilesToShareList
                ' may still create a view from calendar files alone.
                If oDataSet1.Tables.Count > 0 Then
                    dv = New DataView(oDataSet1.Tables(0))

                    If bListPublishedResources Then
                        AddICSFilesToShareList(dv)
                    End If
                Else
                    ' here if we file share only folder management there is no '_shares.xml' file
                    ' however the DataView will be nothing when we come to AddrICSFilesToShareList 

                    If bListPublishedResources Then
                        AddICSFilesToShareList(dv)
                    End If
                End If
                Return dv
            Else
                If bListPublishedResources Then
                    AddICSFilesToShareList(dv)
                    Return dv
                Else
                    Return Nothing
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Delegates session validation for the postoffice and mailbox to modOption.ValidateSession.
    ''' </summary>
    Public Function ValidSession(ByVal SessionKey As String, ByVal Postoffice As String, ByVal Mailbox As String) As Boolean
        Dim bSuccess As Boolean
        bSuccess = modOption.ValidateSession(SessionKey, Postoffice, Mailbox)
        ValidSession = bSuccess
    End Function

    ''' <summary>
    ''' Delegates key creation for the postoffice and mailbox to modOption.GenerateSessionKey.
    ''' </summary>
    Public Function GetSessionKey(ByVal Postoffice As String, ByVal Mailbox As String) As String
        Dim sKey As String
        sKey = modOption.GenerateSessionKey(Postoffice, Mailbox)
        GetSessionKey = sKey
    End Function

    ''' <summary>
    ''' Forwards the licence check to Licensing; AllowSharing below does the same for sharing.
    ''' </summary>
    Public Shared Function AllowArchiving() As Boolean
        AllowArchiving = Licensing.AllowArchiving()
    End Function

    Public Shared Function AllowSharing() As Boolean
        AllowSharing = Licensing.AllowSharing()
    End Function
End Class
