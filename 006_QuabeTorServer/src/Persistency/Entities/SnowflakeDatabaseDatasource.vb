Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Connectors.Sql
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
' ReSharper disable once RedundantUsingDirective
Imports QuabeTor.Server.Localization

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents the Snowflake connection configuration.
  ''' </summary>
  Friend Class SnowflakeDatabaseConnectionConfiguration
    Inherits ComponentEntity
#Region "ENUMS"
    ''' <summary>
    ''' Stored as a Byte. New configurations default to KeyPair through AutheticationMethod.
    ''' </summary>
    Friend Enum AuthenticationType As Byte
      UsernamePassword = 0
      KeyPair = 1
    End Enum
#End Region

#Region "CONSTUCTORS"
    ''' <summary>
    ''' Creates new connection configuration.
    ''' </summary>
    Sub New()
    End Sub
#End Region

#Region "PROPERTIES"
    ''' <summary>
    ''' Gets or sets account identifies.
    ''' </summary>
    <EntityProperty()>
    Friend Property AccountIdentifier As String = String.Empty

    ''' <summary>
    ''' Gets or sets role identifier.
    ''' </summary>
    <EntityProperty()>
    Friend Property Role As String = String.Empty

    ''' <summary>
    ''' Gets or sets database identifier.
    ''' </summary>
    <EntityProperty()>
    Friend Property Database As String = String.Empty

    ''' <summary>
    ''' Gets or sets schema identifier.
    ''' </summary>
    <EntityProperty()>
    Friend Property Schema As String = String.Empty

    ''' <summary>
    ''' Gets or sets warehouse identifier.
    ''' </summary>
    <EntityProperty()>
    Friend Property Warehouse As String = String.Empty

    ''' <summary>
    ''' Gets or sets username and password that should be used for connection.
    ''' </summary>
    <EntityProperty()>
    Friend Property Credentials As Credentials = Nothing

    ''' <summary>
    ''' Gets or sets flag indicating the method that should be used for the authentication
    ''' </summary>
    <EntityProperty(EntityPropertyFeature.InternalSecret)>
    Friend Property AutheticationMethod As AuthenticationType = AuthenticationType.KeyPair

    ''' <summary>
    ''' Gets or sets username used with KeyPair authentication
    ''' </summary>
    <EntityProperty(EntityPropertyFeature.InternalSecret)>
    Friend Property Username As String = String.Empty

    ''' <summary>
    ''' Gets or sets private key for KeyPair authentication
    ''' </summary>
    <EntityProperty(EntityPropertyFeature.InternalSecret)>
    Friend Property PrivateKey As EncryptedString = EncryptedString.FromPlainText(String.Empty)

    ''' <summary>
    ''' Gets or sets private key password
    ''' </summary>
    <EntityProperty(EntityPropertyFeature.InternalSecret)>
    Friend Property PrivateKeyPassword As EncryptedString = EncryptedString.FromPlainText(String.Empty)
#End Region

#Region "METHODS"
    ''' <summary>
    ''' Collects validation messages.
    ''' </summary>    
    ''' <param name="pResult">Result to be updated.</param>
    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      Call MyBase.CollectValidationMessages(pResult)

      ' Role and Warehouse are optional. GetConnectionString leaves them out when they are empty.
      If AccountIdentifier = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("AccountIdentifier"))
      If Database = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Database"))
      If Schema = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Schema"))

      ' Only the fields of the selected method are checked. The fields of the other method may
      ' stay empty.
      Select Case AutheticationMethod
        Case AuthenticationType.UsernamePassword
          If Credentials Is Nothing Then
            pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Credentials"))
          End If
        Case AuthenticationType.KeyPair
          If String.IsNullOrEmpty(Username) Then
            pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Username"))
          End If
          ' PrivateKeyPassword is not required, yet GetConnectionString always writes a
          ' PRIVATE_KEY_PWD entry.
          If String.IsNullOrEmpty(PrivateKey.PlainText) Then
            pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("PrivateKey"))
          End If
      End Select
    End Sub

    ''' <summary>
    ''' Gets the connection string.
    ''' </summary>
    ''' <returns>Connection string.</returns>
    Friend Function GetConnectionString() As String
      Dim lConnectionStringBuilder As New System.Text.StringBuilder

      ' Each setting is written as KEY=value; without quoting or escaping, e.g.
      ' ACCOUNT=a1;DB=D;SCHEMA=S;. Password and private key values are quoted where they need it.
      lConnectionStringBuilder.Append($"ACCOUNT={AccountIdentifier};")
      lConnectionStringBuilder.Append($"DB={Database};")
      lConnectionStringBuilder.Append($"SCHEMA={Schema};")

      If Role <> String.Empty Then
        lConnectionStringBuilder.Append($"ROLE={Role};")
      End If
      If Warehouse <> String.Empty Then
        lConnectionStringBuilder.Append($"WAREHOUSE={Warehouse};")
      End If

      Select Case AutheticationMethod
        Case AuthenticationType.UsernamePassword
          ' Credentials must be set for this method. Validation reports it when it is missing.
          lConnectionStringBuilder.Append($"USER={Credentials.Username};")
          System.Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(lConnectionStringBuilder, "PASSWORD", Credentials.Password.PlainText)
        Case AuthenticationType.KeyPair
          ' snowflake_jwt selects key-pair authentication in the Snowflake driver. USER then comes
          ' from Username, not from Credentials.
          lConnectionStringBuilder.Append($"AUTHENTICATOR=snowflake_jwt;")
          lConnectionStringBuilder.Append($"USER={Username};")

          ' Written even when the password is empty.
          Dim lPrivateKeyPwd = PrivateKeyPassword.PlainText
          System.Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(lConnectionStringBuilder, "PRIVATE_KEY_PWD", lPrivateKeyPwd)

          Dim lPrivateKey = PrivateKey.PlainText
          System.Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(lConnectionStringBuilder, "PRIVATE_KEY", lPrivateKey)
      End Select

      Return lConnectionStringBuilder.ToString
    End Function
#End Region
  End Class

  ''' <summary>
  ''' Represents the Snowflake datasource.
  ''' </summary>
  Friend Class SnowflakeDatabaseDatasource
    Inherits SqlDatasource
