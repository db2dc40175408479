' Reads schema and data from an ODBC source through one connection, opened in the constructor and
' reused by every command until CloseConnection. Table, view and field listings come from SQL
' passed in by the caller rather than from fixed catalog queries. Each listing first checks that
' the result set has the column names it needs, and only then reads rows. All SQL goes through
' GetCommand, which binds parameters and sets a ten-minute timeout. ODBC errors are rethrown as
' plain exceptions that carry the failing SQL text.
Imports System.Data.Odbc
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Persistency.Entities

Namespace Connectors.Sql.Odbc
    ''' <summary>
    ''' Odbc utlities
    ''' </summary>
    Friend Class OdbcConnector
        Inherits SqlConnector

#Region "Declarations"
        ''' <summary>
        ''' One writer is shared by all instances of this connector.
        ''' </summary>
        Private Shared _LogWriter As New RawLogWriter(NameOf(OdbcConnector))

        Private Shared ReadOnly Property LogWriter() As RawLogWriter
            Get
                Return _LogWriter
            End Get
        End Property

        ''' <summary>
        ''' Opened in the constructor and used by every command built in GetCommand; it stays open
        ''' until CloseConnection.
        ''' </summary>
        Private _Connection As OdbcConnection = Nothing
        Private ReadOnly Property Connection() As OdbcConnection
            Get
                Return _Connection
            End Get
        End Property

        ''' <summary>
        ''' SQL supplied by the caller for GetFieldNames; its result must have TABLE_NAME and
        ''' COLUMN_NAME columns, and an empty value turns field listing off.
        ''' </summary>
        Private _FieldQuery As String

        Private ReadOnly Property FieldQuery() As String
            Get
                Return _FieldQuery
            End Get
        End Property
        ''' <summary>
        ''' SQL that lists views; its result must have a TABLE_NAME column, because GetViewsOrTables
        ''' reads that column for both kinds.
        ''' </summary>
        Private _ViewQuery As String

        Private ReadOnly Property ViewQuery() As String
            Get
                Return _ViewQuery
            End Get
        End Property
        ''' <summary>
        ''' SQL that lists tables; its result must have TABLE_NAME, and an empty value means no
        ''' tables are listed.
        ''' </summary>
        Private _TableQuery As String

        Private ReadOnly Property TableQuery() As String
            Get
                Return _TableQuery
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

        Protected Overrides ReadOnly Property ParameterPrefix() As String
            Get
                Return "@"
            End Get
        End Property
#End Region

        ''' <summary>
        ''' The marker is always '?' whatever pIndex is, and ODBC binds these markers by position,
        ''' so the order of parameters added in GetCommand must match the order of markers in the
        ''' SQL text.
        ''' </summary>
        Protected Overrides Function CreateParameterPlaceholder(pIndex As String) As Object
            ' For odbc, it's ODBC or OLEDB, place holder is '?'
            Return "?"
        End Function

        ''' <summary>
        ''' Returns the same '?' as the placeholder whatever pIndex is; with positional binding the
        ''' name plays no part in matching values.
        ''' </summary>
        Protected Overrides Function CreateParameterName(pIndex As String) As Object
            ' For odbc, it's ODBC or OLEDB, place holder is '?'
            Return "?"
        End Function

        ''' <summary>
        ''' Opening here means a bad connection string or an unreachable source makes construction
        ''' throw. The queries are stored before CreateDatasourceState runs, so that call sees an
        ''' open connection and all three queries.
        ''' </summary>
        Friend Sub New(pDatasource As Datasource, pConnectionString As String, pFieldQuery As String, pTableQuery As String, pViewQuery As String)
            MyBase.New(pDatasource)
            _Connection = New OdbcConnection(pConnectionString)
            Connection.Open()
            _FieldQuery = pFieldQuery
            _TableQuery = pTableQuery
            _ViewQuery = pViewQuery
            ' create state
            InitialDatasourceState = CreateDatasourceState()
        End Sub

        Friend Overrides Sub CloseConnection()
            Connection.Close()
        End Sub

