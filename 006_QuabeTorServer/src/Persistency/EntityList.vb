Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Querying

Namespace Persistency

  ''' <summary>
  ''' Typed list whose lookups (Contains, IndexOf, Remove) match by Id rather than by reference, so
  ''' two instances with the same Id count as the same entity. Duplicates are not prevented, and
  ''' by-Id operations act on the first match only.
  ''' </summary>
  Friend Class EntityList(Of T As Entity)
    Implements IEntityList, IEnumerable(Of T)

#Region "Private properties"

    ''' <summary>
    ''' Gets the list of entities.
    ''' </summary>
    ''' <value><c>List of <see cref="Entity"/></c> objects.</value>
    Private ReadOnly Property Entities As List(Of T)

#End Region

#Region "Internal properties"

    ''' <summary>
    ''' Gets the number of entities contained in the collection, i.e. the number of elements in the <see cref="Entities"/> property.
    ''' </summary>
    ''' <value><c>Integer</c> value.</value>
    Friend ReadOnly Property Count As Integer
      Get
        Return Me.Entities.Count
      End Get
    End Property

    ''' <summary>
    ''' Each IEntityList member forwards to the typed member. Members taking an Entity DirectCast it
    ''' to T and throw InvalidCastException for an entity of another type.
    ''' </summary>
    Private ReadOnly Property IEntityList_Count As Integer Implements IEntityList.Count
      Get
        Return Me.Count
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the entity at the given <c><paramref name="pIndex"/></c>.
    ''' </summary>
    ''' <param name="pIndex">The <c>index</c> of the entity.</param>
    Default Public Property Item(pIndex As Integer) As T
      Get
        Return Me.Entities(pIndex)
      End Get
      Set(value As T)
        Me.Entities(pIndex) = value
      End Set
    End Property

    Private Property IEntityList_Item(pIndex As Integer) As Entity Implements IEntityList.Item
      Get
        Return Me(pIndex)
      End Get
      Set(value As Entity)
        Me(pIndex) = DirectCast(value, T)
      End Set
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Creates an entity list.
    ''' </summary>
    Public Sub New()

      ' Starts with room for one element; List(Of T) grows its capacity as entities are added.
      Me._Entities = New List(Of T)(capacity:=1)

    End Sub

#End Region

#Region "Internal methods"

