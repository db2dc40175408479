' Takes a view-state text value, and a selection given by its start and end index.
Namespace Ui
Friend Interface IViewStateComponent
  Sub SetViewStateValue(ByVal pValue As String)
  Sub SetViewStateSelection(ByVal pStartIndex As Integer, ByVal pEndIndex As Integer)
End Interface
End Namespace
