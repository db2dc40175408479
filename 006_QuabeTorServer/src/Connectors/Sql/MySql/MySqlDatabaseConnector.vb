' Connects to MySQL through one MySqlConnection from the MySqlConnector library, opened by the
' constructor and closed by CloseConnection. Every command from GetCommand runs on that connection
' with a ten-minute timeout. Schema discovery queries INFORMATION_SCHEMA restricted to the
' database named in the datasource's connection configuration. GetFieldNames returns
' table-and-column names, and GetObjects returns base tables and views as DatasourceObjects in
' "Tables" and "Views" folders. GetNativeFieldValues reads the first column of the query
' BuildFieldValuesQuery produces, and QueryDataTable copies any result set into a DataTable typed
' from the reader's metadata.
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Persistency.Entities
Imports MySqlConnector

Namespace Connectors.Sql.MySql

    Friend Class MySqlDatabaseConnector
        Inherits SqlConnector

#Region "Private Properties"

        Private _Connection As MySqlConnection = Nothing
        Private ReadOnly Property Connection As MySqlConnection
            Get
                Return _Connection
            End Get
        End Property

#End Region

#Region "Protected Properties"

        ''' <summary>
        ''' Backticks quote each name part, as in `shop`.`orders`, and "@" marks the named
        ''' parameters these commands use.
        ''' </summary>
        Protected Overrides ReadOnly Property NamePrefix As String
            Get
                Return "`"
            End Get
        End Property

        Protected Overrides ReadOnly Property NameSuffix As String
            Get
                Return "`"
            End Get
        End Property

        Protected Overrides ReadOnly Property PathSeparator As String
            Get
                Return "."
            End Get
        End Property

        Protected Overrides ReadOnly Property ParameterPrefix As String
            Get
                Return "@"
            End Get
        End Property

#End Region

#Region "Constructors"

        Friend Sub New(pDatasource As Datasource, pConnectionString As String)
            MyBase.New(pDatasource)
            ' Opening happens before CreateDatasourceState runs. A failed Open throws out of the
            ' constructor, so no connector exists without an open connection.
            _Connection = New MySqlConnection(pConnectionString)
            Connection.Open()
            InitialDatasourceState = CreateDatasourceState()
        End Sub

#End Region

