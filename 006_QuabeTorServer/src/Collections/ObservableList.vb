' Wraps a private List and raises events after each change: ItemAdded or ItemRemoved for each
' affected item, then ContentChanged. The bulk helpers (AddItems, AddRange, ReplaceAll,
' AddReplacement and RemoveOf) work through Add, Remove and Clear one item at a time. A handler
' therefore gets ContentChanged once per item rather than once per call, except from Clear, which
' raises it once. Reads go straight to the inner list without copying.
Imports System.Collections.Generic

Namespace Collections
    Friend Class ObservableList(Of T)
        Implements IList(Of T)

#Region "Events"

        Public Event ContentChanged()
        Public Event ItemAdded(ByVal pItem As T)
        Public Event ItemRemoved(ByVal pItem As T)

#End Region

#Region "Fields"

        Private _List As New List(Of T)
        Private _IsReadOnly As Boolean = False

#End Region

#Region "Properties"
        Private ReadOnly Property List As List(Of T)
            Get
                Return _List
            End Get
        End Property

        Default Public Property Item(ByVal pIndex As Integer) As T Implements IList(Of T).Item
            Get
                Return List.Item(pIndex)
            End Get
            Set(ByVal value As T)
                ' Reading the old item first makes an out-of-range index throw before the write
                ' and before any event is raised.
                Dim mOldItem As T = List.Item(pIndex)
                List.Item(pIndex) = value

                ' A replacement is reported as a removal followed by an addition, so handlers that
                ' track membership need no separate replace case.
                RaiseEvent ItemRemoved(mOldItem)
                RaiseEvent ItemAdded(value)
                RaiseEvent ContentChanged()
            End Set
        End Property

        Public ReadOnly Property Count As Integer Implements ICollection(Of T).Count
            Get
                Return List.Count
            End Get
        End Property

        Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of T).IsReadOnly
            Get
                Return _IsReadOnly
            End Get
        End Property

#End Region

#Region "Methods"

        Public Function IndexOf(ByVal pItem As T) As Integer Implements IList(Of T).IndexOf
            Return List.IndexOf(pItem)
        End Function

        Public Sub Insert(ByVal pIndex As Integer, ByVal pItem As T) Implements IList(Of T).Insert
            List.Insert(pIndex, pItem)

            ' The events follow the insert, so handlers already find the item at pIndex.
            RaiseEvent ItemAdded(pItem)
            RaiseEvent ContentChanged()
        End Sub

        Public Sub RemoveAt(ByVal pIndex As Integer) Implements IList(Of T).RemoveAt
            ' Raises the same ItemRemoved and ContentChanged events as Remove. An index
            ' out of range throws before any event.
            Dim mItem As T = List.Item(pIndex)
            List.RemoveAt(pIndex)

            RaiseEvent ItemRemoved(mItem)
            RaiseEvent ContentChanged()
        End Sub

        Public Sub Add(ByVal pItem As T) Implements ICollection(Of T).Add
            List.Add(pItem)

            RaiseEvent ItemAdded(pItem)
            RaiseEvent ContentChanged()
        End Sub

        Public Sub AddItems(ByVal ParamArray pItems() As T)
            For Each mItem In pItems
                Me.Add(mItem)
            Next
        End Sub

        Public Sub ReplaceAll(ByVal pItems As Generic.IEnumerable(Of T))
            ' Example: replacing two items with three raises two ItemRemoved and one
            ' ContentChanged from Clear, then three ItemAdded events, each followed by
            ' ContentChanged.
            Me.Clear()
            Me.AddRange(pItems)
        End Sub

        Public Sub AddReplacement(Of TRemoveItem)(ByVal ParamArray pItems() As T)
            ' Iterates a copy because Remove changes the inner list, and enumerating that list
            ' directly would then throw.
            For Each mItem In Me.ToList
                If TypeOf (mItem) Is TRemoveItem Then Me.Remove(mItem)
            Next
            ' The new items are added after the removal pass, so they are kept even when they are
            ' of type TRemoveItem.
            Me.AddRange(pItems)
        End Sub

        Public Sub AddRange(ByVal pItems As Generic.IEnumerable(Of T))
            For Each mItem In pItems
                Me.Add(mItem)
            Next
        End Sub

        Public Sub Clear() Implements ICollection(Of T).Clear
            ' The copy keeps the removed items for the ItemRemoved events raised after the list is
            ' emptied; on an empty list only ContentChanged is raised.
            Dim mItems() As T = Me.ToArray() 'copy
            List.Clear()

            For Each mItem In mItems
                RaiseEvent ItemRemoved(mItem)
            Next

            RaiseEvent ContentChanged()
        End Sub

        Public Function Contains(ByVal pItem As T) As Boolean Implements ICollection(Of T).Contains
            Return List.Contains(pItem)
        End Function

        Public Function Remove(ByVal pItem As T) As Boolean Implements ICollection(Of T).Remove
            ' Only the first equal item is removed, and no event is raised when nothing matches.
            If List.Remove(pItem) Then
                RaiseEvent ItemRemoved(pItem)
                RaiseEvent ContentChanged()
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Uses a copy for the same reason as AddReplacement; the constraint limits TRemove to T
        ''' and types derived from it.
        ''' </summary>
        Public Sub RemoveOf(Of TRemove As T)()
            For Each mItem In Me.ToList
                If TypeOf (mItem) Is TRemove Then Me.Remove(mItem)
            Next
        End Sub

        Public Sub CopyTo(ByVal pArray() As T, ByVal pArrayIndex As Integer) Implements ICollection(Of T).CopyTo
            List.CopyTo(pArray, pArrayIndex)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            ' Returns the live List enumerator, so adding or removing during enumeration,
            ' including from an event handler, makes the next MoveNext throw.
            Return List.GetEnumerator
        End Function

        Public Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

#End Region

    End Class
End Namespace
