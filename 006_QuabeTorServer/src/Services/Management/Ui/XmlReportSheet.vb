' Sheet for an XML report: the constructor hands the report to ReportSheet, then initializes;
' everything else is inherited.
Namespace Services.Management.Ui
  Friend Class XmlReportSheet : Inherits ReportSheet(Of QuabeTor.Server.Persistency.Entities.XmlReport)

#Region "Initialize"

    Friend Sub New(ByVal pReport As QuabeTor.Server.Persistency.Entities.XmlReport)
      MyBase.New(pReport)

      Me.Initialize()
    End Sub
    Friend Sub New()
      Me.New(Nothing)
    End Sub

#End Region

  End Class
End Namespace