#Region "Element retrieving"

    ''' <summary>
    ''' Checks if an entity with a given ID belongs to the collection.
    ''' </summary>
    ''' <param name="pId">An <c>ID</c> identifying an <see cref="Entity"/>.</param>
    ''' <returns><c>True</c> if there is an <see cref="Entity"/> with the <c><paramref name="pId"/></c> among the <see cref="Entities"/> in the collection, <c>false</c> otherwise.</returns>
    Friend Function Contains(pId As Guid) As Boolean

      ' Compares Id only, so an entity of another type sharing the Id still counts as contained.
      For Each currentEntity As Entity In Me.Entities
        If (currentEntity IsNot Nothing AndAlso currentEntity.Id.Equals(pId)) Then
          Return True
        End If
      Next

      Return False

    End Function

    Private Function IEntityList_Contains(pId As Guid) As Boolean Implements IEntityList.Contains

      Return Me.Contains(pId)

    End Function

    ''' <summary>
    ''' Checks if an an entity belongs to the collection.
    ''' </summary>
    ''' <param name="pEntity">An <see cref="Entity"/>.</param>
    ''' <returns><c>True</c> if <c><paramref name="pEntity"/></c> is among the <see cref="Entities"/> in the collection, <c>false</c> otherwise.</returns>
    Friend Function Contains(pEntity As T) As Boolean

      ' Nothing has no Id, so it is looked up by reference and finds a Nothing element if one was
      ' added.
      If (pEntity Is Nothing) Then
        Return Me.Entities.Contains(pEntity)
      Else
        Return Me.Contains(pEntity.Id)
      End If

    End Function

    Private Function IEntityList_Contains(pEntity As Entity) As Boolean Implements IEntityList.Contains

      Return Me.Contains(DirectCast(pEntity, T))

    End Function

    ''' <summary>
    ''' Checks if at least one entity of the collection matches the query defined by one or more <c><paramref name="pQueryConditions"/></c>.
    ''' </summary>
    ''' <param name="pQueryConditions">The conditions which should be met by the entities to check.</param>
    ''' <returns><c>True</c> if at least one entitity is found, <c>false</c> otherwise.</returns>
    Friend Function Contains(ByVal ParamArray pQueryConditions() As EntityQueryCondition) As Boolean

      ' The cast reuses the condition array as components. With no conditions the result is True
      ' whenever the typed query returns any entity.
      Return Me.QueryEntities(Of T)(DirectCast(pQueryConditions, EntityQueryComponent())).Count > 0

    End Function

    Private Function IEntityList_Contains(ByVal ParamArray pQueryConditions() As EntityQueryCondition) As Boolean Implements IEntityList.Contains

      Return Me.Contains(pQueryConditions)

    End Function

    ''' <summary>
    ''' Gets the index of the given entity within the collection.
    ''' </summary>
    ''' <param name="pEntity">An <see cref="Entity"/>.</param>
    ''' <returns>The <c>index</c> of the <c><paramref name="pEntity"/></c> whitin the colleciton.</returns>
    Friend Function IndexOf(pEntity As Entity) As Integer

      If (pEntity Is Nothing) Then
        ' As in Contains, a Nothing argument finds the first Nothing element or returns -1.
        Return Me.Entities.IndexOf(DirectCast(pEntity, T))
      Else
        For i As Integer = 0 To Me.Count - 1
          If (Me.Entities(i) IsNot Nothing AndAlso Me.Entities(i).Id.Equals(pEntity.Id)) Then
            Return i
          End If
        Next

        Return -1

      End If

    End Function

    Private Function IEntityList_IndexOf(pEntity As Entity) As Integer Implements IEntityList.IndexOf

      Return Me.IndexOf(pEntity)

    End Function

#End Region

