' Builds the HTML form markup for a single setting and checks and stores some setting values.
' Write copies the request parameters into a dictionary, asks FetchControlValue whether a value is
' available, and then picks markup by the lower-cased control kind. When the control is shown with
' a label, the markup goes inside a table row. IsValidValue range-checks numeric input for two
' templates. SetGeoRestriction turns the value into a pair of geo-login options, a blacklist and a
' whitelist, and writes one of them as "*".
Imports CylaTia.Administration
Imports System.IO
Imports CylaTia.Platform
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports CylaTia.Core

Namespace Administration
Partial Public Class Settings

#Region "Settings XML Data"
    Partial Public Class Setting

        ''' <summary>
        ''' Returns either a "&lt;tr&gt;" row holding a label, a hidden help div and the control, or
        ''' the bare control markup when bShowLabel is False. RequestParams is read only, and an
        ''' entry is never added back to it.
        ''' </summary>
        Public Function Write(Optional ByVal sLang As String = "en", Optional ByVal bShowLabel As Boolean = True, Optional ByRef RequestParams As System.Collections.Specialized.NameValueCollection = Nothing) As String
            Dim sControl As String = ""
            Dim sHtml As String = ""
            Dim sLabel As String = ""

            ' The per-branch lookups and FetchControlValue, SetValue and the Settings helpers all
            ' use this dictionary. It stays empty when no request parameters are passed.
            Dim dicParams As New Dictionary(Of String, String)

            If (Not RequestParams Is Nothing) Then
                For Each item In RequestParams
                    dicParams.Add(item, RequestParams(item))
                Next
            End If

            ' Only the select and checkbox branches set this flag. They keep their own markup for
            ' an overridden state, so the later "This value is inherited" replacement skips them.
            Dim bIsInherited As Boolean = False

            ' When this returns False, the control is replaced by the text "Not Available" and the
            ' td gets no class attribute.
            If (Me.FetchControlValue(dicParams)) Then

                Dim sLock As String = ""
                If (Me.ControlState = ControlEnabledState.Disabled) Then
                    sLock = " disabled=""disabled"""
                Else
                    sLock = ""
                End If

                Select Case Me.control.ToLower
                    ' Stores -1 for unlimited and a positive number otherwise. For example, an
                    ' empty value becomes 50000. A value of "-1" gives iConnections -1, so the
                    ' text box shows 50000, the checkbox is ticked and the hidden field keeps -1.
                    ' A non-numeric value such as "abc" makes CInt throw, so iConnections is 0:
                    ' the box shows 50000, the checkbox is clear and the hidden field still holds
                    ' "abc".
                    Case "unlimitedval"
                        Dim iConnections As Integer = 0
                        Try
                            If String.IsNullOrEmpty(Me.value) Then Me.value = 50000

                            iConnections = CInt(value)
                        Catch ex As Exception
                            iConnections = 0
                        End Try

                        ' The visible box has the id "val_" plus the setting id and no name. Only
                        ' the hidden input below is posted, and the onchange handler copies the
                        ' typed number into it.
                        sHtml &= "<input id=""val_" & Me.id & """ type=""text"""
                        sHtml &= " onchange=""$('#" & Me.id & "').val(this.value);"""
                        sHtml += " value=""" & System.Net.WebUtility.HtmlEncode(CStr(IIf(iConnections > 0, Me.value, 50000))) & """"
                        sHtml &= "/>"

                        sHtml &= "<br/><input type=""checkbox"""
                        If (iConnections < 0) Then sHtml &= " checked=""checked"""
                        sHtml &= " onclick="""
                        ' When the checkbox is ticked, the hidden field gets -1. When it is
                        ' cleared, the hidden field takes the current text box value again.
                        sHtml &= "$('#" & Me.id & "').val(this.checked?'-1':$('#val_" & Me.id & "').val());"
                        sHtml &= """"
                        sHtml &= "/> Unlimited"

                        sHtml &= "<input "
                        sHtml &= "type=""hidden"""
                        sHtml &= " name=""" & Me.id & """ id=""" & Me.id & """ value=""" & System.Net.WebUtility.HtmlEncode(Me.value) & """/>"
                    Case "qrcode"


                        Dim bGenerateQRCode As Boolean = True
                        Dim sValue As String = ""

                        ' A key is generated only when the parameter is missing or is anything
                        ' other than the exact string "False". "false" in lower case still allows
                        ' generation.
                        If dicParams.TryGetValue("GenerateQRCode", sValue) Then
                            If sValue = "False" Then
                                bGenerateQRCode = False
                            End If
                        End If

                        If (String.IsNullOrEmpty(Me.value)) Then
                            If bGenerateQRCode Then
                                ' A new secret is made only when no value is stored yet. SetValue
                                ' is then tried so the key is kept, and any failure there is
                                ' swallowed, so the markup is still drawn.
                                Me.value = TOTPClient.GenerateSecretKey()

                                Try
                                    Me.SetValue(dicParams)
                                Catch ex As Exception

                                End Try
                            End If
                        End If

                        Dim sAccount As String = ""
                        If (Not String.IsNullOrEmpty(Me.value)) Then
                            dicParams.TryGetValue("Mailbox", sAccount)
                            Dim sPostOffice As String = ""
                            dicParams.TryGetValue("Postoffice", sPostOffice)

                            If (Not String.IsNullOrEmpty(sPostOffice)) Then
                                sAccount &= "@"
                                sAccount &= sPostOffice
                            End If

                            Dim sURL As String = ""
                            ' A missing QRCodeURL parameter is passed on as vbNullString, so
                            ' GetQRCodeUTL receives no URL.
                            If (Not dicParams.TryGetValue("QRCodeURL", sURL)) Then
                                sURL = vbNullString
                            End If

                            ' Assigning here, rather than appending, means the image and the
                            ' plain-text secret are the whole control.
                            Dim sQRCodeUrl As String = TOTPClient.GetQRCodeUTL(sAccount, Me.value, 115, sURL)
                            sHtml = "<img id=""" & Me.id & """ src=""" & System.Net.WebUtility.HtmlEncode(sQRCodeUrl) & """ alt=""QRCode:" & System.Net.WebUtility.HtmlEncode(Me.value) & """/>"
                            sHtml &= "<div id=""" & Me.id & "_label"">" & System.Net.WebUtility.HtmlEncode(Me.value) & "</div>"
                        Else
                            sHtml &= "<div id=""" & Me.id & "_label"">Assigned at next login</div>"
                        End If
                    ' An empty control kind also renders as a drop-down.
                    Case "select", "", "multiselect"

                        Dim sEnableControls As String = ""
                        If (Not String.IsNullOrEmpty(Me.enablescontrols)) Then
                            sEnableControls = " onclick=""EnableControls($(this),'" & Me.enablescontrols & "');"""
                        End If


                        sHtml = "<select id=""" & Me.id & """ name=""" & Me.id & """"

                        If (Me.control.ToLower = "multiselect") Then
                            sHtml &= " multiple"
                        End If

                        ' The template name, in lower case, becomes the CSS class of the select.
                        Dim sCssClass As String = Me.template.ToLower
                        If Not String.IsNullOrEmpty(sCssClass) Then
                            sHtml &= " class= """ & sCssClass & """"
                        End If


                        ' An overridden setting is still drawn as a select, with whatever
                        ' GetInheritedDisabled adds, and the flag keeps it from being swapped for
                        ' the inherited notice.
                        If (Me.ControlState = ControlEnabledState.Overridden) Then
                            bIsInherited = True
                            sHtml &= Me.GetInheritedDisabled
                        End If

                        If (Not String.IsNullOrEmpty(Me.updatescontrols)) Then
                            sHtml &= " onchange=""UpdateControls($(this),'" & Me.updatescontrols & "');"""
                        End If

                        sHtml &= sLock & sEnableControls & ">"

                        If Not Me.valuesets Is Nothing Then
                            For Each vs In Me.valuesets
                                sHtml &= ("<option value=""" & System.Net.WebUtility.HtmlEncode(vs.sKey) & """")

                                ' Matching is an exact, case-sensitive string comparison of the
                                ' stored value with each key. Only one option is marked even for a
                                ' multiselect.
                                If (Me.value = vs.sKey) Then
                                    sHtml &= " selected"
                                End If

                                sHtml &= (">" & vs.sValue & "</option>")
                            Next
                        End If

                        sHtml &= "</select>"
                    Case "datatable"
                        Dim dt As DataTable = Nothing
                        ' The named templates fill the table from web bindings or filter lists.
                        ' For these, no hidden input is emitted, so the setting value itself is
                        ' not posted with the form.
                        If (Me.template = "webmailbindingtable") Then
                            dt = Settings.GetWebBindings("CylaTia WebMail", CylaTia.Administration.Web.WebApplication.WebSiteType.WebMail, dicParams)
                        ElseIf (Me.template = "webadminbindingtable") Then
                            dt = Settings.GetWebBindings("CylaTia WebAdmin", CylaTia.Administration.Web.WebApplication.WebSiteType.WebAdmin, dicParams)
                        ElseIf (Me.template = "syncbindingtable") Then
                            dt = Settings.GetWebBindings("CylaTia Protocols", CylaTia.Administration.Web.WebApplication.WebSiteType.Protocols, dicParams)
                        ElseIf (Me.template = "globalfilterstable") Then
                            Dim sFilterID As String = ""
                            dt = Settings.GetFilters(True, "", "")
                        ElseIf (Me.template = "filteractionstable") Then
                            dt = Settings.GetFilterActionList("", "", "")
                        ElseIf (Me.template = "filtercriteriatable") Then
                            dt = Settings.GetFilterCriteriaList("", "", "")
                        Else
                            ' Any other template builds the rows from the stored value, and the
                            ' raw value goes along in a hidden field named after the setting.
                            dt = Me.PopulateDataTable(Me.value)
                            sHtml &= "<input type=""hidden"" name=""" & Me.id & """ id=""" & Me.id & """"
                            sHtml &= " value=""" & System.Net.WebUtility.HtmlEncode(Me.value) & """/>"
                        End If

                        ' The rendered table's id is the setting id with a "tc_" prefix.
                        sHtml &= Me.RenderTable(dt, "tc_" & Me.id, Me.template, True)

                    Case "texthtml"
                        sHtml += RenderTextHTMLControl("table-container", "")
                    Case "textarea"
                        sHtml &= Me.RenderTextControl("table-container", "")
                    Case "html"
                        sHtml &= Me.RenderHTMLControl("table-container", "")
                    Case "checklist"

                        ' The markup for all items is collected in sValue and then wrapped in a
                        ' single scrolling div.
                        Dim sValue As String = ""
                        Dim sHelp As String = ""
                        If Not Me.valuesets Is Nothing Then
                            Dim i As Integer = 0
                            For Each vs In Me.valuesets
                                i += 1

                                ' Items are numbered from 1 in the valuesets order.
                                Dim sCtrlID As String = "item_" & i.ToString
                                Dim sSelected As String = ""
                                Dim sValueItem As String = Me.id
                                ' An item is ticked when its key occurs anywhere inside the stored
                                ' value as a substring, not only as a whole list entry.
                                If Me.value.Contains(vs.sKey) Then
                                    sSelected = " checked=""checked"""
                                Else
                                    sSelected = ""
                                End If

                                ' Each checkbox is named "<id>_<n>_Status", and each hidden field
                                ' repeats the setting id with its key. The posted form therefore
                                ' lists every key in order, plus a status field for each ticked
                                ' item.
                                sValue &= ("<div style=""padding-top:2px;padding-bottom:2px"">" & "<label for=""" & sCtrlID & """><input type=""checkbox""" & sSelected & sLock & " name=""" & sValueItem & "_" & CStr(i) & "_Status""/><span>" & vs.sValue & "</span>")
                                sValue &= ("<input type=""hidden"" name=""" & sValueItem & """ value=""" & System.Net.WebUtility.HtmlEncode(vs.sKey) & """/>")
                                sValue &= ("</label></div>")
                            Next
                        End If
                        sHtml = ("<div id=""" & Me.id & """ class=""checkboxes"" style=""border:1px solid black;overflow-y:scroll; height:50px; padding-top:3px;"">")

                        sHtml &= sValue
                        sHtml &= "</div>"
                    Case "radiovalue"
                        ' A value of "-1" means unlimited. In that case the text box shows 20 and
                        ' the first radio button is selected. Any other value must convert with
                        ' CInt.
                        Dim bUnlimited As Boolean = (Me.value = "-1")
                        Dim iMax As Integer = 20
                        If Not (bUnlimited) Then iMax = CInt(Me.value)

                        ' Both radio buttons share the name "<id>_Ex", so only one can be picked,
                        ' and only the text box carries the setting id as its name.
                        sHtml = "<label><input  id=""" & Me.id & "_0" & """ name=""" & Me.id & "_Ex" & """ type=""radio""" & IIf(bUnlimited, " checked=""checked""", "") & "/>Unlimited</label><br/>"
                        sHtml += "<label><input  id=""" & Me.id & "_1" & """ name=""" & Me.id & "_Ex" & """ type=""radio""" & IIf(bUnlimited, "", " checked=""checked""") & "/>" & "Connections: " & "<input id=""" & Me.id & """ name=""" & Me.id & """type=""text"" value=""" & iMax & """/></label>"
                    Case Else
                        ' This branch maps each control kind to a plain input type, a CSS class
                        ' and, for unit kinds, a suffix label. Unknown kinds keep their own name
                        ' as the input type.
                        Dim sControlType As String = Me.control.ToLower
                        Dim sClass As String = ""
                        Dim sUpdateControlScript As String = ""
                        Dim sValue As String = Me.value
                        Select Case sControlType
                            Case "path", "commandpath", "url", "dnsserverlist"
                                sControlType = "text"
                                sClass = " class=""pathfield"""

                                ' A "locked" template adds the disabled attribute through sClass.
                                ' This is separate from sLock, which comes from ControlState.
                                If Me.template = "locked" Then
                                    sClass &= " disabled=""disabled"""
                                End If
                            Case "emailaddress"
                                sControlType = "text"
                                sClass = " class=""emailaddressfield"""
                            Case "password"
                                sControlType = "password"
                                sClass = " class=""passwordfield"""
                            Case "ipaddresslist"
                                sControlType = "text"
                                sClass = " class=""ipaddresslistfield"""
                            Case "domainname"
                                sControlType = "text"
                                sClass = " class=""domainnamefield"""
                            Case "hours"
                                sControlType = "text"
                                sLabel = "(Hours)"
                            Case "seconds"
                                sControlType = "text"
                                sLabel = "(Seconds)"
                            Case "milliseconds"
                                sControlType = "text"
                                sLabel = "(Milliseconds)"
                            Case "minutes"
                                sControlType = "text"
                                sLabel = "(Minutes)"
                            Case "changes"
                                sControlType = "text"
                                sLabel = "(Changes)"
                            Case "threads"
                                sControlType = "text"
                                sLabel = "(Threads)"
                            Case "sysaddresslist", "sysaddress"
                                sControlType = "text"
                            Case "days"
                                sControlType = "text"
                                sLabel = "(days)"
                            Case "recipientsperhour"
                                sControlType = "text"
                                sLabel = "(Recipients per Hour)"
                            Case "messagesperhour"
                                sControlType = "text"
                                sLabel = "(Messages per Hour)"
                            Case "percent"
                                sControlType = "text"
                                sLabel = "(%)"
                            Case "megabytes"
                                sControlType = "text"
                                sLabel = "(MB)"
                            Case "kilobytes"
                                sControlType = "text"
                                sLabel = "(kB)"

                                If (Me.template = "locked") Then
                                    sClass &= " disabled=""disabled"""
                                End If
                            Case "bytes"
                                sControlType = "text"
                                sLabel = "(Bytes)"
                            Case "checkbox"
                                ' A checkbox always posts "1". Its checked state, set below, comes
                                ' from the stored value.
                                sValue = "1"
                        End Select


                        Dim sEnableControlScript As String = ""
                        If (Not String.IsNullOrEmpty(Me.enablescontrols)) Then
                            sEnableControlScript = " onclick=""EnableControls($(this),'" & Me.enablescontrols & "');"""
                        End If

                        If Not String.IsNullOrEmpty(Me.updatescontrols) Then
                            sUpdateControlScript = " onchange=""UpdateControls($(this),'" & Me.updatescontrols & "');"""
                        End If
                        sHtml = "<input type=""" & sControlType & """" & sClass & " name=""" & Me.id & """ id=""" & Me.id & """"

                        ' Only a checkbox honours the overridden state here. Other input kinds are
                        ' replaced by the inherited notice further down.
                        If (Me.control = "checkbox") Then
                            If (Me.value = "1") Then
                                sHtml &= " checked=""checked"""
                            End If


                            If (Me.ControlState = ControlEnabledState.Overridden) Then
                                bIsInherited = True
                                sHtml &= Me.GetInheritedDisabled
                            End If
                        End If

                        sHtml &= sLock
                        sHtml &= sUpdateControlScript
                        sHtml &= sEnableControlScript
                        sHtml &= " value=""" & System.Net.WebUtility.HtmlEncode(sValue) & """/>"

                        ' The unit label is plain text placed after the input, for example "(MB)"
                        ' for megabytes.
                        If Not String.IsNullOrEmpty(sLabel) Then
                            sHtml &= " " & sLabel
                        End If

                End Select
                ' The raw control kind becomes the class of the td that holds the control. It is
                ' not lower-cased here.
                If Not String.IsNullOrEmpty(control) Then
                    sControl &= "class=""" & control & """"
                End If
            Else
                sControl = ""
                sHtml = "Not Available"
            End If

            ' An overridden setting that has not been drawn by the select or checkbox branches
            ' shows only this notice in place of its control.
            If (Me.ControlState = ControlEnabledState.Overridden) AndAlso (Not bIsInherited) Then
                sHtml = "This value is inherited"
            End If
            Dim sTable As String

            If (bShowLabel) Then
                Dim sDescription As String = "<label for=""" & Me.id & """>" & Me.GetLocalizedLabel(sLang) & "</label>"

                ' The help text goes into a div that starts hidden ("display:none").
                Dim sHelpLabel As String = Me.GetHelpLabel(sLang)

                If Not String.IsNullOrEmpty(sHelpLabel) Then
                    sDescription &= "<div class=""helpitem"" style=""padding-right:5px;display:none""><i>(" + sHelpLabel + ")</i></div>"
                End If

                sTable = "<tr><td>" & sDescription & "</td>"

                sTable &= "<td"
                If Not String.IsNullOrEmpty(sControl) Then
                    sTable &= " " & sControl
                End If
                sTable &= ">" & sHtml & "</td></tr>"
            Else
                ' Without a label, only the control markup is returned, and the td class built
                ' above is not used.
                sTable = sHtml
            End If
            Return sTable
        End Function

        ''' <summary>
        ''' Performs no conversion of short names. The path comes back exactly as it was passed, or
        ''' as "" when it is missing.
        ''' </summary>
        Private Function ToLongPathName(ByVal shortName As String) As String
            Dim buffer As New StringBuilder(256)

            Dim size As Integer = buffer.Capacity

            ' As GetLongPathName, an existing path is given back and a missing one gives "".
            If IO.File.Exists(shortName) OrElse IO.Directory.Exists(shortName) Then buffer.Append(shortName)

            Return (buffer.ToString)
        End Function

        ''' <summary>
        ''' Only the "portsetting" and "threads" templates are checked, and every other template
        ''' accepts any value. The limits are exclusive: ports must be 1 to 65534 and threads 1 to
        ''' 999.
        ''' </summary>
        Public Function IsValidValue(ByVal sValue As String) As Boolean
            Dim bStatus As Boolean = True
            If (Me.template = "portsetting") Then
                ' IsNumeric lets through text that CInt cannot hold, such as "99999999999". The
                ' overflow is caught and the value is rejected.
                If IsNumeric(sValue) Then
                    Try
                        Dim iValue As Integer = CInt(sValue)

                        If Not ((iValue > 0) And _
                                (iValue < 65535)) Then
                            bStatus = False
                        End If
                    Catch ex As Exception
                        bStatus = False
                    End Try
                Else
                    bStatus = False
                End If
            ElseIf (Me.template = "threads") Then
                If IsNumeric(sValue) Then
                    Try
                        Dim iValue As Integer = CInt(sValue)

                        If Not ((iValue > 0) And _
                                (iValue < 1000)) Then
                            bStatus = False
                        End If
                    Catch ex As Exception
                        bStatus = False
                    End Try
                Else
                    bStatus = False
                End If
            End If
            Return bStatus
        End Function

        ''' <summary>
        ''' Writes the value as the geo-login list for the chosen scope and sets the other list to
        ''' "*". It returns the result of the last SetSystemOption call only.
        ''' </summary>
        Private Function SetGeoRestriction(Optional ByVal dicParams As Dictionary(Of String, String) = Nothing, Optional ByVal Scope As Integer = SystemOptionScope.Postoffice)
            Dim iResult As Integer = 0

            Dim sRestrictionType As String = "Blacklist"
            Dim sRestriction As String = ""
            ' Global scope keeps "GLOBAL" as the post office name. For post-office scope,
            ' TryGetValue replaces it with the Postoffice parameter, or with Nothing when that key
            ' is absent, and then nothing is written and 0 is returned.
            Dim sPostoffice As String = "GLOBAL"

            If (Scope = SystemOptionScope.Postoffice) Then
                dicParams.TryGetValue("Postoffice", sPostoffice)
            End If

            If Not String.IsNullOrEmpty(sPostoffice) Then

                Try
                    ' The list type comes from "sysGeo-Login-RestrictionType" for global scope and
                    ' from "poGeo-Login-RestrictionType" for any other scope. A missing key
                    ' throws, and that falls back to "Blacklist".
                    If (Scope = SystemOptionScope.SystemGlobal) Then
                        sRestrictionType = dicParams("sysGeo-Login-RestrictionType")
                    Else
                        sRestrictionType = dicParams("poGeo-Login-RestrictionType")
                    End If

                Catch ex As Exception
                    sRestrictionType = "Blacklist"
                End Try

                ' Spaces become commas before the value is stored, so "US DE" is saved as "US,DE".
                ' Me.value itself is changed, not only the stored option.
                Me.value = Me.value.Replace(" ", ",")

                ' Any type other than the exact text "Blacklist" is treated as a whitelist.
                If (sRestrictionType = "Blacklist") Then
                    iResult = SystemOption.SetSystemOption(Scope, sPostoffice, "Geo-Login-Blacklist", Me.value, "")
                    iResult = SystemOption.SetSystemOption(Scope, sPostoffice, "Geo-Login-Whitelist", "*", "")
                Else
                    iResult = SystemOption.SetSystemOption(Scope, sPostoffice, "Geo-Login-Whitelist", Me.value, "")
                    iResult = SystemOption.SetSystemOption(Scope, sPostoffice, "Geo-Login-Blacklist", "*", "")
                End If
            End If
            Return iResult
        End Function


    End Class
#End Region
End Class
End Namespace
