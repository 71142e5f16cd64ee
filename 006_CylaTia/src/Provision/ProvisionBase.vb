' Supplies the default behaviour that concrete provisioning services inherit. Subclasses supply
' Code and DisplayName and get enable state, progress and debug logging, XML persistence of their
' own properties, and a postoffice audit trail. Provision, GetState and Remove resolve a scope
' with GetScope. For the POSTOFFICE scope they write, test or delete a per-postoffice audit file
' through the modProvision helpers, keyed by Code. SaveConfiguration and DebugLog both write into
' a per-service folder that OutputDirectory creates on first use. Progress stays Nothing until
' SetWriter is called, and until then Log does nothing.
Imports System.IO
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports CylaTia.Core
Imports CylaTia.Administration
Imports System.Collections.Generic
Imports PriraTo.TypeExtensions_net2
Imports PriraTo.Core.Helper

Namespace Provision
Public MustInherit Class ProvisionBase
    Implements IProvision

    ''' <summary>
    ''' Raised by subclasses through RaisePropertyError; PropName is an empty string when the caller
    ''' names no property.
    ''' </summary>
    Public Event PropertyError(ByVal Description As String, ByVal PropName As String)
    ''' <summary>
    ''' Assigned by SetWriter, normally from ProvisionableServices.AddService, and may remain
    ''' Nothing, which Log allows for.
    ''' </summary>
    Public Progress As ProvisionWriter = Nothing

    ''' <summary>
    ''' Backing field that IsEnabled reads and SetStatus writes directly, so neither passes through
    ''' an override of the Enabled property.
    ''' </summary>
    Private _Enabled As Boolean = True

    <Browsable(False)> _
    Public MustOverride ReadOnly Property Code() As String
    <Browsable(False)> _
    Public MustOverride ReadOnly Property DisplayName() As String

    Protected Sub RaisePropertyError(ByVal Description As String, Optional ByVal PropName As String = "")
        RaiseEvent PropertyError(Description, PropName)
    End Sub

    <Browsable(False)> _
    Public Overridable ReadOnly Property ShortName() As String
        Get
            ' Defaults to Code; subclasses may override it to show a different short label.
            Return Code
        End Get
    End Property

    ' The browsable category property determines whether a property is visible in the configuration. Non-browsable properties can be set 
    ' directly by an external party (by directly editing the config file), but are automatically updated based upon other non-browsable
    ' properties
    <System.ComponentModel.Description("Determines whether we should provision this service. If the status is set to enabled, then we will provision the service (assuming it is installed).")> _
    <Browsable(True)> _
    <System.ComponentModel.Category("General")> _
    <System.ComponentModel.DisplayName("Enabled")> _
    Public Overridable Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
    End Property

    Public Function GetCode() As String Implements IProvision.Get_Code
        Return Code
    End Function

    Public Function GetDisplayName() As String Implements IProvision.Get_DisplayName
        Return DisplayName
    End Function

    ''' <summary>
    ''' Returns Code rather than ShortName, so an override of ShortName does not change what
    ''' IProvision callers receive here.
    ''' </summary>
    Public Function GetShortName() As String Implements IProvision.Get_ShortName
        Return Code
    End Function

    Public Function IsEnabled() As Boolean Implements IProvision.IsEnabled
        Return _Enabled
    End Function

    ''' <summary>
    ''' The base assumes the service is present; AddService skips a service that returns False here
    ''' unless it is loading in Mode 1.
    ''' </summary>
    Public Overridable Function IsInstalled() As Boolean Implements IProvision.IsInstalled
        Return True
    End Function

    Public Overridable Function IsVisible() As Boolean Implements IProvision.IsVisible
        Return True
    End Function

    ''' <summary>
    ''' The base returns 1; AddService treats a return of 2 as a request to write the configuration
    ''' back through SaveConfiguration.
    ''' </summary>
    Public Overridable Function LoadConfiguration() As Long Implements IProvision.LoadConfiguration
        Return 1
    End Function

    Public Overridable Function Execute(ByVal Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing) As Long Implements IProvision.Execute
        Return 1
    End Function

    Public Overridable Function Provision(ByVal Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing) As Long Implements IProvision.Provision
        ' Scope defaults to POSTOFFICE and is upper-cased, so "postoffice", Nothing and "" all
        ' take the first branch.
        Dim sScope As String = GetScope(Scope, "POSTOFFICE")

        Select Case sScope
            Case "POSTOFFICE"
                ' With no Postoffice parameter, no audit record is written, yet the method still
                ' returns 1.
                Dim postoffice As String = Options.GetItemByName("Postoffice")
                If Not String.IsNullOrEmpty(postoffice) Then
                    ' Set provisioning mark
                    Provision_Audit_Add(postoffice, Code, Options)
                End If
            ' Mailbox scope has no base behaviour; it only acts where a subclass overrides
            ' Provision.
            Case "MAILBOX"
        End Select
        Return 1
    End Function

    Public Sub SaveConfiguration() Implements IProvision.SaveConfiguration
        ' Serialises the runtime subclass rather than ProvisionBase, so the public read/write
        ' properties of the concrete service go to Services\<Code>\config.xml, replacing any
        ' earlier file.
        SerialiseServiceProperties(Me)
    End Sub

    Public Sub SetStatus(ByVal Status As Boolean) Implements IProvision.SetStatus
        _Enabled = Status
    End Sub

    Public Sub SetWriter(ByRef Writer As ProvisionWriter) Implements IProvision.SetWriter
        Progress = Writer
    End Sub

    Public Sub Log(ByVal sLogEntry As String)
        If Progress IsNot Nothing Then
            Progress.WriteText(sLogEntry)
        End If
    End Sub
    ''' <summary>
    ''' -1 means the registry has not been read yet; after the first read the value is cached for
    ''' the life of this instance, so a registry change only takes effect in a new instance.
    ''' </summary>
    Dim _DebugLogEnabled As Integer = -1
    Protected ReadOnly Property DebugLogEnabled As Boolean
        Get
            If _DebugLogEnabled = -1 Then
                _DebugLogEnabled = CylaTia.Administration.RegistryAccess.GetRegistryLong("Software\CylaTia\CylaTia", "Provision Debug Log Enabled", 0, "")
            End If

            ' Only a stored value of exactly 1 enables debug logging; 0, 2 or any other value
            ' leaves it off.
            Return _DebugLogEnabled = 1
        End Get
    End Property
    Public Sub DebugLog(Message As String)
        If DebugLogEnabled Then
            Try
                ' Appends one line per call to config.log beside config.xml; any IO failure is
                ' swallowed, so a logging failure does not interrupt provisioning.
                Using sw As TextWriter = File.AppendText(Path.Combine(OutputDirectory.FullName, "config.log"))
                    sw.WriteLine(Message)
                    sw.Close()
                End Using
            Catch ex As Exception

            End Try
        End If
    End Sub

    Dim _OutputDirectory As DirectoryInfo
    Protected ReadOnly Property OutputDirectory As DirectoryInfo
        Get
            ' Built once per instance: with Code "DNS", for example, the folder is <mail config
            ' dir>\Services\DNS, and both levels are created if missing before the result is
            ' cached.
            If _OutputDirectory Is Nothing Then
                Dim sPath As String
                sPath = CylaTia.Administration.modConfig.GetMailConfigDirectory("")
                sPath += "\Services"
                IO.Directory.CreateDirectory(sPath)
                sPath += "\" & Code
                IO.Directory.CreateDirectory(sPath)
                _OutputDirectory = New DirectoryInfo(sPath)
            End If
            Return _OutputDirectory
        End Get
    End Property

    Public Sub SerialiseServiceProperties(ByVal oObject As Object)
        ' A new XmlSerializer is built from the object's runtime type on every call, so any object
        ' can be passed, not only this instance.
        Dim mySerializer As XmlSerializer = New XmlSerializer(oObject.GetType)
        Dim myPath As String = Path.Combine(OutputDirectory.FullName, "config.xml")

        ' Open a file stream For writing.
        Using myWriter As FileStream = New FileStream(myPath, FileMode.Create)
            ' Serialize the object
            mySerializer.Serialize(myWriter, oObject)
        End Using
    End Sub

    Public Overridable Function IsProvisionable() As Boolean Implements IProvision.IsProvisionable
        ' Reads a per-service registry switch under Provision\<Code>; a missing value defaults to
        ' 1, so a service is provisionable unless the value is set to something other than 1.
        IsProvisionable = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Provision\" & Code, "Enabled", 1, "") = 1
    End Function

    Public Overridable Function IsMandatory() As Boolean Implements IProvision.IsMandatory
        ' ProvisionableServices.Remove removes a mandatory service even when the postoffice has no
        ' audit record for it.
        IsMandatory = False
    End Function
