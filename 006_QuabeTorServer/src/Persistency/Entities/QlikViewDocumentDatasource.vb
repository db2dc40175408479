' Abstract datasource that reads a QlikView document; subclasses supply only the connection
' string. Custom section-access credentials and the pre-rebuild button click both start disabled.
' Before a cache rebuild, the connector built by CreateConnector is passed to
' PerformCacheRebuildingPreparations, which can click the configured button in the document first.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
	Friend MustInherit Class QlikViewDocumentDatasource
		Inherits Datasource

		Friend MustOverride Function GetQvwConnectionString() As String

		Protected Sub New()
			UseCustomSectionAccessCredentials = False
			SectionAccessUsername = String.Empty
			' The password starts as an encrypted empty string, so it is not Nothing after
			' construction.
			SectionAccessPassword = EncryptedString.FromPlainText(String.Empty)
			ClickButtonBeforeRebuildingCache = False
			ButtonId = String.Empty
		End Sub

		<EntityProperty({})>
		Friend Property UseCustomSectionAccessCredentials As Boolean

		<EntityProperty({})>
		Friend Property SectionAccessUsername As String

		<EntityProperty({EntityPropertyFeature.InternalSecret})>
		Friend Property SectionAccessPassword As EncryptedString

		<EntityProperty({})>
		Friend Property ClickButtonBeforeRebuildingCache As Boolean

		<EntityProperty({})>
		Friend Property ButtonId As String

		Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
			MyBase.CollectValidationMessages(pResult)

			' The username is required only when custom credentials are switched on; the password
			' is not checked.
			If UseCustomSectionAccessCredentials AndAlso SectionAccessUsername = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(SectionAccessUsername)))
		End Sub

		Protected Overrides Sub PerformCacheRebuildingPreparations(pConnector As Connectors.DatasourceConnector)
			Dim lQvwConnector As Connectors.QlikView.QlikViewDocumentConnector

			' This is an implicit narrowing conversion, so a connector of any other type raises an
			' InvalidCastException here.
			lQvwConnector = pConnector

			If ClickButtonBeforeRebuildingCache Then lQvwConnector.ClickButton(ButtonId)

			lQvwConnector = Nothing
		End Sub

		Friend Overrides Function GetFeatures() As DatasourceFeature()
			Return {DatasourceFeature.Expressions, DatasourceFeature.Filterable, DatasourceFeature.FieldFilterRestrictions}
		End Function

		Friend Overrides Function CreateConnector(pIdentity As UserIdentity) As Connectors.DatasourceConnector
			Return New Connectors.QlikView.QlikViewDocumentConnector(Me)
		End Function

	End Class
End Namespace
