' Holds the child nodes of one ITreeNodeContainer in insertion order. Add makes that container the
' node's parent, and Remove detaches the node. Each Add, Remove and Clear notifies the owner; when
' the owner is a TreeNode, it forwards the change up to its own parent.
Imports System.Collections
Imports System.Collections.Generic

Namespace Ui
    Friend Class TreeNodeCollection
        Implements IEnumerable(Of TreeNode)

        Friend Sub New(pOwner As ITreeNodeContainer)
            _Owner = pOwner
        End Sub

        Private _Owner As ITreeNodeContainer = Nothing
        Private ReadOnly Property Owner As ITreeNodeContainer
            Get
                Return _Owner
            End Get
        End Property

        Private _Nodes As New List(Of TreeNode)
        Private ReadOnly Property Nodes As List(Of TreeNode)
            Get
                Return _Nodes
            End Get
        End Property

        Friend Sub Clear()
            Nodes.Clear()
            Owner.NotifyContentChanged()
        End Sub

        Friend Sub Add(pNode As TreeNode)
            pNode.SetParentContainer(Owner)
            Nodes.Add(pNode)
            Owner.NotifyContentChanged()
        End Sub

        Friend Sub Remove(pNode As TreeNode)
            ' Removing a node that is not in the list still detaches it and still notifies the
            ' owner.
            pNode.SetParentContainer(Nothing)
            Nodes.Remove(pNode)
            Owner.NotifyContentChanged()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' Enumerates the underlying List, so changing the collection during a For Each throws
            ' InvalidOperationException.
            Return Nodes.GetEnumerator
        End Function

        Private Function CollectionGetEnumerator() As IEnumerator(Of TreeNode) Implements IEnumerable(Of TreeNode).GetEnumerator
            Return Nodes.GetEnumerator
        End Function
    End Class
End Namespace