#Region "CONSTUCTORS"
    ''' <summary>
    ''' Creates new datasource.
    ''' </summary>
    Sub New()
    End Sub
#End Region

#Region "METHODS"
    ''' <summary>
    ''' Gets the datasource features.
    ''' </summary>
    ''' <returns>Collection of features.</returns>
    Friend Overrides Function GetFeatures() As DatasourceFeature()
      Dim lFeatures As New List(Of DatasourceFeature)

      ' The base features come first, and ExternalSqlEngine is added after them.
      lFeatures.AddRange(MyBase.GetFeatures)

      lFeatures.Add(DatasourceFeature.SqlQueries)

      Return lFeatures.ToArray
    End Function

    ''' <summary>
    ''' Creates the datasource connector.
    ''' </summary>
    ''' <param name="pIdentity">User identity.</param>
    ''' <returns>Datasource connector.</returns>
    Friend NotOverridable Overrides Function CreateConnector(pIdentity As UserIdentity) As DatasourceConnector
      ' The connection string is rebuilt from the current configuration each time a connector is
      ' created, so ConnectionConfiguration must be set.
      Return New SnowflakeConnector.SnowflakeDatabaseConnector(Me, Me.ConnectionConfiguration.GetConnectionString)
    End Function
#End Region

#Region "PROPERTIES"
    ''' <summary>
    ''' Gets or sets the connection configuration.
    ''' </summary>
    <EntityProperty()>
    Friend Property ConnectionConfiguration As SnowflakeDatabaseConnectionConfiguration = Nothing
#End Region
  End Class
End Namespace
