' Registers a new, empty file collection under a name in the current task execution context. The
' add and remove actions find collections by the name registered here. Validation rejects an empty
' name. Execution is wrapped in an opening and a closing log entry.
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

    <Action(ActionHierarchyType.FullActionHierarchy)>
    Friend Class CreateFileCollectionAction
        Inherits Action

#Region "Constructors"
        Public Sub New()
            Me.Name = String.Empty
        End Sub
#End Region

#Region "Properties"
        ''' <summary>
        ''' This is the key that other actions pass to GetFileCollection.
        ''' </summary>
        <EntityProperty()>
        Friend Property Name As String
#End Region

#Region "Methods"
        Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
            MyBase.CollectValidationMessages(pResult)

            ' Only an empty name is rejected here. What happens on a duplicate name is left to
            ' AddFileCollection.
            If Me.Name = String.Empty Then
                pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("Name"))
            End If
        End Sub
#End Region

#Region "Execution"
        Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString
            Return New Localization.LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), Me.Name)
        End Function

        ''' <summary>
        ''' Always returns True. A failure surfaces as an exception from AddFileCollection.
        ''' </summary>
        Friend Overrides Function ExecuteAction() As Boolean
            TaskExecutionContext.Current.AddFileCollection(Me.Name)

            Return True
        End Function

        ''' <summary>
        ''' Opens a log group carrying the collection name. The finished entry closes it with no
        ''' arguments.
        ''' </summary>
        Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
            Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.CreatingFileCollection.Message@]", New Localization.LocalizableString() {Me.Name}, String.Empty, String.Empty)
        End Function

        Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
            Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedCreatingFileCollection.Message@]", New Localization.LocalizableString() {}, String.Empty, String.Empty)
        End Function
#End Region

    End Class

End Namespace
