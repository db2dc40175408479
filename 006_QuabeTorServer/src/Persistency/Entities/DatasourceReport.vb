' Stores a named reference to a report identifier as a component entity.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
Friend Class DatasourceReport : Inherits ComponentEntity
	<EntityProperty()> Friend Property Name As String = String.Empty
	<EntityProperty()> Friend Property ReportId As String = String.Empty
End Class
End Namespace
