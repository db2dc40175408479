' Adds no members, so it behaves exactly as its parameter input field specification base.
Namespace Persistency.Entities

  Friend Class TextParameterInputFieldSpecification : Inherits ParameterInputFieldSpecification

  End Class

End Namespace
