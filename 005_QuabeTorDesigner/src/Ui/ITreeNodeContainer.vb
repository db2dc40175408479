' Contract for a tree element that owns a TreeNodeCollection, links to its parent container and
' can be told its content changed.
Namespace Ui
Friend Interface ITreeNodeContainer

#Region "Properties"

    ReadOnly Property ParentContainer As ITreeNodeContainer
    ReadOnly Property Nodes As TreeNodeCollection

#End Region

#Region "Methods"

    Sub NotifyContentChanged()

#End Region

End Interface
End Namespace
