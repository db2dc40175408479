' Stand-in for the BigQuery client library that the server's BigQuery connector calls (not
' served, and the cloud service cannot be reached here). The service-account key is read by the
' real Google.Apis.Auth package; a query gets as far as the request it would send, then fails
' with an error that says the service is out of reach. No request leaves this machine.
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Bigquery.v2.Data

Namespace Google.Cloud.BigQuery.V2

  Public Enum BigQueryDbType
    [String]
    [DateTime]
    Numeric
    Bool
  End Enum

  Public Class BigQueryParameter

    Public Sub New(pName As String, pType As BigQueryDbType, pValue As Object)
      Name = pName
      Type = pType
      Value = pValue
    End Sub

    Public Property Name As String
    Public Property Type As BigQueryDbType
    Public Property Value As Object

  End Class

  Public Class BigQueryClient
    Implements IDisposable

    Private ReadOnly Credential As GoogleCredential

    Private Sub New(pProjectId As String, pCredential As GoogleCredential)
      ProjectId = pProjectId
      Credential = pCredential
    End Sub

    Public ReadOnly Property ProjectId As String

    Public Shared Function Create(pProjectId As String, pCredential As GoogleCredential) As BigQueryClient
      If String.IsNullOrEmpty(pProjectId) Then Throw New ArgumentException("A project id is required.", NameOf(pProjectId))
      If pCredential Is Nothing Then Throw New ArgumentNullException(NameOf(pCredential))
      Return New BigQueryClient(pProjectId, pCredential)
    End Function

    Public Function ExecuteQuery(pSql As String, pParameters As IEnumerable(Of BigQueryParameter)) As BigQueryResults
      If String.IsNullOrWhiteSpace(pSql) Then Throw New ArgumentException("The query is empty.", NameOf(pSql))
      Dim lAccount As String = If(TryCast(Credential.UnderlyingCredential, ServiceAccountCredential)?.Id, "(no service account)")
      Throw New Global.Google.GoogleApiException("bigquery", $"The BigQuery service cannot be reached from this machine (project '{ProjectId}', account '{lAccount}', {If(pParameters?.Count(), 0)} parameter(s)).")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

  End Class

  Public Class BigQueryResults
    Implements IEnumerable(Of BigQueryRow)

    Private ReadOnly Rows As IList(Of BigQueryRow)

    Friend Sub New(pSchema As TableSchema, pRows As IList(Of BigQueryRow))
      Schema = pSchema
      Rows = pRows
    End Sub

    Public ReadOnly Property Schema As TableSchema

    Public Function GetEnumerator() As IEnumerator(Of BigQueryRow) Implements IEnumerable(Of BigQueryRow).GetEnumerator
      Return Rows.GetEnumerator()
    End Function

    Private Function GetUntypedEnumerator() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return GetEnumerator()
    End Function

  End Class

  Public Class BigQueryRow

    Friend Sub New(pRawRow As TableRow)
      RawRow = pRawRow
    End Sub

    Public ReadOnly Property RawRow As TableRow

    Default Public ReadOnly Property Item(pIndex As Integer) As Object
      Get
        Return RawRow.F(pIndex).V
      End Get
    End Property

  End Class

End Namespace

Namespace Google.Apis.Bigquery.v2.Data

  Public Class TableSchema
    Public Property Fields As IList(Of TableFieldSchema) = New List(Of TableFieldSchema)
  End Class

  Public Class TableFieldSchema
    Public Property Name As String
    Public Property Type As String
  End Class

  Public Class TableRow
    Public Property F As IList(Of TableCell) = New List(Of TableCell)
  End Class

  Public Class TableCell
    Public Property V As Object
  End Class

End Namespace
