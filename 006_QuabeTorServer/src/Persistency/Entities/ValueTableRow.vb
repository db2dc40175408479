' Persists one value table row: a user-match string paired with a value expression.
Namespace Persistency.Entities
  Friend Class ValueTableRow
    Inherits ComponentEntity

    <Model.EntityProperty()>
    Friend Property UserMatch As String = String.Empty
    <Model.EntityProperty()>
    Friend Property Value As Expression = Nothing
  End Class
End Namespace
