' Defines an action that clears the filter on one datasource field through the connector of the
' running task, so that all of the field's values apply again. It may appear in both the full and
' the preparation action hierarchies. Its start and finished log entries open and close a log
' group around its execution.
Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Data.Notification
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Querying

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents an Action object which used to remove the filters on a Datasource field
  ''' and restore all values.
  ''' </summary>
  <Action(ActionHierarchyType.FullActionHierarchy, ActionHierarchyType.PreparationActionHierarchy)>
  Friend Class RemoveDatasourceFieldFilterAction
    Inherits Action

#Region "Public Constructors"

    Public Sub New()

    End Sub

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Identifies the Datasource Field from which filters should be removed.
    ''' </summary>
    <EntityProperty()>
    Friend Property DatasourceField As DatasourceFieldReference = Nothing

#End Region

#Region "Public Methods"

    Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)

      MyBase.CollectValidationMessages(pResult)

      ' DatasourceField is required because the caption, the log entries and the execution all
      ' read its field name and datasource without a null check.
      If DatasourceField Is Nothing Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(DatasourceField)))
      End If

    End Sub

    Friend Overrides Function GetFormattedActionCaption() As LocalizableString

      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), New LocalizableString() {DatasourceField.FieldName, DatasourceField.Datasource.Name})

    End Function

    Friend Overrides Function ExecuteAction() As Boolean

      ' The connector is looked up in the current task execution context for the field's
      ' datasource, and the filter is then removed by field name.
      Dim lDatasourceConnector As DatasourceConnector = TaskExecutionContext.Current.GetDatasourceConnector(DatasourceField.Datasource)

      lDatasourceConnector.RemoveFieldFilter(DatasourceField.FieldName)

      ' Always reports success; failures surface only as exceptions from the connector.
      Return True

    End Function

#End Region

#Region "Protected Methods"

    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry

      ' Opens a log group, with the field name and the datasource name as message arguments;
      ' CreateFinishedExecutionLogEntry closes it.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.RemovingFilterFromFieldInDatasource.Message@]", New LocalizableString() {DatasourceField.FieldName, DatasourceField.Datasource.Name}, String.Empty, String.Empty)

    End Function

    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry

      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.FinishedRemovingFilterFromFieldInDatasource.Message@]", New LocalizableString() {}, String.Empty, String.Empty)

    End Function

#End Region

  End Class
End Namespace
