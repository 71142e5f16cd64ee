' Turns packed listener strings into a DataTable, renders tables and setting values as HTML
' fragments, and works out a setting's value and its ControlState. FetchControlValue is the core:
' it loads the shared xmlSettings document when it is Nothing, expands this setting's source, and
' gathers the values of the settings it depends on into a dictionary. It then sets Me.value and
' passes the values of its state dependencies to GetEnabledState, which sets ControlState.
' GetValue wraps FetchControlValue and falls back to a default value. The textarea renderers read
' ControlState, adding a disabled attribute when it equals "0".
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data
Imports System.Net
Imports CylaTia.Administration

Namespace Administration
Partial Public Class Settings


    Partial Public Class Setting


        ''' <summary>
        ''' Takes "port,a,b,c" groups separated by semicolons and returns one row per group. Each
        ''' comma field goes into the column at its position. Example: "25,1,0,2" gives Port No
        ''' "25", Auth Mode "on", SSL "off" and Auth "Secure". A Nothing or empty input returns the
        ''' table with its columns and no rows.
        ''' </summary>
        Public Function PopulateDataTable(sData) As DataTable


            Dim dt As New DataTable("datatable")

            Dim colPort As New DataColumn("Port No", System.Type.GetType("System.String"))
            Dim colEnabled As New DataColumn("SSL", System.Type.GetType("System.String"))
            Dim colAuthMode As New DataColumn("Auth Mode", System.Type.GetType("System.String"))
            Dim colAuth As New DataColumn("Auth", System.Type.GetType("System.String"))

            ' The order of these Add calls sets the column indexes used below: 0 Port No, 1 Auth
            ' Mode, 2 SSL, 3 Auth. The order in which the columns are declared does not matter.
            dt.Columns.Add(colPort)
            dt.Columns.Add(colAuthMode)
            dt.Columns.Add(colEnabled)
            dt.Columns.Add(colAuth)

            If Not String.IsNullOrEmpty(sData) Then

                Dim nCount As Integer

                ' sData is untyped, so it is converted to a string before splitting. Every
                ' semicolon-separated segment produces exactly one row.
                For Each sListen As String In Split(CStr(sData), ";")
                    Dim dr As DataRow = dt.NewRow

                    ' Resets the position for each group, so each group's fields fill columns
                    ' starting from Port No.
                    nCount = 0

                    For Each sListenType As String In Split(sListen, ",")

                        Select Case nCount
                            ' Fields 1 and 2 (Auth Mode and SSL) are flags: only "1" becomes "on",
                            ' and any other text, including an empty field, becomes "off".
                            Case 1, 2
                                Select Case sListenType
                                    Case "1"
                                        dr(nCount) = "on"
                                    Case Else
                                        dr(nCount) = "off"
                                End Select
                            ' Field 3 (Auth) maps "1" to "Never" and "2" to "Secure". Anything
                            ' else, including an empty field, falls back to "Always".
                            Case 3
                                Select Case sListenType
                                    Case "1"
                                        dr(nCount) = "Never"
                                    Case "2"
                                        dr(nCount) = "Secure"
                                    Case Else
                                        dr(nCount) = "Always"
                                End Select
                            ' Field 0, the port, is stored as given, without any check.
                            Case Else
                                dr(nCount) = sListenType
                        End Select


                        nCount += 1

                    Next


                    dt.Rows.Add(dr)
                Next


            End If

            PopulateDataTable = dt

        End Function

        ''' <summary>
        ''' Builds two HTML tables: a fixed header table and a scrollable data table inside a
        ''' wrapper div. All three element ids are derived from the setting's id, not from
        ''' containerId. Column names and cell values are HTML-encoded.
        ''' </summary>
        Public Function RenderTable(ByVal dt As DataTable, Optional ByVal containerId As String = "table-container", Optional ByVal containerClassName As String = "", Optional ByVal bIsKeyed As Boolean = True) As String


            Dim sHTML As String = ""
            Dim sColInnerStyle As String = "100%"

            sHTML &= "<div id=""ctrl_" & WebUtility.HtmlEncode(id) & """"

            ' With a class name, sizing is left to that class. Without one, a fixed inline border
            ' and size are applied, along with the fixed scroll height further down.
            If Not String.IsNullOrEmpty(containerClassName) Then
                sHTML &= " class=""sysListTable_shell " & WebUtility.HtmlEncode(containerClassName) & """"
            Else
                sHTML &= " class=""sysListTable_shell"""
                sHTML &= " style=""border:1px solid black;height: 111px;width:400px;"""
            End If
            sHTML &= ">"
            sHTML &= " <table class=""dataTable_table sysListTableHeader"" id=""tblhead" & WebUtility.HtmlEncode(id) & """>"
            sHTML &= "<thead><tr class=""sysListTable_tr"">"

            Dim dcCol As DataColumn
            For Each dcCol In dt.Columns
                sHTML &= "<td"
                sHTML &= " style=""width: " & sColInnerStyle & ";"""
                sHTML &= ">"
                sHTML &= WebUtility.HtmlEncode(dcCol.ColumnName)
                sHTML &= "</td>"
            Next

            ' Adds a trailing filler cell, which each data row also gets, so the header and data
            ' rows have the same cell count.
            sHTML &= "<td width=""*""></td>"

            sHTML &= "</tr></thead></table>"

            ' The rows go in a separate table inside the scroll div, so only the data area scrolls
            ' while the header stays put.
            sHTML &= "<div class=""sysListTable_scrollContent"" id=""divData"""
            If String.IsNullOrEmpty(containerClassName) Then
                sHTML &= " style=""height: 85px;"""
            End If
            sHTML &= ">"
            sHTML &= "<table class=""dataTable_table sysListTableData"" id=""tbldata_" & WebUtility.HtmlEncode(id) & """>"
            sHTML &= "<tbody>"

            Dim drRow As DataRow
            For Each drRow In dt.Rows

                Dim i As Integer = 0
                Dim sData As String = ""
                Dim sRowdId As String = ""

                For Each dcCol In dt.Columns

                    ' When the table is keyed, the first column's encoded value becomes the row
                    ' id. For example, a first cell of "25" gives id "key_25". A row whose first
                    ' cell is empty gets no id attribute.
                    If bIsKeyed And i = 0 Then sRowdId = "key_" + WebUtility.HtmlEncode(Convert.ToString(drRow(dcCol)))

                    sData &= "<td"
                    sData &= " style=""width: " & sColInnerStyle & ";"""
                    sData &= ">"
                    sData &= WebUtility.HtmlEncode(Convert.ToString(drRow(dcCol)))
                    sData &= "</td>"
                    i += 1
                Next
                sData &= "<td width=""*""></td>"

                sHTML &= "<tr"
                If Not String.IsNullOrEmpty(sRowdId) Then
                    ' sRowdId is already encoded when it is built, so it is inserted here as it
                    ' is.
                    sHTML &= " id=""" & sRowdId & """"
                End If
                sHTML &= ">"
                sHTML &= sData
                sHTML &= "</tr>"


            Next

            sHTML &= "</tbody></table>"
            sHTML &= "</div>"
            sHTML &= "</div>"

            Return sHTML

        End Function

        ''' <summary>
        ''' Renders the setting's value as a textarea named and identified by the setting id.
        ''' ControlState must already be set, normally by FetchControlValue, for the disabled
        ''' attribute to reflect the dependencies.
        ''' </summary>
        Public Function RenderTextControl(Optional ByVal containerId As String = "table-container", Optional ByVal containerClassName As String = "") As String

            Dim sHTML As String = ""
            Dim sState As String = ""

            ' Only the exact value "0" disables the textarea. Any other ControlState, including an
            ' empty one or 2, leaves it editable.
            If ControlState = "0" Then
                sState = " disabled=""disabled"""
            Else
                sState = ""
            End If

            sHTML &= "<textarea name=""" & WebUtility.HtmlEncode(id) & """ id=""" & WebUtility.HtmlEncode(id) & """" & sState & " style=""width:100%;height:120px"">" & WebUtility.HtmlEncode(value) & "</textarea>"

            Return sHTML

        End Function

        ''' <summary>
        ''' Produces the same textarea markup as RenderTextControl, with the same ControlState
        ''' check.
        ''' </summary>
        Public Function RenderHTMLControl(Optional ByVal containerId As String = "table-container", Optional ByVal containerClassName As String = "") As String

            Dim sHTML As String = ""
            Dim sState As String = ""

            If ControlState = "0" Then
                sState = " disabled=""disabled"""
            Else
                sState = ""
            End If

            sHTML &= "<textarea name=""" & WebUtility.HtmlEncode(id) & """ id=""" & WebUtility.HtmlEncode(id) & """" & sState & " style=""width:100%;height:120px"">" & WebUtility.HtmlEncode(value) & "</textarea>"

            Return sHTML

        End Function

        ''' <summary>
        ''' Always returns an empty string, whatever arguments it is given.
        ''' </summary>
        Public Function RenderTextHTMLControl(Optional ByVal containerId As String = "table-container", Optional ByVal containerClassName As String = "")

            Dim sHTML As String = ""
            Return sHTML

        End Function


        ''' <summary>
        ''' Returns GetSettingValue only when FetchControlValue reports the setting as available.
        ''' Both an unavailable setting and any exception in either call return DefaultValue.
        ''' FetchControlValue also updates Me.value and ControlState along the way.
        ''' </summary>
        Public Function GetValue(Optional ByVal dicParams As Dictionary(Of String, String) = Nothing, Optional ByVal DefaultValue As String = "") As String
            Try
                If Me.FetchControlValue(dicParams) Then
                    GetValue = Me.GetSettingValue(dicParams)
                Else
                    GetValue = DefaultValue
                End If
            Catch ex As Exception
                GetValue = DefaultValue
            End Try
        End Function

        Public Function FetchControlValue(Optional ByVal dicParams As Dictionary(Of String, String) = Nothing) As Boolean

            Dim sParams() As String
            Dim sParam As String
            Dim xmlSettingNode As XmlNode
            Dim xmlSetting As Setting
            Dim sStateParams() As String

            ' The function reports False and changes nothing when the setting is not available.
            ' Otherwise it returns True even if later lookups fail.
            FetchControlValue = False
            'setting isn't available to parse
            If Not SettingIsAvailable(id) Then Exit Function

            'setting is available so load the setting from the general list
            FetchControlValue = True

            ' xmlSettings is shared state that is loaded lazily. Every XPath lookup below depends
            ' on it being loaded first.
            If xmlSettings Is Nothing Then LoadXMLSettngsFromList()

            'get the value of the setting that the control state depends on
            If Not Me.SourceExpanded Then ExpandSettingSource(Me)
            ' A caller-supplied dictionary is filled in place with dependency values. Passing
            ' Nothing gets a fresh, private one.
            If dicParams Is Nothing Then dicParams = New Dictionary(Of String, String)


            If Not String.IsNullOrEmpty(Me.valuesdependon) Then
                sParams = Split(Me.valuesdependon, ",")
                For Each sParam In sParams

                    ' Each comma-separated id in valuesdependon is found by its id attribute. Ids
                    ' with no matching node are skipped without a value.
                    xmlSettingNode = xmlSettings.SelectSingleNode("//configuration//settings/setting[@id='" & sParam & "']")
                    If Not xmlSettingNode Is Nothing Then
                        xmlSetting = DeserializeSetting(xmlSettingNode)
                        If Not xmlSetting.SourceExpanded Then ExpandSettingSource(xmlSetting)
                        Try
                            ' Dictionary.Add throws on a duplicate key. That exception is caught,
                            ' so the first value gathered for an id is kept. Each dependency's
                            ' value is computed with the values gathered so far.
                            dicParams.Add(xmlSetting.id, xmlSetting.GetSettingValue(dicParams))
                        Catch exRecovery As Exception
                            'value likely already been there
                        End Try
                    End If

                Next


            End If


            ' Runs after the dependency values are collected, so ExpandSystemReferences receives
            ' them in dicParams.
            ExpandSystemReferences(Me, dicParams)

            'custom fix because some setting have different control types when dependent on certain value being available
            If Me.template = "delegatedmailboxscope" Then
                ' This template takes its value straight from its dependency when that
                ' dependency's value is "1" or "0". The lookup key is the whole valuesdependon
                ' string, so this only matches when it names a single id. With "a,b", no key is
                ' found, v becomes Nothing, and GetSettingValue is used instead.
                If Not String.IsNullOrEmpty(Me.valuesdependon) Then
                    Dim v As String
                    v = ""
                    dicParams.TryGetValue(Me.valuesdependon, v)
                    Select Case v
                        Case "1", "0"
                            Me.value = v
                        Case Else
                            Me.value = Me.GetSettingValue(dicParams)
                    End Select
                Else
                    Me.value = Me.GetSettingValue(dicParams)
                End If
            Else
                Me.value = Me.GetSettingValue(dicParams)
            End If

            If Not String.IsNullOrEmpty(Me.statedependson) Then

                ' State dependencies use their own dictionary, separate from dicParams. This keeps
                ' the values added for valuesdependon out of the enabled-state decision.
                Dim dicParamsEx As New Dictionary(Of String, String)

                sStateParams = Split(Me.statedependson, ",")
                Try
                    If xmlSettings Is Nothing Then LoadXMLSettngsFromList()

                    For Each sParam In sStateParams
                        xmlSettingNode = xmlSettings.SelectSingleNode("//configuration//settings/setting[@id='" & sParam & "']")
                        If Not xmlSettingNode Is Nothing Then
                            xmlSetting = DeserializeSetting(xmlSettingNode)
                            If Not xmlSetting.SourceExpanded Then ExpandSettingSource(xmlSetting)
                            'set enabled for flagged controls
                            If String.IsNullOrEmpty(xmlSetting.value) Then
                                ' Only dependencies whose stored value is empty are evaluated and
                                ' added. A dependency that already has a value from its XML node
                                ' is not added to dicParamsEx.
                                xmlSetting.value = xmlSetting.GetSettingValue(dicParams)
                                dicParamsEx.Add(xmlSetting.id, xmlSetting.GetSettingValue(dicParams))
                            End If
                        End If
                    Next
                Catch exRecovery As Exception
                    'move on
                End Try
                ' Runs even if the loop above threw partway, using whatever entries were
                ' collected. An empty dictionary makes GetEnabledState set ControlState to "1".
                GetEnabledState(dicParamsEx)
            Else
                'set enabled (no dependson)
                If String.IsNullOrEmpty(Me.ControlState) Then
                    ' An existing ControlState is kept. Only an empty one defaults to "1".
                    Me.ControlState = "1"

                End If

            End If

        End Function

        ''' <summary>
        ''' Sets ControlState from the dependency values, choosing a rule by template first and then
        ''' by specific setting id. Any exception, such as a missing key in an Item lookup, sets
        ''' ControlState to 1.
        ''' </summary>
        Private Sub GetEnabledState(ByVal dicEnableParams As Dictionary(Of String, String))

            Dim sEnableIfNotEqualTo, sBoxScope As String
            Dim enumValues As IEnumerator
            Dim sSingleValue As String

            If dicEnableParams.Count > 0 Then

                Try
                    Select Case Me.template
                        ' The value is looked up under the whole statedependson string. "2" gives
                        ' 1 and any other value gives 2. When the key is absent, ControlState is
                        ' left unchanged. The Exit Sub stops any of the rules further down from
                        ' running.
                        Case "mailboxscope"
                            If Not String.IsNullOrEmpty(Me.statedependson) Then
                                sBoxScope = ""
                                If dicEnableParams.TryGetValue(Me.statedependson, sBoxScope) Then
                                    Select Case CStr(sBoxScope)
                                        Case "2"
                                            Me.ControlState = 1
                                        Case Else
                                            Me.ControlState = 2
                                    End Select
                                End If
                                Exit Sub
                            End If
                        ' Only a dependency value of "0" gives 0. Any other value gives 1, and an
                        ' absent key leaves ControlState as it was.
                        Case "mailboxtoggle"
                            If Not String.IsNullOrEmpty(Me.statedependson) Then
                                sBoxScope = ""
                                If dicEnableParams.TryGetValue(Me.statedependson, sBoxScope) Then
                                    Select Case CStr(sBoxScope)
                                        Case "0"
                                            Me.ControlState = 0
                                        Case Else
                                            Me.ControlState = 1
                                    End Select
                                End If
                                Exit Sub
                            End If
                        Case Else
                            ' Unlike mailboxscope, a missing key still changes the state here.
                            ' TryGetValue leaves Nothing, which falls to Case Else and gives 2.
                            ' The id checks below can then override this result.
                            If Me.template = "delegatedmailboxscope" AndAlso Not String.IsNullOrEmpty(Me.statedependson) Then
                                sEnableIfNotEqualTo = ""
                                dicEnableParams.TryGetValue(Me.statedependson, sEnableIfNotEqualTo)
                                Select Case CStr(sEnableIfNotEqualTo)
                                    Case "2"
                                        Me.ControlState = 1
                                    Case Else
                                        Me.ControlState = 2
                                End Select
                            End If
                            If Me.id = "poWebMail-SpellcheckEmailsBeforeSending" Then
                                ' Item throws when "webmailAutoSpellcheck" is not in the
                                ' dictionary. The Catch then sets ControlState to 1.
                                sEnableIfNotEqualTo = dicEnableParams.Item("webmailAutoSpellcheck")
                                Select Case CStr(sEnableIfNotEqualTo)
                                    Case "2"
                                        Me.ControlState = 1
                                    Case Else
                                        Me.ControlState = 0
                                End Select
                            ElseIf Me.id = "poGeo-Login-Restriction" Or Me.id = "poGeo-Login-RestrictionType" Then
                                ' Enabled only when neither "sysValidateCountry" nor
                                ' "sysGeo-Login-Mode" is "0". Both keys are required, since a
                                ' missing one throws and ends in the Catch.
                                If Not ((dicEnableParams.Item("sysValidateCountry") = "0") Or (dicEnableParams.Item("sysGeo-Login-Mode") = "0")) Then
                                    Me.ControlState = 1
                                Else
                                    Me.ControlState = 0
                                End If
                            ElseIf Me.id = "poTwoFactorStatus" Then
                                If CStr(dicEnableParams.Item("TwoFactorStatus")) <> "1" Then
                                    Me.ControlState = 2
                                Else
                                    Me.ControlState = 1
                                End If
                            ElseIf Me.id = "poWebMail-MessageSpamAction" Then
                                If CStr(dicEnableParams.Item("webmailMessageReportAsSpam")) <> "1" Then
                                    Me.ControlState = 2
                                Else
                                    ' Requires "webmailMessageReportAsSpam" to be "1" and
                                    ' "webmailMessageSpamAction" to be "2" before it gives 1.
                                    ' Every other combination gives 2.
                                    If CStr(dicEnableParams.Item("webmailMessageSpamAction")) = "2" Then
                                        Me.ControlState = 1
                                    Else
                                        Me.ControlState = 2
                                    End If
                                End If
                            ElseIf Me.id = "poSMTP-GreyListing" Then
                                If CStr(dicEnableParams.Item("smtpGreylistIPAddresses")) <> "2" Then
                                    Me.ControlState = 2
                                Else
                                    Me.ControlState = 1
                                End If
                            ElseIf Me.id = "poChatStatus" Then
                                If CStr(dicEnableParams.Item("sysChatStatus")) <> "2" Then
                                    Me.ControlState = 2
                                Else
                                    Me.ControlState = 1
                                End If
                            ElseIf Me.id = "poPasswordChangePolicy" Then
                                If CStr(dicEnableParams.Item("sysPasswordChangePolicy")) <> "2" Then
                                    Me.ControlState = 2
                                Else
                                    Me.ControlState = 1
                                End If
                            ElseIf Me.id = "poWebMail-Public-Folders-Modification-Permitted" Then
                                If CStr(dicEnableParams.Item("webmailPublicFoldersModificationPermitted")) <> "2" Then
                                    Me.ControlState = 2
                                Else
                                    Me.ControlState = 1
                                End If
                            ElseIf dicEnableParams.Count = 1 Then
                                'enable not-equal if available
                                enumValues = dicEnableParams.Values.GetEnumerator()
                                ' With exactly one dependency, its value alone decides: "0" gives
                                ' 0 and anything else, including an empty value, gives 1.
                                enumValues.MoveNext()
                                sSingleValue = enumValues.Current
                                If sSingleValue = "0" Then
                                    Me.ControlState = 0
                                Else
                                    Me.ControlState = 1
                                End If

                            Else
                                'all dependancies need to be populated and checked for validity
                                'by default all are on for the setting to be enabled
                                Me.ControlState = 1
                                Dim kvpEntry As KeyValuePair(Of String, String)
                                For Each kvpEntry In dicEnableParams
                                    ' With several dependencies, the state starts at 1 and drops
                                    ' to 0 at the first empty or "0" value. For example,
                                    ' {"a":"1","b":"0"} gives 0, while {"a":"1","b":"2"} stays 1.
                                    If String.IsNullOrEmpty(kvpEntry.Value) Or kvpEntry.Value = "0" Then
                                        'one of the dependables is disabled, leave disabled state for dependable setting
                                        Me.ControlState = 0
                                        Exit For
                                    End If
                                Next
                            End If
                    End Select
                Catch ex As Exception
                    Me.ControlState = 1
                End Try
            Else
                ' With no collected dependency values, the control gets "1".
                Me.ControlState = "1"
            End If

        End Sub

        ''' <summary>
        ''' Returns attribute text that disables a control and adds an inherited-value tooltip. It
        ''' does not depend on ControlState or any other state.
        ''' </summary>
        Public Function GetInheritedDisabled() As String
            Dim s As String = " disabled=""disabled"""
            s &= " title=""This value is inherited"""
            Return s
        End Function


    End Class


End Class


End Namespace
