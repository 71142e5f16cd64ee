Imports System.Runtime.InteropServices
Imports CylaTia.Administration.Providers
Imports CylaTia.Configuration.AdapterBase

Namespace Administration
    <CLSCompliant(True)> _
    Public Class Criteria
        Inherits ProviderAdapterBase

#Region " Properties "
        Public CriteriaID As String
        Public RuleID As String
        Public Values As String
        Public CriteriaType As String
        Public Description As String
        Public Status As Integer
        Public Frequency As Integer
        Public Host As String
        Public Postoffice As String
        Public Mailbox As String
#End Region

#Region " Constants "

        Public Const CRITERIA_SUBJECT = 1
        Public Const CRITERIA_BODY = 2
        Public Const CRITERIA_TO = 3
        Public Const CRITERIA_CC = 4
        Public Const CRITERIA_TOorCC = 5
        Public Const CRITERIA_PRIORITY = 6
        Public Const CRITERIA_FROM = 7
        Public Const CRITERIA_SIZE = 8
        Public Const CRITERIA_HASATTACHMENTSMATCHING = 9
        Public Const CRITERIA_HASANATTACHMENT = 10
        Public Const CRITERIA_SECURE = 11
        Public Const CRITERIA_HEADERS_CONTAIN = 12
        Public Const CRITERIA_SPAM_PROBABILITY = 13
        Public Const CRITERIA_SPFMATCH = 14
        Public Const CRITERIA_HASVIRUS = 15
        Public Const CRITERIA_ALLMESSAGES = 16
        Public Const CRITERIA_SENDERAUTH = 17
        Public Const CRITERIA_IPADDRESS = 18
        Public Const CRITERIA_ACCOUNT = 19
        Public Const CRITERIA_CONNECTOR = 20
        Public Const CRITERIA_HASSBLRBL = 21
        Public Const CRITERIA_BOUNDARYHEADER_CONTAIN = 22
        Public Const CRITERIA_IPADDRESS_WHITELISTED = 23
        Public Const CRITERIA_DOMAINKEY_MATCH = 24
        Public Const CRITERIA_SPAMASSASSIN_MATCH = 25
        Public Const CRITERIA_COUNTRY_MATCH = 26
        Public Const CRITERIA_COUNTRY_NOMATCH = 27

#End Region

#Region " Types "

        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> Public Structure ICRITERIAENTRYTYPE
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128), VBFixedString(128)> Public CriteriaID As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128), VBFixedString(128)> Public RuleID As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=2048), VBFixedString(2048)> Public Values As String
            Public Status As Integer
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128), VBFixedString(128)> Public CriteriaType As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128), VBFixedString(128)> Public Description As String
            Public Frequency As Integer
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128), VBFixedString(128)> Public Postoffice As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128), VBFixedString(128)> Public Mailbox As String
        End Structure

#End Region

