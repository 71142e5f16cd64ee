' Keeps the module-wide list of provisionable services and the file-based audit trail that records
' which services are provisioned for each postoffice. ProvisionableServices.Load builds the list
' from the built-in provisioners plus extension assemblies. It passes each one through AddService,
' which checks installation, registry switches, enable state and an optional code filter, then
' loads its configuration and attaches the progress writer. Audit records are XML files named
' <Code>.xml in a per-postoffice Services folder; a file's presence is the provisioned state, and
' the postoffice overload of Load uses the file names as its filter. UseProvisioning caches the
' global provisioning switch from the registry, and SetUseProvisioning writes it; the generated
' accessors for the project's resources and settings follow.
Imports System.IO
Imports CylaTia.Core
Imports PriraTo.Core.Helper
Imports System.Xml.Serialization
Imports System.Xml
Imports System.ComponentModel
Imports CylaTia.Administration
Imports CylaTia.Administration.Web.Servers
Imports CylaTia.Platform
Imports PriraTo.ObjectExtensions_net20
Imports PriraTo.TypeExtensions_net2

Namespace Provision
Public Module modProvision
   
    ''' <summary>
    ''' Shared progress writer for module callers; Load and AddService use the Writer passed to them
    ''' instead of this one.
    ''' </summary>
    Public Writer As New ProvisionWriter

    ' Registry WORD value which indicates using provisioning
    Private dwUseProvisioning As Long = -1

    ''' <summary>
    ''' Pairs a provisioner with the count of Services at the moment it was added.
    ''' </summary>
    Public Class ProvisionableService
        Public Index As Long
        Public Provisioner As ProvisionBase

        Public Sub New(ByVal Index As Long, ByRef Provisioner As ProvisionBase)
            Me.Index = Index
            Me.Provisioner = Provisioner
        End Sub
    End Class
    ' List of services and whether we should use provisioning for them
    Public Class ProvisionableServices
        Public Services As New List(Of ProvisionableService)

        ''' <summary>
        ''' A Nothing filter accepts every code; otherwise the code must equal one entry exactly,
        ''' with no trimming, so the filter "DNS, WebMail" does not match "WebMail" because the
        ''' split entry is " WebMail".
        ''' </summary>
        Public Function ItemMeetsFilter(ByRef arrFilter() As String, ByVal Code As String) As Boolean
            ItemMeetsFilter = True

            Try
                If arrFilter IsNot Nothing Then
                    Return CType(arrFilter, IList).Contains(Code)
                End If
            Catch ex As Exception
            End Try
        End Function

        ''' <summary>
        ''' Adds one provisioner if it passes every check, after deserialising its stored
        ''' properties; failures affect only this service.
        ''' </summary>
        Public Sub AddService(ByRef iService As ProvisionBase, Optional ByVal Mode As Integer = 0, Optional ByRef Writer As ProvisionWriter = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal ReverseOrder As Boolean = False)
            Dim Initialise As Boolean

            Try
                ' Force initialisation if installation is not yet completed
                Dim arrFilter As String() = Nothing
                If Filter IsNot Nothing AndAlso Filter.Length > 0 Then
                    arrFilter = Split(Filter, ",")
                End If


                ' Mode 1 skips the installed and enabled checks but not IsProvisionable; And and
                ' Or here do not short-circuit, so IsInstalled and IsProvisionable are both called
                ' even when Mode is 1.
                If (Mode = 1 Or iService.IsInstalled()) And iService.IsProvisionable() Then
                    iService.DebugLog("Deserialising " & iService.Code)
                    CylaTiaHelper.DeserialiseServiceProperties(iService)
                    If Mode = 1 Or iService.IsEnabled() Then
                        If ItemMeetsFilter(arrFilter, iService.Code) Then
                            ' Configuration is loaded only for services that pass every check; a
                            ' result of 2 makes SaveConfiguration run after the writer is
                            ' attached.
                            Initialise = iService.LoadConfiguration() = 2
                            ' Index is the count before insertion, so with ReverseOrder the list
                            ' ends up with the last-added service first: three services give
                            ' indices 2, 1, 0 from front to back.
                            If ReverseOrder Then
                                Services.Insert(0, New ProvisionableService(Services.Count, iService))
                            Else
                                Services.Add(New ProvisionableService(Services.Count, iService))
                            End If

                            iService.SetWriter(Writer)
                            If Initialise Then
                                iService.SaveConfiguration()
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                ' A failure while checking, deserialising or loading drops only this service and
                ' is reported to the writer when one was given.
                If Writer IsNot Nothing Then
                    Writer.WriteText("Failure adding service " & iService.DisplayName & ": " & ex.Message)
                End If
            End Try

        End Sub

        Public Sub Update()
            Try
                For Each Service As ProvisionableService In Services
                    ' Reloads the configuration of each listed service; an exception stops the
                    ' reloads that remain.
                    Service.Provisioner.LoadConfiguration()
                Next
            Catch ex As Exception
            End Try
        End Sub

        Public Sub Load(Optional ByVal Mode As Integer = 0, Optional ByRef Writer As ProvisionWriter = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal ReverseOrder As Boolean = False)
            ' Built-in services are added first in a fixed order, followed by the extension
            ' provisioners.
            Services.Clear()

            AddService(New ProvisionCylaTia, Mode, Writer, Filter, ReverseOrder)
            AddService(New ProvisionDNS, Mode, Writer, Filter, ReverseOrder)
            AddService(New ProvisionWebMail, Mode, Writer, Filter, ReverseOrder)
            AddService(New ProvisionWebAdmin, Mode, Writer, Filter, ReverseOrder)
            AddService(New ProvisionEAS, Mode, Writer, Filter, ReverseOrder)

            Dim di = CylaTiaConfiguration.GetExtensionsDirectory("Provision")
            If di.Exists Then
                ' Extension types found in the Provision extensions folder are created by full
                ' name; types from this assembly are skipped.
                Dim extensions = FindImplementingTypes(GetType(ProvisionBase), di, False)
                For Each extType In extensions
                    If Not extType.Assembly Is Me.GetType().Assembly Then
                        AddService(CType(extType.Assembly.CreateInstance(extType.FullName), ProvisionBase), Mode, Writer, Filter, ReverseOrder)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Loads the list with default arguments when it is empty, then returns the stored Index of
        ''' the first service whose Code matches exactly, or -1 if none does.
        ''' </summary>
        Public Function GetServiceIndexByCode(ByVal Code As String) As Long
            GetServiceIndexByCode = -1

            If Services.Count = 0 Then
                Load()
            End If

            For Each Service As ProvisionableService In Services
                If Service.Provisioner.Code = Code Then
                    Return Service.Index
                End If
            Next
        End Function

        ''' <summary>
        ''' Same lazy load and exact Code match as GetServiceIndexByCode, but returns the
        ''' provisioner, or Nothing when there is no match.
        ''' </summary>
        Public Function GetServiceProvisionerByCode(ByVal Code As String) As IProvision
            GetServiceProvisionerByCode = Nothing

            If Services.Count = 0 Then
                Load()
            End If

            For Each Service As ProvisionableService In Services
                If Service.Provisioner.Code = Code Then
                    Return Service.Provisioner
                End If
            Next
        End Function

        ''' <summary>
        ''' Turns the audit file names into a comma list (CylaTia.xml and DNS.xml give
        ''' "CylaTia,DNS") and loads the module-wide ServiceList, not this instance, with that
        ''' filter in reverse order and Mode 0. With no audit files the filter is empty, which
        ''' AddService treats as no filter, so every eligible service loads.
        ''' </summary>
        Public Sub Load(ByVal PostofficeName As String)
            Dim sAuditFolder As String = Get_AuditFolder(PostofficeName)
            Dim commasep As String = ""
            For Each sFile As String In IO.Directory.GetFiles(sAuditFolder)
                Dim i As New FileInfo(sFile)

                If Not String.IsNullOrEmpty(commasep) Then
                    commasep = commasep & ","
                End If
                ' Replace removes every ".xml" in the name, not only the extension.
                commasep = commasep & i.Name.Replace(".xml", "")
            Next

            ' Then load all the services
            ServiceList.Load(0, Nothing, commasep, True)
        End Sub

        ''' <summary>
        ''' Reloads ServiceList for the postoffice, then removes each listed service that has an
        ''' audit record or is mandatory.
        ''' </summary>
        Public Sub Remove(ByVal Postoffice As String)
            Load(Postoffice)
            For Each Service As ProvisionableService In ServiceList.Services
                Dim p As ProvisionBase = Service.Provisioner
                Try
                    Dim Options As New ProvisionParameterManager
                    Options.SetItem("Postoffice", Postoffice)
                    ' GetState also reads the stored parameters back into Options, so Remove
                    ' receives what Provision recorded. The Long from GetState, combined by Or
                    ' with IsMandatory, is true when either is non-zero. Failures are swallowed
                    ' per service so the remaining services are still processed.
                    If p.GetState(Options) Or p.IsMandatory() Then
                        p.Remove(Options)
                    End If
                Catch ex As Exception
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Writes config.xml for each listed service through its SaveConfiguration.
        ''' </summary>
        Public Sub Save()
            For Each service As ProvisionableService In Services
                service.Provisioner.SaveConfiguration()
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Module-wide list that Load(PostofficeName) fills and Remove iterates.
    ''' </summary>
    Public ServiceList As New ProvisionableServices

    Public Function UseProvisioning(Optional ByVal bLoadFromRegistry As Boolean = False) As Boolean
        ' -1 means not yet read; passing True forces a fresh registry read.
        If dwUseProvisioning = -1 Or bLoadFromRegistry Then
            dwUseProvisioning = CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "Provisioning Status", 0, "")
        End If

        ' This mode allows mixed services (ie some provisioned, some not)
        Return (dwUseProvisioning = 1)
    End Function

    ''' <summary>
    ''' Updates the cached flag first and then writes it to the registry, so UseProvisioning returns
    ''' the new value in this process even if the write fails.
    ''' </summary>
    Public Sub SetUseProvisioning(ByVal value As Boolean)
        ' This mode allows mixed services
        dwUseProvisioning = IIf(value, 1, 0)
        CylaTia.Administration.RegistryAccess.SetRegistryLong("SOFTWARE\cylatia\cylatia", "Provisioning Status", dwUseProvisioning, &H80000002)
    End Sub

    Public Sub InitProvisioningEngine()
        Try
            ' Loads in Mode 1 into a list that is then discarded, purely for AddService's side
            ' effects: each provisionable service is deserialised, has its configuration loaded,
            ' and is saved when LoadConfiguration returns 2.
            If UseProvisioning(False) Then
                ' Provisioning has been enabled. Retrieve all the services/settings
                Dim iService As New ProvisionableServices
                iService.Load(1, Nothing, "", False)
            End If
        Catch ex As Exception
        End Try
    End Sub
