' Defines a persisted ODBC data source made of an encrypted connection string and three query
' texts. Validation requires a non-empty connection string. The source advertises SQL query
' support on top of its inherited features and turns its stored settings into an ODBC connector
' when one is needed.
Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities

	Friend Class OdbcDatasource
		Inherits SqlDatasource

#Region "Persistent properties"

		<EntityProperty(EntityPropertyFeature.InternalSecret)>
		Friend Property ConnectionString As EncryptedString = EncryptedString.FromPlainText(String.Empty)

		<EntityProperty>
		Friend Property FieldQuery As String = String.Empty

		<EntityProperty>
		Friend Property TableQuery As String = String.Empty

		<EntityProperty>
		Friend Property ViewQuery As String = String.Empty

#End Region

#Region "Constructors"

		Public Sub New()
		End Sub

#End Region

#Region "Protected methods"

		Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
			MyBase.CollectValidationMessages(pResult)
			If String.IsNullOrEmpty(ConnectionString.PlainText) Then
				pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(ConnectionString)))
			End If
		End Sub

		Friend Overrides Function GetFeatures() As DatasourceFeature()
			' Copies the inherited feature array into a list so SqlQueries can be appended without
			' altering the base result.
			Dim lFeatures As New List(Of DatasourceFeature)(MyBase.GetFeatures())
			lFeatures.Add(DatasourceFeature.SqlQueries)

			Return lFeatures.ToArray()
		End Function

		''' <summary>
		''' Sealed here, so subclasses cannot change which connector is built; the connector
		''' receives the decrypted plain text.
		''' </summary>
		Friend NotOverridable Overrides Function CreateConnector(pIdentity As UserIdentity) As DatasourceConnector
			Return New Connectors.Sql.Odbc.OdbcConnector(Me, ConnectionString.PlainText, FieldQuery, TableQuery, ViewQuery)
		End Function

#End Region

	End Class

End Namespace
