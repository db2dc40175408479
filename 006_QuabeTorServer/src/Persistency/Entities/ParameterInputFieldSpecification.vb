' Abstract base for parameter input field entities, holding the index, hidden and multiple-value
' settings, each defaulting to zero or False.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

  Friend MustInherit Class ParameterInputFieldSpecification
    Inherits ComponentEntity

    <EntityProperty()>
    Friend Property DisplayIndex As Integer = 0
    <EntityProperty()>
    Friend Property Hidden As Boolean = False
    <EntityProperty()>
    Friend Property AllowMultipleValues As Boolean = False

  End Class

End Namespace
