' Adds no members, so it behaves exactly as its expression-source parameter input field base.
Namespace Persistency.Entities

  Friend Class DropDownParameterInputFieldSpecification : Inherits ExpressionSourceParameterInputFieldSpecification

  End Class

End Namespace
