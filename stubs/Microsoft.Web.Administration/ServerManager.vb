' Stand-in for Microsoft.Web.Administration (not served; IIS is Windows-only): sites, bindings, applications and application pools kept in one XML file.
Imports System.IO
Imports System.Net

Namespace Microsoft.Web.Administration

    Public Enum ProcessModelIdentityType
        SpecificUser = 3
        ApplicationPoolIdentity = 4
    End Enum

    Public Enum ManagedPipelineMode
        Integrated = 0
        Classic = 1
    End Enum

    Public Enum AuthenticationLogonMethod
        Batch = 1
        ClearText = 3
    End Enum

    Public Enum ObjectState
        Started = 1
        Stopped = 3
    End Enum

    ''' <summary>
    ''' Loads the XML file named by the environment variable MWA_APPLICATIONHOST_CONFIG (default:
    ''' Microsoft.Web.Administration/applicationHost.xml under the local application data folder);
    ''' CommitChanges writes it back.
    ''' </summary>
    Public Class ServerManager
        Implements IDisposable

        Public Const ConfigurationPathVariable As String = "MWA_APPLICATIONHOST_CONFIG"
        Private ReadOnly _Document As XDocument

        Public Shared ReadOnly Property ConfigurationPath As String
            Get
                Dim p As String = Environment.GetEnvironmentVariable(ConfigurationPathVariable)
                If String.IsNullOrEmpty(p) Then p = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Microsoft.Web.Administration", "applicationHost.xml")
                Return p
            End Get
        End Property

        Public Sub New()
            If File.Exists(ConfigurationPath) Then
                _Document = XDocument.Load(ConfigurationPath)
            Else
                _Document = New XDocument(New XElement("configuration"))
            End If
        End Sub

        Private Function HostSection(ByVal name As String) As XElement
            Return ConfigurationElement.Child(ConfigurationElement.Child(_Document.Root, "system.applicationHost"), name)
        End Function

        Public ReadOnly Property Sites As SiteCollection
            Get
                Return New SiteCollection(HostSection("sites"))
            End Get
        End Property

        Public ReadOnly Property ApplicationPools As ApplicationPoolCollection
            Get
                Return New ApplicationPoolCollection(HostSection("applicationPools"))
            End Get
        End Property

        Public Sub CommitChanges()
            Dim dir As String = Path.GetDirectoryName(Path.GetFullPath(ConfigurationPath))
            Directory.CreateDirectory(dir)
            _Document.Save(ConfigurationPath)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Site
        Inherits ConfigurationElement

        Friend Sub New(ByVal e As XElement)
            MyBase.New(e)
        End Sub

        Public Property Id As Long
            Get
                Dim v As Long
                Long.TryParse(GetText("id"), v)
                Return v
            End Get
            Set(ByVal value As Long)
                SetAttributeValue("id", value)
            End Set
        End Property

        Public Property Name As String
            Get
                Return GetText("name")
            End Get
            Set(ByVal value As String)
                SetAttributeValue("name", value)
            End Set
        End Property

        Public ReadOnly Property Bindings As BindingCollection
            Get
                Return New BindingCollection(Child(Element, "bindings"))
            End Get
        End Property

        Public ReadOnly Property Applications As ApplicationCollection
            Get
                Return New ApplicationCollection(Element)
            End Get
        End Property

        Public Function GetWebConfiguration() As Configuration
            Return New Configuration(Element.Document.Root, Name)
        End Function
    End Class

    Public Class SiteCollection
        Inherits ConfigurationElementCollectionBase(Of Site)

        Friend Sub New(ByVal e As XElement)
            MyBase.New(e, "site", Function(x) New Site(x))
        End Sub

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As Site
            Get
                Return Me.FirstOrDefault(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        ''' <summary>Adds a site with the next free id, one binding and a root application.</summary>
        Public Overloads Function Add(ByVal name As String, ByVal bindingProtocol As String, ByVal bindingInformation As String, ByVal physicalPath As String) As Site
            If Item(name) IsNot Nothing Then Throw New InvalidOperationException("Cannot add duplicate collection entry of type 'site' with unique key attribute 'name' set to '" & name & "'")
            Dim site As Site = CreateElement()
            site.Name = name
            site.Id = If(Count = 0, 1, Me.Max(Function(s) s.Id) + 1)
            MyBase.Add(site)
            Dim binding As Binding = site.Bindings.CreateElement()
            binding.Protocol = bindingProtocol
            binding.BindingInformation = bindingInformation
            site.Bindings.Add(binding)
            site.Applications.Add("/", physicalPath)
            Return site
        End Function
    End Class

    ''' <summary>Protocol and "IP:port:host" binding text, with the certificate of an https binding.</summary>
    Public Class Binding
        Inherits ConfigurationElement

        Friend Sub New(ByVal e As XElement)
            MyBase.New(e)
        End Sub

        Public Property Protocol As String
            Get
                Return GetText("protocol")
            End Get
            Set(ByVal value As String)
                SetAttributeValue("protocol", value)
            End Set
        End Property

        Public Property BindingInformation As String
            Get
                Return GetText("bindingInformation")
            End Get
            Set(ByVal value As String)
                SetAttributeValue("bindingInformation", value)
            End Set
        End Property

        Public Property CertificateHash As Byte()
            Get
                Dim hex As String = GetText("certificateHash")
                If hex.Length = 0 Then Return Nothing
                Return Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
            End Get
            Set(ByVal value As Byte())
                SetAttributeValue("certificateHash", If(value Is Nothing, Nothing, BitConverter.ToString(value).Replace("-", "")))
            End Set
        End Property

        Public Property CertificateStoreName As String
            Get
                Return GetText("certificateStoreName")
            End Get
            Set(ByVal value As String)
                SetAttributeValue("certificateStoreName", value)
            End Set
        End Property

        Private Function Part(ByVal index As Integer) As String
            Dim parts() As String = BindingInformation.Split(":"c)
            Return If(parts.Length > index, parts(index), "")
        End Function

        ''' <summary>"*" or an empty address gives IPAddress.Any.</summary>
        Public ReadOnly Property EndPoint As IPEndPoint
            Get
                Dim address As IPAddress = IPAddress.Any
                Dim port As Integer
                If Part(0) <> "*" AndAlso Part(0) <> "" Then address = IPAddress.Parse(Part(0))
                Integer.TryParse(Part(1), port)
                Return New IPEndPoint(address, port)
            End Get
        End Property
    End Class

    Public Class BindingCollection
        Inherits ConfigurationElementCollectionBase(Of Binding)

        Friend Sub New(ByVal e As XElement)
            MyBase.New(e, "binding", Function(x) New Binding(x))
        End Sub

        Public Overrides Function Add(ByVal item As Binding) As Binding
            If Me.Any(Function(b) String.Equals(b.Protocol, item.Protocol, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(b.BindingInformation, item.BindingInformation, StringComparison.OrdinalIgnoreCase)) Then
                Throw New InvalidOperationException("Cannot add duplicate collection entry of type 'binding' with combined key attributes 'protocol, bindingInformation' respectively set to '" & item.Protocol & ", " & item.BindingInformation & "'")
            End If
            Return MyBase.Add(item)
        End Function
    End Class

    Public Class Application
        Inherits ConfigurationElement

        Friend Sub New(ByVal e As XElement)
            MyBase.New(e)
        End Sub

        Public Property Path As String
            Get
                Return GetText("path")
            End Get
            Set(ByVal value As String)
                SetAttributeValue("path", value)
            End Set
        End Property

        Public Property ApplicationPoolName As String
            Get
                Return GetText("applicationPool")
            End Get
            Set(ByVal value As String)
                SetAttributeValue("applicationPool", value)
            End Set
        End Property

        Public ReadOnly Property VirtualDirectories As VirtualDirectoryCollection
            Get
                Return New VirtualDirectoryCollection(Element)
            End Get
        End Property

        Public Function GetWebConfiguration() As Configuration
            Dim siteName As String = CStr(Element.Parent.Attribute("name"))
            Return New Configuration(Element.Document.Root, If(Path = "/", siteName, siteName & Path))
        End Function
    End Class

    Public Class ApplicationCollection
        Inherits ConfigurationElementCollectionBase(Of Application)

        Friend Sub New(ByVal e As XElement)
            MyBase.New(e, "application", Function(x) New Application(x))
        End Sub

        ''' <summary>Nothing when no application has this path.</summary>
        Default Public Overloads ReadOnly Property Item(ByVal path As String) As Application
            Get
                Return Me.FirstOrDefault(Function(a) String.Equals(a.Path, path, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Overloads Function Add(ByVal path As String, ByVal physicalPath As String) As Application
            If Item(path) IsNot Nothing Then Throw New InvalidOperationException("Cannot add duplicate collection entry of type 'application' with unique key attribute 'path' set to '" & path & "'")
            Dim app As Application = CreateElement()
            app.Path = path
            MyBase.Add(app)
            Dim vd As VirtualDirectory = app.VirtualDirectories.CreateElement()
            vd.Path = "/"
            vd.PhysicalPath = physicalPath
            app.VirtualDirectories.Add(vd)
            Return app
        End Function
    End Class

    Public Class VirtualDirectory
        Inherits ConfigurationElement

        Friend Sub New(ByVal e As XElement)
            MyBase.New(e)
        End Sub

        Public Property Path As String
            Get
                Return GetText("path")
            End Get
            Set(ByVal value As String)
                SetAttributeValue("path", value)
            End Set
        End Property

        Public Property PhysicalPath As String
            Get
                Return GetText("physicalPath")
            End Get
            Set(ByVal value As String)
                SetAttributeValue("physicalPath", value)
            End Set
        End Property

        Public Property UserName As String
            Get
                Return GetText("userName")
            End Get
            Set(ByVal value As String)
                SetAttributeValue("userName", value)
            End Set
        End Property

        Public Property Password As String
            Get
                Return GetText("password")
            End Get
            Set(ByVal value As String)
                SetAttributeValue("password", value)
            End Set
        End Property

        Public Property LogonMethod As AuthenticationLogonMethod
            Get
                Return GetEnum("logonMethod", AuthenticationLogonMethod.ClearText)
            End Get
            Set(ByVal value As AuthenticationLogonMethod)
                SetAttributeValue("logonMethod", value)
            End Set
        End Property
    End Class

    Public Class VirtualDirectoryCollection
        Inherits ConfigurationElementCollectionBase(Of VirtualDirectory)

        Friend Sub New(ByVal e As XElement)
            MyBase.New(e, "virtualDirectory", Function(x) New VirtualDirectory(x))
        End Sub

        Default Public Overloads ReadOnly Property Item(ByVal path As String) As VirtualDirectory
            Get
                Return Me.FirstOrDefault(Function(v) String.Equals(v.Path, path, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    Public Class ApplicationPoolProcessModel
        Inherits ConfigurationElement

        Friend Sub New(ByVal e As XElement)
            MyBase.New(e)
        End Sub

        Public Property IdentityType As ProcessModelIdentityType
            Get
                Return GetEnum("identityType", ProcessModelIdentityType.ApplicationPoolIdentity)
            End Get
            Set(ByVal value As ProcessModelIdentityType)
                SetAttributeValue("identityType", value)
            End Set
        End Property

        Public Property UserName As String
            Get
                Return GetText("userName")
            End Get
            Set(ByVal value As String)
                SetAttributeValue("userName", value)
            End Set
        End Property

        Public Property Password As String
            Get
                Return GetText("password")
            End Get
            Set(ByVal value As String)
                SetAttributeValue("password", value)
            End Set
        End Property
    End Class

    Public Class ApplicationPool
        Inherits ConfigurationElement

        Friend Sub New(ByVal e As XElement)
            MyBase.New(e)
        End Sub

        Public Property Name As String
            Get
                Return GetText("name")
            End Get
            Set(ByVal value As String)
                SetAttributeValue("name", value)
            End Set
        End Property

        Public Property ManagedRuntimeVersion As String
            Get
                Return GetText("managedRuntimeVersion")
            End Get
            Set(ByVal value As String)
                SetAttributeValue("managedRuntimeVersion", value)
            End Set
        End Property

        Public Property ManagedPipelineMode As ManagedPipelineMode
            Get
                Return GetEnum("managedPipelineMode", ManagedPipelineMode.Integrated)
            End Get
            Set(ByVal value As ManagedPipelineMode)
                SetAttributeValue("managedPipelineMode", value)
            End Set
        End Property

        Public ReadOnly Property ProcessModel As ApplicationPoolProcessModel
            Get
                Return New ApplicationPoolProcessModel(Child(Element, "processModel"))
            End Get
        End Property

        ''' <summary>No worker process runs here: the state is only recorded.</summary>
        Public ReadOnly Property State As ObjectState
            Get
                Return GetEnum("state", ObjectState.Started)
            End Get
        End Property

        Public Function Start() As ObjectState
            SetAttributeValue("state", ObjectState.Started)
            Return State
        End Function

        Public Function [Stop]() As ObjectState
            SetAttributeValue("state", ObjectState.Stopped)
            Return State
        End Function
    End Class

    Public Class ApplicationPoolCollection
        Inherits ConfigurationElementCollectionBase(Of ApplicationPool)

        Friend Sub New(ByVal e As XElement)
            MyBase.New(e, "add", Function(x) New ApplicationPool(x))
        End Sub

        ''' <summary>Nothing when no pool has this name.</summary>
        Default Public Overloads ReadOnly Property Item(ByVal name As String) As ApplicationPool
            Get
                Return Me.FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Overloads Function Add(ByVal name As String) As ApplicationPool
            If Item(name) IsNot Nothing Then Throw New InvalidOperationException("Cannot add duplicate collection entry of type 'add' with unique key attribute 'name' set to '" & name & "'")
            Dim pool As ApplicationPool = CreateElement()
            pool.Name = name
            Return MyBase.Add(pool)
        End Function
    End Class

End Namespace
