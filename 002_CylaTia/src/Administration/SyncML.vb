' Manages the files that record SyncML devices for a mailbox. The Postoffice and MailboxName
' properties pick the account folder, which is the configuration root from the registry plus
' Postoffices\SyncML\<postoffice>\<mailbox>. Device IDs are turned into bracketed, file-safe
' internal IDs that prefix each device's files as "[id]-...". GetDeviceIDFromFilename recovers
' that prefix. ListDevices walks the account folder, reduces each file to its prefix, and reads
' device details from "<id>-DevInf.xml" in the shared SyncML folder. DeleteCache needs DeviceID,
' Postoffice and MailboxName set first. It removes the device's files and then its entry in
' SyncMLDevices.xml.
Imports Microsoft.VisualBasic
Imports System
Imports System.ServiceProcess
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting
Imports System.Net.Mail
Imports System.Xml

Namespace Administration
''' <summary>
''' Class which provides management functions for the syncml history store
''' </summary>
''' <remarks></remarks>
Public Class SyncML
    Inherits System.MarshalByRefObject

    ''' <summary>
    ''' Holds the values read from a DevInf document: DevID, Man, Mod, DevTyp, SwV, HwV and FwV. A
    ''' field whose element is absent keeps whatever value it had before the read.
    ''' </summary>
    Public Structure SYNCMLDEVICEINFO
        Public DeviceID As String
        Public Manufacturer As String
        Public Model As String
        Public DeviceType As String
        Public SoftwareVersion As String
        Public FirmwareVersion As String
        Public HardwareVersion As String
    End Structure

    ''' <summary>
    ''' Postoffice, mailbox and device ID set through the properties below. Every path-building
    ''' method reads them, so they must be set before DeleteInternalDataFiles, DeleteCache or
    ''' ListDevices.
    ''' </summary>
    Private PostofficeVal As String
    Private MailboxNameVal As String
    Private DeviceIDVal As String

    Public Function GetConfigRoot() As String
        ' With On Error Resume Next and the result preset to "", a failing registry read returns
        ' an empty string instead of raising.
        On Error Resume Next
        GetConfigRoot = ""
        GetConfigRoot = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\", "Configuration Directory", "", "")

    End Function

    Public Function GetSyncMLAccountRoot(ByVal Postoffice As String, ByVal Mailbox As String) As String
        On Error Resume Next
        GetSyncMLAccountRoot = ""

        ' For example, root "C:\Cfg", postoffice "main" and mailbox "sales" give
        ' "C:\Cfg\Postoffices\SyncML\main\sales". An empty root yields a path starting at
        ' "\Postoffices".
        GetSyncMLAccountRoot = GetConfigRoot() + "\Postoffices\SyncML\" + Postoffice + "\" + Mailbox

    End Function

    Public Function GetSyncMLRoot() As String
        On Error Resume Next
        GetSyncMLRoot = ""

        GetSyncMLRoot = GetConfigRoot() + "\SyncML"

    End Function

    Public Function GetInternalDeviceID(ByVal DeviceID As String) As String

        Dim lc_DeviceID As String

        lc_DeviceID = DeviceID

        ' The doubled backslash is replaced before the single one, so "\\" becomes one underscore
        ' rather than two. For example, "a\\b:c" becomes "a_b:c", then "a_b_c", then "[a_b_c]".
        lc_DeviceID = Replace(lc_DeviceID, "\\", "_")
        lc_DeviceID = Replace(lc_DeviceID, "/", "_")
        lc_DeviceID = Replace(lc_DeviceID, "\", "_")
        lc_DeviceID = Replace(lc_DeviceID, ":", "_")
        lc_DeviceID = Replace(lc_DeviceID, "*", "_")
        lc_DeviceID = Replace(lc_DeviceID, "?", "_")
        lc_DeviceID = Replace(lc_DeviceID, "<", "_")
        lc_DeviceID = Replace(lc_DeviceID, ">", "_")
        lc_DeviceID = Replace(lc_DeviceID, "|", "_")

        ' The brackets let GetDeviceIDFromFilename find the end of the ID by searching for "]-".
        lc_DeviceID = "[" & lc_DeviceID & "]"

        Return lc_DeviceID

    End Function

    Public Function GetDeviceIDFromFilename(ByVal Filename As String) As String

        Dim pos As Integer
        Dim lc_Filename As String = ""
        ' InStr is 1-based and returns the position of "]", so Left keeps the prefix up to and
        ' including the bracket. For example, "[a_b_c]-DevInf.xml" gives 7 and "[a_b_c]". A name
        ' without "]-" returns "".
        pos = InStr(Filename, "]-")
        If pos <> 0 Then
            lc_Filename = Left(Filename, pos)
        End If
        Return lc_Filename

    End Function

    ''' <summary>
    ''' Returns 1 when a DevInf element is found, and 0 when the file is missing, has no DevInf
    ''' root, or fails to load or query. It reads "&lt;DeviceID&gt;-DevInf.xml" from the shared
    ''' SyncML folder, not the account folder, so callers pass the bracketed internal ID.
    ''' </summary>
    Public Function GetSyncMLDeviceInfo(ByVal DeviceID As String, ByRef DeviceInfo As SYNCMLDEVICEINFO) As Long
        Dim i As Long
        Dim sDevInfFile As String

        i = 0

        sDevInfFile = GetSyncMLRoot() + "\" + DeviceID + "-DevInf.xml"

        If File.Exists(sDevInfFile) = True Then
            Dim bXmlns As Boolean = False

            Try

                Dim DevInfoXMLDoc As XmlDocument = New XmlDocument
                ' Without a resolver, loading does not fetch external DTDs or entities the
                ' document references.
                DevInfoXMLDoc.XmlResolver = Nothing
                Dim CurrentNode As XmlNode
                DevInfoXMLDoc.Load(sDevInfFile)

                Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(DevInfoXMLDoc.NameTable)
                nsmgr.AddNamespace("syncmlNS", "syncml:devinf")
                ' Looks for an unqualified DevInf first. Only if that fails does it try the
                ' "syncml:devinf" namespace, and bXmlns then routes every child lookup through the
                ' prefix.
                CurrentNode = DevInfoXMLDoc.SelectSingleNode("DevInf")

                If IsNothing(CurrentNode) Then
                    CurrentNode = DevInfoXMLDoc.SelectSingleNode("syncmlNS:DevInf", nsmgr)
                    If Not IsNothing(CurrentNode) Then
                        bXmlns = True
                    End If
                End If

                If Not IsNothing(CurrentNode) Then
                    If bXmlns = False Then
                        If Not IsNothing(CurrentNode.SelectSingleNode("DevID")) Then
                            ' InnerXml returns markup, so a value "A&B" comes back as "A&amp;B".
                            DeviceInfo.DeviceID = CurrentNode.SelectSingleNode("DevID").InnerXml
                        End If
                        If Not IsNothing(CurrentNode.SelectSingleNode("Man")) Then
                            DeviceInfo.Manufacturer = CurrentNode.SelectSingleNode("Man").InnerXml
                        End If
                        If Not IsNothing(CurrentNode.SelectSingleNode("Mod")) Then
                            DeviceInfo.Model = CurrentNode.SelectSingleNode("Mod").InnerXml
                        End If
                        If Not IsNothing(CurrentNode.SelectSingleNode("SwV")) Then
                            DeviceInfo.SoftwareVersion = CurrentNode.SelectSingleNode("SwV").InnerXml
                        End If
                        If Not IsNothing(CurrentNode.SelectSingleNode("HwV")) Then
                            DeviceInfo.HardwareVersion = CurrentNode.SelectSingleNode("HwV").InnerXml
                        End If
                        If Not IsNothing(CurrentNode.SelectSingleNode("FwV")) Then
                            DeviceInfo.FirmwareVersion = CurrentNode.SelectSingleNode("FwV").InnerXml
                        End If
                        If Not IsNothing(CurrentNode.SelectSingleNode("DevTyp")) Then
                            DeviceInfo.DeviceType = CurrentNode.SelectSingleNode("DevTyp").InnerXml
                        End If
                    Else        'bXmlns = True
                        If Not IsNothing(CurrentNode.SelectSingleNode("syncmlNS:DevID", nsmgr)) Then
                            DeviceInfo.DeviceID = CurrentNode.SelectSingleNode("syncmlNS:DevID", nsmgr).InnerXml
                        End If
                        If Not IsNothing(CurrentNode.SelectSingleNode("syncmlNS:Man", nsmgr)) Then
                            DeviceInfo.Manufacturer = CurrentNode.SelectSingleNode("syncmlNS:Man", nsmgr).InnerXml
                        End If
                        If Not IsNothing(CurrentNode.SelectSingleNode("syncmlNS:Mod", nsmgr)) Then
                            DeviceInfo.Model = CurrentNode.SelectSingleNode("syncmlNS:Mod", nsmgr).InnerXml
                        End If
                        If Not IsNothing(CurrentNode.SelectSingleNode("syncmlNS:SwV", nsmgr)) Then
                            DeviceInfo.SoftwareVersion = CurrentNode.SelectSingleNode("syncmlNS:SwV", nsmgr).InnerXml
                        End If
                        If Not IsNothing(CurrentNode.SelectSingleNode("syncmlNS:HwV", nsmgr)) Then
                            DeviceInfo.HardwareVersion = CurrentNode.SelectSingleNode("syncmlNS:HwV", nsmgr).InnerXml
                        End If
                        If Not IsNothing(CurrentNode.SelectSingleNode("syncmlNS:FwV", nsmgr)) Then
                            DeviceInfo.FirmwareVersion = CurrentNode.SelectSingleNode("syncmlNS:FwV", nsmgr).InnerXml
                        End If
                        If Not IsNothing(CurrentNode.SelectSingleNode("syncmlNS:DevTyp", nsmgr)) Then
                            DeviceInfo.DeviceType = CurrentNode.SelectSingleNode("syncmlNS:DevTyp", nsmgr).InnerXml
                        End If
                    End If

                    ' Success is reported once DevInf exists, even if none of its child elements
                    ' were present.
                    i = 1
                End If

            Catch ex As Exception
                i = 0
            End Try
        End If

        Return i

    End Function

    Public Function DeleteInternalDataFiles(ByVal InternalDeviceID As String) As Long

        Dim sRoot As String = GetSyncMLAccountRoot(PostofficeVal, MailboxNameVal)
        Dim sFilename As String = ""
        Dim sFile As String = ""
        Dim Ret As Long

        Ret = 0

        ' Without this guard an empty ID would make the pattern "-" and match, and delete, nearly
        ' every XML file in the account folder.
        If InternalDeviceID.Length = 0 Then
            Return 0
        End If

        Try
            For Each sFile In IO.Directory.GetFiles(sRoot, "*.xml")
                sFilename = Path.GetFileName(sFile)

                ' InStr does a case-sensitive search anywhere in the name, and a nonzero position
                ' counts as True. For "[a_b_c]", files such as "[a_b_c]-DevInf.xml" are deleted.
                If InStr(sFilename, InternalDeviceID & "-", CompareMethod.Binary) Then
                    File.Delete(sFile)
                End If
            Next
            ' 1 means the whole folder was scanned. An exception part-way leaves earlier deletions
            ' done and returns 0.
            Ret = 1
        Catch ex As Exception
            Ret = 0
        End Try
        Return Ret

    End Function

    Public Function DeleteCache() As Long

        Dim File As String
        Dim Ret As Long
        Dim sFilename As String = ""
        Dim sInternalDeviceID As String = ""

        ' DeviceID starts as Nothing, so calling this before setting it throws at .Length instead
        ' of returning 0.
        If DeviceID.Length = 0 Then
            Return 0
        End If

        Ret = 0

        sInternalDeviceID = GetInternalDeviceID(DeviceID)

        Dim lc_Path As String

        lc_Path = GetSyncMLAccountRoot(PostofficeVal, MailboxNameVal)

        lc_Path = lc_Path + "\" + "Devices"

        Try
            For Each File In IO.Directory.GetFiles(lc_Path, "*.xml")
                sFilename = Path.GetFileName(File)

                ' Only the exact file "<internal id>-DevData.xml" in the account's Devices
                ' subfolder is removed. A missing folder is swallowed by the empty Catch.
                If sFilename = sInternalDeviceID & "-DevData.xml" Then
                    System.IO.File.Delete(File)
                End If

            Next
        Catch ex As Exception
        End Try

        ' The result is ignored, so a failure here does not change the return value.
        DeleteInternalDataFiles(sInternalDeviceID)

        Dim SyncMLConfigFile As String

        SyncMLConfigFile = GetConfigRoot() & "\SyncML\SyncMLDevices.xml"

        If System.IO.File.Exists(SyncMLConfigFile) = True Then

            ' do an xml load of the config file.
            ' look through all of the devices.
            ' delete the one with the specified id.

            Dim XmlDoc As XmlDocument
            XmlDoc = New XmlDocument
            XmlDoc.XmlResolver = Nothing

            Try

                XmlDoc.Load(SyncMLConfigFile)

                Dim Node As XmlNode
                Dim DeviceNode As Object
                Dim attrValue As String = ""
                Dim bFound As Boolean = False

                Node = XmlDoc.SelectSingleNode("Devices")

                If Not IsNothing(Node) Then

                    Dim NodeList As XmlNodeList
                    NodeList = Node.SelectNodes("Device")
                    bFound = False
                    For Each DeviceNode In NodeList
                        ' DeviceNode is Object, so this call is late-bound. A Device element
                        ' without an ID attribute makes .Value fail, which lands in the Catch
                        ' below before anything is saved.
                        attrValue = DeviceNode.Attributes.GetNamedItem("ID").Value
                        ' Matches the raw DeviceID, not the bracketed internal form used for file
                        ' names.
                        If attrValue = DeviceID Then
                            'Do the delete here
                            Node.RemoveChild(DeviceNode)
                            bFound = True
                        End If
                    Next

                    ' The file is rewritten only when at least one element was removed.
                    If bFound = True Then
                        XmlDoc.Save(SyncMLConfigFile)
                    End If

                End If

            Catch ex As Exception

            End Try

        End If

        ' Returns 1 whenever DeviceID is set, whatever happened in the steps above.
        Ret = 1

        Return Ret

    End Function

    Public Function ListDevices(Optional ByVal SortOrder As String = "") As DataView

        Dim sFile As String
        Dim Keys() As DataColumn
        Dim DataView As DataView = Nothing
        Dim Row As DataRow
        Dim sInternalDeviceID As String
        Dim sRoot As String = GetSyncMLAccountRoot(PostofficeVal, MailboxNameVal)
        Dim DevInfo As SYNCMLDEVICEINFO
        Dim mDataTable As DataTable


        mDataTable = New DataTable

        mDataTable.Columns.Add("INTERNAL_DEVICEID", GetType(String))
        mDataTable.Columns.Add("DEVICE", GetType(String))
        mDataTable.Columns.Add("DISPLAY", GetType(String))
        mDataTable.Columns.Add("DESCRIPTION", GetType(String))

        ReDim Preserve Keys(1)
        Keys.SetValue(mDataTable.Columns("INTERNAL_DEVICEID"), 0)
        ' The primary key on INTERNAL_DEVICEID makes Rows.Contains below a keyed lookup. That
        ' lookup reduces the many files sharing one prefix to one row per device.
        mDataTable.PrimaryKey = Keys

        DataView = New DataView(mDataTable)


        Try
            For Each sFile In IO.Directory.GetFiles(sRoot, "*.xml")

                Row = DataView.Table.NewRow

                sInternalDeviceID = ""

                sFile = Path.GetFileName(sFile)

                sInternalDeviceID = GetDeviceIDFromFilename(sFile)

                DevInfo = New SYNCMLDEVICEINFO

                ' A file name lacking "]-" yields "" here. It is then looked up like any other ID
                ' and produces a row only if a matching DevInf file exists.
                If DataView.Table.Rows.Contains(sInternalDeviceID) = False Then
                    If GetSyncMLDeviceInfo(sInternalDeviceID, DevInfo) Then

                        Row.Item("INTERNAL_DEVICEID") = sInternalDeviceID

                        Row.Item("DEVICE") = DevInfo.DeviceID

                        ' For example, DeviceID "IMEI1", manufacturer "Maker" and model "X1" give
                        ' "[IMEI1] - Maker (X1)". DESCRIPTION holds the same text.
                        Row.Item("DISPLAY") = "[" & DevInfo.DeviceID & "]" & " - " & DevInfo.Manufacturer & " (" & DevInfo.Model & ")"

                        Row.Item("DESCRIPTION") = "[" & DevInfo.DeviceID & "]" & " - " & DevInfo.Manufacturer & " (" & DevInfo.Model & ")"

                        DataView.Table.Rows.Add(Row)

                    End If
                End If
            Next
            If SortOrder.Length > 0 Then
            End If
        Catch ex As Exception
            ' Any failure, including a missing account folder, returns Nothing rather than the
            ' rows gathered so far.
            DataView = Nothing
        End Try

        Return DataView

    End Function

    Public Property DeviceID() As String
        Get
            Return DeviceIDVal
        End Get
        Set(ByVal value As String)
            DeviceIDVal = value
        End Set
    End Property

    Public Property Postoffice() As String
        Get
            Return PostofficeVal
        End Get
        Set(ByVal value As String)
            PostofficeVal = value
        End Set
    End Property

    Public Property MailboxName() As String
        Get
            Return MailboxNameVal
        End Get
        Set(ByVal value As String)
            MailboxNameVal = value
        End Set
    End Property

End Class
End Namespace
