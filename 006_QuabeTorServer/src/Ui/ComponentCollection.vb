Imports QuabeTor.Server.Collections

Namespace Ui
   ''' <summary>
   ''' This collection keeps its own items in List and mirrors each change into BaseList, a parent
   ''' list that may also hold components from elsewhere.
   ''' </summary>
   Friend Class ComponentCollection(Of T As Component)

      Implements IList(Of T)

      ''' <summary>
      ''' These three events are re-raised from List through the handlers wired in the constructor.
      ''' </summary>
      Friend Event ContentChanged()

      Friend Event ItemAdded(pItem As T)

      Friend Event ItemRemoved(pItem As T)

#Region " Private Members "

      '/// <summary>
      '/// Hold the list.
      '/// </summary>
      Private ReadOnly Property List As ObservableList(Of Component)

      '/// <summary>
      '/// Holds the base list.
      '/// </summary>
      Private ReadOnly Property BaseList As IList(Of Component)

#End Region

#Region " Implements IList "

      '/// <summary>
      '/// Gets or sets the item at the specified index.
      '/// </summary>
      '/// <param name="pIndex">The index.</param>
      '/// <returns>The item.</returns>
      Friend Default Property Item(pIndex As Integer) As T Implements IList(Of T).Item
         Get
            Return Me.List(pIndex)
         End Get
         Set(value As T)
            Me.BaseList(Me.BaseList.IndexOf(Me.List(pIndex))) = value
            Me.List(pIndex) = value
         End Set
      End Property

      '/// <summary>
      '/// Gets count.
      '/// </summary>
      '/// <returns>The count.</returns>
      Friend ReadOnly Property Count As Integer Implements ICollection(Of T).Count
         Get
            Return Me.List.Count
         End Get
      End Property

      '/// <summary>
      '/// Gets a value indicating whether this instance is read only.
      '/// </summary>
      Friend ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of T).IsReadOnly

#End Region

#Region " Create "

      '/// <summary>
      '/// Creates a new instance of ComponentCollection.
      '/// </summary>
      '/// <param name="pBaseList">The base list.</param>
      Friend Sub New(pBaseList As IList(Of Component))
         MyBase.New

         Me.List = New ObservableList(Of Component)

         ' The collection is always writable.
         Me.IsReadOnly = False

         '/// Set the base list.
         Me.BaseList = pBaseList

         '/// Handle events.
         AddHandler List.ContentChanged, AddressOf List_ContentChanged
         ' Handlers are attached only after List is created, and List is read-only afterwards, so
         ' the subscriptions last for the whole lifetime of this collection.
         AddHandler List.ItemAdded, AddressOf List_ItemAdded
         AddHandler List.ItemRemoved, AddressOf List_ItemRemoved
      End Sub

#End Region

#Region " Implements IList "

      '/// <summary>
      '/// Gets the index of the specified item.
      '/// </summary>
      '/// <param name="pItem">The item.</param>
      '/// <returns>The index.</returns>
      Friend Function IndexOf(pItem As T) As Integer Implements IList(Of T).IndexOf
         Return Me.List.IndexOf(pItem)
      End Function

      '/// <summary>
      '/// Insert the specified item at the specified index.
      '/// </summary>
      '/// <param name="pIndex">The index.</param>
      '/// <param name="pItem">The item.</param>
      Friend Sub Insert(pIndex As Integer, pItem As T) Implements IList(Of T).Insert
         Dim lBaseIndex As Integer = If(pIndex < Me.List.Count, Me.BaseList.IndexOf(Me.List(pIndex)), Me.BaseList.Count)
         Me.List.Insert(pIndex, pItem)
         Me.BaseList.Insert(lBaseIndex, pItem)
      End Sub

      '/// <summary>
      '/// Remove the specified index.
      '/// </summary>
      '/// <param name="pIndex">The index.</param>
      Friend Sub RemoveAt(pIndex As Integer) Implements IList(Of T).RemoveAt
         '/// Remove from base list.
         Me.BaseList.Remove(Me.List(pIndex))

         '/// Remove from list.
         Me.List.RemoveAt(pIndex)
      End Sub

      Friend Sub Add(pItem As T) Implements ICollection(Of T).Add
         ' The item goes to List first and is then appended to the end of BaseList.
         Me.List.Add(pItem)
         Me.BaseList.Add(pItem)
      End Sub

      ''' <summary>
      ''' Returning the argument lets a caller add a component and keep a reference to it in one
      ''' expression.
      ''' </summary>
      Friend Function AddItem(pItem As T) As T
         Me.Add(pItem)
         Return pItem
      End Function

      Friend Sub AddItems(ParamArray pItem() As T)
         For Each lItem As T In pItem
            Me.Add(lItem)
         Next
      End Sub

      Friend Sub Clear() Implements ICollection(Of T).Clear
         ' Only this collection's own items are removed from the parent, so other components in
         ' BaseList stay. This loop has to run before List.Clear, or there would be nothing left
         ' to look up.
         For Each lControl As Component In Me.List
            Me.BaseList.Remove(lControl)
         Next

         Me.List.Clear()
      End Sub

      Friend Function Contains(pItem As T) As Boolean Implements ICollection(Of T).Contains
         Return Me.List.Contains(pItem)
      End Function

      Friend Function Remove(pItem As T) As Boolean Implements ICollection(Of T).Remove
         Me.List.Remove(pItem)
         ' The return value reports the removal from BaseList, not from List.
         Return Me.BaseList.Remove(pItem)
      End Function

      Friend Sub CopyTo(pArray() As T, pArrayIndex As Integer) Implements ICollection(Of T).CopyTo
         Me.List.CopyTo(pArray, pArrayIndex)
      End Sub

      '/// <summary>
      '/// returns an enumerator.
      '/// </summary>
      '/// <returns>The enumerator.</returns>
      Private Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
         '/// Holds the list.
         Dim lControls As New List(Of T)

         '/// Add all controls.
         For Each lControl As Component In Me.List
            ' Items are copied into a snapshot, so callers may change this collection while they
            ' enumerate it.
            lControls.Add(lControl)
         Next

         '/// Return the enumerator.
         Return lControls.GetEnumerator
      End Function

      '/// <summary>
      '/// returns an enumerator.
      '/// </summary>
      '/// <returns>The enumerator.</returns>
      Private Function System_Collections_IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
         ' The non-generic enumerator uses the same snapshot.
         Return GetEnumerator()
      End Function

#End Region

#Region " Events "

      '/// <summary>
      '/// Raises when the list content was changed.
      '/// </summary>
      Private Sub List_ContentChanged()
         RaiseEvent ContentChanged()
      End Sub

      '/// <summary>
      '/// Raises when an item was added.
      '/// </summary>
      '/// <param name="pItem">The item that was added.</param>
      Private Sub List_ItemAdded(pItem As T)
         RaiseEvent ItemAdded(pItem)
      End Sub

      '/// <summary>
      '/// Raises when an item was removed.
      '/// </summary>
      '/// <param name="pItem">The item that was removed.</param>
      Private Sub List_ItemRemoved(pItem As T)
         RaiseEvent ItemRemoved(pItem)
      End Sub

#End Region

   End Class
End Namespace
