Namespace Ui
Friend Interface ITreeNodeContainer

#Region "Properties"

    ReadOnly Property ParentContainer As ITreeNodeContainer

#End Region

#Region "Methods"

    Sub NotifyContentChanged()

#End Region

End Interface
End Namespace
