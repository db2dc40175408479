' Base for report elements that produce a visualization object such as a raw value, graphic, data
' table or hyperlink. Create works inside an extraction context for the subclass's datasource
' object. It runs the group's and the element's preparation actions, checks conditions, then calls
' the subclass's CreateVisualization. Every outcome returns as a
' VisualizationReportElementCreationResult. Non-success results carry the replacement text from
' ExclusionSettings when one is configured.
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend MustInherit Class VisualizationReportElement
    Inherits ReportElement

#Region "Properties"

    <EntityProperty>
    Friend Property ExclusionSettings As VisualizationReportElementExclusionSettings = Nothing
    Friend MustOverride ReadOnly Property VisualizationType() As VisualizationReportElementVisualizationType

#End Region

#Region "Methods"

    Protected MustOverride Function CreateVisualization(pParameters As Data.NamedValueCollection) As Object
    Friend MustOverride Function GetDatasourceObject() As DatasourceObjectReference

    Friend Function Create(pGroup As ReportElementGroup, ParamArray pParameters() As Data.NamedValue) As VisualizationReportElementCreationResult
      Dim lVisualization As Object = Nothing
      Dim lParameters As Data.NamedValueCollection = Nothing
      Dim lTaskExecutionContext As TaskExecutionContext = TaskExecutionContext.Current
      ' The capacity covers only the element's own actions, and the list grows when group actions
      ' are added.
      Dim lPreparationActions As New List(Of Action)(capacity:=Me.PreparationActions.Count)

      Using TaskExecutionContext.Current.CreateDatasourceObjectExtractionContext(Me.GetDatasourceObject)
        lTaskExecutionContext.Log.AppendEntry(Me.CreateProcessingReportElementExecutionLogEntry)

        ' Just parameters casting
        lParameters = New Data.NamedValueCollection
        lParameters.AddRange(pParameters)

        ' Execute actions
        If pGroup IsNot Nothing Then
          lPreparationActions.AddRange(pGroup.PreparationActions)
        End If
        lPreparationActions.AddRange(Me.PreparationActions)

        ' The argument is True only when there are no preparation actions at all.
        Using lTaskExecutionContext.CreateDatasourceStateContext(lPreparationActions.Count = 0)
          For Each lPreparationAction In lPreparationActions
            Try
              Try
                If FeatureFlags.FeatureFlagService.Instance.EnhancedTaskExecutionLogging Then
                  Logging.EnhancedTaskExecutionLogger.Instance.RunActionWithEnhancedLogging(lPreparationAction, NameOf(VisualizationReportElement))
                Else
                  lPreparationAction.Execute()
                End If

                Services.Metrics.Monitoring.Instance.IncrementActionTotal(lPreparationAction.TypeName, "None")
              Catch ex As Exception
                Services.Metrics.Monitoring.Instance.IncrementActionTotal(lPreparationAction.TypeName, ex.GetType.Name)
                Throw
              End Try
            Catch tae As System.Threading.ThreadAbortException ' Avoid processing this exception as handled exceptions by filters or any other reason
              Throw
            Catch ex As FilterDatasourceFieldAction.CouldNotSetDatasourceFieldFilterException
              ' Excluding here skips the remaining actions and the finished log entry.
              If Not Me.FailOnFilterException() Then
                ' Exclude this element entirely
                lTaskExecutionContext.Log.AppendEntry(Me.CreateExcludingReportElementDueToFailedFilterExecutionLogEntry)
                Return VisualizationReportElementCreationResult.FromFilterCouldNotBeSet(Me.GetEffectiveReplacementText)
              Else
                Throw
              End If
            End Try
          Next

          ' Checked after the actions so conditions see their filters. A failing group condition
          ' short-circuits the element's check.
          If (pGroup IsNot Nothing AndAlso Not pGroup.EvaluateCondition) OrElse Not Me.EvaluateCondition Then
            lTaskExecutionContext.Log.AppendEntry(Me.CreateExcludingReportElementDueToUnfulfilledConditionExecutionLogEntry)
            Return VisualizationReportElementCreationResult.FromConditionNotFulfilled(Me.GetEffectiveReplacementText)
          End If

          ' The visualization is built inside the state context, so it reflects the filters set by
          ' the actions.
          lVisualization = Me.CreateVisualization(lParameters)

          If lVisualization Is Nothing Then
            ' Graphic with no content, just an empty container was present. The same with DataTable, etc. element failed gracefully but showing nothing
            ' The error could not be reproduced in desktop, despite assigning the scenario using isolated executors. In order to avoid this we must return No Content
            lTaskExecutionContext.Log.AppendEntry(Me.CreateExcludingReportElementDueToNoContentExecutionLogEntry)
            Return VisualizationReportElementCreationResult.FromNoContent(Me.GetEffectiveReplacementText)
          End If
        End Using

        lTaskExecutionContext.Log.AppendEntry(Me.CreateFinishedProcessingReportElementExecutionLogEntry)

        ' The only path that returns a visualization, and it is never Nothing here.
        Return VisualizationReportElementCreationResult.FromSuccess(lVisualization)
      End Using
    End Function

    ''' <summary>
    ''' Nothing when no exclusion settings exist, which makes the result report no replacement text.
    ''' </summary>
    Private Function GetEffectiveReplacementText() As Expression
      If Me.ExclusionSettings Is Nothing Then
        Return Nothing
      Else
        Return Me.ExclusionSettings.ReplacementText
      End If
    End Function

    Friend Enum VisualizationReportElementVisualizationType As Byte
      RawValue = 0
      Graphic = 1
      DataTable = 2
      Hyperlink = 3
    End Enum

    ''' <summary>
    ''' Outcome of Create. The constructor is private, so results come only from the four factories.
    ''' </summary>
    Friend Class VisualizationReportElementCreationResult

