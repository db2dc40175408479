' Runs parameterized SQL against Google BigQuery and returns the rows as a DataTable. The
' constructor reads the project id from a service-account JSON text and keeps the whole text. Each
' query builds its own client from that text, maps the call's parameters to BigQuery types and
' copies the schema and rows into a new table. Field names, objects and native field values come
' back empty. No connection outlives a query.
Imports Google.Apis.Bigquery.v2.Data
Imports Google.Cloud.BigQuery.V2
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Persistency.Entities
Imports System.IO
Imports System.Text

Namespace Connectors.Sql.BigQuery

    Friend Class BigQueryConnector
        Inherits SqlConnector

#Region "Private Properties"

        ''' <summary>
        ''' Set from the JSON key "project_id", or empty when that key is absent.
        ''' </summary>
        Private _ProjectId As String = String.Empty
        Private _AuthenticationJson As String = String.Empty

        Private ReadOnly Property ProjectId As String
            Get
                Return _ProjectId
            End Get
        End Property

        Private ReadOnly Property AuthenticationJson As String
            Get
                Return _AuthenticationJson
            End Get
        End Property

#End Region

#Region "Protected Properties"

        ''' <summary>
        ''' Backtick is both prefix and suffix, the way BigQuery quotes identifiers.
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

        Friend Sub New(pDatasource As Datasource, pAuthenticationJson As String)
            MyBase.New(pDatasource)
            ' The JSON is parsed only to read the project id; the raw text is kept for building
            ' credentials on every query.
            Dim JsonAuthentication As JsonObject = JsonObject.FromJsonString(pAuthenticationJson)
            _ProjectId = JsonAuthentication.GetString("project_id", "")
            _AuthenticationJson = pAuthenticationJson
            JsonAuthentication = Nothing
            ' Runs after both fields are assigned, so any use of them inside CreateDatasourceState
            ' sees their values.
            InitialDatasourceState = CreateDatasourceState()
        End Sub

#End Region

#Region "Friend Methods"

        ''' <summary>
        ''' Nothing to close, because GetClient makes a new client for each query and QueryDataTable
        ''' disposes it.
        ''' </summary>
        Friend Overrides Sub CloseConnection()

        End Sub

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' The caller owns the returned client and must dispose it. The stream can close on return
        ''' because the credential has already been read from it.
        ''' </summary>
        Private Function GetClient() As BigQueryClient
            Using MemoryStream As New MemoryStream(Encoding.UTF8.GetBytes(AuthenticationJson))
                Return BigQueryClient.Create(ProjectId, Google.Apis.Auth.OAuth2.GoogleCredential.FromStream(MemoryStream))
            End Using
        End Function

#End Region

#Region "Friend Methods"

        ''' <summary>
        ''' No field names are discovered; the result is always empty.
        ''' </summary>
        Friend Overrides Function GetFieldNames() As IEnumerable(Of String)
            Return {}
        End Function

        ''' <summary>
        ''' No datasource objects are listed; the result is always empty.
        ''' </summary>
        Friend Overrides Function GetObjects() As IEnumerable(Of DatasourceObject)
            Return {}
        End Function

#End Region

#Region "Protected Methods"

        ''' <summary>
        ''' Always an empty list.
        ''' </summary>
        Protected Overrides Function GetNativeFieldValues(pName As String, pSelector As DatasourceFieldValueSelector) As ObjectList
            Return New ObjectList()
        End Function

        Protected Overrides Function QueryDataTable(pSql As String, ParamArray pParameters() As SqlConnector.SqlCommandParameter) As DataTable
            Dim Results As BigQueryResults = Nothing
            Dim BigQueryParameters As New List(Of BigQueryParameter)
            Dim DataTable As New DataTable
            Dim Row As New List(Of Object)

            For Each Parameter As SqlConnector.SqlCommandParameter In pParameters
                If Parameter.Value Is Nothing Then
                    ' A null value has no runtime type to match, so it is sent as a STRING
                    ' parameter holding null.
                    BigQueryParameters.Add(New BigQueryParameter(Parameter.Name, BigQueryDbType.String, Nothing))
                Else
                    ' Matching is on the exact runtime type. Every value that is not String,
                    ' Date or Boolean, such as Integer, Double or Decimal, is sent as NUMERIC.
                    Select Case Parameter.Value.GetType()
                        Case GetType(String) : BigQueryParameters.Add(New BigQueryParameter(Parameter.Name, BigQueryDbType.String, Parameter.Value))
                        Case GetType(Date) : BigQueryParameters.Add(New BigQueryParameter(Parameter.Name, BigQueryDbType.DateTime, Parameter.Value))
                        Case GetType(Boolean) : BigQueryParameters.Add(New BigQueryParameter(Parameter.Name, BigQueryDbType.Bool, Parameter.Value))
                        Case Else : BigQueryParameters.Add(New BigQueryParameter(Parameter.Name, BigQueryDbType.Numeric, Parameter.Value))
                    End Select
                End If
            Next

            Using Client As BigQueryClient = GetClient()
                ' The query runs with the mapped parameters, and its schema is read before any
                ' row.
                Results = Client.ExecuteQuery(pSql, BigQueryParameters)
                For Each SchemaField As TableFieldSchema In Results.Schema.Fields
                    Dim Column As DataColumn = DataTable.Columns.Add()
                    Column.ColumnName = SchemaField.Name

                    ' Matching is case-insensitive. A type not listed here, such as TIMESTAMP,
                    ' leaves the column at the String type that Columns.Add gives it.
                    Select Case SchemaField.Type.ToLower()
                        Case "string" : Column.DataType = GetType(String)
                        Case "int64", "integer" : Column.DataType = GetType(Long)
                        Case "bool", "boolean" : Column.DataType = GetType(Boolean)
                        Case "float" : Column.DataType = GetType(Double)
                        Case "numeric", "bignumeric" : Column.DataType = GetType(Decimal)
                        Case "date", "datetime" : Column.DataType = GetType(Date)
                    End Select

                    Column = Nothing
                Next

                For Each BigQueryRow As BigQueryRow In Results
                    ' One list is reused for every row. This works because ToArray hands the table
                    ' a copy before the next Clear.
                    Row.Clear()
                    ' Cells are read by position, in the same order the schema columns were added,
                    ' so each value lands in its own column.
                    For RowIndex As Integer = 0 To BigQueryRow.RawRow.F.Count - 1
                        Row.Add(BigQueryRow(RowIndex))
                    Next
                    DataTable.Rows.Add(Row.ToArray())
                Next
            End Using

            ' The table holds copies of the values, so it stays usable after the client is
            ' disposed.
            Return DataTable
        End Function

#End Region

    End Class

End Namespace
