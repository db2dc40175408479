Namespace Persistency.Querying

  ''' <summary>
  ''' Provides a description of an entity query condition that is based on a reference contained in the specified child entity list based on the specified operator and value.
  ''' This class to expose is public for enabling external programmers to compose complex queries.
  ''' </summary>
  Friend Class ChildEntityListQueryCondition
    Inherits EntityQueryCondition

    Friend ReadOnly Property ChildEntityListName As String = String.Empty
    Friend ReadOnly Property QueryOperator As ChildEntityListQueryOperator = ChildEntityListQueryOperator.Contains
    Friend ReadOnly Property Value As Object = Nothing

    Friend Sub New(pChildEntityListName As String, pQueryOperator As ChildEntityListQueryOperator, pValue As Object)
      Me.ChildEntityListName = pChildEntityListName
      Me.QueryOperator = pQueryOperator
      Me.Value = pValue
    End Sub

    ''' <summary>
    ''' Only Contains is supported. An unsupported operator or value type is accepted by the
    ''' constructor and throws only here, once per evaluated entity.
    ''' </summary>
    Friend Overrides Function Evaluate(pEntity As Entity) As Boolean
      Dim xChildEntityList As IEntityList = pEntity.GetChildEntityList(ChildEntityListName).Entities
      Select Case Me.QueryOperator
        Case ChildEntityListQueryOperator.Contains
          If Me.Value Is Nothing Then
            ' The cast selects the Entity overload of Contains for a Nothing value.
            Return xChildEntityList.Contains(CType(Nothing, Entity))
          ElseIf TypeOf Me.Value Is Entity Then
            Return xChildEntityList.Contains(CType(Me.Value, Entity))
          ElseIf TypeOf Me.Value Is Guid Then
            Return xChildEntityList.Contains(CType(Me.Value, Guid))
          Else
            ' Reached only for a value that is not Nothing, so GetType cannot fail here.
            Throw New Exception("The type '" & Me.Value.GetType.Name & "' cannot be queried in a child entity list.")
          End If
        Case Else
          Throw New Exception("The child entity list query operator '" & Me.QueryOperator.ToString & "' is not supported.")
      End Select
    End Function

  End Class

End Namespace
