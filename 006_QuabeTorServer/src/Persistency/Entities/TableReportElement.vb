' Builds the data table a report shows. It extracts the table from a datasource object, a SQL
' query or a DAX/DMV query, depending on Source, and runs an optional post-processor expression on
' it. It then applies pivot settings and selects or reorders columns, drops totals, data or header
' rows, optionally transposes, and applies per-cell settings, null replacement, column widths, row
' heights and export settings, in that order. The nested column index manager keeps, for each
' column of the extracted table, its current position while columns are removed, moved and copied,
' so 1-based column numbers from the user keep pointing at the intended columns.
' CollectValidationMessages checks that the properties the chosen Source needs are set.
' CreateVisualization returns Nothing whenever the table is empty, before or after processing.
Imports System.Drawing
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Compilers.ExpressionCompilerTypeProvider
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Debugging
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
  Friend Class TableReportElement
    Inherits VisualizationReportElement

#Region "Inner classes"
    ''' <summary>
    ''' Maps each column of the freshly extracted table (original index) to where it currently sits
    ''' (effective indices) while CreateVisualization deletes, moves and copies columns. Every
    ''' Register call must follow the matching DataTable operation so both stay in step.
    ''' </summary>
    Protected Class TableReportElementColumnIndexManager
      ''' <summary>
      ''' Starts as an identity map with one mapping per column. Deletions remove mappings, moves
      ''' rewrite the first effective index, and copies add more effective indices.
      ''' </summary>
      Private ReadOnly Property Mappings As List(Of TableReportElementColumnIndexMapping)

      Friend Sub New(pColumnCount As Integer)
        _Mappings = New List(Of TableReportElementColumnIndexMapping)

        For vIndex = 0 To pColumnCount - 1
          Mappings.Add(New TableReportElementColumnIndexMapping(vIndex, vIndex))
        Next
      End Sub

      ''' <summary>
      ''' Linear search by original index, which is zero-based. It is used to drop user-given column
      ''' numbers that are past the end of the extracted table.
      ''' </summary>
      Friend Function ContainsColumnByOriginalIndex(pColumnIndex As Integer) As Boolean
        For Each vMapping In Mappings
          If vMapping.OriginalIndex = pColumnIndex Then
            Return True
          End If
        Next

        Return False
      End Function

      ''' <summary>
      ''' Converts a 1-based column number to the zero-based index, so number 1 checks original
      ''' index 0.
      ''' </summary>
      Friend Function ContainsColumnByOriginalNumber(pColumnNumber As Integer) As Boolean
        Return ContainsColumnByOriginalIndex(pColumnNumber - 1)
      End Function

      ''' <summary>
      ''' Returns the primary position of an original column, which is the first effective index and
      ''' not a copy's. The index must still be registered: an unknown or deleted index makes
      ''' GetMappingByOriginalIndex return Nothing, and dereferencing it throws.
      ''' </summary>
      Friend Function GetEffectiveIndex(pColumnIndex As Integer) As Integer
        Return GetMappingByOriginalIndex(pColumnIndex).EffectiveIndices.First
      End Function

      ''' <summary>
      ''' Returns Nothing when no mapping has that original index, for example after the column was
      ''' deleted.
      ''' </summary>
      Friend Function GetMappingByOriginalIndex(pColumnIndex As Integer) As TableReportElementColumnIndexMapping
        For Each vMapping In Mappings
          If vMapping.OriginalIndex = pColumnIndex Then
            Return vMapping
          End If
        Next

        Return Nothing
      End Function

      ''' <summary>
      ''' Every effective index of the other mappings that lies after the deleted column's position
      ''' at the same list slot moves down by one, then the mapping is removed. For example, with
      ''' identity positions 0..3, deleting original 1 turns the positions of originals 2 and 3 into
      ''' 1 and 2.
      ''' </summary>
      Friend Sub RegisterDeletionByOriginalIndex(pColumnIndex As Integer)
        Dim vDeletedMapping As TableReportElementColumnIndexMapping = Nothing

        vDeletedMapping = GetMappingByOriginalIndex(pColumnIndex)

        For Each vMapping In Mappings
          If vMapping.OriginalIndex <> pColumnIndex Then
            For vEffectiveIndexIndex = 0 To vMapping.EffectiveIndices.Count - 1
              If vMapping.EffectiveIndices(vEffectiveIndexIndex) > vDeletedMapping.EffectiveIndices(vEffectiveIndexIndex) Then
                vMapping.EffectiveIndices(vEffectiveIndexIndex) -= 1
              End If
            Next
          End If
        Next

        Mappings.Remove(vDeletedMapping)
      End Sub

      ''' <summary>
      ''' Makes room at the target by moving every other mapping's effective index at or after the
      ''' target up by one, then appends the target to the copied mapping's list. GetEffectiveIndex
      ''' therefore still returns the column's first registered position.
      ''' </summary>
      Friend Sub RegisterCopy(pFromOriginalColumnIndex As Integer, pToEffectiveColumnIndex As Integer)
        Dim vCopied As TableReportElementColumnIndexMapping = Nothing

        vCopied = GetMappingByOriginalIndex(pFromOriginalColumnIndex)

        For Each vMapping In Mappings
          If vMapping.OriginalIndex <> pFromOriginalColumnIndex Then
            For vEffectiveIndexIndex = 0 To vMapping.EffectiveIndices.Count - 1
              If vMapping.EffectiveIndices(vEffectiveIndexIndex) >= pToEffectiveColumnIndex Then
                vMapping.EffectiveIndices(vEffectiveIndexIndex) += 1
              End If
            Next
          End If
        Next

        vCopied.EffectiveIndices.Add(pToEffectiveColumnIndex)
      End Sub

      ''' <summary>
      ''' Two passes: the first closes the gap at the moved column's current position, and the
      ''' second opens a gap at the target. Example: A0 B1 C2 D3, move C to 0: pass one turns D into
      ''' 2, pass two turns A into 1, B into 2 and D into 3, and C becomes 0, giving C A B D.
      ''' </summary>
      Friend Sub RegisterMovement(pFromOriginalColumnIndex As Integer, pToEffectiveColumnIndex As Integer)
        Dim vMoved As TableReportElementColumnIndexMapping = Nothing

        vMoved = GetMappingByOriginalIndex(pFromOriginalColumnIndex)

        For Each vMapping In Mappings
          If vMapping.OriginalIndex <> pFromOriginalColumnIndex Then
            For vEffectiveIndexIndex = 0 To vMapping.EffectiveIndices.Count - 1
              If vMapping.EffectiveIndices(vEffectiveIndexIndex) > vMoved.EffectiveIndices.First Then
                vMapping.EffectiveIndices(vEffectiveIndexIndex) -= 1
              End If
            Next
          End If
        Next

        For Each vMapping In Mappings
          If vMapping.OriginalIndex <> pFromOriginalColumnIndex Then
            For vEffectiveIndexIndex = 0 To vMapping.EffectiveIndices.Count - 1
              If vMapping.EffectiveIndices(vEffectiveIndexIndex) >= pToEffectiveColumnIndex Then
                vMapping.EffectiveIndices(vEffectiveIndexIndex) += 1
              End If
            Next
          End If
        Next

        vMoved.EffectiveIndices(0) = pToEffectiveColumnIndex
      End Sub
    End Class

    ''' <summary>
    ''' One column's record: OriginalIndex is its position in the extracted table, and
    ''' EffectiveIndices holds its current positions, first the primary one and then one per copy.
    ''' </summary>
    Protected Class TableReportElementColumnIndexMapping
      Friend Sub New(pOriginalIndex As Integer, pEffectiveIndex As Integer)
        OriginalIndex = pOriginalIndex
        EffectiveIndices.Add(pEffectiveIndex)
      End Sub

      Friend Property OriginalIndex As Integer = 0
      Friend Property EffectiveIndices As New List(Of Integer)
    End Class
