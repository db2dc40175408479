' Browser variant of the expression-source parameter input field specification, adding no members
' of its own.
Namespace Persistency.Entities

  Friend Class BrowserParameterInputFieldSpecification
    Inherits ExpressionSourceParameterInputFieldSpecification

  End Class

End Namespace
