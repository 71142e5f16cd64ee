' Holds the XML-serializable model of one configuration setting and turns each setting into a JSON
' fragment for a web form. Fetch selects setting nodes from xmlSettings, optionally filtered by a
' space-separated control list, and passes each to JSONSerializeSettingNode. That method
' deserializes the node into a Setting, expands its source and references, and appends the value,
' metadata, target container and options. Posted form data goes the other way through
' Setting.SetValueFromCollection, which picks the value out by control type and hands it to
' SetValue. IsValidValue and NormalizeValue check and reformat the value before it is stored.
Imports System.Collections.Specialized
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Namespace Administration
Partial Public Class Settings

    ''' <summary>
    ''' One option for a dropdown or menu. The serialized "key" attribute is the stored value and
    ''' "value" is the text shown; JSONSerializeSettingNode writes each pair as a named key/value
    ''' inside "valueset".
    ''' </summary>
    <Serializable()> _
    Public Class SettingKeyValuePair
        <XmlAttribute("key")> _
        Public sKey As String
        <XmlAttribute("value")> _
        Public sValue As String
        Sub New(oKey As String, oValue As String)
            sKey = oKey
            sValue = oValue
        End Sub
        ''' <summary>
        ''' With only a key, the key doubles as the display value, so "en" becomes key "en" and
        ''' value "en".
        ''' </summary>
        Sub New(oKey As String)
            sKey = oKey
            sValue = oKey
        End Sub
    End Class

    <Serializable(), XmlType("setting")> _
    Partial Public Class Setting

        ''' <summary>
        ''' Fields with XmlAttribute become attributes of the &lt;setting&gt; element and fields
        ''' with XmlElement become child elements; fields with XmlIgnore exist only at run time and
        ''' are filled after deserialization.
        ''' </summary>
        <XmlAttribute("id")> _
        Public id As String
        <XmlAttribute("tag")> _
        Public tag As String
        <XmlAttribute("datatype")> _
        Public datatype As String
        <XmlAttribute("control")> _
        Public control As String
        <XmlAttribute("template")> _
        Public template As String
        <XmlAttribute("source")> _
        Public source As String
        <XmlAttribute("container")> _
        Public container As String
        <XmlElement("key")> _
        Public keyname As String
        <XmlElement("valuesdependon")> _
        Public valuesdependon As String

        <XmlElement("value")> _
        Public value As String
        <XmlAttribute("updatescontrols")> _
        Public updatescontrols As String
        <XmlAttribute("statedependson")> _
        Public statedependson As String
        <XmlAttribute("enablescontrols")> _
        Public enablescontrols As String
        <XmlAttribute("controlstate")> _
        Public ControlState As String

        ''' <summary>
        ''' Without an XML attribute this public field is still serialized, as a child element named
        ''' "DefaultValue".
        ''' </summary>
        Public DefaultValue As String
        ''' <summary>
        ''' The option list that GetSettingOptions returns and JSONSerializeSettingNode emits as
        ''' "valueset"; it stays Nothing unless something fills it after deserialization.
        ''' </summary>
        <XmlIgnore()> _
        Public valuesets As List(Of SettingKeyValuePair)
        <XmlIgnore()> _
        Public valuetable As DataTable

        <XmlElement("maxvalue")> _
        Public maxvalue As Int32
        <XmlElement("minvalue")> _
        Public minvalue As Int32

        <XmlIgnore()> _
        Public ErrorString As String
        <XmlIgnore()> _
        Public HasError As Boolean = False

        ''' <summary>
        ''' Used only when control is "object"; JSONSerializeSettingNode serializes it according to
        ''' template ("filterRule" or "filterTask").
        ''' </summary>
        <XmlIgnore()> _
        Public oObject As Object

        ''' <summary>
        ''' Marks that ExpandSettingSource has already run for this instance, so
        ''' SetValueFromCollection and JSONSerializeSettingNode call it only while this is False.
        ''' </summary>
        <XmlIgnore()> _
        Public SourceExpanded As Boolean = False

        ''' <summary>
        ''' Platform call into kernel32; with Auto, .NET picks the ANSI or Unicode entry point, and
        ''' the return value is a character count written into the supplied StringBuilder.
        ''' </summary>
        Public Declare Auto Function GetLongPathName Lib "kernel32.dll" (ByVal lpszShortPath As String, ByVal lpszLongPath As System.Text.StringBuilder, ByVal cchBuffer As Integer) As Integer

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Builds a setting in code instead of from XML; value is left unset, so the setting
        ''' carries only DefaultValue until a value is assigned.
        ''' </summary>
        Public Sub New(sId As String, stag As String, sDataType As String, sSource As String, skeyName As String, sDefaultValue As String, sControlName As String, Optional sTemplate As String = "", Optional sValuesDependOn As String = "", Optional sDependents As String = "", Optional sEnables As String = "", Optional sEnabledBy As String = "")
            id = sId
            tag = stag
            datatype = sDataType
            source = sSource
            keyname = skeyName
            control = sControlName
            template = sTemplate
            valuesdependon = sValuesDependOn
            updatescontrols = sDependents
            enablescontrols = sEnables

            ' Only override the (statedependson) element when a value is supplied
            If Not String.IsNullOrEmpty(sEnabledBy) Then statedependson = sEnabledBy

            ' Container and control state start empty rather than Nothing, so the container
            ' fallback in JSONSerializeSettingNode moves on to the tag.
            container = ""
            ControlState = ""

            DefaultValue = sDefaultValue

        End Sub

        ''' <summary>
        ''' Scans the whole help list from GetHelp and keeps the text of the last entry whose key
        ''' equals id; with no match the result is an empty string.
        ''' </summary>
        Public Function GetHelpLabel(Optional sLang As String = "") As String
            Dim sSettingHelp As String = ""

            Dim help As List(Of KeyValuePair(Of String, String)) = GetHelp()
            For Each oValue As KeyValuePair(Of String, String) In help
                If oValue.Key = id Then
                    sSettingHelp = oValue.Value
                End If
            Next
            Return (sSettingHelp)
        End Function


        ''' <summary>
        ''' Looks up an HTML label for each space-separated name and joins them with no separator,
        ''' so "a b" gives label(a) followed by label(b).
        ''' </summary>
        Public Shared Function RenderLabel(ByVal sNameList As String) As String
            Dim sName As String
            Dim value As String = ""

            For Each sName In sNameList.Split(" ")
                Try
                    value = value & Settings.GetLabel(sName, "", Settings.OutputFormat.HTML)
                Catch ex As Exception
                    ' A failed lookup throws away everything gathered so far; later names in the
                    ' list still append after the reset.
                    value = ""
                End Try

            Next

            Return value
        End Function


        ''' <summary>
        ''' Falls back to the key element when no localized label exists for id, so the form always
        ''' has some text to show.
        ''' </summary>
        Public Function GetLocalizedLabel(Optional sLang As String = "") As String
            Dim sSetting As String
            sSetting = GetLabel(id, sLang, Settings.OutputFormat.HTML)
            If String.IsNullOrEmpty(sSetting) Then sSetting = keyname
            Return (sSetting)
        End Function
        ''' <summary>
        ''' Returns the list itself, not a copy, so callers that change it change this setting's
        ''' options.
        ''' </summary>
        Public Function GetSettingOptions() As List(Of SettingKeyValuePair)
            Return valuesets
        End Function

        ' Brings the value into the format of the web form
        Public Function NormalizeValue() As Boolean

            ' Empty values are left as they are; only the "sysaddress" and "sysaddresslist"
            ' templates are reformatted.
            If Not String.IsNullOrEmpty(value) Then


                Select Case template
                    Case "sysaddresslist"
                        ' Values starting with "[S" are kept verbatim; any other value is split on
                        ' ";" and each part is passed through FormatAsExternalSMTPAddress, then
                        ' the parts are joined with ";" again.
                        If Not value.StartsWith("[S") Then
                            Dim vals() As String = Split(value, ";")
                            Dim sVal As String = ""
                            For Each sCurVal As String In vals
                                If Not String.IsNullOrEmpty(sVal) Then
                                    sVal = sVal & ";"
                                End If
                                sVal = sVal & modLibrary.FormatAsExternalSMTPAddress(sCurVal, False)
                            Next
                            value = sVal
                        End If
                    Case "sysaddress"
                        If Not value.StartsWith("[S") Then
                            value = modLibrary.FormatAsExternalSMTPAddress(value, False)
                        End If
                End Select

            End If

            ' Always reports success; the only effect is the possible rewrite of value.
            Return True

        End Function

        ''' <summary>
        ''' Clears the previous error first, so HasError and ErrorString always describe this call
        ''' only. Checks go by control first ("path", "threads") and then, for all other controls,
        ''' by template.
        ''' </summary>
        Public Function IsValidValue() As Boolean
            HasError = False
            ErrorString = ""

            Select Case control
                Case "path"
                    ' Check the path exists, an attempt to create the path if it does not
                    If String.IsNullOrEmpty(value) Then
                        HasError = True
                        ErrorString = "Invalid Log File Path"
                    Else
                        ' A missing directory is created as part of validation, so validating a
                        ' path can change the file system; only a failed create is reported.
                        If (Not System.IO.Directory.Exists(value)) Then
                            Try
                                System.IO.Directory.CreateDirectory(value)
                            Catch ex As Exception
                                HasError = True
                                ErrorString = "Cannot create directory path"
                            End Try
                        End If
                    End If
                Case "threads"
                    ' Check the value is numeric
                    If IsNumeric(value) Then
                        Dim d As Integer = 0
                        Try
                            d = CType(value, Integer)
                            ' The accepted range is 1 through 999: "0" and "1000" both set the
                            ' error, "999" passes. IsNumeric accepts values such as "2.5", which
                            ' CType rounds to an Integer before the range test.
                            If d <= 0 Or d >= 1000 Then
                                HasError = True
                                ErrorString = "Thread values should be between 1 and 1000."
                            End If
                        Catch ex As Exception
                            HasError = True
                            ErrorString = "Thread value must be numeric."

                        End Try
                    Else
                        HasError = True
                        ErrorString = "Thread value must be numeric."
                    End If
                Case Else
                    Select Case template
                        Case "portsetting"
                            ' Check the value is numeric
                            If (Not IsNumeric(value)) Then
                                HasError = True
                                ErrorString = "Invalid Port Setting - It must be numeric."
                            Else
                                ' Check the port is not out of range
                                Dim d As Integer = 0
                                ' A numeric value that cannot become an Integer (e.g.
                                ' "99999999999") leaves d at 0, so it is reported by the
                                ' greater-than-zero check below.
                                Try
                                    d = CType(value, Integer)
                                Catch ex As Exception
                                    ' Do nothing
                                End Try
                                If d <= 0 Then
                                    HasError = True
                                    ErrorString = "Invalid Port Setting - It must be geater than zero."
                                Else
                                    ' Only the two IMAP port settings reject 25, 110 and 80; other
                                    ' port settings accept any positive number.
                                    If (id = "imapAlternatePort") Or (id = "imapListenPort") Then
                                        Select Case d
                                            Case 25, 110, 80
                                                HasError = True
                                                ErrorString = "Invalid Port Setting - You specified a port setting which is typically used by another service."
                                        End Select
                                    End If
                                End If
                            End If
                        ' Roster item counts need only be numeric; no range is enforced.
                        Case "rosteritems"
                            ' Check the value is numeric
                            If (Not IsNumeric(value)) Then
                                HasError = True
                                ErrorString = "Invalid Setting - It must be numeric."
                            End If
                            ' Do Nothing for these types, no validation logic required for them
                        Case "imapextension", "logLevel", "messagetemplates", "ldapsources", "logSetting", "archiveOptions", "GreylistingException", "greylistmodes", "delegatedscope", "spamactionscope", "webmailbases", "logRollover", "postoffices", "label", "kilobytes", "changes", "megabytes", "percent", "messagesperhour", "recipientsperhour", "days", "certificates", "hostlist", "sysaddress", "sysaddresslist"
                            ' Real-time validation is disabled for the above templates.
                        Case "emailaddress"
                            If (Not modConfig.IsValidEmail(value)) Then
                                HasError = True
                                ErrorString = "Invalid Email Address."
                            End If
                        ' Lists of IP addresses are accepted without checking.
                        Case "ipaddresslist"
                            ' Disables validation for the above template type.
                        Case "domainname"
                            ' Domain.ValidDomain gets True as its second argument; any template
                            ' not listed in this Select passes without checks.
                            If Not Domain.ValidDomain(value, True) Then
                                HasError = True
                                ErrorString = "Invalid Domain Name."
                            End If
                    End Select

            End Select

            ' The result is the inverse of HasError, so callers can read ErrorString whenever this
            ' returns False.
            Return (Not HasError)
        End Function

        ''' <summary>
        ''' Rebuilds a checklist value from the form: the field named id holds every item, and a
        ''' companion field "&lt;id&gt;_&lt;n&gt;_Status" (1-based n), or
        ''' "unchecked.&lt;id&gt;_&lt;n&gt;_Status", says whether item n is ticked. Example: id
        ''' "rbl", value "a,b,c", statuses "on", "0", "1", delimiter "," gives "a,c".
        ''' </summary>
        Private Function ConvertToDelimitedList(ByRef Vals As System.Collections.Specialized.NameValueCollection, Optional sSettingDelimiter As String = ",", Optional sAcceptDelimiter As String = "") As String
            Dim sSettingName As String = id
            Dim sSettingValue As String = Vals(sSettingName)

            ' Detect list type
            Dim sSettingData As String = ""
            If Not String.IsNullOrEmpty(sSettingValue) Then

                ' With no delimiter given, the posted list is split on the first delimiter found
                ' in the order comma, semicolon, space, and on comma if none appears.
                If String.IsNullOrEmpty(sAcceptDelimiter) Then
                    ' Attempt to find one
                    If sSettingValue.Contains(",") Then
                        sAcceptDelimiter = ","
                    ElseIf sSettingValue.Contains(";") Then
                        sAcceptDelimiter = ";"
                    ElseIf sSettingValue.Contains(" ") Then
                        sAcceptDelimiter = " "
                    Else
                        sAcceptDelimiter = ","
                    End If
                End If

                Dim values() As String = Split(sSettingValue, sAcceptDelimiter)

                Dim i As Integer = 0
                For Each sVal As String In values
                    i = i + 1
                    ' The plain status field wins; the "unchecked." field is read only when the
                    ' plain one is empty.
                    Dim sStatus As String = Vals(sSettingName & "_" & i & "_" & "Status")
                    If String.IsNullOrEmpty(sStatus) Then
                        sStatus = Vals("unchecked." & sSettingName & "_" & i & "_" & "Status")
                    End If
                    If Not String.IsNullOrEmpty(sStatus) Then
                        Dim bEnabled As Boolean = True

                        ' Only "on" or "1" counts as ticked; items with any other status, or no
                        ' status at all, are dropped.
                        bEnabled = Not String.IsNullOrEmpty(sStatus)
                        If bEnabled Then
                            bEnabled = ((sStatus = "on") Or (sStatus = "1"))
                        End If

                        If bEnabled Then
                            ' The output delimiter goes only between kept items, so there is no
                            ' leading or trailing delimiter.
                            If Not String.IsNullOrEmpty(sSettingData) Then sSettingData = sSettingData & sSettingDelimiter
                            sSettingData = sSettingData & sVal
                        End If
                    End If

                Next

            Else
                ' Nothing, rather than an empty string, tells the caller that no field was posted.
                ' When every item is unticked the result is "" and the caller stores an empty
                ' value.
                sSettingData = Nothing
            End If
            Return sSettingData

        End Function

        ''' <summary>
        ''' Copies this setting's posted form value into value and stores it through SetValue,
        ''' passing along a parameter dictionary built from dicParams, the dependent fields and the
        ''' post office.
        ''' </summary>
        Public Function SetValueFromCollection(ByRef Vals As NameValueCollection, Optional dicParams As Dictionary(Of String, String) = Nothing) As Boolean
            Dim bResult As Boolean = True
            Dim sServerName As String

            ' The source has to be expanded before SetValue runs, as SetValue may depend on it.
            If (Not SourceExpanded) Then
                Settings.ExpandSettingSource(Me)
            End If

            ' Synthesize any other values this setting may depend on
            If Not String.IsNullOrEmpty(valuesdependon) Then
                If dicParams Is Nothing Then dicParams = New Dictionary(Of String, String)
                ' Split with no delimiter splits on spaces, so valuesdependon "domain mailbox"
                ' adds the posted "domain" and "mailbox" fields as parameters.
                Dim keynames As String() = Split(valuesdependon)
                For Each sKeyName As String In keynames
                    ' Look up the formfields
                    Dim v = Vals(sKeyName)
                    ' Dictionary.Add throws on a duplicate, so a caller-supplied dictionary must
                    ' not already hold a dependent key. Dependents with an empty form value are
                    ' left out.
                    If Not String.IsNullOrEmpty(v) Then dicParams.Add(sKeyName, v)
                Next
            End If

            ' Add the postoffice name if we can find it
            sServerName = Vals("Postoffice")
            ' The post office uses the indexer, so it replaces an existing "Postoffice" entry
            ' instead of throwing as Add would.
            If Not (String.IsNullOrEmpty(sServerName)) Then

                If dicParams Is Nothing Then dicParams = New Dictionary(Of String, String)

                dicParams("Postoffice") = sServerName
            End If

            ' The control name is lowercased before matching, so "CheckList" and "checklist" take
            ' the same branch.
            Select Case control.ToLower
                Case "checklist"
                    ' Normalize the value into a comma delimited string
                    Dim sSeperator As String = ","
                    ' Left empty, so ConvertToDelimitedList always detects the incoming delimiter;
                    ' the output delimiter below depends on the template: space for
                    ' "imapextensions", ";" for "bindinglist", "," for every other template.
                    Dim ssAcceptSeperator As String = ""
                    ' Because of the way IMAP ext is stored we can only have one format.
                    If (template = "imapextensions") Then
                        sSeperator = " "
                    ElseIf (template = "rdnsblacklists") Or (template = "urlblacklists") Then
                        sSeperator = ","
                    ElseIf (template = "bindinglist") Then
                        sSeperator = ";"
                        ' We accept either a combination of ; (another application stores this) or , (converting from older LSA versions)
                    ElseIf template = "mailboxtwofactorproviders" Then
                        sSeperator = ","
                    ElseIf template = "twofactorproviders" Then
                        sSeperator = ","
                    End If
                    ' The stored value stays untouched when the checklist field was not posted at
                    ' all. SetValue's result is not kept here, so this branch always returns True.
                    Dim sSettingData As String = ConvertToDelimitedList(Vals, sSeperator, ssAcceptSeperator)
                    If Not sSettingData Is Nothing Then
                        value = sSettingData
                        SetValue(dicParams)
                    End If

                Case "checkbox"
                    ' An unticked box posts no value under id, so the "unchecked." companion field
                    ' supplies it; SetValue's result is ignored, as for checklists.
                    Dim sSettingValue As String = Vals(id)
                    If String.IsNullOrEmpty(sSettingValue) Then sSettingValue = Vals("unchecked." & id)
                    value = sSettingValue
                    SetValue(dicParams)

                ' Radio values are neither read nor stored here; the method reports success
                ' without changing value.
                Case "radiovalue"
                    bResult = True

                Case "sysaddresslist", "sysemailaddress"
                    value = Vals(id)
                    bResult = SetValue(dicParams)

                Case "select"
                    value = Vals.Item(id)
                    bResult = SetValue(dicParams)

                Case "path", "commandpath", "url", "dnsserverlist", "text", "domainname", "emailaddress", "password", "datatable", "days", "megabytes", "percent", "kilobytes", "bytes", "recipientsperhour", "messagesperhour", "changes", "threads", "seconds", "minutes", "hours", "milliseconds"
                    value = Vals(id)
                    bResult = SetValue(dicParams)
                Case "hostlist"
                    value = Vals(id)
                    bResult = SetValue(dicParams)
                Case "textarea"
                    value = Vals(id)
                    bResult = SetValue(dicParams)
                Case "html"
                    value = Vals(id)
                    bResult = SetValue(dicParams)

                Case "unlimitedval"
                    value = Vals(id)
                    bResult = SetValue(dicParams)

                ' Any other control takes the posted field named id as is, like the explicit cases
                ' above.
                Case Else
                    value = Vals(id)
                    bResult = SetValue(dicParams)
            End Select

            ' False only when SetValue reported failure in one of the branches that keep its
            ' result.
            Return bResult

        End Function

    End Class

    ''' <summary>
    ''' Appends one setting as a named JSON object to sObjectList. sParams is a comma-separated
    ''' parameter string that is turned into a dictionary and used when resolving references and
    ''' reading the value; Targets maps setting ids to container names that take precedence over the
    ''' setting's own container.
    ''' </summary>
    Public Sub JSONSerializeSettingNode(ByRef sObjectList As StringBuilder, ByRef oNode As XmlNode, Optional sParams As String = "", Optional Targets As Dictionary(Of String, String) = Nothing)

        ' Puts a comma between settings so a series of calls builds one comma-separated list of
        ' objects.
        If sObjectList.Length > 0 Then sObjectList.Append(",")

        ' Make it available in a collection
        Dim Params As Dictionary(Of String, String) = GetParamArray(sParams, ",")

        ' Interpret this setting
        Dim oSetting As Setting = DeserializeSetting(oNode)

        ' Expand any reference to the source in the XML attributes
        If Not oSetting.SourceExpanded Then Settings.ExpandSettingSource(oSetting)

        'Try looking for references in the system
        If Not (ExpandSystemReferences(oSetting, Params)) Then
            ' Node-level references are expanded only when ExpandSystemReferences returns False.
            ExpandReferences(oSetting, oNode, Params)
        End If

        ' Create a new stringbuilder for this node
        Dim oCurrentSetting As New StringBuilder()

        ' Serialize the value first
        AddNamedValue(oCurrentSetting, "value", oSetting.GetSettingValue(Params), True)

        ' The label sent to the form is the key element, not the localized label.
        AddNamedValue(oCurrentSetting, "label", oSetting.keyname, True)
        AddNamedValue(oCurrentSetting, "control", oSetting.control, True)

        If Not String.IsNullOrEmpty(oSetting.template) Then
            AddNamedValue(oCurrentSetting, "template", oSetting.template, True)
        End If

        AddNamedValue(oCurrentSetting, "datatype", oSetting.datatype, True)
        If Not String.IsNullOrEmpty(oSetting.updatescontrols) Then
            AddNamedValue(oCurrentSetting, "updatescontrols", oSetting.updatescontrols, True)
        End If

        If Not String.IsNullOrEmpty(oSetting.enablescontrols) Then
            AddNamedValue(oCurrentSetting, "enablescontrols", oSetting.enablescontrols, True)
        End If

        If Not String.IsNullOrEmpty(oSetting.id) Then
            AddNamedValue(oCurrentSetting, "id", oSetting.id, True)
        End If

        ' Setting containers determine the visible html elements to push the control into.

        ' To side step issues matching the setting back to the container we can override this at runtime.
        ' When creating the configuration matrix we need to create duplicate containers (to avoid multiple controls with the same name) and alter their target.
        ' The drawback is with matching the setting to the container we need to track both settings target names here, (a) container name, (b) setting ID.

        Dim sSettingTarget As String = ""
        ' Container resolution order: the Targets entry for this id, then the container attribute,
        ' then the tag with spaces turned into underscores, so tag "Mail Server" gives
        ' "Mail_Server". An empty result leaves "container" out of the JSON.
        If Targets IsNot Nothing Then
            Targets.TryGetValue(oSetting.id, sSettingTarget)
        End If

        If (String.IsNullOrEmpty(sSettingTarget)) Then sSettingTarget = oSetting.container

        If (String.IsNullOrEmpty(sSettingTarget)) Then sSettingTarget = oSetting.tag.Replace(" ", "_")

        If Not String.IsNullOrEmpty(sSettingTarget) Then AddNamedValue(oCurrentSetting, "container", sSettingTarget, True)

        ' Enumerations - for dropdowns or menu selections
        Select Case oSetting.control
            ' Only one kind of option data is emitted per setting: a serialized table for
            ' "datatable", a serialized object for "object", otherwise the value set.
            Case "datatable"
                If oSetting.valuetable IsNot Nothing Then
                    Dim sItem As String = SerializeDataTable(oSetting.valuetable, True, oSetting.template)
                    AddNamedObject(oCurrentSetting, "datatable", sItem, False)
                End If

            Case "object"
                ' Take the object in the setting and convert it

                Dim sPropertyValue As String = ""
                ' An "object" control always gets an "object" entry; it is empty when there is no
                ' object or the template is neither filterRule nor filterTask.
                If Not oSetting.oObject Is Nothing Then
                    If oSetting.template = "filterRule" Then
                        sPropertyValue = SerializeCriteria(oSetting.oObject)
                    ElseIf oSetting.template = "filterTask" Then
                        sPropertyValue = SerializeTask(oSetting.oObject)
                    Else
                        sPropertyValue = ""
                    End If
                End If

                AddNamedObject(oCurrentSetting, "object", sPropertyValue, False)

            Case Else

                ' "valueset" is written only when the option list exists and has at least one
                ' entry.
                Dim s As List(Of SettingKeyValuePair) = oSetting.GetSettingOptions()

                If (Not s Is Nothing) Then
                    If s.Count > 0 Then
                        ' Create the output list
                        Dim Vals As New StringBuilder
                        For Each value As SettingKeyValuePair In s
                            AddNamedValue(Vals, value.sKey, value.sValue, True)
                        Next
                        AddNamedObject(oCurrentSetting, "valueset", Vals.ToString, False)
                    End If
                End If
        End Select

        ' Enclose in delimiters for named collections
        oCurrentSetting.Insert(0, StartObjectLabel(oSetting.id))
        ' The label opened with the setting id is closed here, so the fragment is keyed by id in
        ' the enclosing "settings" object.
        oCurrentSetting.Append(EndObjectLabel())

        ' Add to the host string
        sObjectList.Append(oCurrentSetting)

    End Sub

    ''' <summary>
    ''' Returns {"settings": {...}} built from every setting node, or only those named in
    ''' ControlList. sParams, when given, is passed to every setting; otherwise each setting with a
    ''' valuesdependon attribute gets its context from the current value of that setting. With no
    ''' settings loaded, or no match, the result is "{}".
    ''' </summary>
    Public Function Fetch(Optional ByVal Filter As String = "", Optional ByVal ControlList As String = "", Optional sParams As String = "", Optional sTargetContainer As String = "") As String

        Dim Targets As New Dictionary(Of String, String)

        Dim g As StringBuilder = New StringBuilder
        Dim dataStream As New StringBuilder

        If Not xmlSettings Is Nothing Then

            ' Listing of configuration settings
            Dim xNodeList As XmlNodeList = Nothing
            ' Filtering is on only when ControlList names at least one setting; an empty list
            ' returns every setting.
            Dim bFiltered As Boolean = Not String.IsNullOrEmpty(ControlList)
            If bFiltered Then

                Dim sSettings() As String = Split(ControlList, " ")
                Dim sTarget() As String = Split(sTargetContainer, " ")

                ' Pairs names with containers by position, reusing the first container when there
                ' are fewer: "a b c" with "x y" maps a→x, b→y, c→x. An empty sTargetContainer maps
                ' each name to "", which lets the setting's own container win. A name listed twice
                ' makes Dictionary.Add throw.
                Dim i As Integer = 0
                For Each s As String In sSettings

                    If i + 1 <= sTarget.Length Then
                        Targets.Add(s, sTarget(i))
                    Else
                        Targets.Add(s, sTarget(0))
                    End If
                    i = i + 1
                Next

            End If

            ' The descendant axes match setting elements at any depth under any settings element
            ' inside configuration.
            xNodeList = xmlSettings.SelectNodes("//configuration//settings/setting")


            If Not xNodeList Is Nothing Then
                For Each xNode As XmlNode In xNodeList
                    ' A filtered fetch keeps only nodes whose id attribute is a key in Targets.
                    If xNode.Name = "setting" AndAlso (Not bFiltered OrElse IsListedSetting(xNode, Targets)) Then

                        ' Now list the values
                        Dim sManagementContext As String = sParams

                        ' Explicit parameters take precedence; the dependency lookup runs only
                        ' when sParams is empty.
                        If String.IsNullOrEmpty(sManagementContext) Then
                            ' See if there's a define attribute
                            Dim xDefine As XmlAttribute = xNode.SelectSingleNode("@valuesdependon")
                            If (Not xDefine Is Nothing) Then
                                ' Try to resolve the define from the current configuration
                                Dim xDefineSetting As XmlNode = xmlSettings.SelectSingleNode("//configuration//settings/setting[@id='" & xDefine.Value & "']")
                                If (Not xDefineSetting Is Nothing) Then
                                    ' Get the current value for the setting. Nothing will provide defaults
                                    Dim oDefine As Setting = DeserializeSetting(xDefineSetting)
                                    ' Builds a single "id=value" parameter from the referenced
                                    ' setting's value read with no parameters, e.g.
                                    ' "domain=example.com".
                                    sManagementContext = oDefine.id & "=" & oDefine.GetSettingValue(Nothing)
                                End If
                            End If
                        End If

                        ' All nodes go into one shared dataStream, which JSONSerializeSettingNode
                        ' keeps comma-separated.
                        JSONSerializeSettingNode(dataStream, xNode, sManagementContext, Targets)
                    End If
                Next
            End If

        End If

        Dim sJSON As New StringBuilder

        sJSON.Append("{")

        ' The "settings" object is added only when at least one setting was serialized.
        If dataStream.Length > 0 Then AddNamedObject(sJSON, "settings", dataStream.ToString, True)

        sJSON.Append("}")

        Return sJSON.ToString

    End Function

    ''' <summary>
    ''' Nodes without an id attribute are never listed in a filtered fetch.
    ''' </summary>
    Private Shared Function IsListedSetting(ByVal xNode As XmlNode, ByVal Targets As Dictionary(Of String, String)) As Boolean
        If xNode.Attributes Is Nothing Then Return False
        Dim xId As XmlAttribute = xNode.Attributes("id")
        If xId Is Nothing Then Return False
        Return Targets.ContainsKey(xId.Value)
    End Function

    ''' <summary>
    ''' After this call Fetch finds no settings and returns "{}" until xmlSettings is loaded again.
    ''' </summary>
    Public Sub Close()
        ' Release our access to the configuration file
        xmlSettings = Nothing
    End Sub

End Class
End Namespace
