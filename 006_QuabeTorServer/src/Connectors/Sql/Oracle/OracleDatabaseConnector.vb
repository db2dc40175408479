' Reads schema and data from an Oracle database through one connection, opened in the constructor
' and shared by all commands until CloseConnection. Unlike the ODBC connector, the table, view and
' column listings use fixed queries over the current user's dictionary views, and tables are
' limited to the USERS tablespace. Every statement goes through GetCommand, which binds
' parameters, keeps the statement out of the statement cache and sets a ten-minute timeout. Oracle
' errors are passed on unwrapped, without the SQL text added.
Imports Oracle.ManagedDataAccess.Client
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Persistency.Entities

Namespace Connectors.Sql.Oracle
    Friend Class OracleDatabaseConnector
        Inherits SqlConnector

#Region "Declarations"
        Private _Connection As OracleConnection = Nothing
        ''' <summary>
        ''' Opened once in the constructor; every command in this class runs on it.
        ''' </summary>
        Private ReadOnly Property Connection() As OracleConnection
            Get
                Return _Connection
            End Get
        End Property
#End Region

#Region "Overrides"
        Protected Overrides ReadOnly Property NamePrefix() As String
            Get
                Return """"
            End Get
        End Property

        Protected Overrides ReadOnly Property NameSuffix() As String
            Get
                Return """"
            End Get
        End Property

        Protected Overrides ReadOnly Property PathSeparator() As String
            Get
                Return "."
            End Get
        End Property

        ''' <summary>
        ''' Oracle bind variables are written with a colon, as in :Users below.
        ''' </summary>
        Protected Overrides ReadOnly Property ParameterPrefix() As String
            Get
                Return ":"
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Opening here means construction fails on an unusable connection string; the state is
        ''' created only after the connection is open.
        ''' </summary>
        Friend Sub New(pDatasource As Datasource, pConnectionString As String)
            MyBase.New(pDatasource)
            _Connection = New OracleConnection(pConnectionString)
            Connection.Open()
            ' create state
            InitialDatasourceState = CreateDatasourceState()
        End Sub

        Friend Overrides Sub CloseConnection()
            Connection.Close()
        End Sub

#Region "Supporting Methods"
        ''' <summary>
        ''' Parameters are added in array order; ODP.NET binds by position unless BindByName is set,
        ''' and this method does not set it.
        ''' </summary>
        Private Function GetCommand(pCommandText As String, ParamArray pParameters() As SqlCommandParameter) As OracleCommand
            Dim lCommand As OracleCommand = Nothing
            lCommand = New OracleCommand(pCommandText, Connection)
            ' Keeps this statement out of the ODP.NET statement cache.
            lCommand.AddToStatementCache = False
            ' add parameters
            For Each lParameter In pParameters
                lCommand.Parameters.Add(lParameter.Name, lParameter.Value)
            Next
            ' set the timeout to 10 minutes
            lCommand.CommandTimeout = CInt(TimeSpan.FromMinutes(10).TotalSeconds)
            Return lCommand
        End Function

        Private Function GetCommand(pQuery As SqlQuery) As OracleCommand
            Return GetCommand(pQuery.CommandText, pQuery.Parameters.ToArray())
        End Function
#End Region

