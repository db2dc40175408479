' Generic base for report sheets over a TemplateBasedReport subtype T: the constructor casts the
' report to T for ReportSheet, and TemplateBasedReportType exposes T.
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Management.Ui
  Friend MustInherit Class TemplateBasedReportSheet(Of T As TemplateBasedReport)
    Inherits ReportSheet(Of T)

    Protected ReadOnly Property TemplateBasedReportType As Type
      Get
        Return GetType(T)
      End Get
    End Property

    Friend Sub New(pReport As TemplateBasedReport)
      MyBase.New(DirectCast(pReport, T))
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub
  End Class
End Namespace
