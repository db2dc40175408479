' Holds SQL Server connection settings, validates them and builds an ADO.NET connection string
' from them. GetConnectionString relies on validation having passed: when UseCredentials is set,
' it reads Credentials, which validation requires to be present.
Imports System.Data.Common
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class MicrosoftSqlServerDatabaseConnectionConfiguration : Inherits ComponentEntity
    'constructor
    Public Sub New()
      Me.Host = String.Empty
      Me.UseCustomPort = False
      ' 1433 is SQL Server's default port. The port is written to the connection string only when
      ' UseCustomPort is true.
      Me.Port = 1433
      Me.UseCredentials = False
      Me.Credentials = Nothing
      Me.Database = String.Empty
    End Sub
    '$Database
    <EntityProperty()>
    Friend Property Database As String
    '$Credentials
    <EntityProperty()>
    Friend Property Credentials As Credentials
    '$Host
    <EntityProperty()>
    Friend Property Host As String
    '$Port
    <EntityProperty()>
    Friend Property Port As Int16
    '$UseCustomPort
    <EntityProperty()>
    Friend Property UseCustomPort As Boolean
    '$UseCredentials
    <EntityProperty()>
    Friend Property UseCredentials As Boolean
    'methods
    Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)
      If Me.Host = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage((NameOf(Host))))
      ' Credentials are required only when UseCredentials is set; otherwise Nothing is accepted.
      If Me.UseCredentials AndAlso Me.Credentials Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage((NameOf(Credentials))))
      If Me.Database = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage((NameOf(Database))))
    End Sub
    Friend Function GetConnectionString() As String
      Dim lConnectionString As New System.Text.StringBuilder
      If UseCustomPort Then
        ' SQL Server expects the port after a comma in the Server value, e.g. Host "db1" and Port
        ' 1444 give Server=db1,1444. AppendKeyValuePair adds the separators and quotes values
        ' where needed.
        DbConnectionStringBuilder.AppendKeyValuePair(lConnectionString, "Server", Me.Host + "," + Me.Port.ToString())
      Else
        DbConnectionStringBuilder.AppendKeyValuePair(lConnectionString, "Server", Me.Host)
      End If
      DbConnectionStringBuilder.AppendKeyValuePair(lConnectionString, "Database", Me.Database)
      If Me.UseCredentials Then
        DbConnectionStringBuilder.AppendKeyValuePair(lConnectionString, "User Id", Me.Credentials.Username)
        DbConnectionStringBuilder.AppendKeyValuePair(lConnectionString, "Password", Me.Credentials.Password.PlainText)
      Else
        ' Without stored credentials, the connection uses the Windows identity of the server
        ' process.
        DbConnectionStringBuilder.AppendKeyValuePair(lConnectionString, "Trusted_Connection", "True")
      End If
      Return lConnectionString.ToString()
    End Function
  End Class
End Namespace
