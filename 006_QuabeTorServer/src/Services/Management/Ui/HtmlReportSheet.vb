Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui
Namespace Services.Management.Ui
  ''' <summary>
  ''' Pages and data handling come from TemplateBasedReportSheet; this class only fixes the report
  ''' type to HtmlReport and runs Initialize.
  ''' </summary>
  Friend Class HtmlReportSheet : Inherits TemplateBasedReportSheet(Of HtmlReport)
#Region "Constructors"
    Friend Sub New(pReport As HtmlReport)
      MyBase.New(pReport)

      Initialize() 'NOTE: Needs to be calles inside the constructor of the real class (otherwise, the constructor of a possible derived class would be called only after the initialization has been finished)
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub
#End Region

  End Class
End Namespace
