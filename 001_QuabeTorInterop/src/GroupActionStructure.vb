''' <summary>
''' A named container action with a condition expression, which has no initializer and so starts as
''' Nothing. Its exception behavior is a byte enum that defaults to DoNotHandle.
''' </summary>
Public Class GroupActionStructure
  Inherits ContainerActionStructure

  <InteropStructureProperty(False)> Public Property Name As String = String.Empty
  <InteropStructureProperty(False)> Public Property Condition As ExpressionStructure
  <InteropStructureProperty(False)> Public Property ExceptionBehavior As GroupActionExceptionBehavior = GroupActionExceptionBehavior.DoNotHandle

  Public Enum GroupActionExceptionBehavior As Byte
    DoNotHandle = 0
    CancelGroup = 1
    ContinueWithNextAction = 2
  End Enum

End Class