#Region "Supporting Methods"
        ''' <summary>
        ''' Compares the expected names with the result's schema, ignoring case. Example: schema
        ''' columns table_name and Column_Name checked against {TABLE_NAME, COLUMN_NAME} give an
        ''' empty list; a schema with only TABLE_NAME gives {COLUMN_NAME}, in the caller's casing.
        ''' </summary>
        Private Function GetDefinitelyMissingTableColumns(pReader As OdbcDataReader, pExpectedColumns As String()) As List(Of String)
            Dim lSchemaTable As DataTable = pReader.GetSchemaTable()
            ' With no schema information nothing can be shown to be missing, so the check passes
            ' and reading goes ahead.
            If lSchemaTable Is Nothing Then
                Return New List(Of String)
            End If

            Dim lMissingColumns As New List(Of String)

            ' try to load all existing fields
            ' not all tables have reserved fields, so we don't show an error if a
            ' table does not have them
            ' We start by reading all schema table fields
            Dim lTableFields As New List(Of String)
            For Each lRow As DataRow In lSchemaTable.Rows
                ' Lower-cased so that the Contains check below ignores differences in case in the
                ' names the driver reports.
                lTableFields.Add(lRow("ColumnName").ToString.ToLower())
            Next
            ' Now check expected ones
            For Each lExpectedColumn In pExpectedColumns
                If Not lTableFields.Contains(lExpectedColumn.ToLower()) Then
                    lMissingColumns.Add(lExpectedColumn)
                End If
            Next

            Return lMissingColumns
        End Function

        ''' <summary>
        ''' Builds a command on the shared connection and adds the parameters in array order, which
        ''' is the binding order for the '?' markers.
        ''' </summary>
        Private Function GetCommand(pCommandText As String, ParamArray pParameters() As SqlCommandParameter) As OdbcCommand
            Dim lCommand As OdbcCommand = Nothing
            lCommand = New OdbcCommand(pCommandText, Connection)
            ' add parameters
            For Each lParameter In pParameters
                lCommand.Parameters.AddWithValue(lParameter.Name, lParameter.Value)
            Next
            ' set the timeout to 10 minutes
            lCommand.CommandTimeout = CInt(TimeSpan.FromMinutes(10).TotalSeconds)
            Return lCommand
        End Function

        ''' <summary>
        ''' Turns the query's parameters into an array so it can reuse the ParamArray overload.
        ''' </summary>
        Private Function GetCommand(pQuery As SqlQuery) As OdbcCommand
            Return GetCommand(pQuery.CommandText, pQuery.Parameters.ToArray())
        End Function
#End Region

