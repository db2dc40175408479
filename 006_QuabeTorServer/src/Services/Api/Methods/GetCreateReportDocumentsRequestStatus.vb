' Reports the status of a multi-document creation request and, once it is processed, returns its
' results. A single document is returned as it is. Otherwise the documents are packed into one
' ZIP, which is titled with the request's ZipFileName. After the answer is built, each document's
' Content is set to Nothing and persisted, so a later status call no longer finds the stored
' bytes.
Imports QuabeTor.Interop
Imports QuabeTor.Server.Interop
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Io

Namespace Services.Api.Methods

  Friend Class GetCreateReportDocumentsRequestStatus
    Inherits ApiMethod

    Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "GET"

    Friend Sub New(pRequest As Http.HttpRequest)
      MyBase.New(pRequest)
    End Sub

    Friend Overrides Function Execute() As IInteropObject
      Dim vRequestId As Guid = Guid.Empty
      Dim vRequest As CreateReportDocumentsRequest = Nothing
      Dim vResult As CreateReportDocumentsRequestStatusStructure = Nothing

      Dim vZipArchive As ZipArchive = Nothing
      Dim vFileName As String = String.Empty
      Dim vFileNames As New List(Of String)
      ' The suffix counter is shared by all documents and starts at 2, so the first clash gets the
      ' suffix 2.
      Dim vFileNameCount As Integer = 2
      Dim vReportDocuments As New List(Of ReportDocument)

      ValidateParameters(ParameterValidationType.All, "RequestId")

      vRequestId = New Guid(Request.Parameters("RequestId"))
      vRequest = RuntimeContext.Repository.QueryEntity(Of CreateReportDocumentsRequest)(vRequestId)
      If vRequest Is Nothing Then Throw New Exception("A request with the given ID does not exist.")

      vResult = New CreateReportDocumentsRequestStatusStructure With {.HasBeenProcessed = vRequest.HasBeenProcessed}
      If vResult.HasBeenProcessed = True Then
        ' Takes a separate list of the documents so that the clean-up loop below can run after the
        ' answer is built.
        vReportDocuments.AddRange(vRequest.ReportDocuments)
        ' With zero documents the code takes the ZIP branch and produces an empty archive.
        If vRequest.ReportDocuments.Count = 1 Then
          vResult.ReportDocument = InteropConverter.ConvertToInteropStructure(vRequest.ReportDocuments.First)
        Else
          vZipArchive = New ZipArchive
          For Each vReportDocument As ReportDocument In vRequest.ReportDocuments
            vFileName = vReportDocument.Title & IoSupporter.GetExtension(vReportDocument.FileType)
            ' A clashing name gets the next counter value after the title, e.g. three documents
            ' titled Sales with the same file type become Sales, Sales2 and Sales3, each followed
            ' by the extension.
            If vFileNames.Contains(vFileName) = True Then
              vFileName = vReportDocument.Title & vFileNameCount.ToString & IoSupporter.GetExtension(vReportDocument.FileType)
              vFileNameCount += 1
            End If
            vZipArchive.AddEntry(vFileName, vReportDocument.Content)
            vFileNames.Add(vFileName)
          Next

          vResult.ReportDocument = New ReportDocumentStructure With {
            .Content = vZipArchive.GetContent,
            .FileType = Io.FileType.ZipFile,
            .Title = vRequest.ZipFileName
          }
        End If

        ' Runs only for processed requests, after the response content has been assembled.
        For Each vReportDocument As ReportDocument In vReportDocuments
          vReportDocument.Content = Nothing
          RuntimeContext.Repository.PersistEntity(vReportDocument)
        Next
      End If

      Return vResult
    End Function

  End Class

End Namespace