#Region "Friend Methods"

        Friend Overrides Sub CloseConnection()
            Connection.Close()
        End Sub

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' AddWithValue lets MySqlConnector infer each parameter's type from its .NET value. Ten
        ''' minutes gives TotalSeconds of 600.0, which is stored in the Integer CommandTimeout as
        ''' 600 seconds.
        ''' </summary>
        Private Function GetCommand(pCommandText As String, ParamArray pParameters() As SqlCommandParameter) As MySqlCommand
            Dim Command As MySqlCommand = Nothing

            Command = New MySqlCommand(pCommandText, Connection)
            For Each Parameter In pParameters
                Command.Parameters.AddWithValue(Parameter.Name, Parameter.Value)
            Next
            Command.CommandTimeout = TimeSpan.FromMinutes(10.0R).TotalSeconds

            Return Command
        End Function

        ''' <summary>
        ''' Unpacks a SqlQuery so the text and parameters from BuildFieldValuesQuery get the same
        ''' parameter and timeout handling as direct calls.
        ''' </summary>
        Private Function GetCommand(pQuery As SqlQuery) As MySqlCommand
            Return GetCommand(pQuery.CommandText, pQuery.Parameters.ToArray())
        End Function

#End Region

#Region "Friend Methods"

        Friend Overrides Function GetFieldNames() As IEnumerable(Of String)
            Dim FieldNames As New List(Of String)

            ' MySQL's INFORMATION_SCHEMA spans every database on the server, so rows are limited
            ' to a TABLE_SCHEMA equal to the configured database. CType throws
            ' InvalidCastException if Datasource is not a MySqlDatabaseDatasource. With database
            ' shop, table orders and column id, the entry is "orders.id".
            Using MySqlCommand As MySqlCommand = GetCommand("SELECT * FROM `INFORMATION_SCHEMA`.`COLUMNS` WHERE `TABLE_SCHEMA`=@TableSchema", New SqlCommandParameter("TableSchema", CType(Datasource, MySqlDatabaseDatasource).ConnectionConfiguration.Database))
                Using MySqlDataReader As MySqlDataReader = MySqlCommand.ExecuteReader()
                    While MySqlDataReader.Read()
                        FieldNames.Add($"{MySqlDataReader("TABLE_NAME").ToString()}{PathSeparator}{MySqlDataReader("COLUMN_NAME").ToString()}")
                    End While
                End Using
            End Using

            Return FieldNames
        End Function

        Friend Overrides Function GetObjects() As IEnumerable(Of DatasourceObject)
            Dim DatasourceObjects As New List(Of DatasourceObject)
            Dim SqlConfiguration As SqlConfiguration = Nothing

            ' The literal 'table' or 'view' selected as DatasourceObjectType in each query below
            ' is the key FindObjectType looks up in this configuration.
            SqlConfiguration = SqlConfiguration.Read()

            ' The star is qualified with the table path so that all of its columns can follow the
            ' literal column. Both the schema and the table-type filter are bound parameters. Base
            ' tables are read first and views second.
            Using MySqlCommand As MySqlCommand = GetCommand("SELECT 'table' AS `DatasourceObjectType`, `INFORMATION_SCHEMA`.`TABLES`.* FROM `INFORMATION_SCHEMA`.`TABLES` WHERE `TABLE_SCHEMA`=@TableSchema AND `TABLE_TYPE`=@TableType",
                                                            New SqlCommandParameter("TableSchema", CType(Datasource, MySqlDatabaseDatasource).ConnectionConfiguration.Database),
                                                            New SqlCommandParameter("TableType", "BASE TABLE"))
                Using MySqlDataReader As MySqlDataReader = MySqlCommand.ExecuteReader()
                    While MySqlDataReader.Read()
                        DatasourceObjects.Add(New DatasourceObject())
                        With DatasourceObjects.Last()
                            .ContainerType = DatasourceObject.DatasourceObjectContainerType.None
                            .Name = MySqlDataReader("TABLE_NAME").ToString()
                            ' ObjectId is the bare table name without schema; an extractor built
                            ' on this object passes it to ExecuteTableOrViewQuery.
                            .ObjectId = MySqlDataReader("TABLE_NAME").ToString()
                            .ParentContainerId = "Tables"
                            .ParentContainerName = "Tables"
                            .ParentContainerType = DatasourceObject.DatasourceObjectParentContainerType.CustomFolder
                            .Type = SqlConfiguration.FindObjectType(MySqlDataReader("DatasourceObjectType").ToString()).GetCopy()
                        End With
                    End While
                End Using
            End Using

            Using MySqlCommand As MySqlCommand = GetCommand("SELECT 'view' AS `DatasourceObjectType`, `INFORMATION_SCHEMA`.`TABLES`.* FROM `INFORMATION_SCHEMA`.`TABLES` WHERE `TABLE_SCHEMA`=@TableSchema AND `TABLE_TYPE`=@TableType",
                                                            New SqlCommandParameter("TableSchema", CType(Datasource, MySqlDatabaseDatasource).ConnectionConfiguration.Database),
                                                            New SqlCommandParameter("TableType", "VIEW"))
                Using MySqlDataReader As MySqlDataReader = MySqlCommand.ExecuteReader()
                    While MySqlDataReader.Read()
                        DatasourceObjects.Add(New DatasourceObject())
                        With DatasourceObjects.Last()
                            .ContainerType = DatasourceObject.DatasourceObjectContainerType.None
                            .Name = MySqlDataReader("TABLE_NAME").ToString()
                            .ObjectId = MySqlDataReader("TABLE_NAME").ToString()
                            .ParentContainerId = "Views"
                            .ParentContainerName = "Views"
                            .ParentContainerType = DatasourceObject.DatasourceObjectParentContainerType.CustomFolder
                            .Type = SqlConfiguration.FindObjectType(MySqlDataReader("DatasourceObjectType").ToString()).GetCopy()
                        End With
                    End While
                End Using
            End Using

            Return DatasourceObjects
        End Function

#End Region

#Region "Protected Methods"

        Protected Overrides Function GetNativeFieldValues(pName As String, pSelector As DatasourceFieldValueSelector) As ObjectList
            Dim ObjectList As New ObjectList()

            ' Only column 0 of each row is read; any other columns the built query returns are
            ' ignored.
            Using MySqlCommand As MySqlCommand = GetCommand(BuildFieldValuesQuery(pName, pSelector))
                Using MySqlDataReader As MySqlDataReader = MySqlCommand.ExecuteReader()
                    While MySqlDataReader.Read()
                        ObjectList.Add(MySqlDataReader.Item(0))
                    End While
                End Using
            End Using

            Return ObjectList
        End Function

        Protected Overrides Function QueryDataTable(pSql As String, ParamArray pParameters() As SqlConnector.SqlCommandParameter) As DataTable
            Dim DataTable As New DataTable
            Dim Row As New List(Of Object)

            Using MySqlCommand As MySqlCommand = GetCommand(pSql, pParameters)
                Using MySqlDataReader As MySqlDataReader = MySqlCommand.ExecuteReader()
                    While MySqlDataReader.Read()
                        ' Columns come from the first row's metadata, so an empty result set
                        ' produces a DataTable with no columns, not one with an empty schema.
                        If DataTable.Columns.Count = 0 Then
                            For FieldIndex As Integer = 0 To MySqlDataReader.FieldCount - 1
                                DataTable.Columns.Add(New DataColumn(MySqlDataReader.GetName(FieldIndex), MySqlDataReader.GetFieldType(FieldIndex)))
                            Next
                        End If

                        ' Row is cleared and reused between rows; ToArray gives each DataTable row
                        ' its own array. Values, DBNull included, are stored as the reader returns
                        ' them.
                        Row.Clear()
                        For FieldIndex As Integer = 0 To MySqlDataReader.FieldCount - 1
                            Row.Add(MySqlDataReader(FieldIndex))
                        Next

                        DataTable.Rows.Add(Row.ToArray())
                    End While
                End Using
            End Using

            Return DataTable
        End Function

#End Region

    End Class
End Namespace
