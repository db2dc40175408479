' A report sheet for the report entity type given as the generic argument. The parameterless
' constructor passes Nothing to the main constructor, which hands the report to the base class and
' then calls Initialize.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency

Namespace Services.Management.Ui
  Friend Class MicrosoftPowerPointReportSheet
    Inherits TemplateBasedReportSheet(Of QuabeTor.Server.Persistency.Entities.MicrosoftPowerPointReport)


    'CONSTRUCTOR
#Region "Constructor"
    Friend Sub New(pReport As QuabeTor.Server.Persistency.Entities.MicrosoftPowerPointReport)
      MyBase.New(pReport)
      Initialize()
    End Sub


    Friend Sub New()
      Me.New(Nothing)
    End Sub
#End Region 'Constructor

  End Class
End Namespace
