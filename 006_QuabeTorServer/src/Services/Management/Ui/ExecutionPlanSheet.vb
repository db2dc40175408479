' Edits an execution plan entity through one ExecutionPlanEditor that fills the only sheet page.
' Loading hands the entity itself to the editor. Writing copies the editor's result back into the
' sheet's existing entity, so the sheet keeps the same entity object. The window is fixed at 700
' by 490.
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class ExecutionPlanSheet : Inherits EntitySheet(Of Persistency.Entities.ExecutionPlan)

#Region "Controls"
#Region "'General' page"
    Private ReadOnly Property General_PageExecutionPlanEditor As New ExecutionPlanEditor
#End Region
#End Region

#Region "Construction"
    Friend Sub New(ByVal pExecutionPlan As Persistency.Entities.ExecutionPlan)
      MyBase.New(Symbol.ExecutionPlan, pExecutionPlan)

      ' Runs after the base constructor has stored the symbol and entity, so the UI setup can rely
      ' on both.
      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub
#End Region

#Region "Methods"
    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      With Pages.AddItem(New SheetPage("[@ManagementService.Ui.ExecutionPlanSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        ' Width is set before the editor is added, so it fills the whole group when it is placed.
        General_PageExecutionPlanEditor.Width = Server.Ui.ComponentLength.FromPercentage(100)
        .Add(General_PageExecutionPlanEditor)
      End With
    End Sub

    Friend Overrides Function GetWindowWidth() As Server.Ui.ComponentLength
      Return ComponentLength.FromAbsolute(700)
    End Function

    Friend Overrides Function GetWindowHeight() As Server.Ui.ComponentLength
      Return ComponentLength.FromAbsolute(490)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      General_PageExecutionPlanEditor.Entity = Entity
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      ' CopyFrom writes into the existing Entity instead of replacing it, so anything holding that
      ' entity reference sees the edited values.
      Entity.CopyFrom(General_PageExecutionPlanEditor.GetEntity())
    End Sub
#End Region
  End Class
End Namespace
