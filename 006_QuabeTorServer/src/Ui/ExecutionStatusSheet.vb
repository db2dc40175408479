' Builds a one-page sheet with a fixed title token. Its only page holds an execution engine status
' viewer, created for the given display scope and stretched to the full page width and height, and
' that first page is then selected.
Namespace Ui
Friend Class ExecutionStatusSheet
  Inherits PageSheet

  Private ReadOnly Property StatusPage_ExecutionEngineStatusViewer As ExecutionEngineStatusViewer = Nothing

  Friend Sub New(pDisplayScope As ExecutionDataDisplayScope)
    MyBase.New(Symbol.Status, "[@Core.Ui.ExecutionStatusSheet.Title@]")

    'Create all sheet pages
    _StatusPage_ExecutionEngineStatusViewer = New ExecutionEngineStatusViewer(pDisplayScope)

    'Fill page 1
    With Pages.AddItem(New SheetPage("[@Core.Ui.ExecutionStatusSheet.StatusPage.Title@]")).Components
      With StatusPage_ExecutionEngineStatusViewer
        .Width = ComponentLength.FromPercentage(100)
        .Height = ComponentLength.FromPercentage(100)
      End With
      .Add(StatusPage_ExecutionEngineStatusViewer)
    End With

    'Select the first page
    SelectedPage = Pages.First()
  End Sub
End Class
End Namespace
