' Defines an action that clicks a button of a datasource when executed, referencing the button
' through a DatasourceObjectReference. Validation requires the button, and the caption and log
' entries embed its object id and datasource name; the start entry opens a log group that the
' finished entry closes.
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
#Region "Entity class"

<Execution.Action(ActionHierarchyType.FullActionHierarchy, ActionHierarchyType.PreparationActionHierarchy)>
Partial Friend Class ClickDatasourceButtonAction
  Inherits Action

#Region "Constructors"

  Public Sub New()
    Me.Button = Nothing
  End Sub

#End Region

#Region "Persistent properties"

  <EntityProperty()>
  Friend Property Button As DatasourceObjectReference

#End Region

#Region "Validation"

  Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
    MyBase.CollectValidationMessages(pResult)

    If Me.Button Is Nothing Then
      pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Button"))
    End If
  End Sub

#End Region

#Region "Action result properties"

  ''' <summary>
  ''' Reads Button.ObjectId and Button.Datasource.Name, so it relies on Button being set, as
  ''' validation requires.
  ''' </summary>
  Friend Overrides Function GetFormattedActionCaption() As LocalizableString
    GetFormattedActionCaption = New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType, "Action"), Me.Button.ObjectId, Me.Button.Datasource.Name)
  End Function

#End Region

#Region "Action overrides"

  ''' <summary>
  ''' Routes the click through the connector that the current task execution context holds for the
  ''' button's datasource and then reports success; an exception from ClickButton propagates instead
  ''' of producing a False result.
  ''' </summary>
  Friend Overrides Function ExecuteAction() As Boolean
    TaskExecutionContext.Current.GetDatasourceConnector(Me.Button.Datasource).ClickButton(Me.Button.ObjectId)

    ExecuteAction = True
  End Function

  Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
    CreateStartExecutionLogEntry = New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.ClickingButtonInDatasource.Message@]", New LocalizableString() {Me.Button.ObjectId, Me.Button.Datasource.Name}, String.Empty, String.Empty)
  End Function

  Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
    CreateFinishedExecutionLogEntry = New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedClickingButtonInDatasource.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
  End Function
#End Region

End Class

#End Region

End Namespace
