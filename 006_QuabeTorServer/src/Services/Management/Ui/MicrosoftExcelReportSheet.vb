' Edits Excel report entities using the generic template-based report sheet; this class only
' chains its constructors and runs Initialize.
Namespace Services.Management.Ui
  Friend Class MicrosoftExcelReportSheet : Inherits TemplateBasedReportSheet(Of Persistency.Entities.MicrosoftExcelReport)

#Region "Construction"
    Friend Sub New(ByVal pReport As Persistency.Entities.MicrosoftExcelReport)
      MyBase.New(pReport)

      ' Runs after the base constructor has stored the report.
      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub
#End Region
  End Class
End Namespace
