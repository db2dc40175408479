' Connects the SQL connector base to a Power BI XMLA endpoint through the PowerBIXMLA provider
' classes, and adds a small row wrapper used for DAX/DMV results. The shared factory methods turn
' either a raw connection string or service principal details into a provider connection string.
' The private constructor derives two strings from it: a plain one for SQL and one with
' UseMDX=true for DAX/DMV. Each string backs its own connection, opened lazily and cached until
' CloseConnection closes and clears both. SQL work (field lists, field values, QueryDataTable)
' runs on the first connection, and DAX/DMV text runs on the second before being shaped into a
' table, a scalar or a list.
Imports System.Net.Security

Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Persistency.Entities
Imports Microsoft.Identity.Client
Imports QuabeTor.Server.Logging
Imports System.Web.UI.WebControls
Imports QuabeTor.Server.Runtime


Namespace Connectors.Sql.PowerBiConnector
''' <summary>
''' Instances can only be built through the two shared factory methods because the constructor is
''' private.
''' </summary>
Friend Class PowerBiConnector

    Inherits SqlConnector

    ''' <summary>
    ''' Shared by every instance, so all connectors of this type log under the same name.
    ''' </summary>
    Private Shared ReadOnly Property LogWriter As New RawLogWriter(NameOf(PowerBiConnector))

    ''' <summary>
    ''' Read from the converted connection string in the constructor, and put in place of each
    ''' "&lt;catalog&gt;" token in SQL text by QueryDataTableInternal.
    ''' </summary>
    Private ReadOnly Property Catalog As String = String.Empty

    ''' <summary>
    ''' Nothing means not yet opened or already closed; GetSqlConnection and GetDaxOrDmvConnection
    ''' open a fresh connection in that case.
    ''' </summary>
    Private Property SqlConnection As CData.PowerBIXMLA.PowerBIXMLAConnection = Nothing
    Private Property DaxOrDmvConnection As CData.PowerBIXMLA.PowerBIXMLAConnection = Nothing

    Private ReadOnly Property SqlConnectionString As String = String.Empty
    Private ReadOnly Property DaxOrDmvConnectionString As String = String.Empty

    ''' <summary>
    ''' Identifiers for this provider are wrapped in double quotes; the suffix below matches the
    ''' prefix.
    ''' </summary>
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

    ''' <summary>
    ''' Also joins table and column in GetFieldNames, so table Sales and column Amount give
    ''' "Sales.Amount".
    ''' </summary>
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

    ''' <summary>
    ''' Expects the provider-form string produced by the connection string helper, not the raw user
    ''' input.
    ''' </summary>
    Private Sub New(pDatasource As Datasource, pMadConnectionString As String)
        MyBase.New(pDatasource)

        'As per documentation at: https://cloud.cdata.com/docs/1161/Dynamics365Business/#/ConnectionString , these OEM fields are *not* standard fields and are specific to CData product. But they are normal fields... 
        Dim myOemPassword As String = QuabeTor.Server.Data.EncryptedString.FromEncryptedText("<ENCRYPTED_OEM_KEY>").PlainText

        ' Taken from the converted string before the OAuth and OEM settings are put in front of
        ' it.
        _Catalog = QuabeTor.Server.Connectors.PowerBi.PowerBiConnectionStringHelper.GetCatalogFromConnectionString(pMadConnectionString)

        ' The in-memory OAuth settings location is named after the SHA-256 hash of the whole
        ' connection string, so identical strings give the same location name and different
        ' strings give different names.
        _SqlConnectionString = String.Format("OAuthSettingsLocation=memory://{0};OEMKey={1};{2}", 
                                             Cryptography.CryptographySupporter.ComputeSha256Hash(pMadConnectionString),
                                             myOemPassword,
                                             pMadConnectionString)
        
        ' The two strings differ only by the trailing UseMDX=true setting, which is what separates
        ' the DAX/DMV connection from the SQL one.
        _DaxOrDmvConnectionString = String.Format("{0};UseMDX=true",
                                                  SqlConnectionString)
        InitialDatasourceState = CreateDatasourceState()
    End Sub

    ''' <summary>
    ''' Passes the raw string to the helper together with a Logs\PowerBi folder under the runtime
    ''' root directory.
    ''' </summary>
    Friend Shared Function FromMadConnectionString(pDatasource As Datasource, pMadConnectionString As String) As PowerBiConnector
        Dim myLogPath As String = System.IO.Path.Combine(RuntimeContext.RootDirectoryPath, "Logs", "PowerBi")
        Dim myCDataConnectionString As String = QuabeTor.Server.Connectors.PowerBi.PowerBiConnectionStringHelper.ValidateAndConvertToCDataConnectionString(pMadConnectionString, myLogPath)

        Return New PowerBiConnector(pDatasource, myCDataConnectionString)
    End Function


    ''' <summary>
    ''' Same route as FromMadConnectionString, but the helper builds the provider string from
    ''' service principal credentials plus workspace and dataset.
    ''' </summary>
    Friend Shared Function FromAzureServicePrincipalDetails(
        pDatasource As Datasource,
        pTenantId As String,
        pClientId As String,
        pClientSecret As String,
        pWorkspace As String,
        pDataset As String) As PowerBiConnector

        Dim myLogPath As String = System.IO.Path.Combine(RuntimeContext.RootDirectoryPath, "Logs", "PowerBi")
        Dim myCDataConnectionString As String = QuabeTor.Server.Connectors.PowerBi.PowerBiConnectionStringHelper.ValidateAndConvertToCDataConnectionString(pTenantId, pClientId, pClientSecret, pWorkspace, pDataset, myLogPath)

        Return New PowerBiConnector(pDatasource, myCDataConnectionString)
    End Function

    ''' <summary>
    ''' The field is assigned only after Open returns, so if Open throws the field stays Nothing and
    ''' the next call tries again.
    ''' </summary>
    Private Function GetSqlConnection() As CData.PowerBIXMLA.PowerBIXMLAConnection
        If SqlConnection Is Nothing Then
            Dim myNewConnection As New CData.PowerBIXMLA.PowerBIXMLAConnection(SqlConnectionString)
            myNewConnection.Open()
            SqlConnection = myNewConnection
        End If

        Return SqlConnection
    End Function

    ''' <summary>
    ''' Same lazy pattern as GetSqlConnection, but for the UseMDX=true string.
    ''' </summary>
    Private Function GetDaxOrDmvConnection() As CData.PowerBIXMLA.PowerBIXMLAConnection
        If DaxOrDmvConnection Is Nothing Then
            Dim myNewConnection As New CData.PowerBIXMLA.PowerBIXMLAConnection(DaxOrDmvConnectionString)
            myNewConnection.Open()
            DaxOrDmvConnection = myNewConnection

        End If

        Return DaxOrDmvConnection
    End Function

    ''' <summary>
    ''' Resetting both fields to Nothing lets the next query open new connections; if neither is
    ''' open, nothing happens.
    ''' </summary>
    Friend Overrides Sub CloseConnection()
        If SqlConnection IsNot Nothing Then
            SqlConnection.Close()
            SqlConnection = Nothing
        End If

        If DaxOrDmvConnection IsNot Nothing Then
            DaxOrDmvConnection.Close()
            DaxOrDmvConnection = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Always runs on the SQL connection. Every parameter is sent with DbType.String, whatever its
    ''' value type.
    ''' </summary>
    Private Function GetCommand(pCommandText As String, ParamArray pParameters() As SqlCommandParameter) As CData.PowerBIXMLA.PowerBIXMLACommand

        Dim myCommand As New CData.PowerBIXMLA.PowerBIXMLACommand(pCommandText, GetSqlConnection())
        Dim myParameter As CData.PowerBIXMLA.PowerBIXMLAParameter = Nothing

        For Each myCurrentParameter In pParameters
            myParameter = myCommand.CreateParameter()
            myParameter.ParameterName = myCurrentParameter.Name
            myParameter.Value = myCurrentParameter.Value
            myParameter.DbType = DbType.String
            myCommand.Parameters.Add(myParameter)
        Next

        ' Ten minutes, that is 600 seconds.
        myCommand.CommandTimeout = CInt(TimeSpan.FromMinutes(10).TotalSeconds)

        Return myCommand
    End Function

    Private Function GetCommand(pQuery As SqlQuery) As CData.PowerBIXMLA.PowerBIXMLACommand
        Return GetCommand(pQuery.CommandText, pQuery.Parameters.ToArray)
    End Function

    ''' <summary>
    ''' Reads the sys_tablecolumns metadata table and returns one "Table.Column" name per row, in
    ''' reader order. The query text is run as written, with no catalog substitution.
    ''' </summary>
    Friend Overrides Function GetFieldNames() As IEnumerable(Of String)
        Dim myReturnValue As New List(Of String)
        Dim myQuery As String = "SELECT TableName, ColumnName FROM sys_tablecolumns"

        LogWriter.WriteDebug(String.Format("GetFieldNames about to exectute the following SQL: '{0}'", myQuery))

        Using myCommand As CData.PowerBIXMLA.PowerBIXMLACommand = GetCommand(myQuery)
            Using myReader As CData.PowerBIXMLA.PowerBIXMLADataReader = myCommand.ExecuteReader
                Do While myReader.Read

                    myReturnValue.Add(String.Concat(myReader("TableName").ToString, PathSeparator, myReader("ColumnName").ToString))

                Loop
            End Using
        End Using

        Return myReturnValue
    End Function


    ''' <summary>
    ''' Forwards to the Friend method so that other code in the assembly can call the same lookup
    ''' without going through the protected override.
    ''' </summary>
    Protected Overrides Function GetNativeFieldValues(pName As String, pSelector As DatasourceFieldValueSelector) As ObjectList
        Return GetNativeFieldValuesInternal(pName, pSelector)
    End Function

    ''' <summary>
    ''' The query comes from BuildFieldValuesQuery. Only the first column of each result row is
    ''' kept, so a selector that yields several columns still returns one value per row.
    ''' </summary>
    Friend Function GetNativeFieldValuesInternal(pName As String, pSelector As DatasourceFieldValueSelector) As ObjectList
        Dim myReturnValue As New ObjectList()
        Dim myQuery As SqlQuery = BuildFieldValuesQuery(pName, pSelector)

        LogWriter.WriteDebug(String.Format("GetNativeFieldValues for {0} about to exectute the following SQL: '{1}'", pName, myQuery.CommandText))

        Using myCommand As CData.PowerBIXMLA.PowerBIXMLACommand = GetCommand(pQuery:=myQuery)
            Using myReader As CData.PowerBIXMLA.PowerBIXMLADataReader = myCommand.ExecuteReader
                Do While myReader.Read

                    myReturnValue.Add(myReader(0))

                Loop
            End Using
        End Using

        Return myReturnValue
    End Function

    ''' <summary>
    ''' This connector reports no datasource objects.
    ''' </summary>
    Friend Overrides Function GetObjects() As IEnumerable(Of DatasourceObject)

        Return Enumerable.Empty(Of DatasourceObject)()
    End Function

    ''' <summary>
    ''' Runs text on the DAX/DMV connection with Nothing as the parameter array. Metrics are counted
    ''' only when a table came back, and the result goes through ConvertToMadDataTable before it is
    ''' returned.
    ''' </summary>
    Friend Overrides Function ExecuteDaxOrDmvQuery(pDaxOrDmv As String) As Data.DataTable
        Dim myReturnValue As New DataTable

        LogWriter.WriteDebug(String.Format("QueryDataTable about to exectute the following DAX/DMV: '{0}'", pDaxOrDmv))

        myReturnValue = QueryDataTableInternal(False, pDaxOrDmv, Nothing)

        If myReturnValue IsNot Nothing Then
            Services.Metrics.Monitoring.Instance.IncrementMadBuildDataTableRows(Datasource.GetType.Name, NameOf(ExecuteDaxOrDmvQuery), myReturnValue.Rows.Count)
            Services.Metrics.Monitoring.Instance.IncrementMadBuildDataTables(Datasource.GetType.Name, NameOf(ExecuteDaxOrDmvQuery))
        End If

        Return ConvertToMadDataTable(myReturnValue)
    End Function

    ''' <summary>
    ''' The Integer argument is converted to the enum. Scalar gives the first cell of the first row,
    ''' or Nothing if there are no rows or no columns. ListOfSimpleRows wraps each row in a
    ''' SimpleDataRow. ListFromSingleColumn returns the first column of each row. Any other value
    ''' throws.
    ''' </summary>
    Friend Overrides Function EvaluateDaxOrDmvDatasourceExpression(pDaxOrDmvQuery As String, Optional pReturnValueType As Integer = EvaluateDaxOrDmvDatasourceExpressionReturnValueType.Scalar) As Object

        Dim myReturnValueType As EvaluateDaxOrDmvDatasourceExpressionReturnValueType = pReturnValueType
        Dim myDataTable As DataTable = QueryDataTableInternal(False, pDaxOrDmvQuery)

        Services.Metrics.Monitoring.Instance.IncrementMadBuildDataTableRows(Datasource.GetType.Name, NameOf(EvaluateDaxOrDmvDatasourceExpression), myDataTable.Rows.Count)
        Services.Metrics.Monitoring.Instance.IncrementMadBuildDataTables(Datasource.GetType.Name, NameOf(EvaluateDaxOrDmvDatasourceExpression))

        If myReturnValueType = EvaluateDaxOrDmvDatasourceExpressionReturnValueType.Scalar Then

            If myDataTable.Rows.Count = 0 Then
                Return Nothing 'found no rows! return Nothing
            ElseIf myDataTable.Columns.Count = 0 Then
                Return Nothing 'found no columns! return Nothing for single value (there is nothing to return because there are no columns anyway)
            End If

            Return myDataTable.Rows(0).Item(0)

        ElseIf pReturnValueType = EvaluateDaxOrDmvDatasourceExpressionReturnValueType.ListOfSimpleRows Then

            Dim myReturnValues As New List(Of Object)

            For Each myDataRow As DataRow In myDataTable.Rows

                myReturnValues.Add(New SimpleDataRow(myDataRow))

            Next

            Return myReturnValues

        ElseIf pReturnValueType = EvaluateDaxOrDmvDatasourceExpressionReturnValueType.ListFromSingleColumn Then


            ' A two-column result throws here even when it has no rows, because the column count
            ' is checked first.
            If myDataTable.Columns.Count <> 1 Then
                Throw New Exception($"Expected table with single column when return value type is {pReturnValueType} ({myReturnValueType})")
            End If

            Dim myReturnValues As New List(Of Object)

            For Each myDataRow As DataRow In myDataTable.Rows
                myReturnValues.Add(myDataRow.Item(0))
            Next

            Return myReturnValues

        Else
            Throw New Exception($"Unsupported return value type '{pReturnValueType}")

        End If
    End Function

    Protected Overrides Function QueryDataTable(pSql As String, ParamArray pParameters() As SqlCommandParameter) As System.Data.DataTable
        Return QueryDataTableInternal(True, pSql, pParameters)
    End Function

    ''' <summary>
    ''' pIsSql picks both the connection and whether catalog substitution happens; DAX/DMV text is
    ''' used exactly as given.
    ''' </summary>
    Friend Function QueryDataTableInternal(pIsSql As Boolean, pQuery As String, ParamArray pParameters() As SqlCommandParameter) As System.Data.DataTable

        Dim myReturnValue As New DataTable
        Dim myConnection As CData.PowerBIXMLA.PowerBIXMLAConnection = Nothing

        If pIsSql = True Then

            ' With Catalog "Sales", "SELECT * FROM <catalog>.T" becomes "SELECT * FROM Sales.T";
            ' every occurrence of the token is replaced.
            pQuery = pQuery.Replace("<catalog>", $"{Catalog}")

            LogWriter.WriteDebug(String.Format("QueryDataTable about to exectute the following SQL: '{0}'", pQuery))

            myConnection = GetSqlConnection()

        Else

            LogWriter.WriteDebug(String.Format("QueryDataTable about to exectute the following DAX/DMV: '{0}'", pQuery))

            myConnection = GetDaxOrDmvConnection()

        End If

        Using myAdapter As New CData.PowerBIXMLA.PowerBIXMLADataAdapter(pQuery, myConnection)
            ' The array is Nothing when a caller passes Nothing explicitly, as
            ' ExecuteDaxOrDmvQuery does, and empty when the argument is simply left out.
            If pParameters IsNot Nothing Then
                For Each myCurrentParameter In pParameters
                    Dim myParameter = myAdapter.SelectCommand.CreateParameter()
                    myParameter.ParameterName = myCurrentParameter.Name
                    myParameter.Value = myCurrentParameter.Value
                    ' As in GetCommand, parameters are always typed as strings.
                    myParameter.DbType = DbType.String
                    myAdapter.SelectCommand.Parameters.Add(myParameter)
                Next
            End If
            myAdapter.Fill(myReturnValue)
        End Using

        Return myReturnValue
    End Function
