' Keeps an ordered list of its own components and mirrors every add, insert, replace and remove
' into a shared base list, which may also hold other components. Several collections can thus each
' own a slice of one underlying list. Change events come from the private ObservableList and are
' re-raised as this collection's own.
Imports QuabeTor.Server.Collections

Namespace Ui
  Friend Class ComponentCollection(Of T As Component)
    Implements IList(Of T)

#Region "Events"
    Friend Event ContentChanged()
    Friend Event ItemAdded(pItem As T)
    Friend Event ItemRemoved(pItem As T)
#End Region

#Region "Private Properties"
    Private ReadOnly Property List As New ObservableList(Of Component)
    ''' <summary>
    ''' This shared list is assigned in the constructor and kept as the given reference. Components
    ''' already in it are not added to List.
    ''' </summary>
    Private ReadOnly Property BaseList As IList(Of Component) = Nothing
#End Region

#Region "Implemented Properties"
    Friend Property Item(pIndex As Integer) As T Implements IList(Of T).Item
      Get
        Return CType(List.Item(pIndex), T)
      End Get
      Set
        ' The replaced item's position in BaseList is looked up before List changes, so the new
        ' item takes the old one's place in both lists.
        BaseList(BaseList.IndexOf(List.Item(pIndex))) = value
        List.Item(pIndex) = value
      End Set
    End Property

    Friend ReadOnly Property Count As Integer Implements ICollection(Of T).Count
      Get
        Return List.Count
      End Get
    End Property

    ''' <summary>
    ''' Always False; the collection accepts every mutation.
    ''' </summary>
    Friend ReadOnly Property IsReadOnly As Boolean = False Implements ICollection(Of T).IsReadOnly
#End Region

#Region "Constructors"
    Friend Sub New(pBaseList As IList(Of Component))
      MyBase.New()

      _BaseList = pBaseList

      AddHandler List.ContentChanged, AddressOf List_ContentChanged
      AddHandler List.ItemAdded, AddressOf List_ItemAdded
      AddHandler List.ItemRemoved, AddressOf List_ItemRemoved
    End Sub
#End Region

#Region "Implemented Methods"
    Friend Function IndexOf(pItem As T) As Integer Implements IList(Of T).IndexOf
      Return List.IndexOf(pItem)
    End Function

    Friend Sub Insert(pIndex As Integer, pItem As T) Implements IList(Of T).Insert
      ' The base index is taken before List changes: it is the base position of the item now at
      ' pIndex, so the new item lands just before it. With List [A,C] and Base [X,A,Y,C],
      ' Insert(1,B) gives index 3 and Base [X,A,Y,B,C]. When pIndex equals Count, the item is
      ' appended to BaseList.
      Dim lBaseIndex As Integer = If(pIndex < List.Count, BaseList.IndexOf(List(pIndex)), BaseList.Count)
      List.Insert(pIndex, pItem)
      BaseList.Insert(lBaseIndex, pItem)
    End Sub

    Friend Sub RemoveAt(pIndex As Integer) Implements IList(Of T).RemoveAt
      ' BaseList is updated first because List(pIndex) must still hold the item to be removed.
      BaseList.Remove(List(pIndex))
      List.RemoveAt(pIndex)
    End Sub

    Friend Sub Add(pItem As T) Implements ICollection(Of T).Add
      List.Add(pItem)
      BaseList.Add(pItem)
    End Sub

    ''' <summary>
    ''' Returns the added item so callers can configure it inline.
    ''' </summary>
    Friend Function AddItem(pItem As T) As T
      Add(pItem)

      Return pItem
    End Function

    Friend Sub AddItems(ParamArray pItem As T())
      For Each lItem In pItem
        Add(lItem)
      Next
    End Sub

    Friend Sub Clear() Implements ICollection(Of T).Clear
      ' Only this collection's own components leave BaseList; other entries stay where they are.
      For Each lComponent In List
        BaseList.Remove(lComponent)
      Next

      List.Clear()
    End Sub

    Friend Function Contains(pItem As T) As Boolean Implements ICollection(Of T).Contains
      Return List.Contains(pItem)
    End Function

    Friend Function Remove(pItem As T) As Boolean Implements ICollection(Of T).Remove
      List.Remove(pItem)
      ' The result reflects removal from BaseList, not from List.
      Return BaseList.Remove(pItem)
    End Function

    Friend Sub CopyTo(pArray() As T, pArrayIndex As Integer) Implements ICollection(Of T).CopyTo
      List.CopyTo(pArray, pArrayIndex)
    End Sub

    Private Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
      ' Enumerates a copy, so changing the collection during a For Each does not affect the loop.
      Dim lArray As New List(Of T)

      For Each lComponent In List
        lArray.Add(lComponent)
      Next

      Return lArray.GetEnumerator()
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return GetEnumerator()
    End Function
#End Region

#Region "Private Event Handlers"
    ''' <summary>
    ''' Re-raises the ObservableList notifications so listeners subscribe to this collection instead
    ''' of its private list.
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
