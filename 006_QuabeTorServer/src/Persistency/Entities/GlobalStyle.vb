' The abstract root entity for global styles. It gives each derived style a name that is empty by
' default.
Imports QuabeTor.Server.Construction
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
Friend MustInherit Class GlobalStyle
    Inherits RootEntity

    <EntityProperty()>
    Friend Property Name As String = String.Empty

End Class
End Namespace