End Class
End Namespace

Namespace Connectors.Sql

#Region "Classes"
''' <summary>
''' In the debugger a row shows as its CSV text, for example "Row: 1, A".
''' </summary>
<DebuggerDisplay("Row: {ToCsv()}")>
Public Class SimpleDataRow

    Implements IComparable

    ''' <summary>
    ''' Holds the wrapped row; the constructor rejects Nothing, so every member can use it without a
    ''' check.
    ''' </summary>
    Private ReadOnly Property m_DataRow As System.Data.DataRow

    Public Sub New(pDataRow As System.Data.DataRow)
        If (pDataRow Is Nothing) Then Throw New ArgumentException($"{NameOf(pDataRow)} should not be null", NameOf(pDataRow))
        m_DataRow = pDataRow
    End Sub

    ''' <summary>
    ''' The index is 1-based: for a row with 3 values, 1 returns the first and 3 the last, while 0
    ''' or 4 throws.
    ''' </summary>
    Default Public ReadOnly Property Item(pItemIndex As Integer) As Object
        Get
            If pItemIndex < 1 Or pItemIndex > m_DataRow.ItemArray.Length Then
                Throw New Exception($"Cannot find item with index {pItemIndex}. Key should be between 1 and {m_DataRow.ItemArray.Length}")
            End If

            Return m_DataRow(pItemIndex - 1)
        End Get
    End Property

    ''' <summary>
    ''' Name lookup goes straight to the DataRow, so an unknown column name fails the way DataRow
    ''' lookup does.
    ''' </summary>
    Default Public ReadOnly Property Item(pColumnName As String) As Object
        Get
            Return m_DataRow(pColumnName)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return ""
    End Function

    ''' <summary>
    ''' Joins the row values with ", ", so values 1 and "A" give "1, A". A DBNull value shows as an
    ''' empty string.
    ''' </summary>
    Public Function ToCsv() As String
        Return String.Join(", ", m_DataRow.ItemArray)
    End Function

    ''' <summary>
    ''' Rows are ordered by comparing their CSV text with culture-aware string comparison. Numbers
    ''' therefore sort as text: a row starting with 10 comes before one starting with 9. Passing
    ''' anything that is not a SimpleDataRow throws ArgumentException.
    ''' </summary>
    Public Function CompareTo(pOtherRow As Object) As Integer Implements IComparable.CompareTo
        Dim myOtherRow As SimpleDataRow = TryCast(pOtherRow, SimpleDataRow)
        Dim myLeft As String
        Dim myRight As String

        If (Not TypeOf pOtherRow Is SimpleDataRow) Then
            Throw New ArgumentException($"Object is not a {NameOf(SimpleDataRow)}.")
        End If

        myLeft = ToCsv()
        myRight = myOtherRow.ToCsv()

        Return myLeft.CompareTo(myRight)
    End Function

End Class

#End Region

End Namespace
