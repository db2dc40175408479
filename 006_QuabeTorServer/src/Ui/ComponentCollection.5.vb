' Presents a typed, ordered subset of a shared Component list. The collection keeps its own items
' in an ObservableList and mirrors each add, insert, replace, remove and clear into the base list
' given to the constructor. Base positions are found by looking up the items themselves, so the
' subset keeps its relative order inside the base list alongside components it does not own.
' Events of the inner list are raised again to this collection's subscribers.
Imports QuabeTor.Server.Collections

Namespace Ui
  Friend Class ComponentCollection(Of T As Component)
    Implements IList(Of T)

    Friend Event ContentChanged()
    Friend Event ItemAdded(ByVal pItem As T)
    Friend Event ItemRemoved(ByVal pItem As T)

    Private ReadOnly Property List As New ObservableList(Of Component)

    Private ReadOnly Property BaseList As IList(Of Component) = Nothing

    Friend Default Property Item(pIndex As Integer) As T Implements IList(Of T).Item
      Get
        Return List(pIndex)
      End Get
      Set(value As T)
        ' The new item takes the base position of the item it replaces; this lookup must run
        ' before List changes.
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

    Friend Overloads Function IndexOf(ByVal pItem As T) As Integer Implements IList(Of T).IndexOf
      Return List.IndexOf(pItem)
    End Function

    Friend Overloads Sub Insert(ByVal pIndex As Integer, ByVal pItem As T) Implements IList(Of T).Insert
      ' The base position is taken before List.Insert, which would shift the item at pIndex.
      ' Example: with base [A,X,B] and items [A,B], Insert(1,C) finds B at base index 2, giving
      ' base [A,X,C,B] and items [A,C,B]. Inserting at Count appends to the end of the base list.
      Dim lBaseIndex As Integer = If(pIndex < List.Count, BaseList.IndexOf(List(pIndex)), BaseList.Count)
      List.Insert(pIndex, pItem)
      BaseList.Insert(lBaseIndex, pItem)
    End Sub

    Friend Overloads Sub RemoveAt(ByVal pIndex As Integer) Implements IList(Of T).RemoveAt
      ' The base entry is removed first, while List(pIndex) still names the item.
      BaseList.Remove(List(pIndex))
      List.RemoveAt(pIndex)
    End Sub

    Friend Overloads Sub Add(ByVal pItem As T) Implements ICollection(Of T).Add
      List.Add(pItem)
      BaseList.Add(pItem)
    End Sub

    Friend Function AddItem(ByVal pItem As T) As T
      Add(pItem)
      Return pItem
    End Function

    Friend Sub AddItems(ParamArray pItem() As T)
      For Each lCurrentItem As T In pItem
        Add(lCurrentItem)
      Next
    End Sub

    Friend Overloads Sub Clear() Implements ICollection(Of T).Clear
      ' Only this collection's items leave the base list; other components in it stay.
      For Each lCurrentItem As Component In List
        BaseList.Remove(lCurrentItem)
      Next

      List.Clear()
    End Sub

    Friend Overloads Function Contains(ByVal pItem As T) As Boolean Implements ICollection(Of T).Contains
      Return List.Contains(pItem)
    End Function

    Friend Overloads Function Remove(ByVal pItem As T) As Boolean Implements ICollection(Of T).Remove
      List.Remove(pItem)
      ' The returned value reports removal from the base list only.
      Return BaseList.Remove(pItem)
    End Function

    Friend Overloads Sub CopyTo(ByVal pArray() As T, ByVal pArrayIndex As Integer) Implements ICollection(Of T).CopyTo
      List.CopyTo(pArray, pArrayIndex)
    End Sub

    Private Function GetEnumerator1() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
      ' Enumerates a copy, so changing the collection inside a For Each does not disturb the loop.
      Dim lTemp As New List(Of T)

      For Each lCurrentItem As Component In List
        lTemp.Add(lCurrentItem)
      Next

      Return lTemp.GetEnumerator
    End Function

    Private Function GetEnumerator2() As IEnumerator Implements IEnumerable.GetEnumerator
      Return GetEnumerator1()
    End Function

    Private Sub List_ContentChanged()
      RaiseEvent ContentChanged()
    End Sub

    Private Sub List_ItemAdded(ByVal pItem As T)
      RaiseEvent ItemAdded(pItem)
    End Sub

    Private Sub List_ItemRemoved(ByVal pItem As T)
      RaiseEvent ItemRemoved(pItem)
    End Sub
  End Class
End Namespace
