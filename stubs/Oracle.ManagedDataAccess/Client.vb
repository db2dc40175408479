' Stand-in for the Oracle data provider for .NET Framework that the server's Oracle connector
' calls (not served for net48, and no Oracle server can be had here). The connection string is
' parsed for real, the connect descriptor included; Open tries the listener's TCP address and
' fails with a clear error when nothing answers there. Past that point a real Oracle session
' would begin, which this stand-in cannot hold, so Open fails then too and says so.
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

Namespace Oracle.ManagedDataAccess.Client

  Public NotInheritable Class OracleConnection
    Inherits DbConnection

    Private _ConnectionString As String = String.Empty
    Private _State As ConnectionState = ConnectionState.Closed

    Public Sub New(pConnectionString As String)
      ConnectionString = pConnectionString
    End Sub

    Public Overrides Property ConnectionString As String
      Get
        Return _ConnectionString
      End Get
      Set(value As String)
        Dim lBuilder As New DbConnectionStringBuilder()
        ' Throws on a malformed string, as the provider does.
        lBuilder.ConnectionString = If(value, String.Empty)
        _ConnectionString = If(value, String.Empty)
        DataSourceText = GetValue(lBuilder, "Data Source")
        UserId = GetValue(lBuilder, "User Id")
        Host = GetDescriptorValue("HOST")
        Dim lPort As Integer
        Port = If(Integer.TryParse(GetDescriptorValue("PORT"), lPort), lPort, 1521)
        ServiceName = GetDescriptorValue("SERVICE_NAME")
        If Host = String.Empty AndAlso DataSourceText <> String.Empty AndAlso Not DataSourceText.StartsWith("(") Then
          ' Easy connect: host[:port][/service]
          Dim lMatch As Match = Regex.Match(DataSourceText, "^(?:/+)?([^:/]+)(?::(\d+))?(?:/(.*))?$")
          If lMatch.Success Then
            Host = lMatch.Groups(1).Value
            If lMatch.Groups(2).Success Then Port = Integer.Parse(lMatch.Groups(2).Value)
            ServiceName = lMatch.Groups(3).Value
          End If
        End If
      End Set
    End Property

    Friend Property DataSourceText As String = String.Empty
    Friend Property UserId As String = String.Empty
    Friend Property Host As String = String.Empty
    Friend Property Port As Integer = 1521
    Friend Property ServiceName As String = String.Empty

    Private Shared Function GetValue(pBuilder As DbConnectionStringBuilder, pKey As String) As String
      Dim lValue As Object = Nothing
      Return If(pBuilder.TryGetValue(pKey, lValue), CStr(lValue).Trim(), String.Empty)
    End Function

    Private Function GetDescriptorValue(pKey As String) As String
      Dim lMatch As Match = Regex.Match(DataSourceText, "\(\s*" & pKey & "\s*=\s*([^)]*?)\s*\)", RegexOptions.IgnoreCase)
      Return If(lMatch.Success, lMatch.Groups(1).Value, String.Empty)
    End Function

    Public Overrides ReadOnly Property Database As String
      Get
        Return ServiceName
      End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
      Get
        Return DataSourceText
      End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
      Get
        Throw New InvalidOperationException("The connection is not open.")
      End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
      Get
        Return _State
      End Get
    End Property

    Public Overrides Sub Open()
      If _State = ConnectionState.Open Then Throw New InvalidOperationException("The connection is already open.")
      If Host = String.Empty Then Throw New ArgumentException("The connection string names no Oracle host (Data Source).")
      Using lClient As New TcpClient()
        Try
          If Not lClient.ConnectAsync(Host, Port).Wait(TimeSpan.FromSeconds(15)) Then
            Throw New TimeoutException("the connect attempt timed out")
          End If
        Catch lException As Exception
          Dim lCause As Exception = If(TypeOf lException Is AggregateException, lException.InnerException, lException)
          Throw New InvalidOperationException($"Cannot connect to the Oracle listener at {Host}:{Port} (service '{ServiceName}', user '{UserId}'): {lCause.Message}", lCause)
        End Try
      End Using
      Throw New NotSupportedException($"An Oracle listener answers at {Host}:{Port}, but this stand-in for the Oracle data provider cannot open a database session (service '{ServiceName}', user '{UserId}').")
    End Sub

    Public Overrides Sub Close()
      _State = ConnectionState.Closed
    End Sub

    Public Overrides Sub ChangeDatabase(pDatabaseName As String)
      Throw New NotSupportedException("Oracle connections cannot change the database.")
    End Sub

    Protected Overrides Function BeginDbTransaction(pIsolationLevel As IsolationLevel) As DbTransaction
      Throw New InvalidOperationException("The connection is not open.")
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
      Throw New NotSupportedException("Use New OracleCommand(text, connection).")
    End Function

  End Class

  Public Class OracleCommand
    Implements IDisposable

    Public Sub New(pCommandText As String, pConnection As OracleConnection)
      CommandText = pCommandText
      Connection = pConnection
    End Sub

    Public Property CommandText As String
    Public Property Connection As OracleConnection
    Public Property CommandTimeout As Integer
    Public Property AddToStatementCache As Boolean = True
    Public ReadOnly Property Parameters As New OracleParameterCollection()

    Public Function ExecuteReader() As OracleDataReader
      If Connection Is Nothing OrElse Connection.State <> ConnectionState.Open Then
        Throw New InvalidOperationException("The connection must be open to execute a command.")
      End If
      Throw New NotSupportedException("This stand-in for the Oracle data provider holds no database session.")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

  End Class

  Public Class OracleParameter
    Public Property ParameterName As String
    Public Property Value As Object
  End Class

  Public Class OracleParameterCollection
    Inherits List(Of OracleParameter)

    Public Overloads Function Add(pName As String, pValue As Object) As OracleParameter
      Dim lParameter As New OracleParameter With {.ParameterName = pName, .Value = pValue}
      Add(lParameter)
      Return lParameter
    End Function

  End Class

  Public Class OracleDataReader
    Implements IDisposable

    Private ReadOnly Reader As DbDataReader

    Friend Sub New(pReader As DbDataReader)
      Reader = pReader
    End Sub

    Public Property SuppressGetDecimalInvalidCastException As Boolean

    Public Function Read() As Boolean
      Return Reader.Read()
    End Function

    Default Public ReadOnly Property Item(pName As String) As Object
      Get
        Return Reader(pName)
      End Get
    End Property

    Default Public ReadOnly Property Item(pOrdinal As Integer) As Object
      Get
        Return Reader(pOrdinal)
      End Get
    End Property

    Public ReadOnly Property FieldCount As Integer
      Get
        Return Reader.FieldCount
      End Get
    End Property

    Public Function GetName(pOrdinal As Integer) As String
      Return Reader.GetName(pOrdinal)
    End Function

    Public Function GetFieldType(pOrdinal As Integer) As Type
      Return Reader.GetFieldType(pOrdinal)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
      Reader.Dispose()
    End Sub

  End Class

End Namespace