#Region "Support for audit trail file system"
    ''' <summary>
    ''' Returns 1 only for the POSTOFFICE scope when the postoffice's audit file for this Code
    ''' exists; every other case returns 0.
    ''' </summary>
    Public Function GetState(ByRef Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing, Optional ByVal LoadState As Boolean = True) As Long Implements IProvision.GetState
        Dim PostofficeName As String
        Dim sScope As String = GetScope(Scope, "POSTOFFICE")

        GetState = 0
        Select Case sScope
            Case "POSTOFFICE"
                PostofficeName = Options.GetItemByName("Postoffice")
                If Not String.IsNullOrEmpty(PostofficeName) Then
                    GetState = Provision_Audit_GetState(PostofficeName, Code)

                    ' Load any parameters 

                    If GetState = 1 Then
                        ' Stored parameters are appended to Options; because GetItemByName returns
                        ' the first match, values already in Options take precedence over the
                        ' loaded ones.
                        If LoadState Then
                            Provision_Audit_GetParameters(Options, PostofficeName, Code)
                        End If
                    End If
                End If
            Case "MAILBOX"
        End Select
    End Function

    ''' <summary>
    ''' Deletes the audit file for this Code, undoing the mark written by Provision; the result is 1
    ''' whatever the deletion returned.
    ''' </summary>
    Public Overridable Function Remove(ByVal Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing) As Long Implements IProvision.Remove
        Dim sScope As String = GetScope(Scope, "POSTOFFICE")

        Select Case sScope
            Case "POSTOFFICE"
                Dim postoffice As String = Options.GetItemByName("Postoffice")
                If Not String.IsNullOrEmpty(postoffice) Then
                    ' Remove provisioning mark
                    Provision_Audit_Remove(postoffice, Code)
                End If
            Case "MAILBOX"
        End Select
        Return 1
    End Function

    Public Overridable Function Verify(ByVal Options As ProvisionParameterManager, Optional ByVal Scope As String = Nothing) As Long Implements IProvision.Verify
        Return 1
    End Function

    ''' <summary>
    ''' Upper-cases the scope and falls back to DefaultScope for Nothing or empty input; for
    ''' example, GetScope("mailbox", "POSTOFFICE") gives "MAILBOX" and GetScope("", "POSTOFFICE")
    ''' gives "POSTOFFICE".
    ''' </summary>
    Public Function GetScope(ByVal Scope As String, ByVal DefaultScope As String) As String
        Try
            If String.IsNullOrEmpty(Scope) Then
                Return DefaultScope.ToUpper()
            End If
            Return Scope.ToUpper()
        Catch ex As Exception
            Return DefaultScope.ToUpper()
        End Try

    End Function
#End Region
End Class
End Namespace
