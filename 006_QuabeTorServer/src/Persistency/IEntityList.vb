Namespace Persistency
''' <summary>
''' Represents a collection of entities.
''' </summary>
''' <remarks></remarks>
Friend Interface IEntityList

#Region "Properties"

  ''' <summary>
  ''' Represents the actual count of the collection.
  ''' </summary>
  ''' <remarks></remarks>
  ReadOnly Property Count As Integer

  ''' <summary>
  ''' Gets an entity found at the given index.
  ''' </summary>
  ''' <param name="pIndex">Entity index.</param>
  ''' <remarks></remarks>
  Default Property Item(ByVal pIndex As Integer) As Entity

#End Region

#Region "Functions"

  ''' <summary>
  ''' Find out if an entity with the given id is present in the collection.
  ''' </summary>
  ''' <param name="pId">Entity id</param>
  ''' <remarks></remarks>
  Function Contains(ByVal pId As Guid) As Boolean

  ''' <summary>
  ''' Find out if the given entity is present in the collection.
  ''' </summary>
  ''' <param name="pEntity">Entity.</param>
  ''' <remarks></remarks>
  Function Contains(ByVal pEntity As Entity) As Boolean

  ''' <summary>
  ''' Find out if one or more properties of the entity pass the query criterias.
  ''' </summary>
  ''' <param name="pQueryConditions">Query conditions (commponents).</param>
  ''' <remarks></remarks>
  Function Contains(ByVal ParamArray pQueryConditions() As Querying.EntityQueryCondition) As Boolean

  ''' <summary>
  ''' Gets the zero-based index of the found entity of the collection.
  ''' </summary>
  ''' <param name="pEntity">Entity.</param>
  ''' <remarks></remarks>
  Function IndexOf(ByVal pEntity As Entity) As Integer

#End Region

#Region "Subs"

  ''' <summary>
  ''' Adds an entity to the collection.
  ''' </summary>
  ''' <param name="pEntity">Entity to be added.</param>
  ''' <remarks></remarks>
  Sub Add(ByVal pEntity As Entity)

  ''' <summary>
  ''' Adds entities to the collection.
  ''' </summary>
  ''' <param name="pEntities">Entities to be added.</param>
  ''' <remarks></remarks>
  Sub AddRange(ByVal pEntities As IEnumerable(Of Entity))

  ''' <summary>
  ''' Inserts an entity to the collection after the given index.
  ''' </summary>
  ''' <param name="pIndex">Index after which to insert the entity.</param>
  ''' <param name="pEntity">Entity to be inserted.</param>
  ''' <remarks></remarks>
  Sub Insert(ByVal pIndex As Integer, ByVal pEntity As Entity)

  ''' <summary>
  ''' Replaces an old with a new entity.
  ''' </summary>
  ''' <param name="pOldEntity">Old entity.</param>
  ''' <param name="pNewEntity">New entity.</param>
  ''' <remarks></remarks>
  Sub Replace(ByVal pOldEntity As Entity, ByVal pNewEntity As Entity)

  ''' <summary>
  ''' Replaces all entities with new ones.
  ''' </summary>
  ''' <param name="pEntities">Entities.</param>
  ''' <remarks></remarks>
  Sub ReplaceAll(ByVal pEntities As IEnumerable(Of Entity))

  ''' <summary>
  ''' Removes an entity from the collection.
  ''' </summary>
  ''' <param name="pId">Id of the entity to be removed.</param>
  ''' <remarks></remarks>
  Function Remove(ByVal pId As Guid) As Boolean

  ''' <summary>
  ''' Removes an entity from the collection.
  ''' </summary>
  ''' <param name="pEntity">Entity to be removed.</param>
  ''' <remarks></remarks>
  Function Remove(ByVal pEntity As Entity) As Boolean

  ''' <summary>
  ''' Removes an entity from the collection found at the given index.
  ''' </summary>
  ''' <param name="pIndex">Entitiy index to be removed.</param>
  ''' <remarks></remarks>
  Sub RemoveAt(ByVal pIndex As Integer)

  ''' <summary>
  ''' Removes all entities from the collection.
  ''' </summary>
  ''' <remarks></remarks>
  Sub Clear()

#End Region

#Region "Querying"

  ''' <summary>
  ''' Queries an entity with the given id
  ''' </summary>
  ''' <param name="pId">Entity id.</param>
  ''' <remarks></remarks>
  Function QueryEntity(ByVal pId As Guid) As Entity

  ''' <summary>
  ''' Queries an entity of the given type with the given id
  ''' </summary>
  ''' <param name="pId">Entity id.</param>
  ''' <remarks></remarks>
  Function QueryEntity(Of T As Entity)(ByVal pId As Guid) As T

  ''' <summary>
  ''' Query entities of all types based on entity properties.
  ''' </summary>
  ''' <param name="pQueryComponents">Query components.</param>
  ''' <remarks></remarks>
  Function QueryEntities(ByVal ParamArray pQueryComponents() As Querying.EntityQueryComponent) As IEntityList

  ''' <summary>
  ''' Query entities of the given type based on entity properties.
  ''' </summary>
  ''' <param name="pQueryComponents">Query components.</param>
  ''' <remarks></remarks>
  Function QueryEntities(Of T As Entity)(ByVal ParamArray pQueryComponents() As Querying.EntityQueryComponent) As IEntityList

  ''' <summary>
  ''' Query entities of the given type based on entity properties.
  ''' </summary>
  ''' <param name="pType">Entity type.</param>
  ''' <param name="pQueryComponents">Query components.</param>
  ''' <remarks></remarks>
  Function QueryEntities(ByVal pType As Type, ByVal ParamArray pQueryComponents() As Querying.EntityQueryComponent) As IEntityList

#End Region

#Region "Enumeration"

  ''' <summary>
  ''' The interface does not inherit IEnumerable(Of Entity). For Each still works because it finds
  ''' this method by pattern, but LINQ operators and parameters typed IEnumerable do not take an
  ''' IEntityList directly. Items come out as Entity. QueryEntities(Of T) also returns IEntityList,
  ''' so each item still needs a cast to T. The default Item property is read-write, so list(i) = e
  ''' assigns in place.
  ''' </summary>
  Function GetEnumerator() As IEnumerator(Of Entity)

#End Region

End Interface
End Namespace
