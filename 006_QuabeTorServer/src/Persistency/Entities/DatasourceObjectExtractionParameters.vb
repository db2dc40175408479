' Abstract component entity whose subclasses must return their extraction parameters as named
' values.
Imports QuabeTor.Server.Data

Namespace Persistency.Entities
Friend MustInherit Class DatasourceObjectExtractionParameters
  Inherits ComponentEntity

  Friend MustOverride Function GetExtractionParameters() As IEnumerable(Of NamedValue)

  Protected Sub New()
  End Sub
End Class
End Namespace
