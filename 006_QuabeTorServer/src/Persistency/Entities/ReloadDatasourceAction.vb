Imports QuabeTor.Server.Data.Notification
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities

''' <summary>
''' Represents an action that reloads a specific datasource.
''' </summary>
<Action(ActionHierarchyType.FullActionHierarchy, ActionHierarchyType.PreparationActionHierarchy)>
Friend Class ReloadDatasourceAction
    Inherits Action

#Region "Properties"
    Private _Datasource As Datasource = Nothing

    ''' <summary>
    ''' The datasource to be reloaded.
    ''' </summary>
    <EntityProperty>
    Friend Property Datasource As Datasource
        Get
            Return _Datasource
        End Get
        Set
            _Datasource = Value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Collects validation messages into the specified validation result.
    ''' </summary>
    ''' <param name="pResult"></param>
    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
        MyBase.CollectValidationMessages(pResult)
        ' A missing datasource is only reported here. The caption, execution and log entry members
        ' read Datasource.Name without a null check.
        If Datasource Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Datasource"))
    End Sub

    ''' <summary>
    ''' Gets a caption of this action formatted using formatting attributes of its members.
    ''' </summary>
    Friend Overrides Function GetFormattedActionCaption() As LocalizableString
        ' The datasource name is the only format argument, so this throws when Datasource is
        ' Nothing.
        Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), Datasource.Name)
    End Function

    ''' <summary>
    ''' Executes this action and returns a value indicating whether the action was successful or not.
    ''' </summary>
    Friend Overrides Function ExecuteAction() As Boolean
        ' A False result from Reload becomes an exception, so this function never returns False.
        ' Failure reaches the caller only as an exception.
        If TaskExecutionContext.Current.GetDatasourceConnector(Datasource).Reload() Then
            Return True
        Else
            Throw New Exception($"Reload of datasource '{Datasource.Name}' has failed.")
        End If
    End Function

    ''' <summary>
    ''' Creates an execution log entry which notifies about the start of this action.
    ''' </summary>
    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
        ' The start entry increases the parallelism indent and the finished entry decreases it, so
        ' the two must stay paired. The message key is resolved from the entity type's root
        ' namespace.
        Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.ReloadingDatasource.Message@]", New LocalizableString() {Datasource.Name}, String.Empty, String.Empty)
    End Function

    ''' <summary>
    ''' Creates an execution log entry which notifies about the end of this action.
    ''' </summary>
    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
        ' The finished message takes no arguments, unlike the start message, which receives the
        ' datasource name.
        Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.FinishedReloadingDatasource.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
    End Function
#End Region

End Class
End Namespace
