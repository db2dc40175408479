Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Querying

Namespace Persistency.Querying

  Friend Class EntityPropertyQueryCondition
    Inherits EntityQueryCondition

#Region "Construction and Destruction"
    ''' <summary>
    ''' The value is stored as given. Its type is not checked against the property or the operator.
    ''' </summary>
    Friend Sub New(pPropertyName As String,
                   pQueryOperator As EntityPropertyQueryOperator,
                   pValue As Object)
      MyBase.New()
      '
      ' Set properties.
      _PropertyName = pPropertyName
      _QueryOperator = pQueryOperator
      _Value = pValue
    End Sub
#End Region

#Region "Properties"
    Private _PropertyName As String = String.Empty
    ''' <summary>
    ''' The name of the property that is to be compared with the given value.
    ''' </summary>
    Friend ReadOnly Property PropertyName As String
      Get
        Return _PropertyName
      End Get
    End Property

    Private _QueryOperator As EntityPropertyQueryOperator = EntityPropertyQueryOperator.Equals
    ''' <summary>
    ''' The query operator that is used to compare the values.
    ''' </summary>
    Friend ReadOnly Property QueryOperator As EntityPropertyQueryOperator
      Get
        Return _QueryOperator
      End Get
    End Property

    Private _Value As Object = Nothing
    ''' <summary>
    ''' The value that is compared with the property's value.
    ''' </summary>
    Friend ReadOnly Property Value As Object
      Get
        Return _Value
      End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Id is always queryable and skips the model lookup. Any other name must resolve to a field
    ''' whose attribute carries Indexed, otherwise the query is rejected before it runs.
    ''' </summary>
    Friend Overrides Sub Validate(pReadEntityType As Type)
      ' Check whether the property is not the Id and if the entity's property is not indexed.
      If PropertyName <> "Id" AndAlso
         Not EntityModel.GetEntityDefinition(pReadEntityType)(PropertyName).Features.Contains(EntityPropertyFeature.Indexed) Then
        '
        ' Query attempt on a property that cannot be queried because it is not indexed.
        Throw New Exception($"The property '{PropertyName}' of entity type '{pReadEntityType.Name}' cannot be queried because it is not indexed.")
      End If
    End Sub

    ''' <summary>
    ''' The same comparisons as the repository's query: the range operators compare as decimals,
    ''' MemberOf looks the value up in the given list.
    ''' </summary>
    Friend Overrides Function Evaluate(pEntity As Entity) As Boolean
      Dim lValue As Object = If(PropertyName = "Id", pEntity.Id, EntityModel.GetEntityDefinition(pEntity.GetType)(PropertyName).Getter.Invoke(pEntity))
      If TypeOf lValue Is Entity Then lValue = DirectCast(lValue, Entity).Id
      Dim lConditionValue As Object = If(TypeOf Value Is Entity, DirectCast(Value, Entity).Id, Value)
      Select Case QueryOperator
        Case EntityPropertyQueryOperator.Equals
          Return Object.Equals(lValue, lConditionValue) OrElse (lValue IsNot Nothing AndAlso lConditionValue IsNot Nothing AndAlso lValue.ToString = lConditionValue.ToString)
        Case EntityPropertyQueryOperator.EqualsCaseInsensitive
          Return String.Equals(Convert.ToString(lValue), Convert.ToString(lConditionValue), StringComparison.OrdinalIgnoreCase)
        Case EntityPropertyQueryOperator.GreaterThan
          Return Convert.ToDecimal(lValue) > Convert.ToDecimal(lConditionValue)
        Case EntityPropertyQueryOperator.GreaterThanOrEquals
          Return Convert.ToDecimal(lValue) >= Convert.ToDecimal(lConditionValue)
        Case EntityPropertyQueryOperator.LessThan
          Return Convert.ToDecimal(lValue) < Convert.ToDecimal(lConditionValue)
        Case EntityPropertyQueryOperator.LessThanOrEquals
          Return Convert.ToDecimal(lValue) <= Convert.ToDecimal(lConditionValue)
        Case EntityPropertyQueryOperator.MatchRegularExpressionPattern
          Return System.Text.RegularExpressions.Regex.IsMatch(Convert.ToString(lValue), Convert.ToString(lConditionValue))
        Case EntityPropertyQueryOperator.MemberOf
          For Each lMember In CType(Value, IEnumerable)
            If Object.Equals(lValue, If(TypeOf lMember Is Entity, DirectCast(lMember, Entity).Id, lMember)) Then Return True
          Next
          Return False
      End Select
      Return False
    End Function
#End Region

  End Class
End Namespace
