Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

  ''' <summary>
  ''' Data object that represents a task action filtering a datasource with a dynamically created filter.
  ''' </summary>
  <Action(ActionHierarchyType.FullActionHierarchy, ActionHierarchyType.PreparationActionHierarchy)>
  Friend Class FilterDynamicDatasourceFieldsAction

    Inherits Action

#Region "Constructors"

    ''' <summary>
    ''' Creates a new instance of <see cref="FilterDynamicDatasourceFieldsAction"/>.
    ''' </summary>
    Public Sub New()
      Me.TargetDatasource = Nothing
      Me.SourceDatasource = Nothing
      Me.FieldNamesFieldName = String.Empty
      Me.ValuesFieldName = String.Empty
      Me.InvertFilter = False
      Me.PerformMatchFilter = False
      Me.IsOptional = False
      Me.RemoveFilterRestrictions = False
    End Sub

#End Region

#Region "State"

    ''' <summary>
    ''' Gets or sets the target datasource to filter.
    ''' </summary>
    <EntityProperty()>
    Friend Property TargetDatasource As Datasource

    ''' <summary>
    ''' Gets or sets the source datasource against which the target datasource is filtered.
    ''' </summary>
    <EntityProperty()>
    Friend Property SourceDatasource As Datasource

    ''' <summary>
    ''' Gets or sets the name of the field in the source datasource that should hold the name of
    ''' the fields in the target datasource to filter.
    ''' </summary>
    <EntityProperty()>
    Friend Property FieldNamesFieldName As String

    ''' <summary>
    ''' Gets or sets the name of the field in the source datasource that should hold the values
    ''' of the fields in the target datasource to filter.
    ''' </summary>
    <EntityProperty()>
    Friend Property ValuesFieldName As String

    ''' <summary>
    ''' Gets or sets whether or not the values should be invert filtered.
    ''' </summary>
    <EntityProperty()>
    Friend Property InvertFilter As Boolean

    ''' <summary>
    ''' Gets or sets whether the values should be filtered on a matching bases.
    ''' </summary>
    <EntityProperty()>
    Friend Property PerformMatchFilter As Boolean

    ''' <summary>
    ''' Gets or sets whether the field filter in the target datasource is optional.
    ''' </summary>
    <EntityProperty()>
    Friend Property IsOptional As Boolean

    ''' <summary>
    ''' Persisted flag read from the entity state.
    ''' </summary>
    <EntityProperty()>
    Friend Property RemoveFilterRestrictions As Boolean

#End Region

