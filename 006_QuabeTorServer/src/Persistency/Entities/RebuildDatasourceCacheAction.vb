' Defines a task action that rebuilds the cache of one referenced datasource. Execution opens a
' datasource state context, reloads the datasource from the repository by id, and rebuilds its
' cache with the connector that the current task execution context provides for it. The start and
' finish log entries open and close a log group around the work, and the start entry names the
' datasource.
Option Strict On
Option Explicit On
Option Infer Off

Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime

Namespace Persistency.Entities


    <Action(ActionHierarchyType.FullActionHierarchy)>
    Friend Class RebuildDatasourceCacheAction
        Inherits Action

        ''' <summary>
        ''' Parameterless constructor for serialization support.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.Datasource = Nothing
        End Sub


        <EntityProperty>
        Friend Property Datasource As Datasource

        Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
            MyBase.CollectValidationMessages(pResult)

            ' Validation requires a Datasource reference, because the caption, the start log entry
            ' and execution all dereference it.
            If Me.Datasource Is Nothing Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("Datasource"))
        End Sub

        Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString
            Return New Localization.LocalizableString(Localization.LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), CType(Me.Datasource.Name, Localization.LocalizableString))
        End Function

        Friend Overrides Function ExecuteAction() As Boolean
            ' The state context is disposed when the Using block ends, even if RebuildCache
            ' throws. Exceptions are not caught here, so a failed rebuild propagates instead of
            ' returning False.
            Using TaskExecutionContext.Current.CreateDatasourceStateContext()
                ' The entity is queried fresh by Id, so the rebuild runs on the stored datasource
                ' rather than on the instance held by this action's property.
                RuntimeContext.Repository.QueryEntity(Of Datasource)(Me.Datasource.Id).RebuildCache(TaskExecutionContext.Current.GetDatasourceConnector(Me.Datasource))
            End Using

            Return True
        End Function

        Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
            Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, "[@" + Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) + ".Notification.RebuildingDatasourceCache.Message@]", New Localization.LocalizableString() {CType(Me.Datasource.Name, Localization.LocalizableString)}, String.Empty, String.Empty)
        End Function

        Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
            Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, "[@" + Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) + ".Notification.FinishedRebuildingDatasourceCache.Message@]", New Localization.LocalizableString() {}, String.Empty, String.Empty)
        End Function
    End Class


End Namespace
