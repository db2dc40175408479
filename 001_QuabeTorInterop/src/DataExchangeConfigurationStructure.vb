''' <summary>
''' Holds the settings for one data exchange target: a language, a DatabaseType selector, and
''' separate connection settings for SQL Server, MySQL, ODBC and a file system path. Every property
''' sets workspace scoping off.
''' </summary>
Public Class DataExchangeConfigurationStructure
    Inherits RootEntityStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Property Language As LanguageStructure
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property DatabaseType As DataExchangeDatabaseType
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property MicrosoftSqlServerDatabaseConnectionConfiguration As MicrosoftSqlServerDatabaseConnectionConfigurationStructure
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property MySqlDatabaseConnectionConfiguration As MySqlDatabaseConnectionConfigurationStructure
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property OdbcConfiguration As OdbcDataExchangeConnectionConfigurationStructure
    ''' <summary>
    ''' Unlike the other reference properties, this path starts as an empty string rather than
    ''' Nothing.
    ''' </summary>
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property FileSystemDirectoryPath As String = String.Empty

    Public Sub New()

        ' Language and the connection configurations start as Nothing, and no database is chosen.
        Me.Language = Nothing

    End Sub

    ''' <summary>
    ''' Explicit numbers keep each member's value fixed even if members are reordered.
    ''' </summary>
    Public Enum DataExchangeDatabaseType As Byte
        None = 0
        LocalSqliteDatabase = 1
        MicrosoftSqlServerDatabase = 2
        MySqlDatabase = 3
        FileSystem = 4
        Odbc = 5
    End Enum

End Class
