' Sets or removes the filter on one datasource field while a task executes. ExecuteAction
' evaluates every expression in Values into one list and caches a text summary of it in the
' current TaskExecutionContext. It then fetches the datasource's connector from that context and
' either replaces the field's filter with the collected values or, when the list is empty, removes
' the filter or throws. The start log entry opens a log group that the finished or failed entry
' closes, and those two read the cached summary, so ExecuteAction must run before them.
Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation


Namespace Persistency.Entities
  <Execution.Action(ActionHierarchyType.FullActionHierarchy, ActionHierarchyType.PreparationActionHierarchy)> Friend Class FilterDatasourceFieldAction : Inherits Action
#Region "Properties"
    <EntityProperty()> Friend Property DatasourceField As DatasourceFieldReference = Nothing
    ''' <summary>
    ''' Passed as the last argument of FilterField in both match and non-match mode.
    ''' </summary>
    <EntityProperty()> Friend Property InvertFilter As Boolean = False
    ''' <summary>
    ''' Chooses the third FilterField argument and the "MATCH FILTER" or "FILTER" label in the
    ''' cached summary.
    ''' </summary>
    <EntityProperty()> Friend Property PerformMatchFilter As Boolean = False
    ''' <summary>
    ''' When no values are collected, True removes the field's filter and False makes ExecuteAction
    ''' throw.
    ''' </summary>
    <EntityProperty()> Friend Property RemoveFilterIfListIsEmpty As Boolean = False
    ''' <summary>
    ''' True skips the check that the field actually ended up filtered, so an unselectable value
    ''' list does not raise CouldNotSetDatasourceFieldFilterException.
    ''' </summary>
    <EntityProperty()> Friend Property IsOptional As Boolean = False
    <EntityProperty()> Friend Property RemoveFilterRestrictions As Boolean = False

    ''' <summary>
    ''' Evaluated in order, and each expression may contribute several values to the filter list.
    ''' </summary>
    <ChildEntityList()> Friend ReadOnly Property Values As New EntityList(Of Expression)

    ''' <summary>
    ''' Kept under a fixed key in the current TaskExecutionContext rather than in a field, so the
    ''' log-entry builders see what the latest ExecuteAction in that context computed.
    ''' </summary>
    Private Property CachedExecutionLogEntryAdditionalInformation As String
      Get
        Return TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation")
      End Get
      Set(ByVal pValue As String)
        TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = pValue
      End Set
    End Property

#End Region

