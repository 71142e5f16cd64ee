' Manages per-device ActiveSync state kept as folders under the configuration directory, laid out
' as ActiveSync\postoffice\mailbox\device with an optional _Device.xml in each device folder.
' Postoffice and MailboxName must be set before ListDevices or DeleteDeviceCache is called, and
' DeleteDeviceCache also needs DeviceID. ListDevices turns the mailbox's device folders into a
' DataView keyed on folder name and takes each device type from GetEASDeviceInfo.
' DeleteDeviceCache removes one device folder recursively. IsBelow resolves full paths so that
' device reads and deletes stay inside the expected subtree.
Imports System.IO
Imports System.Xml

Namespace Administration
''' <summary>
''' MarshalByRefObject lets instances be used by reference across application domain boundaries
''' instead of being copied.
''' </summary>
Public Class EAS
    Inherits System.MarshalByRefObject


    Public Structure EASDEVICEINFO
        Public DeviceID As String
        Public Host As String
        Public UserAgent As String
        Public DeviceType As String
        Public ClientVersion As String


    End Structure

    Private PostofficeVal As String
    Private MailboxNameVal As String
    Private DeviceIDVal As String

    Public Function GetConfigRoot() As String
        ' If the registry read raises, Resume Next skips the second assignment and the empty
        ' string set first is returned.
        On Error Resume Next

        GetConfigRoot = ""

        GetConfigRoot = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\" & "CylaTia\", "Configuration Directory", "", "")
    End Function

    Public Function GetEASAccountRoot(ByVal Postoffice As String, ByVal Mailbox As String) As String
        On Error Resume Next

        GetEASAccountRoot = ""

        ' E.g. root C:\Cfg, Postoffice PO and Mailbox joe give C:\Cfg\ActiveSync\PO\joe; parts are
        ' joined unchecked.
        GetEASAccountRoot = GetConfigRoot() & "\ActiveSync\" & Postoffice & "\" & Mailbox
    End Function

    Public Function GetDeviceIDFromFilename(ByVal Filename As String) As String
        Dim StartofThreadID As Integer
        Dim ReturnVal As String = ""
        ' InStr is 1-based, so Left keeps up to and including the bracket: "[abc]-17" finds "]-"
        ' at 5 and returns "[abc]"; no marker gives "".
        StartofThreadID = InStr(Filename, "]-")
        If StartofThreadID <> 0 Then
            ReturnVal = Left(Filename, StartofThreadID)
        End If
        Return ReturnVal
    End Function

    Public Function GetEASDeviceInfo(ByVal Postoffice As String, ByVal Mailbox As String, ByVal DeviceID As String, ByRef DeviceInfo As EASDEVICEINFO) As Int64

        Dim eascontext As String
        Dim DeviceXML As String
        Dim xmlDoc As XmlDocument
        Dim RetVal As Int64 = 0
        eascontext = GetEASAccountRoot(Postoffice, Mailbox) & "\" & DeviceID

        DeviceXML = eascontext & "\_Device.xml"

        ' Only DeviceID is set unconditionally; the other ByRef fields keep the caller's values
        ' unless their element is found.
        DeviceInfo.DeviceID = DeviceID

        ' The device folder must lie strictly below the mailbox folder, so a DeviceID of "..\x" or
        ' an empty one, which resolves to the mailbox folder itself, gives 0 before any file
        ' access.
        If IsBelow(GetEASAccountRoot(Postoffice, Mailbox), eascontext) AndAlso System.IO.File.Exists(DeviceXML) Then
            Try

                xmlDoc = New XmlDocument()
                ' With no resolver, the loader does not fetch external DTDs or entities referenced
                ' by the file.
                xmlDoc.XmlResolver = Nothing
                xmlDoc.Load(DeviceXML)
                Dim child As XmlNode
                ' This matches only a root element named Device; once it exists the result is 1
                ' even if none of the four children are present.
                child = xmlDoc.SelectSingleNode("Device")
                If Not IsNothing(child) Then

                    If Not IsNothing(child.SelectSingleNode("Host")) Then
                        ' InnerXml returns markup, so escaped characters stay escaped, e.g. a&b
                        ' comes back as a&amp;b.
                        DeviceInfo.Host = child.SelectSingleNode("Host").InnerXml
                    End If

                    If Not IsNothing(child.SelectSingleNode("UserAgent")) Then
                        DeviceInfo.UserAgent = child.SelectSingleNode("UserAgent").InnerXml
                    End If

                    If Not IsNothing(child.SelectSingleNode("DeviceType")) Then
                        DeviceInfo.DeviceType = child.SelectSingleNode("DeviceType").InnerXml
                    End If

                    If Not IsNothing(child.SelectSingleNode("ClientVersion")) Then
                        DeviceInfo.ClientVersion = child.SelectSingleNode("ClientVersion").InnerXml
                    End If

                    RetVal = 1

                End If
            Catch ex As Exception
                RetVal = 0
            End Try
        End If

        Return RetVal
    End Function


    Public Function DeleteDeviceCache() As Int64
        Dim AccountDir As String
        Dim DeviceDir As String
        Dim RetVal As Int64 = 0
        ' An unset DeviceID is Nothing, and Length would throw here.
        If DeviceID.Length > 0 Then

            AccountDir = GetEASAccountRoot(PostofficeVal, MailboxNameVal)
            DeviceDir = AccountDir & "\" & DeviceID
            ' The first check keeps Postoffice and MailboxName inside the ActiveSync tree. The
            ' second keeps DeviceID inside the mailbox folder and stops it from naming that folder
            ' itself. Any delete failure leaves 0.
            If IsBelow(GetConfigRoot() & "\ActiveSync", AccountDir) AndAlso IsBelow(AccountDir, DeviceDir) Then
                Try
                    System.IO.Directory.Delete(DeviceDir, True)
                    RetVal = 1
                Catch ex As Exception
                End Try
            End If
        End If
        Return RetVal
    End Function

    Private Function IsBelow(ByVal ParentDir As String, ByVal ChildDir As String) As Boolean
        Try
            ' GetFullPath resolves parts such as ".."; trimming and re-adding one separator makes
            ' C:\A match C:\A\B but not C:\AB or C:\A. Invalid paths throw and give False.
            Dim FullParent As String = Path.GetFullPath(ParentDir).TrimEnd(Path.DirectorySeparatorChar)
            Dim FullChild As String = Path.GetFullPath(ChildDir).TrimEnd(Path.DirectorySeparatorChar)
            Return FullChild.StartsWith(FullParent & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function ListDevices(Optional ByVal SortOrder As String = "") As DataView

        Dim dv As DataView = Nothing
        Dim eascontext As String
        Dim dtDirectories As DataTable
        Dim sDevice As String

        Dim thisdirectory As String
        Dim devicekey As DataColumn()
        Dim DeviceInfo As EAS.EASDEVICEINFO

        eascontext = GetEASAccountRoot(PostofficeVal, MailboxNameVal)

        dtDirectories = New DataTable


        dtDirectories.Columns.Add("DEVICE", GetType(String))
        dtDirectories.Columns.Add("DEVICETYPE", GetType(String))
        dtDirectories.Columns.Add("USERAGENT", GetType(String))
        dtDirectories.Columns.Add("HOST", GetType(String))
        dtDirectories.Columns.Add("CLIENTVERSION", GetType(String))
        dtDirectories.Columns.Add("DISPLAY", GetType(String))
        dtDirectories.Columns.Add("DESCRIPTION", GetType(String))

        ReDim Preserve devicekey(1)
        devicekey.SetValue(dtDirectories.Columns("DEVICE"), 0)
        dtDirectories.PrimaryKey = devicekey


        dv = New DataView(dtDirectories)

        Try

            ' Only direct subfolders are read; a missing mailbox folder throws, and like any error
            ' here it yields Nothing rather than a partial table.
            For Each thisdirectory In System.IO.Directory.GetDirectories(eascontext)
                sDevice = System.IO.Path.GetFileName(thisdirectory)

                DeviceInfo = New EAS.EASDEVICEINFO
                If Not dv.Table.Rows.Contains(sDevice) Then
                    Dim newrow As System.Data.DataRow
                    newrow = dv.Table.NewRow
                    Dim sFolderDisplayName As String
                    sFolderDisplayName = "[" & sDevice & "]"

                    newrow("DEVICE") = sDevice

                    ' The Int64 result is read as a Boolean, so 1 takes the device type;
                    ' USERAGENT, HOST and CLIENTVERSION stay DBNull.
                    If GetEASDeviceInfo(PostofficeVal, MailboxNameVal, sDevice, DeviceInfo) Then

                        newrow("DEVICETYPE") = DeviceInfo.DeviceType
                    Else
                        newrow("DEVICETYPE") = ""
                    End If


                    newrow("DISPLAY") = sFolderDisplayName
                    newrow("DESCRIPTION") = sFolderDisplayName


                    dv.Table.Rows.Add(newrow)

                End If

            Next


            If SortOrder.Length > 0 Then
            End If


        Catch ex As Exception
            dv = Nothing
        End Try

        Return dv

    End Function


    Public Property DeviceID() As String
        Get
            Return DeviceIDVal
        End Get
        Set(ByVal Value As String)
            DeviceIDVal = Value
        End Set
    End Property

    ''' <summary>
    ''' Postoffice and MailboxName go into paths as given; only DeleteDeviceCache checks them with
    ''' IsBelow.
    ''' </summary>
    Public Property Postoffice() As String
        Get
            Return PostofficeVal
        End Get
        Set(ByVal Value As String)
            PostofficeVal = Value
        End Set
    End Property

    Public Property MailboxName() As String
        Get
            Return MailboxNameVal
        End Get
        Set(ByVal Value As String)
            MailboxNameVal = Value
        End Set
    End Property

End Class
End Namespace
