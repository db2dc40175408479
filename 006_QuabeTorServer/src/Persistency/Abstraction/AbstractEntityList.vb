#Region "Imports directives"
#End Region

Namespace Persistency.Abstraction
  ''' <summary>
  ''' Represents a list of entities.
  ''' </summary>
  Friend Class AbstractEntityList(Of T As AbstractEntity)
    Implements IAbstractEntityList

    Private ReadOnly Property Entities As New List(Of T)

#Region "Methods"
    ''' <summary>
    ''' Gets the count of entities in the list.
    ''' </summary>
    Friend ReadOnly Property Count As Integer
      Get
        Return Entities.Count
      End Get
    End Property
    Private ReadOnly Property IAbstractEntityList_Count As Integer Implements IAbstractEntityList.Count
      Get
        Return Count
      End Get
    End Property

    ''' <summary>
    ''' Gets a copy of the entity stored at a specified index.
    ''' </summary>
    Friend Default Property Item(pIndex As Integer) As AbstractEntity
      Get
        ' The stored object itself is returned; no copy is made.
        Return Entities(pIndex)
      End Get
      Set(value As AbstractEntity)
        ' Throws InvalidCastException when the value is not a T.
        Entities.Item(pIndex) = CType(value, T)
      End Set
    End Property
    Private Property IAbstractEntityList_Item(pIndex As Integer) As AbstractEntity Implements IAbstractEntityList.Item
      Get
        Return Item(pIndex)
      End Get
      Set(value As AbstractEntity)
        Item(pIndex) = value
      End Set
    End Property

    ''' <summary>
    ''' Gets a copy of the last entity stored in the list.
    ''' </summary>
    Friend Function Last() As T

      Return Entities.Last

    End Function

    ''' <summary>
    ''' Checks whether a specified entity is present in the list.
    ''' </summary>
    Friend Function Contains(ByVal pId As Guid) As Boolean
      For Each lEntity As T In Entities
        ' Linear scan by Id; the first match wins.
        If lEntity.Id = pId Then Return True
      Next

      Return False
    End Function
    Private Function IAbstractEntityList_Contains(ByVal pId As Guid) As Boolean Implements IAbstractEntityList.Contains
      Return Contains(pId)
    End Function
    Friend Function Contains(ByVal pEntity As T) As Boolean
      Return Contains(pEntity.Id)
    End Function
    Private Function IAbstractEntityList_Contains(pEntity As AbstractEntity) As Boolean Implements IAbstractEntityList.Contains
      Return Contains(CType(pEntity, T))
    End Function

    ''' <summary>
    ''' Adds a copy of an item to the list.
    ''' </summary>
    Friend Sub Add(ByVal pEntity As T)

      ' The instance itself is stored, and duplicate Ids are not rejected.
      Call Entities.Add(pEntity)

    End Sub
    Private Sub IAbstractEntityList_Add(pEntity As AbstractEntity) Implements IAbstractEntityList.Add
      Add(CType(pEntity, T))
    End Sub

    ''' <summary>
    ''' Removes an entity from the list.
    ''' </summary>
    Friend Function Remove(ByVal pId As Guid) As Boolean
      For lIndex As Integer = 0 To Count - 1
        If Entities(lIndex) IsNot Nothing AndAlso
           Entities(lIndex).Id = pId Then
          ' Returning right after RemoveAt keeps the loop from indexing past the shortened list;
          ' only the first entry with the Id is removed.
          Call RemoveAt(lIndex)
          Return True
        End If
      Next

      Return False
    End Function
    Private Function IAbstractEntityList_Remove(ByVal pId As Guid) As Boolean Implements IAbstractEntityList.Remove
      Return Remove(pId)
    End Function
    Friend Function Remove(ByVal pEntity As T) As Boolean
      If pEntity Is Nothing Then
        ' A Nothing argument removes the first Nothing entry, if any.
        Return Entities.Remove(pEntity)
      Else
        Return Remove(pEntity.Id)
      End If
    End Function
    Private Function IAbstractEntityList_Remove(pEntity As AbstractEntity) As Boolean Implements IAbstractEntityList.Remove
      Return Remove(CType(pEntity, T))
    End Function

    ''' <summary>
    ''' Removes the entity from the list at the specified index.
    ''' </summary>
    Friend Sub RemoveAt(ByVal pIndex As Integer)

      Call Entities.RemoveAt(pIndex)

    End Sub
    Private Sub IAbstractEntityList_RemoveAt(pIndex As Integer) Implements IAbstractEntityList.RemoveAt
      RemoveAt(pIndex)
    End Sub

    ''' <summary>
    ''' Clears the list.
    ''' </summary>
    Friend Sub Clear()

      Call Entities.Clear()

    End Sub
    Private Sub IAbstractEntityList_Clear() Implements IAbstractEntityList.Clear
      Clear()
    End Sub

    ''' <summary>
    ''' Provides an enumerator that allows iteration on the items of the list.
    ''' </summary>
    Friend Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T)

      Return Entities.GetEnumerator

    End Function
    Private Function IAbstractEntityList_GetEnumerator() As IEnumerator(Of AbstractEntity) Implements IAbstractEntityList.GetEnumerator
      Return GetEnumerator()
    End Function
#End Region

  End Class

End Namespace
