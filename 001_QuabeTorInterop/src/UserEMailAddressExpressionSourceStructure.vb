''' <summary>
''' Expression source that adds no members to ExpressionSourceStructure beyond its own type.
''' </summary>
Public Class UserEMailAddressExpressionSourceStructure
    Inherits ExpressionSourceStructure
End Class
