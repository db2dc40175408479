Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data.SQLite
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports QuabeTor.Server.Runtime

Namespace Exchange

    ''' <summary>
    ''' An exchange store reached through an ADO.NET connection: one connection and one transaction
    ''' per write. Parameters are bound by name, with the @ prefix of the SQL text.
    ''' </summary>
    Friend MustInherit Class DbDataExchangeDatabase
      Inherits DataExchangeDatabase

      Private Property Connection As DbConnection = Nothing
      Private Property Transaction As DbTransaction = Nothing

      Protected MustOverride Function CreateConnection() As DbConnection

      Protected Overrides Sub Open()
        Me.Connection = Me.CreateConnection()
        Me.Connection.Open()
      End Sub

      Protected Overrides Sub Close()
        If Me.Connection IsNot Nothing Then Me.Connection.Dispose()
        Me.Connection = Nothing
        Me.Transaction = Nothing
      End Sub

      Protected Overrides Sub BeginTransaction()
        Me.Transaction = Me.Connection.BeginTransaction()
      End Sub

      Protected Overrides Sub CommitTransaction()
        Me.Transaction.Commit()
      End Sub

      Protected Overrides Sub RollbackTransaction()
        If Me.Transaction IsNot Nothing Then Me.Transaction.Rollback()
      End Sub

      Protected Overrides Sub ExecuteCommand(ByVal pSql As String, ByVal pParameters As Dictionary(Of String, Object))
        Using lCommand As DbCommand = Me.Connection.CreateCommand()
          lCommand.Transaction = Me.Transaction
          lCommand.CommandText = Me.PrepareCommand(lCommand, pSql, pParameters)
          lCommand.ExecuteNonQuery()
        End Using
      End Sub

      ''' <summary>
      ''' Runs a query once to see that the store answers it (the connection test of the settings page).
      ''' </summary>
      Friend Sub ExecuteTestCommand(ByVal pSql As String)
        Me.Open()
        Try
          Using lCommand As DbCommand = Me.Connection.CreateCommand()
            lCommand.CommandText = pSql
            Using lReader As DbDataReader = lCommand.ExecuteReader()
            End Using
          End Using
        Finally
          Me.Close()
        End Try
      End Sub

      Protected Overridable Function PrepareCommand(ByVal pCommand As DbCommand, ByVal pSql As String, ByVal pParameters As Dictionary(Of String, Object)) As String
        For Each lParameter In pParameters
          Dim lDbParameter As DbParameter = pCommand.CreateParameter()
          lDbParameter.ParameterName = "@" & lParameter.Key
          lDbParameter.Value = If(lParameter.Value, DBNull.Value)
          pCommand.Parameters.Add(lDbParameter)
        Next
        Return pSql
      End Function

    End Class

    ''' <summary>
    ''' The local exchange store: a SQLite file in the data folder, created with its tables when it
    ''' does not exist yet.
    ''' </summary>
    Friend Class SqliteDataExchangeDatabase
      Inherits DbDataExchangeDatabase

      Private Const Schema As String =
        "CREATE TABLE IF NOT EXISTS Executions (ExecutionId TEXT, StartDateTimeUtc DATETIME, EndDateTimeUtc DATETIME, Result TEXT, ExecutionType TEXT, ExecutionTrigger TEXT, WorkspaceName TEXT, TaskName TEXT, ReportName TEXT, ExportDatasource TEXT, ExportDatasourceObject TEXT, SubscriptionType TEXT, SubscriptionName TEXT, SubscriptionUser TEXT, AlertName TEXT, AlertUser TEXT, RequestedByUser TEXT, NumberOfCreatedReportDocuments INTEGER, JobNumber INTEGER);" &
        "CREATE TABLE IF NOT EXISTS ExecutionLogEntries (ExecutionLogEntryId TEXT, ExecutionId TEXT, [Order] INTEGER, DateTimeOfOccurrenceUtc DATETIME, Type TEXT, Message TEXT, AdditionalInformation TEXT, StackTrace TEXT);" &
        "CREATE TABLE IF NOT EXISTS EMailedReports (DateTimeUtc DATETIME, EMailAddress TEXT, Report TEXT, Task TEXT, Workspace TEXT, Subject TEXT);"

      Friend Shared ReadOnly Property DatabasePath As String
        Get
          Return RuntimeContext.DataDirectoryPath & "\Exchange\Database.s3db"
        End Get
      End Property

      Protected Overrides Function CreateConnection() As DbConnection
        Return SqliteDataExchangeDatabase.CreateSqliteConnection()
      End Function

      Private Shared Function CreateSqliteConnection() As SQLiteConnection
        If Not System.IO.File.Exists(DatabasePath) Then
          System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(Persistency.RepositoryInitializer.GetNativePath(DatabasePath)))
          Using lConnection As New SQLiteConnection("Data Source=" & Persistency.RepositoryInitializer.GetNativePath(DatabasePath) & ";Version=3")
            lConnection.Open()
            Using lCommand As New SQLiteCommand(Schema, lConnection)
              lCommand.ExecuteNonQuery()
            End Using
          End Using
        End If
        Return New SQLiteConnection("Data Source=" & Persistency.RepositoryInitializer.GetNativePath(DatabasePath) & ";Version=3")
      End Function

      ''' <summary>
      ''' Runs a script on the local exchange store (the repository upgrades use it).
      ''' </summary>
      Friend Shared Sub ExecuteSql(ByVal pSql As String)
        Using lConnection As SQLiteConnection = CreateSqliteConnection()
          lConnection.Open()
          Using lCommand As New SQLiteCommand(pSql, lConnection)
            lCommand.ExecuteNonQuery()
          End Using
        End Using
      End Sub

    End Class

    ''' <summary>
    ''' An exchange store in a Microsoft SQL Server database.
    ''' </summary>
    Friend Class MicrosoftSqlServerDataExchangeDatabase
      Inherits DbDataExchangeDatabase

      Private ReadOnly Property ConnectionString As String

      Friend Sub New(ByVal pConnectionString As String)
        Me.ConnectionString = pConnectionString
      End Sub

      Protected Overrides Function CreateConnection() As DbConnection
        Return New SqlConnection(Me.ConnectionString)
      End Function

    End Class

    ''' <summary>
    ''' An exchange store in a MySQL or MariaDB database.
    ''' </summary>
    Friend Class MySqlDataExchangeDatabase
      Inherits DbDataExchangeDatabase

      Private ReadOnly Property ConnectionString As String

      Friend Sub New(ByVal pConnectionString As String)
        Me.ConnectionString = pConnectionString
      End Sub

      Protected Overrides Function CreateConnection() As DbConnection
        Return New MySqlConnector.MySqlConnection(Me.ConnectionString)
      End Function

    End Class

    ''' <summary>
    ''' An exchange store reached through an ODBC data source. ODBC binds parameters by position,
    ''' so each @Name in the SQL text becomes a ? and its value is bound in that order.
    ''' </summary>
    Friend Class OdbcDataExchangeDatabase
      Inherits DbDataExchangeDatabase

      Private ReadOnly Property ConnectionString As String

      Friend Sub New(ByVal pConnectionString As String)
        Me.ConnectionString = pConnectionString
      End Sub

      Protected Overrides Function CreateConnection() As DbConnection
        Return New OdbcConnection(Me.ConnectionString)
      End Function

      Protected Overrides Function PrepareCommand(ByVal pCommand As DbCommand, ByVal pSql As String, ByVal pParameters As Dictionary(Of String, Object)) As String
        Return Regex.Replace(pSql, "@(\w+)", Function(pMatch)
                                              Dim lDbParameter As DbParameter = pCommand.CreateParameter()
                                              lDbParameter.Value = If(pParameters(pMatch.Groups(1).Value), DBNull.Value)
                                              pCommand.Parameters.Add(lDbParameter)
                                              Return "?"
                                            End Function)
      End Function

    End Class

End Namespace
