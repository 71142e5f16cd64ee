' Fills a setting's choices, table or single object from the system, chosen by its template name,
' or from option nodes in the settings XML. It also writes filter tasks, criteria and data tables
' as name/value text through AddNamedValue, AddNamedObject and AddNamedArray.
' ExpandSystemReferences reads postoffice, mailbox and filter ids from the request dictionary and
' passes them to list loaders, GetTask and GetCriteria. ExpandReferences reads the shared
' xmlSettings document. The Serialize methods build their output field by field in a fixed order
' in StringBuilders, so whoever reads the output sees the same layout each time.
Imports System.IO
Imports System.Xml
Imports CylaTia.Administration
Imports CylaTia.Administration.Web.WebApplication
Imports CylaTia.Utilities

Namespace Administration
Partial Public Class Settings

        ''' ----------------------------------------------------------------------------------
        ''' <summary>
        ''' Fill the values of a setting from the system lists named by its template.
        ''' </summary>
        ''' <param name="oSetting">The setting definition.</param>
        ''' <param name="dicParams">The request parameters.</param>
        ''' -----------------------------------------------------------------------------------
        Public Shared Function ExpandSystemReferences(ByRef oSetting As Setting, Optional ByVal dicParams As Dictionary(Of String, String) = Nothing) As Boolean
            ' Starts True and is set False only in Case Else, so an unknown template is the only
            ' case marked as not expanded.
            Dim bExpanded As Boolean = True

            ' A setting with an empty or missing template is left unchanged.
            If Not String.IsNullOrEmpty(oSetting.template) Then
                Dim sPostoffice As String = ""
                ' A missing key makes the Dictionary indexer throw KeyNotFoundException, and a
                ' Nothing dictionary throws NullReferenceException. Both are swallowed here, so
                ' sPostoffice stays empty and the loaders below run unscoped.
                Try
                    sPostoffice = dicParams("Postoffice")
                Catch ex As Exception
                End Try

                Dim sMailbox As String = ""
                Try
                    ' Same fallback as the postoffice: an empty mailbox when the parameter is
                    ' absent.
                    sMailbox = dicParams("Mailbox")
                Catch ex As Exception
                End Try

                ' Each template name picks one loader. Most fill valuesets, the *table cases fill
                ' valuetable, and filterRule and filterTask fill oObject.
                Select Case oSetting.template
                    Case "bindinglist"
                        oSetting.valuesets = GetIPAddressList(dicParams)
                    Case "rdnsblacklists"
                        oSetting.valuesets = GetRDNSBlackLists(dicParams, 0)
                    Case "urlblacklists"
                        oSetting.valuesets = GetRDNSBlackLists(dicParams, 0)
                    Case "popextensions"
                        oSetting.valuesets = GetPOPExtensionsList(dicParams)
                    Case "imapextensions"
                        oSetting.valuesets = GetIMAPExtensionsList(dicParams)
                    Case "bases"
                        oSetting.valuesets = GetBaseList(dicParams)
                    Case "locationauditingmode"
                        oSetting.valuesets = GetLocationAuditingMode(dicParams)
                    Case "skins"
                        oSetting.valuesets = GetSkinList(dicParams)
                    Case "languages"
                        oSetting.valuesets = GetLanguageList(dicParams)
                    Case "postoffices"
                        oSetting.valuesets = GetPostofficeList(dicParams)
                    Case "mailboxes"
                        oSetting.valuesets = GetMailboxList(dicParams)
                    Case "certificates"
                        ' The certificate list is loaded without request parameters.
                        oSetting.valuesets = Certificates.GetSSLCertificateList()
                        ' An entry with an empty key labelled "(None)" is appended after the
                        ' certificates, so the choice list always offers "no certificate".
                        oSetting.valuesets.Add(New SettingKeyValuePair("", "(None)"))
                    Case "archiveOptions"
                        oSetting.valuesets = GetLogArchiveOptions(dicParams)
                    Case "logSetting"
                        oSetting.valuesets = GetLogSettingList(dicParams)
                    Case "GreylistingException"
                        oSetting.valuesets = GetGreylistingExceptionsList(dicParams)
                    Case "messagetemplates"
                        oSetting.valuesets = GetTemplateList(dicParams)
                    Case "logLevel"
                        oSetting.valuesets = GetLogLevelList(dicParams)
                    Case "easDebugFilters"
                        oSetting.valuesets = GetEASDebugFilters(dicParams)
                    Case "delaynotificationoptions"
                        ' These three loaders are passed Nothing instead of the request
                        ' parameters.
                        oSetting.valuesets = GetDelayNotificationOptions(Nothing)
                    Case "ndroptions"
                        oSetting.valuesets = GetNDROptions(Nothing)
                    Case "outboundAuthenticationMode"
                        oSetting.valuesets = GetSMTPOutboundAuthenticationMode(Nothing)
                    Case "logRollover"
                        oSetting.valuesets = GetLogRolloverList(dicParams)
                    Case "globalscoperestiction"
                        oSetting.valuesets = GetRestrictionScopeList(dicParams)
                    Case "countryauthpolicymode"
                        oSetting.valuesets = GetCountryAuthPolicyMode(dicParams)
                    Case "webmailbases"
                        oSetting.valuesets = GetWebMailBaseList(dicParams)
                    Case "twofactormodels"
                        ' The two-factor listings come from Login and are converted with
                        ' ConvertListToSettings before they are stored. The True/False argument is
                        ' the only difference between the two provider cases.
                        oSetting.valuesets = ConvertListToSettings(Login.ListTwoFactorAuthenticationModels(""))
                    Case "mailboxtwofactorproviders"
                        oSetting.valuesets = ConvertListToSettings(Login.ListTwoFactorProviders(False, ""))
                    Case "twofactorproviders"
                        oSetting.valuesets = ConvertListToSettings(Login.ListTwoFactorProviders(True, ""))
                    Case "delegatedmailboxscope"
                        oSetting.valuesets = GetDelegatedMailboxScopeList(dicParams)
                    Case "rostersources"
                        oSetting.valuesets = GetRosterSources(dicParams)
                    Case "mailboxscope"
                        oSetting.valuesets = GetToggleScope(dicParams)
                    Case "mailboxtoggle"
                        oSetting.valuesets = GetToggleScope(dicParams)
                    Case "delegatedmailboxspamactions"
                        oSetting.valuesets = GetDelegatedMailboxSpamActionList(dicParams)
                    Case "spamactionscope"
                        oSetting.valuesets = GetSpamActionScopeList(dicParams)
                    Case "delegatedscope"
                        oSetting.valuesets = GetDelegatedScopeList(dicParams)
                    Case "weekdays"
                        oSetting.valuesets = GetDayOfWeekList(dicParams)
                    Case "greylistmodes"
                        oSetting.valuesets = GetGreylistModeList(dicParams)
                    Case "relaylist"
                        oSetting.valuesets = GetSMTPRelayList(dicParams)
                    Case "ldapsources"
                        oSetting.valuesets = GetLDAPSources(dicParams)
                    Case "scrambleoptions"
                        oSetting.valuesets = GetScrambleToggleList(dicParams)
                    Case "spoofingtoggle"
                        oSetting.valuesets = GetSpoofingToggleList(dicParams)
                    Case "ptrtoggle"
                        oSetting.valuesets = GetPTRCheckToggleList(dicParams)
                    Case "inboundauthtoggle"
                        oSetting.valuesets = GetInboundAuthToggleList(dicParams)
                    Case "accesstoggle"
                        oSetting.valuesets = GetAccessToggleList(dicParams)
                    Case "smtpblockedaddresslist"
                        oSetting.valuesets = GetSMTPBlockedAddressList(dicParams)
                    Case "smtpauthmodes"
                        oSetting.valuesets = GetSMTPAuthenticationModes(dicParams)
                    Case "popaccesslist"
                        oSetting.valuesets = GetPOPAccessList(dicParams)
                    Case "smtpaccesslist"
                        oSetting.valuesets = GetSMTPAccessList(dicParams)
                    Case "inboundblockactions"
                        oSetting.valuesets = GetBlockHandlingList(dicParams)
                    Case "inboundslactions"
                        oSetting.valuesets = GetSBLHandlingList(dicParams)
                    Case "poquotaoptions"
                        oSetting.valuesets = GetPOQuotaList(dicParams)
                    Case "quotanotifyoptions"
                        oSetting.valuesets = GetPOQuotaNotificationList(dicParams)
                    Case "quotacalcoptions"
                        oSetting.valuesets = GetPOQuotaCalcList(dicParams)
                    Case "pondroptions"
                        oSetting.valuesets = GetPONDRList(dicParams)
                    Case "porediroptions"
                        oSetting.valuesets = GetPORedirectionList(dicParams)
                    Case "poautoresponderoptions"
                        oSetting.valuesets = GetPOAutoresponderList(dicParams)
                    Case "countries"
                        oSetting.valuesets = GetCountryList(dicParams)
                    Case "spflist"
                        oSetting.valuesets = GetSPFList(dicParams)
                    Case "dkimlist"
                        oSetting.valuesets = GetDKIMList(dicParams)
                    Case "connectors"
                        oSetting.valuesets = GetConnectorList(dicParams)
                    Case "criteriatype"
                        oSetting.valuesets = GetCriteriaTypes(dicParams)
                    ' These names are listed so they do not reach Case Else. They load nothing
                    ' here and leave the result flag True.
                    Case "portsetting", "emailaddress", "domainname", "ipaddresslist", "rosteritems"
                        ' Expanded elsewhere
                    Case "prioritylist"
                        oSetting.valuesets = GetPriorityList(dicParams)
                    Case "routebiasmodes"
                        oSetting.valuesets = GetRouteBiasModeList(dicParams)
                    Case "footeroptionslist"
                        oSetting.valuesets = GetFooterSystemOptions(dicParams)
                    Case "webmailbindingtable"
                        ' Both binding tables use the same loader and differ only in the site name
                        ' and the WebSiteType passed in.
                        oSetting.valuetable = GetWebBindings("CylaTia WebMail", WebSiteType.WebMail, dicParams)
                    Case "webadminbindingtable"
                        oSetting.valuetable = GetWebBindings("CylaTia WebAdmin", WebSiteType.WebAdmin, dicParams)
                    Case "filtercriteriatable"
                        ' A CriteriaId in the request takes priority. Without one, the filter
                        ' entry id is used instead.
                        Dim sCriteriaId As String = ""
                        Try
                            sCriteriaId = dicParams("CriteriaId")
                        Catch ex As Exception
                        End Try

                        If Not String.IsNullOrEmpty(sCriteriaId) Then
                            oSetting.valuetable = GetFilterCriteriaList(sCriteriaId, sPostoffice, sMailbox)
                        Else
                            Try
                                Dim sFilterId As String = dicParams("FilterEntryId")
                                ' The FLT prefix is swapped for CRT, so "FLT0042" becomes
                                ' "CRT0042". Because of ToUpper, "flt7" also matches and becomes
                                ' "CRT7". Ids without the prefix pass through unchanged.
                                If sFilterId.ToUpper.StartsWith("FLT") Then
                                    sFilterId = "CRT" & sFilterId.Substring(3)
                                End If
                                ' If FilterEntryId is absent, the exception is swallowed and
                                ' valuetable keeps whatever it held before.
                                oSetting.valuetable = GetFilterCriteriaList(sFilterId, sPostoffice, sMailbox)
                            Catch ex As Exception
                            End Try
                        End If
                    Case "filteractionlist"
                        oSetting.valuesets = GetFilterTasks(dicParams)
                    Case "filteractionstable"
                        ' The action id is looked up from up to three sources in turn: ActionId,
                        ' then CriteriaId, then FilterEntryId with the same FLT-to-CRT rewrite as
                        ' the criteria table.
                        Dim sActionId As String = Nothing
                        Try
                            sActionId = dicParams("ActionId")
                        Catch ex As Exception
                            sActionId = Nothing
                        End Try

                        If String.IsNullOrEmpty(sActionId) Then
                            Try
                                sActionId = dicParams("CriteriaId")
                            Catch ex As Exception
                            End Try
                        End If

                        ' Empty and Nothing are treated alike, so an ActionId parameter that is
                        ' present but blank still falls through to the next source.
                        If Not String.IsNullOrEmpty(sActionId) Then
                            oSetting.valuetable = GetFilterActionList(sActionId, sPostoffice, sMailbox)
                        Else
                            Try
                                Dim sFilterId As String = dicParams("FilterEntryId")
                                If sFilterId.ToUpper.StartsWith("FLT") Then
                                    sFilterId = "CRT" & sFilterId.Substring(3)
                                End If
                                oSetting.valuetable = GetFilterActionList(sFilterId, sPostoffice, sMailbox)
                            Catch ex As Exception
                            End Try
                        End If
                    Case "globalfilterstable"
                        ' The filters table is scoped by the postoffice and mailbox taken from the
                        ' request; both are empty when those parameters are missing.
                        oSetting.valuetable = GetFilters(False, sPostoffice, sMailbox)
                    Case "object"
                        ' Expanded elsewhere
                    Case "filterRule"
                        ' These lookups are not wrapped in Try, so a missing RuleId or CriteriaId
                        ' propagates out of this method as an exception.
                        Dim sRuleId As String = dicParams("RuleId")
                        Dim sCriteriaId As String = dicParams("CriteriaId")
                        ' GetCriteria returns Nothing when the load reports zero, so oObject can
                        ' end up Nothing.
                        oSetting.oObject = GetCriteria(sCriteriaId, sRuleId, sPostoffice, sMailbox)
                    Case "filterTask"
                        Dim sActionId As String = dicParams("ActionId")
                        Dim sTaskId As String = dicParams("TaskId")
                        ' An empty host is passed, so the task resolves its host through SetHost
                        ' from an empty value.
                        oSetting.oObject = GetTask(sActionId, sTaskId, sPostoffice, sMailbox, "")
                    Case "syncbindingtable", "Filterscript", "locked"
                        ' Expanded elsewhere
                    Case Else
                        ' This is the only assignment that marks a template as not expanded.
                        bExpanded = False
                End Select
            End If
        End Function

        ''' ----------------------------------------------------------------------------------
        ''' <summary>
        ''' Fill the values of a setting from the options of its template node.
        ''' </summary>
        ''' <param name="oSetting">The setting definition.</param>
        ''' <param name="oNode">The node used when the setting has no template.</param>
        ''' <param name="dicParams">The request parameters.</param>
        ''' -----------------------------------------------------------------------------------
        Public Function ExpandReferences(ByRef oSetting As Setting, ByRef oNode As XmlNode, Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As Boolean
            ' Stays False unless a template node is found and its options are read.
            Dim bResult As Boolean = False
            Dim oTemplate As XmlNode = Nothing

            ' A named template is looked up under configuration/templates in xmlSettings by its
            ' name attribute. Without a template name, the caller's node is read directly.
            If Not String.IsNullOrEmpty(oSetting.template) Then
                oTemplate = xmlSettings.SelectSingleNode("//configuration/templates/template[@name='" & oSetting.template & "']")
            Else
                oTemplate = oNode
            End If

            If Not oTemplate Is Nothing Then
                ' Options are read only from direct select/option children of the template node.
                Dim oOptions As XmlNodeList = oTemplate.SelectNodes("select/option")
                If Not oOptions Is Nothing Then
                    ' Any existing valuesets is replaced, not appended to. A template with no
                    ' options still returns True with an empty list.
                    oSetting.valuesets = New List(Of SettingKeyValuePair)
                    For Each oOption As XmlNode In oOptions
                        ' The value attribute becomes the key and the inner text the label, so
                        ' <option value="1">On</option> gives key "1" and label "On". An option
                        ' without a value attribute makes .Value throw on Nothing.
                        oSetting.valuesets.Add(New SettingKeyValuePair(oOption.Attributes("value").Value, oOption.InnerText))
                    Next
                    bResult = True
                End If
            End If

            Return bResult
        End Function

        ''' <summary>
        ''' Loads one filter task by action and task id. A fresh Task gets its ids and scope set,
        ''' its other fields reset, and its own GetTask called; the loaded object is returned only
        ''' when that call returns a non-zero result, otherwise Nothing.
        ''' </summary>
        Public Shared Function GetTask(ByVal ActionId As String, ByVal TaskId As String, _
        Optional ByVal sPostoffice As String = "", Optional ByVal sMailbox As String = "", Optional ByVal sHost As String = "") As Task
            Dim oTask As New Task
            With oTask
                .Host = sHost
                ' SetHost is called after Host is assigned, so it works from the supplied host
                ' value.
                .SetHost()
                .ActionID = ActionId
                .TaskID = TaskId
                ' Status -1 and empty strings are the starting values before the load.
                .Status = -1
                .Description = ""
                .TaskType = ""
                .Values = ""
                .Postoffice = sPostoffice
                .Mailbox = sMailbox
                Dim iResult As Integer = .GetTask

                ' Zero from the load means not found, and the caller gets Nothing.
                If iResult <> 0 Then
                    Return oTask
                End If
            End With

            Return Nothing
        End Function

        ''' <summary>
        ''' Writes six task fields, in this order, as quoted name/value pairs. Each field goes
        ''' through ToString, so every field must be set before this is called.
        ''' </summary>
        Public Function SerializeTask(ByRef oTask As Task) As String
            Dim sContent As New System.Text.StringBuilder
            With oTask
                AddNamedValue(sContent, "ActionID", .ActionID.ToString, True)
                AddNamedValue(sContent, "TaskID", .TaskID.ToString, True)
                AddNamedValue(sContent, "TaskType", .TaskType.ToString, True)
                AddNamedValue(sContent, "Description", .Description.ToString, True)
                AddNamedValue(sContent, "Status", .Status.ToString, True)
                AddNamedValue(sContent, "Values", .Values.ToString, True)
            End With

            Return sContent.ToString
        End Function

        ''' <summary>
        ''' Same pattern as GetTask, applied to criteria, with the host always empty. A non-zero
        ''' result from the load returns the filled object; zero returns Nothing.
        ''' </summary>
        Public Shared Function GetCriteria(ByVal CriteriaID As String, ByVal RuleID As String, _
        Optional ByVal Postoffice As String = "", Optional ByVal Mailbox As String = "") As Criteria
            Dim oCriteria As New Criteria
            With oCriteria
                .Host = ""
                .SetHost()
                .CriteriaID = CriteriaID
                .RuleID = RuleID
                .Values = ""
                .Status = -1
                .CriteriaType = ""
                .Description = ""
                .Postoffice = Postoffice
                .Mailbox = Mailbox
                Dim iResult As Integer = .GetCriteria
                If iResult <> 0 Then
                    Return oCriteria
                End If

            End With

            Return Nothing
        End Function

        ''' <summary>
        ''' Writes a criteria record as name/value pairs. Values holding a file reference are split
        ''' into Source and Reference entries instead.
        ''' </summary>
        Public Function SerializeCriteria(ByRef oCriteria As Criteria) As String
            Dim sContent As New System.Text.StringBuilder
            With oCriteria
                AddNamedValue(sContent, "CriteriaID", .CriteriaID.ToString, True)
                AddNamedValue(sContent, "RuleID", .RuleID.ToString, True)

                Dim sValues As String = .Values.ToString
                ' Turns a file reference into its bare name. For example,
                ' "<REFERENCE><FILE>MTAFILTER-SPAM.TXT</FILE></REFERENCE>" produces Source "File",
                ' Reference "SPAM" and an empty Values.
                If sValues.StartsWith("<REFERENCE><FILE>") Then
                    ' Contains checks the whole string. When MTAFILTER- is absent, the MEFILTER-
                    ' prefix is removed instead; if neither is present, the prefix text stays in
                    ' Reference.
                    If sValues.Contains("MTAFILTER-") Then
                        sValues = sValues.Replace("<REFERENCE><FILE>MTAFILTER-", "")
                    Else
                        sValues = sValues.Replace("<REFERENCE><FILE>MEFILTER-", "")
                    End If
                    ' Replace removes every occurrence of the closing text, not just the last one.
                    sValues = sValues.Replace(".TXT</FILE></REFERENCE>", "")
                    AddNamedValue(sContent, "Source", "File", True)
                    AddNamedValue(sContent, "Reference", sValues, True)

                    ' Values is still written, but empty, so the output always has the same set of
                    ' names.
                    AddNamedValue(sContent, "Values", "", True)
                Else
                    AddNamedValue(sContent, "Values", sValues, True)
                End If

                AddNamedValue(sContent, "Status", .Status.ToString, True)
                AddNamedValue(sContent, "CriteriaType", .CriteriaType.ToString, True)
                AddNamedValue(sContent, "Description", .Description.ToString, True)
                ' Frequency is written here even though GetCriteria does not set it before
                ' loading.
                AddNamedValue(sContent, "Frequency", .Frequency.ToString, True)
            End With

            Return sContent.ToString
        End Function

        ''' <summary>
        ''' Writes a DataTable as a "columns" array of column descriptions, an optional "key" entry,
        ''' and a "data" array of rows. Each row's cells appear in the same order as the columns.
        ''' </summary>
        Public Function SerializeDataTable(ByRef dt As DataTable, Optional ByVal bIsKeyed As Boolean = True, Optional ByVal sTemplate As String = "") As String
            Dim sContent As New System.Text.StringBuilder
            Dim sColumns As New System.Text.StringBuilder
            Dim dc As DataColumn

            For Each dc In dt.Columns
                Dim sCol As New System.Text.StringBuilder
                Dim sColName As String = dc.ColumnName.Trim

                ' Each column object gives its name, its .NET type name, whether it is visible,
                ' and its width.
                AddNamedValue(sCol, "Name", dc.ColumnName.Trim, True)
                AddNamedValue(sCol, "Type", dc.DataType.ToString, True)

                Dim sVisible As String = "visible"
                Dim sWidth As String = "80px"
                ' Id and scope columns are always hidden, whatever the template.
                If sColName = "RuleId" Or sColName = "CriteriaId" Or sColName = "Tag" Or sColName = "TaskId" _
                Or sColName = "ActionId" Or sColName = "Postoffice" Or sColName = "Mailbox" Then sVisible = "hidden"

                ' The filter actions table also hides Values and TaskType. Its Status column gets
                ' an OnRender name built from the template and column, for example
                ' "filteractionstable_Status_OnRender".
                If sTemplate = "filteractionstable" Then
                    If sColName = "Values" Or sColName = "TaskType" Then sVisible = "hidden"
                    If sColName = "Status" Then
                        AddNamedValue(sCol, "OnRender", sTemplate & "_" & dc.ColumnName.Trim & "_OnRender", True)
                    End If
                ElseIf sTemplate = "webadminbindingtable" Or sTemplate = "webmailbindingtable" Or _
                        sTemplate = "protocolbindingtable" Then
                    ' Binding tables stretch every column to the full width instead of the default
                    ' 80px.
                    sWidth = "100%"
                End If


                ' This check comes after the template checks, so a Description column is 300px
                ' even in a binding table.
                If sColName = "Description" Then
                    sWidth = "300px"
                End If

                AddNamedValue(sCol, "Display", sVisible, True)
                AddNamedValue(sCol, "Width", sWidth, True)
                ' Each column object is added unnamed to the columns array, in the table's column
                ' order.
                AddNamedObject(sColumns, "", sCol.ToString, False)
            Next
            AddNamedArray(sContent, "columns", sColumns.ToString, False)
            ' The key entry, with value "0", is written only when bIsKeyed is True, which is the
            ' default.
            If bIsKeyed Then AddNamedValue(sContent, "key", "0", False)

            Dim sRows As New System.Text.StringBuilder
            Dim dr As DataRow
            ' DefaultView.Table is the underlying table itself, so rows come out in table order,
            ' without any view sort or filter.
            For Each dr In dt.DefaultView.Table.Rows
                Dim sRow As New System.Text.StringBuilder

                For Each o As Object In dr.ItemArray
                    ' Each cell is written with ToString, so a DBNull cell comes out as an empty
                    ' string. Cells keep the column order of the columns array.
                    AddNamedValue(sRow, "", o.ToString, True)
                Next

                ' Each row becomes an unnamed array, in the table's row order, inside the "data"
                ' array.
                AddNamedArray(sRows, "", sRow.ToString, False)
            Next
            AddNamedArray(sContent, "data", sRows.ToString, False)

            Return sContent.ToString
        End Function

    End Class
End Namespace
