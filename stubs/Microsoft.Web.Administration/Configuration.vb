' Stand-in for Microsoft.Web.Administration (not served; IIS is Windows-only): configuration elements over the one XML file ServerManager keeps.
Imports System.Collections

Namespace Microsoft.Web.Administration

    ''' <summary>One element of the XML file; attributes are read and written as text.</summary>
    Public Class ConfigurationElement
        Friend ReadOnly Element As XElement

        Friend Sub New(ByVal e As XElement)
            Element = e
        End Sub

        Default Public Property Item(ByVal attributeName As String) As Object
            Get
                Return GetAttributeValue(attributeName)
            End Get
            Set(ByVal value As Object)
                SetAttributeValue(attributeName, value)
            End Set
        End Property

        Public Function GetAttributeValue(ByVal attributeName As String) As Object
            Dim a As XAttribute = Element.Attribute(attributeName)
            If a Is Nothing Then Return Nothing
            Return a.Value
        End Function

        Public Sub SetAttributeValue(ByVal attributeName As String, ByVal value As Object)
            If value Is Nothing Then
                Element.SetAttributeValue(attributeName, Nothing)
            ElseIf TypeOf value Is Boolean Then
                Element.SetAttributeValue(attributeName, If(CBool(value), "true", "false"))
            Else
                Element.SetAttributeValue(attributeName, value.ToString())
            End If
        End Sub

        Public Function GetAttribute(ByVal attributeName As String) As ConfigurationAttribute
            Return New ConfigurationAttribute(Me, attributeName)
        End Function

        Public Function GetCollection(ByVal collectionName As String) As ConfigurationElementCollection
            Return New ConfigurationElementCollection(Child(Element, collectionName))
        End Function

        Friend Function GetText(ByVal attributeName As String) As String
            Dim v As Object = GetAttributeValue(attributeName)
            If v Is Nothing Then Return ""
            Return CStr(v)
        End Function

        Friend Function GetEnum(Of T As Structure)(ByVal attributeName As String, ByVal defaultValue As T) As T
            Dim result As T
            If [Enum].TryParse(GetText(attributeName), True, result) Then Return result
            Return defaultValue
        End Function

        ''' <summary>Returns the named child, adding it when missing.</summary>
        Friend Shared Function Child(ByVal parent As XElement, ByVal name As String) As XElement
            Dim e As XElement = parent.Element(name)
            If e Is Nothing Then
                e = New XElement(name)
                parent.Add(e)
            End If
            Return e
        End Function
    End Class

    Public Class ConfigurationAttribute
        Private ReadOnly _Owner As ConfigurationElement

        Friend Sub New(ByVal owner As ConfigurationElement, ByVal attributeName As String)
            _Owner = owner
            Name = attributeName
        End Sub

        Public ReadOnly Property Name As String

        Public Property Value As Object
            Get
                Return _Owner.GetAttributeValue(Name)
            End Get
            Set(ByVal v As Object)
                _Owner.SetAttributeValue(Name, v)
            End Set
        End Property
    End Class

    Public Class ConfigurationSection
        Inherits ConfigurationElement

        Friend Sub New(ByVal e As XElement)
            MyBase.New(e)
        End Sub
    End Class

    ''' <summary>The child elements of one XML element that share one item name.</summary>
    Public Class ConfigurationElementCollectionBase(Of T As ConfigurationElement)
        Implements IEnumerable(Of T)

        Friend ReadOnly Element As XElement
        Private ReadOnly _ItemName As String
        Private ReadOnly _Wrap As Func(Of XElement, T)

        Friend Sub New(ByVal e As XElement, ByVal itemName As String, ByVal wrap As Func(Of XElement, T))
            Element = e
            _ItemName = itemName
            _Wrap = wrap
        End Sub

        Friend Function Items() As List(Of XElement)
            Return Element.Elements(_ItemName).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Items().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return _Wrap(Items()(index))
            End Get
        End Property

        Public Function CreateElement() As T
            Return _Wrap(New XElement(_ItemName))
        End Function

        Public Overridable Function Add(ByVal item As T) As T
            Element.Add(item.Element)
            Return item
        End Function

        Public Function AddAt(ByVal index As Integer, ByVal item As T) As T
            Dim list As List(Of XElement) = Items()
            If index < 0 OrElse index > list.Count Then Throw New ArgumentOutOfRangeException(NameOf(index))
            If index = list.Count Then Return Add(item)
            list(index).AddBeforeSelf(item.Element)
            Return item
        End Function

        Public Sub Remove(ByVal item As T)
            If item.Element.Parent Is Element Then item.Element.Remove()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Items().Select(_Wrap).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class ConfigurationElementCollection
        Inherits ConfigurationElementCollectionBase(Of ConfigurationElement)

        Friend Sub New(ByVal e As XElement)
            MyBase.New(e, "add", Function(x) New ConfigurationElement(x))
        End Sub
    End Class

    ''' <summary>
    ''' The web configuration of a site or application. Sections are kept in the same XML file
    ''' under &lt;location path="site/app"&gt;, where IIS would write a web.config.
    ''' </summary>
    Public Class Configuration
        Private ReadOnly _Root As XElement
        Private ReadOnly _LocationPath As String

        Friend Sub New(ByVal root As XElement, ByVal locationPath As String)
            _Root = root
            _LocationPath = locationPath
        End Sub

        Public Function GetSection(ByVal sectionPath As String) As ConfigurationSection
            Dim location As XElement = _Root.Elements("location").FirstOrDefault(Function(l) String.Equals(CStr(l.Attribute("path")), _LocationPath, StringComparison.OrdinalIgnoreCase))
            If location Is Nothing Then
                location = New XElement("location", New XAttribute("path", _LocationPath))
                _Root.Add(location)
            End If
            Dim e As XElement = location
            For Each part As String In sectionPath.Split("/"c)
                e = ConfigurationElement.Child(e, part)
            Next
            Return New ConfigurationSection(e)
        End Function
    End Class

End Namespace
