' Holds the stored data exchange configuration as a singleton entity: a language, the kind of
' target store, separate connection settings for SQL Server, MySQL and ODBC, and a directory path
' for file-system exchange. Validation adds to the base checks, and Read returns the stored
' instance.
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Runtime

Namespace Persistency.Entities
  Friend Class DataExchangeConfiguration
    Inherits SingletonEntity


#Region "Construction"

    Public Sub New()

      MyBase.New()

    End Sub

#End Region

#Region "Properties"

    <EntityProperty>
    Friend Property Language As Language = Nothing

    <EntityProperty>
    Friend Property DatabaseType As DataExchangeDatabaseType = DataExchangeDatabaseType.None

    <EntityProperty>
    Friend Property MicrosoftSqlServerDatabaseConnectionConfiguration As MicrosoftSqlServerDatabaseConnectionConfiguration = Nothing

    <EntityProperty>
    Friend Property MySqlDatabaseConnectionConfiguration As MySqlDatabaseConnectionConfiguration = Nothing

    <EntityProperty>
    Friend Property OdbcConfiguration As OdbcDataExchangeConnectionConfiguration = Nothing

    <EntityProperty>
    Friend Property FileSystemDirectoryPath As String = String.Empty

#End Region

#Region "Methods"

    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)

      MyBase.CollectValidationMessages(pResult)

      ' Only the file-system choice is checked here, and it must have a non-empty path. The
      ' connection configurations of the other store kinds are not validated by this method.
      If (Me.DatabaseType = DataExchangeDatabaseType.FileSystem AndAlso (Me.FileSystemDirectoryPath = String.Empty)) Then

        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("FileSystemDirectoryPath"))

      End If

    End Sub

    Friend Shared Function Read() As DataExchangeConfiguration

      ' FirstOrDefault yields Nothing when the repository holds no instance, so callers must
      ' handle a missing configuration.
      Return RuntimeContext.Repository.QueryEntities(Of DataExchangeConfiguration)().FirstOrDefault

    End Function

#End Region

#Region "Classes"

    ''' <summary>
    ''' The values are backed by a Byte. None (0) is the default for a new configuration.
    ''' </summary>
    Friend Enum DataExchangeDatabaseType As Byte
      None = 0
      LocalSqliteDatabase = 1
      MicrosoftSqlServerDatabase = 2
      MySqlDatabase = 3
      FileSystem = 4
      Odbc = 5
    End Enum

#End Region

  End Class
End Namespace