#Region "Element insertion"

    ''' <summary>
    ''' Appends an entity to the end of the collection.
    ''' </summary>
    ''' <param name="pEntity">The <see cref="Entity"/> to be added.</param>
    Friend Sub Add(pEntity As T)

      ' No duplicate or Nothing check. A second entity with an existing Id is appended and stays
      ' hidden behind the first for by-Id lookups.
      Me.Entities.Add(pEntity)

    End Sub

    Private Sub IEntityList_Add(pEntity As Entity) Implements IEntityList.Add

      Me.Add(DirectCast(pEntity, T))

    End Sub

    ''' <summary>
    ''' Appends entities to the end of the collection.
    ''' </summary>
    ''' <param name="pEntities">An <see langword="IEnumerable"/> of <see cref="Entity">entities</see> to be added.</param>
    Friend Sub AddRange(pEntities As IEnumerable(Of T))

      ' pEntities must not be this list or a lazy query over it. Adding while the underlying
      ' List(Of T) is being enumerated throws InvalidOperationException.
      For Each currentEntity As T In pEntities
        Me.Add(currentEntity)
      Next

    End Sub

    Private Sub IEntityList_AddRange(pEntities As IEnumerable(Of Entity)) Implements IEntityList.AddRange

      ' The cast succeeds only if the object itself implements IEnumerable(Of T). A List(Of
      ' Entity) fails even when every element is a T.
      Me.AddRange(DirectCast(pEntities, IEnumerable(Of T)))

    End Sub

    ''' <summary>
    ''' Inserts an entity into the collection at a given <c><paramref name="pIndex"/></c>.
    ''' </summary>
    ''' <param name="pIndex">The <c>index</c> under which the entity element shall be inserted.</param>
    ''' <param name="pEntity">A <see cref="Entity"/>.</param>
    Friend Sub Insert(pIndex As Integer, pEntity As Entity)
      Me.Entities.Insert(pIndex, DirectCast(pEntity, T))
    End Sub

    Private Sub IEntityList_Insert(pIndex As Integer, pEntity As Entity) Implements IEntityList.Insert

      Me.Insert(pIndex, pEntity)

    End Sub

#End Region

#Region "Element modification"

    ''' <summary>
    ''' Replaces an <c><paramref name="pOldEntity"/></c> with a <c><paramref name="pNewEntity"/></c>.
    ''' </summary>
    ''' <param name="pOldEntity">The <see cref="Entity"/> which should be replaced by a new entity.</param>
    ''' <param name="pNewEntity">The <see cref="Entity"/> which should replace the old entity.</param>
    Friend Sub Replace(pOldEntity As T, pNewEntity As T)

      For i As Integer = 0 To Me.Count - 1
        ' Unlike Contains and Remove, this match also requires the same TypeName. Only the first
        ' match is replaced, and nothing happens when none matches. pOldEntity must not be
        ' Nothing.
        If (Me.Entities(i).Id = pOldEntity.Id AndAlso Me.Entities(i).TypeName = pOldEntity.TypeName) Then
          Me.Entities(i) = pNewEntity
          Exit Sub
        End If
      Next

    End Sub

    Private Sub IEntityList_Replace(pOldEntity As Entity, pNewEntity As Entity) Implements IEntityList.Replace

      Me.Replace(DirectCast(pOldEntity, T), DirectCast(pNewEntity, T))

    End Sub

    ''' <summary>
    ''' Replaces all entities of the collection with an array of <c><paramref name="pEntities"/></c>.
    ''' </summary>
    ''' <param name="pEntities">An <see langword="IEnumerable"/> of <see cref="Entity">entities</see> which should replace the old entities.</param>
    Friend Sub ReplaceAll(pEntities As IEnumerable(Of T))

      ' Clearing comes first, so passing this list, or a lazy sequence drawn from it, leaves the
      ' collection empty.
      Me.Clear()
      Me.AddRange(pEntities)

    End Sub

    Private Sub IEntityList_ReplaceAll(pEntities As IEnumerable(Of Entity)) Implements IEntityList.ReplaceAll

      Me.ReplaceAll(DirectCast(pEntities, IEnumerable(Of T)))

    End Sub

#End Region

