' Provides the editing sheet for a CsvReport entity, built on the shared report sheet base.
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Management.Ui
  Friend Class CsvReportSheet
    Inherits ReportSheet(Of CsvReport)

    Friend Sub New(pReport As CsvReport)
      MyBase.New(pReport)

      Initialize()
    End Sub
    Friend Sub New()
      Me.New(Nothing)
    End Sub

  End Class
End Namespace
