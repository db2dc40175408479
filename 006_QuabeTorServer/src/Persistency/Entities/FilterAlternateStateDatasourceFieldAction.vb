Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

  ''' <summary>
  ''' Data object that represents a task action filtering a datasource for a field in an alternate state
  ''' using a list with values.
  ''' To successfully filter the datasource with the actions the values should be values that exist in that field
  ''' and that are compatible with the selection in the datasource in the alternate state 
  ''' to sucessfully filter on them.
  ''' </summary>
  <Action()>
  Friend Class FilterAlternateStateDatasourceFieldAction

    Inherits Action

#Region "Constructors"

    ''' <summary>
    ''' Creates a new instance of <see cref="FilterAlternateStateDatasourceFieldAction"/>.
    ''' </summary>
    Public Sub New()
      ' DatasourceField starts unset, so validation reports it as empty. The caption and log
      ' entries dereference it and its Datasource, so they rely on an action that passed
      ' validation.
      Me.DatasourceField = Nothing
      Me.AlternateStateName = String.Empty
      Me._Values = New EntityList(Of Expression)()
    End Sub

#End Region

#Region "State"

    ''' <summary>
    ''' Gets or sets the field whose values are needed for filtering data.
    ''' </summary>
    <EntityProperty()>
    Friend Property DatasourceField As DatasourceFieldReference

    ''' <summary>
    ''' Name of the alternate selection state in which the field is filtered. It is passed unchanged
    ''' to the connector and shown in the start log entry and the cached log text. Validation does
    ''' not check it.
    ''' </summary>
    <EntityProperty()>
    Friend Property AlternateStateName As String

    ''' <summary>
    ''' Expressions evaluated at execution time. Each one may yield several values, and all of them
    ''' are appended in list order to one filter list, so an empty list gives an empty filter list.
    ''' </summary>
    <ChildEntityList()>
    Friend ReadOnly Property Values As EntityList(Of Expression)

#End Region

#Region "Execution"

    ''' <summary>
    ''' Held in the current task execution context rather than in a field, so the text built in
    ''' ExecuteAction is still there when the finish log entry is created. Other actions use the
    ''' same key, so the value only lasts until the next one writes it.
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

      ' Only the field is required; an empty state name or an empty value list passes validation.
      If Me.DatasourceField Is Nothing Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("DatasourceField"))
      End If

    End Sub

    ''' <summary>
    ''' Gets a formatted caption of this action using constant values and the definition of this action.
    ''' </summary>
    ''' <returns>The formatted caption.</returns>
    Friend Overrides Function GetFormattedActionCaption() As LocalizableString

      Return New LocalizableString(
        LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"),
        Me.DatasourceField.FieldName, Me.DatasourceField.Datasource.Name)

    End Function

    ''' <summary>
    ''' Executes the operation.
    ''' </summary>
    Friend Overrides Function ExecuteAction() As Boolean

      Dim vFilteredValues As New ObjectList()
      Dim vContext = TaskExecutionContext.Current


      ' Values are evaluated in list order, and duplicates are not removed.
      For Each vValue In Me.Values
        vFilteredValues.AddRange(vValue.Evaluate())
      Next

      ' Set before the connector call. Example: state S with values A and B gives "FILTER IN STATE
      ' S", then A and then B, each on its own line.
      Me.CachedExecutionLogEntryAdditionalInformation = "FILTER IN STATE " & Me.AlternateStateName & Environment.NewLine & String.Join(Environment.NewLine, vFilteredValues)

      ' The filter applies to the named alternate state, not to the default selection.
      vContext.GetDatasourceConnector(Me.DatasourceField.Datasource).FilterField(Me.DatasourceField.FieldName, Me.AlternateStateName, vFilteredValues)

      ' Returns True whenever FilterField returns without throwing.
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
        "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FilteringFieldInDatasource.Message@]",
        {Me.DatasourceField.FieldName, Me.DatasourceField.Datasource.Name, Me.AlternateStateName}, String.Empty, String.Empty)

    End Function

    ''' <summary>
    ''' Creates the finish log entry to log about the finish of the execution.
    ''' </summary>
    ''' <returns>An execution log entry.</returns>
    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry

      Return New ExecutionLogEntry(
        ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup,
        Notification.NotificationType.Information,
        "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedFilteringFieldInDatasource.Message@]",
        {}, Me.CachedExecutionLogEntryAdditionalInformation, String.Empty)

    End Function

    Private Function CreateFailedToFilterFieldExecutionLogEntry() As ExecutionLogEntry

      Return New ExecutionLogEntry(
        ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup,
        Notification.NotificationType.Warning,
        "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FailedToFilterField.Message@]",
        {}, Me.CachedExecutionLogEntryAdditionalInformation, String.Empty)

    End Function

    Private Function CreateRemovingFilterDueToEmptyValueListExecutionLogEntry() As ExecutionLogEntry

      Return New ExecutionLogEntry(
        ExecutionLogEntry.ExecutionLogEntryIndentType.None,
        Notification.NotificationType.Information,
        "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.RemovingFilterFromFieldDueToEmptyValueList.Message@]",
        {}, String.Empty, String.Empty)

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
