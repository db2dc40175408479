' Turns a stored field filter into a FilterDatasourceFieldAction for a given datasource. The field
' name becomes a field reference, and each FilterValue becomes either a constant or an expression
' evaluated against the datasource.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class Filter
    Inherits ComponentEntity

    <EntityProperty()>
    Friend Property FieldName As String = String.Empty

    <ChildEntityList()>
    Friend ReadOnly Property Values As New EntityList(Of FilterValue)

    Friend Function GetPreparationAction(ByVal pDatasource As Datasource) As FilterDatasourceFieldAction
      Dim mAction As New FilterDatasourceFieldAction
      With mAction
        .DatasourceField = New DatasourceFieldReference(pDatasource, Me.FieldName)
        ' Values keep their stored order; an empty Values list still produces an action, just one
        ' with no values.
        For Each mFilterValue As FilterValue In Me.Values
          .Values.Add(mFilterValue.GetExpression(pDatasource))
        Next
        ' These flag settings are fixed and the same for every filter; no property of the entity
        ' changes them.
        .PerformMatchFilter = True
        .InvertFilter = False
        .RemoveFilterIfListIsEmpty = False
        .RemoveFilterRestrictions = True
      End With
      Return mAction
    End Function

  End Class

  Friend Class FilterValue
    Inherits ComponentEntity

    <EntityProperty()>
    Friend Property Value As String = String.Empty

    Friend Function GetExpression(ByVal pDatasource As Datasource) As Expression
      ' Leading whitespace is ignored only for this test. " =Total" becomes a datasource
      ' expression built from the full, untrimmed text, while "Berlin" or "a=b" becomes a
      ' constant.
      If Value.TrimStart().StartsWith("=") Then
        Return Expression.FromPortions(New DatasourceExpressionResultExpressionPortion(pDatasource, Value))
      Else
        Return Expression.FromConstant(Value)
      End If
    End Function

  End Class

End Namespace
