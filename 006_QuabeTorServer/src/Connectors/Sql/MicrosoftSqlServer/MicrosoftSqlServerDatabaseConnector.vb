' Connects to Microsoft SQL Server through one SqlConnection that the constructor opens and
' CloseConnection closes. Every command built by GetCommand runs on that shared connection with a
' ten-minute timeout. Schema discovery reads INFORMATION_SCHEMA: GetFieldNames lists
' table-and-column names, and GetObjects lists base tables and views as DatasourceObjects under
' "Tables" and "Views" folders. GetNativeFieldValues runs the query that BuildFieldValuesQuery
' produces and keeps its first column. QueryDataTable copies any result set into a DataTable whose
' columns take the reader's names and types.
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Persistency.Entities
Imports System.Data.SqlClient

Namespace Connectors.Sql.MicrosoftSqlServer

    Friend Class MicrosoftSqlServerDatabaseConnector
        Inherits SqlConnector

#Region "Private Properties"

        Private _Connection As SqlConnection = Nothing
        Private ReadOnly Property Connection As SqlConnection
            Get
                Return _Connection
            End Get
        End Property

#End Region

#Region "Protected Properties"

        ''' <summary>
        ''' Square brackets quote each name part and "." joins the parts, as in [dbo].[Orders]; "@"
        ''' marks named parameters.
        ''' </summary>
        Protected Overrides ReadOnly Property NamePrefix As String
            Get
                Return "["
            End Get
        End Property

        Protected Overrides ReadOnly Property NameSuffix As String
            Get
                Return "]"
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
            ' The connection is opened before CreateDatasourceState runs and stays open for the
            ' connector's lifetime. An unreachable server or a bad connection string throws from
            ' Open, so no connector is constructed.
            _Connection = New SqlConnection(pConnectionString)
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
        ''' AddWithValue lets SqlClient infer each parameter's SQL type from its .NET value. Ten
        ''' minutes gives TotalSeconds of 600.0, which is narrowed into the Integer CommandTimeout
        ''' as 600 seconds.
        ''' </summary>
        Private Function GetCommand(pCommandText As String, ParamArray pParameters() As SqlCommandParameter) As SqlCommand
            Dim Command As SqlCommand = Nothing

            Command = New SqlCommand(pCommandText, Connection)
            For Each Parameter In pParameters
                Command.Parameters.AddWithValue(Parameter.Name, Parameter.Value)
            Next
            Command.CommandTimeout = TimeSpan.FromMinutes(10.0R).TotalSeconds

            Return Command
        End Function

        ''' <summary>
        ''' Unpacks a SqlQuery's text and parameters so queries built elsewhere get the same
        ''' parameter and timeout handling.
        ''' </summary>
        Private Function GetCommand(pQuery As SqlQuery) As SqlCommand
            Return GetCommand(pQuery.CommandText, pQuery.Parameters.ToArray())
        End Function

#End Region

#Region "Friend Methods"

        Friend Overrides Function GetFieldNames() As IEnumerable(Of String)
            Dim FieldNames As New List(Of String)

            ' INFORMATION_SCHEMA.COLUMNS covers the tables and views of the connected database.
            ' Each row yields TABLE_NAME.COLUMN_NAME, so table Orders with column Id gives
            ' "Orders.Id". The schema name is not part of the result.
            Using SqlCommand As SqlCommand = GetCommand("SELECT * FROM [INFORMATION_SCHEMA].[COLUMNS]")
                Using SqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()
                    While SqlDataReader.Read()
                        FieldNames.Add(SqlDataReader("TABLE_NAME").ToString() & PathSeparator & SqlDataReader("COLUMN_NAME").ToString())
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

            ' Base tables are read first and views second, so all tables come before all views in
            ' the result. Name and ObjectId both hold the bare table name, without schema.
            Using SqlCommand As SqlCommand = GetCommand("SELECT 'table' AS [DatasourceObjectType], * FROM [INFORMATION_SCHEMA].[TABLES] WHERE [TABLE_TYPE]=@TableType",
                                                        New SqlCommandParameter("TableType", "BASE TABLE"))
                Using SqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()
                    While SqlDataReader.Read()
                        DatasourceObjects.Add(New DatasourceObject())
                        With DatasourceObjects.Last()
                            .ContainerType = DatasourceObject.DatasourceObjectContainerType.None
                            .Name = SqlDataReader("TABLE_NAME").ToString()
                            .ObjectId = SqlDataReader("TABLE_NAME").ToString()
                            .ParentContainerId = "Tables"
                            .ParentContainerName = "Tables"
                            .ParentContainerType = DatasourceObject.DatasourceObjectParentContainerType.CustomFolder
                            .Type = SqlConfiguration.FindObjectType(SqlDataReader("DatasourceObjectType").ToString()).GetCopy()
                        End With
                    End While
                End Using
            End Using

            Using SqlCommand As SqlCommand = GetCommand("SELECT 'view' AS [DatasourceObjectType], * FROM [INFORMATION_SCHEMA].[TABLES] WHERE [TABLE_TYPE]=@TableType",
                                                        New SqlCommandParameter("TableType", "VIEW"))
                Using SqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()
                    While SqlDataReader.Read()
                        DatasourceObjects.Add(New DatasourceObject())
                        With DatasourceObjects.Last()
                            .ContainerType = DatasourceObject.DatasourceObjectContainerType.None
                            .Name = SqlDataReader("TABLE_NAME").ToString()
                            .ObjectId = SqlDataReader("TABLE_NAME").ToString()
                            .ParentContainerId = "Views"
                            .ParentContainerName = "Views"
                            .ParentContainerType = DatasourceObject.DatasourceObjectParentContainerType.CustomFolder
                            .Type = SqlConfiguration.FindObjectType(SqlDataReader("DatasourceObjectType").ToString()).GetCopy()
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

            ' Only the first column of each row is read; any further columns in the query from
            ' BuildFieldValuesQuery are ignored.
            Using SqlCommand As SqlCommand = GetCommand(BuildFieldValuesQuery(pName, pSelector))
                Using SqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()
                    While SqlDataReader.Read()
                        ObjectList.Add(SqlDataReader.Item(0))
                    End While
                End Using
            End Using

            Return ObjectList
        End Function

        Protected Overrides Function QueryDataTable(pSql As String, ParamArray pParameters() As SqlConnector.SqlCommandParameter) As DataTable
            Dim DataTable As New DataTable
            Dim Row As New List(Of Object)

            Using SqlCommand As SqlCommand = GetCommand(pSql, pParameters)
                Using SqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()
                    While SqlDataReader.Read()
                        ' Columns are created from the first row's reader metadata, so a query
                        ' that returns no rows yields a DataTable with no columns at all.
                        If DataTable.Columns.Count = 0 Then
                            For FieldIndex As Integer = 0 To SqlDataReader.FieldCount - 1
                                DataTable.Columns.Add(New DataColumn(SqlDataReader.GetName(FieldIndex), SqlDataReader.GetFieldType(FieldIndex)))
                            Next
                        End If

                        ' Row is cleared and reused for each row; ToArray gives each DataTable row
                        ' its own array. Values, DBNull included, are stored as the reader returns
                        ' them.
                        Row.Clear()
                        For FieldIndex As Integer = 0 To SqlDataReader.FieldCount - 1
                            Row.Add(SqlDataReader(FieldIndex))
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
