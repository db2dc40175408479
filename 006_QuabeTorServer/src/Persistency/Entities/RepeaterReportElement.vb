' Expands a repeater report element into every combination of its level values and hands the list
' to a caller-supplied delegate. EvaluateCrossProducts runs the group's and element's preparation
' actions, checks both conditions, and then CollectCrossProducts walks the levels depth-first,
' building one RepeatedCrossProduct per complete combination. Each cross product carries one
' RepeatedValueToFilter per level. Each value holds the datasource fields it filters.
' CreateActivatedContext returns a disposable context whose constructor saves datasource states,
' applies those filters and publishes the repeated values and first/last flags in the current
' TaskExecutionContext. Its Dispose removes them again and restores the saved states, so the
' context is meant to be used in a Using block.
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class RepeaterReportElement
    Inherits ReportElement

#Region "Attributes"

    <EntityProperty>
    Friend Property NumberOfRepeatedItems() As Byte = 1

    ''' <summary>
    ''' Ordered levels, where index 0 is the outermost. CollectCrossProducts reads them by index,
    ''' and only the last level produces cross products.
    ''' </summary>
    <ChildEntityList>
    Friend ReadOnly Property Levels() As New EntityList(Of RepeaterReportElementLevel)

#End Region

#Region "Methods"

    ''' <summary>
    ''' The caption pairs the localized caption phrase of the runtime entity type with this
    ''' element's Name.
    ''' </summary>
    Friend Overrides Function GetCaption() As Localization.LocalizableString
      Return New Localization.LocalizableString(Localization.LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType), Me.Name)
    End Function

    ''' <summary>
    ''' Apart from paths that throw, pAction is invoked exactly once. It receives an empty list when
    ''' a filter fails and is tolerated, when a condition is unmet, or when there are no levels.
    ''' </summary>
    Friend Sub EvaluateCrossProducts(pGroup As ReportElementGroup, pAction As ProcessRepeatedCrossProductAction)
      Dim lTaskExecutionContext As TaskExecutionContext = TaskExecutionContext.Current
      Dim lCrossProducts As New List(Of RepeatedCrossProduct)
      Dim lRepeatedValuesToFilter As New List(Of RepeatedValueToFilter)
      Dim lPreparationActions As New List(Of Action)

      lTaskExecutionContext.Log.AppendEntry(Me.CreateProcessingReportElementExecutionLogEntry)

      If pGroup IsNot Nothing Then
        ' The group's preparation actions run before the element's own, in list order.
        lPreparationActions.AddRange(pGroup.PreparationActions)
      End If
      lPreparationActions.AddRange(Me.PreparationActions)

      ' Preparation actions, condition checks and the pAction call all happen inside this one
      ' state context.
      Using lTaskExecutionContext.CreateDatasourceStateContext
        For Each lPreparationAction In lPreparationActions
          Try
            ' The inner Try records a metric for every action, "None" on success or the exception
            ' type name on failure, then rethrows so the outer handlers decide what happens next.
            Try
              If FeatureFlags.FeatureFlagService.Instance.EnhancedTaskExecutionLogging Then
                Logging.EnhancedTaskExecutionLogger.Instance.RunActionWithEnhancedLogging(lPreparationAction, NameOf(RepeaterReportElement))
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
            If Not Me.FailOnFilterException Then
              lTaskExecutionContext.Log.AppendEntry(Me.CreateExcludingReportElementDueToFailedFilterExecutionLogEntry)
              pAction.Invoke(lCrossProducts) ' No repeater, return empty cross products collection
              Exit Sub
            Else
              Throw
            End If
          End Try
        Next

        ' Thanks to OrElse, the element's own condition is not evaluated when the group condition
        ' already fails.
        If (pGroup IsNot Nothing AndAlso Not pGroup.EvaluateCondition) OrElse Not Me.EvaluateCondition Then
          ' Condition not fulfilled, just output replacement text
          lTaskExecutionContext.Log.AppendEntry(Me.CreateExcludingReportElementDueToUnfulfilledConditionExecutionLogEntry)
          pAction.Invoke(lCrossProducts) ' No repeater, return empty cross products collection
          Exit Sub
        End If

        If Me.Levels.Count > 0 Then
          ' Collection gets its own nested state context, so filters set while recursing sit on
          ' top of the preparation-action state.
          Using lTaskExecutionContext.CreateDatasourceStateContext
            Me.CollectCrossProducts(0, lRepeatedValuesToFilter, lCrossProducts)
          End Using
        End If

        pAction.Invoke(lCrossProducts)
      End Using

      ' Only a normal completion logs this entry; early exits and exceptions skip it.
      lTaskExecutionContext.Log.AppendEntry(Me.CreateFinishedProcessingReportElementExecutionLogEntry)
    End Sub

    ''' <summary>
    ''' Depth-first recursion: each value of the current level extends a copy of the accumulated
    ''' filter list, and the last level turns each full list into a cross product. With level values
    ''' {A,B} and {1,2,3}, it adds six cross products in the order A1, A2, A3, B1, B2, B3, after
    ''' each level is sorted.
    ''' </summary>
    Private Sub CollectCrossProducts(pLevelIndex As Integer, pRepeatedValuesToFilter As IEnumerable(Of RepeatedValueToFilter), pCrossProducts As List(Of RepeatedCrossProduct))
      Dim lLevel As RepeaterReportElementLevel = Nothing
      Dim lLevelValues As Collections.ObjectList = Nothing
      Dim lCrossProduct As RepeatedCrossProduct = Nothing
      Dim lDatasourceConnector As Connectors.DatasourceConnector = Nothing
      Dim lRepeatedValuesToFilter As List(Of RepeatedValueToFilter) = Nothing
      Dim lTaskExecutionContext As TaskExecutionContext = TaskExecutionContext.Current

      Dim lLevelTable As Data.DataTable = Nothing
      lLevel = Me.Levels(pLevelIndex)
      Select Case lLevel.Source
        Case RepeaterReportElementLevel.RepeaterReportElementLevelSource.Expression
          lLevelValues = lLevel.Values.Evaluate.ToObjectList
        Case RepeaterReportElementLevel.RepeaterReportElementLevelSource.DatasourceField
          lDatasourceConnector = lTaskExecutionContext.GetDatasourceConnector(lLevel.DatasourceField.Datasource)
          ' Only the field's applicable values are used, so outer-level filters set during
          ' recursion narrow this list.
          lLevelValues = lDatasourceConnector.GetFieldValues(lLevel.DatasourceField.FieldName, Connectors.DatasourceFieldValueSelector.Applicable)
        Case RepeaterReportElementLevel.RepeaterReportElementLevelSource.TableRows
          lDatasourceConnector = lTaskExecutionContext.GetDatasourceConnector(lLevel.DatasourceObject.Datasource)
          ' For a TableRows level, each body row with at least one data cell becomes one value, an
          ' array of expression values. Rows with no data cell are skipped.
          lLevelTable = lDatasourceConnector.ExtractDataTable(lLevel.DatasourceObject.ObjectId, Nothing)

          lLevelValues = New Collections.ObjectList
          For Each lRow As Data.DataTableRow In lLevelTable.GetBodyRows
            If lRow.ContainsAnyCell(Data.DataTableCellType.Data) Then
              lLevelValues.Add(lRow.ConvertToExpressionValueArray)
            End If
          Next
      End Select
      ' Sorting here fixes the order in which combinations, and therefore cross products, are
      ' produced.
      lLevelValues.Order(lLevel.SortOrder)

      For Each lLevelValue In lLevelValues
        ' A new list per value keeps sibling branches from sharing the list. The earlier levels'
        ' entries are the same objects, reused by reference.
        lRepeatedValuesToFilter = New List(Of RepeatedValueToFilter)
        lRepeatedValuesToFilter.AddRange(pRepeatedValuesToFilter)
        lRepeatedValuesToFilter.Add(New RepeatedValueToFilter(lLevelValue, lLevel.ValueName, lLevel.ValuesToFilter))

        Dim lRepeatedValueToFilter As RepeatedValueToFilter = lRepeatedValuesToFilter.Last
        ' A DatasourceField level with no explicit FieldsToFilter filters its own source field by
        ' default. When explicit fields exist, they are used instead.
        If lLevel.Source = RepeaterReportElementLevel.RepeaterReportElementLevelSource.DatasourceField AndAlso lLevel.FieldsToFilter.Count = 0 Then
          lRepeatedValueToFilter.FieldsToFilter.Add(New DatasourceFieldReference(lLevel.DatasourceField.Datasource, lLevel.DatasourceField.FieldName))
        End If
        lRepeatedValueToFilter.FieldsToFilter.AddRange(lLevel.FieldsToFilter)
        lRepeatedValueToFilter = Nothing

        If pLevelIndex = Me.Levels.Count - 1 Then
          lCrossProduct = New RepeatedCrossProduct(Me)
          lCrossProduct.ValuesToFilter.AddRange(lRepeatedValuesToFilter)
          pCrossProducts.Add(lCrossProduct)
        Else
          ' For a DatasourceField level, the connector is filtered to the current value before
          ' descending, inside a per-value state context. Deeper levels that read the same
          ' datasource therefore see only values consistent with it.
          Using lTaskExecutionContext.CreateDatasourceStateContext
            If lLevel.Source = RepeaterReportElementLevel.RepeaterReportElementLevelSource.DatasourceField Then
              lDatasourceConnector.FilterField(lLevel.DatasourceField.FieldName, New Collections.ObjectList(lLevelValue), False, False)
            End If

            Me.CollectCrossProducts(pLevelIndex + 1, lRepeatedValuesToFilter, pCrossProducts)
          End Using
        End If
      Next
    End Sub

    ''' <summary>
    ''' The callback receives the complete cross-product list once, after collection.
    ''' </summary>
    Friend Delegate Sub ProcessRepeatedCrossProductAction(pCrossProducts As IEnumerable(Of RepeatedCrossProduct))

#End Region

#Region "Nested Types"

    ''' <summary>
    ''' One complete combination of level values. Id is a fresh Guid per instance, and
    ''' ValuesToFilter holds one entry per level, outermost first.
    ''' </summary>
    Friend Class RepeatedCrossProduct

#Region "Properties"

      Friend ReadOnly Property Id As Guid = Guid.NewGuid
      Friend ReadOnly Property Element As RepeaterReportElement = Nothing
      Friend ReadOnly Property ValuesToFilter As New List(Of RepeatedValueToFilter)

#End Region

#Region "Constructors"

      Friend Sub New(pElement As RepeaterReportElement)
        Me.Element = pElement
      End Sub

#End Region

#Region "Methods"

      ''' <summary>
      ''' For each level entry, Activate filters every listed field, checks that the filtered values
      ''' match exactly what was requested, and then publishes the value under its ValueName. A
      ''' mismatch throws before the value is set.
      ''' </summary>
      Private Sub Activate()
        Dim lTaskExecutionContext As TaskExecutionContext = TaskExecutionContext.Current
        Dim lObjectList As Collections.ObjectList = Nothing
        Dim lFilterErrorMessage As String = String.Empty

        For Each lValueToFilter In Me.ValuesToFilter
          For Each lFieldReference In lValueToFilter.FieldsToFilter
            ' When an expression is present, it supplies the filter values for every field except
            ' the first of several. The first field gets the raw repeated value. For fields [F1,
            ' F2], F1 is filtered to Value and F2 to the expression result, which can use the
            ' parameters RepeatedValue, DatasourceName and FieldName.
            If lValueToFilter.ValuesToFilter IsNot Nothing AndAlso (lValueToFilter.FieldsToFilter.Count = 1 OrElse lFieldReference IsNot lValueToFilter.FieldsToFilter.First) Then
              lObjectList = lValueToFilter.ValuesToFilter.Evaluate(New Expression.ExpressionParameterValue("RepeatedValue", lValueToFilter.Value), New Expression.ExpressionParameterValue("DatasourceName", lFieldReference.Datasource.Name), New Expression.ExpressionParameterValue("FieldName", lFieldReference.FieldName)).ToObjectList
            Else ' Otherwise filter given value for the all other repeated fields
              lObjectList = New Collections.ObjectList(lValueToFilter.Value)
            End If

            Dim lDatasourceConnector As Connectors.DatasourceConnector = lTaskExecutionContext.GetDatasourceConnector(lFieldReference.Datasource)

            lDatasourceConnector.FilterField(lFieldReference.FieldName, lObjectList, False, False)
            If Not lDatasourceConnector.GetFieldValues(lFieldReference.FieldName, Connectors.DatasourceFieldValueSelector.Filtered).AreItemsEqualTo(lObjectList) Then
              ' lFilterErrorMessage serves as the separator: empty before the first value, ", "
              ' afterwards, so values x and y render as 'x', 'y'.
              lFilterErrorMessage = ""
              Dim lValuesAsString As New System.Text.StringBuilder
              For Each lValue In lObjectList
                lValuesAsString.Append(lFilterErrorMessage)
                lValuesAsString.Append("'" & lValue.ToString & "'")
                lFilterErrorMessage = ", "
              Next

              Throw New Exception($"The value(s) {lValuesAsString.ToString} could not be filtered on field '{lFieldReference.FieldName}' in datasource '{lFieldReference.Datasource.Name}' to activate the repeater (e.g. because another filter in the same datasource restricts that filter from being set).")
            End If
          Next

          ' Set value
          lTaskExecutionContext.SetRepeatedValue(lValueToFilter.ValueName, lValueToFilter.Value)
        Next
      End Sub

      ''' <summary>
      ''' The first and last position flags are keyed by the element's Code, so nested repeaters
      ''' keep separate positions.
      ''' </summary>
      Friend Function CreateActivatedContext(pIsFirst As Boolean, pIsLast As Boolean) As ActivatedRepeatedCrossProductContext
        Return New ActivatedRepeatedCrossProductContext(Element.Code, Me, pIsFirst, pIsLast)
      End Function

