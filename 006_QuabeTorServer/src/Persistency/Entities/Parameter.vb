' Entity for a named parameter that owns a list of default-value expressions and an input-field
' specification that starts as a text input; an empty Name fails validation.
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
	Friend Class Parameter
		Inherits ComponentEntity

		Public Sub New()
			Name = String.Empty
			InputFieldSpecification = New TextParameterInputFieldSpecification()

			' DefaultValues is read-only, so its list is created once here through the backing
			' field.
			_DefaultValues = New EntityList(Of Expression)()
		End Sub

		<EntityProperty({})>
		Friend Property Name As String

		<EntityProperty({})>
		Friend Property InputFieldSpecification As ParameterInputFieldSpecification

		<ChildEntityList({})>
		Friend ReadOnly Property DefaultValues As EntityList(Of Expression)

		Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
			MyBase.CollectValidationMessages(pResult)

			If Name = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Name)))
		End Sub

		''' <summary>
		''' The caption joins the type's localized caption phrase with the current Name.
		''' </summary>
		Friend Overrides Function GetCaption() As LocalizableString
			Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType()), Name)
		End Function

	End Class
End Namespace
