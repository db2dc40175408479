' Result shapes for a Dax or Dmv evaluation, Integer-backed; Scalar is 0 and so the default.
Namespace Connectors.Sql
Public Enum EvaluateDaxOrDmvDatasourceExpressionReturnValueType
  Scalar
  ListOfSimpleRows
  ListFromSingleColumn
End Enum
End Namespace