#Region "Element removal"

    ''' <summary>
    ''' Removes the entity matching the given ID from the collection, if present.
    ''' </summary>
    ''' <param name="pId">An <c>ID</c> of an entity to be removed.</param>
    ''' <returns><c>True</c> if the <c><paramref name="pId"/></c> is removed from the collection, <c>False</c> otherwise.</returns>
    Friend Function Remove(pId As Guid) As Boolean

      For i As Integer = 0 To Me.Count - 1
        ' Nothing elements are skipped here instead of failing on Id. Returning right after
        ' RemoveAt keeps the shifted indexes from being used.
        If (Me.Entities(i) IsNot Nothing AndAlso Me.Entities(i).Id = pId) Then
          Me.RemoveAt(i)
          Return True
        End If
      Next

      Return False

    End Function

    Private Function IEntityList_Remove(pId As Guid) As Boolean Implements IEntityList.Remove

      Return Me.Remove(pId)

    End Function

    ''' <summary>
    ''' Removes the given entity from the collection, if present.
    ''' </summary>
    ''' <param name="pEntity">An <see cref="Entity"/> to be removed.</param>
    ''' <returns><c>True</c> if the <c><paramref name="pEntity"/></c> is removed from the collection, <c>False</c> otherwise.</returns>
    Friend Function Remove(pEntity As T) As Boolean

      If (pEntity Is Nothing) Then
        Return Me.Entities.Remove(pEntity)
      Else
        Return Me.Remove(pEntity.Id)
      End If

    End Function

    Private Function IEntityList_Remove(pEntity As Entity) As Boolean Implements IEntityList.Remove

      Return Me.Remove(DirectCast(pEntity, T))

    End Function

    ''' <summary>
    ''' Removes an entity at the <c><paramref name="pIndex"/></c> from the collection.
    ''' </summary>
    ''' <param name="pIndex">The <c>index</c> of the entity to remove.</param>
    Friend Sub RemoveAt(pIndex As Integer)

      Me.Entities.RemoveAt(pIndex)

    End Sub

    Private Sub IEntityList_RemoveAt(pIndex As Integer) Implements IEntityList.RemoveAt

      Me.RemoveAt(pIndex)

    End Sub

    ''' <summary>
    ''' Removes all entities from the collection.
    ''' </summary>
    Friend Sub Clear()

      Me.Entities.Clear()

    End Sub

    Private Sub IEntityList_Clear() Implements IEntityList.Clear

      Me.Clear()

    End Sub

#End Region

#Region "Element retrieving"

    ''' <summary>
    ''' Creates an array of element copies containing all elements of the collection.
    ''' </summary>
    ''' <returns>An array containing all elements of the collection.</returns>
    Friend Function ToArray() As T()

      ' The array is new, but it holds the same entity instances, so changes to an element show in
      ' both.
      Return Me.Entities.ToArray

    End Function

#End Region

#Region "Querying"

    ''' <summary>
    ''' Gets the first <see cref="Entity"/> inside whose ID matches the given <c><paramref name="pId"/></c> from among
    ''' the <see cref="Entities"/>.
    ''' </summary>
    ''' <param name="pId">An <c>ID</c> identifying an <see cref="Entity"/>.</param>
    ''' <returns>The first <see cref="Entity"/> in whose ID matches <c><paramref name="pId"/></c> if present, <c>Nothing</c> otherwise.</returns>
    Friend Function QueryEntity(pId As Guid) As T

      ' Goes through the general query with an Id condition. FirstOrDefault yields Nothing when no
      ' entity matches.
      Return Me.QueryEntities(Of T)(New EntityPropertyQueryCondition("Id", EntityPropertyQueryOperator.Equals, pId)).FirstOrDefault

    End Function

    Private Function IEntityList_QueryEntity(pId As Guid) As Entity Implements IEntityList.QueryEntity

      Return Me.QueryEntity(pId)

    End Function

    ''' <summary>
    ''' Gets the first <see cref="Entity"/> inside whose ID matches the given <c><paramref name="pId"/></c> from among
    ''' the <see cref="Entities"/>. <see cref="Entity"/> found if and only if the object is of the given generic type, or a sub type of it.
    ''' </summary>
    ''' <param name="pId">An <c>ID</c> identifying an <see cref="Entity"/>.</param>
    ''' <returns>The first <see cref="Entity"/> of type <c>TResult</c>, or a sub type of it, returned otherwise.
    ''' inside whose ID matches the given <c><paramref name="pId"/></c> if present, <c>Nothing</c> otherwise.</returns>
    Friend Function QueryEntity(Of TResult As T)(pId As Guid) As TResult

      Return Me.QueryEntities(Of TResult)(New EntityPropertyQueryCondition("Id", EntityPropertyQueryOperator.Equals, pId)).FirstOrDefault

    End Function

    Private Function IEntityList_QueryEntity(Of TResult As Entity)(pId As Guid) As TResult Implements IEntityList.QueryEntity

      ' Looks up by Id among all T first, then tests the type. TypeOf on Nothing is False, so a
      ' missing entity also returns Nothing.
      Dim foundEntity As Entity = Me.QueryEntity(pId)
      If Not (TypeOf foundEntity Is TResult) Then
        Return Nothing
      Else
        Return DirectCast(foundEntity, TResult)
      End If

    End Function

    ''' <summary>
    ''' Gets <see cref="Entity">entities</see> from the collection which match
    ''' the given <see cref="EntityQueryCondition">condition</see>.
    ''' </summary>
    ''' <param name="pQueryComponents">The <see cref="EntityQueryComponent">condition-ordering-pagination components</see> which should be matched by the entities to retrieve.</param>
    ''' <returns>An <see cref="EntityList(Of T)"/> containing the <see cref="Entity">entities</see> found.</returns>
    Friend Function QueryEntities(ByVal ParamArray pQueryComponents() As EntityQueryComponent) As EntityList(Of T)

      ' Uses the base Entity type as the type filter, leaving selection to the components.
      Return Me.QueryEntities(GetType(Entity), pQueryComponents)

    End Function

    Private Function IEntityList_QueryEntities(ByVal ParamArray pQueryComponents() As EntityQueryComponent) As IEntityList Implements IEntityList.QueryEntities

      Return Me.QueryEntities(pQueryComponents)

    End Function

    ''' <summary>
    ''' Gets <see cref="Entity">entities</see> of given type from the collection which match
    ''' the given <see cref="EntityQueryCondition">condition</see>.
    ''' </summary>
    ''' <param name="pType">An <see cref="System.Type"/> deriving from <see cref="Entity"/>.</param>
    ''' <param name="pQueryComponents">The <see cref="EntityQueryCondition">conditions</see> which should be matched by the entities to retrieve.</param>
    ''' <returns>An <see cref="EntityList(Of T)"/> containing the <see cref="Entity">entities</see> found.</returns>
    Friend Function QueryEntities(pType As System.Type, ByVal ParamArray pQueryComponents() As EntityQueryComponent) As EntityList(Of T)

      ' The pipeline order is fixed regardless of component order in the array: type filter,
      ' conditions, ordering, skips, limits. With 10 matches, Skip 3 and Limit 4 return the 4th to
      ' 7th entity of the ordered result, even if Limit is passed before Skip.
      Dim entityDefinition As EntityDefinition = EntityModel.GetEntityDefinition(pType)

      Dim assignableEntities As New EntityList(Of Entity)
      Dim entitiesToCheck As New EntityList(Of Entity)
      Dim entitiesToReturn As New EntityList(Of Entity)

      For Each currentEntity As T In Me
        If (entityDefinition.IsAssignable(currentEntity)) Then assignableEntities.Add(currentEntity)
      Next

      For Each checkedEntity As Entity In assignableEntities
        Dim conditionMatched As Boolean = True
        ' All conditions must hold, and evaluation stops at the first failing one. With no
        ' conditions, every assignable entity is kept.
        For Each pQueryCondition As EntityQueryCondition In pQueryComponents.OfType(Of EntityQueryCondition).ToList
          If (Not pQueryCondition.Evaluate(checkedEntity)) Then
            conditionMatched = False
            Exit For
          End If
        Next

        If (conditionMatched) Then entitiesToCheck.Add(checkedEntity)
      Next

      Dim orderedEntities As IOrderedEnumerable(Of Entity) = Nothing
      ' The first order-by component is the primary key, and each later one breaks ties in array
      ' order. Each lambda captures its own loop variable, so every key keeps its property name
      ' even though sorting is deferred until AddRange enumerates it.
      For Each orderByComponent As EntityPropertyQueryOrderBy In pQueryComponents.OfType(Of EntityPropertyQueryOrderBy).ToList

        Select Case orderByComponent.SortOrder
          Case EntityQuerySortOrder.Ascending
            If (orderedEntities Is Nothing) Then
              ' Values are compared with the default comparer and must be mutually comparable, or
              ' enumeration throws InvalidOperationException. LINQ ordering is stable, so ties
              ' keep collection order.
              orderedEntities = entitiesToCheck.OrderBy(Function(pEntity As Entity) pEntity.GetProperty(orderByComponent.PropertyName).Value)
            Else
              orderedEntities = orderedEntities.ThenBy(Function(pEntity As Entity) pEntity.GetProperty(orderByComponent.PropertyName).Value)
            End If

          Case EntityQuerySortOrder.Descending
            If (orderedEntities Is Nothing) Then
              orderedEntities = entitiesToCheck.OrderByDescending(Function(pEntity As Entity) pEntity.GetProperty(orderByComponent.PropertyName).Value)
            Else
              orderedEntities = orderedEntities.ThenByDescending(Function(pEntity As Entity) pEntity.GetProperty(orderByComponent.PropertyName).Value)
            End If
        End Select
      Next

      If (orderedEntities Is Nothing) Then
        entitiesToReturn.AddRange(entitiesToCheck)
      Else
        entitiesToReturn.AddRange(orderedEntities)
      End If

      ' Skips add up: skips of 2 and 3 drop the first 5. A count of zero or less drops nothing,
      ' and skipping past the end leaves an empty list.
      For Each querySkip As EntityQuerySkip In pQueryComponents.OfType(Of EntityQuerySkip).ToList
        For i As Integer = 1 To querySkip.NumberOfEntities
          If (entitiesToReturn.Count = 0) Then Exit For
          entitiesToReturn.RemoveAt(0)
        Next
      Next

      For Each queryLimit As EntityQueryLimit In pQueryComponents.OfType(Of EntityQueryLimit).ToList

        ' With several limits the smallest wins. A limit of zero or less empties the result.
        Do While (entitiesToReturn.Count > 0 AndAlso entitiesToReturn.Count > queryLimit.NumberOfEntities)
          entitiesToReturn.RemoveAt(entitiesToReturn.Count - 1)
        Loop

      Next

      Dim outputList As New EntityList(Of T)
      For Each resultEntity As Entity In entitiesToReturn
        outputList.Add(DirectCast(resultEntity, T))
      Next

      Return outputList

    End Function

    Private Function IEntityList_QueryEntities(pType As System.Type, ByVal ParamArray pQueryComponents() As EntityQueryComponent) As IEntityList Implements IEntityList.QueryEntities

      Return Me.QueryEntities(pType, pQueryComponents)

    End Function

    ''' <summary>
    ''' Gets <see cref="Entity">entities</see> of given generic type from the collection which match
    ''' the given <see cref="EntityQueryCondition">condition</see>. All retrieved entities are
    ''' guaranteed to be of type <c>TResult</c>, or a sub type of it.
    ''' </summary>
    ''' <param name="pQueryComponents">The <see cref="EntityQueryCondition">conditions</see> which should be matched by the entities to retrieve.</param>
    ''' <returns>An <see cref="EntityList(Of TResult)"/> containing the <see cref="Entity">entities</see> found.</returns>
    Friend Function QueryEntities(Of TResult As T)(ByVal ParamArray pQueryComponents() As EntityQueryComponent) As EntityList(Of TResult)

      Dim outputList As New EntityList(Of TResult)

      For Each queriedEntity As T In Me.QueryEntities(GetType(TResult), pQueryComponents)
        outputList.Add(DirectCast(queriedEntity, TResult))
      Next

      Return outputList

    End Function

    Private Function IEntityList_QueryEntities(Of TResult As Entity)(ByVal ParamArray pQueryComponents() As EntityQueryComponent) As IEntityList Implements IEntityList.QueryEntities

      Dim outputList As New EntityList(Of TResult)

      For Each queriedEntity As T In Me.QueryEntities(pQueryComponents)
        ' T and TResult are unrelated type parameters, so the value goes through CObj for the type
        ' test and conversion to compile. The type test runs after skip and limit, so a limit of 5
        ' with 2 entities of another type yields at most 3.
        If (TypeOf CObj(queriedEntity) Is TResult) Then
          outputList.Add(CType(CObj(queriedEntity), TResult))
        End If
      Next

      Return outputList

    End Function

#End Region

#End Region

#Region "IEnumerable"

    Friend Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator

      ' Returns the List(Of T) enumerator. Changing the collection during a For Each over it
      ' throws InvalidOperationException.
      Return Me.Entities.GetEnumerator

    End Function

    Private Function IEntityList_GetEnumerator() As IEnumerator(Of Entity) Implements IEntityList.GetEnumerator

      Return Me.GetEnumerator

    End Function

    Private Function System_IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator

      Return Me.GetEnumerator

    End Function

#End Region

  End Class

End Namespace
