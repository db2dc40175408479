' A root entity storing a page size under a name, so it can be defined once.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
Friend Class GlobalPageSize
    Inherits RootEntity

    <EntityProperty()>
    Friend Property Name As String = String.Empty

    <EntityProperty()>
    Friend Property Size As PageSize = Nothing

End Class
End Namespace
