' A typed IList(Of T) view over a shared IList(Of Component) that tracks its own items in an
' ObservableList and mirrors every add, insert, replace and remove into the shared base list. The
' base list can also hold components that this view does not own, so Clear and Remove affect only
' this view's items. The constructor subscribes to the observable list's events once, and the
' private handlers re-raise them as this class's own events.
Imports System.Collections.Generic
Imports QuabeTor.Server.Collections

Namespace Ui
''' <summary>
''' Because T is constrained to Component, each item can be widened and stored in the base list.
''' </summary>
Friend Class ComponentCollection(Of T As Component)
  Implements IList(Of T)

#Region "Construction"
  ''' <summary>
  ''' The base list is kept by reference and is not read here, so the view starts empty even if the
  ''' base list already has items.
  ''' </summary>
  Friend Sub New(pBaseList As IList(Of Component))
    MyBase.New()

    _BaseList = pBaseList

    AddHandler List.ContentChanged, AddressOf List_ContentChanged
    AddHandler List.ItemAdded, AddressOf List_ItemAdded
    AddHandler List.ItemRemoved, AddressOf List_ItemRemoved
  End Sub
#End Region

#Region "Events"
  Friend Event ContentChanged()
  Friend Event ItemAdded(pItem As T)
  Friend Event ItemRemoved(pItem As T)
#End Region

#Region "Content"

#Region "ItemList"
  ''' <summary>
  ''' This holds only the items added through this collection, in this collection's order.
  ''' </summary>
  Private ReadOnly Property List As New ObservableList(Of Component)
  Private ReadOnly Property BaseList As IList(Of Component) = Nothing

  Default Friend Property Item(pIndex As Integer) As T Implements IList(Of T).Item
    Get
      Return CType(List(pIndex), T)
    End Get

    Set(value As T)
      ' The base position is looked up before the local slot is overwritten, because the old item
      ' cannot be found afterwards. If the old item is not in the base list, the new one is
      ' appended instead.
      Dim lBaseIndex As Integer = BaseList.IndexOf(List(pIndex))
      List.Item(pIndex) = value
      If lBaseIndex >= 0 Then
        BaseList(lBaseIndex) = CType(value, Component)
      Else
        BaseList.Add(CType(value, Component))
      End If
    End Set
  End Property
#End Region

#Region "ItemQuery"
  Friend ReadOnly Property Count As Integer Implements ICollection(Of T).Count
    Get
      Return List.Count
    End Get
  End Property
#End Region

#Region "ItemModification"
  Friend ReadOnly Property IsReadOnly As Boolean = False Implements ICollection(Of T).IsReadOnly

  Friend Sub Insert(pIndex As Integer, pItem As T) Implements IList(Of T).Insert
    List.Insert(pIndex, CType(pItem, Component))
    ' Suppose List was [a, b] and Insert(0, x) makes it [x, a, b]. Since 1 < 3, x is inserted in
    ' the base list just before a. Inserting at the end takes the Add branch instead.
    If pIndex + 1 < List.Count Then
      BaseList.Insert(BaseList.IndexOf(List(pIndex + 1)), CType(pItem, Component))
    Else
      BaseList.Add(CType(pItem, Component))
    End If
  End Sub

  Friend Sub RemoveAt(pIndex As Integer) Implements IList(Of T).RemoveAt
    ' The base list is updated first, while List(pIndex) still identifies the item.
    BaseList.Remove(List(pIndex))
    List.RemoveAt(pIndex)
  End Sub

  Friend Sub Add(pItem As T) Implements ICollection(Of T).Add
    List.Add(CType(pItem, Component))
    BaseList.Add(CType(pItem, Component))
  End Sub

  ''' <summary>
  ''' Returns the same item, so it can be created and added in one expression.
  ''' </summary>
  Friend Function AddItem(pItem As T) As T
    Call Add(pItem)

    Return pItem
  End Function

  Friend Sub AddItems(ParamArray pItem As T())
    For Each lItem In pItem
      Call Add(lItem)
    Next
  End Sub

  ''' <summary>
  ''' Only this view's items are removed from the base list, and other base entries stay.
  ''' </summary>
  Friend Sub Clear() Implements ICollection(Of T).Clear
    For Each lItem In List
      BaseList.Remove(lItem)
    Next
    List.Clear()
  End Sub
#End Region

#Region "ItemTest"
  Friend Function IndexOf(pItem As T) As Integer Implements IList(Of T).IndexOf
    Return List.IndexOf(CType(pItem, Component))
  End Function

  Friend Function Contains(pItem As T) As Boolean Implements ICollection(Of T).Contains
    Return List.Contains(CType(pItem, Component))
  End Function

  ''' <summary>
  ''' The result reports only whether the base list contained the item.
  ''' </summary>
  Friend Function Remove(pItem As T) As Boolean Implements ICollection(Of T).Remove
    Call List.Remove(CType(pItem, Component))

    Return BaseList.Remove(CType(pItem, Component))
  End Function
#End Region

#Region "ItemCopy"
  ''' <summary>
  ''' Array covariance lets the caller's T array be passed as Component(), so the list writes into
  ''' it directly.
  ''' </summary>
  Friend Sub CopyTo(pArray() As T, pArrayIndex As Integer) Implements ICollection(Of T).CopyTo
    Call List.CopyTo(CType(pArray, Component()), pArrayIndex)
  End Sub

  ''' <summary>
  ''' Each item is cast to T and copied into a snapshot, so changing the collection during
  ''' enumeration does not disturb it.
  ''' </summary>
  Private Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
    Dim lList As New List(Of T)

    For Each lItem In List
      lList.Add(CType(lItem, T))
    Next

    Return lList.GetEnumerator
  End Function

  Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
    Return GetEnumerator()
  End Function
#End Region

#End Region

#Region "EventHandlers"
  ''' <summary>
  ''' These forwarding handlers let subscribers react to changes without access to the private inner
  ''' list.
  ''' </summary>
  Private Sub List_ContentChanged()
    RaiseEvent ContentChanged()
  End Sub

  Private Sub List_ItemAdded(pItem As T)
    RaiseEvent ItemAdded(pItem)
  End Sub

  Private Sub List_ItemRemoved(pItem As T)
    RaiseEvent ItemRemoved(pItem)
  End Sub
#End Region

End Class
End Namespace
