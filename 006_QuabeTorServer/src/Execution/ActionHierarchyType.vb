Namespace Execution
''' <summary>
''' PreparationActionHierarchy is 0, so an unset value selects the preparation tree. Contexts in
''' that tree lack DataReturnValue and MultipleDataReturnValue; choose FullActionHierarchy when
''' those are needed.
''' </summary>
Public Enum ActionHierarchyType As Byte

#Region "Values"

  ''' <summary>
  ''' Creates preparation action tree - only actions that are instantiated before the execution engine
  ''' is run will be put in the hierarchy. Execution context objects from those actions will not have data
  ''' returned from their process methods inside the "DataReturnValue" and "MultipleDataReturnValue" properties.
  ''' </summary>
  ''' <remarks></remarks>
  PreparationActionHierarchy

  ''' <summary>
  ''' Creates patch action tree - all actions even dynamic actions added during execution will be put into
  ''' this tree. Execution context objects from those actions will have data returned from their process methods
  ''' inside the "DataReturnValue" and "MultipleDataReturnValue" properties.
  ''' </summary>
  ''' <remarks></remarks>
  FullActionHierarchy

#End Region

End Enum
End Namespace
