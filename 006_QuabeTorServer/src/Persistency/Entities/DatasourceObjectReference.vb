' Points at one object inside a datasource by keeping the datasource and the object's ID. The pair
' is resolved to a DatasourceObject on demand through the datasource's cache. A lookup of a
' missing ID either throws or returns Nothing, and the title helper is built on the non-throwing
' form.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  <Entity(True, False)>
  Friend Class DatasourceObjectReference
    Inherits ComponentEntity

#Region " Properties "

    Private _Datasource As Datasource
    <EntityProperty()>
    Friend Property Datasource As Datasource
      Get
        Return _Datasource
      End Get
      Set(value As Datasource)
        _Datasource = value
      End Set
    End Property

    Private _ObjectId As String
    <EntityProperty()>
    Friend Property ObjectId As String
      Get
        Return _ObjectId
      End Get
      Set(value As String)
        _ObjectId = value
      End Set
    End Property

#End Region

#Region " Constructors "

    Friend Sub New()
      Datasource = Nothing
      ObjectId = String.Empty
    End Sub

    Friend Sub New(pDatasource As Datasource, pObjectId As String)
      Datasource = Nothing
      ObjectId = String.Empty

      Me.Datasource = pDatasource
      Me.ObjectId = pObjectId
    End Sub

#End Region

#Region " GetDatasourceObject "

    ''' <summary>
    ''' Datasource must be set, because it is used before any check. With pThrowIfNotFound False, a
    ''' missing ID returns Nothing.
    ''' </summary>
    Friend Function GetDatasourceObject(pThrowIfNotFound As Boolean) As DatasourceObject
      Dim lDatasourceObject As DatasourceObject = Datasource.GetOrCreateCache.GetDatasourceObjectByObjectId(ObjectId)

      If lDatasourceObject Is Nothing Then
        If pThrowIfNotFound Then Throw New Exception("The object with ID '" & ObjectId & "' could not be found in datasource '" & Datasource.Name & "'.")
      End If

      Return lDatasourceObject
    End Function

    ''' <summary>
    ''' Falls back to ObjectId when the object is missing or unnamed. For example, ID "A1" with an
    ''' empty Name gives "A1".
    ''' </summary>
    Friend Function GetDatasourceObjectTitle() As String
      Dim lDatasourceObject = GetDatasourceObject(False)

      If lDatasourceObject Is Nothing OrElse lDatasourceObject.Name = String.Empty Then
        Return ObjectId
      End If

      Return lDatasourceObject.Name
    End Function

#End Region

  End Class
End Namespace
