' Keeps the action hierarchy being edited and its parent action in the current UI session under
' the keys "ActionHierarchy" and "ParentAction", so later requests in the same session can read
' them back through the getters.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Execution

Namespace Services.Management
  Friend Class ManagementServiceContext
    Friend Shared Function GetCurrentActionHierarchy() As ActionHierarchy
      Return UiServiceRequestContext.Session.GetCustomProperty(Of ActionHierarchy)("ActionHierarchy")
    End Function

    Friend Shared Function GetCurrentParentAction() As Persistency.Entities.Action
      Return UiServiceRequestContext.Session.GetCustomProperty(Of Persistency.Entities.Action)("ParentAction")
    End Function

    ''' <summary>
    ''' Clears both session entries by storing Nothing under each key.
    ''' </summary>
    Friend Shared Sub RemoveActionHierarchyProperties()
      SetActionHierarchyProperties(Nothing, Nothing)
    End Sub

    Friend Shared Sub SetActionHierarchyProperties(pHierarchy As ActionHierarchy, pParentAction As Persistency.Entities.Action)
      UiServiceRequestContext.Session("ActionHierarchy") = pHierarchy
      UiServiceRequestContext.Session("ParentAction") = pParentAction
    End Sub
  End Class
End Namespace
