' Provides the report sheet for QlikView embedded reports. It adds only constructors, which build
' the sheet through ReportSheet and then call Initialize.
Namespace Services.Management.Ui
  Friend Class QlikViewEmbeddedReportSheet
    Inherits ReportSheet(Of Persistency.Entities.QlikViewEmbeddedReport)

#Region "Constructors"

    Friend Sub New(pReport As Persistency.Entities.QlikViewEmbeddedReport)
      MyBase.New(pReport)
      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

#End Region

  End Class
End Namespace
