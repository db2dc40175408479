' Abstract persisted base for report parts, holding a code, a display name, an optional condition,
' a filter-exception flag and a list of preparation actions. Validation adds non-empty checks for
' code and name on top of the base entity's checks. During execution, EvaluateCondition decides
' whether the element takes part, asking the current task execution context only when a condition
' is set. Protected factories build log entries: one opens a log group when processing starts, and
' the other four each close a group, either on a normal finish or with a warning naming why the
' element was excluded.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

  <Entity(False, False)>
  Friend MustInherit Class ReportElement
    Inherits ComponentEntity

    ''' <summary>
    ''' Defaults to an empty string, which validation rejects, so a new element is invalid until a
    ''' code is assigned.
    ''' </summary>
    <EntityProperty()> Friend Property Code As String = String.Empty
    <EntityProperty()> Friend Property Name As String = String.Empty
    ''' <summary>
    ''' Nothing means "no condition", which EvaluateCondition treats as fulfilled.
    ''' </summary>
    <EntityProperty()> Friend Property Condition As Expression = Nothing

    <EntityProperty()> Friend Property FailOnFilterException As Boolean = False

    ''' <summary>
    ''' Created once per instance and read-only, so callers change its contents but can never
    ''' replace the list itself.
    ''' </summary>
    <ChildEntityList()> Friend ReadOnly Property PreparationActions As New EntityList(Of Persistency.Entities.Action)

#Region "Overrides"

    ''' <summary>
    ''' Base messages are collected first. In VB, comparing Nothing with String.Empty yields True,
    ''' so a null code or name is reported as empty too.
    ''' </summary>
    Protected Overrides Sub CollectValidationMessages(ByVal pResult As Validation.EntityValidationResult)

      MyBase.CollectValidationMessages(pResult)

      If Me.Code = String.Empty Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.Code)))
      End If

      If Me.Name = String.Empty Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.Name)))
      End If

    End Sub

#End Region

#Region "Internals"

    ''' <summary>
    ''' Pairs the caption phrase of the concrete runtime type with the element's Name, so subclasses
    ''' get type-specific captions without overriding this.
    ''' </summary>
    Friend Overrides Function GetCaption() As Localization.LocalizableString

      Return New Localization.LocalizableString(Localization.LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType), Me.Name)

    End Function

    ''' <summary>
    ''' Needs TaskExecutionContext.Current only when a condition is present; an element without one
    ''' evaluates to True even outside task execution.
    ''' </summary>
    Friend Function EvaluateCondition() As Boolean

      If Me.Condition Is Nothing Then
        Return True
      Else
        Return Execution.TaskExecutionContext.Current.EvaluateCondition(Me.Condition)
      End If

    End Function

#End Region

#Region "Protected"

    ''' <summary>
    ''' The message key uses the root namespace of ReportElement, not of the subclass, so every
    ''' derived element shares these texts. The element's Name is the only message argument.
    ''' </summary>
    Protected Function CreateProcessingReportElementExecutionLogEntry() As Execution.ExecutionLogEntry

      Return New Execution.ExecutionLogEntry(Execution.ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup,
                                             Data.Notification.NotificationType.Information,
                                             $"[@{Localization.LocalizationSupporter.GetEntityTypeRootNamespace(GetType(ReportElement))}.Notification.ProcessingReportElement.Message@]",
                                             New Localization.LocalizableString() {Me.Name})

    End Function

    ''' <summary>
    ''' Closes the group opened by the processing entry, with no message arguments.
    ''' </summary>
    Protected Function CreateFinishedProcessingReportElementExecutionLogEntry() As Execution.ExecutionLogEntry

      Return New Execution.ExecutionLogEntry(Execution.ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup,
                                             Data.Notification.NotificationType.Information,
                                             $"[@{Localization.LocalizationSupporter.GetEntityTypeRootNamespace(GetType(ReportElement))}.Notification.FinishedProcessingReportElement.Message@]",
                                             New Localization.LocalizableString() {})

    End Function

    ''' <summary>
    ''' Closes the group like the finished entry, but at warning level.
    ''' </summary>
    Protected Function CreateExcludingReportElementDueToUnfulfilledConditionExecutionLogEntry() As Execution.ExecutionLogEntry

      Return New Execution.ExecutionLogEntry(Execution.ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup,
                                             Data.Notification.NotificationType.Warning,
                                             $"[@{Localization.LocalizationSupporter.GetEntityTypeRootNamespace(GetType(ReportElement))}.Notification.ExcludingReportElementDueToUnfilfilledCondition.Message@]",
                                             New Localization.LocalizableString() {})

    End Function

    ''' <summary>
    ''' Same closing group and warning level, with the no-content message.
    ''' </summary>
    Protected Function CreateExcludingReportElementDueToNoContentExecutionLogEntry() As Execution.ExecutionLogEntry

      Return New Execution.ExecutionLogEntry(Execution.ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup,
                                             Data.Notification.NotificationType.Warning,
                                             $"[@{Localization.LocalizationSupporter.GetEntityTypeRootNamespace(GetType(ReportElement))}.Notification.ExcludingReportElementDueToNoContent.Message@]",
                                             New Localization.LocalizableString() {})

    End Function

    ''' <summary>
    ''' Same closing group and warning level, with the failed-filter message.
    ''' </summary>
    Protected Function CreateExcludingReportElementDueToFailedFilterExecutionLogEntry() As Execution.ExecutionLogEntry

      Return New Execution.ExecutionLogEntry(Execution.ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup,
                                             Data.Notification.NotificationType.Warning,
                                             $"[@{Localization.LocalizationSupporter.GetEntityTypeRootNamespace(GetType(ReportElement))}.Notification.ExcludingReportElementDueToFailedFilter.Message@]",
                                             New Localization.LocalizableString() {})

    End Function

#End Region

  End Class

End Namespace
