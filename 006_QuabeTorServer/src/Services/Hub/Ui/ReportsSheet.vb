' Builds the reports sheet as a single always vertically scrolling page, holding one ReportTile
' for each report the current user is authorized for in the current workspace.
Option Strict On
Option Explicit On
Option Infer Off

Imports QuabeTor.Server.Ui

Namespace Services.Hub.Ui
    Friend Class ReportsSheet
        Inherits PageSheet

        Friend Sub New()

            MyBase.New(Symbol.Report, "[@HubService.Ui.ReportsSheet.Title@]")

            With Me.Pages.AddItem(New Sheet.SheetPage("[@HubService.Ui.ReportsSheet.OverviewPage.Title@]")).Components
                ' Tiles appear in order of report name.
                For Each lAuthorization As QuabeTor.Server.Security.EffectiveReportAuthorization In ServiceRequestContext.User.GetReportAuthorizations(UiServiceRequestContext.Session.CurrentWorkspace).Select(Function(qAuthoriation) qAuthoriation).OrderBy(Function(qAuthoriation) qAuthoriation.Report.Name)
                    .Add(New ReportTile(lAuthorization))
                Next
            End With

            Me.Pages.First().VerticalScrollingType = ControlScrollingType.Always
            Me.SelectedPage = Me.Pages.First()

        End Sub

    End Class

End Namespace
