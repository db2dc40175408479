Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities


  <Action(ActionHierarchyType.FullActionHierarchy, ActionHierarchyType.PreparationActionHierarchy)>
  Partial Friend Class InitializeDatasourceObjectAction
    Inherits Action


#Region "Fields"

    <EntityProperty>
    Friend Property DatasourceObject As DatasourceObjectReference = Nothing

#End Region

#Region "Construction"

#End Region

#Region "Validation"

    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      ' The caption, both log entries and ExecuteAction read DatasourceObject and its Datasource
      ' without checks, so this rule keeps them from failing.
      If DatasourceObject Is Nothing Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(DatasourceObject)))
      End If
    End Sub

#End Region

#Region "Methods"

    Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString
      Return New Localization.LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(MyBase.GetType(), NameOf(Action)), DatasourceObject.ObjectId, DatasourceObject.Datasource.Name)
    End Function

    Friend Overrides Function ExecuteAction() As Boolean
      ' The extracted graphic is discarded. The call runs only for its effect on the connector, so
      ' its fixed arguments need not match any later extraction.
      TaskExecutionContext.Current.GetDatasourceConnector(DatasourceObject.Datasource).ExtractGraphic(DatasourceObject.ObjectId, 1000, 1000, Decimal.One, Connectors.DatasourceObjectGraphicExtractor.DatasourceObjectTitleExtractionMode.KeepOriginal, New Data.NamedValueCollection())

      ' Always True. A failure can only surface as an exception from the connector.
      Return True
    End Function

    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.InitializingDatasourceObject.Message@]", New Localization.LocalizableString() {DatasourceObject.ObjectId, DatasourceObject.Datasource.Name}, String.Empty, String.Empty)
    End Function

    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedInitializingDatasourceObject.Message@]", New Localization.LocalizableString() {}, String.Empty, String.Empty)
    End Function

#End Region

  End Class

  <Action(ActionHierarchyType.FullActionHierarchy, ActionHierarchyType.PreparationActionHierarchy)>
  Partial Friend Class ActivateDatasourceThemeAction
    Inherits Action

#Region "Consts"


#End Region

#Region "Fields"

    <EntityProperty>
    Friend Property Datasource As Datasource = Nothing

    <EntityProperty>
    Friend Property ThemeId As Expression = Nothing

    ''' <summary>
    ''' This value is kept in the current TaskExecutionContext under a fixed key, not on the entity.
    ''' It therefore passes from ExecuteAction to CreateFinishedExecutionLogEntry. Every instance in
    ''' the same context shares the key, so the latest activation wins.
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

#Region "Construction"

    Public Sub New()
    End Sub

#End Region

#Region "Validation"

    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      ' Caption, log entries and ExecuteAction dereference Datasource and ThemeId unchecked.
      If Datasource Is Nothing Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Datasource)))
      End If

      If ThemeId Is Nothing Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(ThemeId)))
      End If

    End Sub

#End Region

#Region "Methods"

    Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString
      Return New Localization.LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(MyBase.GetType(), NameOf(Action)), Datasource.Name)
    End Function

    Friend Overrides Function ExecuteAction() As Boolean
      Dim lThemeId As String = String.Empty
      Dim lTaskExecutionContext = TaskExecutionContext.Current

      ' The expression must yield a single value. For example, "T1" becomes "THEME ID:", a
      ' newline, then "T1".
      lThemeId = ThemeId.EvaluateScalar(Of String)()

      ' The value is cached before the connector call, so the id is already stored if
      ' ActivateTheme throws.
      CachedExecutionLogEntryAdditionalInformation = "THEME ID:" & System.Environment.NewLine & lThemeId
      lTaskExecutionContext.GetDatasourceConnector(Datasource).ActivateTheme(lThemeId)

      Return True
    End Function

    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.ActivatingThemeInDatasource.Message@]", New Localization.LocalizableString() {Datasource.Name}, String.Empty, String.Empty)
    End Function

    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
      ' This shows whatever the context holds under the key, normally the id cached by
      ' ExecuteAction.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedActivatingThemeInDatasource.Message@]", New Localization.LocalizableString() {}, CachedExecutionLogEntryAdditionalInformation, String.Empty)
    End Function

#End Region

  End Class


End Namespace