#Region " Functions "

        Private Declare Function CriteriaGet Lib "MEAIMF.DLL" (ByRef lpCriteria As ICRITERIAENTRYTYPE) As Integer
        Private Declare Function CriteriaFindFirst Lib "MEAIMF.DLL" (ByRef lpCriteria As ICRITERIAENTRYTYPE) As Integer
        Private Declare Function CriteriaFindNext Lib "MEAIMF.DLL" (ByRef lpCriteria As ICRITERIAENTRYTYPE) As Integer
        Private Declare Function CriteriaAdd Lib "MEAIMF.DLL" (ByRef lpCriteria As ICRITERIAENTRYTYPE) As Integer
        Private Declare Function CriteriaEdit Lib "MEAIMF.DLL" (ByRef TargetCriteria As ICRITERIAENTRYTYPE, ByRef NewCriteria As ICRITERIAENTRYTYPE) As Integer
        Private Declare Function CriteriaRemove Lib "MEAIMF.DLL" (ByRef lpCriteria As ICRITERIAENTRYTYPE) As Integer
        Private Declare Function SetCurrentHost Lib "MEAIMF.DLL" (ByVal CurrentHost As String) As Integer

        Public Overrides Sub ProviderInit()
            If ProviderObject Is Nothing Then
                ProviderObject = New CylaTia.Configuration.Providers.FilterCriteria(CriteriaID, Postoffice, Mailbox, Host)
            End If
        End Sub

        Private Function GetMatchingRules() As ColumnMatchingRules
            Dim oRules As ColumnMatchingRules = New ColumnMatchingRules

            If String.IsNullOrEmpty(Postoffice) = False Then
                oRules.AddRule(7, Postoffice, False, True, False)
            End If

            If String.IsNullOrEmpty(Mailbox) = False Then
                oRules.AddRule(8, Mailbox, False, True, False)
            End If

            If String.IsNullOrEmpty(CriteriaID) = False Then
                oRules.AddRule(6, CriteriaID, False, True, False)
            End If

            If String.IsNullOrEmpty(RuleID) = False Then
                oRules.AddRule(1, RuleID, False, True, False)
            End If

            If String.IsNullOrEmpty(CriteriaType) = False Then
                oRules.AddRule(3, CriteriaType, False, True, False)
            End If

            If String.IsNullOrEmpty(Description) = False Then
                oRules.AddRule(4, Description, False, True, False)
            End If

            If String.IsNullOrEmpty(Values) = False Then
                oRules.AddRule(2, Values, False, True, False)
            End If

            If Status <> -1 Then
                oRules.AddRule(0, Status, False, True)
            End If

            If oRules.Count = 0 Then
                oRules = Nothing
            End If

            Return oRules

        End Function

        Private Function GetColumnValues() As ColumnValues
            Dim oColumns As ColumnValues

            Try
                oColumns = New ColumnValues

                oColumns.AddValue(7, Postoffice, False, True)
                oColumns.AddValue(8, Mailbox, False, True)
                oColumns.AddValue(0, Status, False, True)
                oColumns.AddValue(6, CriteriaID, False, True)
                oColumns.AddValue(1, RuleID, False, True)
                oColumns.AddValue(3, CriteriaType, False, True)
                oColumns.AddValue(4, Description, False, True)
                oColumns.AddValue(2, Values, False, True)
                oColumns.AddValue(5, Frequency, False, True)

            Catch e As Exception
                oColumns = Nothing
            End Try

            Return oColumns

        End Function

        Private Function GetProperties() As Boolean

            GetProperties = True

            Try
                Postoffice = ProviderObject.GetPropertyAsString(7, "")
                Mailbox = ProviderObject.GetPropertyAsString(8, "")
                Status = CInt(ProviderObject.GetPropertyAsString(0, ""))
                CriteriaID = ProviderObject.GetPropertyAsString(6, "")
                RuleID = ProviderObject.GetPropertyAsString(1, "")
                CriteriaType = ProviderObject.GetPropertyAsString(3, "")
                Description = ProviderObject.GetPropertyAsString(4, "")
                Values = ProviderObject.GetPropertyAsString(2, "")
                Frequency = CInt(ProviderObject.GetPropertyAsString(5, ""))

            Catch ex As Exception
                Return False
            End Try

        End Function


        Public Function SetHost() As Integer
            If Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() Then
                Return 1
            End If

            Return SetCurrentHost(Host)
        End Function

        Public Function Clone() As Criteria
            Return Me.MemberwiseClone()
        End Function

        Public Function GetCriteria() As Integer

            If Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() Then
                ProviderInit()
                If ProviderObject.GetFirst(Me.GetMatchingRules()) Then
                    GetProperties()
                    GetCriteria = 1
                Else
                    GetCriteria = 0
                End If
                ProviderObject.QueryConnectionClose()
            Else
                Dim TCriteria As ICRITERIAENTRYTYPE

                TCriteria.CriteriaID = CString(CriteriaID)
                TCriteria.RuleID = CString(RuleID)
                TCriteria.Values = CString(Values)
                TCriteria.Status = Status
                TCriteria.CriteriaType = CString(CriteriaType)
                TCriteria.Description = CString(Description)
                TCriteria.Frequency = CString(Frequency)
                TCriteria.Postoffice = CString(Trim(Postoffice))
                TCriteria.Mailbox = CString(Trim(Mailbox))

                GetCriteria = CriteriaGet(TCriteria)

                RuleID = NonCString(TCriteria.RuleID)
                Values = NonCString(TCriteria.Values)
                Status = TCriteria.Status
                CriteriaType = NonCString(TCriteria.CriteriaType)
                Description = NonCString(TCriteria.Description)
                Frequency = TCriteria.Frequency
            End If

        End Function

        Public Function FindFirstCriteria() As Integer
            If Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() Then
                ProviderInit()
                If ProviderObject.FindFirst(GetMatchingRules()) Then
                    GetProperties()
                    Return 1
                Else
                    Return 0
                End If
            Else
                Dim TCriteria As ICRITERIAENTRYTYPE

                TCriteria.CriteriaID = CString(CriteriaID)
                TCriteria.RuleID = CString(RuleID)
                TCriteria.Values = CString(Values)
                TCriteria.Status = Status
                TCriteria.CriteriaType = CString(CriteriaType)
                TCriteria.Description = CString(Description)
                TCriteria.Frequency = CString(Frequency)
                TCriteria.Postoffice = CString(Trim(Postoffice))
                TCriteria.Mailbox = CString(Trim(Mailbox))

                FindFirstCriteria = CriteriaFindFirst(TCriteria)

                RuleID = NonCString(TCriteria.RuleID)
                Values = NonCString(TCriteria.Values)
                Status = TCriteria.Status
                CriteriaType = NonCString(TCriteria.CriteriaType)
                Description = NonCString(TCriteria.Description)
                Frequency = TCriteria.Frequency
            End If

        End Function

        Public Function FindNextCriteria() As Integer
            If Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() Then
                ProviderInit()
                If ProviderObject.FindNext() Then
                    GetProperties()
                    Return 1
                Else
                    Return 0
                End If
            Else
                Dim TCriteria As ICRITERIAENTRYTYPE

                TCriteria.CriteriaID = CString(CriteriaID)
                TCriteria.RuleID = CString(RuleID)
                TCriteria.Values = CString(Values)
                TCriteria.Status = Status
                TCriteria.CriteriaType = CString(CriteriaType)
                TCriteria.Description = CString(Description)
                TCriteria.Frequency = CString(Frequency)
                TCriteria.Postoffice = CString(Trim(Postoffice))
                TCriteria.Mailbox = CString(Trim(Mailbox))

                FindNextCriteria = CriteriaFindNext(TCriteria)

                RuleID = NonCString(TCriteria.RuleID)
                Values = NonCString(TCriteria.Values)
                Status = TCriteria.Status
                CriteriaType = NonCString(TCriteria.CriteriaType)
                Description = NonCString(TCriteria.Description)
                Frequency = TCriteria.Frequency
            End If

        End Function

        Public Function AddCriteria() As Integer
            If Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() Then
                ProviderInit()
                If ProviderObject.Add(Me.GetColumnValues(), True) Then
                    Return 1
                Else
                    Return 0
                End If
            Else
                Dim TCriteria As ICRITERIAENTRYTYPE

                TCriteria.CriteriaID = CString(CriteriaID)
                TCriteria.RuleID = CString(RuleID)
                TCriteria.Values = CString(Values)
                TCriteria.Status = Status
                TCriteria.CriteriaType = CString(CriteriaType)
                TCriteria.Description = CString(Description)
                TCriteria.Frequency = CString(Frequency)
                TCriteria.Postoffice = CString(Trim(Postoffice))
                TCriteria.Mailbox = CString(Trim(Mailbox))

                AddCriteria = CriteriaAdd(TCriteria)

                RuleID = NonCString(TCriteria.RuleID)
                Values = NonCString(TCriteria.Values)
                Status = TCriteria.Status
                CriteriaType = NonCString(TCriteria.CriteriaType)
                Description = NonCString(TCriteria.Description)
                Frequency = TCriteria.Frequency
            End If
        End Function
    
        Public Function RemoveCriteria() As Integer
            If Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() Then
                ProviderInit()
                If ProviderObject.Delete(Me.GetMatchingRules(), False, True) Then
                    Return 1
                Else
                    Return 0
                End If
            Else
                Dim TCriteria As ICRITERIAENTRYTYPE

                TCriteria.CriteriaID = CString(CriteriaID)
                TCriteria.RuleID = CString(RuleID)
                TCriteria.Values = CString(Values)
                TCriteria.Status = Status
                TCriteria.CriteriaType = CString(CriteriaType)
                TCriteria.Description = CString(Description)
                TCriteria.Frequency = CString(Frequency)
                TCriteria.Postoffice = CString(Trim(Postoffice))
                TCriteria.Mailbox = CString(Trim(Mailbox))

                RemoveCriteria = CriteriaRemove(TCriteria)
            End If
        End Function

        Public Function EditCriteria(ByVal NewRuleID As String, ByVal NewStatus As Integer, ByVal NewCriteriaLocatorID As String, ByVal NewCriteriaType As String, ByVal NewDescription As String, ByVal NewValues As String, ByVal NewFrequency As Integer) As Integer

            If Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() Then
                ProviderInit()
                Dim oNewValues As New ColumnValues

                If String.IsNullOrEmpty(NewRuleID) = False Then
                    oNewValues.AddValue(1, NewRuleID, False, True)
                End If

                If NewStatus <> -1 Then
                    oNewValues.AddValue(0, NewStatus, False, True)
                End If

                If String.IsNullOrEmpty(NewCriteriaLocatorID) = False Then
                    oNewValues.AddValue(6, NewCriteriaLocatorID, False, True)
                End If

                If String.IsNullOrEmpty(NewCriteriaType) = False Then
                    oNewValues.AddValue(3, NewCriteriaType, False, True)
                End If

                If String.IsNullOrEmpty(NewDescription) = False Then
                    oNewValues.AddValue(4, NewDescription, False, True)
                End If

                If String.IsNullOrEmpty(NewValues) = False Then
                    oNewValues.AddValue(2, NewValues, False, True)
                End If

                If NewFrequency <> -1 Then
                    oNewValues.AddValue(5, NewFrequency, False, True)
                End If

                If ProviderObject.Edit(Me.GetMatchingRules(), oNewValues, True) Then
                    EditCriteria = 1
                Else
                    EditCriteria = 0
                End If

            Else
                Dim SourceCriteria As New ICRITERIAENTRYTYPE
                Dim NewCriteria As New ICRITERIAENTRYTYPE

                SourceCriteria.CriteriaID = CriteriaID
                SourceCriteria.RuleID = RuleID
                SourceCriteria.Values = Values
                SourceCriteria.Status = Status
                SourceCriteria.CriteriaType = CriteriaType
                SourceCriteria.Description = Description
                SourceCriteria.Frequency = Frequency
                SourceCriteria.Postoffice = Me.Postoffice
                SourceCriteria.Mailbox = Me.Mailbox

                NewCriteria.CriteriaID = NewCriteriaLocatorID
                NewCriteria.RuleID = NewRuleID
                NewCriteria.Values = NewValues
                NewCriteria.Status = NewStatus
                NewCriteria.CriteriaType = NewCriteriaType
                NewCriteria.Description = NewDescription
                NewCriteria.Frequency = NewFrequency

                EditCriteria = CriteriaEdit(SourceCriteria, NewCriteria)
            End If

            If EditCriteria = 1 Then
                CriteriaID = NewCriteriaLocatorID
                RuleID = NewRuleID
                Values = NewValues
                Status = NewStatus
                CriteriaType = NewCriteriaType
                Description = NewDescription
                Frequency = NewFrequency
            End If

        End Function
    
        Public Shared Function EditFilterCriteria(ByRef NamedItems As System.Collections.Specialized.NameValueCollection, Optional ByVal sCriteriaID As String = "", Optional ByVal sRuleId As String = "", Optional ByVal sPostoffice As String = "", Optional ByVal sMailbox As String = "", Optional ByVal sHost As String = "") As Integer

            EditFilterCriteria = 0
            Dim ErrorInfo As String = ""

            If String.IsNullOrEmpty(sCriteriaID) Then
                sCriteriaID = NamedItems.Item("CriteriaID")
            End If

            If String.IsNullOrEmpty(sRuleId) Then
                sRuleId = NamedItems.Item("RuleID")
            End If

            If Not String.IsNullOrEmpty(sCriteriaID) And Not String.IsNullOrEmpty(sRuleId) Then

                Dim Host As String = ""

                Using oCriteria As New Administration.Criteria()

                    With oCriteria
                        .Host = Host
                        .SetHost()
                        .CriteriaID = sCriteriaID
                        .RuleID = sRuleId
                        .Status = -1
                        .Frequency = -1
                        .Description = ""
                        .CriteriaType = ""
                        .Values = ""
                        .Mailbox = sMailbox
                        .Postoffice = sPostoffice

                        EditFilterCriteria = .GetCriteria()
                    End With

                    Dim objResults As Integer
                    Dim strCriteriaEnabledValue As String

                    If EditFilterCriteria = 1 Then

                        strCriteriaEnabledValue = NamedItems.Item("enabled")
                        objResults = 0

                        If Not String.IsNullOrEmpty(strCriteriaEnabledValue) Then
                            objResults = IIf((strCriteriaEnabledValue.ToLower() = "on") Or (strCriteriaEnabledValue = "1") Or (strCriteriaEnabledValue.ToLower() = "checked"), 1, 0)
                        End If

                        Dim ruleData As String = ""
                        Dim rulesource As String = NamedItems.Item("rulesource")
                        Dim rulesource_list As String = NamedItems.Item("jsItem")
                        Dim rulesource_array As String = NamedItems.Item("jsList")
                        Dim rulesource_file As String = NamedItems.Item("rulesource_file")
                        Dim rulesource_item_file As String = NamedItems.Item("fileReference")
                        ruleData = oCriteria.Values

                        Select Case sRuleId
                            Case CRITERIA_SUBJECT, CRITERIA_BODY, CRITERIA_TO, CRITERIA_CC, CRITERIA_TOorCC, CRITERIA_FROM, CRITERIA_HEADERS_CONTAIN, CRITERIA_BOUNDARYHEADER_CONTAIN
                                If String.IsNullOrEmpty(rulesource) Or rulesource = "list" Then
                                    ruleData = rulesource_array
                                Else
                                    ruleData = "<REFERENCE>" & "<FILE>" & "MEFILTER-" + rulesource_item_file + ".TXT" & "</FILE>" & "</REFERENCE>"
                                End If
                            Case CRITERIA_PRIORITY
                                ruleData = NamedItems.Item("filterRulePriority")
                            Case CRITERIA_SPFMATCH
                            Case CRITERIA_ACCOUNT
                                ruleData = NamedItems.Item("filterRulePostoffice")
                            Case CRITERIA_CONNECTOR
                                ruleData = NamedItems.Item("filterRuleConnector")
                            Case CRITERIA_DOMAINKEY_MATCH
                                ruleData = NamedItems.Item("filterRuleDKIM")
                            Case CRITERIA_COUNTRY_MATCH, CRITERIA_COUNTRY_NOMATCH
                                ruleData = NamedItems.Item("filterRuleCountry")
                            Case CRITERIA_SIZE
                                ruleData = NamedItems.Item("filterRuleSize")
                            Case CRITERIA_SPAM_PROBABILITY
                                ruleData = NamedItems.Item("filterRuleSpamProbability")
                            Case CRITERIA_IPADDRESS
                                ruleData = NamedItems.Item("filterRuleIP")
                            Case CRITERIA_HASATTACHMENTSMATCHING
                                ruleData = rulesource_array
                            Case CRITERIA_SECURE
                            Case CRITERIA_HASVIRUS, CRITERIA_ALLMESSAGES, CRITERIA_HASANATTACHMENT, CRITERIA_SENDERAUTH, CRITERIA_HASSBLRBL, CRITERIA_IPADDRESS_WHITELISTED
                            Case CRITERIA_SPAMASSASSIN_MATCH
                        End Select

                        If oCriteria.EditCriteria(oCriteria.RuleID, objResults, "", oCriteria.CriteriaType, oCriteria.Description, ruleData, oCriteria.Frequency) <> 1 Then
                            ErrorInfo = "Unable to update Criteria"
                        End If

                    Else
                        ErrorInfo = "Filter not found"
                    End If

                End Using

            End If

            Return EditFilterCriteria

        End Function

        Public Shared Function LoadCriteria(ByVal CriteriaID As String, ByVal msPostoffice As String, ByVal msMailbox As String, Optional ByVal msHost As String = "") As DataTable

            Dim DataTable As DataTable = New DataTable("datatable")

            ' Create Column
            DataTable.Columns.Add(New DataColumn("CriteriaId", System.Type.GetType("System.String")))
            DataTable.Columns.Add(New DataColumn("RuleId", System.Type.GetType("System.String")))
            DataTable.Columns.Add(New DataColumn("Status", System.Type.GetType("System.String")))
            DataTable.Columns.Add(New DataColumn("Tag", System.Type.GetType("System.String")))
            DataTable.Columns.Add(New DataColumn("Description", System.Type.GetType("System.String")))

            Dim isEnterprise As Boolean = Licensing.IsEnterpriseInstalled(msHost)
            Dim isProfessional As Boolean = Licensing.IsProfessionalInstalled(msHost)
            Dim currentVersion As Integer = Licensing.GetProductVersion(msHost)

            Using Criteria As Administration.Criteria = New Administration.Criteria()

                With Criteria
                    .Host = msHost
                    .SetHost()
                    .RuleID = ""
                    .CriteriaID = CriteriaID
                    .CriteriaType = ""
                    .Description = ""
                    .Status = -1
                    .Values = ""
                    .Postoffice = msPostoffice
                    .Mailbox = msMailbox
                End With

                If Criteria.FindFirstCriteria() = 1 Then

                    Dim bIsValid As Boolean
                    Dim statusText As String
                    Dim dr As DataRow

                    Do

                        bIsValid = False

                        Select Case Criteria.RuleID
                            Case CRITERIA_SECURE
                            Case CRITERIA_SPAM_PROBABILITY
                                If isEnterprise = True And Len(msMailbox) = 0 And Len(msPostoffice) = 0 Then
                                    bIsValid = True
                                End If

                                If isProfessional = True And currentVersion >= 2 And Len(msMailbox) = 0 And Len(msPostoffice) = 0 Then
                                    bIsValid = True
                                End If

                            Case CRITERIA_HASVIRUS
                                If Len(msMailbox) = 0 And Len(msPostoffice) = 0 Then
                                    bIsValid = True
                                End If
                            Case CRITERIA_HASSBLRBL
                                If currentVersion >= 3 And Len(msMailbox) = 0 And Len(msPostoffice) = 0 Then
                                    bIsValid = True
                                End If
                            Case CRITERIA_BOUNDARYHEADER_CONTAIN
                                If currentVersion >= 3 And Len(msMailbox) = 0 And Len(msPostoffice) = 0 Then
                                    bIsValid = True
                                End If
                            Case CRITERIA_IPADDRESS_WHITELISTED
                                If currentVersion >= 3 And Len(msMailbox) = 0 And Len(msPostoffice) = 0 Then
                                    bIsValid = True
                                End If
                            Case CRITERIA_DOMAINKEY_MATCH
                                If currentVersion >= 4 And Len(msMailbox) = 0 And Len(msPostoffice) = 0 Then
                                    bIsValid = True
                                End If
                            Case CRITERIA_SPAMASSASSIN_MATCH
                                If currentVersion >= 7 And Len(msMailbox) = 0 And Len(msPostoffice) = 0 Then
                                    bIsValid = True
                                End If
                            Case CRITERIA_COUNTRY_MATCH
                                If currentVersion >= 8 Then
                                    bIsValid = True
                                End If
                            Case CRITERIA_COUNTRY_NOMATCH
                                If currentVersion >= 8 Then
                                    bIsValid = True
                                End If
                            Case Else
                                bIsValid = True
                        End Select

                        If bIsValid = True Then

                            statusText = IIf(Criteria.Status = 1, "Enabled", "Disabled")

                            dr = DataTable.NewRow()
                            dr("CriteriaId") = Criteria.CriteriaID
                            dr("RuleId") = Criteria.RuleID
                            dr("Status") = statusText
                            dr("Tag") = "CRITERIA-" & Criteria.CriteriaID & "-RULE-" & Criteria.RuleID
                            dr("Description") = Criteria.Description

                            DataTable.Rows.Add(dr)

                        End If

                        With Criteria
                            .RuleID = ""
                            .CriteriaID = Criteria.CriteriaID
                            .CriteriaType = ""
                            .Description = ""
                            .Status = -1
                            .Values = ""
                            .Postoffice = msPostoffice
                            .Mailbox = msMailbox
                        End With

                    Loop While Criteria.FindNextCriteria() = 1

                End If

                Criteria.FindClose()

            End Using

            Return DataTable

        End Function
#End Region

    End Class
End Namespace
