' Chooses the exchange target from the data exchange configuration, which is read fresh on each
' call, and hands execution results or e-mailed report records to it. The None type writes
' nothing. For execution results, the FileSystem type writes two text files. For e-mailed reports,
' the FileSystem type writes nothing. Every database type creates the matching
' DataExchangeDatabase subclass and calls its write method. Exceptions from configuration, file or
' database work are caught and logged, not passed on to the caller.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Web
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Foundation
Imports System.ComponentModel
Imports System.Math
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Namespace Exchange

    Friend Class DataExchangeWriter

      ''' <summary>
      ''' A single log writer shared by both methods, used only to record exceptions that are
      ''' caught.
      ''' </summary>
      Private Shared _LogWriter As New RawLogWriter("DataExchangeWriter")

      Private Shared ReadOnly Property LogWriter As RawLogWriter
        Get
          Return _LogWriter
        End Get
      End Property

      ''' <summary>
      ''' Produces no return value or exception for the caller; success or failure can only be seen
      ''' in the target or in the log.
      ''' </summary>
      Friend Shared Sub WriteExecutionResult(pResult As ExecutionResult)

        Dim vUser As User = Nothing
        Dim vResultDetails As String = String.Empty
        Dim vFileName As String = String.Empty
        Dim vDatabase As DataExchangeDatabase = Nothing

        Try

          'Read the data exchange configuration
          Dim vConfiguration As DataExchangeConfiguration = DataExchangeConfiguration.Read

          'Create the data exchange database
          Select Case vConfiguration.DatabaseType
            Case Is = DataExchangeConfiguration.DataExchangeDatabaseType.None
              Exit Sub
            Case Is = DataExchangeConfiguration.DataExchangeDatabaseType.Odbc
              ' The ODBC connection string is taken from its PlainText property.
              vDatabase = New OdbcDataExchangeDatabase(vConfiguration.OdbcConfiguration.ConnectionString.PlainText)
            Case Is = DataExchangeConfiguration.DataExchangeDatabaseType.LocalSqliteDatabase
              ' The SQLite variant is constructed without a connection string.
              vDatabase = New SqliteDataExchangeDatabase
            Case Is = DataExchangeConfiguration.DataExchangeDatabaseType.MicrosoftSqlServerDatabase
              vDatabase = New MicrosoftSqlServerDataExchangeDatabase(vConfiguration.MicrosoftSqlServerDatabaseConnectionConfiguration.GetConnectionString)
            Case Is = DataExchangeConfiguration.DataExchangeDatabaseType.MySqlDatabase
              vDatabase = New MySqlDataExchangeDatabase(vConfiguration.MySqlDatabaseConnectionConfiguration.GetConnectionString)
            Case Is = DataExchangeConfiguration.DataExchangeDatabaseType.FileSystem
              ' Both file names start with the duty id, so a second write for the same duty
              ' replaces the earlier files, because WriteAllBytes and WriteAllText overwrite.
              vFileName = pResult.Duty.Id.ToString & "_Log.txt"
              ' The path is built by joining the configured directory and the file name with a
              ' backslash. The log is exported as a text file in the configured language.
              System.IO.File.WriteAllBytes(vConfiguration.FileSystemDirectoryPath & "\" & vFileName, pResult.Log.Export(FileType.TextFile, New LanguageDictionary(vConfiguration.Language)))
              vFileName = pResult.Duty.Id.ToString & "_Details.txt"
              ' The details file holds the result type name on its first line and the associated
              ' user's name on its second, or an empty second line when the duty has no user.
              vResultDetails = pResult.Type.ToString & Environment.NewLine
              vUser = pResult.Duty.GetAssociatedUser
              If vUser Is Nothing Then vResultDetails &= Environment.NewLine Else vResultDetails &= vUser.Name & Environment.NewLine
              System.IO.File.WriteAllText(vConfiguration.FileSystemDirectoryPath & "\" & vFileName, vResultDetails)
              ' Returns here so the database write below is skipped for the file target.
              Exit Sub
            Case Else
              ' Because this throw is inside the Try, an unknown type is only logged.
              Throw New Exception(String.Format("Unsupported database type {0}", vConfiguration.DatabaseType))
          End Select

          '---

          'Write the ExecutionResult into the exchange database
          vDatabase.WriteResult(pResult, New LanguageDictionary(vConfiguration.Language))

        Catch vException As Exception

          ' This also catches exceptions that WriteResult rethrows after its rollback; they are
          ' logged with an empty context and not raised further.
          LogWriter.WriteException(vException, "")

        End Try

      End Sub

      ''' <summary>
      ''' Has no file-system output: the FileSystem type exits just like None.
      ''' </summary>
      Friend Shared Sub WriteTrackedEMailedReports(pTrackedEMailedReports As TrackedEMailedReport())

        Dim vDatabase As DataExchangeDatabase = Nothing

        Try

          'Read the data exchange configuration
          Dim vConfiguration As DataExchangeConfiguration = DataExchangeConfiguration.Read

          'Create the data exchange database
          Select Case vConfiguration.DatabaseType
            Case Is = DataExchangeConfiguration.DataExchangeDatabaseType.None
              Exit Sub
            Case Is = DataExchangeConfiguration.DataExchangeDatabaseType.FileSystem
              Exit Sub
            Case Is = DataExchangeConfiguration.DataExchangeDatabaseType.LocalSqliteDatabase
              vDatabase = New SqliteDataExchangeDatabase
            Case Is = DataExchangeConfiguration.DataExchangeDatabaseType.MicrosoftSqlServerDatabase
              vDatabase = New MicrosoftSqlServerDataExchangeDatabase(vConfiguration.MicrosoftSqlServerDatabaseConnectionConfiguration.GetConnectionString)
            Case Is = DataExchangeConfiguration.DataExchangeDatabaseType.MySqlDatabase
              vDatabase = New MySqlDataExchangeDatabase(vConfiguration.MySqlDatabaseConnectionConfiguration.GetConnectionString)
            Case Is = DataExchangeConfiguration.DataExchangeDatabaseType.Odbc
              ' The same construction as in WriteExecutionResult, so both methods reach the same
              ' database for a given configuration.
              vDatabase = New OdbcDataExchangeDatabase(vConfiguration.OdbcConfiguration.ConnectionString.PlainText)
            Case Else
              Throw New Exception(String.Format("Unsupported database type {0}", vConfiguration.DatabaseType))
          End Select

          '---

          'Write the tracked e-mailed reports into the exchange database
          vDatabase.WriteTrackedEMailedReports(pTrackedEMailedReports)

        Catch vException As Exception

          ' Failures, including a rolled-back batch, are logged and then dropped, so the records
          ' passed in are not written.
          LogWriter.WriteException(vException, "")

        End Try

      End Sub

    End Class

End Namespace
