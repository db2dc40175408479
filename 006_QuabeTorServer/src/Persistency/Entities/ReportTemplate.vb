' Entity for a named report template whose raw Content bytes stay Nothing until set; validation
' flags only an empty Name.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
	Friend Class ReportTemplate
		Inherits ComponentEntity

		Public Sub New()
			Name = String.Empty
			Content = Nothing
		End Sub

		<EntityProperty({})>
		Friend Property Name As String

		<EntityProperty({})>
		Friend Property Content As Byte()

		Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
			MyBase.CollectValidationMessages(pResult)

			If Name = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Name)))
		End Sub

	End Class
End Namespace
