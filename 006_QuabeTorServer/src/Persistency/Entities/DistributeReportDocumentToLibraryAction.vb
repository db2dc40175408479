' Takes a report document from the current task execution context by name and stores one library
' copy of it for every distinct user reached through the recipient references. ExecuteAction first
' gathers users from each reference and drops repeats by Id. It then writes one log line per user,
' attaches each user to a single LibraryReportDocument and persists that document once. The start
' and finish log entries open and close a log group, so the per-user lines sit inside it.
Imports QuabeTor.Server.Data.Notification
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities

  <Action(ActionHierarchyType.FullActionHierarchy)>
  Friend Class DistributeReportDocumentToLibraryAction
    Inherits Action

    <EntityProperty()>
    Friend Property ReportDocumentName As String = String.Empty

    <ChildEntityList()>
    Friend ReadOnly Property RecipientsReferences As New EntityList(Of LibraryReportDocumentRecipientsReference)

    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      ' In Visual Basic a Nothing string also compares equal to String.Empty, so a missing name
      ' fails validation the same way as an empty one.
      If Me.ReportDocumentName = String.Empty Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.ReportDocumentName)))
      End If

    End Sub

    Friend Overrides Function GetFormattedActionCaption() As LocalizableString
      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType, "Action"), Me.ReportDocumentName)
    End Function

    Friend Overrides Function ExecuteAction() As Boolean

      Dim lCoveredUsers = New EntityList(Of User)
      Dim lReportDocument As ReportDocument = Nothing
      lReportDocument = TaskExecutionContext.Current.GetReportDocument(Me.ReportDocumentName)

      'zjistím všechny pøíjemce, každý uživatel MUSÍ dostat report ve své skupinì jen jednou
      For Each lRecipientsReferences In Me.RecipientsReferences
        For Each lUser In lRecipientsReferences.GetUsers
          ' Contains is given the user's Id, so a user reached through two references is added
          ' only once, and the first occurrence is kept.
          If Not lCoveredUsers.Contains(lUser.Id) Then lCoveredUsers.Add(lUser)
        Next
      Next

      ' One LibraryReportDocument holds all recipients, instead of one copy per user.
      Dim lLibraryReportDocument = New LibraryReportDocument(lReportDocument)
      For Each lUser In lCoveredUsers
        ' KeepCurrent keeps each per-user line at the indent of the group opened by the start
        ' entry.
        TaskExecutionContext.Current.Log.AppendEntry(Me.CreateDistributingToLibraryOfUserLogEntry(lUser), False) '120627
        lLibraryReportDocument.Users.Add(lUser)
      Next

      ' Persist runs only after every user has been attached, so the stored document carries the
      ' complete recipient list.
      lLibraryReportDocument.Persist()
      lLibraryReportDocument = Nothing

      ' The shown code has no False path, so failures surface only as exceptions.
      Return True

    End Function

    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.DistributingReportDocumentToLibrary.Message@]", New LocalizableString() {Me.ReportDocumentName}, String.Empty, String.Empty)
    End Function

    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.FinishedDistributingReportDocumentToLibrary.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
    End Function

    Private Function CreateDistributingToLibraryOfUserLogEntry(pUser As User) As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.KeepCurrent, NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.DistributingToLibraryOfUser.Message@]", New LocalizableString() {pUser.Name}, String.Empty, String.Empty)
    End Function

  End Class

End Namespace
