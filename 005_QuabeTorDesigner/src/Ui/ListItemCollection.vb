' Keeps the ListItem children of one List in insertion order. Add gives each item that List as its
' parent, and Remove detaches the item. Every Add, Remove and Clear then calls the owner's
' NotifyContentChanged, so the owner always learns of new contents.
Imports System.Collections
Imports System.Collections.Generic

Namespace Ui
    Friend Class ListItemCollection
        Implements IEnumerable(Of ListItem)

        Friend Sub New(pOwner As List)
            _Owner = pOwner
        End Sub

        Private _Owner As List = Nothing
        Private ReadOnly Property Owner As List
            Get
                Return _Owner
            End Get
        End Property

        Private _Items As New List(Of ListItem)
        Private ReadOnly Property Items As List(Of ListItem)
            Get
                Return _Items
            End Get
        End Property

        Friend Sub Clear()
            Items.Clear()
            Owner.NotifyContentChanged()
        End Sub

        Friend Sub Add(pItem As ListItem)
            ' The parent is set before the item is stored and before the owner is notified, so the
            ' owner only sees attached items; adding the same item twice stores it twice.
            pItem.SetParent(Owner)
            Items.Add(pItem)
            Owner.NotifyContentChanged()
        End Sub

        Friend Sub Remove(pItem As ListItem)
            pItem.SetParent(Nothing)
            ' An item that is not in the list is still detached and the owner is still notified;
            ' List.Remove just returns False.
            Items.Remove(pItem)
            Owner.NotifyContentChanged()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Private Function CollectionGetEnumerator() As IEnumerator(Of ListItem) Implements IEnumerable(Of ListItem).GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class
End Namespace
