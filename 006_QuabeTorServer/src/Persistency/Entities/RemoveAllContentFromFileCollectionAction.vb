' Empties a named file collection in the current task execution context while keeping the
' collection registered, so later actions can refill it under the same name. Validation rejects an
' empty name. Execution is wrapped in an opening and a closing log entry that carry the collection
' name. The behavior for a name that was never created depends on GetFileCollection.
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

    <Action(ActionHierarchyType.FullActionHierarchy)>
    Friend Class RemoveAllContentFromFileCollectionAction
        Inherits Action

#Region "Constructors"
        Public Sub New()
            Me.FileCollectionName = String.Empty
        End Sub
#End Region

#Region "Properties"
        <EntityProperty()>
        Friend Property FileCollectionName As String
#End Region

#Region "Validation"
        Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
            MyBase.CollectValidationMessages(pResult)

            ' Only an empty name is caught here. A name that does not exist is found only at run
            ' time.
            If Me.FileCollectionName = String.Empty Then
                pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("FileCollectionName"))
            End If
        End Sub
#End Region

#Region "Execution"
        Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString
            Return New Localization.LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), FileCollectionName)
        End Function

        ''' <summary>
        ''' Clears the collection's Files list. The collection object itself stays in the context.
        ''' </summary>
        Friend Overrides Function ExecuteAction() As Boolean
            TaskExecutionContext.Current.GetFileCollection(Me.FileCollectionName).Files.Clear()

            Return True
        End Function

        ''' <summary>
        ''' Opens a log group with the collection name. CreateFinishedExecutionLogEntry closes it
        ''' without arguments or extra information.
        ''' </summary>
        Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
            Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.RemovingAllContentFromFileCollection.Message@]", New Localization.LocalizableString() {Me.FileCollectionName}, String.Empty, String.Empty)
        End Function

        Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
            Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedRemovingAllContentFromFileCollection.Message@]", New Localization.LocalizableString() {}, String.Empty, String.Empty)
        End Function
#End Region

    End Class

End Namespace
