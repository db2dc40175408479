' Presents a typed, observable subset of a larger component list and mirrors every add, insert,
' replace and removal into that shared base list. The local list decides order and membership for
' this view. The base list gets the same items in a matching relative order, while its other
' entries stay untouched. Change events from the local list are forwarded to subscribers of this
' collection.
Imports QuabeTor.Server.Collections

Namespace Ui

  Friend Class ComponentCollection(Of T As Component)
    Implements IList(Of T)

    Friend Event ContentChanged()
    Friend Event ItemAdded(pItem As T)
    Friend Event ItemRemoved(pItem As T)

    Private ReadOnly Property List As New ObservableList(Of Component)
    ''' <summary>
    ''' Supplied by the constructor and shared with other code, so each edit made here also changes
    ''' that list.
    ''' </summary>
    Private ReadOnly Property BaseList As IList(Of Component) = Nothing

    Default Friend Property Item(ByVal pIndex As Integer) As T Implements IList(Of T).Item
      Get
        Return CType(List(pIndex), T)
      End Get
      Set(value As T)
        ' The replaced item is swapped in place in the base list at the old item's position, so
        ' its ordering there is kept.
        BaseList(BaseList.IndexOf(List(pIndex))) = value
        List(pIndex) = value
      End Set
    End Property

    Friend ReadOnly Property Count As Integer Implements ICollection(Of T).Count
      Get
        Return List.Count
      End Get
    End Property

    Friend ReadOnly Property IsReadOnly As Boolean = False Implements ICollection(Of T).IsReadOnly

    Friend Sub New(ByVal pBaseList As IList(Of Component))
      BaseList = pBaseList

      AddHandler List.ContentChanged, AddressOf List_ContentChanged
      AddHandler List.ItemAdded, AddressOf List_ItemAdded
      AddHandler List.ItemRemoved, AddressOf List_ItemRemoved
    End Sub

    Friend Function IndexOf(ByVal pItem As T) As Integer Implements IList(Of T).IndexOf
      Return List.IndexOf(pItem)
    End Function

    ''' <summary>
    ''' The base list gets the new item just before the item that now follows it here. For example,
    ''' with local [A,C] and base [A,X,C], Insert(1,B) gives local [A,B,C] and base [A,X,B,C]. When
    ''' the new item is last, it is appended.
    ''' </summary>
    Friend Sub Insert(ByVal pIndex As Integer, ByVal pItem As T) Implements IList(Of T).Insert
      List.Insert(pIndex, pItem)
      If pIndex + 1 < List.Count Then
        BaseList.Insert(BaseList.IndexOf(List.Item(pIndex + 1)), pItem)
      Else
        BaseList.Add(pItem)
      End If
    End Sub

    Friend Sub RemoveAt(ByVal pIndex As Integer) Implements IList(Of T).RemoveAt
      BaseList.Remove(List.Item(pIndex))
      List.RemoveAt(pIndex)
    End Sub

    Friend Sub Add(ByVal pItem As T) Implements ICollection(Of T).Add
      List.Add(pItem)
      BaseList.Add(pItem)
    End Sub

    Friend Function AddItem(ByVal pItem As T) As T
      Add(pItem)
      Return pItem
    End Function

    Friend Sub AddItems(ByVal ParamArray pItem() As T)
      For Each CurrentItem In pItem
        Add(CurrentItem)
      Next
    End Sub

    Friend Sub Clear() Implements ICollection(Of T).Clear
      ' Only this view's items are taken out of the base list, and unrelated components stay in
      ' it.
      For Each CurrentItem In List
        BaseList.Remove(CurrentItem)
      Next

      List.Clear()
    End Sub

    Friend Function Contains(ByVal pItem As T) As Boolean Implements ICollection(Of T).Contains
      Return List.Contains(pItem)
    End Function

    Friend Function Remove(ByVal pItem As T) As Boolean Implements ICollection(Of T).Remove
      List.Remove(pItem)
      ' The result reports whether the base list contained the item, not the local list.
      Return BaseList.Remove(pItem)
    End Function

    Friend Sub CopyTo(ByVal pArray() As T, ByVal pArrayIndex As Integer) Implements ICollection(Of T).CopyTo
      List.CopyTo(pArray, pArrayIndex)
    End Sub

    ''' <summary>
    ''' Enumerates a snapshot copy, so callers can add or remove items while looping without
    ''' breaking the enumeration.
    ''' </summary>
    Private Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
      Dim Copy As New List(Of T)

      For Each CurrentItem In List
        Copy.Add(CType(CurrentItem, T))
      Next

      Return Copy.GetEnumerator
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function

    Private Sub List_ContentChanged()
      RaiseEvent ContentChanged()
    End Sub

    Private Sub List_ItemAdded(pItem As T)
      RaiseEvent ItemAdded(pItem)
    End Sub

    Private Sub List_ItemRemoved(pItem As T)
      RaiseEvent ItemRemoved(pItem)
    End Sub

  End Class

End Namespace