#Region "Properties"

      Friend ReadOnly Property Type As VisualizationReportElementCreationResultType
      Friend ReadOnly Property Visualization As Object = Nothing
      Friend ReadOnly Property HasReplacementText As Boolean = False
      Friend ReadOnly Property ReplacementText As String = String.Empty

#End Region

#Region "Constructors"

      Private Sub New(pType As VisualizationReportElementCreationResultType, pVisualization As Object, pHasReplacementText As Boolean, pReplacementText As String)
        ' A result may hold a visualization only when its type is Success.
        If pVisualization IsNot Nothing AndAlso pType <> VisualizationReportElementCreationResultType.Success Then
          Throw New Exception("The visualization cannot be set unless the result type is 'Success'.")
        End If

        Me.Type = pType
        Me.Visualization = pVisualization
        Me.HasReplacementText = pHasReplacementText
        Me.ReplacementText = pReplacementText
      End Sub

      Friend Shared Function FromSuccess(pVisualization As Object) As VisualizationReportElementCreationResult
        Return New VisualizationReportElementCreationResult(VisualizationReportElementCreationResultType.Success, pVisualization, False, String.Empty)
      End Function

      Friend Shared Function FromConditionNotFulfilled(pReplacementText As Expression) As VisualizationReportElementCreationResult
        ' The replacement expression is evaluated as a string when the result is created. A
        ' missing expression gives HasReplacementText False and an empty string.
        Return New VisualizationReportElementCreationResult(VisualizationReportElementCreationResultType.ConditionNotFulfilled, Nothing, pReplacementText IsNot Nothing, If(pReplacementText Is Nothing, String.Empty, pReplacementText.EvaluateScalar(Of String)))
      End Function

      Friend Shared Function FromNoContent(pReplacementText As Expression) As VisualizationReportElementCreationResult
        Return New VisualizationReportElementCreationResult(VisualizationReportElementCreationResultType.NoContent, Nothing, pReplacementText IsNot Nothing, If(pReplacementText Is Nothing, String.Empty, pReplacementText.EvaluateScalar(Of String)))
      End Function

      Friend Shared Function FromFilterCouldNotBeSet(pReplacementText As Expression) As VisualizationReportElementCreationResult
        Return New VisualizationReportElementCreationResult(VisualizationReportElementCreationResultType.FilterCouldNotBeSet, Nothing, pReplacementText IsNot Nothing, If(pReplacementText Is Nothing, String.Empty, pReplacementText.EvaluateScalar(Of String)))
      End Function

#End Region

    End Class

    Friend Enum VisualizationReportElementCreationResultType As Byte
      Success = 0
      ConditionNotFulfilled = 1
      NoContent = 2
      FilterCouldNotBeSet = 3
    End Enum

#End Region

  End Class
End Namespace
