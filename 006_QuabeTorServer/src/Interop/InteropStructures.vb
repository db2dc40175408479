Namespace Global.QuabeTor.Interop

  ''' <summary>
  ''' The answer to a request for report documents: whether it has been processed and, once it
  ''' has, the report document (several documents come as one zip file).
  ''' </summary>
  Public Class CreateReportDocumentsRequestStatusStructure
    Inherits InteropStructure

    <InteropStructureProperty(False)> Public Property HasBeenProcessed As Boolean = False
    <InteropStructureProperty(False)> Public Property ReportDocument As ReportDocumentStructure = Nothing

  End Class

  ''' <summary>
  ''' A file: its name and its content.
  ''' </summary>
  Public Class FileStructure
    Inherits InteropStructure

    <InteropStructureProperty(False)> Public Property Name As String = String.Empty
    <InteropStructureProperty(False)> Public Property Content As Byte() = Nothing

  End Class

End Namespace
