' Gives shared access to the administration settings list, which is fetched through GetSettingList
' and searched by id to render a setting, read its value or apply posted form values.
' LoadXMLSettngsFromList mirrors that list, together with a fixed table of named sources, into the
' shared xmlSettings document. ExpandSettingSource builds that document on first use and queries
' it to turn a short source prefix into a full source string. The instance helpers build JSON
' fragments in a StringBuilder, and they rely on each other's comma rules. The remaining functions
' list or set registry-backed reverse DNS blacklist flags, IP addresses and fixed option lists for
' selection controls.
Imports System.Text
Imports System.Xml
Imports System.IO
Imports System.Xml.Serialization
Imports CylaTia.Administration.SettingsHelper
Imports CylaTia.Administration.IniSupport
Imports CylaTia.Administration.RegistryAccess

Namespace Administration
Partial Public Class Settings

    ''' <summary>
    ''' Any exception yields an empty string. This includes an unknown name, because GetControl then
    ''' returns Nothing and the call to Write on it throws, which is caught here.
    ''' </summary>
    Public Shared Function RenderSetting(ByVal sName As String, Optional ByVal bShowLabel As Boolean = True, Optional ByVal sLang As String = "en", Optional ByRef Params As System.Collections.Specialized.NameValueCollection = Nothing) As String
        Try
            Return GetControl(sName).Write(sLang, bShowLabel, Params)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' This mirrors RenderSetting, but any failure, including an unknown name, returns sDefault
    ''' instead of an empty string.
    ''' </summary>
    Public Shared Function GetControlValue(ByVal sName As String, Optional ByVal sDefault As String = "", Optional ByRef Params As Dictionary(Of String, String) = Nothing) As String
        Try
            Return GetControl(sName).GetValue(Params, sDefault)
        Catch ex As Exception
            Return sDefault
        End Try
    End Function

    ''' <summary>
    ''' Each call asks GetSettingList for the list and scans it in order. The first entry whose key
    ''' equals sName exactly (case-sensitive) wins, so a later duplicate id is never reached.
    ''' Nothing means no match.
    ''' </summary>
    Public Overloads Shared Function GetControl(ByVal sName As String, Optional ByVal arrParams As Dictionary(Of String, String) = Nothing) As Setting
        Dim lstSettings As List(Of KeyValuePair(Of String, Setting)) = GetSettingList(arrParams)

        For Each myPair As KeyValuePair(Of String, Setting) In lstSettings
            If myPair.Key = sName Then
                Try
                    Return myPair.Value
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' The match is exact and the first one wins. An unknown id returns an empty string.
    ''' </summary>
    Public Shared Function GetLabel(ByVal sLabelId As String, Optional ByVal sLang As String = "",
                                    Optional ByVal Format As OutputFormat = OutputFormat.HTML) As String
        Dim myValue As String = ""
        Dim lstTranslations As List(Of KeyValuePair(Of String, String)) = GetTranslations()
        For Each myPair As KeyValuePair(Of String, String) In lstTranslations
            If myPair.Key = sLabelId Then
                ' In Visual Basic "\r\n" is the literal four characters backslash, r, backslash,
                ' n, not a line break. Translations therefore store that text, and it is turned
                ' into <br/> for HTML or into a real newline for other formats.
                If Format = OutputFormat.HTML Then
                    myValue = myPair.Value.Replace("\r\n", "<br/>")
                Else
                    myValue = myPair.Value.Replace("\r\n", vbNewLine)
                End If
                Exit For
            End If
        Next

        Return myValue
    End Function

    ''' <summary>
    ''' The entry is keyed by the setting's id with no duplicate check, so GetControl later returns
    ''' only the first of any repeated id. The result is always True.
    ''' </summary>
    Shared Function AddSetting(ByRef lstSettings As List(Of KeyValuePair(Of String, Setting)),
                                ByRef NewSetting As Setting) As Boolean
        lstSettings.Add(New KeyValuePair(Of String, Setting)(NewSetting.id, NewSetting))
        Return True
    End Function

    ''' <summary>
    ''' An attribute is written only for a non-empty value. Readers of the document must therefore
    ''' treat a missing attribute as an empty or Nothing property.
    ''' </summary>
    Shared Sub AppendPropertyAsAttribute(ByRef oXMLDoc As XmlDocument, ByRef oXMLParent As XmlElement,
                                         ByVal sName As String, ByVal sValue As String)

        If Not String.IsNullOrEmpty(sValue) Then
            Dim oAttr As XmlAttribute = oXMLDoc.CreateAttribute(sName)
            oAttr.Value = sValue
            oXMLParent.Attributes.Append(oAttr)
        End If

    End Sub

    Shared Sub AppendSource(ByRef oSource As SettingSource, ByRef oXMLDoc As XmlDocument, ByRef oXMLParent As XmlElement)
        Dim oNewElement As XmlElement = oXMLDoc.CreateElement("source")
        AppendPropertyAsAttribute(oXMLDoc, oNewElement, "name", oSource.Name)
        AppendPropertyAsAttribute(oXMLDoc, oNewElement, "value", oSource.Value)

        oXMLParent.AppendChild(oNewElement)
    End Sub

    ''' <summary>
    ''' The setting's properties become lowercase attributes, and keyname becomes the text of a
    ''' child &lt;key&gt; element, not an attribute.
    ''' </summary>
    Shared Sub AppendSetting(ByRef oSetting As Setting, ByRef oXMLDoc As XmlDocument, ByRef oXMLParent As XmlElement)

        Dim oNewElement As XmlElement = oXMLDoc.CreateElement("setting")
        AppendPropertyAsAttribute(oXMLDoc, oNewElement, "id", oSetting.id)
        AppendPropertyAsAttribute(oXMLDoc, oNewElement, "tag", oSetting.tag)
        AppendPropertyAsAttribute(oXMLDoc, oNewElement, "datatype", oSetting.datatype)
        AppendPropertyAsAttribute(oXMLDoc, oNewElement, "template", oSetting.template)
        AppendPropertyAsAttribute(oXMLDoc, oNewElement, "control", oSetting.control)
        AppendPropertyAsAttribute(oXMLDoc, oNewElement, "source", oSetting.source)
        AppendPropertyAsAttribute(oXMLDoc, oNewElement, "valuesdependon", oSetting.valuesdependon)
        AppendPropertyAsAttribute(oXMLDoc, oNewElement, "controlstate", oSetting.ControlState)
        AppendPropertyAsAttribute(oXMLDoc, oNewElement, "statedependson", oSetting.statedependson)
        AppendPropertyAsAttribute(oXMLDoc, oNewElement, "updatescontrols", oSetting.updatescontrols)
        AppendPropertyAsAttribute(oXMLDoc, oNewElement, "enablescontrols", oSetting.enablescontrols)

        Dim oNewElementKey As XmlElement = oXMLDoc.CreateElement("key")
        oNewElementKey.InnerText = oSetting.keyname
        oNewElement.AppendChild(oNewElementKey)

        oXMLParent.AppendChild(oNewElement)
    End Sub

    ''' <summary>
    ''' Posted field names are reduced to control ids, and each control then reads its own fields
    ''' from the full collection. A control whose SetValueFromCollection returns False is added to
    ''' ErrorList when a list is supplied.
    ''' </summary>
    Public Sub SetFromKeyPairList(ByRef Vals As System.Collections.Specialized.NameValueCollection,
                                  Optional ByRef ErrorList As List(Of Setting) = Nothing,
                                  Optional dicParams As Dictionary(Of String, String) = Nothing)
        Dim lstControlIDs As New List(Of String)
        Dim strControlID As String
        Dim strKeyName As String
        For Each strKeyName In Vals
            ' Only the part before the first underscore is kept. For example, "unchecked.Port_2"
            ' becomes "unchecked.Port" here and then "Port" below.
            strControlID = strKeyName.Split("_"c)(0)
            If strControlID.StartsWith("unchecked.") Then
                ' Replace removes every occurrence of "unchecked.", not only the leading one, so
                ' that such a field maps to the same id as its checked counterpart.
                strControlID = strControlID.Replace("unchecked.", "")
            End If
            ' Collecting unique ids ensures each control is set once, even when it posts several
            ' underscore-suffixed fields.
            If Not String.IsNullOrEmpty(strControlID) And Not lstControlIDs.Contains(strControlID) Then
                lstControlIDs.Add(strControlID)
            End If
        Next


        For Each strKeyName In lstControlIDs
            ' Ids with no matching setting are passed over without being reported in ErrorList.
            Dim myControl As Setting = GetControl(strKeyName)
            If Not myControl Is Nothing Then
                If Not myControl.SetValueFromCollection(Vals, dicParams) Then
                    If Not ErrorList Is Nothing Then
                        ErrorList.Add(myControl)
                    End If
                End If
            Else
                If Not strKeyName = "Cmd" And Not strKeyName = "Postoffice" Then
                End If
            End If
        Next
    End Sub

    Public Sub LoadXMLSettngsFromConfig()

    End Sub

    ''' <summary>
    ''' The shared document is built lazily, so the first call pays for LoadXMLSettngsFromList.
    ''' SourceExpanded is set to True on every path that reaches the end.
    ''' </summary>
    Public Shared Function ExpandSettingSource(ByRef oSetting As Setting) As Boolean

        If xmlSettings Is Nothing Then
            LoadXMLSettngsFromList()
        End If

        ' The split is at the first colon only. For example, "smtproot:\Commands" gives "smtproot"
        ' and "\Commands", and any later colons stay in the remainder.
        Dim strSource As String() = oSetting.Source.Split(New Char() {":"c}, 2)

        ' Split always returns at least one element. A source already starting with "registry" is
        ' left untouched.
        If strSource.Length >= 1 AndAlso Not strSource(0) = "registry" Then

            ' The name is concatenated straight into the XPath. It must match a source name
            ' exactly, because XPath comparison is case-sensitive.
            Dim oXMLNode As XmlNode = xmlSettings.SelectSingleNode("//configuration/sources/source[@name='" & strSource(0) & "']")

            If Not oXMLNode Is Nothing Then
                ' A plain name such as "global" has no remainder and maps to the value "global",
                ' so it stays unchanged.
                oSetting.Source = oXMLNode.Attributes("value").Value
            End If

            ' When the name was found, the remainder is appended with no separator.
            ' "smtproot:\Commands" becomes
            ' "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Connectors\SMTP\Commands".
            If strSource.Length > 1 Then
                oSetting.Source &= strSource(1)
            End If
        End If

        oSetting.SourceExpanded = True

    End Function

    ''' <summary>
    ''' The shared xmlSettings document is replaced with a fresh one. It has the shape
    ''' configuration/settings/setting for each list entry, followed by configuration/sources/source
    ''' for the fixed table below, which is the shape ExpandSettingSource queries.
    ''' </summary>
    Public Shared Sub LoadXMLSettngsFromList()
        xmlSettings = New XmlDocument()
        Dim oConfigNode As XmlNode = xmlSettings.CreateNode(XmlNodeType.Element, "configuration", "")
        Dim oSettingsNode As XmlNode = xmlSettings.CreateNode(XmlNodeType.Element, "settings", "")

        Dim lstSettings As List(Of KeyValuePair(Of String, Setting)) = GetSettingList(Nothing)

        Using oNavigator As XmlWriter = oSettingsNode.CreateNavigator.AppendChild
            For Each myPair As KeyValuePair(Of String, Setting) In lstSettings
                Dim mySetting As Setting = myPair.Value
                ' Elements are added through the DOM via AppendSetting, in list order.
                AppendSetting(mySetting, xmlSettings, oSettingsNode)
            Next
        End Using

        oConfigNode.AppendChild(oSettingsNode)

        Dim oSourcesNode As XmlNode = xmlSettings.CreateNode(XmlNodeType.Element, "sources", "")
        AppendSource(New SettingSource("imaproot", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Services\IMAP"), xmlSettings, oSourcesNode)
        AppendSource(New SettingSource("retrievalroot", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Connectors\POP"), xmlSettings, oSourcesNode)
        AppendSource(New SettingSource("smtproot", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Connectors\SMTP"), xmlSettings, oSourcesNode)
        AppendSource(New SettingSource("smtpcommands", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Connectors\SMTP\Commands"), xmlSettings, oSourcesNode)
        ' Unlike the other registry sources, "root" names the Wow6432Node branch directly.
        AppendSource(New SettingSource("root", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\CylaTia\CylaTia"), xmlSettings, oSourcesNode)
        AppendSource(New SettingSource("smtpRDNSroot", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Connectors\SMTP\Reverse DNS Blacklist"),
                         xmlSettings, oSourcesNode)
        AppendSource(New SettingSource("authroot", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Providers\Authentication"), xmlSettings, oSourcesNode)
        AppendSource(New SettingSource("providerroot", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Providers"), xmlSettings, oSourcesNode)
        AppendSource(New SettingSource("securityroot", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Security"), xmlSettings, oSourcesNode)
        AppendSource(New SettingSource("poproot", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Services\POP"), xmlSettings, oSourcesNode)
        AppendSource(New SettingSource("listroot", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Connectors\LS"), xmlSettings, oSourcesNode)
        AppendSource(New SettingSource("auditroot", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Auditing"), xmlSettings, oSourcesNode)
        AppendSource(New SettingSource("webmail", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Services\WebMail\Options"), xmlSettings, oSourcesNode)
        AppendSource(New SettingSource("webadmin", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Services\WebAdmin\Options"), xmlSettings, oSourcesNode)
        AppendSource(New SettingSource("smtpexttls", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\cylatia\cylatia\connectors\smtp\extensions\STARTTLS"), xmlSettings, oSourcesNode)
        AppendSource(New SettingSource("smtpauthroot", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\connectors\SMTP\providers\authentication"), xmlSettings, oSourcesNode)
        ' Visual Basic identifiers are case-insensitive, so XmlSettings here is the same shared
        ' field as xmlSettings.
        AppendSource(New SettingSource("xmpproot", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Services\XMPP"), XmlSettings, oSourcesNode)
        AppendSource(New SettingSource("indexroot", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Services\Indexing"), XmlSettings, oSourcesNode)
        AppendSource(New SettingSource("syncroot", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Services\HTTPMAIL"), XmlSettings, oSourcesNode)
        AppendSource(New SettingSource("ldaproot", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Services\LDAP"), XmlSettings, oSourcesNode)
        AppendSource(New SettingSource("mtaroot", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Agents\MTA"), xmlSettings, oSourcesNode)
        AppendSource(New SettingSource("poroot", "registry:HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\CylaTia\Connectors\SF"), xmlSettings, oSourcesNode)

        ' Non-registry sources map to themselves, so expansion keeps the bare name as the source.
        AppendSource(New SettingSource("SMTPAuthProtocolEnabler", "SMTPAuthProtocolEnabler"), xmlSettings, oSourcesNode)

        AppendSource(New SettingSource("global", "global"), xmlSettings, oSourcesNode)
        AppendSource(New SettingSource("postoffice", "postoffice"), xmlSettings, oSourcesNode)
        AppendSource(New SettingSource("mailbox", "mailbox"), xmlSettings, oSourcesNode)
        AppendSource(New SettingSource("list", "list"), xmlSettings, oSourcesNode)
        AppendSource(New SettingSource("domain", "domain"), xmlSettings, oSourcesNode)

        oConfigNode.AppendChild(oSourcesNode)

        xmlSettings.AppendChild(oConfigNode)
    End Sub

    ''' <summary>
    ''' This is an instance entry point that rebuilds the shared document. It affects every Settings
    ''' instance, not only this one.
    ''' </summary>
    Public Sub Load()
        LoadXMLSettngsFromList()
    End Sub

    ''' <summary>
    ''' The serializer is created for the runtime type, so members of a derived setting class are
    ''' included. Flush must come before the rewind, because the StreamWriter buffers and the reader
    ''' would otherwise see little or no XML.
    ''' </summary>
    Public Function serializeSetting(ByVal oSetting As Setting) As String
        Dim xmlSerial As New MemoryStream
        Dim strWriter As New StreamWriter(xmlSerial)
        xmlSerial.Position = 0

        Dim xmlSerializer As New XmlSerializer(oSetting.GetType)
        xmlSerializer.Serialize(strWriter, oSetting)

        strWriter.Flush()
        xmlSerial.Position = 0
        Return New StreamReader(xmlSerial).ReadToEnd()
    End Function

    ''' <summary>
    ''' The node's outer XML is written to a memory stream, rewound and deserialized as the base
    ''' Setting type. The node must therefore have the form XmlSerializer expects for Setting.
    ''' </summary>
    Public Shared Function DeserializeSetting(ByVal oNode As XmlNode) As Setting
        Dim setSetting As New Setting
        Dim xmlSerial As New MemoryStream
        Dim strWriter As New StreamWriter(xmlSerial)
        strWriter.Write(oNode.OuterXml)
        strWriter.Flush()
        xmlSerial.Position = 0
        Dim xmlSerializer As New XmlSerializer(setSetting.GetType)
        setSetting = xmlSerializer.Deserialize(xmlSerial)
        Return setSetting
    End Function

    ''' <summary>
    ''' The name is not escaped. A call such as StartObjectLabel("a") returns "a":{ and needs a
    ''' matching EndObjectLabel.
    ''' </summary>
    Public Function StartObjectLabel(ByVal sName As String) As String
        Return """" & sName & """:{"
    End Function

    Public Function EndObjectLabel() As String
        Return "}"
    End Function

    ''' <summary>
    ''' A comma is prepended whenever the builder is non-empty, so the builder must hold only the
    ''' property list. Text like "x":{ already in it would produce {,. For example, an empty builder
    ''' plus AddNamedValue(sb, "Heading", "A""B") gives "Heading":"A\"B".
    ''' </summary>
    Public Sub AddNamedValue(ByRef sControlProps As StringBuilder, ByVal sName As String, ByVal sValue As String,
                             Optional ByVal bEscape As Boolean = True)
        If sControlProps.Length > 0 Then
            sControlProps.Append(",")
        End If

        Dim sLabelProp As String = ""
        ' With an empty name only the quoted value is written, which suits array elements.
        If Not String.IsNullOrEmpty(sName) Then
            sLabelProp &= """" & sName & """:"
        End If

        If Not String.IsNullOrEmpty(sValue) Then
            If bEscape Then
                sValue = JSONEscape(sValue)
            End If
            sLabelProp &= """" & sValue & """"
        Else
            ' Empty or Nothing values become "" and are never escaped.
            sLabelProp &= """"""
        End If
        sControlProps.Append(sLabelProp)
    End Sub

    ''' <summary>
    ''' sValue is raw inner JSON that is wrapped in braces without escaping. bIsFirst suppresses the
    ''' comma when the builder already ends in an opening brace. For example, name "Props" and value
    ''' "a":"1" give "Props":{"a":"1"}.
    ''' </summary>
    Public Sub AddNamedObject(ByRef sControlProps As StringBuilder, ByVal sName As String, ByVal sValue As String,
                              Optional ByVal bIsFirst As Boolean = False)
        If bIsFirst = False AndAlso sControlProps.Length > 0 Then
            sControlProps.Append(",")
        End If

        Dim sLabelProp As String = ""
        If Not String.IsNullOrEmpty(sName) Then
            sLabelProp &= """" & sName & """:"
        End If

        If Not String.IsNullOrEmpty(sValue) Then
            sLabelProp = sLabelProp & "{" & sValue & "}"
        Else
            sLabelProp = sLabelProp & "{}"
        End If
        sControlProps.Append(sLabelProp)
    End Sub

    ''' <summary>
    ''' This works like AddNamedObject but uses brackets. An empty value gives "name":[], and the
    ''' elements in sValue must already be valid, comma-separated JSON.
    ''' </summary>
    Public Sub AddNamedArray(ByRef sControlProps As StringBuilder, ByVal sName As String, ByVal sValue As String,
                             Optional ByVal bIsFirst As Boolean = False)
        If bIsFirst = False AndAlso sControlProps.Length > 0 Then
            sControlProps.Append(",")
        End If

        Dim sLabelProp As String = ""
        If Not String.IsNullOrEmpty(sName) Then
            sLabelProp &= """" & sName & """:"
        End If

        If Not String.IsNullOrEmpty(sValue) Then
            sLabelProp = sLabelProp & "[" & sValue & "]"
        Else
            sLabelProp = sLabelProp & "[]"
        End If
        sControlProps.Append(sLabelProp)
    End Sub

    ''' <summary>
    ''' The input is escaped one UTF-16 code unit at a time. Only backspace, form feed, newline,
    ''' carriage return, tab, the double quote and the backslash are replaced. Other control
    ''' characters and "/" pass through unchanged.
    ''' </summary>
    Shared Function JSONEscape(ByVal sVal As String) As String
        Dim oEscape As StringBuilder = New StringBuilder
        Dim cPart As Char
        For Each cPart In sVal
            Dim iVal As Integer = Convert.ToInt32(cPart)
            If iVal = 8 Then
                oEscape.Append("\b")
            ElseIf iVal = 12 Then
                oEscape.Append("\f")
            ElseIf iVal = 10 Then
                oEscape.Append("\n")
            ElseIf iVal = 13 Then
                oEscape.Append("\r")
            ElseIf iVal = 9 Then
                oEscape.Append("\t")
            ElseIf iVal = 34 Then
                oEscape.Append("\""")
            ElseIf iVal = 92 Then
                oEscape.Append("\\")
            Else
                oEscape.Append(cPart)
            End If
        Next

        Return oEscape.ToString
    End Function

    ''' <summary>
    ''' Exactly two properties are appended, with commas following AddNamedValue's rule. An omitted
    ''' Description is written as "".
    ''' </summary>
    Public Sub SerializeSection(ByRef sSectionList As StringBuilder, ByVal Heading As String, Optional ByVal Description As String = "")
        AddNamedValue(sSectionList, "Heading", Heading)
        AddNamedValue(sSectionList, "Description", Description)
    End Sub

    ''' <summary>
    ''' The dictionary is enumerated directly, and only the first key containing "ipv6" (in any
    ''' case) is consulted. A value of "1" switches the version passed to GetIPAddresses from 4 to
    ''' 0.
    ''' </summary>
    Public Shared Function GetIPAddressList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim myArray As New List(Of SettingKeyValuePair)
        Dim intIPVersion As Integer = 4
        For Each myParam As KeyValuePair(Of String, String) In dicParams
            If myParam.Key.ToLower.Contains("ipv6") Then
                If (myParam.Value = "1") Then
                    intIPVersion = 0
                End If
                Exit For
            End If
        Next
        ' The result always starts with "(All)" and ends with 127.0.0.1. The loopback entry is
        ' added even when it already appeared among the listed addresses.
        myArray.Add(New SettingKeyValuePair("(All)", "(All)"))

        Dim arrIPAddresses() As System.Net.IPAddress = modLibrary.GetIPAddresses(intIPVersion)
        Dim ipAddress As System.Net.IPAddress
        For Each ipAddress In arrIPAddresses
            myArray.Add(New SettingKeyValuePair(ipAddress.ToString, ipAddress.ToString))
        Next

        myArray.Add(New SettingKeyValuePair("127.0.0.1", "127.0.0.1"))
        Return myArray
    End Function

    Public Shared Function SetRDNSBlackLists(ByVal sCommaDelimitedItems As String, Optional ByVal FilterType As Integer = 0) As Boolean
        Dim strPath As String = "SOFTWARE\CylaTia\CylaTia\CONNECTORS\SMTP\Reverse DNS Blacklist"
        Dim REG_PATH_LOCAL As String = ""
        ' In a 64-bit process the subkeys are listed from the Wow6432Node branch. Replace with
        ' start 1 and count 1 inserts it once, ignoring case, giving
        ' "SOFTWARE\Wow6432Node\CylaTia\CylaTia\CONNECTORS\...".
        If IntPtr.Size > 4 Then
            REG_PATH_LOCAL = Replace(strPath, "CylaTia\CylaTia", "Wow6432Node\CylaTia\CylaTia", 1, 1, CompareMethod.Text)
        Else
            REG_PATH_LOCAL = strPath
        End If
        Dim rgkeyALL As Microsoft.Win32.RegistryKey
        Dim strKeyName As String
        ' Matching against these items is exact and case-sensitive, and the items are not trimmed.
        ' For example, "a.example, b.example" leaves " b.example" with a leading space, which
        ' matches no subkey.
        Dim arrAllowed As String() = sCommaDelimitedItems.Split(",")
        Try
            rgkeyALL = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REG_PATH_LOCAL)
            If Not rgkeyALL Is Nothing Then
                Dim arrDomains As String() = rgkeyALL.GetSubKeyNames

                For Each strKeyName In arrDomains
                    ' Every existing subkey gets an explicit 1 or 0, so names missing from the
                    ' list are switched off. For example, with subkeys a.example and c.example and
                    ' the list "a.example", a.example is set to 1 and c.example to 0. A FilterType
                    ' other than 1 or 2 writes nothing.
                    Select Case FilterType
                        Case 1
                            SetRegistryLong(strPath + "\" + strKeyName, "Status",
                                            IIf(Array.IndexOf(arrAllowed, strKeyName) >= 0, 1, 0), -2147483646)
                        Case 2
                            SetRegistryLong(strPath + "\" + strKeyName, "SURBL Status",
                                            IIf(Array.IndexOf(arrAllowed, strKeyName) >= 0, 1, 0), -2147483646)
                    End Select
                Next

                rgkeyALL.Close()
            End If

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Subkey names are read the same way as in SetRDNSBlackLists. FilterType 1 keeps those with a
    ''' non-zero Status, 2 keeps those with a non-zero SURBL Status, and any other value keeps all
    ''' of them. A registry error is swallowed, so the list returned may be empty or partial.
    ''' </summary>
    Public Shared Function GetRDNSBlackLists(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing,
                                             Optional ByVal FilterType As Integer = 0) As List(Of SettingKeyValuePair)
        Dim strPath As String = "SOFTWARE\CylaTia\CylaTia\CONNECTORS\SMTP\Reverse DNS Blacklist"

        Dim REG_PATH_LOCAL As String = ""
        If IntPtr.Size > 4 Then
            REG_PATH_LOCAL = Replace(strPath, "CylaTia\CylaTia", "Wow6432Node\CylaTia\CylaTia", 1, 1, CompareMethod.Text)
        Else
            REG_PATH_LOCAL = strPath
        End If

        Dim arrRDNSBlackLists As New List(Of SettingKeyValuePair)

        Dim rgkeyALL As Microsoft.Win32.RegistryKey

        Dim strKeyName As String
        Try
            rgkeyALL = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REG_PATH_LOCAL)
            If Not rgkeyALL Is Nothing Then
                Dim arrDomains As String() = rgkeyALL.GetSubKeyNames

                For Each strKeyName In arrDomains

                    Select Case FilterType
                        Case 1
                            If GetRegistryLong(strPath + "\" + strKeyName, "Status", 0, "") <> 0 Then
                                arrRDNSBlackLists.Add(New SettingKeyValuePair(strKeyName))
                            End If
                        Case 2
                            If GetRegistryLong(strPath + "\" + strKeyName, "SURBL Status", 0, "") <> 0 Then
                                arrRDNSBlackLists.Add(New SettingKeyValuePair(strKeyName))
                            End If
                        Case Else
                            arrRDNSBlackLists.Add(New SettingKeyValuePair(strKeyName))
                    End Select
                Next

                rgkeyALL.Close()
            End If

        Catch ex As Exception

        End Try

        Return arrRDNSBlackLists
    End Function

    ''' <summary>
    ''' The list is fixed and does not depend on dicParams.
    ''' </summary>
    Public Shared Function GetPOPExtensionsList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim arrExtensions As New List(Of SettingKeyValuePair)

        arrExtensions.Add(New SettingKeyValuePair("NTLM"))
        arrExtensions.Add(New SettingKeyValuePair("CRAM-MD5"))

        Return arrExtensions
    End Function
End Class
End Namespace
