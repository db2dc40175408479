' Reports whether a single report-document creation request has been processed, for clients that
' poll by RequestId. Execute loads the CreateReportDocumentRequest and throws if no request has
' that ID. The converted report document is attached only once processing is done.
Imports QuabeTor.Interop
Imports QuabeTor.Server.Interop
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime

Namespace Services.Api.Methods

  Friend Class GetCreateReportDocumentRequestStatus
    Inherits ApiMethod

    Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "GET"

    Friend Sub New(pRequest As Http.HttpRequest)
      MyBase.New(pRequest)
    End Sub

    Friend Overrides Function Execute() As IInteropObject
      Dim vRequestId As Guid = Guid.Empty
      Dim vRequest As CreateReportDocumentRequest = Nothing
      Dim vResult As CreateReportDocumentsRequestStatusStructure = Nothing

      ValidateParameters(ParameterValidationType.All, "RequestId")

      ' A RequestId that is not a valid GUID fails here, in the Guid constructor.
      vRequestId = New Guid(Request.Parameters("RequestId"))
      vRequest = RuntimeContext.Repository.QueryEntity(Of CreateReportDocumentRequest)(vRequestId)
      If vRequest Is Nothing Then Throw New Exception("A request with the given ID does not exist.")

      vResult = New CreateReportDocumentsRequestStatusStructure With {.HasBeenProcessed = vRequest.HasBeenProcessed}
      ' Until processing finishes, ReportDocument is left unset, so callers must check
      ' HasBeenProcessed first.
      If vResult.HasBeenProcessed = True Then
        vResult.ReportDocument = InteropConverter.ConvertToInteropStructure(vRequest.ReportDocument)
      End If

      Return vResult
    End Function

  End Class

End Namespace