#Region "Execution"

    ''' <summary>
    ''' Shares its context key with other actions that cache log text, so ExecuteAction resets it
    ''' before appending.
    ''' </summary>
    Private Property CachedExecutionLogEntryAdditionalInformation As String
      Get
        Return TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation")
      End Get
      Set(value As String)
        TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = value
      End Set
    End Property

    ''' <summary>
    ''' Validates the state of this entity and collects any validation issues.
    ''' </summary>
    ''' <param name="pResult">The result to which validation issues should be added.</param>
    Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)

      MyBase.CollectValidationMessages(pResult)

      If Me.TargetDatasource Is Nothing Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("TargetDatasource"))
      End If
      If Me.SourceDatasource Is Nothing Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("SourceDatasource"))
      End If
      ' VB string equality treats Nothing as equal to String.Empty, so a name of Nothing is
      ' reported here as well.
      If Me.FieldNamesFieldName = String.Empty Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("FieldNamesFieldName"))
      End If
      If Me.ValuesFieldName = String.Empty Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("ValuesFieldName"))
      End If

    End Sub

    ''' <summary>
    ''' Gets a formatted caption of this action using constant values and the definition of this action.
    ''' </summary>
    ''' <returns>The formatted caption.</returns>
    Friend Overrides Function GetFormattedActionCaption() As LocalizableString

      Return New LocalizableString(
        LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"),
        Me.TargetDatasource.Name)

    End Function

    ''' <summary>
    ''' Executes the operation.
    ''' </summary>
    Friend Overrides Function ExecuteAction() As Boolean

      Dim vHierarchyExecutor As Execution.TaskExecutionContext = Execution.TaskExecutionContext.Current
      ' A fresh GUID names the saved source state so it does not collide with another saved state,
      ' and the same name is used to restore it.
      Dim vDatasourceStateName As String = Guid.NewGuid.ToString
      Dim vTargetDSConnector As Connectors.DatasourceConnector = Nothing
      Dim vSourceDSConnector As Connectors.DatasourceConnector = Nothing
      Dim vValues As ObjectList = Nothing

      ' Without this reset, text cached by an earlier action in the same context would be
      ' prepended to this action's log.
      Me.CachedExecutionLogEntryAdditionalInformation = String.Empty

      vTargetDSConnector = vHierarchyExecutor.GetDatasourceConnector(Me.TargetDatasource)
      vSourceDSConnector = vHierarchyExecutor.GetDatasourceConnector(Me.SourceDatasource)

      ' The loop below narrows the source selection field by field. Saving first lets the Finally
      ' block restore the source selection, even when a required field fails.
      vSourceDSConnector.SaveDatasourceState(vDatasourceStateName)
      Try

        ' For Each evaluates this expression once, so the field names are taken from the source
        ' selection as it was before the loop narrows it.
        For Each vFieldName In vSourceDSConnector.GetFieldValues(Me.FieldNamesFieldName, Connectors.DatasourceFieldValueSelector.Applicable)

          ' Narrows the source to the current name, so the values read next are only those paired
          ' with it. With names F1 and F2, the first pass reads the values of F1 rows only.
          vSourceDSConnector.FilterField(Me.FieldNamesFieldName, New ObjectList(vFieldName), False, False)
          vValues = vSourceDSConnector.GetFieldValues(Me.ValuesFieldName, DatasourceFieldValueSelector.Applicable)

          If Me.CachedExecutionLogEntryAdditionalInformation <> String.Empty Then Me.CachedExecutionLogEntryAdditionalInformation &= Environment.NewLine & Environment.NewLine
          ' Example: field Region with values North and South logs "Region:", "North" and "South"
          ' on separate lines, with a blank line before the next field's block. Values are
          ' HTML-encoded; the field name is not.
          Me.CachedExecutionLogEntryAdditionalInformation &= vFieldName.ToString & ":"
          For Each vValue In vValues
            Me.CachedExecutionLogEntryAdditionalInformation &= Environment.NewLine & System.Net.WebUtility.HtmlEncode(vValue.ToString)
          Next

          ' Existing restrictions on the target field are cleared before the new filter is
          ' applied.
          vTargetDSConnector.RemoveFieldFilterRestrictions(vFieldName)
          vTargetDSConnector.FilterField(vFieldName, vValues, Me.PerformMatchFilter, Me.InvertFilter)

          ' If none of the values could be selected, the field stays unfiltered. For a required
          ' field, the warning carries the text gathered so far, including this field, and the
          ' exception stops the loop. Fields handled earlier stay filtered in the target.
          If Not Me.IsOptional AndAlso Not vTargetDSConnector.IsFieldFiltered(vFieldName) Then
            vHierarchyExecutor.Log.AppendEntry(Me.CreateFailedToFilterFieldExecutionLogEntry(), False)
            Throw New CouldNotSetDatasourceFieldFilterException(Me.TargetDatasource.Name, vFieldName)
          End If

        Next

      Finally
        ' Runs on success and on failure, so only the target datasource keeps the changes.
        vSourceDSConnector.RestoreDatasourceState(vDatasourceStateName)
      End Try

      ' If there are no field names, the target is left unchanged and True is still returned.
      Return True

    End Function

    ''' <summary>
    ''' Creates the start log entry to log about the start of the execution.
    ''' </summary>
    ''' <returns>An execution log entry.</returns>
    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry

      Return New ExecutionLogEntry(
        ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup,
        Notification.NotificationType.Information,
        "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.DynamicallyFilteringFieldsInDatasource.Message@]",
        {Me.TargetDatasource.Name}, String.Empty, String.Empty)

    End Function

    ''' <summary>
    ''' Creates the finish log entry to log about the finish of the execution.
    ''' </summary>
    ''' <returns>An execution log entry.</returns>
    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry

      Return New ExecutionLogEntry(
        ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup,
        Notification.NotificationType.Information,
        "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedDynamicallyFilteringFieldsInDatasource.Message@]",
        {}, Me.CachedExecutionLogEntryAdditionalInformation, String.Empty)

    End Function

    Private Function CreateFailedToFilterFieldExecutionLogEntry() As ExecutionLogEntry

      Return New ExecutionLogEntry(
        ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup,
        Notification.NotificationType.Warning,
        "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FailedToFilterField.Message@]",
        {}, Me.CachedExecutionLogEntryAdditionalInformation, String.Empty)

    End Function

#End Region

#Region "Nested types"

    ''' <summary>
    ''' Exception thrown in case the filter of a source data field could not be set.
    ''' </summary>
    Public Class CouldNotSetDatasourceFieldFilterException

      Inherits Exception

      Private _DatasourceName As String = String.Empty
      Private _FieldName As String = String.Empty

#Region "Constructors"

      ''' <summary>
      ''' Creates a new instance of <see cref="CouldNotSetDatasourceFieldFilterException"/>.
      ''' </summary>
      ''' <param name="pDatasourceName">The datasource where the problem occurred.</param>
      ''' <param name="pFieldName">The field name whose filter couldnot be set.</param>
      Friend Sub New(pDatasourceName As String, pFieldName As String)
        MyBase.New("The filter of field '" & pFieldName & "' in datasource '" & pDatasourceName & "' could not be set because none of the supplied values could be selected. This is the case if none of the supplied values is a value of that field or if none of the supplied values are compatible with the current selections in the datasource.")

        Me._DatasourceName = pDatasourceName
        Me._FieldName = pFieldName

      End Sub

#End Region

      ''' <summary>
      ''' Gets the name of the datasource where the problem occurred.
      ''' </summary>
      Friend ReadOnly Property DatasourceName As String
        Get
          Return Me._DatasourceName
        End Get
      End Property

      ''' <summary>
      ''' Gets the field name whose filter couldnot be set.
      ''' </summary>
      Friend ReadOnly Property FieldName As String
        Get
          Return Me._FieldName
        End Get
      End Property

    End Class

#End Region

  End Class

End Namespace
