' A single callback that receives the old and the new name of a report document.
Namespace Persistency.Entities
Friend Interface IReportDocumentConsumer
  Sub NotifyReportDocumentNameChanged(ByVal pOldName As String, ByVal pNewName As String)
End Interface
End Namespace