#Region "Audit Trail for File System"
    ''' <summary>
    ''' Builds &lt;mail config dir&gt;\Postoffices\&lt;PostofficeName&gt;\Services and creates each
    ''' level, so every audit call creates this folder, even one that only checks state.
    ''' </summary>
    Private Function Get_AuditFolder(ByVal PostofficeName As String) As String
        Dim auditFolder As String = CylaTia.Administration.modConfig.GetMailConfigDirectory("")
        auditFolder += "\Postoffices"
        IO.Directory.CreateDirectory(auditFolder)
        auditFolder += "\" & PostofficeName
        IO.Directory.CreateDirectory(auditFolder)
        auditFolder += "\Services"
        IO.Directory.CreateDirectory(auditFolder)
        Return auditFolder
    End Function

    Private Function Get_AuditPath(ByVal PostofficeName As String, ByVal ServiceName As String)
        Dim folder As String = Get_AuditFolder(PostofficeName)
        Dim ServicePath As String = folder & "\" & ServiceName & ".xml"
        Return ServicePath
    End Function

    ''' <summary>
    ''' Overwrites &lt;Code&gt;.xml with a Settings element holding each option as an element named
    ''' after its parameter, skipping any name that contains PASSWORD in any case. Values are
    ''' escaped with SecurityElement.Escape, and Data, when given, goes inside a Data element.
    ''' Returns 1 on success and 0 on any failure.
    ''' </summary>
    Public Function Provision_Audit_Add(ByVal PostofficeName As String, ByVal ServiceName As String, Optional ByVal Options As ProvisionParameterManager = Nothing, Optional ByVal Data As String = Nothing) As Long
        Provision_Audit_Add = 0

        Dim bReplace As Boolean = True

        ' Replace data if data already exists
        Try
            Dim audit As String = Get_AuditPath(PostofficeName, ServiceName)
            Using w As FileStream = New FileStream(audit, FileMode.Create)
                Dim sr As New StreamWriter(w)
                sr.WriteLine("<Settings>")
                If Options IsNot Nothing Then
                    sr.WriteLine("<Parameters>")
                    For Each p As ProvisionParameter In Options.Parameters
                        If Not p.Name.ToUpper().Contains("PASSWORD") Then
                            sr.WriteLine("<" & p.Name & ">" & System.Security.SecurityElement.Escape(p.Value) & "</" & p.Name & ">")
                        End If
                    Next
                    sr.WriteLine("</Parameters>")
                End If
                If Not String.IsNullOrEmpty(Data) Then
                    sr.WriteLine("<Data>" & Data & "</Data>")
                End If
                sr.WriteLine("</Settings>")
                sr.Close()
            End Using

            Provision_Audit_Add = 1
        Catch ex As Exception
            Provision_Audit_Add = 0
        End Try

    End Function

    Public Function Provision_Audit_GetParameters(ByRef Options As ProvisionParameterManager, ByVal PostofficeName As String, ByVal ServiceName As String)
        ' The result is 1 whether or not the file could be read; a missing file or a missing
        ' Parameters node just adds nothing.
        Provision_Audit_GetParameters = 1L

        Dim audit As String = Get_AuditPath(PostofficeName, ServiceName)

        Dim xmlDoc As XmlDataDocument = New XmlDataDocument()
        ' With no resolver set, loading the file does not fetch external resources that it
        ' references.
        xmlDoc.XmlResolver = Nothing
        Dim xmlFilePath As String = audit

        Try
            xmlDoc.Load(xmlFilePath)
            Dim node As XmlNode = xmlDoc.SelectSingleNode("Settings/Parameters")

            Dim item As XmlNode
            For Each item In node.ChildNodes
                ' Appended with duplicates allowed, using the element names written by
                ' Provision_Audit_Add as parameter names.
                Options.SetItem(item.Name, item.InnerText.Trim(), True)
            Next

        Catch ex As Exception

        End Try
    End Function


    Public Function Provision_Audit_GetState(ByVal PostofficeName As String, ByVal ServiceName As String) As Long
        Provision_Audit_GetState = 0
        Try
            Dim ServicePath As String = Get_AuditPath(PostofficeName, ServiceName)
            ' The presence of the file is the provisioned state; its contents are not read.
            Provision_Audit_GetState = IIf(File.Exists(ServicePath), 1, 0)
        Catch ex As Exception
            Provision_Audit_GetState = 0
        End Try
    End Function

    Public Function Provision_Audit_Remove(ByVal PostofficeName As String, ByVal ServiceName As String) As Long
        Provision_Audit_Remove = 0

        Try
            Dim ServicePath As String = Get_AuditPath(PostofficeName, ServiceName)
            ' File.Delete does not throw for a missing file, so removing an absent record still
            ' returns 1.
            File.Delete(ServicePath)
            Provision_Audit_Remove = 1
        Catch ex As Exception
            Provision_Audit_Remove = 0
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Enumerates one account's domains with the Domain find calls: every other field is set to -1
    ''' or empty before FindFirstDomain and again before each FindNextDomain. Each found DomainName
    ''' is collected, and FindClose ends the search; no match gives an empty array.
    ''' </summary>
    Public Function GetAccountDomains(ByVal Account As String) As String()
        GetAccountDomains = Nothing

        Using d As New Domain()
            With d
                .AccountName = Account
                .AliasMode = -1
                .AliasName = ""
                .DomainName = ""
                .DomainRedirectionHosts = ""
                .DomainRedirectionStatus = -1
                .Host = ""
                .PollForMessages = -1
                .PollInterval = -1
                .RetainMode = -1
                .Status = -1
                .UpStreamHost = ""
            End With

            Dim results As New List(Of String)
            If d.FindFirstDomain = 1 Then
                Do
                    results.Add(d.DomainName)
                    With d
                        .AccountName = Account
                        .AliasMode = -1
                        .AliasName = ""
                        .DomainName = ""
                        .DomainRedirectionHosts = ""
                        .DomainRedirectionStatus = -1
                        .Host = ""
                        .PollForMessages = -1
                        .PollInterval = -1
                        .RetainMode = -1
                        .Status = -1
                        .UpStreamHost = ""
                    End With
                Loop Until d.FindNextDomain <> 1
            End If
            d.FindClose()

            Return results.ToArray()
        End Using
    End Function
End Module
End Namespace


Namespace My.Resources
    
    ''' <summary>
    '''   A strongly-typed resource class, for looking up localized strings, etc.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")> _
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        ''' <summary>
        ''' Created on first access to ResourceManager, for the CylaTia.Resources base name.
        ''' </summary>
        Private resourceMan As Global.System.Resources.ResourceManager

        ''' <summary>
        ''' When this is Nothing, resource lookups use the current thread's UI culture.
        ''' </summary>
        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("CylaTia.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
    End Module
End Namespace

Namespace My

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' Synchronized wraps the single shared instance so that it can be used from several
        ''' threads.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.CylaTia.My.MySettings
            Get
                Return Global.CylaTia.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
