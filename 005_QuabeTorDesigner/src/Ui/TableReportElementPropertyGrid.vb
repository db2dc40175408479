' Edits a table report element through a property grid. LoadSupportingData fills the drop-down
' choices, LoadEntity copies the element's properties into the editors, and SaveEntity writes the
' editor values back. The CurrentlySupports predicates read the live editor state: the selected
' source, the datasource object, the export insertion modes and the report type. SaveEntity uses
' them to reset settings that do not apply to False, Nothing or DoNotSet instead of keeping stale
' values. The exact type of DataContext.Report chooses which export and exclusion editor is read
' and written. Commit handlers on the source, datasource object, selectors and export settings
' call UpdateUi so the grid follows each change.
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
Partial Friend Class TableReportElementPropertyGrid
    Inherits PropertyGrid

    ''' <summary>
    ''' Every load and save goes through this property, which casts the grid's Entity to a table
    ''' element on each access, so the grid must be bound to a TableReportElementStructure.
    ''' </summary>
    Private ReadOnly Property TableElement As TableReportElementStructure
        Get
            Return Entity.CastAs(Of TableReportElementStructure)()
        End Get
    End Property


    ''' <summary>
    ''' The localized title template receives the element's current name as its argument, so the
    ''' title follows renames saved into the element.
    ''' </summary>
    Protected Overrides Function GetTitle() As String
        Return RuntimeContext.Localize("[@Designer.Ui.TableReportElementPropertyGrid.Title@]",
                              TableElement.Name)
    End Function


    ''' <summary>
    ''' Each drop-down is emptied with ClearItems before its items are added, so calling this again
    ''' rebuilds the lists instead of appending duplicates. Item values are enum members or
    ''' DatasourceStructure objects, so an editor's Value maps directly onto the matching element
    ''' property in LoadEntity and SaveEntity.
    ''' </summary>
    Friend Overrides Sub LoadSupportingData()
        MyBase.LoadSupportingData()

        ' The three source kinds listed here are the same three that SaveEntity and the
        ' CurrentlySupports predicates branch on.
        With ContentCtg_SourceFld
            .ClearItems()
            .AddItems(
                New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.TableReportElementStructure.TableReportElementSource.DatasourceObject@]"),
                                 TableReportElementStructure.TableReportElementSource.DatasourceObject),
                New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.TableReportElementStructure.TableReportElementSource.SqlQuery@]"),
                                 TableReportElementStructure.TableReportElementSource.SqlQuery),
                New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.TableReportElementStructure.TableReportElementSource.DaxOrDmvQuery@]"),
                                 TableReportElementStructure.TableReportElementSource.DaxOrDmvQuery)
            )
        End With

        ' The SQL source list shows only datasources with SQL query support, sorted by name.
        ' Each item's value is the DatasourceStructure itself.
        With ContentCtg_SqlQueryDatasourceFld
            .ClearItems()
            For Each qDatasource As DatasourceStructure In From qDatasource_ As DatasourceStructure
                                                               In DataContext.Datasources
                                                           Where qDatasource_.HasFeatures(DatasourceFeature.SqlQueries)
                                                           Order By qDatasource_.Name
                .AddItems(New DropDownItem(qDatasource.Name,
                                           qDatasource))
            Next
        End With
        ' Same pattern as the SQL list, filtered on the DaxOrDmvQueries feature instead. A
        ' datasource that has both features appears in both lists, and the two lists are
        ' independent of each other.
        With ContentCtg_DaxOrDmvQueryDatasourceFld
            .ClearItems()
            For Each qDatasource As DatasourceStructure In From qDatasource_ As DatasourceStructure
                                                               In DataContext.Datasources
                                                           Where qDatasource_.HasFeatures(DatasourceFeature.DaxOrDmvQueries)
                                                           Order By qDatasource_.Name
                .AddItems(New DropDownItem(qDatasource.Name,
                                           qDatasource))
            Next
        End With

        ' The choice made here decides in SaveEntity whether ColumnNumbers is kept
        ' (IncludeSpecified, ExcludeSpecified) or cleared (AllColumns).
        With ColumnsCtg_ColumnSelectorFld
            .ClearItems()
            .AddItems(
                New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.TableReportElementStructure.TableReportElementColumnSelector.AllColumns@]"),
                                 TableReportElementStructure.TableReportElementColumnSelector.AllColumns),
                New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.TableReportElementStructure.TableReportElementColumnSelector.IncludeSpecified@]"),
                                 TableReportElementStructure.TableReportElementColumnSelector.IncludeSpecified),
                New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.TableReportElementStructure.TableReportElementColumnSelector.ExcludeSpecified@]"),
                                 TableReportElementStructure.TableReportElementColumnSelector.ExcludeSpecified)
            )
        End With

        ' With True, the KeepOriginal item is added whatever the current source or datasource
        ' object, so a stored KeepOriginal value has a matching item. Percentage still depends on
        ' the report type.
        ReloadColumnWidthTypes(True)
        ReloadRowHeightTypes(True)
    End Sub


    ''' <summary>
    ''' Rebuilds the width-type list from the current editor state. The selection is remembered
    ''' before ClearItems empties the list and restored only after the new items exist. With
    ''' pLoadAll False, KeepOriginal is offered only when CurrentlySupportsOriginalColumnWidths
    ''' holds. Example: a datasource object whose type lacks ProvidesColumnWidths yields DoNotSet,
    ''' Automatic, Pixels, plus Percentage for HTML, PowerPoint or Word reports.
    ''' </summary>
    Private Sub ReloadColumnWidthTypes(pLoadAll As Boolean)

        ' Items are collected first and then added in one AddItems call. The display order is
        ' DoNotSet, KeepOriginal, Automatic, Pixels, Percentage.
        Dim qItems As New List(Of DropDownItem)

        With ColumnsCtg_ColumnWidthTypeFld
            .RememberSelection()
            .ClearItems()

            qItems.Add(New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.TableReportElementStructure.TableReportElementColumnWidthType.DoNotSet@]"),
                                        TableReportElementStructure.TableReportElementColumnWidthType.DoNotSet))

            ' OrElse short-circuits, so with pLoadAll True the support check is not evaluated at
            ' all.
            If pLoadAll OrElse CurrentlySupportsOriginalColumnWidths() Then
                qItems.Add(New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.TableReportElementStructure.TableReportElementColumnWidthType.KeepOriginal@]"),
                                            TableReportElementStructure.TableReportElementColumnWidthType.KeepOriginal))
            End If

            qItems.Add(New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.TableReportElementStructure.TableReportElementColumnWidthType.Automatic@]"),
                                        TableReportElementStructure.TableReportElementColumnWidthType.Automatic))

            qItems.Add(New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.TableReportElementStructure.TableReportElementColumnWidthType.Pixels@]"),
                                        TableReportElementStructure.TableReportElementColumnWidthType.Pixels))
            ' Percentage is gated only by the report type, not by pLoadAll. An Excel report never
            ' gets this item, even on a full load.
            If CurrentlySupportsPercentageColumnWidths() Then
                qItems.Add(New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.TableReportElementStructure.TableReportElementColumnWidthType.Percentage@]"),
                                            TableReportElementStructure.TableReportElementColumnWidthType.Percentage))
            End If

            .AddItems(qItems.ToArray())
            .RestoreSelectionOrFirst()
        End With
    End Sub


    ''' <summary>
    ''' Rebuilds the row-height list the same way as ReloadColumnWidthTypes, but it has no
    ''' Percentage option. KeepOriginal depends on pLoadAll or CurrentlySupportsOriginalRowHeights.
    ''' </summary>
    Private Sub ReloadRowHeightTypes(pLoadAll As Boolean)

        Dim qItems As New List(Of DropDownItem)

        With RowsCtg_RowHeightTypeFld
            .RememberSelection()
            .ClearItems()

            qItems.Add(New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.TableReportElementStructure.TableReportElementRowHeightType.DoNotSet@]"),
                                        TableReportElementStructure.TableReportElementRowHeightType.DoNotSet))

            If pLoadAll OrElse CurrentlySupportsOriginalRowHeights() Then
                qItems.Add(New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.TableReportElementStructure.TableReportElementRowHeightType.KeepOriginal@]"),
                                            TableReportElementStructure.TableReportElementRowHeightType.KeepOriginal))
            End If

            qItems.Add(New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.TableReportElementStructure.TableReportElementRowHeightType.Automatic@]"),
                                        TableReportElementStructure.TableReportElementRowHeightType.Automatic))
            qItems.Add(New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.TableReportElementStructure.TableReportElementRowHeightType.Pixels@]"),
                                        TableReportElementStructure.TableReportElementRowHeightType.Pixels))

            .AddItems(qItems.ToArray())
            .RestoreSelectionOrFirst()
        End With
    End Sub


    ''' <summary>
    ''' Copies every element property into its editor. For export and exclusion settings, only the
    ''' editor that matches the report type receives a value, and the other editors are not assigned
    ''' here.
    ''' </summary>
    Protected Overrides Sub LoadEntity()

        GeneralCtg_NameFld.Value = TableElement.Name
        GeneralCtg_CodeFld.Value = TableElement.Code
        GeneralCtg_ConditionFld.Value = TableElement.Condition
        PreparationActionsCtg_PreparationActionsEdt.Value = TableElement.PreparationActions
        PreparationActionsCtg_FailOnFilterExceptionFld.Value = TableElement.FailOnFilterException
        ContentCtg_SourceFld.Value = TableElement.Source
        ContentCtg_DatasourceObjectFld.Value = TableElement.DatasourceObject
        ContentCtg_SqlQueryDatasourceFld.Value = TableElement.SqlQueryDatasource
        ContentCtg_SqlQueryFld.Value = TableElement.SqlQuery
        ContentCtg_DaxOrDmvQueryDatasourceFld.Value = TableElement.DaxOrDmvQueryDatasource
        ContentCtg_DaxOrDmvQueryFld.Value = TableElement.DaxOrDmvQuery
        ContentCtg_PostProcessorFld.Value = TableElement.PostProcessor
        ContentCtg_IncludeHeadersFld.Value = TableElement.IncludeHeader
        ContentCtg_IncludeTotalsFld.Value = TableElement.IncludeTotals
        ContentCtg_IncludeDataRowsFld.Value = TableElement.IncludeDataRows
        ContentCtg_NullValueFld.Value = TableElement.NullValue
        ContentCtg_TransposeFld.Value = TableElement.Transpose
        ' TrueChart parameters are looked up by their type in the extraction parameter collection.
        ' SaveEntity removes that type and sets it again, so this editor round-trips the entry of
        ' that one type.
        TrueChartParametersCtg_TrueChartParametersFld.Value = TableElement.ExtractionParametersCollection.GetExtractionParameters(Of TrueChartDataTableExtractionParametersStructure)()

        ColumnsCtg_ColumnSelectorFld.Value = TableElement.ColumnSelector
        ColumnsCtg_ColumnNumbersFld.Value = TableElement.ColumnNumbers
        ColumnsCtg_ColumnWidthTypeFld.Value = TableElement.ColumnWidthType
        ColumnsCtg_ColumnWidthFld.Value = TableElement.ColumnWidth
        RowsCtg_RowHeightTypeFld.Value = TableElement.RowHeightType
        RowsCtg_RowHeightFld.Value = TableElement.RowHeight
        PivotSettingsCtg_PivotSettingsFld.Value = TableElement.PivotSettings
        ' Select Case on a Type value matches the exact runtime type only, so a subclass of one of
        ' these report types falls through. HTML reports have no export case here. DirectCast
        ' throws InvalidCastException if ExportSettings holds another settings type, while Nothing
        ' passes through unchanged.
        Select Case DataContext.Report.GetType()
            Case GetType(MicrosoftExcelReportStructure)
                ExportSettingsCtg_MicrosoftExcelExportSettingsFld.Value = DirectCast(TableElement.ExportSettings, MicrosoftExcelDataTableExportSettingsStructure)
            Case GetType(MicrosoftPowerPointReportStructure)
                ExportSettingsCtg_MicrosoftPowerPointExportSettingsFld.Value = DirectCast(TableElement.ExportSettings, MicrosoftPowerPointDataTableExportSettingsStructure)
            Case GetType(MicrosoftWordReportStructure)
                ExportSettingsCtg_MicrosoftWordExportSettingsFld.Value = DirectCast(TableElement.ExportSettings, MicrosoftWordDataTableExportSettingsStructure)
        End Select
        CellSettingsCtg_SettingsEdt.Value = TableElement.CellSettings

        ' Unlike export settings, exclusion settings also cover HTML reports, so four report types
        ' have an exclusion editor.
        Select Case DataContext.Report.GetType()
            Case GetType(HtmlReportStructure)
                ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Value = DirectCast(TableElement.ExclusionSettings, HtmlReportVisualizationReportElementExclusionSettingsStructure)
            Case GetType(MicrosoftExcelReportStructure)
                ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Value = DirectCast(TableElement.ExclusionSettings, MicrosoftExcelReportVisualizationReportElementExclusionSettingsStructure)
            Case GetType(MicrosoftPowerPointReportStructure)
                ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Value = DirectCast(TableElement.ExclusionSettings, MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsStructure)
            Case GetType(MicrosoftWordReportStructure)
                ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Value = DirectCast(TableElement.ExclusionSettings, MicrosoftWordReportVisualizationReportElementExclusionSettingsStructure)
        End Select
    End Sub


    ''' <summary>
    ''' Writes the editors back into the element. Fields that belong to inactive choices (other
    ''' sources, unselected width or height types, unsupported features) are cleared rather than
    ''' left with their previous values.
    ''' </summary>
    Friend Overrides Sub SaveEntity()

        TableElement.Name = GeneralCtg_NameFld.Value
        TableElement.Code = GeneralCtg_CodeFld.Value
        TableElement.Condition = GeneralCtg_ConditionFld.Value
        TableElement.FailOnFilterException = PreparationActionsCtg_FailOnFilterExceptionFld.Value

        ' Only the fields of the chosen source survive. Example: switching from SqlQuery to
        ' DatasourceObject stores the object and sets SqlQueryDatasource, SqlQuery and both
        ' DAX/DMV fields to Nothing. A source value outside these three cases leaves all six
        ' source fields untouched.
        Select Case ContentCtg_SourceFld.GetValueAs(Of TableReportElementStructure.TableReportElementSource)()
            Case TableReportElementStructure.TableReportElementSource.DatasourceObject
                TableElement.Source = TableReportElementStructure.TableReportElementSource.DatasourceObject
                TableElement.DatasourceObject = ContentCtg_DatasourceObjectFld.Value
                TableElement.SqlQueryDatasource = Nothing
                TableElement.SqlQuery = Nothing
                TableElement.DaxOrDmvQueryDatasource = Nothing
                TableElement.DaxOrDmvQuery = Nothing
            Case TableReportElementStructure.TableReportElementSource.SqlQuery
                TableElement.Source = TableReportElementStructure.TableReportElementSource.SqlQuery
                TableElement.DatasourceObject = Nothing
                TableElement.SqlQueryDatasource = ContentCtg_SqlQueryDatasourceFld.Value
                TableElement.SqlQuery = ContentCtg_SqlQueryFld.Value
                TableElement.DaxOrDmvQueryDatasource = Nothing
                TableElement.DaxOrDmvQuery = Nothing
            Case TableReportElementStructure.TableReportElementSource.DaxOrDmvQuery
                TableElement.Source = TableReportElementStructure.TableReportElementSource.DaxOrDmvQuery
                TableElement.DatasourceObject = Nothing
                TableElement.SqlQueryDatasource = Nothing
                TableElement.SqlQuery = Nothing
                TableElement.DaxOrDmvQueryDatasource = ContentCtg_DaxOrDmvQueryDatasourceFld.Value
                TableElement.DaxOrDmvQuery = ContentCtg_DaxOrDmvQueryFld.Value
        End Select
        TableElement.PostProcessor = ContentCtg_PostProcessorFld.Value
        TableElement.IncludeHeader = ContentCtg_IncludeHeadersFld.Value
        ' Totals are kept only when the predicate holds. Example: with a SQL query source,
        ' CurrentlySupportsGrandTotals returns False, so IncludeTotals is saved as False even if
        ' the checkbox is ticked.
        If CurrentlySupportsGrandTotals() Then
            TableElement.IncludeTotals = ContentCtg_IncludeTotalsFld.Value
        Else
            TableElement.IncludeTotals = False
        End If
        TableElement.IncludeDataRows = ContentCtg_IncludeDataRowsFld.Value
        TableElement.NullValue = ContentCtg_NullValueFld.Value
        TableElement.Transpose = ContentCtg_TransposeFld.Value

        ' The existing TrueChart entry is always removed first and re-added only when supported.
        ' Switching to a source without TrueChart support therefore drops the old parameters
        ' instead of keeping them.
        TableElement.ExtractionParametersCollection.RemoveExtractionParameters(Of TrueChartDataTableExtractionParametersStructure)()
        If CurrentlySupportsTrueChartExtractionParameters() Then
            TableElement.ExtractionParametersCollection.SetExtractionParameters(TrueChartParametersCtg_TrueChartParametersFld.Value)
        End If

        ' The column selector is stored before the Select Case, which then reads it back from the
        ' element to decide whether ColumnNumbers is kept.
        TableElement.ColumnSelector = ColumnsCtg_ColumnSelectorFld.Value
        Select Case TableElement.ColumnSelector
            Case TableReportElementStructure.TableReportElementColumnSelector.AllColumns
                TableElement.ColumnNumbers = Nothing
            Case Else
                TableElement.ColumnNumbers = ColumnsCtg_ColumnNumbersFld.Value
        End Select
        If CurrentlySupportsColumnWidths() Then
            ' CByte converts the editor value to Byte before assignment and throws
            ' OverflowException for values outside 0 to 255.
            TableElement.ColumnWidthType = CByte(ColumnsCtg_ColumnWidthTypeFld.Value)
            ' A width value is kept only for Pixels and Percentage. Example: Automatic or
            ' KeepOriginal saves ColumnWidth as Nothing even if the width field still shows a
            ' number.
            Select Case TableElement.ColumnWidthType
                Case TableReportElementStructure.TableReportElementColumnWidthType.Pixels,
                     TableReportElementStructure.TableReportElementColumnWidthType.Percentage
                    TableElement.ColumnWidth = ColumnsCtg_ColumnWidthFld.Value
                Case Else
                    TableElement.ColumnWidth = Nothing
            End Select
        Else
            ' When widths are unsupported, for example because a chart is being filled, the type
            ' falls back to DoNotSet and the width is cleared, whatever the editors show.
            TableElement.ColumnWidthType = TableReportElementStructure.TableReportElementColumnWidthType.DoNotSet
            TableElement.ColumnWidth = Nothing
        End If

        If CurrentlySupportsRowHeights() Then
            TableElement.RowHeightType = CByte(RowsCtg_RowHeightTypeFld.Value)
            ' Only Pixels keeps a row height. DoNotSet, KeepOriginal and Automatic all save
            ' RowHeight as Nothing.
            Select Case TableElement.RowHeightType
                Case TableReportElementStructure.TableReportElementRowHeightType.Pixels
                    TableElement.RowHeight = RowsCtg_RowHeightFld.Value
                Case Else
                    TableElement.RowHeight = Nothing
            End Select
        Else
            TableElement.RowHeightType = TableReportElementStructure.TableReportElementRowHeightType.DoNotSet
            TableElement.RowHeight = Nothing
        End If

        ' Pivot settings are dropped to Nothing whenever CurrentlySupportsPivoting is False,
        ' including for SQL and DAX/DMV sources.
        If CurrentlySupportsPivoting() Then
            TableElement.PivotSettings = PivotSettingsCtg_PivotSettingsFld.Value
        Else
            TableElement.PivotSettings = Nothing
        End If

        ' Mirrors the export branch of LoadEntity with the same exact-type matching. For HTML
        ' reports no case applies, and ExportSettings keeps its current value.
        Select Case DataContext.Report.GetType()
            Case GetType(MicrosoftExcelReportStructure)
                TableElement.ExportSettings = ExportSettingsCtg_MicrosoftExcelExportSettingsFld.Value
            Case GetType(MicrosoftPowerPointReportStructure)
                TableElement.ExportSettings = ExportSettingsCtg_MicrosoftPowerPointExportSettingsFld.Value
            Case GetType(MicrosoftWordReportStructure)
                TableElement.ExportSettings = ExportSettingsCtg_MicrosoftWordExportSettingsFld.Value
        End Select

        ' Mirrors the exclusion branch of LoadEntity. Each of the four report types writes from
        ' its own editor, and other report types leave ExclusionSettings unchanged.
        Select Case DataContext.Report.GetType()
            Case GetType(HtmlReportStructure)
                TableElement.ExclusionSettings = ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Value
            Case GetType(MicrosoftExcelReportStructure)
                TableElement.ExclusionSettings = ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Value
            Case GetType(MicrosoftPowerPointReportStructure)
                TableElement.ExclusionSettings = ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Value
            Case GetType(MicrosoftWordReportStructure)
                TableElement.ExclusionSettings = ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Value
        End Select
    End Sub


    ''' <summary>
    ''' Hands the name text editor to the base grid.
    ''' </summary>
    Protected Overrides Function GetNameEditor() As TextPropertyGridEditor
        Return GeneralCtg_NameFld
    End Function


    ''' <summary>
    ''' Checks the PowerPoint, Word and Excel export editors in that order, whatever the report
    ''' type, and returns True as soon as one of them holds settings whose insertion mode is
    ''' FillMsoChart. A True here disables totals, TrueChart parameters, column widths, row heights,
    ''' pivoting and styling in the predicates below.
    ''' </summary>
    Private Function CurrentlyFillsMsoChart() As Boolean

        If ExportSettingsCtg_MicrosoftPowerPointExportSettingsFld.Value IsNot Nothing AndAlso
           ExportSettingsCtg_MicrosoftPowerPointExportSettingsFld.Value.InsertionMode = MicrosoftPowerPointPresentationDataTableInsertionMode.FillMsoChart Then
            Return True
        ElseIf ExportSettingsCtg_MicrosoftWordExportSettingsFld.Value IsNot Nothing AndAlso
               ExportSettingsCtg_MicrosoftWordExportSettingsFld.Value.InsertionMode = MicrosoftWordDocumentDataTableInsertionMode.FillMsoChart Then
            Return True
        ElseIf ExportSettingsCtg_MicrosoftExcelExportSettingsFld.Value IsNot Nothing AndAlso
               ExportSettingsCtg_MicrosoftExcelExportSettingsFld.Value.InsertionMode = MicrosoftExcelWorkbookDataTableInsertionMode.FillMsoChart Then
            Return True
        End If

        Return False
    End Function


    ''' <summary>
    ''' Grand totals apply only to a DatasourceObject source that is not filling a chart, has an
    ''' object selected, and whose object type supports ProvidesGrandTotals. SQL and DAX/DMV sources
    ''' always return False.
    ''' </summary>
    Private Function CurrentlySupportsGrandTotals() As Boolean

        Dim qDatasourceObject As DatasourceObjectStructure = Nothing

        Select Case ContentCtg_SourceFld.GetValueAs(Of TableReportElementStructure.TableReportElementSource)()
            Case TableReportElementStructure.TableReportElementSource.DatasourceObject
                ' The object is fetched before the chart check but used only after it, so the
                ' chart check takes precedence over a missing object.
                qDatasourceObject = ContentCtg_DatasourceObjectFld.GetDatasourceObject()
                If CurrentlyFillsMsoChart() Then
                    Return False
                ElseIf qDatasourceObject Is Nothing Then
                    Return False
                Else
                    Return qDatasourceObject.Type.SupportsFeature(DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType.ProvidesGrandTotals)
                End If
            Case Else
                Return False
        End Select
    End Function


    ''' <summary>
    ''' Same gating as grand totals, but the feature tested is SupportsTrueChartSubChartExtraction.
    ''' SaveEntity uses this result to decide whether the TrueChart entry is written back.
    ''' </summary>
    Private Function CurrentlySupportsTrueChartExtractionParameters() As Boolean

        Dim qDatasourceObject As DatasourceObjectStructure = Nothing

        Select Case ContentCtg_SourceFld.GetValueAs(Of TableReportElementStructure.TableReportElementSource)()
            Case TableReportElementStructure.TableReportElementSource.DatasourceObject
                qDatasourceObject = ContentCtg_DatasourceObjectFld.GetDatasourceObject()
                If CurrentlyFillsMsoChart() Then
                    Return False
                ElseIf qDatasourceObject Is Nothing Then
                    Return False
                Else
                    Return qDatasourceObject.Type.SupportsFeature(DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType.SupportsTrueChartSubChartExtraction)
                End If
            Case Else
                Return False
        End Select
    End Function


    ''' <summary>
    ''' The DataContext flag is checked first, so when it is off every source returns False.
    ''' Datasource objects need only an object to be selected, with no feature test, and query
    ''' sources need only that no chart is being filled.
    ''' </summary>
    Private Function CurrentlySupportsColumnWidths() As Boolean

        Dim qDatasourceObject As DatasourceObjectStructure = Nothing

        If Not DataContext.SupportsTableReportElementColumnWidths Then Return False

        Select Case ContentCtg_SourceFld.GetValueAs(Of TableReportElementStructure.TableReportElementSource)()
            Case TableReportElementStructure.TableReportElementSource.DatasourceObject
                qDatasourceObject = ContentCtg_DatasourceObjectFld.GetDatasourceObject()
                If CurrentlyFillsMsoChart() Then
                    Return False
                ElseIf qDatasourceObject Is Nothing Then
                    Return False
                Else
                    Return True
                End If
            Case TableReportElementStructure.TableReportElementSource.SqlQuery,
                 TableReportElementStructure.TableReportElementSource.DaxOrDmvQuery
                If CurrentlyFillsMsoChart() Then
                    Return False
                Else
                    Return True
                End If
            Case Else
                Return False
        End Select
    End Function


    ''' <summary>
    ''' KeepOriginal widths need a DatasourceObject source whose type supports ProvidesColumnWidths.
    ''' Query sources never qualify, so ReloadColumnWidthTypes with pLoadAll False omits that item
    ''' for them.
    ''' </summary>
    Private Function CurrentlySupportsOriginalColumnWidths() As Boolean

        Dim qDatasourceObject As DatasourceObjectStructure = Nothing

        Select Case ContentCtg_SourceFld.GetValueAs(Of TableReportElementStructure.TableReportElementSource)()
            Case TableReportElementStructure.TableReportElementSource.DatasourceObject
                qDatasourceObject = ContentCtg_DatasourceObjectFld.GetDatasourceObject()
                If CurrentlyFillsMsoChart() Then
                    Return False
                ElseIf qDatasourceObject Is Nothing Then
                    Return False
                Else
                    Return qDatasourceObject.Type.SupportsFeature(DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType.ProvidesColumnWidths)
                End If
            Case Else
                Return False
        End Select
    End Function


    ''' <summary>
    ''' The DataContext lock is held through a Using block, so it is released even when Return
    ''' leaves from inside the Select Case. Percentage widths require a template-based report whose
    ''' TemplateBasedReport type is exactly HTML, PowerPoint or Word. Excel and non-template reports
    ''' return False.
    ''' </summary>
    Private Function CurrentlySupportsPercentageColumnWidths() As Boolean

        Using DataContext.CreateLock()
            If TypeOf DataContext.Report Is TemplateBasedReportStructure Then
                Select Case DataContext.TemplateBasedReport.GetType()
                    Case GetType(HtmlReportStructure),
                         GetType(MicrosoftPowerPointReportStructure),
                         GetType(MicrosoftWordReportStructure)
                        Return True
                End Select
            End If
        End Using
        Return False
    End Function


    ''' <summary>
    ''' Row heights follow the DataContext row-height flag first. After that, a DatasourceObject
    ''' source needs only a selected object, with no feature test.
    ''' </summary>
    Private Function CurrentlySupportsRowHeights() As Boolean

        Dim qDatasourceObject As DatasourceObjectStructure = Nothing

        If Not DataContext.SupportsTableReportElementRowHeights Then Return False

        ' Query sources follow the same rule as the column-width logic: allowed unless a chart is
        ' being filled.
        Select Case ContentCtg_SourceFld.GetValueAs(Of TableReportElementStructure.TableReportElementSource)()
            Case TableReportElementStructure.TableReportElementSource.DatasourceObject
                qDatasourceObject = ContentCtg_DatasourceObjectFld.GetDatasourceObject()
                If CurrentlyFillsMsoChart() Then
                    Return False
                ElseIf qDatasourceObject Is Nothing Then
                    Return False
                Else
                    Return True
                End If
            Case TableReportElementStructure.TableReportElementSource.SqlQuery,
                 TableReportElementStructure.TableReportElementSource.DaxOrDmvQuery
                If CurrentlyFillsMsoChart() Then
                    Return False
                Else
                    Return True
                End If
            Case Else
                Return False
        End Select
    End Function


    ''' <summary>
    ''' KeepOriginal row heights need a DatasourceObject source whose type supports
    ''' ProvidesRowHeights. Query sources never qualify.
    ''' </summary>
    Private Function CurrentlySupportsOriginalRowHeights() As Boolean

        Dim qDatasourceObject As DatasourceObjectStructure = Nothing

        Select Case ContentCtg_SourceFld.GetValueAs(Of TableReportElementStructure.TableReportElementSource)()
            Case TableReportElementStructure.TableReportElementSource.DatasourceObject
                qDatasourceObject = ContentCtg_DatasourceObjectFld.GetDatasourceObject()
                If CurrentlyFillsMsoChart() Then
                    Return False
                ElseIf qDatasourceObject Is Nothing Then
                    Return False
                Else
                    Return qDatasourceObject.Type.SupportsFeature(DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType.ProvidesRowHeights)
                End If
            Case Else
                Return False
        End Select
    End Function


    ''' <summary>
    ''' Pivoting requires the DataContext flag, a DatasourceObject source, no chart filling, a
    ''' selected object and an object type that supports AcceptsDataTablePivotSettings.
    ''' </summary>
    Private Function CurrentlySupportsPivoting() As Boolean

        Dim qDatasourceObject As DatasourceObjectStructure = Nothing

        If Not DataContext.SupportsTableReportElementPivoting Then Return False

        Select Case ContentCtg_SourceFld.GetValueAs(Of TableReportElementStructure.TableReportElementSource)()
            Case TableReportElementStructure.TableReportElementSource.DatasourceObject
                qDatasourceObject = ContentCtg_DatasourceObjectFld.GetDatasourceObject()
                If CurrentlyFillsMsoChart() Then
                    Return False
                ElseIf qDatasourceObject Is Nothing Then
                    Return False
                Else
                    Return qDatasourceObject.Type.SupportsFeature(DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings)
                End If
            Case Else
                Return False
        End Select
    End Function


    ''' <summary>
    ''' Returns True only when CurrentlySupportsPivoting already holds and the object type also
    ''' supports AcceptsDataTablePivotExpansionSettings.
    ''' </summary>
    Private Function CurrentlySupportsPivotExpansionSettings() As Boolean

        Dim qDatasourceObject As DatasourceObjectStructure = Nothing

        If Not CurrentlySupportsPivoting() Then Return False
        If Not DataContext.SupportsTableReportElementPivoting Then Return False

        qDatasourceObject = ContentCtg_DatasourceObjectFld.GetDatasourceObject()
        If CurrentlyFillsMsoChart() Then
            Return False
        ElseIf qDatasourceObject Is Nothing Then
            Return False
        Else
            Return qDatasourceObject.Type.SupportsFeature(DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings)
        End If
    End Function


    ''' <summary>
    ''' Like the expansion check, this builds on CurrentlySupportsPivoting and adds the
    ''' SupportsIndentedRowsPivoting feature of the selected object's type.
    ''' </summary>
    Private Function CurrentlySupportsIndentedRowsPivoting() As Boolean

        Dim qDatasourceObject As DatasourceObjectStructure = Nothing

        If Not CurrentlySupportsPivoting() Then Return False
        If Not DataContext.SupportsTableReportElementPivoting Then Return False

        qDatasourceObject = ContentCtg_DatasourceObjectFld.GetDatasourceObject()
        If CurrentlyFillsMsoChart() Then
            Return False
        ElseIf qDatasourceObject Is Nothing Then
            Return False
        Else
            Return qDatasourceObject.Type.SupportsFeature(DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting)
        End If
    End Function


    ''' <summary>
    ''' Styling does not depend on the source. It needs only the DataContext styling flag and that
    ''' no export editor is set to FillMsoChart.
    ''' </summary>
    Private Function CurrentlySupportsStyling() As Boolean

        If Not DataContext.SupportsTableReportElementStyling Then Return False

        If CurrentlyFillsMsoChart() Then Return False

        Return True
    End Function


    ''' <summary>
    ''' A new source changes the result of every source-dependent predicate, so the UI is refreshed.
    ''' UpdateUi runs inside the update context, which the Using block disposes even if UpdateUi
    ''' throws.
    ''' </summary>
    Private Sub ContentCtg_SourceFld_ValueCommitted(pEditor As PropertyGridEditor) Handles ContentCtg_SourceFld.ValueCommitted
        Using CreateUpdateContext()
            UpdateUi()
        End Using
    End Sub


    ''' <summary>
    ''' The selected datasource object decides the feature checks in the predicates, so changing it
    ''' refreshes the UI inside an update context, just like a source change.
    ''' </summary>
    Private Sub ContentCtg_DatasourceObjectFld_ValueCommitted(pEditor As PropertyGridEditor) Handles ContentCtg_DatasourceObjectFld.ValueCommitted
        Using CreateUpdateContext()
            UpdateUi()
        End Using
    End Sub


    ''' <summary>
    ''' The selector decides whether column numbers matter, so the UI is refreshed. UpdateUi is
    ''' called directly here, without an update context.
    ''' </summary>
    Private Sub ColumnsCtg_ColumnSelectorFld_ValueCommitted(pEditor As PropertyGridEditor) Handles ColumnsCtg_ColumnSelectorFld.ValueCommitted

        UpdateUi()
    End Sub


    ''' <summary>
    ''' The chosen width type decides whether the width value is used (Pixels, Percentage), so the
    ''' UI is refreshed after each commit.
    ''' </summary>
    Private Sub ColumnsCtg_ColumnWidthTypeFld_ValueCommitted(pEditor As PropertyGridEditor) Handles ColumnsCtg_ColumnWidthTypeFld.ValueCommitted

        UpdateUi()
    End Sub


    ''' <summary>
    ''' Only Pixels uses a row height value, so a changed height type refreshes the UI.
    ''' </summary>
    Private Sub RowsCtg_RowHeightTypeFld_ValueCommitted(pEditor As PropertyGridEditor) Handles RowsCtg_RowHeightTypeFld.ValueCommitted

        UpdateUi()
    End Sub


    ''' <summary>
    ''' The editor asks through a ByRef flag, and the answer is recomputed from the current state on
    ''' every query.
    ''' </summary>
    Private Sub CellSettingsCtg_SettingsEdt_QueryAllowStyling(ByRef pAllowStyling As Boolean) Handles CellSettingsCtg_SettingsEdt.QueryAllowStyling
        pAllowStyling = CurrentlySupportsStyling()
    End Sub


    ''' <summary>
    ''' A changed insertion mode can switch CurrentlyFillsMsoChart on or off, which changes most
    ''' predicates, so each export editor's commit refreshes the UI.
    ''' </summary>
    Private Sub ExportSettingsCtg_MicrosoftWordExportSettingsFld_ValueCommitted(pEditor As PropertyGridEditor) Handles ExportSettingsCtg_MicrosoftWordExportSettingsFld.ValueCommitted

        UpdateUi()
    End Sub


    Private Sub ExportSettingsCtg_MicrosoftPowerPointExportSettingsFld_ValueCommitted(pEditor As PropertyGridEditor) Handles ExportSettingsCtg_MicrosoftPowerPointExportSettingsFld.ValueCommitted

        UpdateUi()
    End Sub


    Private Sub ExportSettingsCtg_MicrosoftExcelExportSettingsFld_ValueCommitted(pEditor As PropertyGridEditor) Handles ExportSettingsCtg_MicrosoftExcelExportSettingsFld.ValueCommitted

        UpdateUi()
    End Sub

End Class
End Namespace
