Imports QuabeTor.Server.Data.Notification
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Localization

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents the action for activating of cultures.
  ''' </summary>
  <ActionAttribute({ActionHierarchyType.FullActionHierarchy, ActionHierarchyType.PreparationActionHierarchy})>
  Friend Class ActivateCultureAction
    Inherits Action
#Region "CONSTUCTORS"
    ''' <summary>
    ''' Creates new action.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "PROPERTIES"
    ''' <summary>
    ''' Gets or sets culture name.
    ''' </summary>
    <EntityProperty()>
    Friend Property CultureName As Expression = Nothing
#End Region

#Region "PROPERTIES"
    ''' <summary>
    ''' Gets or sets the additional information that should be added in execution log entry finishing the execution of the action.
    ''' </summary>
    Private Property CachedExecutionLogEntryAdditionalInformation As String
      Get
        ' The value is kept in the current TaskExecutionContext, not in a field, so it belongs to
        ' that execution. SetDatasourceVariablesAction uses the same key, so this returns whatever
        ' was last written under it in the context.
        Return TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation")
      End Get
      Set(value As String)
        TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = value
      End Set
    End Property
#End Region

#Region "METHODS"
    ''' <summary>
    ''' Collects validation messages.
    ''' </summary>    
    ''' <param name="pResult">Result to be updated.</param>
    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      Call MyBase.CollectValidationMessages(pResult)

      ' Only checks that an expression is set. The evaluated name is first checked when
      ' GetCultureInfo runs.
      If CultureName Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("CultureName"))
    End Sub

    ''' <summary>
    ''' Gets formatted caption for action.
    ''' </summary>
    ''' <returns>Caption.</returns>
    Friend Overrides Function GetFormattedActionCaption() As LocalizableString
      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"))
    End Function

    ''' <summary>
    ''' Executes the action.
    ''' </summary>
    ''' <returns>Flag indicating if the execution was successful.</returns>
    Friend Overrides Function ExecuteAction() As Boolean
      Dim lCultureName As String = String.Empty
      Dim lTaskExecutionContext As TaskExecutionContext = TaskExecutionContext.Current

      '  ---------------------------------------------------------------------------------------------------------------------------------------------------------

      lCultureName = CultureName.EvaluateScalar(Of String)()

      ' This is cached before the culture is switched, so the text is already stored if
      ' GetCultureInfo throws for the name.
      Me.CachedExecutionLogEntryAdditionalInformation = "CULTURE NAME:" & Environment.NewLine & lCultureName
      ' The culture is set on the task execution context, not on the thread. GetCultureInfo throws
      ' CultureNotFoundException for an unknown name and returns a read-only instance.
      TaskExecutionContext.Current.Culture = Globalization.CultureInfo.GetCultureInfo(lCultureName)

      '  ---------------------------------------------------------------------------------------------------------------------------------------------------------

      Return True
    End Function

    ''' <summary>
    ''' Creates the start execution log entry.
    ''' </summary>
    ''' <returns>Start execution log entry.</returns>
    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.ActivatingCulture.Message@]", {})
    End Function

    ''' <summary>
    ''' Creates the finished execution log entry.
    ''' </summary>
    ''' <returns>Finished execution log entry.</returns>
    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
      ' Reads the text cached in ExecuteAction through the same execution context key.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedActivatingCulture.Message@]", {}, Me.CachedExecutionLogEntryAdditionalInformation)
    End Function
#End Region
  End Class
End Namespace
