Namespace Execution

  ''' <summary>
  ''' Names the action hierarchies in which an action type may be used (see ActionModel).
  ''' </summary>
  <AttributeUsage(AttributeTargets.Class, Inherited:=True, AllowMultiple:=False)>
  Public Class ActionAttribute
    Inherits Attribute

    Friend ReadOnly Property HierarchyTypes As ActionHierarchyType()

    Public Sub New(ParamArray pHierarchyTypes() As ActionHierarchyType)
      Me.HierarchyTypes = pHierarchyTypes
    End Sub

  End Class

End Namespace