#End Region

#Region "Nested Types"

      ''' <summary>
      ''' Acquiring this context applies a cross product, and disposing it undoes that.
      ''' </summary>
      Friend Class ActivatedRepeatedCrossProductContext
        Implements IDisposable

#Region "Properties"

        Private ReadOnly Property RepeaterElementCode As String = String.Empty
        Private ReadOnly Property CrossProduct As RepeatedCrossProduct = Nothing

#End Region

#Region "Constructors"

        Friend Sub New(pRepeaterElementCode As String, pCrossProduct As RepeatedCrossProduct, pIsFirst As Boolean, pIsLast As Boolean)
          Me.RepeaterElementCode = pRepeaterElementCode
          Me.CrossProduct = pCrossProduct

          ' States are saved before any filter is applied, so Dispose can restore them even after
          ' a partial activation.
          TaskExecutionContext.Current.SaveDatasourceStates()

          Try
            pCrossProduct.Activate()
            TaskExecutionContext.Current.SetRepeatedCrossProductPositionIsFirst(Me.RepeaterElementCode, pIsFirst)
            TaskExecutionContext.Current.SetRepeatedCrossProductPositionIsLast(Me.RepeaterElementCode, pIsLast)
          Catch tae As System.Threading.ThreadAbortException
            Throw
          Catch ex As Exception
            ' When activation fails, Dispose removes the values and restores the saved states
            ' before the exception is rethrown. A ThreadAbortException is rethrown without this
            ' cleanup.
            Me.Dispose()
            Throw
          End Try
        End Sub

#End Region

#Region "Methods"

        Public Sub Dispose() Implements IDisposable.Dispose
          ' Every entry's name is removed, including names that were never set because activation
          ' stopped early.
          For Each lValueToFilter In Me.CrossProduct.ValuesToFilter
            TaskExecutionContext.Current.RemoveRepeatedValue(lValueToFilter.ValueName)
          Next

          TaskExecutionContext.Current.RemoveRepeatedCrossProductPosition(Me.RepeaterElementCode)
          ' This pairs with the SaveDatasourceStates call in the constructor.
          TaskExecutionContext.Current.RestoreDatasourceStates()
        End Sub

#End Region

      End Class

#End Region

    End Class

    ''' <summary>
    ''' One level's value in a cross product. FieldsToFilter starts empty and is filled by
    ''' CollectCrossProducts after construction. ValuesToFilter may be Nothing, in which case
    ''' Activate filters by Value itself.
    ''' </summary>
    Friend Class RepeatedValueToFilter

#Region "Properties"

      Friend ReadOnly Property Value As Object = Nothing
      Friend ReadOnly Property ValueName As String = String.Empty
      Friend ReadOnly Property ValuesToFilter As Expression = Nothing
      Friend ReadOnly Property FieldsToFilter As New List(Of DatasourceFieldReference)

#End Region

#Region "Constructors"

      Friend Sub New(pValue As Object, pValueName As String, pValuesToFilter As Expression)
        Me.Value = pValue
        Me.ValueName = pValueName
        Me.ValuesToFilter = pValuesToFilter
      End Sub

#End Region

    End Class

#End Region

  End Class
End Namespace
