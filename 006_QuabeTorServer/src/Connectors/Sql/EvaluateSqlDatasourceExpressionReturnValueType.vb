' The same three result shapes, in the same order, as the Dax or Dmv type, but a distinct type.
Namespace Connectors.Sql
Public Enum EvaluateSqlDatasourceExpressionReturnValueType
  Scalar
  ListOfSimpleRows
  ListFromSingleColumn
End Enum
End Namespace
