' Picks the sheet type the hub uses to open an entity. Alerts, datasource object subscriptions and
' report subscriptions each map to their shared sheet.
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Hub.Ui
    Friend Class EntityWindowManager
        Inherits Global.QuabeTor.Server.Ui.EntityWindowManager

#Region "METHODS"
        Protected Overrides Function GetSheetType(pEntityType As System.Type) As System.Type
            ' Matches exact types only, so any other type, including a subclass, returns Nothing.
            Select Case pEntityType
                Case GetType(Alert)
                    Return GetType(Global.QuabeTor.Server.Ui.AlertSheet)

                Case GetType(DatasourceObjectSubscription)
                    Return GetType(Global.QuabeTor.Server.Ui.DatasourceObjectSubscriptionSheet)

                Case GetType(ReportSubscription)
                    Return GetType(Global.QuabeTor.Server.Ui.ReportSubscriptionSheet)

                Case Else
                    Return Nothing
            End Select
        End Function
#End Region

    End Class
End Namespace
