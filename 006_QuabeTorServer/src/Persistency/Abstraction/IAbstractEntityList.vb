Namespace Persistency.Abstraction
''' <summary>
''' Represents a collection of abstract entities.
''' </summary>
''' <remarks></remarks>
Friend Interface IAbstractEntityList

#Region "Properties"

  ''' <summary>
  ''' Represents the actual count of the collection.
  ''' </summary>
  ''' <remarks></remarks>
  ReadOnly Property Count As Integer

  ''' <summary>
  ''' Gets an abstract entity found at the given index.
  ''' </summary>
  ''' <param name="pIndex">Abstract entity index.</param>
  ''' <remarks></remarks>
  Default Property Item(ByVal pIndex As Integer) As AbstractEntity

#End Region

#Region "Functions"

  ''' <summary>
  ''' Find out if an abstract entity with the given id is present in the collection.
  ''' </summary>
  ''' <param name="pId">Abstract entity id</param>
  ''' <remarks></remarks>
  Function Contains(ByVal pId As Guid) As Boolean

  ''' <summary>
  ''' Find out if the given abstract entity is present in the collection.
  ''' </summary>
  ''' <param name="pEntity">Abstract entity.</param>
  ''' <remarks></remarks>
  Function Contains(ByVal pEntity As AbstractEntity) As Boolean

#End Region

#Region "Subs"

  ''' <summary>
  ''' Adds an abstract entity to the collection.
  ''' </summary>
  ''' <param name="pEntity">Entity to be added.</param>
  ''' <remarks></remarks>
  Sub Add(ByVal pEntity As AbstractEntity)

  ''' <summary>
  ''' Removes an abstract entity from the collection.
  ''' </summary>
  ''' <param name="pId">Id of the abstract entity to be removed.</param>
  ''' <remarks></remarks>
  Function Remove(ByVal pId As Guid) As Boolean

  ''' <summary>
  ''' Removes an abstract entity from the collection.
  ''' </summary>
  ''' <param name="pEntity">Abstract entity to be removed.</param>
  ''' <remarks></remarks>
  Function Remove(ByVal pEntity As AbstractEntity) As Boolean

  ''' <summary>
  ''' Removes an abstract entity from the collection found at the given index.
  ''' </summary>
  ''' <param name="pIndex">Abstract entitiy index to be removed.</param>
  ''' <remarks></remarks>
  Sub RemoveAt(ByVal pIndex As Integer)

  ''' <summary>
  ''' Removes all abstract entities from the collection.
  ''' </summary>
  ''' <remarks></remarks>
  Sub Clear()

#End Region

#Region "Enumeration"

  ''' <summary>
  ''' As with IEntityList, there is no IEnumerable(Of AbstractEntity) base: For Each binds to this
  ''' method by pattern, but LINQ needs a wrapper. This contract is narrower than IEntityList: it
  ''' has no IndexOf, Insert, Replace, ReplaceAll, AddRange or querying, so code moved between the
  ''' two must use Contains or index loops.
  ''' </summary>
  Function GetEnumerator() As IEnumerator(Of AbstractEntity)

#End Region

End Interface
End Namespace
