' Supplies a list of expressions for a given user. The abstract ExpressionSource defines
' GetExpressions; one subclass delegates to a value table's per-user query, and the other returns
' its own stored list whatever the user.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class ValueTableExpressionSource
    Inherits ExpressionSource

    <EntityProperty()>
    Friend Property ValueTable As ValueTable = Nothing

    Friend Overrides Function GetExpressions(ByVal pUser As User) As IEnumerable(Of Expression)
      Return Me.ValueTable.Query(pUser)
    End Function

  End Class

  Friend Class CustomExpressionSource
    Inherits ExpressionSource

    <ChildEntityList()>
    Friend ReadOnly Property Expressions As New EntityList(Of Expression)

    Friend Overrides Function GetExpressions(ByVal pUser As User) As IEnumerable(Of Expression)
      ' pUser is ignored, so every user gets the same stored expressions.
      Return Me.Expressions.ToList()
    End Function

  End Class

  Friend MustInherit Class ExpressionSource
    Inherits ComponentEntity

    Friend MustOverride Function GetExpressions(ByVal pUser As User) As IEnumerable(Of Expression)

  End Class

End Namespace
