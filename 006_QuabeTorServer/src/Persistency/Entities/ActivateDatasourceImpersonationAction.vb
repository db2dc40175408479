' Defines an action that, when executed, records a chosen user identity for a datasource in the
' current task execution context. Validation requires both the datasource and the identity. Start
' and finish log entries open and close one log group. The finish entry's additional information
' is read back from the task execution context, where ExecuteAction wrote it. The finish entry
' should therefore be created only after ExecuteAction has run.
Imports QuabeTor.Server.Data.Notification
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
  <Action()> Partial Class ActivateDatasourceImpersonationAction
    Inherits Action

#Region "Attributes"

    Private _Datasource As Datasource = Nothing
    <EntityProperty>
    Friend Property Datasource As Datasource
      Get
        Return _Datasource
      End Get
      Set(value As Datasource)
        _Datasource = value
      End Set
    End Property

    Private _Identity As UserIdentity = Nothing
    <EntityProperty>
    Friend Property Identity As UserIdentity
      Get
        Return _Identity
      End Get
      Set(value As UserIdentity)
        _Identity = value
      End Set
    End Property

#End Region

#Region "Workspace Properties"

    ''' <summary>
    ''' Kept in the current task execution context under a fixed key rather than in a field, so the
    ''' value belongs to the running task and not to this action instance.
    ''' </summary>
    Private Property CachedExecutionLogEntryAdditionalInformation As String
      Get
        Return TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation")
      End Get
      Set(value As String)
        TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = value
      End Set
    End Property

#End Region

    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      'Make sure that there actually is a datasource specified.
      If Datasource Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Datasource"))
      'Make sure that there actually is an identity specified.
      If Identity Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Identity"))
    End Sub

    Friend Overrides Function GetFormattedActionCaption() As LocalizableString
      ' Dereferences Datasource, so a caption needs the datasource that validation requires.
      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), Datasource.Name)
    End Function

    Friend Overrides Function ExecuteAction() As Boolean
      ' Registers the identity for this datasource in the running task's context.
      TaskExecutionContext.Current.SetDatasourceIdentity(Datasource, Identity)
      CachedExecutionLogEntryAdditionalInformation = "IDENTITY:" & Environment.NewLine & Identity.UserDirectory & "\" & Identity.UserId


      Return True
    End Function

    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.ActivatingImpersonationInDatasource.Message@]", New LocalizableString() {Datasource.Name}, String.Empty, String.Empty)
    End Function

    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
      ' Takes no message parameters. The cached identity text becomes the entry's additional
      ' information.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedActivatingImpersonationInDatasource.Message@]", New LocalizableString() {}, CachedExecutionLogEntryAdditionalInformation, String.Empty)
    End Function


  End Class
End Namespace