#Region "Action Implementation"
    ''' <summary>
    ''' DatasourceField is mandatory because the caption, log entries and ExecuteAction all
    ''' dereference it.
    ''' </summary>
    Protected Overrides Sub CollectValidationMessages(ByVal pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      If (DatasourceField Is Nothing) Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(DatasourceField)))
      End If
    End Sub

    Friend Overrides Function GetFormattedActionCaption() As LocalizableString
      Return New LocalizableString(
        LocalizationSupporter.GetEntityCaptionPhrase(Me.[GetType](), "Action"),
        CType(DatasourceField.FieldName, LocalizableString),
        CType(DatasourceField.Datasource.Name, LocalizableString))
    End Function

    ''' <summary>
    ''' Returns True whenever it completes, and every failure surfaces as an exception.
    ''' </summary>
    Friend Overrides Function ExecuteAction() As Boolean
      Dim lResult As Boolean = True

      Dim lFilterValueList As New ObjectList()
      Dim lInFilterDatasourceFieldConnector As DatasourceConnector = Nothing
      Dim lContext As TaskExecutionContext = TaskExecutionContext.Current

      ' Collect filter values.
      For Each lValue As Expression In Me.Values
        lFilterValueList.AddRange(lValue.Evaluate())
      Next

      ' With match mode off and values 1 and 2, the summary is "FILTER", then 1 and 2 each on its
      ' own line. An empty list leaves just "FILTER" and a trailing newline.
      CachedExecutionLogEntryAdditionalInformation = If(Me.PerformMatchFilter, "MATCH FILTER", "FILTER") + Environment.NewLine + String.Join(Environment.NewLine, lFilterValueList)

      ' Fetched before branching so that both the filter path and the empty-list path use the same
      ' connector.
      lInFilterDatasourceFieldConnector = lContext.GetDatasourceConnector(Me.DatasourceField.Datasource)
      If (lFilterValueList.Count >= 1) Then
        ' Filter.
        lInFilterDatasourceFieldConnector.RemoveFieldFilterRestrictions(Me.DatasourceField.FieldName)

        Select Case Me.PerformMatchFilter
          Case True
            lInFilterDatasourceFieldConnector.FilterField(Me.DatasourceField.FieldName, lFilterValueList, True, Me.InvertFilter)
          Case False
            lInFilterDatasourceFieldConnector.FilterField(Me.DatasourceField.FieldName, lFilterValueList, False, Me.InvertFilter)
        End Select

        ' The failure entry closes the log group opened by the start entry before the exception
        ' leaves the action.
        If ((Not Me.IsOptional) AndAlso (Not lInFilterDatasourceFieldConnector.IsFieldFiltered(Me.DatasourceField.FieldName))) Then
          lContext.Log.AppendEntry(CreateFailedToFilterFieldExecutionLogEntry(), False)
          Throw New CouldNotSetDatasourceFieldFilterException(Me.DatasourceField.Datasource.Name, Me.DatasourceField.FieldName)
        End If
      End If

      ' Exclusive with the branch above, since the count is either at least one or zero.
      If (lFilterValueList.Count = 0) Then
        If (Me.RemoveFilterIfListIsEmpty = True) Then
          lContext.Log.AppendEntry(CreateRemovingFilterDueToEmptyValueListExecutionLogEntry(), False)
          lInFilterDatasourceFieldConnector.RemoveFieldFilter(Me.DatasourceField.FieldName)
        Else
          Throw New Exception("The value list when filtering field '" + Me.DatasourceField.FieldName + "' of datasource '" + Me.DatasourceField.Datasource.Name + "' was empty and 'Remove Filter If List Is Empty' was not enabled.")
        End If
      End If

      Return lResult
    End Function

    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
      ' Opens a log group and fills the message with the field name, then the datasource name.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, "[@" + LocalizationSupporter.GetEntityTypeRootNamespace(Me) + ".Notification.FilteringFieldInDatasource.Message@]", New LocalizableString() {CType(Me.DatasourceField.FieldName, LocalizableString), CType(Me.DatasourceField.Datasource.Name, LocalizableString)}, String.Empty, String.Empty)
    End Function

    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
      ' Closes the group opened at start and attaches the cached value summary.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, "[@" + LocalizationSupporter.GetEntityTypeRootNamespace(Me) + ".Notification.FinishedFilteringFieldInDatasource.Message@]", New LocalizableString() {}, CachedExecutionLogEntryAdditionalInformation, String.Empty)
    End Function

    Private Function CreateFailedToFilterFieldExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Exception, "[@" + LocalizationSupporter.GetEntityTypeRootNamespace(Me) + ".Notification.FailedToFilterField.Message@]", New LocalizableString() {}, CachedExecutionLogEntryAdditionalInformation, String.Empty)
    End Function

    Private Function CreateRemovingFilterDueToEmptyValueListExecutionLogEntry() As ExecutionLogEntry
      ' Keeps the current indent, so the entry stays inside the open group.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.KeepCurrent, Data.Notification.NotificationType.Information, "[@" + LocalizationSupporter.GetEntityTypeRootNamespace(Me) + ".Notification.RemovingFilterFromFieldDueToEmptyValueList.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
    End Function
#End Region
#Region "Exceptions"
    ''' <summary>
    ''' Carries both names as properties so a catcher can tell which field failed without parsing
    ''' the message.
    ''' </summary>
    Public Class CouldNotSetDatasourceFieldFilterException : Inherits Exception
#Region "Properties"
      Friend ReadOnly Property DatasourceName As String = String.Empty
      Friend ReadOnly Property FieldName As String = String.Empty
#End Region
#Region "Constructor"
      Friend Sub New(ByVal pDatasourceName As String, ByVal pFieldName As String)
        MyBase.New("The filter of field '" + pFieldName + "' in datasource '" + pDatasourceName + "' could not be set because none of the supplied values could be selected. This is the case if none of the supplied values is a value of that field or if none of the supplied values are compatible with the current selections in the datasource.")

        Me.DatasourceName = pDatasourceName
        Me.FieldName = pFieldName
      End Sub
#End Region
    End Class
#End Region
  End Class
End Namespace
