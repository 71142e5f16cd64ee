' Supplies the choice lists and data tables for settings screens. Most methods return a new List
' of SettingKeyValuePair entries, usually a numeric code paired with a description, and some add
' entries only when licensing, edition or product version allow. Other lists are filled from a
' country file, from the POPAccess and SMTPAccess access lists, or from Task types. GetFilters
' builds a DataTable by walking filter records with FindFirstFilter and FindNextFilter, and
' GetWebBindings builds one from the bindings of a web site found through a server manager
' factory. GetParamArray turns a delimited name=value string into the Dictionary that the list
' methods accept as their optional parameter.
Imports System
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Security.cryptography
Imports System.Text
Imports System.Math
Imports Microsoft.Win32
Imports System.Collections.Generic
Imports CylaTia.Administration
Imports CylaTia.Administration.Providers
Imports CylaTia.Administration.DomainCheckActions
Imports CylaTia.Administration.Web.Servers

Namespace Administration
Partial Public Class Settings

    ''' <summary>
    ''' Lists the six SPF result names with the single-argument SettingKeyValuePair constructor, in
    ''' a fixed order; the dictionary argument does not change the result.
    ''' </summary>
    Public Shared Function GetSPFList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)

        list.Add(New SettingKeyValuePair("Fail"))
        list.Add(New SettingKeyValuePair("Pass"))
        list.Add(New SettingKeyValuePair("Soft Fail"))
        list.Add(New SettingKeyValuePair("Error"))
        list.Add(New SettingKeyValuePair("Neutral"))
        list.Add(New SettingKeyValuePair("None"))

        Return list
    End Function

    ''' <summary>
    ''' Reads countries.txt from the GeoIPData folder under the mail configuration directory and
    ''' turns each non-blank line into a pair built from items 1 and 2 of the comma-separated line,
    ''' as picked by GetListItem. A missing file yields an empty list rather than an error.
    ''' </summary>
    Public Shared Function GetCountryList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)

        Dim sFile As String = GetMailConfigDirectory("") & "\GeoIPData\countries.txt"

        If FileExists(sFile) Then
            ' The file is decoded as UTF-8, and the Using block disposes the reader and its file
            ' stream even if reading throws.
            Using reader As StreamReader = New StreamReader(File.OpenRead(sFile), System.Text.Encoding.UTF8)
                While Not reader.EndOfStream()
                    Dim line As String = reader.ReadLine()

                    ' Blank lines are skipped so they never produce an entry with empty fields.
                    If Not String.IsNullOrEmpty(line) Then
                        list.Add(New SettingKeyValuePair(GetListItem(line, ",", 1), GetListItem(line, ",", 2)))
                    End If
                End While
                reader.Close()
            End Using
        End If

        Return list
    End Function


    Public Shared Function GetScrambleToggleList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)

        ' Only codes 0 and 2 are offered; this list has no entry with code 1.
        list.Add(New SettingKeyValuePair("0", "Disabled"))
        list.Add(New SettingKeyValuePair("2", "Enabled"))

        Return list
    End Function

    Public Shared Function GetInboundAuthToggleList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)

        list.Add(New SettingKeyValuePair("0", "Do not require authentication"))
        list.Add(New SettingKeyValuePair("1", "Require authentication for all connections"))
        ' Code 2 is listed only when Licensing.IsEnterpriseInstalled reports true, so other
        ' installs see just codes 0 and 1.
        If Licensing.IsEnterpriseInstalled("") Then
            list.Add(New SettingKeyValuePair("2", "Authentication determined by postoffice"))
        End If

        Return list
    End Function

    Public Shared Function GetPTRCheckToggleList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)

        list.Add(New SettingKeyValuePair("0", "Never reject senders"))
        list.Add(New SettingKeyValuePair("1", "Reject senders without PTR"))
        list.Add(New SettingKeyValuePair("2", "Accept and refer to system spam filter"))

        Return list
    End Function

    Public Shared Function GetLDAPSources(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)

        list.Add(New SettingKeyValuePair("0", "Directory Contents"))
        list.Add(New SettingKeyValuePair("1", "All E-Mail Addresses (includes Directory)"))
        list.Add(New SettingKeyValuePair("2", "Default Mailbox Address (aliases as proxy address)"))

        Return list
    End Function

    Public Shared Function GetPOQuotaList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)

        list.Add(New SettingKeyValuePair("0", "Send notifications only"))
        list.Add(New SettingKeyValuePair("1", "Send incoming email to the Postmaster mailbox"))

        Return list
    End Function

    Public Shared Function GetPOQuotaNotificationList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)

        list.Add(New SettingKeyValuePair("0", "No notifications"))
        list.Add(New SettingKeyValuePair("1", "Notify mailbox and sender"))
        list.Add(New SettingKeyValuePair("2", "Notify sender only"))
        list.Add(New SettingKeyValuePair("3", "Notify mailbox only"))

        Return list
    End Function

    Public Shared Function GetPONDRList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)

        list.Add(New SettingKeyValuePair("0", "Generate NDRs"))
        list.Add(New SettingKeyValuePair("1", "Do not generate NDRs"))
        list.Add(New SettingKeyValuePair("2", "Use SMTP options to determine"))


        Return list
    End Function

    Public Shared Function GetPOAutoresponderList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)

        list.Add(New SettingKeyValuePair("0", "Always respond to the sender"))
        list.Add(New SettingKeyValuePair("1", "Send one response per sender per day"))

        Return list
    End Function


    Public Shared Function GetPOQuotaCalcList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)

        list.Add(New SettingKeyValuePair("0", "Only Inbox counts towards quota"))
        list.Add(New SettingKeyValuePair("1", "All users mail folders count towards quota"))

        Return list
    End Function

    Public Shared Function GetPORedirectionList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)

        list.Add(New SettingKeyValuePair("0", "Normal redirection"))
        list.Add(New SettingKeyValuePair("1", "Remail from mailbox address"))
        list.Add(New SettingKeyValuePair("2", "Disable all redirections"))
        list.Add(New SettingKeyValuePair("3", "Redirect as an attachment"))

        Return list
    End Function

    Public Shared Function GetSpoofingToggleList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)

        list.Add(New SettingKeyValuePair("0", "Anyone can spoof sender addresses"))
        list.Add(New SettingKeyValuePair("1", "Authenticated users can spoof sender addresses"))
        list.Add(New SettingKeyValuePair("2", "Authorized connections can spoof sender addresses"))

        Return list
    End Function

    Public Shared Function GetAccessToggleList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)

        list.Add(New SettingKeyValuePair("0", "Denied"))
        list.Add(New SettingKeyValuePair("1", "Granted"))

        Return list
    End Function

    ''' <summary>
    ''' Decides an access mode (0 or 1) first, then lists every string POPAccess.GetAccessList
    ''' returns for the POP service in that mode, using each string as both key and value.
    ''' </summary>
    Public Shared Function GetPOPAccessList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)
        Dim iAccess As Integer
        Dim sServiceCode As String
        Dim sValue As String
        sServiceCode = "POP"
        iAccess = 1 ' Default is DENY ALL
        ' With no parameters, or an empty dictionary, the mode comes from
        ' GetDefaultAccessAuthorization for POP instead of the deny-all default.
        If dicParams Is Nothing OrElse dicParams.Count = 0 Then
            iAccess = GetDefaultAccessAuthorization(sServiceCode, "")
        Else
            'Parse the IP access option Allow All
            Try
                ' A popIPAccess value containing the character 0 anywhere selects mode 0; any
                ' other value selects 1. A missing key throws KeyNotFoundException, which the
                ' Catch turns into the mode 1 already set above.
                If dicParams("popIPAccess").Contains("0") Then
                    iAccess = 0
                Else
                    iAccess = 1
                End If
            Catch ex As Exception
                'Error defaults to DENY ALL
            End Try
        End If
        For Each sValue In POPAccess.GetAccessList(sServiceCode, iAccess, "")
            list.Add(New SettingKeyValuePair(oKey:=sValue,
                                             oValue:=sValue))
        Next
        Return list
    End Function

    ''' <summary>
    ''' Passes its arguments to Criteria.LoadCriteria with an empty string as the fourth argument
    ''' and returns that table unchanged.
    ''' </summary>
    Public Shared Function GetFilterCriteriaList(ByVal sFilterId As String, Optional ByVal sPostoffice As String = "",
                                                Optional sMailbox As String = "") As DataTable
        Dim oDataTable As DataTable
        oDataTable = Criteria.LoadCriteria(sFilterId, sPostoffice, sMailbox, "")
        Return oDataTable
    End Function

    ''' <summary>
    ''' Passes its arguments to Task.LoadActions with an empty string as the fourth argument and
    ''' returns that table unchanged.
    ''' </summary>
    Public Shared Function GetFilterActionList(ByVal sActionId As String, Optional ByVal sPostoffice As String = "",
                                             Optional sMailbox As String = "") As DataTable
        Dim oDataTable As DataTable
        oDataTable = Task.LoadActions(sActionId, sPostoffice, sMailbox, "")
        Return oDataTable
    End Function

    ''' <summary>
    ''' Builds a table of nine string columns by walking filter records: FindFirstFilter and
    ''' FindNextFilter each return 1 while another record was loaded into the Filter object, whose
    ''' fields are then copied into a row.
    ''' </summary>
    Public Shared Function GetFilters(Optional bExcludeSystemFilters As Boolean = True, Optional sPostoffice As String = "",
                                                Optional sMailbox As String = "") As DataTable
        Dim oDataTable As New DataTable("datatable")
        Dim oDataRow As DataRow
        Dim oFilter As Filter

        oDataTable.Columns.Add(New DataColumn("FilterEntryID", System.Type.GetType("System.String")))
        oDataTable.Columns.Add(New DataColumn("CriteriaID", System.Type.GetType("System.String")))
        oDataTable.Columns.Add(New DataColumn("ActionID", System.Type.GetType("System.String")))
        oDataTable.Columns.Add(New DataColumn("Description", System.Type.GetType("System.String")))
        oDataTable.Columns.Add(New DataColumn("Status", System.Type.GetType("System.String")))
        oDataTable.Columns.Add(New DataColumn("FilterType", System.Type.GetType("System.String")))
        oDataTable.Columns.Add(New DataColumn("Note", System.Type.GetType("System.String")))
        oDataTable.Columns.Add(New DataColumn("Mailbox", System.Type.GetType("System.String")))
        oDataTable.Columns.Add(New DataColumn("Postoffice", System.Type.GetType("System.String")))

        oFilter = New Filter()

        ' The Filter object is primed with empty IDs, Status -1 and the requested mailbox and
        ' postoffice before the first search. The same priming repeats before every FindNextFilter
        ' call, so no field of the previous record carries over into the next lookup.
        oFilter.ActionID = ""
        oFilter.CriteriaID = ""
        oFilter.FilterEntryID = ""
        oFilter.Description = ""
        oFilter.Note = ""
        oFilter.Status = -1
        oFilter.Mailbox = sMailbox
        oFilter.Postoffice = sPostoffice

        Try
            If oFilter.FindFirstFilter() = 1 Then
                Do
                    ' And binds tighter than Or, so this reads (Not exclude) Or (exclude And ID is
                    ' not "{SPAM_FILTER}"). With the default True only the {SPAM_FILTER} record is
                    ' dropped; with False every record is kept.
                    If Not bExcludeSystemFilters Or bExcludeSystemFilters And
                        Not oFilter.FilterEntryID = "{SPAM_FILTER}" Then
                        oDataRow = oDataTable.NewRow()
                        oDataRow("FilterEntryID") = oFilter.FilterEntryID
                        oDataRow("CriteriaID") = oFilter.CriteriaID
                        oDataRow("ActionID") = oFilter.ActionID
                        ' The check uses the postoffice argument rather than the record's own
                        ' Postoffice; a status of 1 marks the row as Script, any other value as
                        ' Basic.
                        If Filter.GetFilterAdvancedScriptStatus(oFilter.CriteriaID, sPostoffice) = 1 Then
                            oDataRow("FilterType") = "Script"
                        Else
                            oDataRow("FilterType") = "Basic"
                        End If
                        oDataRow("Description") = oFilter.Description
                        oDataRow("Status") = oFilter.Status
                        oDataRow("Note") = oFilter.Note
                        oDataRow("Mailbox") = oFilter.Mailbox
                        oDataRow("Postoffice") = oFilter.Postoffice
                        oDataTable.Rows.Add(oDataRow)
                    End If
                    oFilter.ActionID = ""
                    oFilter.CriteriaID = ""
                    oFilter.FilterEntryID = ""
                    oFilter.Description = ""
                    oFilter.Note = ""
                    oFilter.Status = -1
                    oFilter.Mailbox = sMailbox
                    oFilter.Postoffice = sPostoffice
                Loop While oFilter.FindNextFilter() = 1

                ' FindClose is reached only when FindFirstFilter returned 1; with no first record
                ' the loop and the close are both skipped.
                oFilter.FindClose()
            End If


        Catch ex As Exception

        End Try

        ' Any exception during the walk is swallowed, so the caller gets the rows collected up to
        ' that point, or an empty table that still has all nine columns.
        Return oDataTable
    End Function

    ''' <summary>
    ''' Returns a datatable of IIS web bindings for a given application.
    ''' Applicable to the current web application: Web Admin, WebMail, OWA and Web Protocols page
    ''' </summary>
    ''' <param name="SiteName">Name of the application</param>
    Public Shared Function GetWebBindings(SiteName As String,
                                           SiteType As Administration.Web.WebApplication.WebSiteType,
                                           Optional dicParams As Dictionary(Of String, String) = Nothing) As DataTable
        Dim oDataTable As New DataTable("datatable")
        Dim oDataRow As DataRow
        Dim sPostoffice As String
        Dim oFactory As IWebServerManagerFactory
        Dim bBind As Boolean
        Dim sFilterBy As String = Nothing

        '-------------------------------------------------------------------------------------
        ' Additional optional columns are based on the site (app) type
        ' This is basically to save code within the calling web pages
        '-------------------------------------------------------------------------------------
        oDataTable.Columns.Add(New DataColumn("Host", System.Type.GetType("System.String")))
        oDataTable.Columns.Add(New DataColumn("IPAddress", System.Type.GetType("System.String")))
        oDataTable.Columns.Add(New DataColumn("Port", System.Type.GetType("System.String")))

        ' Every site type gets Host, IPAddress and Port; all but Protocols also get Base, Skin and
        ' Language, and types other than Protocols and WebAdmin add Postoffice. The row-filling
        ' code below tests the same conditions, so it writes only columns that exist.
        If SiteType <> Administration.Web.WebApplication.WebSiteType.Protocols Then
            oDataTable.Columns.Add(New DataColumn("Base", System.Type.GetType("System.String")))
            oDataTable.Columns.Add(New DataColumn("Skin", System.Type.GetType("System.String")))
            oDataTable.Columns.Add(New DataColumn("Language", System.Type.GetType("System.String")))

            If SiteType <> Administration.Web.WebApplication.WebSiteType.WebAdmin Then
                oDataTable.Columns.Add(New DataColumn("Postoffice", System.Type.GetType("System.String")))
            End If
        End If

        '-------------------------------------------------------------------------------------
        ' Optionally filter the data rows by the parameter passed in from web pages
        '-------------------------------------------------------------------------------------
        If Not dicParams Is Nothing Then dicParams.TryGetValue("Filter-Postoffice", sFilterBy)
        ' bBind starts True and is recomputed per binding only when a non-empty Filter-Postoffice
        ' value was supplied, so without one every binding is listed.
        bBind = True

        ' If no factory is returned or the named site is not found, the table comes back with its
        ' columns and no rows.
        oFactory = Site.GetWebServerManagerFactory()
        If Not oFactory Is Nothing Then
            ' The Using block disposes the server manager after all bindings have been read,
            ' including when a row fails.
            Using IWebServerManager As IWebServerManager = oFactory.InstantiateManager()
                Dim IWebSite As IWebSite = IWebServerManager.GetArbitrarySiteByName(SiteName)
                If Not IWebSite Is Nothing Then

                    For Each IBinding As IBinding In IWebSite.Bindings
                        '-------------------------------------------------------------------------------------
                        ' Call Settings.GetSitePostoffice to compare WebMail binding to associated postoffice
                        ' Set bBind to TRUE  if wanting to view a webmailbinding that matches the filter PO
                        ' Set bBind to FALSE if wanting to hide a webmailbinding that does not match the filter PO
                        '-------------------------------------------------------------------------------------
                        Try
                            ' Only site types other than WebAdmin and Protocols look up the
                            ' postoffice for the binding's host; a failing lookup falls back to an
                            ' empty string, as do the other two types.
                            If SiteType <> Administration.Web.WebApplication.WebSiteType.WebAdmin And
                                SiteType <> Administration.Web.WebApplication.WebSiteType.Protocols Then
                                sPostoffice = Web.WebApplication.Settings.GetSitePostoffice(IBinding.Host, "")
                            Else
                                sPostoffice = ""
                            End If
                        Catch ex As Exception
                            sPostoffice = ""
                        End Try

                        ' The comparison ignores case through ToLower, so filter "Sales" keeps a
                        ' binding whose host maps to "sales". Because WebAdmin and Protocols
                        ' bindings carry an empty postoffice, a non-empty filter excludes all of
                        ' their bindings.
                        If Not String.IsNullOrEmpty(sFilterBy) Then bBind = (sPostoffice.ToLower = sFilterBy.ToLower)
                        ' Errors while building one row are swallowed, so a binding that fails is
                        ' left out and the loop goes on with the rest.
                        Try
                            If bBind Then
                                oDataRow = oDataTable.NewRow()
                                oDataRow("Host") = IBinding.Host
                                oDataRow("IPAddress") = IBinding.IPAddress
                                ' The port is taken from the binding's EndPoint and stored as text
                                ' in the string Port column.
                                oDataRow("Port") = IBinding.EndPoint.Port

                                If SiteType <> Administration.Web.WebApplication.WebSiteType.Protocols Then
                                    oDataRow("Base") = Web.WebApplication.Settings.GetSiteBaseName(IBinding.Host, "")
                                    oDataRow("Skin") = Web.WebApplication.Settings.GetSiteSkinName(IBinding.Host, "")
                                    oDataRow("Language") = Web.WebApplication.Settings.GetSiteLanguageName(IBinding.Host, "")

                                    If SiteType <> Administration.Web.WebApplication.WebSiteType.WebAdmin Then
                                        oDataRow("Postoffice") = sPostoffice
                                    End If
                                End If

                                oDataTable.Rows.Add(oDataRow)
                            End If
                        Catch ex As Exception

                        End Try

                    Next
                End If
            End Using
        End If
        Return oDataTable
    End Function


    ''' <summary>
    ''' Follows the same steps as GetPOPAccessList for the SMTP service, but the starting mode is 0
    ''' and there is no Try block, so a non-empty dictionary without an smtpIPAccess key throws
    ''' KeyNotFoundException to the caller.
    ''' </summary>
    Public Shared Function GetSMTPAccessList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)
        Dim sValue As String
        Dim sServiceCode As String
        Dim iAccess As Integer

        sServiceCode = "SMTP"

        iAccess = 0

        '---------------------------------------------------------------------------------------
        ' If no 'Access Selection' is made for a mailbox/postoffice then give the AD authloc
        ' choice of: "Authenticate against AD but apply system SMTP Relay filters to the connection"
        '---------------------------------------------------------------------------------------
        If dicParams Is Nothing OrElse dicParams.Count = 0 Then
            iAccess = GetDefaultAccessAuthorization(sServiceCode, "")
        ElseIf dicParams("smtpIPAccess").Contains("0") Then
            iAccess = 0
        Else
            iAccess = 1
        End If

        For Each sValue In SMTPAccess.GetAccessList(sServiceCode, iAccess, "")
            list.Add(New SettingKeyValuePair(oKey:=sValue,
                                             oValue:=sValue))
        Next
        Return list
    End Function

    ''' <summary>
    ''' Wraps SMTPAccess.GetSMTPBlockedAddressList with an empty section name and copies each
    ''' returned string into both key and value.
    ''' </summary>
    Public Shared Function GetSMTPBlockedAddressList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)
        Dim sValue As String
        Dim sSection As String

        sSection = ""
        For Each sValue In SMTPAccess.GetSMTPBlockedAddressList(sSection)
            list.Add(New SettingKeyValuePair(oKey:=sValue,
                                             oValue:=sValue))
        Next

        Return list
    End Function

    ''' <summary>
    ''' Lists SMTP command verbs by name with the single-argument constructor. XCLIENT is added only
    ''' when Licensing.GrantedLicense returns non-zero for the value passed.
    ''' </summary>
    Public Shared Function GetSMTPVerbList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)
        Dim ArrayList As New List(Of String)

        list.Add(New SettingKeyValuePair("AUTH"))
        list.Add(New SettingKeyValuePair("EHLO"))
        list.Add(New SettingKeyValuePair("RSET"))
        list.Add(New SettingKeyValuePair("HELP"))
        list.Add(New SettingKeyValuePair("TURN"))
        list.Add(New SettingKeyValuePair("EXPN"))
        list.Add(New SettingKeyValuePair("VRFY"))
        list.Add(New SettingKeyValuePair("SOML"))
        list.Add(New SettingKeyValuePair("SAML"))
        list.Add(New SettingKeyValuePair("SEND"))
        If Licensing.GrantedLicense(13108) <> 0 Then
            list.Add(New SettingKeyValuePair("XCLIENT"))
        End If

        Return list
    End Function

    ''' <summary>
    ''' Copies each pair from Task.GetTaskTypes, keeping its key and value, in the order that call
    ''' enumerates them; the caller's dictionary is passed straight through to it.
    ''' </summary>
    Public Shared Function GetFilterTasks(Optional ByRef Params As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)
        Dim kvp As KeyValuePair(Of String, String)
        For Each kvp In Task.GetTaskTypes(Params)
            list.Add(New SettingKeyValuePair(kvp.Key, kvp.Value))
        Next
        Return list
    End Function

    Public Shared Function GetSMTPAuthenticationModes(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)

        list.Add(New SettingKeyValuePair("0", "Always allow authentication"))
        list.Add(New SettingKeyValuePair("1", "Never allow authentication"))
        list.Add(New SettingKeyValuePair("2", "Only allow secure authentication (using SSL or TLS)"))

        Return list
    End Function

    Public Shared Function GetFooterSystemOptions(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)

        list.Add(New SettingKeyValuePair("0", "Global and Postoffice Footers are disabled"))
        list.Add(New SettingKeyValuePair("1", "Use Global Footer only"))
        list.Add(New SettingKeyValuePair("2", "Use Postoffice Filter only"))
        list.Add(New SettingKeyValuePair("3", "Use Postoffice Filter and the Global Filter"))

        Return list
    End Function

    ''' <summary>
    ''' Codes 0 and 1 are always offered. Code 2 is added only when GetProductVersion returns more
    ''' than 9 and the edition is one of the three listed Enterprise editions, so any other edition
    ''' or an older version sees two choices.
    ''' </summary>
    Public Shared Function GetRouteBiasModeList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)

        list.Add(New SettingKeyValuePair("0", "Normal (Redirect if mailbox is not Local)"))
        list.Add(New SettingKeyValuePair("1", "Smarthost All (Redirect all mail for this domain)"))
        If GetProductVersion("") > 9 Then
            Select Case Licensing.GetEdition("")
                Case Licensing.ProductEdition.EnterpriseWithMailStore, Licensing.ProductEdition.EnterpriseWithMicrosoftStore,
                    Licensing.ProductEdition.EnterprisePlusWithMailStore

                    list.Add(New SettingKeyValuePair("2", "Both (Smarthost and copy if mailbox is local)"))
            End Select
        End If

        Return list
    End Function

    ''' <summary>
    ''' Unlike the numeric lists, each entry here uses the same word as key and as description.
    ''' </summary>
    Public Shared Function GetPriorityList(Optional ByRef dicParams As Dictionary(Of String, String) = Nothing) As List(Of SettingKeyValuePair)
        Dim list As New List(Of SettingKeyValuePair)

        list.Add(New SettingKeyValuePair("High", "High"))
        list.Add(New SettingKeyValuePair("Medium", "Medium"))
        list.Add(New SettingKeyValuePair("Low", "Low"))

        Return list
    End Function

    ''' <summary>
    ''' Creates parameter dictionary from delimited string
    ''' </summary>
    ''' <param name="sParams">String of parameters; eg "param1=value1|param2=value2|param3=value3</param>
    ''' <param name="sDelimiter">Delimiter used to separate parameters</param>
    ''' <returns>Dictionary of parameters to be used by a function</returns>
    Public Shared Function GetParamArray(sParams As String,
                                        Optional sDelimiter As String = ",") As Dictionary(Of String, String)
        ' Splits on the delimiter, then splits each piece on "=" and adds the two parts as key and
        ' value. For example "a=1,b=2" with the default comma gives a mapped to 1 and b mapped to
        ' 2; a pipe-separated string like the one in the summary needs "|" passed as sDelimiter.
        Dim dicParams As New Dictionary(Of String, String)
        Dim arrParams() As String
        Dim arrParam(), sParam As String

        ' A null or empty string returns an empty dictionary, which GetPOPAccessList and
        ' GetSMTPAccessList treat the same as no parameters.
        If Not String.IsNullOrEmpty(sParams) Then
            Try
                ' This is the Visual Basic Split function, which takes a string delimiter, so a
                ' delimiter longer than one character also works.
                arrParams = Split(sParams, sDelimiter)

                For Each sParam In arrParams
                    ' Only the text between the first and second "=" becomes the value, so "k=a=b"
                    ' stores "a". A piece without "=" fails on arrParam(1), and a repeated key
                    ' fails in Add; either one ends the parsing at that point, keeping the pairs
                    ' already added.
                    arrParam = Split(sParam, "=")
                    dicParams.Add(arrParam(0), arrParam(1))
                Next
            Catch ex As Exception
                'Params do not exist or could not be parsed.
            End Try
        End If
        Return dicParams
    End Function

End Class
End Namespace
