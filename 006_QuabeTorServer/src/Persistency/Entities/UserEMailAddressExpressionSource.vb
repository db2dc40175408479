' Supplies one constant expression holding the given user's e-mail address.
Namespace Persistency.Entities
  Class UserEMailAddressExpressionSource
    Inherits ExpressionSource

    Friend Overrides Function GetExpressions(pUser As User) As IEnumerable(Of Expression)
      Return New Expression() {Expression.FromConstant(pUser.EMailAddress)}
    End Function
  End Class
End Namespace
