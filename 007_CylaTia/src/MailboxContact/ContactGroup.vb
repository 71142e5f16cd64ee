Imports System.IO
Imports System.Xml

Namespace MailboxContact

    ''' <summary>
    ''' A contact group: a .GRP file in a contacts folder, named by its ListID, holding
    ''' &lt;GROUP&gt;&lt;NAME&gt;group name&lt;/NAME&gt;&lt;MEMBER&gt;member&lt;/MEMBER&gt;...&lt;/GROUP&gt;. A member is the
    ''' file name of a contact in the same folder, or a one-off address written
    ''' "X-CN=name:mailto:address".
    ''' </summary>
    Public Class ContactGroup
        Public Postoffice As String
        Public UserName As String
        Public RelativeFolderPath As String = "\Contacts"
        Public GroupName As String
        Public ListID As String

        Private Const OneOffPrefix As String = "X-CN="

        Friend Shared Function FolderPath(ByVal Postoffice As String, ByVal UserName As String, ByVal RelativeFolderPath As String) As String
            If String.IsNullOrEmpty(Postoffice) OrElse String.IsNullOrEmpty(UserName) OrElse (Postoffice & UserName & RelativeFolderPath).Contains("..") Then Return Nothing
            Dim sFolder As String = If(String.IsNullOrEmpty(RelativeFolderPath), "\Contacts", RelativeFolderPath.Replace("/", "\"))
            If Not sFolder.StartsWith("\") Then sFolder = "\" & sFolder
            Return Common.GetPostofficeRoot(Postoffice) & "\MAILROOT\" & UserName & sFolder
        End Function

        Friend Shared Function GroupFiles(ByVal sFolder As String) As List(Of String)
            If sFolder Is Nothing OrElse Not System.IO.Directory.Exists(sFolder) Then Return New List(Of String)
            Return System.IO.Directory.GetFiles(sFolder).Where(Function(f) Path.GetExtension(f).Equals(".GRP", StringComparison.OrdinalIgnoreCase)).ToList()
        End Function

        Friend Shared Function LoadGroup(ByVal sFile As String) As XmlDocument
            If sFile Is Nothing OrElse Not File.Exists(sFile) Then Return Nothing
            Dim oDoc As New XmlDocument
            Try
                oDoc.Load(sFile)
            Catch ex As XmlException
                Return Nothing
            End Try
            If oDoc.DocumentElement Is Nothing OrElse oDoc.DocumentElement.Name <> "GROUP" Then Return Nothing
            Return oDoc
        End Function

        Private Function GroupFile() As String
            Dim sFolder As String = FolderPath(Postoffice, UserName, RelativeFolderPath)
            If sFolder Is Nothing OrElse String.IsNullOrEmpty(ListID) OrElse ListID.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return Nothing
            Return Path.Combine(sFolder, ListID)
        End Function

        ''' <summary>Writes the group file: its name and members.</summary>
        Friend Function Save(ByVal Members As IEnumerable(Of String)) As Boolean
            Dim sFile As String = GroupFile()
            If sFile Is Nothing Then Return False
            Dim oDoc As New XmlDocument
            Dim oRoot As XmlElement = oDoc.CreateElement("GROUP")
            oDoc.AppendChild(oRoot)
            oRoot.AppendChild(oDoc.CreateElement("NAME")).InnerText = If(GroupName, "")
            For Each sMember In Members
                oRoot.AppendChild(oDoc.CreateElement("MEMBER")).InnerText = sMember
            Next
            oDoc.Save(sFile)
            Return True
        End Function

        ''' <summary>The members as stored.</summary>
        Friend Function Members() As List(Of String)
            Dim oDoc As XmlDocument = LoadGroup(GroupFile())
            If oDoc Is Nothing Then Return New List(Of String)
            Return oDoc.DocumentElement.SelectNodes("MEMBER").Cast(Of XmlElement).Select(Function(m) m.InnerText).ToList()
        End Function

        ''' <summary>Reads the group ListID names (sets GroupName); False when there is none.</summary>
        Public Function Fetch() As Boolean
            Dim oDoc As XmlDocument = LoadGroup(GroupFile())
            If oDoc Is Nothing Then Return False
            GroupName = If(oDoc.DocumentElement("NAME")?.InnerText, "")
            Return True
        End Function

        ''' <summary>Finds the group named GroupName (in any letter case) and sets ListID; False when there is none.</summary>
        Public Function FetchByName() As Boolean
            For Each sFile In GroupFiles(FolderPath(Postoffice, UserName, RelativeFolderPath))
                Dim oDoc As XmlDocument = LoadGroup(sFile)
                If oDoc IsNot Nothing AndAlso String.Equals(If(oDoc.DocumentElement("NAME")?.InnerText, ""), GroupName, StringComparison.OrdinalIgnoreCase) Then
                    ListID = Path.GetFileName(sFile)
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' The members (ContactId, FullName, Nickname, Email) whose name or address contains Filter: a
        ''' contact member is read from its contact file, a one-off member from its own text.
        ''' </summary>
        Public Function ListMembers(ByVal Filter As String, ByVal Mode As Integer) As DataView
            If String.IsNullOrEmpty(ListID) AndAlso Not FetchByName() Then Return Nothing
            If LoadGroup(GroupFile()) Is Nothing Then Return Nothing
            Dim dt As New DataTable("Members")
            dt.Columns.Add("ContactId", GetType(String))
            dt.Columns.Add("FullName", GetType(String))
            dt.Columns.Add("Nickname", GetType(String))
            dt.Columns.Add("Email", GetType(String))
            For Each sMember In Members()
                Dim sName As String = ""
                Dim sNickname As String = ""
                Dim sEmail As String = ""
                If sMember.StartsWith(OneOffPrefix, StringComparison.OrdinalIgnoreCase) Then
                    Dim aParts() As String = sMember.Substring(OneOffPrefix.Length).Split(New String() {":mailto:"}, StringSplitOptions.None)
                    sName = aParts(0)
                    If aParts.Length > 1 Then sEmail = aParts(1)
                Else
                    Dim oContact As New Contact With {.Postoffice = Postoffice, .UserName = UserName, .RelativeFolderPath = RelativeFolderPath, .MessageID = sMember}
                    oContact.GetContact()
                    sName = If(oContact.FullName, "")
                    sNickname = If(oContact.NickName, "")
                    sEmail = If(oContact.EMail, "")
                End If
                If Not String.IsNullOrEmpty(Filter) AndAlso sName.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) < 0 AndAlso sEmail.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                dt.Rows.Add(sMember, sName, sNickname, sEmail)
            Next
            Return New DataView(dt)
        End Function

        ''' <summary>Sets the members from a ";"-separated list; with Replace the old ones go, else the new are added.</summary>
        Public Function SetMembers(ByVal MemberList As String, ByVal Replace As Boolean) As Boolean
            If LoadGroup(GroupFile()) Is Nothing Then Return False
            Fetch()
            Dim l As List(Of String) = If(Replace, New List(Of String), Members())
            For Each sMember In If(MemberList, "").Split(";"c)
                If sMember.Trim().Length > 0 AndAlso Not l.Contains(sMember.Trim()) Then l.Add(sMember.Trim())
            Next
            Return Save(l)
        End Function

        ''' <summary>Takes the contact MessageID out of the group named GroupName.</summary>
        Public Function RemoveMemberFromGroupFile(ByVal MessageID As String) As Boolean
            If Not FetchByName() Then Return False
            Dim l As List(Of String) = Members()
            If l.RemoveAll(Function(m) String.Equals(m, MessageID, StringComparison.OrdinalIgnoreCase)) = 0 Then Return False
            Return Save(l)
        End Function
    End Class

    ''' <summary>The contact groups of a contacts folder.</summary>
    Public Class ContactGroups
        Public Postoffice As String
        Public UserName As String
        Public RelativeFolderPath As String = "\Contacts"

        Private Function NewGroup(ByVal ListID As String) As ContactGroup
            Return New ContactGroup With {.Postoffice = Postoffice, .UserName = UserName, .RelativeFolderPath = RelativeFolderPath, .ListID = ListID}
        End Function

        ''' <summary>The groups (ID = ListID, Name, ModifiedDate) whose name contains Filter.</summary>
        Public Function ListGroups(ByVal Filter As String) As DataView
            Dim dt As New DataTable("Groups")
            dt.Columns.Add("ID", GetType(String))
            dt.Columns.Add("Name", GetType(String))
            dt.Columns.Add("ModifiedDate", GetType(Date))
            Dim sFolder As String = ContactGroup.FolderPath(Postoffice, UserName, RelativeFolderPath)
            If sFolder Is Nothing Then Return Nothing
            For Each sFile In ContactGroup.GroupFiles(sFolder)
                Dim oDoc As XmlDocument = ContactGroup.LoadGroup(sFile)
                If oDoc Is Nothing Then Continue For
                Dim sName As String = If(oDoc.DocumentElement("NAME")?.InnerText, "")
                If Not String.IsNullOrEmpty(Filter) AndAlso sName.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                dt.Rows.Add(Path.GetFileName(sFile), sName, File.GetLastWriteTimeUtc(sFile))
            Next
            Return New DataView(dt)
        End Function

        ''' <summary>Creates an empty group named Name (with a new ListID); Nothing when the folder is missing.</summary>
        Public Function AddGroup(ByVal Name As String) As ContactGroup
            Dim sFolder As String = ContactGroup.FolderPath(Postoffice, UserName, RelativeFolderPath)
            If sFolder Is Nothing OrElse Not System.IO.Directory.Exists(sFolder) Then Return Nothing
            Dim oGroup As ContactGroup = NewGroup(StoreLibrary.getGUID() & ".GRP")
            oGroup.GroupName = Name
            If Not oGroup.Save(New List(Of String)) Then Return Nothing
            Return oGroup
        End Function

        ''' <summary>Renames group ListID and, when Members is not Nothing, replaces its members (";"-separated).</summary>
        Public Function UpdateGroup(ByVal ListID As String, ByVal Name As String, ByVal Members As String) As Boolean
            Dim oGroup As ContactGroup = NewGroup(ListID)
            If Not oGroup.Fetch() Then Return False
            Dim l As List(Of String) = oGroup.Members()
            If Name IsNot Nothing Then oGroup.GroupName = Name
            If Members IsNot Nothing Then l = Members.Split(";"c).Select(Function(m) m.Trim()).Where(Function(m) m.Length > 0).ToList()
            Return oGroup.Save(l)
        End Function
    End Class

End Namespace
