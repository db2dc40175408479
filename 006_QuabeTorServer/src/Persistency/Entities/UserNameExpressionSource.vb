' Supplies one constant expression holding the given user's name.
Namespace Persistency.Entities
  Class UserNameExpressionSource
    Inherits ExpressionSource

    Friend Overrides Function GetExpressions(pUser As User) As IEnumerable(Of Expression)
      Return New Expression() {Expression.FromConstant(pUser.Name)}
    End Function
  End Class
End Namespace