#Region "SqlConnector Overrides"
        ''' <summary>
        ''' Returns one 'TABLE.COLUMN' entry per row of the field query, with repeats removed.
        ''' </summary>
        Friend Overrides Function GetFieldNames() As IEnumerable(Of String)
            Dim lFields As New List(Of String)

            ' When no field query is set, nothing is run and the result is empty.
            If String.IsNullOrEmpty(FieldQuery) Then
                Return lFields
            End If

            ' load all tables with their columns
            Try
                LogWriter.WriteDebug($"GetFieldNames about to exectute the following SQL: '{FieldQuery}'")
                Using lCommand As OdbcCommand = GetCommand(FieldQuery)
                    Using lReader As OdbcDataReader = lCommand.ExecuteReader
                        ' This exception is not an OdbcException, so it passes the Catch below
                        ' without the SQL text being added.
                        Dim lMissingColumns As List(Of String) = GetDefinitelyMissingTableColumns(lReader, {"TABLE_NAME", "COLUMN_NAME"})
                        If lMissingColumns.Count > 0 Then
                            Throw New Exception($"Missing columns {String.Join(", ", lMissingColumns)} from the field query")
                        End If

                        With lReader
                            While .Read()
                                ' Example: TABLE_NAME ORDERS and COLUMN_NAME ID give ORDERS.ID.
                                lFields.Add(.Item("TABLE_NAME").ToString() & PathSeparator & .Item("COLUMN_NAME").ToString())
                            End While
                        End With
                    End Using
                End Using

                ' Distinct compares with exact case, so ORDERS.ID and orders.id both remain.
                Return lFields.Distinct()
            Catch ex As OdbcException
                ' Keeps the original exception as the inner one and adds the SQL, so the log shows
                ' which statement failed.
                Throw New Exception($"{ex.Message} (Sql Query: '{FieldQuery}')", ex)
            End Try
        End Function

        Protected Overrides Function GetNativeFieldValues(pName As String, pSelector As DatasourceFieldValueSelector) As ObjectList
            Dim lNativeValues As New ObjectList()
            ' Built before the Try so the Catch can quote its command text; errors raised while
            ' building it are not wrapped.
            Dim lQuery As SqlQuery = BuildFieldValuesQuery(pName, pSelector)

            Try
                LogWriter.WriteDebug($"GetNativeFieldValues for {pName} about to exectute the following SQL: '{lQuery.CommandText}'")
                Using lCommand As OdbcCommand = GetCommand(lQuery)
                    Using lReader As OdbcDataReader = lCommand.ExecuteReader
                        With lReader
                            While .Read()
                                ' Only the first column of each row is kept; any other columns the
                                ' built query returns are ignored.
                                lNativeValues.Add(.Item(0))
                            End While
                        End With
                    End Using
                End Using

                Return lNativeValues
            Catch ex As OdbcException
                Throw New Exception($"{ex.Message} (Sql Query: '{lQuery.CommandText}')", ex)
            End Try
        End Function

        ''' <summary>
        ''' Lists tables or views from the configured query, one entry per distinct TABLE_NAME,
        ''' placed under a 'Tables' or 'Views' folder whose type comes from the SQL configuration.
        ''' </summary>
        Public Function GetViewsOrTables(isView As Boolean) As IEnumerable(Of DatasourceObject)
            Dim lMasterSQL As String = String.Empty
            Dim lFolderPath As String = String.Empty
            Dim lType As String = String.Empty
            Dim lView As SqlConfiguration = Nothing

            ' determine master sql statement
            If isView Then
                lMasterSQL = ViewQuery
                lFolderPath = "Views"
                lType = "view"
            Else
                lMasterSQL = TableQuery
                lFolderPath = "Tables"
                lType = "table"
            End If

            ' load configuration
            lView = SqlConfiguration.Read()
            ' The configuration has already been read even when no query is set; in that case this
            ' list is returned empty.
            Dim lList As New List(Of DatasourceObject)

            ' execute sql statement
            If Not String.IsNullOrEmpty(lMasterSQL) Then
                LogWriter.WriteDebug($"GetViewsOrTables about to exectute the following SQL: '{lMasterSQL}'")
                Try
                    Using lCommand As OdbcCommand = GetCommand(lMasterSQL)
                        Using lReader As OdbcDataReader = lCommand.ExecuteReader
                            Dim lMissingColumns As List(Of String) = GetDefinitelyMissingTableColumns(lReader, {"TABLE_NAME"})
                            If lMissingColumns.Count > 0 Then
                                Throw New Exception($"Missing columns {String.Join(", ", lMissingColumns)} from the {lFolderPath} query")
                            End If

                            With lReader
                                While .Read()

                                    Dim lObjectName As String = .Item("TABLE_NAME").ToString()
                                    ' Skips repeated names, such as one row per column of the same
                                    ' table; the match is case-sensitive and scans the whole list,
                                    ' so the cost grows with the square of the object count.
                                    If Not lList.Any(Function(l) l.Name = lObjectName) Then
                                        lList.Add(New DatasourceObject())
                                        With lList.Last
                                            .ContainerType = DatasourceObject.DatasourceObjectContainerType.None
                                            .Name = lObjectName
                                            ' The name is also used as the object id, so ids are
                                            ' distinct only within one kind.
                                            .ObjectId = lObjectName
                                            .ParentContainerId = lFolderPath
                                            .ParentContainerName = lFolderPath
                                            ' 'table' or 'view' picks the object type from the
                                            ' configuration.
                                            .Type = lView.FindObjectType(lType).GetCopy()
                                            .ParentContainerType = DatasourceObject.DatasourceObjectParentContainerType.CustomFolder
                                        End With
                                    End If
                                End While
                            End With
                        End Using
                    End Using
                Catch ex As OdbcException
                    Throw New Exception($"{ex.Message} (Sql Query: '{lMasterSQL}')", ex)
                End Try
            End If
            Return lList
        End Function

        Friend Overrides Function GetObjects() As IEnumerable(Of DatasourceObject)
            Dim lList As New List(Of DatasourceObject)
            ' Tables come first, then views; repeats are removed within each call only, so a name
            ' returned by both queries appears twice.
            lList.AddRange(GetViewsOrTables(False))
            lList.AddRange(GetViewsOrTables(True))
            Return lList
        End Function

        ''' <summary>
        ''' Copies the whole result into a DataTable whose columns take the reader's column names
        ''' and types.
        ''' </summary>
        Protected Overrides Function QueryDataTable(pSql As String, ParamArray pParameters() As SqlCommandParameter) As DataTable
            Dim lQueryTable As New DataTable
            Dim lValues As New List(Of Object)

            ' Load all tokens
            LogWriter.WriteDebug($"QueryDataTable about to exectute the following SQL: '{pSql}'")

            Try
                Using lCommand As OdbcCommand = GetCommand(pSql, pParameters)
                    Using lReader As OdbcDataReader = lCommand.ExecuteReader
                        While lReader.Read

                            ' add columns
                            If lQueryTable.Columns.Count = 0 Then
                                For n As Integer = 0 To lReader.FieldCount - 1
                                    lQueryTable.Columns.Add(New DataColumn(lReader.GetName(n), lReader.GetFieldType(n)))
                                Next
                            End If

                            ' copy row
                            lValues.Clear()
                            For n As Integer = 0 To lReader.FieldCount - 1
                                lValues.Add(lReader.Item(n))
                            Next
                            lQueryTable.Rows.Add(lValues.ToArray)
                        End While
                    End Using
                End Using
                Return lQueryTable
            Catch ex As OdbcException
                Throw New Exception($"{ex.Message} (Sql Query: '{pSql}')", ex)
            End Try
        End Function
#End Region

    End Class
End Namespace
