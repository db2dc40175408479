' Connects to a Snowflake database through one SnowflakeDbConnection, which the constructor opens
' and every command then reuses until CloseConnection. Field names and tables or views are read
' from INFORMATION_SCHEMA and filtered by the schema and database in the datasource's Snowflake
' connection configuration. Those filters are bound as :-prefixed parameters. QueryDataTable
' builds its DataTable by hand from a data reader, taking the column names and types from the
' reader.
Imports System.Net.Security

Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Persistency.Entities
Imports Snowflake.Data.Client


Namespace Connectors.Sql.SnowflakeConnector
''' <summary>
''' SqlConnector implementation that requires its Datasource to be a SnowflakeDatabaseDatasource for
''' the metadata queries.
''' </summary>
Friend Class SnowflakeDatabaseConnector

    Inherits SqlConnector

    ''' <summary>
    ''' Assigned only in the constructor; every command created by GetCommand runs on it.
    ''' </summary>
    Private ReadOnly Property Connection As SnowflakeDbConnection = Nothing

    Protected Overrides ReadOnly Property NamePrefix As String
        Get
            Return """"
        End Get
    End Property

    Protected Overrides ReadOnly Property NameSuffix As String
        Get
            Return """"
        End Get
    End Property

    Protected Overrides ReadOnly Property PathSeparator As String
        Get
            Return "."
        End Get
    End Property

    ''' <summary>
    ''' Matches the :TableSchemaParam and :TableCatalogParam placeholders written in this class's
    ''' metadata queries.
    ''' </summary>
    Protected Overrides ReadOnly Property ParameterPrefix As String
        Get
            Return ":"
        End Get
    End Property

    ''' <summary>
    ''' Opens the connection immediately, so an exception from Open propagates out of New and no
    ''' instance is produced.
    ''' </summary>
    Friend Sub New(pDatasource As Datasource, pConnectionString As String)
        MyBase.New(pDatasource)
        Connection = New SnowflakeDbConnection(pConnectionString)
        Connection.Open()
        InitialDatasourceState = CreateDatasourceState()
    End Sub

    ''' <summary>
    ''' Closes the connection opened in the constructor; nothing in this class reopens it.
    ''' </summary>
    Friend Overrides Sub CloseConnection()
        Connection.Close()
    End Sub

    ''' <summary>
    ''' Every parameter is bound as DbType.String, and each command gets a 600-second timeout.
    ''' </summary>
    Private Function GetCommand(pCommandText As String, ParamArray pParameters() As SqlCommandParameter) As SnowflakeDbCommand

        Dim myCommand As New SnowflakeDbCommand(Connection, pCommandText)
        Dim myParameter As SnowflakeDbParameter = Nothing

        For Each myCurrentParameter In pParameters
            myParameter = myCommand.CreateParameter()
            myParameter.ParameterName = myCurrentParameter.Name
            myParameter.Value = myCurrentParameter.Value
            myParameter.DbType = DbType.String
            myCommand.Parameters.Add(myParameter)
        Next

        myCommand.CommandTimeout = CInt(TimeSpan.FromMinutes(10).TotalSeconds)

        Return myCommand
    End Function

    Private Function GetCommand(pQuery As SqlQuery) As SnowflakeDbCommand
        Return GetCommand(pQuery.CommandText, pQuery.Parameters.ToArray)
    End Function

    ''' <summary>
    ''' The DirectCast throws InvalidCastException if the datasource is not a
    ''' SnowflakeDatabaseDatasource. Each column row becomes TABLE_NAME.COLUMN_NAME, for example
    ''' ORDERS.ID.
    ''' </summary>
    Friend Overrides Function GetFieldNames() As IEnumerable(Of String)

        Dim myReturnValue As New List(Of String)
        Dim mySnowflakeDatasource As SnowflakeDatabaseDatasource = DirectCast(Datasource, SnowflakeDatabaseDatasource)
        Dim myConnectionConfiguration As SnowflakeDatabaseConnectionConfiguration = mySnowflakeDatasource.ConnectionConfiguration

        Using myCommand As SnowflakeDbCommand = GetCommand("SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA=:TableSchemaParam AND TABLE_CATALOG=:TableCatalogParam",
                                                           New SqlCommandParameter("TableSchemaParam", myConnectionConfiguration.Schema),
                                                           New SqlCommandParameter("TableCatalogParam", myConnectionConfiguration.Database))
            Using myReader As Common.DbDataReader = myCommand.ExecuteReader
                Do While myReader.Read
                    myReturnValue.Add(myReader("TABLE_NAME").ToString + PathSeparator + myReader("COLUMN_NAME").ToString)
                Loop
            End Using
        End Using

        Return myReturnValue
    End Function

    ''' <summary>
    ''' Runs the base class's field-values query and keeps only the first column of each row, in
    ''' reader order.
    ''' </summary>
    Protected Overrides Function GetNativeFieldValues(pName As String, pSelector As DatasourceFieldValueSelector) As Server.Collections.ObjectList
        Dim myValues As New Server.Collections.ObjectList()

        Using myCommand As SnowflakeDbCommand = GetCommand(pQuery:=BuildFieldValuesQuery(pName, pSelector))
            Using myReader As Common.DbDataReader = myCommand.ExecuteReader
                Do While myReader.Read
                    myValues.Add(myReader(0))
                Loop
            End Using
        End Using

        Return myValues
    End Function

    ''' <summary>
    ''' Lists base tables first and then views, in two separate queries. Each row becomes a
    ''' DatasourceObject placed under a custom folder named Tables or Views, with the table name
    ''' used as both name and id.
    ''' </summary>
    Friend Overrides Function GetObjects() As IEnumerable(Of DatasourceObject)
        Dim myReturnValue As New List(Of DatasourceObject)
        Dim mySqlConfiguration As SqlConfiguration = Nothing
        Dim mySnowflakeDatasource As SnowflakeDatabaseDatasource = DirectCast(Datasource, SnowflakeDatabaseDatasource)
        Dim myConnectionConfiguration As SnowflakeDatabaseConnectionConfiguration = mySnowflakeDatasource.ConnectionConfiguration

        ' The configuration is read once per call and used to map the literal type names table and
        ' view to object types.
        mySqlConfiguration = SqlConfiguration.Read

        ' Only rows with TABLE_TYPE BASE TABLE are listed, so views are picked up solely by the
        ' second query.
        Using myCommand As SnowflakeDbCommand = GetCommand("select 'table' AS DATASOURCEOBJECTTYPE, TABLE_NAME, TABLE_TYPE from INFORMATION_SCHEMA.TABLES " &
                                                           " WHERE TABLE_SCHEMA=:TableSchemaParam AND TABLE_CATALOG=:TableCatalogParam AND TABLE_TYPE='BASE TABLE'",
                                                           New SqlCommandParameter("TableSchemaParam", myConnectionConfiguration.Schema),
                                                           New SqlCommandParameter("TableCatalogParam", myConnectionConfiguration.Database))
            Using myReader As Common.DbDataReader = myCommand.ExecuteReader
                Do While myReader.Read

                    myReturnValue.Add(New DatasourceObject)

                    With myReturnValue.Last
                        .ContainerType = DatasourceObject.DatasourceObjectContainerType.None
                        .Name = myReader("TABLE_NAME").ToString
                        .ObjectId = myReader("TABLE_NAME").ToString
                        .ParentContainerId = "Tables"
                        .ParentContainerName = "Tables"
                        .ParentContainerType = DatasourceObject.DatasourceObjectParentContainerType.CustomFolder
                        ' GetCopy gives each object its own type instance rather than sharing the
                        ' configured one.
                        .Type = mySqlConfiguration.FindObjectType(myReader("DATASOURCEOBJECTTYPE").ToString).GetCopy
                    End With

                Loop
            End Using
        End Using


        Using myCommand As SnowflakeDbCommand = GetCommand("select 'view' AS DATASOURCEOBJECTTYPE, TABLE_NAME from INFORMATION_SCHEMA.VIEWS" &
                                                           " WHERE TABLE_SCHEMA=:TableSchemaParam AND TABLE_CATALOG=:TableCatalogParam",
                                                           New SqlCommandParameter("TableSchemaParam", myConnectionConfiguration.Schema),
                                                           New SqlCommandParameter("TableCatalogParam", myConnectionConfiguration.Database))
            Using myReader As Common.DbDataReader = myCommand.ExecuteReader
                Do While myReader.Read

                    myReturnValue.Add(New DatasourceObject)

                    With myReturnValue.Last
                        .ContainerType = DatasourceObject.DatasourceObjectContainerType.None
                        .Name = myReader("TABLE_NAME").ToString
                        .ObjectId = myReader("TABLE_NAME").ToString
                        .ParentContainerId = "Views"
                        .ParentContainerName = "Views"
                        .ParentContainerType = DatasourceObject.DatasourceObjectParentContainerType.CustomFolder
                        .Type = mySqlConfiguration.FindObjectType(myReader("DATASOURCEOBJECTTYPE").ToString).GetCopy
                    End With

                Loop
            End Using
        End Using

        Return myReturnValue
    End Function

    ''' <summary>
    ''' The reader's first row supplies the column names and field types, so an empty result returns
    ''' a table with no columns and no rows.
    ''' </summary>
    Protected Overrides Function QueryDataTable(pSql As String, ParamArray pParameters() As SqlCommandParameter) As System.Data.DataTable
        Dim myReturnValue As New DataTable
        Dim myItemArray As New List(Of Object)

        Using myCommand As SnowflakeDbCommand = GetCommand(pSql, pParameters)
            Using myReader As Common.DbDataReader = myCommand.ExecuteReader
                Do While myReader.Read

                    If myReturnValue.Columns.Count = 0 Then
                        For i As Integer = 0 To myReader.FieldCount - 1
                            myReturnValue.Columns.Add(New DataColumn(myReader.GetName(i), myReader.GetFieldType(i)))
                        Next
                    End If

                    ' The same list is reused for every row, so it is cleared before this row's
                    ' values are collected.
                    myItemArray.Clear()

                    For i As Integer = 0 To myReader.FieldCount - 1
                        myItemArray.Add(myReader(i))
                    Next

                    ' Values are added by ordinal, matching the column order created from the
                    ' first row.
                    myReturnValue.Rows.Add(myItemArray.ToArray)

                Loop
            End Using
        End Using

        Return myReturnValue
    End Function
End Class
End Namespace
