' Builds a one-page sheet whose only page holds an execution calendar stretched to the full page
' size. The sheet title is localized with the current user's time zone display name. The calendar
' is created from the constructor's scope, filtering flag and workspaces, and the first page is
' selected at the end.
Namespace Ui
Friend Class ExecutionCalendarSheet
  Inherits PageSheet

  Private ReadOnly Property OverviewPage_ExecutionCalendar As ExecutionCalendar = Nothing

  Friend Sub New(pDisplayScope As ExecutionDataDisplayScope, pAllowFiltering As Boolean, pWorkspaces As IEnumerable(Of Server.Persistency.Entities.Workspace))
    MyBase.New(Symbol.Calendar, Services.ServiceRequestContext.LanguageDictionary.Localize("[@Core.Ui.ExecutionCalendarSheet.Title@]", Services.ServiceRequestContext.User.TimeZone.DisplayName))

    'Create all sheet pages
    _OverviewPage_ExecutionCalendar = New ExecutionCalendar(pDisplayScope, pAllowFiltering, pWorkspaces)

    'Fill page 1
    With Pages.AddItem(New SheetPage("[@Core.Ui.ExecutionCalendarSheet.OverviewPage.Title@]")).Components
      With OverviewPage_ExecutionCalendar
        .Width = ComponentLength.FromPercentage(100)
        .Height = ComponentLength.FromPercentage(100)
      End With
      .Add(OverviewPage_ExecutionCalendar)
    End With

    'Select the first page
    SelectedPage = Pages.First()
  End Sub
End Class
End Namespace