#End Region

    ''' <summary>
    ''' Chooses which property group CollectValidationMessages requires and which branch of
    ''' CreateVisualization extracts the table.
    ''' </summary>
    Friend Enum TableReportElementSource As Byte
      DatasourceObject = 0
      SqlQuery = 1
      DaxOrDmxQuery = 2
    End Enum

    ''' <summary>
    ''' IncludeSpecified keeps only the columns listed by ColumnNumbers, in list order with repeats
    ''' copied. ExcludeSpecified removes the listed columns and keeps the rest in their order.
    ''' </summary>
    Friend Enum TableReportElementColumnSelector As Byte
      AllColumns = 0
      IncludeSpecified = 1
      ExcludeSpecified = 2
    End Enum

    ''' <summary>
    ''' KeepOriginal has no branch in CreateVisualization, so the widths delivered with the table
    ''' stay as they are. Pixels and Percentage read their values from ColumnWidth.
    ''' </summary>
    Friend Enum TableReportElementColumnWidthType As Byte
      DoNotSet
      KeepOriginal
      Automatic
      Pixels
      Percentage
    End Enum

    ''' <summary>
    ''' As with column widths, KeepOriginal leaves row heights untouched, and Pixels reads its
    ''' values from RowHeight.
    ''' </summary>
    Friend Enum TableReportElementRowHeightType As Byte
      DoNotSet
      KeepOriginal
      Automatic
      Pixels
    End Enum

    Friend Overrides ReadOnly Property VisualizationType As VisualizationReportElementVisualizationType = VisualizationReportElementVisualizationType.DataTable

    <EntityProperty>
    Friend Property Source As TableReportElementSource = TableReportElementSource.DatasourceObject

    <EntityProperty>
    Friend Property DatasourceObject As DatasourceObjectReference = Nothing

    <EntityProperty>
    Friend Property SqlQueryDatasource As Datasource = Nothing

    <EntityProperty>
    Friend Property SqlQuery As Expression = Nothing

    <EntityProperty>
    Friend Property DaxOrDmvQueryDatasource As Datasource = Nothing

    <EntityProperty>
    Friend Property DaxOrDmvQuery As Expression = Nothing

    ''' <summary>
    ''' Code run against the extracted table through a parameter named Table. It does not need to
    ''' return anything, because CreateVisualization appends Return Nothing to it.
    ''' </summary>
    <EntityProperty>
    Friend Property PostProcessor As Expression = Nothing

    <EntityProperty>
    Friend Property IncludeHeader As Boolean = True

    <EntityProperty>
    Friend Property IncludeTotals As Boolean = True

    <EntityProperty>
    Friend Property IncludeDataRows As Boolean = True

    <EntityProperty>
    Friend Property NullValue As Expression = Nothing

    <EntityProperty>
    Friend Property Transpose As Boolean = False

    <EntityProperty>
    Friend Property ColumnSelector As TableReportElementColumnSelector = TableReportElementColumnSelector.AllColumns

    ''' <summary>
    ''' Evaluated with the table as parameter Table. It must yield 1-based column numbers, and only
    ''' IncludeSpecified and ExcludeSpecified read it.
    ''' </summary>
    <EntityProperty>
    Friend Property ColumnNumbers As Expression = Nothing

    <EntityProperty>
    Friend Property ColumnWidthType As TableReportElementColumnWidthType = TableReportElementColumnWidthType.DoNotSet

    ''' <summary>
    ''' Evaluated per column with the column number and column count. It may give one width for all
    ''' columns or a list of widths.
    ''' </summary>
    <EntityProperty>
    Friend Property ColumnWidth As Expression = Nothing

    <EntityProperty>
    Friend Property RowHeightType As TableReportElementRowHeightType = TableReportElementRowHeightType.DoNotSet

    <EntityProperty>
    Friend Property RowHeight As Expression = Nothing

    <EntityProperty>
    Friend Property PivotSettings As DataTablePivotSettings = Nothing

    <EntityProperty>
    Friend Property ExportSettings As DataTableExportSettings = Nothing

    <EntityProperty>
    Friend Property ExtractionParametersCollection As New DatasourceObjectExtractionParametersCollection

    ''' <summary>
    ''' Searched per cell by GetApplicableCellSettings, and the first matching entry wins, so list
    ''' order decides between overlapping selectors.
    ''' </summary>
    <ChildEntityList>
    Friend ReadOnly Property CellSettings As New EntityList(Of TableReportElementDataTableCellSettings)

    ''' <summary>
    ''' Base messages come first. After that, only the properties the current Source needs are
    ''' checked, so settings for the other sources may stay empty without a message.
    ''' </summary>
    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      Select Case Source
        Case TableReportElementSource.DatasourceObject
          If DatasourceObject Is Nothing Then
            pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(DatasourceObject)))
          End If

        Case TableReportElementSource.SqlQuery
          If SqlQueryDatasource Is Nothing Then
            pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(SqlQueryDatasource)))
          End If

          If SqlQuery Is Nothing Then
            pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(SqlQuery)))
          End If

        Case TableReportElementSource.DaxOrDmxQuery
          If DaxOrDmvQueryDatasource Is Nothing Then
            pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(DaxOrDmvQueryDatasource)))
          End If

          If DaxOrDmvQuery Is Nothing Then
            pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(DaxOrDmvQuery)))
          End If

      End Select
    End Sub

    ''' <summary>
    ''' Each step works on the result of the previous one. Column selection uses the extracted
    ''' column layout, and row removal, transposing and cell settings use the layout left by the
    ''' steps before them.
    ''' </summary>
    Protected Overrides Function CreateVisualization(pParameters As NamedValueCollection) As Object
      Dim vDataTable As DataTable = Nothing
      Dim vCopiedCell As DataTableCell = Nothing
      Dim vExtractionParameters As NamedValueCollection = Nothing
      Dim vRemoveColumns As New List(Of Integer)
      Dim vKeptColumns As New List(Of Integer)
      Dim vColumnNumbersFromExpression As ObjectList = Nothing
      Dim vIncludedColumnNumbers As List(Of Integer) = Nothing
      Dim vColumnIndexManager As TableReportElementColumnIndexManager = Nothing
      Dim vColumnNumber As Integer = Integer.MinValue
      Dim vColumnWidthsFromExpression As ObjectList = Nothing
      Dim vNullValue As Object = Nothing

      Select Case Source
        Case TableReportElementSource.DatasourceObject
          ' The extraction parameters built below are sent together with the object id to the
          ' connector of the object's datasource.
          Dim vDatasourceObject = DatasourceObject.GetDatasourceObject(True)
          vExtractionParameters = New NamedValueCollection

          ' Add DataTable Pivot Expansion keys
          If vDatasourceObject.Type.SupportsFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings) Then
            ' Without pivot settings, all left and top dimensions are expanded, with the expansion
            ' levels set to 0.
            If PivotSettings Is Nothing Then
              vExtractionParameters.Add(NamedValue.FromScalar("ExpandAllLeftDimensions", True))
              vExtractionParameters.Add(NamedValue.FromScalar("LeftDimensionExpansionLevel", 0))
              vExtractionParameters.Add(NamedValue.FromScalar("ExpandAllTopDimensions", True))
              vExtractionParameters.Add(NamedValue.FromScalar("TopDimensionExpansionLevel", 0))
            Else
              vExtractionParameters.Add(NamedValue.FromScalar("ExpandAllLeftDimensions", PivotSettings.ExpandAllLeftDimensions))
              vExtractionParameters.Add(NamedValue.FromScalar("LeftDimensionExpansionLevel", PivotSettings.LeftDimensionExpansionLevel))
              vExtractionParameters.Add(NamedValue.FromScalar("ExpandAllTopDimensions", PivotSettings.ExpandAllTopDimensions))
              vExtractionParameters.Add(NamedValue.FromScalar("TopDimensionExpansionLevel", PivotSettings.TopDimensionExpansionLevel))
            End If
          End If

          ' Add keys for HTML Page and Excel Pivot Table & Cube Function indenting
          If vDatasourceObject.Type.SupportsFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting) Then
            ' Indented rows are requested only if pivot settings ask for them, and defaults to
            ' False otherwise.
            If PivotSettings Is Nothing Then
              vExtractionParameters.Add(NamedValue.FromScalar("IndentRows", False))
            Else
              vExtractionParameters.Add(NamedValue.FromScalar("IndentRows", PivotSettings.IndentRows))
            End If
          End If

          ' Add custom keys
          vExtractionParameters.AddRange(ExtractionParametersCollection.GetExtractionParameters)

          ' Extract table
          vDataTable = TaskExecutionContext.Current.GetDatasourceConnector(DatasourceObject.Datasource).ExtractDataTable(DatasourceObject.ObjectId, vExtractionParameters)

        Case TableReportElementSource.SqlQuery
          ' The SQL text is an expression evaluated to a string at run time, so it can depend on
          ' report parameters or other context.
          vDataTable = TaskExecutionContext.Current.GetDatasourceConnector(SqlQueryDatasource).ExecuteSqlQuery(SqlQuery.EvaluateScalar(Of String))

        Case TableReportElementSource.DaxOrDmxQuery
          vDataTable = TaskExecutionContext.Current.GetDatasourceConnector(DaxOrDmvQueryDatasource).ExecuteDaxOrDmvQuery(DaxOrDmvQuery.EvaluateScalar(Of String))

      End Select

      ' The dump happens before the empty check, so an empty extraction is still recorded.
      DebuggingContext.DumpTable("TableReportElement_ExportedTable", vDataTable)

      ' An empty extraction skips all later steps, including the post-processor.
      If vDataTable.IsEmpty Then
        Return Nothing
      End If

      ' Apply post processor
      If PostProcessor IsNot Nothing Then
        ' The post-processor code becomes the body of an immediately invoked function ending in
        ' Return Nothing. The result is discarded, so it can only affect the output through the
        ' Table parameter that wraps vDataTable.
        Expression.FromCode("(Function() As Object" & Environment.NewLine & PostProcessor.ToCode & Environment.NewLine & "Return Nothing" & Environment.NewLine & "End Function).Invoke()").Evaluate(New Expression.ExpressionParameterValue("Table", New ExpressionDataTable(vDataTable)))
      End If

      ' Pivot settings are applied after the post-processor and before column selection, so column
      ' numbers refer to the pivoted layout.
      vDataTable.PivotSettings = PivotSettings
      vDataTable.ApplyPivotSettings()

      ' First change columns, rows are done after it, because many logic defines the column start, column end which can be modified by the column inserting and deletion
      vColumnIndexManager = New TableReportElementColumnIndexManager(vDataTable.Columns.Count)
      Select Case ColumnSelector
        Case TableReportElementColumnSelector.ExcludeSpecified, TableReportElementColumnSelector.IncludeSpecified
          vIncludedColumnNumbers = New List(Of Integer)
          ' Any enumerable result of the expression is turned into a list, and each entry is
          ' checked below.
          vColumnNumbersFromExpression = ColumnNumbers.Evaluate(New Expression.ExpressionParameterValue("Table", New ExpressionDataTable(vDataTable))).ToObjectList

          ' Null or non-numeric entries abort the report. Numbers of zero or below are skipped
          ' silently. The rest become zero-based, so {3, 1, 3, 0} gives [2, 0, 2], and duplicates
          ' stay to produce copies.
          For Each vColumnNumberValue In vColumnNumbersFromExpression
            If vColumnNumberValue Is Nothing Then
              Throw New Exception("The 'Column Numbers' expression needs to return one or more numbers. One of the values is null.")
            ElseIf Not TypeSupporter.IsOfNumericType(vColumnNumberValue) Then
              Throw New Exception("The 'Column Numbers' expression needs to return one or more numbers. The value '" & vColumnNumberValue.ToString & "' is of type '" & vColumnNumberValue.GetType.Name & "'.")
            Else
              If Convert.ToInt32(vColumnNumberValue) > 0 Then
                vIncludedColumnNumbers.Add(Convert.ToInt32(vColumnNumberValue) - 1)
              End If
            End If
          Next

          ' Iterates over a snapshot because entries are removed from the list during the loop.
          ' Numbers past the last column are dropped, so they neither delete nor place anything.
          For Each vIncludedColumnNumber In vIncludedColumnNumbers.ToList
            If Not vColumnIndexManager.ContainsColumnByOriginalIndex(vIncludedColumnNumber) Then
              vIncludedColumnNumbers.Remove(vIncludedColumnNumber)
            End If
          Next

          ' Remove columns
          Select Case ColumnSelector
            Case TableReportElementColumnSelector.IncludeSpecified
              ' Walks from the last original column down. Each removal goes to the current
              ' position from the manager and is then registered, so the later lookups stay
              ' correct.
              For vOriginalColumnIndex = vDataTable.Columns.Count - 1 To 0 Step -1
                If Not vIncludedColumnNumbers.Contains(vOriginalColumnIndex) Then
                  vDataTable.RemoveColumn(vColumnIndexManager.GetEffectiveIndex(vOriginalColumnIndex))
                  vColumnIndexManager.RegisterDeletionByOriginalIndex(vOriginalColumnIndex)
                End If
              Next

              ' Resort columns
              For vNewColumnIndex = 0 To vIncludedColumnNumbers.Count - 1
                ' Places the listed columns in list order. Example: A B C D with [2, 0, 2] leaves
                ' A C after deletion, then moving C to 0 gives C A, moving A to 1 keeps C A, and
                ' copying C to 2 gives C A C.
                vColumnNumber = vIncludedColumnNumbers(vNewColumnIndex)

                ' Only the first occurrence of a column is moved. A repeat is copied from the
                ' column's primary position, because moving it again would take it away from its
                ' earlier slot.
                If vKeptColumns.Contains(vColumnNumber) Then
                  vDataTable.CopyColumn(vColumnIndexManager.GetEffectiveIndex(vColumnNumber), vNewColumnIndex)
                  vColumnIndexManager.RegisterCopy(vColumnNumber, vNewColumnIndex)
                Else
                  vDataTable.MoveColumn(vColumnIndexManager.GetEffectiveIndex(vColumnNumber), vNewColumnIndex)
                  vColumnIndexManager.RegisterMovement(vColumnNumber, vNewColumnIndex)
                End If

                vKeptColumns.Add(vColumnNumber)
              Next

            Case TableReportElementColumnSelector.ExcludeSpecified
              ' Only removal is needed, because the remaining columns keep their relative order.
              For vOriginalColumnIndex = vDataTable.Columns.Count - 1 To 0 Step -1
                If vIncludedColumnNumbers.Contains(vOriginalColumnIndex) Then
                  vDataTable.RemoveColumn(vColumnIndexManager.GetEffectiveIndex(vOriginalColumnIndex))
                  vColumnIndexManager.RegisterDeletionByOriginalIndex(vOriginalColumnIndex)
                End If
              Next
          End Select
      End Select

      ' Then rows
      vRemoveColumns.Clear()

      ' From here on, indices are plain positions in the current table and the column manager is
      ' no longer used. A column counts as a totals column if any of its cells is a
      ' TotalsTopHeader. Collecting them from the last column to the first lets the removal loop
      ' delete high indices first without shifting the ones still to go.
      If Not IncludeTotals Then
        For vColumnIndex = vDataTable.Columns.Count - 1 To 0 Step -1
          For Each vRow In vDataTable.Rows

            If vRow.Cells(vColumnIndex).Type = DataTableCellType.TotalsTopHeader AndAlso Not vRemoveColumns.Contains(vColumnIndex) Then
              vRemoveColumns.Add(vColumnIndex)
              Exit For
            End If
          Next
        Next

        ' Remove the total columns
        For Each vColumnIndex In vRemoveColumns
          vDataTable.RemoveColumn(vColumnIndex)
        Next

        ' Remove the total rows
        For vRowIndex = vDataTable.Rows.Count - 1 To 0 Step -1
          ' Removes rows that hold any TotalsLeftHeader cell, and rows ContainsOnlyCells accepts
          ' for the combined DataTopHeader and TotalsTopHeader flags. The loop runs backwards so
          ' that RemoveAt does not skip the next row.
          If vDataTable.Rows(vRowIndex).ContainsAnyCell(DataTableCellType.TotalsLeftHeader) OrElse vDataTable.Rows(vRowIndex).ContainsOnlyCells(DataTableCellType.DataTopHeader Or DataTableCellType.TotalsTopHeader) Then
            vDataTable.Rows.RemoveAt(vRowIndex)
          End If
        Next
      End If

      If Not IncludeDataRows Then
        For vRowIndex = vDataTable.Rows.Count - 1 To 0 Step -1
          ' Only rows with data or subtotal cells go, so header and total rows stay unless removed
          ' by the other options.
          If vDataTable.Rows(vRowIndex).ContainsAnyCell(DataTableCellType.Data) OrElse vDataTable.Rows(vRowIndex).ContainsAnyCell(DataTableCellType.SubTotal) Then
            vDataTable.Rows.RemoveAt(vRowIndex)
          End If
        Next
      End If

      If Not IncludeHeader Then
        ' The header row count is taken once, from the table left after totals and data removal,
        ' and then the first row is removed that many times. This relies on the header rows being
        ' at the top.
        For vHeaderRowIndex = 0 To vDataTable.GetHeaderRowCount - 1
          vDataTable.Rows.RemoveAt(0)
        Next
      End If

      ' Transpose
      If Transpose Then
        ' Transposing comes after every removal and before cell settings, so cell setting row and
        ' column numbers refer to the transposed layout.
        vDataTable.Transpose()
      End If

      ' Apply cell style settings
      For vColumnIndex = 0 To vDataTable.Columns.Count - 1
        ' Every cell is visited column by column, and each gets at most one settings entry from
        ' GetApplicableCellSettings.
        For vRowIndex = 0 To vDataTable.Rows.Count - 1
          vCopiedCell = vDataTable.Rows(vRowIndex).Cells(vColumnIndex)

          Dim vTableReportElementDataTableCellSettings = GetApplicableCellSettings(vDataTable, vCopiedCell, vColumnIndex, vRowIndex)
          If vTableReportElementDataTableCellSettings Is Nothing Then Continue For

          If vTableReportElementDataTableCellSettings.CellValue IsNot Nothing Then
            ' The cell value expression receives table, row and column parameters. Its result
            ' replaces the cell value, and the checks below set the value type from the runtime
            ' type of the result.
            vCopiedCell.Value = vTableReportElementDataTableCellSettings.CellValue.EvaluateScalar(TableReportElementDataTableCellSettings.GetAvailableExpressionParameterValues(vDataTable, vRowIndex, vColumnIndex).ToArray)

            If vCopiedCell.Value IsNot Nothing AndAlso TypeOf vCopiedCell.Value Is Image Then
              vCopiedCell.ValueType = DataTableCellValueType.Image
            End If

            If vCopiedCell.Value IsNot Nothing AndAlso TypeOf vCopiedCell.Value Is Graphic Then
              vCopiedCell.ValueType = DataTableCellValueType.Graphic
            End If

            If vCopiedCell.Value IsNot Nothing AndAlso TypeOf vCopiedCell.Value Is Hyperlink Then
              vCopiedCell.ValueType = DataTableCellValueType.Hyperlink
            End If
          End If

          ' Styles are applied even when the settings entry has no cell value expression.
          vCopiedCell.ApplyStyleApplicationSettings(vTableReportElementDataTableCellSettings.StyleApplicationSettings, DataTableCellStyle.GetAvailableExpressionParameterValues(vDataTable, vRowIndex, vColumnIndex).ToArray)

          vTableReportElementDataTableCellSettings = Nothing
        Next
      Next

      ' Null value
      If NullValue IsNot Nothing Then
        ' Evaluated once and shared by every Raw data, subtotal or total cell whose value is
        ' Nothing, including cells that a cell value expression set to Nothing. Header cells are
        ' never replaced.
        vNullValue = NullValue.EvaluateScalar()

        For Each vRow In vDataTable.Rows
          For Each vCell In vRow.Cells
            If vCell.Type = DataTableCellType.Data OrElse vCell.Type = DataTableCellType.SubTotal OrElse vCell.Type = DataTableCellType.Total Then
              If vCell.ValueType = DataTableCellValueType.Raw AndAlso vCell.Value Is Nothing Then
                vCell.Value = vNullValue
              End If
            End If
          Next
        Next
      End If

      ' Column width setting
      Select Case ColumnWidthType
        Case TableReportElementColumnWidthType.DoNotSet
          For Each vColumn In vDataTable.Columns
            vColumn.SetDoNotSetWidth()
          Next

        Case TableReportElementColumnWidthType.Automatic
          For Each vColumn In vDataTable.Columns
            vColumn.SetAutomaticWidth()
          Next

        Case TableReportElementColumnWidthType.Pixels, TableReportElementColumnWidthType.Percentage
          Dim vColumnWidthType As DataTableColumnWidthType = DataTableColumnWidthType.DoNotSet

          Select Case ColumnWidthType
            Case TableReportElementColumnWidthType.Pixels
              vColumnWidthType = DataTableColumnWidthType.PixelsFromExpression
            Case TableReportElementColumnWidthType.Percentage
              vColumnWidthType = DataTableColumnWidthType.PercentageFromExpression
          End Select

          Try
            ' A first evaluation for column 1 only tells how many values the expression yields.
            vColumnWidthsFromExpression = DataTableColumn.EvaluateWidthExpression(ColumnWidth, 1, vDataTable.Columns.Count)
          Catch vThreadAbortException As System.Threading.ThreadAbortException
            Throw
          Catch ex As Exception
            Throw New Exception("The column width expression '" & ColumnWidth.ToCode & "' could not be evaluated.", ex)
          End Try

          ' A single value means the expression is evaluated again for every column number, so it
          ' may compute a different width per column.
          If vColumnWidthsFromExpression.Count = 1 Then
            For vColumnIndex = 0 To vDataTable.Columns.Count - 1
              vDataTable.Columns(vColumnIndex).WidthType = vColumnWidthType
              vDataTable.Columns(vColumnIndex).WidthExpression = Expression.FromConstant(Convert.ToInt32(DataTableColumn.EvaluateWidthExpression(ColumnWidth, vColumnIndex + 1, vDataTable.Columns.Count).First))
            Next
          Else
            ' A list of widths is assigned by position, and columns past its end repeat the last
            ' value: {100, 50} over four columns gives 100, 50, 50, 50.
            For vColumnIndex = 0 To vDataTable.Columns.Count - 1
              If vColumnIndex > vColumnWidthsFromExpression.Count - 1 Then
                vDataTable.Columns(vColumnIndex).WidthType = vColumnWidthType
                vDataTable.Columns(vColumnIndex).WidthExpression = Expression.FromConstant(Convert.ChangeType(vColumnWidthsFromExpression.Last, GetType(Integer)))
              Else
                vDataTable.Columns(vColumnIndex).WidthType = vColumnWidthType
                vDataTable.Columns(vColumnIndex).WidthExpression = Expression.FromConstant(Convert.ChangeType(vColumnWidthsFromExpression(vColumnIndex), GetType(Integer)))
              End If
            Next
          End If
      End Select

      ' Row height setting
      Select Case RowHeightType
        Case TableReportElementRowHeightType.DoNotSet
          For Each vRow In vDataTable.Rows
            vRow.SetDoNotSetHeight()
          Next

        Case TableReportElementRowHeightType.Automatic
          For Each vRow In vDataTable.Rows
            vRow.SetAutomaticHeight()
          Next

        Case TableReportElementRowHeightType.Pixels
          Dim vRowHeightsFromExpression As ObjectList = Nothing

          Try
            ' The first evaluation for row 1 only tells how many values the expression yields,
            ' like the column width evaluation.
            vRowHeightsFromExpression = DataTableRow.EvaluateHeightExpression(RowHeight, vDataTable, 1)
          Catch vThreadAbortException As System.Threading.ThreadAbortException
            Throw
          Catch ex As Exception
            Throw New Exception("The row height expression '" & RowHeight.ToCode & "' could not be evaluated.", ex)
          End Try

          ' One value means the expression is evaluated again per row number. A list is assigned
          ' by position, and rows past its end repeat the last value.
          If vRowHeightsFromExpression.Count = 1 Then
            For vRowIndex = 0 To vDataTable.Rows.Count - 1
              vDataTable.Rows(vRowIndex).SetPixelsFromExpressionHeight(Expression.FromConstant(Convert.ToInt32(DataTableRow.EvaluateHeightExpression(RowHeight, vDataTable, vRowIndex + 1).First)))
            Next
          Else
            For vRowIndex = 0 To vDataTable.Rows.Count - 1
              If vRowIndex > vRowHeightsFromExpression.Count - 1 Then
                vDataTable.Rows(vRowIndex).SetPixelsFromExpressionHeight(Expression.FromConstant(Convert.ChangeType(vRowHeightsFromExpression.Last, GetType(Integer))))
              Else
                vDataTable.Rows(vRowIndex).SetPixelsFromExpressionHeight(Expression.FromConstant(Convert.ChangeType(vRowHeightsFromExpression(vRowIndex), GetType(Integer))))
              End If
            Next
          End If
      End Select

      ' Export settings
      If ExportSettings IsNot Nothing Then
        ' The table gets a clone of the export settings, so EvaluateExpressions writes its results
        ' there rather than into the entity's ExportSettings.
        vDataTable.ExportSettings = ExportSettings.GetClone
        vDataTable.ExportSettings.EvaluateExpressions()
      End If

      ' Checked again because column selection and row removal can leave nothing to show.
      If vDataTable.IsEmpty Then
        Return Nothing
      Else
        Return vDataTable
      End If
    End Function

    ''' <summary>
    ''' Returns the settings entry for one cell. With exactly one entry, that entry applies to every
    ''' cell whatever its selector. Otherwise the first entry in list order whose selector matches
    ''' wins. The last Fallback entry seen is returned if none matches, and Nothing is returned when
    ''' there is no entry or no match.
    ''' </summary>
    Private Function GetApplicableCellSettings(pTable As DataTable, pCell As DataTableCell, pColumnIndex As Integer, pRowIndex As Integer) As TableReportElementDataTableCellSettings
      Dim vFallbackCellSetting As TableReportElementDataTableCellSettings = Nothing

      If CellSettings.Count = 1 Then
        Return CellSettings.First
      Else
        For Each vCellSetting In CellSettings
          Select Case vCellSetting.Selector
            Case TableReportElementDataTableCellSettings.TableReportElementDataTableCellSettingsCellSelector.Fallback
              vFallbackCellSetting = vCellSetting

            Case TableReportElementDataTableCellSettings.TableReportElementDataTableCellSettingsCellSelector.ByCellType
              If vCellSetting.SelectorCellTypes.Contains(pCell.Type) Then
                Return vCellSetting
              End If

            Case TableReportElementDataTableCellSettings.TableReportElementDataTableCellSettingsCellSelector.ByColumnNumber
              ' Row and column numbers are 1-based and both bounds are inclusive: column index 2
              ' is number 3 and matches From 2 To 5.
              If pColumnIndex + 1 >= vCellSetting.SelectorFromColumnNumber AndAlso pColumnIndex + 1 <= vCellSetting.SelectorToColumnNumber Then
                Return vCellSetting
              End If

            Case TableReportElementDataTableCellSettings.TableReportElementDataTableCellSettingsCellSelector.ByColumnNumberAndCellType
              If vCellSetting.SelectorCellTypes.Contains(pCell.Type) AndAlso pColumnIndex + 1 >= vCellSetting.SelectorFromColumnNumber AndAlso pColumnIndex + 1 <= vCellSetting.SelectorToColumnNumber Then
                Return vCellSetting
              End If

            Case TableReportElementDataTableCellSettings.TableReportElementDataTableCellSettingsCellSelector.ByRowNumber
              If pRowIndex + 1 >= vCellSetting.SelectorFromRowNumber AndAlso pRowIndex + 1 <= vCellSetting.SelectorToRowNumber Then
                Return vCellSetting
              End If

            Case TableReportElementDataTableCellSettings.TableReportElementDataTableCellSettingsCellSelector.ByRowNumberAndCellType
              If vCellSetting.SelectorCellTypes.Contains(pCell.Type) AndAlso pRowIndex + 1 >= vCellSetting.SelectorFromRowNumber AndAlso pRowIndex + 1 <= vCellSetting.SelectorToRowNumber Then
                Return vCellSetting
              End If

            Case TableReportElementDataTableCellSettings.TableReportElementDataTableCellSettingsCellSelector.ByRowAndColumnNumber
              If pRowIndex + 1 >= vCellSetting.SelectorFromRowNumber AndAlso pRowIndex + 1 <= vCellSetting.SelectorToRowNumber AndAlso pColumnIndex + 1 >= vCellSetting.SelectorFromColumnNumber AndAlso pColumnIndex + 1 <= vCellSetting.SelectorToColumnNumber Then
                Return vCellSetting
              End If

            Case TableReportElementDataTableCellSettings.TableReportElementDataTableCellSettingsCellSelector.ByCustomCondition
              ' The condition is evaluated for each cell it is reached for, with the same table,
              ' row and column parameters as cell value expressions.
              If vCellSetting.SelectorCondition.EvaluateScalar(Of Boolean)(TableReportElementDataTableCellSettings.GetAvailableExpressionParameterValues(pTable, pRowIndex, pColumnIndex).ToArray) Then
                Return vCellSetting
              End If

            Case Else
              ' Only reached when an entry with an unsupported selector comes before any match,
              ' because the loop stops at the first match.
              Throw New Exception("The table report element data table cell settings cell selector '" & vCellSetting.Selector.ToString & "' is not supported.")
          End Select
        Next

        Return vFallbackCellSetting
      End If
    End Function

    ''' <summary>
    ''' Returns the stored reference whatever Source is selected.
    ''' </summary>
    Friend Overrides Function GetDatasourceObject() As DatasourceObjectReference
      Return DatasourceObject
    End Function
  End Class
End Namespace
