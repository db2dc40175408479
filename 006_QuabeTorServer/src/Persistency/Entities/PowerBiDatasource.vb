' Defines a persisted Power BI data source that authenticates either with a connection string or
' with service principal details. The AuthenticationType field decides which stored settings
' matter. Validation and connector creation both branch on it, and the same choice picks the
' PowerBiConnector factory that receives the values.
Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities

	Friend Class PowerBiDatasource
		Inherits SqlDatasource

#Region "Persistent properties"

		<EntityProperty(EntityPropertyFeature.InternalSecret)>
		Friend Property ConnectionString As EncryptedString = EncryptedString.FromPlainText(String.Empty)

		<EntityProperty>
		Friend Property TenantId As String = String.Empty

		<EntityProperty>
		Friend Property ClientId As String = String.Empty

		<EntityProperty(EntityPropertyFeature.InternalSecret)>
		Friend Property ClientSecret As EncryptedString = EncryptedString.FromPlainText(String.Empty)

		<EntityProperty>
		Friend Property WorkspaceName As String = String.Empty

		<EntityProperty>
		Friend Property DatasetName As String = String.Empty

		<EntityProperty>
		Friend Property AuthenticationType As PowerBiAuthenticationType = PowerBiAuthenticationType.ConnectionString

#End Region

#Region "Constructors"

		Public Sub New()
		End Sub

#End Region

#Region "Protected methods"

		Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
			MyBase.CollectValidationMessages(pResult)
			' Only the ConnectionString mode requires a connection string; in the
			' AzureServicePrincipal mode no field is checked here.
			If AuthenticationType = PowerBiAuthenticationType.ConnectionString AndAlso ConnectionString.PlainText = String.Empty Then
				pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(ConnectionString)))
			End If
		End Sub

		Friend Overrides Function GetFeatures() As DatasourceFeature()
			' Returns a fixed set instead of extending MyBase.GetFeatures, so inherited features
			' are not included.
			Return {DatasourceFeature.SqlQueries, DatasourceFeature.DaxOrDmvQueries}
		End Function

		Friend NotOverridable Overrides Function CreateConnector(pIdentity As UserIdentity) As DatasourceConnector
			Select Case AuthenticationType
				Case PowerBiAuthenticationType.ConnectionString
					Return Connectors.Sql.PowerBiConnector.PowerBiConnector.FromMadConnectionString(Me, ConnectionString.PlainText)
				Case PowerBiAuthenticationType.AzureServicePrincipal
					Return Connectors.Sql.PowerBiConnector.PowerBiConnector.FromAzureServicePrincipalDetails(Me, TenantId, ClientId, ClientSecret.PlainText, WorkspaceName, DatasetName)
				Case Else
					' Reached for any stored byte outside the two enum members, for example 1, so
					' such a value fails at connector creation rather than at validation.
					Throw New Exception($"Unsupported {NameOf(PowerBiAuthenticationType)} '{AuthenticationType}'")
			End Select
		End Function

#End Region

		Friend Enum PowerBiAuthenticationType As Byte
			ConnectionString = 0
			AzureServicePrincipal = 2
		End Enum

	End Class

End Namespace
