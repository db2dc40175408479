' Describes a query condition that tests a named child entity list of the read entity type against
' a value with an operator, and that fails validation for any list not marked as indexed.
Imports QuabeTor.Server.Persistency.EntityModel

Namespace Persistency
Friend Class ChildEntityListQueryCondition
   Inherits EntityQueryCondition

   Friend ReadOnly Property ChildEntityListName As String = String.Empty

   Friend ReadOnly Property QueryOperator As ChildEntityListQueryOperator = ChildEntityListQueryOperator.Contains

   Friend ReadOnly Property Value As Object = Nothing

   Friend Sub New(pChildEntityListName As String, pQueryOperator As ChildEntityListQueryOperator, pValue As Object)
      _ChildEntityListName = pChildEntityListName
      _QueryOperator = pQueryOperator
      _Value = pValue
   End Sub

   ''' <summary>
   ''' Throws when the named list lacks the Indexed feature, so an unindexed list is rejected before
   ''' the query runs.
   ''' </summary>
   Friend Overrides Sub Validate(pReadEntityType As Type)
      If Not EntityModel.GetChildEntityListField(pReadEntityType, ChildEntityListName).HasFeature(ChildEntityListFeature.Indexed) Then
         Throw New Exception("The child entity list '" & ChildEntityListName & "' of entity type '" & pReadEntityType.Name & "' cannot be queried because it is not indexed.")
      End If
   End Sub
End Class
End Namespace
