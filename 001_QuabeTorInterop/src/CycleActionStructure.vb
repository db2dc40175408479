''' <summary>
''' A container action set up with a datasource field, a value selector and a sort order. It also
''' has a flag for filtering to the current cycle value, a value name and an exception behavior.
''' </summary>
Public Class CycleActionStructure
  Inherits ContainerActionStructure

  <InteropStructureProperty(False)>
  Public Property DatasourceField As DatasourceFieldReferenceStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property Selector As DatasourceFieldValueSelector = DatasourceFieldValueSelector.All

  ''' <summary>
  ''' Written as Interop.SortOrder because a bare SortOrder inside this class would bind to the
  ''' property of the same name.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property SortOrder As SortOrder = Interop.SortOrder.None

  <InteropStructureProperty(False)>
  Public Property AutomaticallyFilterToCycleValue As Boolean = False

  <InteropStructureProperty(False)>
  Public Property ValueName As String = String.Empty


  ''' <summary>
  ''' Defaults to DoNotHandle, value 0.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property ExceptionBehavior As CycleActionExceptionBehavior = CycleActionExceptionBehavior.DoNotHandle

  ''' <summary>
  ''' Byte-backed with explicit values 0 to 3, so reordering the members leaves their numbers
  ''' unchanged.
  ''' </summary>
  Public Enum CycleActionExceptionBehavior As Byte
    DoNotHandle = 0
    CancelCycle = 1
    ContinueWithNextAction = 2
    ContinueWithNextCycleValue = 3
  End Enum
End Class
