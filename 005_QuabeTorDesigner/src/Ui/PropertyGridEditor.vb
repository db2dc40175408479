' Base for single property editors: RaiseValueCommitted fires ValueCommitted unless the grid
' suppresses commits, and subclasses override the two empty hooks.
Namespace Ui
Friend Class PropertyGridEditor
  Inherits PropertyGridComponent

  Friend Event ValueCommitted(pEditor As PropertyGridEditor)

  Friend Overridable Sub LoadSupportingData()
  End Sub

  Protected Sub RaiseValueCommitted()
    If Grid IsNot Nothing AndAlso Grid.SuppressValueCommits Then Return

    RaiseEvent ValueCommitted(Me)
  End Sub

  Friend Overridable Sub UpdateUi()
  End Sub
End Class
End Namespace