#Region "SqlConnector Overrides"
        ''' <summary>
        ''' Lists 'TABLE.COLUMN' for user tables in the USERS tablespace, then 'VIEW.COLUMN' for
        ''' user views; repeats are not removed here.
        ''' </summary>
        Friend Overrides Function GetFieldNames() As IEnumerable(Of String)
            Dim lFields As New List(Of String)

            ' load all tables with their columns
            Using lCommand As OracleCommand = GetCommand("SELECT USER_TABLES.TABLE_NAME, USER_TAB_COLUMNS.COLUMN_NAME FROM USER_TABLES LEFT JOIN USER_TAB_COLUMNS ON USER_TAB_COLUMNS.TABLE_NAME = USER_TABLES.TABLE_name WHERE USER_TABLES.TABLESPACE_NAME = :Users", New SqlCommandParameter("Users", "USERS"))
                Using lReader As OracleDataReader = lCommand.ExecuteReader
                    With lReader
                        While .Read()
                            lFields.Add(.Item("TABLE_NAME").ToString & PathSeparator & .Item("COLUMN_NAME").ToString)
                        End While
                    End With
                End Using
            End Using

            ' Views have no tablespace, so this query takes every view owned by the current user.
            Using lCommand As OracleCommand = GetCommand("SELECT USER_VIEWS.VIEW_NAME, USER_TAB_COLUMNS.COLUMN_NAME FROM USER_VIEWS LEFT JOIN USER_TAB_COLUMNS ON USER_TAB_COLUMNS.TABLE_NAME = USER_VIEWS.VIEW_NAME")
                Using lReader As OracleDataReader = lCommand.ExecuteReader
                    With lReader
                        While .Read()
                            lFields.Add(.Item("VIEW_NAME").ToString & PathSeparator & .Item("COLUMN_NAME").ToString)
                        End While
                    End With
                End Using
            End Using
            Return lFields
        End Function

        ''' <summary>
        ''' Keeps only the first column of each row returned by the query that BuildFieldValuesQuery
        ''' builds.
        ''' </summary>
        Protected Overrides Function GetNativeFieldValues(pName As String, pSelector As DatasourceFieldValueSelector) As ObjectList
            Dim lNativeValues As New ObjectList()
            Using lCommand As OracleCommand = GetCommand(BuildFieldValuesQuery(pName, pSelector))
                Using lReader As OracleDataReader = lCommand.ExecuteReader
                    With lReader
                        While .Read()
                            lNativeValues.Add(.Item(0))
                        End While
                    End With
                End Using
            End Using
            Return lNativeValues
        End Function

        ''' <summary>
        ''' Builds the table entries first and then the view entries, each placed under a Tables or
        ''' Views folder.
        ''' </summary>
        Friend Overrides Function GetObjects() As IEnumerable(Of DatasourceObject)
            Dim lList As New List(Of DatasourceObject)
            Dim lSqlConfiguration As SqlConfiguration = Nothing

            lSqlConfiguration = SqlConfiguration.Read()

            ' The literal 'table' column gives each row the key that FindObjectType uses below.
            Using lCommand As OracleCommand = GetCommand("SELECT 'table' AS DatasourceObjectType, TABLE_NAME FROM USER_TABLES WHERE TABLESPACE_NAME = 'USERS'", New SqlCommandParameter("Users", "USERS"))
                Using lReader As OracleDataReader = lCommand.ExecuteReader
                    While lReader.Read()
                        lList.Add(New DatasourceObject())
                        With lList.Last
                            .ContainerType = DatasourceObject.DatasourceObjectContainerType.None
                            .Name = lReader.Item("TABLE_NAME").ToString
                            ' Name and id are both the raw dictionary name, which Oracle stores in
                            ' upper case unless the object was created with a quoted name.
                            .ObjectId = lReader.Item("TABLE_NAME").ToString
                            .ParentContainerId = "Tables"
                            .ParentContainerName = "Tables"
                            .ParentContainerType = DatasourceObject.DatasourceObjectParentContainerType.CustomFolder
                            .Type = lSqlConfiguration.FindObjectType(lReader.Item("DatasourceObjectType").ToString).GetCopy()
                        End With
                    End While
                End Using
            End Using

            ' Each row carries the literal 'view' as its type key.
            Using lCommand As OracleCommand = GetCommand("SELECT 'view' AS DatasourceObjectType, VIEW_NAME FROM USER_VIEWS")
                Using lReader As OracleDataReader = lCommand.ExecuteReader
                    While lReader.Read()
                        lList.Add(New DatasourceObject())
                        With lList.Last
                            .ContainerType = DatasourceObject.DatasourceObjectContainerType.None
                            .Name = lReader.Item("VIEW_NAME").ToString
                            .ObjectId = lReader.Item("VIEW_NAME").ToString
                            .ParentContainerId = "Views"
                            .ParentContainerName = "Views"
                            .ParentContainerType = DatasourceObject.DatasourceObjectParentContainerType.CustomFolder
                            .Type = lSqlConfiguration.FindObjectType(lReader.Item("DatasourceObjectType").ToString).GetCopy()
                        End With
                    End While
                End Using
            End Using

            Return lList
        End Function

        ''' <summary>
        ''' Same copy-to-DataTable approach as the ODBC connector: columns come from the first row,
        ''' so an empty result has no columns.
        ''' </summary>
        Protected Overrides Function QueryDataTable(pSql As String, ParamArray pParameters() As SqlCommandParameter) As DataTable
            Dim lQueryTable As New DataTable
            Dim lValues As New List(Of Object)

            ' Load all tokens
            Using lCommand As OracleCommand = GetCommand(pSql, pParameters)
                Using lReader As OracleDataReader = lCommand.ExecuteReader
                    ' Without this, reading an Oracle NUMBER with more precision than
                    ' System.Decimal throws InvalidCastException; with it, the value is reduced to
                    ' fit.
                    lReader.SuppressGetDecimalInvalidCastException = True
                    While lReader.Read

                        ' add columns
                        If lQueryTable.Columns.Count = 0 Then
                            For n As Integer = 0 To lReader.FieldCount - 1
                                lQueryTable.Columns.Add(New DataColumn(lReader.GetName(n), lReader.GetFieldType(n)))
                            Next
                        End If

                        ' copy row
                        lValues.Clear()
                        ' Values are read by position so that they line up with the columns
                        ' created from the same positions.
                        For n As Integer = 0 To lReader.FieldCount - 1
                            lValues.Add(lReader.Item(n))
                        Next
                        lQueryTable.Rows.Add(lValues.ToArray)
                    End While
                End Using
            End Using
            Return lQueryTable
        End Function

#End Region

    End Class
End Namespace
