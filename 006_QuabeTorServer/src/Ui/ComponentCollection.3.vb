' Keeps a typed subset of a shared list of Components in its own order and mirrors every add,
' insert, replace and remove into that shared base list, which may also hold other components.
' Indexes passed in refer to this collection's own list, and matching base positions are found by
' looking up items with IndexOf. The inner list's ContentChanged, ItemAdded and ItemRemoved events
' are raised again as this collection's own events.
Namespace Ui
    Friend Class ComponentCollection(Of T As Component)
        Implements IList(Of T)

#Region "Properties"
        ''' <summary>
        ''' Holds only this collection's items, in this collection's order; the base list can hold
        ''' more.
        ''' </summary>
        Private _List As New Collections.ObservableList(Of Component)

        Private ReadOnly Property List As Collections.ObservableList(Of Component)
            Get
                Return _List
            End Get
        End Property

        Private _BaseList As IList(Of Component) = Nothing

        Private ReadOnly Property BaseList As IList(Of Component)
            Get
                Return _BaseList
            End Get
        End Property

        Friend Property Item(pIndex As Integer) As T Implements IList(Of T).Item
            Get
                Return List(pIndex)
            End Get
            Set(value As T)
                ' The old item's base position must be looked up before the next line overwrites
                ' it, or IndexOf would search for the new value; replacing in place keeps the base
                ' order.
                BaseList(BaseList.IndexOf(List(pIndex))) = value
                List(pIndex) = value
            End Set
        End Property

        Friend ReadOnly Property Count As Integer Implements ICollection(Of T).Count
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>
        ''' Nothing in this class sets it, so IsReadOnly reports False.
        ''' </summary>
        Private _IsReadOnly As Boolean = False

        Friend ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of T).IsReadOnly
            Get
                Return _IsReadOnly
            End Get
        End Property
#End Region

#Region "Constructors"
        Friend Sub New(ByVal pBaseList As IList(Of Component))
            _BaseList = pBaseList

            AddHandler List.ContentChanged, AddressOf Me.List_ContentChanged
            AddHandler List.ItemAdded, AddressOf Me.List_ItemAdded
            AddHandler List.ItemRemoved, AddressOf Me.List_ItemRemoved
        End Sub
#End Region

#Region "Methods"
        Friend Function IndexOf(pItem As T) As Integer Implements IList(Of T).IndexOf
            Return List.IndexOf(pItem)
        End Function

        Friend Sub Insert(pIndex As Integer, pItem As T) Implements IList(Of T).Insert
            ' Computed before List.Insert shifts items. Example: own [A,C], base [A,B,C];
            ' Insert(1,X) finds C at base index 2, giving base [A,B,X,C]; pIndex equal to Count
            ' appends to the base.
            Dim baseIndex As Integer = If(pIndex < List.Count, BaseList.IndexOf(List(pIndex)), BaseList.Count)
            List.Insert(pIndex, pItem)
            BaseList.Insert(baseIndex, pItem)
        End Sub

        Friend Sub RemoveAt(pIndex As Integer) Implements IList(Of T).RemoveAt
            ' Removes by value first, while List(pIndex) still names the item.
            BaseList.Remove(List(pIndex))
            List.RemoveAt(pIndex)
        End Sub

        Friend Sub Add(pItem As T) Implements ICollection(Of T).Add
            List.Add(pItem)
            BaseList.Add(pItem)
        End Sub

        ''' <summary>
        ''' Returns its argument so an item can be created, added and kept in one expression.
        ''' </summary>
        Friend Function AddItem(pItem As T) As T
            Add(pItem)
            Return pItem
        End Function

        Friend Sub AddItems(ParamArray pItem As T())
            For Each item As T In pItem
                Add(item)
            Next
        End Sub

        Friend Sub Clear() Implements ICollection(Of T).Clear
            ' Only this collection's items leave the base list; other components stay. List is
            ' cleared afterwards, so it isn't changed during the loop.
            For Each item As Component In List
                BaseList.Remove(item)
            Next

            List.Clear()
        End Sub

        Friend Function Contains(pItem As T) As Boolean Implements ICollection(Of T).Contains
            Return List.Contains(pItem)
        End Function

        Friend Function Remove(pItem As T) As Boolean Implements ICollection(Of T).Remove
            List.Remove(pItem)
            ' The result reflects only the removal from the base list.
            Return BaseList.Remove(pItem)
        End Function

        Friend Sub CopyTo(pArray() As T, pArrayIndex As Integer) Implements ICollection(Of T).CopyTo
            List.CopyTo(pArray, pArrayIndex)
        End Sub

        Private Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            ' Enumerates a copy, so changes made during a For Each don't affect the loop.
            Dim arr As New List(Of T)()

            For Each item As Component In List
                arr.Add(item)
            Next

            Return arr.GetEnumerator()
        End Function

        Private Function GetEnumeratorInternalListIEnumerable() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Private Sub List_ContentChanged()
            RaiseEvent ContentChanged()
        End Sub
#End Region

#Region "Events"
        Friend Event ContentChanged()

        Private Sub List_ItemAdded(pItem As T)
            RaiseEvent ItemAdded(pItem)
        End Sub

        Friend Event ItemAdded(pItem As T)

        Private Sub List_ItemRemoved(pItem As T)
            RaiseEvent ItemRemoved(pItem)
        End Sub

        Friend Event ItemRemoved(pItem As T)
#End Region
    End Class
End Namespace
