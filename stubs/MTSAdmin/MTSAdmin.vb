' Stand-in for the COM+ (MTS) administration catalog, MTSAdmin.Catalog, which exists only on
' Windows. This machine has no COM+ packages, so every collection it gives is empty; the caller
' then logs that the package was not found. Compiled into 001_CylaTiaInstallation.
Namespace Global.MTSAdmin
  Public Interface ICatalogObject
    ReadOnly Property Value(PropertyName As String) As Object
  End Interface

  Public Interface ICatalogCollection
    Default ReadOnly Property Item(Index As Integer) As ICatalogObject
    ReadOnly Property Count As Integer
    Sub Populate()
    Function GetCollection(CollectionName As String, ObjectKey As Object) As ICatalogCollection
    Function GetUtilInterface() As Object
  End Interface

  Public Class Catalog
    Public Function GetCollection(CollectionName As String) As ICatalogCollection
      Return New CatalogCollection
    End Function
  End Class

  ''' <summary>A collection with no entries.</summary>
  Friend Class CatalogCollection
    Implements ICatalogCollection
    Private ReadOnly Items As New List(Of ICatalogObject)
    Default Public ReadOnly Property Item(Index As Integer) As ICatalogObject Implements ICatalogCollection.Item
      Get
        Return Items(Index)
      End Get
    End Property
    Public ReadOnly Property Count As Integer Implements ICatalogCollection.Count
      Get
        Return Items.Count
      End Get
    End Property
    Public Sub Populate() Implements ICatalogCollection.Populate
    End Sub
    Public Function GetCollection(CollectionName As String, ObjectKey As Object) As ICatalogCollection Implements ICatalogCollection.GetCollection
      Return New CatalogCollection
    End Function
    Public Function GetUtilInterface() As Object Implements ICatalogCollection.GetUtilInterface
      Return Nothing
    End Function
  End Class
End Namespace
