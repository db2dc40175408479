' Lists the tasks the current user may run in the session's current workspace, one tile each, on a
' single page that always scrolls vertically.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Hub.Ui
  Friend Class TasksSheet
    Inherits PageSheet

    ' ===== CONSTRUCTION

    Friend Sub New()
      MyBase.New(Symbol.Task, "[@HubService.Ui.TasksSheet.Title@]")

      ' ----- OVERVIEW PAGE

      With Pages.AddItem(New Sheet.SheetPage("[@HubService.Ui.TasksSheet.OverviewPage.Title@]")).Components
        ' Sorting by task name fixes the tile order, whatever order the authorizations come back
        ' in.
        For Each vTaskAuthorization In From qAuthoriation In ServiceRequestContext.User.GetTaskAuthorizations(UiServiceRequestContext.Session.CurrentWorkspace) Order By qAuthoriation.Task.Name
          .Add(New TaskTile(vTaskAuthorization))
        Next
      End With

      Pages.First.VerticalScrollingType = ControlScrollingType.Always

      SelectedPage = Pages.First
    End Sub

  End Class

End Namespace
