' Defines a SQL datasource whose connector is a BigQuery connector built from an encrypted
' authentication JSON held as an internal secret.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Partial Class BigQueryDatasource
    Inherits SqlDatasource

#Region "Attributes"

    ''' <summary>
    ''' Defaults to an encrypted empty string, not Nothing, so reading PlainText does not hit a
    ''' null.
    ''' </summary>
    Private _AuthenticationJson As EncryptedString = EncryptedString.FromPlainText(String.Empty)
    <EntityProperty(EntityPropertyFeature.InternalSecret)>
    Friend Property AuthenticationJson As EncryptedString
      Get
        Return _AuthenticationJson
      End Get
      Set(value As EncryptedString)
        _AuthenticationJson = value
      End Set
    End Property

#End Region

    Friend NotOverridable Overrides Function CreateConnector(pIdentity As UserIdentity) As Connectors.DatasourceConnector
      ' The identity argument is not used. The connector receives this datasource and the
      ' decrypted JSON.
      Return New Connectors.Sql.BigQuery.BigQueryConnector(Me, AuthenticationJson.PlainText)
    End Function
  End Class
End Namespace
