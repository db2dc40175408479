' Action that evaluates its bookmark-name expression to a string and activates that bookmark
' through the current task context's connector for the chosen datasource. The start log entry
' opens a log group naming the datasource, and the finished entry closes it. The bookmark text
' moves from ExecuteAction to CreateFinishedExecutionLogEntry through a slot in the task execution
' context, not through a field. Validation requires both Datasource and BookmarkName.
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Data

Namespace Persistency.Entities
  <Action(ActionHierarchyType.FullActionHierarchy,
          ActionHierarchyType.PreparationActionHierarchy)>
  Partial Friend Class ActivateDatasourceBookmarkAction
    Inherits Action

#Region "Private"
    Private _Datasource As Datasource = Nothing
    Private _BookmarkName As Expression = Nothing
    ''' <summary>
    ''' Kept in TaskExecutionContext.Current under a fixed key, so every instance of this class
    ''' running in the same context shares one slot. The last write wins. Execute builds the
    ''' finished entry right after ExecuteAction, so it reads the value just written.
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

#Region "Interface"
    <EntityProperty()>
    Friend Property Datasource As Datasource
      Get
        Return Me._Datasource
      End Get
      Set(value As Datasource)
        Me._Datasource = value
      End Set
    End Property

    <EntityProperty()>
    Friend Property BookmarkName As Expression
      Get
        Return Me._BookmarkName
      End Get
      Set(value As Expression)
        Me._BookmarkName = value
      End Set
    End Property
#End Region

#Region "Overrides"
    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      If Me.Datasource Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.Datasource)))
      If Me.BookmarkName Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.BookmarkName)))
    End Sub

    Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString
      ' Dereferences Datasource directly, so this should only be called on an entity whose
      ' validation passed.
      Return New Localization.LocalizableString(Localization.LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType, "Action"), Me.Datasource.Name)
    End Function

    Friend Overrides Function ExecuteAction() As Boolean
      Dim BookmarkName As String = String.Empty
      Dim TaskExecutionContext As TaskExecutionContext = TaskExecutionContext.Current

      ' Evaluated anew on every execution. For example, a result of "Q1" makes the cached text
      ' "BOOKMARK NAME:", a line break, then "Q1".
      BookmarkName = Me.BookmarkName.EvaluateScalar(Of String)()

      ' Cached before the bookmark is activated, so the text is already in the context even if
      ' ActivateBookmark throws.
      Me.CachedExecutionLogEntryAdditionalInformation = $"BOOKMARK NAME:{Environment.NewLine}{BookmarkName}"

      TaskExecutionContext.GetDatasourceConnector(Me.Datasource).ActivateBookmark(BookmarkName)

      Return True
    End Function

    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
      ' Opens a log group and passes the datasource name as the message's single argument.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Notification.NotificationType.Information, $"[@{Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.ActivatingBookmarkInDatasource.Message@]", New Localization.LocalizableString() {Me.Datasource.Name}, String.Empty, String.Empty)
    End Function

    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
      ' Closes the group opened by the start entry, with no message arguments and the cached
      ' bookmark text as additional information.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Notification.NotificationType.Information, $"[@{Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.FinishedActivatingBookmarkInDatasource.Message@]", New Localization.LocalizableString() {}, Me.CachedExecutionLogEntryAdditionalInformation, String.Empty)
    End Function
#End Region

  End Class
End Namespace
