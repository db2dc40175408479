' Holds MySQL connection settings, validates them and builds a connection string from them. The
' validation rules match the SQL Server configuration. The string format differs: the port is
' always written, and the user name and password use the Uid and Pwd keys.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class MySqlDatabaseConnectionConfiguration : Inherits ComponentEntity
    'constructor
    Public Sub New()
      Me.Host = String.Empty
      Me.UseCustomPort = False
      ' 3306 is MySQL's default port. GetConnectionString writes Port whatever UseCustomPort says,
      ' so that flag does not change the output here.
      Me.Port = 3306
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
      If Me.UseCredentials AndAlso Me.Credentials Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage((NameOf(Credentials))))
      If Me.Database = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage((NameOf(Database))))
    End Sub
    Friend Function GetConnectionString() As String
      Dim lConnectionString As New System.Text.StringBuilder
      ' Server, Port and Database are appended as literal text with trailing semicolons, e.g. Host
      ' "db1", Port 3306 and Database "app" give "Server=db1;Port=3306;Database=app;".
      lConnectionString.Append("Server=" + Me.Host + ";")
      lConnectionString.Append("Port=" + Me.Port.ToString() + ";")
      lConnectionString.Append("Database=" + Me.Database + ";")
      If Me.UseCredentials Then
        ' AppendKeyValuePair quotes the user name and password where needed, so a semicolon or
        ' quote in the password stays inside its value.
        System.Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(lConnectionString, "Uid", Me.Credentials.Username)
        System.Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(lConnectionString, "Pwd", Me.Credentials.Password.PlainText)
      Else
        ' Without stored credentials, the string asks for integrated Windows authentication
        ' instead.
        lConnectionString.Append("Integrated Security=SSPI;")
      End If
      Return lConnectionString.ToString()
    End Function
  End Class
End Namespace
