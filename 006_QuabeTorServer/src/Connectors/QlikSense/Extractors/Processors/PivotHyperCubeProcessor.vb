Imports System.Drawing
Imports Qlik.Engine

Namespace Connectors.QlikSense.Extractors.Processors
    ''' <summary>Represents a pivot hyper cube processor.</summary>
    Friend Class PivotHyperCubeProcessor
        Inherits HyperCubeProcessor

#Region "Nested Types"
        ''' <summary>Represents options for a pivot hyper cube processor.</summary>
        ''' <remarks>Doesn't apply to hyper cube settings.</remarks>
        Friend Class PivotHyperCubeProcessorOptions

            ''' <summary>Indicates whether dimension expansion settings should be applied.</summary>
            Friend ReadOnly Property ApplyDimensionExpansionSettings As Boolean

            ''' <summary>Indicates whether all left dimensions should be expanded.</summary>
            Friend ReadOnly Property ExpandAllLeftDimensions As Boolean
            ''' <summary>The maximum level to which the left dimensions will be expanded.</summary>
            Friend ReadOnly Property LeftDimensionExpansionLevel As Integer

            ''' <summary>Indicates whether all top dimensions should be expanded.</summary>
            Friend ReadOnly Property ExpandAllTopDimensions As Boolean
            ''' <summary>The maximum level to which the top dimensions will be expanded.</summary>
            Friend ReadOnly Property TopDimensionExpansionLevel As Integer

            ''' <summary>The function that will be used to evaluate any limatations imposed on dimension expansion.</summary>
            Friend ReadOnly Property DimensionExpansionEvaluator As Func(Of Integer, Double, Boolean)

            ''' <summary>The default text color of the table header.</summary>
            Friend ReadOnly Property DefaultHeaderTextColor As Color
            ''' <summary>The default text color of the table body.</summary>
            Friend ReadOnly Property DefaultBodyTextColor As Color

            ''' <summary>Creates a new pivot hyper cube processor options.</summary>
            ''' <remarks>
            ''' Applies the default config settings.
            ''' Doesn't apply dimension expansion settings.
            ''' Doesn't apply any limatations on dimension expansions.
            ''' </remarks>
            Friend Sub New()
                ' The expansion flags stay False and the levels stay 0. They are ignored because
                ' ApplyDimensionExpansionSettings is False, and no evaluator is set.
                Me.ApplyDimensionExpansionSettings = False

                ' Header and body text share the same grey by default.
                Me.DefaultBodyTextColor = Color.FromArgb(89, 89, 89)
                Me.DefaultHeaderTextColor = Color.FromArgb(89, 89, 89)
            End Sub
            ''' <summary>Creates a new pivot hyper cube processor options.</summary>
            ''' <remarks>
            ''' Doesn't apply the default config settings.
            ''' Applies dimension expansion settings.
            ''' </remarks>
            Friend Sub New(pExpandAllLeftDimensions As Boolean, pLeftDimensionExpansionLevel As Integer,
                           pExpandAllTopDimensions As Boolean, pTopDimensionExpansionLevel As Integer,
                           pDimensionExpansionEvaluator As Func(Of Integer, Double, Boolean),
                           pDefaultHeaderTextColor As Color, pDefaultBodyTextColor As Color)
                ' This constructor always turns expansion settings on. An evaluator of Nothing
                ' means no limitation. Otherwise the evaluator receives a dimension index and the
                ' cell's numeric value, and returns True when that cell may be expanded.
                Me.ApplyDimensionExpansionSettings = True
                Me.ExpandAllLeftDimensions = pExpandAllLeftDimensions
                Me.LeftDimensionExpansionLevel = pLeftDimensionExpansionLevel
                Me.ExpandAllTopDimensions = pExpandAllTopDimensions
                Me.TopDimensionExpansionLevel = pTopDimensionExpansionLevel
                Me.DimensionExpansionEvaluator = pDimensionExpansionEvaluator
                Me.DefaultHeaderTextColor = pDefaultHeaderTextColor
                Me.DefaultBodyTextColor = pDefaultBodyTextColor
            End Sub

        End Class

        ''' <summary>Represents a pivot hyper cube configurator.</summary>
        Private Class PivotHyperCubeConfigurator

            ''' <summary>The Qlik Sense pivot object.</summary>
            Private ReadOnly Property QlikSenseObject As Objects.QlikSenseObject = Nothing
            ''' <summary>A collection of configurator dimension entries.</summary>
            Private ReadOnly Property LeftDimensionEntries As New List(Of PivotHyperCubeConfiguratorDimensionEntry)
            ''' <summary>A collection of configurator dimension entries.</summary>
            Private ReadOnly Property TopDimensionEntries As New List(Of PivotHyperCubeConfiguratorDimensionEntry)
            ''' <summary>The function that will be used to evaluate any limatations imposed on dimension expansion.</summary>
            Friend ReadOnly Property DimensionExpansionEvaluator As Func(Of Integer, Double, Boolean) = Nothing

            ''' <summary>Creates a new pivot hyper cube configurator.</summary>
            Friend Sub New(pConnector As QlikSenseAppConnector, pQlikSenseObject As Objects.QlikSenseObject, pHyperCube As Qlik.Engine.HyperCube, pDimensionExpansionEvaluator As Func(Of Integer, Double, Boolean))
                Dim lStructure As PivotHyperCubeStructure = Nothing
                Dim lHandledDimensionIndexes As New List(Of Integer)

                Me.QlikSenseObject = pQlikSenseObject
                Me.DimensionExpansionEvaluator = pDimensionExpansionEvaluator

                ' Everything is expanded first so the fetched page holds every node. The entries
                ' collected from it then carry their full sub node lists, which
                ' GetExpandableDimensions and GetExpandedChildEntryCount read after any collapse
                ' below.
                Me.QlikSenseObject.GenericObject.ExpandLeft("/qHyperCubeDef", 0, 0, True)
                Me.QlikSenseObject.GenericObject.ExpandTop("/qHyperCubeDef", 0, 0, True)
                lStructure = New PivotHyperCubeStructure(pConnector, PivotHyperCubeProcessor.GetPivotHyperCubeData(Me.QlikSenseObject.GenericObject), DirectCast(pHyperCube, Qlik.Sense.Client.Visualizations.VisualizationHyperCube))
                Me.CollectDimensionEntries(lStructure)

                ' With an evaluator, the fully expanded state is replaced. Everything is collapsed
                ' and then re-expanded one level at a time, so an entry's parent is already marked
                ' expanded before the entry's own level is visited. Without an evaluator the
                ' object stays fully expanded and every entry keeps IsExpanded = True.
                If Me.HasDimensionExpansionLimitation() Then
                    Me.CollapseAllLeftDimensions()
                    Me.CollapseAllTopDimensions()
                    If lStructure.LeftHeaderRows.Count > 0 Then
                        For i As Integer = 0 To lStructure.LeftHeaderRows.First.Cells.Count - 1
                            For Each lExpandableLeftDimension As PivotHyperCubeConfiguratorDimensionEntry In Me.GetExpandableLeftDimensions(i)
                                ' For left nodes the engine takes the row position first and the
                                ' dimension index as the column. The top call below swaps the two.
                                Me.QlikSenseObject.GenericObject.ExpandLeft("/qHyperCubeDef", Me.GetCurrentLeftDimensionEntryIndex(lExpandableLeftDimension), lExpandableLeftDimension.DimensionIndex, False)
                                lExpandableLeftDimension.IsExpanded = True
                            Next
                        Next
                    End If
                    For i As Integer = 0 To lStructure.TopHeaderRows.Count - 1
                        For Each lExpandableTopDimension As PivotHyperCubeConfiguratorDimensionEntry In Me.GetExpandableTopDimensions(i)
                            ' Top nodes are addressed with the dimension level as the row and the
                            ' position along the header as the column.
                            Me.QlikSenseObject.GenericObject.ExpandTop("/qHyperCubeDef", lExpandableTopDimension.DimensionIndex, Me.GetCurrentTopDimensionEntryIndex(lExpandableTopDimension), False)
                            lExpandableTopDimension.IsExpanded = True
                        Next
                    Next
                End If
            End Sub

            ''' <summary>Collects all vaild dimension entries.</summary>
            Private Sub CollectDimensionEntries(pStructure As PivotHyperCubeStructure)
                Me.CollectTopDimensionEntries(pStructure)
                Me.CollectLeftDimensionEntries(pStructure)
            End Sub
            ''' <summary>Collects all vaild left dimension entries.</summary>
            Private Sub CollectLeftDimensionEntries(pStructure As PivotHyperCubeStructure)
                Dim lHeaderCell As PivotHyperCubeHeaderCell = Nothing
                Dim lParentHeaderCell As PivotHyperCubeHeaderCell = Nothing
                Dim lParentEntry As PivotHyperCubeConfiguratorDimensionEntry = Nothing
                Dim lCheckedDimensions As New List(Of NxPivotDimensionCell)
                Dim lExpandedDimensionIndex As Integer = Integer.MinValue

                If pStructure.LeftHeaderRows.Count = 0 Then
                    Exit Sub
                End If

                ' Columns form the outer loop, so every entry of column c - 1 is registered before
                ' any cell of column c looks up its parent.
                For lColumnIndex As Integer = 0 To pStructure.LeftHeaderRows.First.Cells.Count - 1
                    'We re-set the index only after all rows have been processed for a certain column.
                    lExpandedDimensionIndex = 0
                    For lRowIndex As Integer = 0 To pStructure.LeftHeaderRows.Count - 1
                        lHeaderCell = pStructure.LeftHeaderRows(lRowIndex).Cells(lColumnIndex)
                        ' Each left header row repeats its ancestors, wrapping the same NxCell in
                        ' a new header cell each time. An NxCell is therefore registered only
                        ' once, on the first row where it appears. Total and pseudo cells are
                        ' never added to this list.
                        If lCheckedDimensions.Contains(lHeaderCell.NxCell) = False Then
                            'We go the the nearest dimension to the left to evaluate, starting from the current cell.
                            If lColumnIndex > 0 Then
                                lParentHeaderCell = Nothing
                                lParentEntry = Nothing
                                ' The parent is the nearest normal cell to the left on the same
                                ' row. Pseudo, total and null cells are skipped over.
                                For lParentColumnIndex As Integer = lColumnIndex - 1 To 0 Step -1
                                    lParentHeaderCell = pStructure.LeftHeaderRows(lRowIndex).Cells(lParentColumnIndex)
                                    If lParentHeaderCell.NxCell.Type = NxDimCellType.NX_DIM_CELL_NORMAL Then
                                        Exit For
                                    Else
                                        lParentHeaderCell = Nothing
                                    End If
                                Next

                                If lParentHeaderCell Is Nothing = False Then
                                    lParentEntry = Nothing
                                    For Each lCollectedDimension As PivotHyperCubeConfiguratorDimensionEntry In Me.LeftDimensionEntries
                                        ' Matched by reference, so the parent must be the very
                                        ' NxCell instance from the same fetched page.
                                        If lCollectedDimension.Cell.NxCell Is lParentHeaderCell.NxCell Then
                                            lParentEntry = lCollectedDimension
                                            Exit For
                                        End If
                                    Next

                                    ' Earlier columns are complete at this point, so a missing
                                    ' entry means the header rows do not match the tree.
                                    If lParentEntry Is Nothing Then
                                        Throw New Exception("The parent dimension cannot be null for a non-root dimension.")
                                    End If
                                End If
                            End If

                            ' The expanded-dimension index counts the positions a cell would take
                            ' along the axis once the evaluator is applied. If an ancestor may not
                            ' be expanded, the cell stays hidden and the decrement cancels the
                            ' increment below, so later cells in the column move up into its
                            ' place. A total cell is checked only against its parent's ancestors,
                            ' not against the parent itself.
                            If Me.HasDimensionExpansionLimitation() AndAlso lColumnIndex > 0 AndAlso lParentEntry Is Nothing = False Then
                                If lHeaderCell.NxCell.Type = NxDimCellType.NX_DIM_CELL_TOTAL Then
                                    For Each lParentParentHeader As PivotHyperCubeConfiguratorDimensionEntry In lParentEntry.GetParents
                                        If Me.CanDimensionBeExpanded(lParentParentHeader.DimensionIndex, lParentParentHeader.Cell.NxCell.Value) = False Then
                                            lExpandedDimensionIndex -= 1 'Otherwise the dimension entry may not be offsetted correctly.
                                            Exit For
                                        End If
                                    Next
                                End If
                                If lHeaderCell.NxCell.Type <> NxDimCellType.NX_DIM_CELL_TOTAL Then
                                    For Each lParentHeader As PivotHyperCubeConfiguratorDimensionEntry In lParentEntry.GetParentsAndSelf
                                        If Me.CanDimensionBeExpanded(lParentHeader.DimensionIndex, lParentHeader.Cell.NxCell.Value) = False Then
                                            lExpandedDimensionIndex -= 1 'Otherwise the dimension entry may not be offsetted correctly.
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If

                            ' The index advances for every first-seen cell, including totals and
                            ' pseudo cells that get no entry, because they still take a position.
                            ' The stored collapsed index is the value before this increment.
                            lExpandedDimensionIndex += 1
                            ' Null cells are registered on the left so rows for missing values are
                            ' still counted. The top axis registers only normal cells.
                            If lHeaderCell.NxCell.Type = NxDimCellType.NX_DIM_CELL_NORMAL OrElse lHeaderCell.NxCell.Type = NxDimCellType.NX_DIM_CELL_NULL Then
                                Me.LeftDimensionEntries.Add(New PivotHyperCubeConfiguratorDimensionEntry(lParentEntry, lHeaderCell, lColumnIndex, lExpandedDimensionIndex - 1))
                                lCheckedDimensions.Add(lHeaderCell.NxCell)
                            End If
                        End If
                    Next
                Next
            End Sub
            ''' <summary>Collects all vaild top dimension entries.</summary>
            Private Sub CollectTopDimensionEntries(pStructure As PivotHyperCubeStructure)
                Dim lHeaderCell As PivotHyperCubeHeaderCell = Nothing
                Dim lParentHeaderCell As PivotHyperCubeHeaderCell = Nothing
                Dim lParentEntry As PivotHyperCubeConfiguratorDimensionEntry = Nothing
                Dim lCheckedDimensions As New List(Of NxPivotDimensionCell)
                Dim lExpandedDimensionIndex As Integer = Integer.MinValue

                ' Mirrors the left collection with rows and columns swapped. Rows form the outer
                ' loop, so parents in the row above exist before children look them up.
                For lRowIndex As Integer = 0 To pStructure.TopHeaderRows.Count - 1
                    'We re-set the index only after all rows have been processed for a certain column.
                    lExpandedDimensionIndex = 0
                    For lColumnIndex As Integer = 0 To pStructure.TopHeaderRows(lRowIndex).Cells.Count - 1
                        lHeaderCell = pStructure.TopHeaderRows(lRowIndex).Cells(lColumnIndex)
                        ' A top cell is repeated across every column it spans, so the same NxCell
                        ' appears several times in a row and is registered only once.
                        If lCheckedDimensions.Contains(lHeaderCell.NxCell) = False Then
                            'We go the the nearest dimension to the top of the current cell.
                            If lRowIndex > 0 Then
                                lParentHeaderCell = Nothing
                                lParentEntry = Nothing
                                For lParentRowIndex As Integer = lRowIndex - 1 To 0 Step -1
                                    lParentHeaderCell = pStructure.TopHeaderRows(lParentRowIndex).Cells(lColumnIndex)
                                    If lParentHeaderCell.NxCell.Type = NxDimCellType.NX_DIM_CELL_NORMAL Then
                                        Exit For
                                    Else
                                        lParentHeaderCell = Nothing
                                    End If
                                Next

                                If lParentHeaderCell Is Nothing = False Then
                                    lParentEntry = Nothing
                                    For Each lCollectedDimension As PivotHyperCubeConfiguratorDimensionEntry In Me.TopDimensionEntries
                                        If lCollectedDimension.Cell.NxCell Is lParentHeaderCell.NxCell Then
                                            lParentEntry = lCollectedDimension
                                            Exit For
                                        End If
                                    Next

                                    If lParentEntry Is Nothing Then
                                        Throw New Exception("The parent dimension cannot be null for a non-root dimension.")
                                    End If
                                End If
                            End If

                            ' As on the left side, this block is skipped when no parent entry was
                            ' found.
                            If Me.HasDimensionExpansionLimitation() AndAlso lRowIndex > 0 AndAlso lParentEntry Is Nothing = False Then
                                If lHeaderCell.NxCell.Type = NxDimCellType.NX_DIM_CELL_TOTAL Then
                                    For Each lParentParentHeader As PivotHyperCubeConfiguratorDimensionEntry In lParentEntry.GetParents
                                        If Me.CanDimensionBeExpanded(lParentParentHeader.DimensionIndex, lParentParentHeader.Cell.NxCell.Value) = False Then
                                            lExpandedDimensionIndex -= 1 'Otherwise the dimension entry may not be offsetted correctly.
                                            Exit For
                                        End If
                                    Next
                                End If
                                If lHeaderCell.NxCell.Type <> NxDimCellType.NX_DIM_CELL_TOTAL Then
                                    For Each lParentHeader As PivotHyperCubeConfiguratorDimensionEntry In lParentEntry.GetParentsAndSelf
                                        If Me.CanDimensionBeExpanded(lParentHeader.DimensionIndex, lParentHeader.Cell.NxCell.Value) = False Then
                                            lExpandedDimensionIndex -= 1 'Otherwise the dimension entry may not be offsetted correctly.
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If

                            lExpandedDimensionIndex += 1
                            If lHeaderCell.NxCell.Type = NxDimCellType.NX_DIM_CELL_NORMAL Then
                                Me.TopDimensionEntries.Add(New PivotHyperCubeConfiguratorDimensionEntry(lParentEntry, lHeaderCell, lRowIndex, lExpandedDimensionIndex - 1))
                                lCheckedDimensions.Add(lHeaderCell.NxCell)
                            End If
                        End If
                    Next
                Next
            End Sub

            ''' <summary>Configures the pivot object to show the top and left dimensions to the indicated level.</summary>
            Friend Sub ConfigureDimensionExpansions(pExpandAllLeftDimensions As Boolean, pLeftDimensionExpansionLevel As Integer, pExpandAllTopDimensions As Boolean, pTopDimensionExpansionLevel As Integer)
                ' When all dimensions of an axis are to be expanded, nothing is changed here. The
                ' state set up by the constructor stays: fully expanded without an evaluator, or
                ' expanded as far as the evaluator allows.
                If pExpandAllLeftDimensions = False Then
                    Me.CollapseAllLeftDimensions()
                    ' A level of 0 leaves the axis fully collapsed. A level of 2 expands
                    ' dimensions 0 and 1, so three levels are shown. Levels go in order because an
                    ' entry only becomes expandable once its parent is marked expanded.
                    For i As Integer = 0 To pLeftDimensionExpansionLevel - 1
                        Me.ExpandLeftDimension(i)
                    Next
                End If
                If pExpandAllTopDimensions = False Then
                    Me.CollapseAllTopDimensions()
                    For i As Integer = 0 To pTopDimensionExpansionLevel - 1
                        Me.ExpandTopDimension(i)
                    Next
                End If
            End Sub

            ''' <summary>Indicates whether a dimension expansion limatation has been imposed or not.</summary>
            Private Function HasDimensionExpansionLimitation() As Boolean
                If Me.DimensionExpansionEvaluator Is Nothing Then
                    Return False
                Else
                    Return True
                End If
            End Function
            ''' <summary>Indicates whether a dimension can be expanded or not based on the dimension expansion evaluator.</summary>
            Private Function CanDimensionBeExpanded(pDimensionIndex As Integer, pValue As Double) As Boolean
                ' A null evaluator means no limitation, so every dimension may be expanded.
                If Me.HasDimensionExpansionLimitation() = False Then
                    Return True
                Else
                    Return Me.DimensionExpansionEvaluator.Invoke(pDimensionIndex, pValue)
                End If
            End Function
            ''' <summary>Gets all the expandable dimensions with the given dimension index.</summary>
            Private Function GetExpandableDimensions(pDimensionIndex As Integer,
                pEntries As IEnumerable(Of PivotHyperCubeConfiguratorDimensionEntry)) As IEnumerable(Of PivotHyperCubeConfiguratorDimensionEntry)
                Dim lResults As New List(Of PivotHyperCubeConfiguratorDimensionEntry)

                For Each lEntry As PivotHyperCubeConfiguratorDimensionEntry In pEntries
                    ' An entry is expandable only when all of these hold: it is still collapsed,
                    ' it sits at the requested level, its parent is expanded or it has none, it
                    ' had children in the fully expanded page, and it passes the evaluator if one
                    ' is set.
                    If lEntry.IsExpanded = False AndAlso lEntry.DimensionIndex = pDimensionIndex AndAlso
                    (lEntry.Parent Is Nothing OrElse lEntry.Parent.IsExpanded = True) AndAlso
                    lEntry.Cell.NxCell.SubNodes.Count <> 0 AndAlso
                    (Me.DimensionExpansionEvaluator Is Nothing OrElse Me.DimensionExpansionEvaluator.Invoke(lEntry.DimensionIndex, lEntry.Cell.NxCell.Value) = True) Then
                        lResults.Add(lEntry)
                    End If
                Next

                Return lResults
            End Function
            ''' <summary>Gets all the expandable left dimensions with the given dimension index.</summary>
            Private Function GetExpandableLeftDimensions(pDimensionIndex As Integer) As IEnumerable(Of PivotHyperCubeConfiguratorDimensionEntry)
                Return Me.GetExpandableDimensions(pDimensionIndex, Me.LeftDimensionEntries)
            End Function
            ''' <summary>Gets all the expandable top dimensions with the given dimension index.</summary>
            Private Function GetExpandableTopDimensions(pDimensionIndex As Integer) As IEnumerable(Of PivotHyperCubeConfiguratorDimensionEntry)
                Return Me.GetExpandableDimensions(pDimensionIndex, Me.TopDimensionEntries)
            End Function
            ''' <summary>Gets all the expanded dimensions with the given dimension index.</summary>
            Private Function GetExpandedDimensions(pDimensionIndex As Integer,
                pEntries As IEnumerable(Of PivotHyperCubeConfiguratorDimensionEntry)) As IEnumerable(Of PivotHyperCubeConfiguratorDimensionEntry)
                Dim lResults As New List(Of PivotHyperCubeConfiguratorDimensionEntry)

                For Each lEntry As PivotHyperCubeConfiguratorDimensionEntry In pEntries
                    If lEntry.IsExpanded = True AndAlso lEntry.DimensionIndex = pDimensionIndex Then
                        lResults.Add(lEntry)
                    End If
                Next

                Return lResults
            End Function
            ''' <summary>Gets all the expanded left dimensions with the given dimension index.</summary>
            Private Function GetExpandedLeftDimensions(pDimensionIndex As Integer) As IEnumerable(Of PivotHyperCubeConfiguratorDimensionEntry)
                Return Me.GetExpandedDimensions(pDimensionIndex, Me.LeftDimensionEntries)
            End Function
            ''' <summary>Gets all the expanded top dimensions with the given dimension index.</summary>
            Private Function GetExpandedTopDimensions(pDimensionIndex As Integer) As IEnumerable(Of PivotHyperCubeConfiguratorDimensionEntry)
                Return Me.GetExpandedDimensions(pDimensionIndex, Me.TopDimensionEntries)
            End Function
            ''' <summary>Gets the index from which the given dimension entry can be expanded.</summary>
            Private Function GetCurrentDimensionEntryIndex(pEntry As PivotHyperCubeConfiguratorDimensionEntry,
                                                            pEntries As IEnumerable(Of PivotHyperCubeConfiguratorDimensionEntry)) As Integer
                ' The engine addresses a node by its current position, and that position moves as
                ' earlier nodes are expanded. Start from the position the entry held when
                ' everything was collapsed. Then add the child count of each already expanded
                ' entry of the same dimension index whose collapsed index is lower. For example,
                ' collapsed index 4, with earlier expanded entries adding 3 and 1, gives 8.
                Dim lResult As Integer = pEntry.CollapsedEntryIndex

                For Each lAlreadyExpandedEntry As PivotHyperCubeConfiguratorDimensionEntry In Me.GetExpandedDimensions(pEntry.DimensionIndex, pEntries)
                    'The index has to be offset only if the other entry has been expanded before.
                    If lAlreadyExpandedEntry.CollapsedEntryIndex < pEntry.CollapsedEntryIndex Then
                        lResult += lAlreadyExpandedEntry.GetExpandedChildEntryCount
                    End If
                Next

                Return lResult
            End Function
            ''' <summary>Gets the index from which the given dimension entry can be expanded.</summary>
            Private Function GetCurrentLeftDimensionEntryIndex(pEntry As PivotHyperCubeConfiguratorDimensionEntry) As Integer
                Return Me.GetCurrentDimensionEntryIndex(pEntry, Me.LeftDimensionEntries)
            End Function
            ''' <summary>Gets the index from which the given dimension entry can be expanded.</summary>
            Private Function GetCurrentTopDimensionEntryIndex(pEntry As PivotHyperCubeConfiguratorDimensionEntry) As Integer
                Return Me.GetCurrentDimensionEntryIndex(pEntry, Me.TopDimensionEntries)
            End Function

            ''' <summary>Collapses all left dimensions.</summary>
            Private Sub CollapseAllLeftDimensions()
                Me.QlikSenseObject.GenericObject.CollapseLeft("/qHyperCubeDef", 0, 0, True)
                For Each lLeftDimensionEntry As PivotHyperCubeConfiguratorDimensionEntry In Me.LeftDimensionEntries
                    lLeftDimensionEntry.IsExpanded = False
                Next
            End Sub
            ''' <summary>Collapses all top dimensions.</summary>
            Private Sub CollapseAllTopDimensions()
                Me.QlikSenseObject.GenericObject.CollapseTop("/qHyperCubeDef", 0, 0, True)
                For Each lTopDimensionEntry As PivotHyperCubeConfiguratorDimensionEntry In Me.TopDimensionEntries
                    lTopDimensionEntry.IsExpanded = False
                Next
            End Sub

            ''' <summary>Expands a left dimension to the indicated level.</summary>
            Private Sub ExpandLeftDimension(pDimensionIndex As Integer)
                Dim lNextEntryToExpand As PivotHyperCubeConfiguratorDimensionEntry = Nothing
                Dim lCurrentPageIndex As Integer = Integer.MinValue

                Do
                    ' Each pass takes the first entry that is still expandable and recomputes its
                    ' position, because every expansion shifts the positions of later entries.
                    lNextEntryToExpand = Me.GetExpandableLeftDimensions(pDimensionIndex).FirstOrDefault
                    If lNextEntryToExpand Is Nothing Then
                        Exit Do
                    Else
                        lCurrentPageIndex = Me.GetCurrentLeftDimensionEntryIndex(lNextEntryToExpand)

                        Me.QlikSenseObject.GenericObject.ExpandLeft("/qHyperCubeDef", lCurrentPageIndex, pDimensionIndex, False)

                        'We need to mark all similar entries as expanded, otherwise the loop will never end
                        For Each lEntry As PivotHyperCubeConfiguratorDimensionEntry In Me.GetExpandableLeftDimensions(pDimensionIndex)
                            ' The chosen entry always matches its own text, so each pass marks at
                            ' least one entry and the loop ends. Other expandable entries at this
                            ' level with the same text are marked too, without an engine call of
                            ' their own.
                            If lEntry.Cell.NxCell.Text = lNextEntryToExpand.Cell.NxCell.Text Then
                                lEntry.IsExpanded = True
                            End If
                        Next
                    End If
                Loop
            End Sub
            ''' <summary>Expands a top dimension to the indicated level.</summary>
            Private Sub ExpandTopDimension(pDimensionIndex As Integer)
                Dim lNextEntryToExpand As PivotHyperCubeConfiguratorDimensionEntry = Nothing
                Dim lCurrentPageIndex As Integer = Integer.MinValue

                Do
                    lNextEntryToExpand = Me.GetExpandableTopDimensions(pDimensionIndex).FirstOrDefault
                    If lNextEntryToExpand Is Nothing Then
                        Exit Do
                    Else
                        lCurrentPageIndex = Me.GetCurrentTopDimensionEntryIndex(lNextEntryToExpand)

                        ' Dimension index first, then position, as in the constructor.
                        Me.QlikSenseObject.GenericObject.ExpandTop("/qHyperCubeDef", pDimensionIndex, lCurrentPageIndex, False)

                        'We need to mark all similar entries as expanded, otherwise the loop will never end
                        For Each lEntry As PivotHyperCubeConfiguratorDimensionEntry In Me.GetExpandableTopDimensions(pDimensionIndex)
                            ' Same marking rule as on the left: at least the chosen entry is
                            ' marked on each pass.
                            If lEntry.Cell.NxCell.Text = lNextEntryToExpand.Cell.NxCell.Text Then
                                lEntry.IsExpanded = True
                            End If
                        Next
                    End If
                Loop
            End Sub

        End Class
        ''' <summary>Represents a pivot hyper cube configurator dimension entry.</summary>
        Private Class PivotHyperCubeConfiguratorDimensionEntry

            ''' <summary>The parent dimension entry.</summary>
            Friend ReadOnly Property Parent As PivotHyperCubeConfiguratorDimensionEntry

            ''' <summary>The current header cell.</summary>
            Friend ReadOnly Property Cell As PivotHyperCubeHeaderCell

            ''' <summary>The index of the dimension.</summary>
            Friend ReadOnly Property DimensionIndex As Integer

            ''' <summary>The index of the dimension as it would have appeared on the horizontal axis or vertical axis when created.</summary>
            Friend ReadOnly Property CollapsedEntryIndex As Integer

            ''' <summary>Indicated whether the current cell has been expanded.</summary>
            Friend Property IsExpanded As Boolean = True

            ''' <summary>Creates a new pivot hyper cube configurator dimension entry.</summary>
            Friend Sub New(pParent As PivotHyperCubeConfiguratorDimensionEntry, pCell As PivotHyperCubeHeaderCell, pDimensionIndex As Integer, pCollapsedEntryIndex As Integer)
                ' Entries start as expanded because they are collected while the whole object is
                ' expanded.
                Me.Parent = pParent
                Me.Cell = pCell
                Me.DimensionIndex = pDimensionIndex
                Me.CollapsedEntryIndex = pCollapsedEntryIndex
            End Sub

            ''' <summary>Gets all parent entries.</summary>
            Friend Function GetParents() As IEnumerable(Of PivotHyperCubeConfiguratorDimensionEntry)
                ' Returns the nearest parent first and the root last. A root entry gives an empty
                ' list.
                Dim lCurrentParent As PivotHyperCubeConfiguratorDimensionEntry = Me.Parent
                Dim lParents As New List(Of PivotHyperCubeConfiguratorDimensionEntry)

                Do
                    If lCurrentParent Is Nothing Then
                        Exit Do
                    Else
                        lParents.Add(lCurrentParent)
                        lCurrentParent = lCurrentParent.Parent
                    End If
                Loop

                Return lParents
            End Function
            ''' <summary>Gets all parent entries including the current instance.</summary>
            Friend Function GetParentsAndSelf() As IEnumerable(Of PivotHyperCubeConfiguratorDimensionEntry)
                ' Self comes first, so the evaluator is tried on the entry before its ancestors.
                Dim lResults As New List(Of PivotHyperCubeConfiguratorDimensionEntry) From {Me}
                lResults.AddRange(Me.GetParents)

                Return lResults
            End Function
            ''' <summary>Gets the number of expanded dimenions below the given dimension entry.</summary>
            Friend Function GetExpandedChildEntryCount() As Integer
                Dim lCount As Integer = 0

                For Each lSubPivotDimensionCell As NxPivotDimensionCell In Me.Cell.NxCell.SubNodes
                    Select Case lSubPivotDimensionCell.Type
                        Case NxDimCellType.NX_DIM_CELL_NULL
                            lCount += 1
                        Case NxDimCellType.NX_DIM_CELL_NORMAL
                            lCount += 1
                        Case NxDimCellType.NX_DIM_CELL_PSEUDO
                            For Each lSubSubPivotDimensionCell As NxPivotDimensionCell In lSubPivotDimensionCell.SubNodes
                                Select Case lSubSubPivotDimensionCell.Type
                                    Case NxDimCellType.NX_DIM_CELL_NORMAL
                                        lCount += 1
                                End Select
                            Next
                        Case NxDimCellType.NX_DIM_CELL_TOTAL
                            lCount += 1
                    End Select
                Next

                ' Returns one less than the child count because the entry already takes one row or
                ' column while collapsed, and expanding it only adds the remaining positions.
                ' Pseudo children are counted through their normal children. For example, three
                ' normal children and one total give 4 - 1 = 3 added positions. An entry with no
                ' sub nodes gives -1.
                Return lCount - 1
            End Function

        End Class
        ''' <summary>Represents a pivot hyper cube structure.</summary>
        Private Class PivotHyperCubeStructure

            ''' <summary>A list of header rows that are positioned to the left of the data rows.</summary>
            Friend ReadOnly Property LeftHeaderRows As New List(Of PivotHyperCubeRow)
            ''' <summary>The number of columns for the left headers.</summary>
            Friend ReadOnly Property LeftHeaderColumnCount As Integer = Integer.MinValue
            ''' <summary>A list of header rows that are positioned above the data rows.</summary>
            Friend ReadOnly Property TopHeaderRows As New List(Of PivotHyperCubeRow)
            ''' <summary>The number of columns for the top headers.</summary>
            Friend ReadOnly Property TopHeaderColumnCount As Integer = Integer.MinValue
            ''' <summary>A list of data rows.</summary>
            Friend ReadOnly Property DataRows As New List(Of PivotHyperCubeRow)

            ''' <summary>The index of the first data row.</summary>
            Friend ReadOnly Property FirstDataRowIndex As Integer
                Get
                    ' Data rows start right below the top header rows, so this is 0 when there are
                    ' no top headers.
                    Return Me.TopHeaderRows.Count
                End Get
            End Property
            ''' <summary>The index of the first data column.</summary>
            Friend ReadOnly Property FirstDataColumnIndex As Integer
                Get
                    Return Me.LeftHeaderColumnCount
                End Get
            End Property

            ''' <summary>The default number formatting info from which everything will be inherited from.</summary>
            Private ReadOnly Property DefaultNumberFormattingInfo As Data.NumberFormattingInfo = Nothing
            ''' <summary>A collectin of hyper cube dimensions drawn at the top which will be used to populate the left headers as necessary.</summary>
            Private ReadOnly Property TopDimensions As Qlik.Sense.Client.Visualizations.HyperCubeDimensionq() = Nothing
            ''' <summary>A collectin of hyper cube dimensions drawn at the left which will be used to populate the top headers as necessary.</summary>
            Private ReadOnly Property LeftDimensions As Qlik.Sense.Client.Visualizations.HyperCubeDimensionq() = Nothing

            ''' <summary>As the pivot object may contain the measures either be as a fixed column or row among the dimension values, this property indicates in which orientation the measures are present.</summary>
            Friend ReadOnly Property MeasureLocation As PivotHyperCubeMeasureLocation = PivotHyperCubeMeasureLocation.Irrelevant
            ''' <summary>Contains the index of the row (for top measures) or the column (for left measures). It is used to easily point to a the row or column where all cells will represent a measure value. If the measure is irrelevant, returns Integer.MinValue.</summary>
            Friend ReadOnly Property MeasureRowOrColumnIndex As Integer = Integer.MinValue

            ''' <summary>Creates a new pivot hyper cube structure.</summary>
            Friend Sub New(pAppConnector As QlikSenseAppConnector, pData As NxPivotPage, pHyperCube As Qlik.Sense.Client.Visualizations.VisualizationHyperCube)
                Dim lUnexpandedTopDimensions As New List(Of Qlik.Sense.Client.Visualizations.HyperCubeDimensionq)
                Dim lUnexpandedLeftDimensions As New List(Of Qlik.Sense.Client.Visualizations.HyperCubeDimensionq)
                Dim lCorrectTopDimensions As New List(Of Qlik.Sense.Client.Visualizations.HyperCubeDimensionq)
                Dim lNoOfLeftDimensions As Integer = 0

                'Preparer
                Me.DefaultNumberFormattingInfo = pAppConnector.GetEffectiveNumberFormattingInfo
                ' The measure position is found first because it decides how many of the declared
                ' left dimensions are real dimensions.
                EvaluateMeasurePosition(pData, Me.MeasureLocation, Me.MeasureRowOrColumnIndex)
                ' Dimensions with an error are dropped. Later positions refer to this filtered
                ' list, not to the hyper cube's own indexes.
                For Each lInfo As Qlik.Sense.Client.Visualizations.HyperCubeDimensionq In pHyperCube.DimensionInfo
                    If lInfo.Error Is Nothing Then lUnexpandedTopDimensions.Add(lInfo)
                Next
                lNoOfLeftDimensions = pHyperCube.NoOfLeftDims
                ' NoOfLeftDims includes the measure column when measures sit on the left, so one
                ' is taken off. For example, 3 with left measures leaves 2 left dimensions.
                If Me.MeasureLocation = PivotHyperCubeMeasureLocation.Left Then lNoOfLeftDimensions -= 1

                ' The first N filtered dimensions go to the left; the rest go to the top.
                For i As Integer = 0 To lNoOfLeftDimensions - 1
                    lUnexpandedLeftDimensions.Add(lUnexpandedTopDimensions(i))
                Next

                For i As Integer = lNoOfLeftDimensions To lUnexpandedTopDimensions.Count - 1
                    lCorrectTopDimensions.Add(lUnexpandedTopDimensions(i))
                Next

                'Map the dimensions based on their normal orientation, just in case, though there shouldn't be any expanded dimensions here.
                Me.TopDimensions = lCorrectTopDimensions.ToArray
                Me.LeftDimensions = lUnexpandedLeftDimensions.ToArray

                ' Header rows must exist before data rows, because measure assignment reads the
                ' measure row or column of the headers.
                Me.CollectHeaderRows(pData)
                Me.CollectDataRows(pData, pHyperCube.MeasureInfo)

                ' The counts come from the first row, assuming every row has the same length. Each
                ' is 0 when that side has no headers.
                Me.LeftHeaderColumnCount = If(Me.LeftHeaderRows.Count = 0, 0, Me.LeftHeaderRows.First.Cells.Count)
                Me.TopHeaderColumnCount = If(Me.TopHeaderRows.Count = 0, 0, Me.TopHeaderRows.First.Cells.Count)
            End Sub

            ''' <summary>Collects all header rows.</summary>
            Private Sub CollectHeaderRows(pData As NxPivotPage)
                Me.CollectLeftHeaderRows(pData)
                Me.CollectTopHeaderRows(pData)
            End Sub
            ''' <summary>Collects all left header rows.</summary>
            Private Sub CollectLeftHeaderRows(pData As NxPivotPage)
                Dim lParentCells As New Stack(Of NxPivotDimensionCell)

                For Each lLeftDimension As NxPivotDimensionCell In pData.Left
                    Me.CollectLeftHeaderRows(lLeftDimension, lParentCells)
                Next
            End Sub
            ''' <summary>Collects all left header rows.</summary>
            Private Sub CollectLeftHeaderRows(pCell As NxPivotDimensionCell, pParentCells As Stack(Of NxPivotDimensionCell))
                Dim lRow As PivotHyperCubeRow = Nothing

                ' There is one row per leaf, and every ancestor is repeated on each leaf row. A
                ' parent spanning three leaves appears in three rows, each time as a new header
                ' cell around the same NxCell.
                If pCell.SubNodes.Count = 0 Then
                    'The cell is a leaf; a left header row has been detected.
                    lRow = New PivotHyperCubeRow

                    ' A Stack enumerates from the most recent push, so reversing it lists the root
                    ' first.
                    For Each lParentCell As NxPivotDimensionCell In pParentCells.Reverse
                        lRow.Cells.Add(New PivotHyperCubeHeaderCell(lParentCell, Me.GetLeftDimension(lParentCell, pParentCells)))
                    Next
                    lRow.Cells.Add(New PivotHyperCubeHeaderCell(pCell, Me.GetLeftDimension(pCell, pParentCells)))
                    Me.LeftHeaderRows.Add(lRow)
                Else
                    'The cell is a node; going deeper.
                    pParentCells.Push(pCell)
                    For Each lChildCell As NxPivotDimensionCell In pCell.SubNodes
                        Me.CollectLeftHeaderRows(lChildCell, pParentCells)
                    Next
                    ' Popped after the children, so siblings see only their own ancestors.
                    pParentCells.Pop()
                End If
            End Sub
            ''' <summary>Collects all top header rows.</summary>
            Private Sub CollectTopHeaderRows(pData As NxPivotPage)
                Dim lIsFirstCell As Boolean = False
                Dim lParentCells As New Stack(Of NxPivotDimensionCell)

                ' The first root counts as a first child, so nothing is repeated before any cell
                ' exists.
                lIsFirstCell = True
                For Each lTopDimensionChildPivotCell As NxPivotDimensionCell In pData.Top
                    Me.CollectTopHeaderRows(lTopDimensionChildPivotCell, lParentCells, 0, lIsFirstCell)
                    lIsFirstCell = False
                Next
            End Sub
            ''' <summary>Collects all top header rows.</summary>
            Private Sub CollectTopHeaderRows(pCell As NxPivotDimensionCell, pParentCells As Stack(Of NxPivotDimensionCell), pLevel As Integer, pIsFirstChild As Boolean)
                Dim lIsFirst As Boolean = False

                ' A row is created when its level is first reached. The walk is depth-first, so
                ' level n always exists before level n + 1.
                If Me.TopHeaderRows.Count < pLevel + 1 Then
                    Me.TopHeaderRows.Add(New PivotHyperCubeRow)
                End If

                'Add the 'reserved' columns that were generated by a previous dimension siblings
                If pIsFirstChild = False Then
                    ' Every child after a node's first repeats the last cell of each row above, as
                    ' the same object. Each top row therefore ends with one cell per leaf column.
                    ' For example, root A with children x and y gives row 0 = [A, A] and row 1 =
                    ' [x, y].
                    For i As Integer = 0 To pLevel - 1
                        With Me.TopHeaderRows(i)
                            .Cells.Add(.Cells.Last)
                        End With
                    Next
                End If

                'Add the current cell
                Me.TopHeaderRows(pLevel).Cells.Add(New PivotHyperCubeHeaderCell(pCell, Me.GetTopDimension(pCell, pParentCells)))
                lIsFirst = True

                ' The current cell is pushed only after it has been added, so it is never in the
                ' stack when its own dimension is looked up.
                pParentCells.Push(pCell)
                For Each lChildPivotCell As NxPivotDimensionCell In pCell.SubNodes
                    Me.CollectTopHeaderRows(lChildPivotCell, pParentCells, pLevel + 1, lIsFirst)
                    lIsFirst = False
                Next
                pParentCells.Pop()
            End Sub

            ''' <summary>Gets the left dimension for the given cell and its parents.</summary>
            Private Function GetLeftDimension(pCell As NxPivotDimensionCell, pParentCells As Stack(Of NxPivotDimensionCell)) As Qlik.Sense.Client.Visualizations.HyperCubeDimensionq
                Return Me.GetDimension(pCell, pParentCells, Me.LeftDimensions)
            End Function
            ''' <summary>Gets the top dimension for the given cell and its parents.</summary>
            Private Function GetTopDimension(pCell As NxPivotDimensionCell, pParentCells As Stack(Of NxPivotDimensionCell)) As Qlik.Sense.Client.Visualizations.HyperCubeDimensionq
                Return Me.GetDimension(pCell, pParentCells, Me.TopDimensions)
            End Function
            ''' <summary>Gets the dimension for the given cell and its parents.</summary>
            ''' <param name="pDimensions">The dimensions that will be used to identify the calculated dimension in the hyper cube.</param>
            Private Function GetDimension(pCell As NxPivotDimensionCell,
                                          pParentCells As Stack(Of NxPivotDimensionCell),
                                          pDimensions As IEnumerable(Of Qlik.Sense.Client.Visualizations.HyperCubeDimensionq)) As Qlik.Sense.Client.Visualizations.HyperCubeDimensionq
                Dim lInverseParentCells As IEnumerable(Of NxPivotDimensionCell) = Nothing
                Dim lParentCellIndex As Integer = Integer.MinValue
                Dim lDimensionCount As Integer = Integer.MinValue

                'Inverse the parent cell so index 0 could reference its leftmost (top instead of left for topdimensions) root.
                lInverseParentCells = pParentCells.Reverse

                'Get the index of the first child of the direct parent (top instead of left for topdimensions).
                lParentCellIndex = 0
                ' If the cell is in the stack, counting starts just after it; otherwise the whole
                ' stack is counted. Only normal cells count. For a top cell this is the number of
                ' normal ancestors. For example, a cell under a normal parent and then a pseudo
                ' cell maps to pDimensions(1).
                If pParentCells.Contains(pCell) = True Then
                    For lIndex As Integer = 0 To lInverseParentCells.Count - 1
                        If lInverseParentCells(lIndex) Is pCell Then
                            lParentCellIndex = lIndex + 1
                            Exit For
                        End If
                    Next
                End If

                'Get the number of non-measure dimensions to the right of the cell, including the cell.
                'This will greatly help with dimensions, where several measures are present, and subsequent measure
                'cells are horizontally aligned with the previous ones, in which case, subsequent calls wouldn't
                'know that the dimension has already been used. By using the non-measure dimension count we know
                'which order of dimension will apply to a given measure.
                lDimensionCount = 0
                For lIndex As Integer = lParentCellIndex To lInverseParentCells.Count - 1
                    If lInverseParentCells(lIndex).Type = NxDimCellType.NX_DIM_CELL_NORMAL Then
                        lDimensionCount += 1
                    End If
                Next

                Return pDimensions(lDimensionCount)
            End Function

            ''' <summary>Collects all data rows.</summary>
            Private Sub CollectDataRows(pData As NxPivotPage, pMeasures As IEnumerable(Of Qlik.Sense.Client.Visualizations.HyperCubeMeasureq))
                Dim lPivotMeasureByHyperCubeMeasure As New Dictionary(Of Qlik.Sense.Client.Visualizations.HyperCubeMeasureq, PivotHyperCubeMeasure)
                Dim lLastHeaderCell As NxPivotDimensionCell = Nothing
                Dim lMeasureIndex As Integer = Integer.MinValue

                'We create a pseudo-measure collection that will be repeatedly referenced in the cell cycling procedure
                For Each lHyperCubeMeasure As Qlik.Sense.Client.Visualizations.HyperCubeMeasureq In pMeasures
                    lPivotMeasureByHyperCubeMeasure.Add(lHyperCubeMeasure, New PivotHyperCubeMeasure(lHyperCubeMeasure, Me.DefaultNumberFormattingInfo))
                Next

                'We loop through the data rows, grab each value, and create an equvalent cell in the pseudo-matrix.
                For Each lRow As ArrayOfNxValuePoint In pData.Data
                    Me.DataRows.Add(New PivotHyperCubeRow)
                    With Me.DataRows.Last
                        For Each lCellValue As NxPivotValuePoint In lRow
                            .Cells.Add(New PivotHyperCubeDataCell(lCellValue))
                        Next
                    End With
                Next

                'By this point, the pseudo-matrix has the data cells already generated. Now, we have to link the pseudo-measures
                'with the matching cells. Things can get a bit complicated if we want to factor the possible sibling vertical
                'measure cell alignment (i.e. first level empty measure dimension cell of certain dimension contains N number
                'of second level measure cells), along with horizontal or 50/50 data arrangements. However, by simply
                'tracking the last processed dimension, and cycling through the measures when they change, issues will be avoided.

                'We link each pseudo-measure cell with the current real measure cell, but before switching to each new real
                'measure cell, we evaluate whether we already processed the links for the specific pseudo-measure cell.
                'Eventually, each pseudo-measure cell will be matched to each real measure cell in the same order as it was
                'originally added to the hyper cube.
                lMeasureIndex = -1 : lLastHeaderCell = Nothing
                Select Case Me.MeasureLocation
                    Case PivotHyperCubeMeasureLocation.Top
                        With Me.TopHeaderRows(Me.MeasureRowOrColumnIndex)
                            For lColumnIndex As Integer = 0 To .Cells.Count - 1
                                With .Cells(lColumnIndex).CastAs(Of PivotHyperCubeHeaderCell)()
                                    ' Spanning header cells are the same object across columns.
                                    ' The measure index therefore advances only when a new cell
                                    ' begins, and wraps to 0 after the last measure. With two
                                    ' measures and measure cells M1, M2, M1, M2, the columns get
                                    ' measures 0, 1, 0, 1.
                                    If .NxCell Is lLastHeaderCell = False Then lMeasureIndex += 1
                                    If lMeasureIndex > pMeasures.Count - 1 Then lMeasureIndex = 0
                                    For Each lHeaderDataRow As PivotHyperCubeRow In Me.DataRows
                                        lHeaderDataRow.Cells(lColumnIndex).CastAs(Of PivotHyperCubeDataCell).Measure = lPivotMeasureByHyperCubeMeasure(pMeasures(lMeasureIndex))
                                    Next
                                    lLastHeaderCell = .NxCell
                                End With
                            Next
                        End With
                    Case PivotHyperCubeMeasureLocation.Left
                        For lRowIndex As Integer = 0 To Me.LeftHeaderRows.Count - 1
                            With Me.LeftHeaderRows(lRowIndex).Cells(Me.MeasureRowOrColumnIndex).CastAs(Of PivotHyperCubeHeaderCell)()
                                ' Left rows wrap the same NxCell in separate header cells, so the
                                ' comparison is on NxCell. Consecutive rows under one measure cell
                                ' share that measure.
                                If .NxCell Is lLastHeaderCell = False Then lMeasureIndex += 1
                                If lMeasureIndex > pMeasures.Count - 1 Then lMeasureIndex = 0
                                For lColumnIndex As Integer = 0 To Me.DataRows(lRowIndex).Cells.Count - 1
                                    Me.DataRows(lRowIndex).Cells(lColumnIndex).CastAs(Of PivotHyperCubeDataCell).Measure = lPivotMeasureByHyperCubeMeasure(pMeasures(lMeasureIndex))
                                Next
                                lLastHeaderCell = .NxCell
                            End With
                        Next
                    Case PivotHyperCubeMeasureLocation.Irrelevant
                        For Each lHeaderDataRow As PivotHyperCubeRow In Me.DataRows
                            For Each lHeaderDataCell As PivotHyperCubeCell In lHeaderDataRow.Cells
                                ' Without a measure row or column, every cell takes the first
                                ' measure. If there are data cells but no measures, First throws.
                                lHeaderDataCell.CastAs(Of PivotHyperCubeDataCell).Measure = lPivotMeasureByHyperCubeMeasure.Values.First
                            Next
                        Next
                End Select
            End Sub

            ''' <summary>Evaluates where the data measures are contained.</summary>
            Private Sub EvaluateMeasurePosition(pData As NxPivotPage, ByRef pMeasureLocation As PivotHyperCubeMeasureLocation, ByRef pMeasureRowOrColumnIndex As Integer)
                Dim lIsMeasureLocationFound As Boolean = False

                ' The left axis is searched first; if a pseudo cell is found there, the top axis
                ' is not inspected. If neither axis holds one, both outputs keep the values they
                ' had, Irrelevant and Integer.MinValue.
                For Each lLeftDimension As NxPivotDimensionCell In pData.Left
                    Me.EvaluateMeasurePosition(lLeftDimension, {}, lIsMeasureLocationFound, pMeasureRowOrColumnIndex)
                    If lIsMeasureLocationFound = True Then
                        pMeasureLocation = PivotHyperCubeMeasureLocation.Left
                        Exit Sub
                    End If
                Next

                For Each lTopDimension As NxPivotDimensionCell In pData.Top
                    Me.EvaluateMeasurePosition(lTopDimension, {}, lIsMeasureLocationFound, pMeasureRowOrColumnIndex)
                    If lIsMeasureLocationFound = True Then
                        pMeasureLocation = PivotHyperCubeMeasureLocation.Top
                        Exit Sub
                    End If
                Next
            End Sub
            ''' <summary>Evaluates where the data measures are contained.</summary>
            Private Sub EvaluateMeasurePosition(pCurrentCell As NxPivotDimensionCell, pParentCells As IEnumerable(Of NxPivotDimensionCell), ByRef pFoundMeasureLocation As Boolean, ByRef pMeasureRowOrColumnIndex As Integer)
                Dim lCurrentParentCells As List(Of NxPivotDimensionCell) = Nothing
                Dim lParentDimensionCount As Integer = Integer.MinValue

                ' The index is the number of normal and total ancestors, which is the pseudo
                ' cell's column or row in the header grid. For example, a normal root with the
                ' pseudo cell below it gives 1.
                If pCurrentCell.Type = NxDimCellType.NX_DIM_CELL_PSEUDO Then
                    'We found a measure cell by going through the parent cells; we evaluate the orientation of the measure cell

                    lParentDimensionCount = 0
                    For Each lParentCell As NxPivotDimensionCell In pParentCells
                        'We only count dimension cells
                        If lParentCell.Type = NxDimCellType.NX_DIM_CELL_NORMAL OrElse
                        lParentCell.Type = NxDimCellType.NX_DIM_CELL_TOTAL Then
                            lParentDimensionCount += 1
                        End If
                    Next

                    pFoundMeasureLocation = True
                    pMeasureRowOrColumnIndex = lParentDimensionCount

                Else
                    'We keep going deeper, keeping track of the dimension hierarchy along the way
                    For Each lSubPivotDimensionCell As NxPivotDimensionCell In pCurrentCell.SubNodes
                        'A pseudo-ancestor array needs to be implemented to satify the generic requirements of the evaluator function
                        lCurrentParentCells = New List(Of NxPivotDimensionCell)
                        ' A new list for each child keeps siblings from seeing each other's paths.
                        lCurrentParentCells.AddRange(pParentCells)
                        lCurrentParentCells.Add(pCurrentCell)

                        Me.EvaluateMeasurePosition(lSubPivotDimensionCell, lCurrentParentCells, pFoundMeasureLocation, pMeasureRowOrColumnIndex)

                        If pFoundMeasureLocation = True Then
                            Exit For
                        End If
                    Next
                End If
            End Sub

            ''' <summary>Gets the correct left dimension that can be used to draw the actual cell.</summary>
            Friend Function GetLeftDimension(pColumnIndex As Integer) As Qlik.Sense.Client.Visualizations.HyperCubeDimensionq
                Dim lActualDimensionIndex As Integer = pColumnIndex
                ' Columns after the measure column shift left by one because the measure column
                ' has no dimension. With the measure column at 1, column 2 maps to
                ' LeftDimensions(1). The measure column itself is not handled here; callers skip
                ' it.
                If Me.MeasureLocation = PivotHyperCubeMeasureLocation.Left AndAlso Me.MeasureRowOrColumnIndex < pColumnIndex Then
                    lActualDimensionIndex -= 1
                End If
                Return Me.LeftDimensions(lActualDimensionIndex)
            End Function

        End Class
        ''' <summary>Represents a pivot hyper cube row.</summary>
        Private Class PivotHyperCubeRow

            ''' <summary>A collection of data cells.</summary>
            Friend ReadOnly Property Cells As New List(Of PivotHyperCubeCell)

        End Class
        ''' <summary>Represents a pivot hyper cube cell.</summary>
        Private MustInherit Class PivotHyperCubeCell
            Inherits Data.BaseObject

        End Class
        ''' <summary>Represents a pivot hyper cube header cell.</summary>
        Private Class PivotHyperCubeHeaderCell
            Inherits PivotHyperCubeCell

            ''' <summary>The Nx cell.</summary>
            Friend ReadOnly Property NxCell As NxPivotDimensionCell = Nothing
            ''' <summary>The hyper cube dimension.</summary>
            Friend ReadOnly Property Dimension As Qlik.Sense.Client.Visualizations.HyperCubeDimensionq = Nothing

            ''' <summary>Creates a new pivot hyper cube header cell.</summary>
            Friend Sub New(pNxCell As NxPivotDimensionCell, pDimension As Qlik.Sense.Client.Visualizations.HyperCubeDimensionq)
                Me.NxCell = pNxCell
                Me.Dimension = pDimension
            End Sub

        End Class
        ''' <summary>Represents a pivot hyper cube data cell.</summary>
        Private Class PivotHyperCubeDataCell
            Inherits PivotHyperCubeCell

            ''' <summary>The Nx value.</summary>
            Friend ReadOnly Property NxValue As NxPivotValuePoint = Nothing
            ''' <summary>The pivot hyper cube measure.</summary>
            Friend Property Measure As PivotHyperCubeMeasure = Nothing
            ''' <summary>The hyper cube cell.</summary>
            Friend Property HyperCubeCell As HyperCubeProcessor.HyperCubeCell = Nothing

            ''' <summary>Creates a new pivot hyper cube data cell.</summary>
            Friend Sub New(pNxValue As NxPivotValuePoint)
                Me.NxValue = pNxValue
            End Sub

        End Class
        ''' <summary>Represents a pivot hyper cube measure.</summary>
        Private Class PivotHyperCubeMeasure

            ''' <summary>The hyper cube measure.</summary>
            Friend ReadOnly Property Measure As Qlik.Sense.Client.Visualizations.HyperCubeMeasureq = Nothing
            ''' <summary>The value format.</summary>
            Friend ReadOnly Property ValueFormat As HyperCubeValueFormat = Nothing

            ''' <summary>The index of the background color expression.</summary>
            Friend ReadOnly Property BackgroundColorExpressionIndex As Integer = Integer.MinValue
            ''' <summary>Indicates whether the current measure has an background color expression.</summary>
            Friend ReadOnly Property HasBackgroundColorExpression As Boolean
                Get
                    ' Integer.MinValue marks that no matching expression was found.
                    If Me.BackgroundColorExpressionIndex = Integer.MinValue Then
                        Return False
                    Else
                        Return True
                    End If
                End Get
            End Property
            ''' <summary>The index of the text color expression.</summary>
            Friend ReadOnly Property TextColorExpressionIndex As Integer = Integer.MinValue
            ''' <summary>Indicates whether the current measure has an text color expression.</summary>
            Friend ReadOnly Property HasTextColorExpression As Boolean
                Get
                    If Me.TextColorExpressionIndex = Integer.MinValue Then
                        Return False
                    Else
                        Return True
                    End If
                End Get
            End Property

            ''' <summary>Creates a new pivot hyper cube measure.</summary>
            Friend Sub New(pMeasure As Qlik.Sense.Client.Visualizations.HyperCubeMeasureq, pDefaultNumberFormattingInfo As Data.NumberFormattingInfo)
                Me.Measure = pMeasure
                Me.ValueFormat = HyperCubeProcessor.GetValueFormat(pMeasure, pDefaultNumberFormattingInfo)

                ' An attribute expression counts only if it has a fallback title, a non-NaN min or
                ' max, or min or max text. Its position in AttrExprInfo is kept because the same
                ' position is read from each value point's AttrExps.Values. When two expressions
                ' share an Id, the later one wins.
                For lExpressionIndex As Integer = 0 To pMeasure.AttrExprInfo.Count - 1
                    If pMeasure.AttrExprInfo(lExpressionIndex).FallbackTitle IsNot Nothing OrElse
                    Double.IsNaN(pMeasure.AttrExprInfo(lExpressionIndex).Min) = False OrElse
                    Double.IsNaN(pMeasure.AttrExprInfo(lExpressionIndex).Max) = False OrElse
                    pMeasure.AttrExprInfo(lExpressionIndex).MinText IsNot Nothing OrElse
                    pMeasure.AttrExprInfo(lExpressionIndex).MaxText IsNot Nothing Then
                        Select Case pMeasure.AttrExprInfo(lExpressionIndex).As(Of Qlik.Sense.Client.Visualizations.HyperCubeAttrExpr).Id
                            Case Qlik.Sense.Client.Visualizations.AttrId.BackgroundColor
                                Me.BackgroundColorExpressionIndex = lExpressionIndex
                            Case Qlik.Sense.Client.Visualizations.AttrId.TextColor
                                Me.TextColorExpressionIndex = lExpressionIndex
                        End Select
                    End If
                Next
            End Sub

        End Class
        ''' <summary>Represents the possible locations for pivot measures.</summary>
        Private Enum PivotHyperCubeMeasureLocation As Byte
            Unknown = 0
            Left = 1
            Top = 2
            Irrelevant = 3
        End Enum
#End Region

#Region "Properties"
        ''' <summary>The options for the current instance.</summary>
        ''' <remarks>Doesn't apply to hyper cube settings.</remarks>
        Private ReadOnly Property Options As PivotHyperCubeProcessorOptions = Nothing

        ''' <summary>A dictionary that contains records which asscosiate a pivot cells with their map counterparts.</summary>
        Private ReadOnly Property PivotCellsByDataTableCell As New Dictionary(Of Data.DataTableCell, PivotHyperCubeCell)
#End Region

#Region "Constructors"
        ''' <summary>Creates a new pivot hyper cube processor.</summary>
        Friend Sub New(pAppConnector As QlikSenseAppConnector, pQlikSenseObject As Objects.QlikSenseObject, pOptions As PivotHyperCubeProcessorOptions)
            MyBase.New(pAppConnector, pQlikSenseObject)

            Me.Options = pOptions
        End Sub
#End Region

#Region "Instance Methods"
        ''' <summary>Extracts the data table.</summary>
        Friend Overrides Function ExtractDataTable() As Data.DataTable
            Dim lResult As Data.DataTable = Nothing
            Dim lTable As Data.DataTable = Nothing

            Dim lNxData As NxPivotPage = Nothing
            Dim lPivotHyperCubeStructure As PivotHyperCubeStructure = Nothing

            ' The configurator changes the expansion state of the engine object, so it must run
            ' before the page is fetched below.
            If Me.Options.ApplyDimensionExpansionSettings = True Then
                Dim lPivotHyperCubeConfigurator As New PivotHyperCubeConfigurator(Me.AppConnector, Me.QlikSenseObject, Me.HyperCube, Me.Options.DimensionExpansionEvaluator)
                lPivotHyperCubeConfigurator.ConfigureDimensionExpansions(Me.Options.ExpandAllLeftDimensions, Me.Options.LeftDimensionExpansionLevel, Me.Options.ExpandAllTopDimensions, Me.Options.TopDimensionExpansionLevel)
            End If

            lNxData = PivotHyperCubeProcessor.GetPivotHyperCubeData(Me.QlikSenseObject.GenericObject)
            ' An area of zero width or height returns an empty table and skips the structure,
            ' typing and styling steps.
            If lNxData.Area.Width = 0 OrElse lNxData.Area.Height = 0 Then
                lResult = New Data.DataTable
            Else
                ' Types must be assigned before styles, because the style passes choose bold text,
                ' padding and alignment by cell type.
                lPivotHyperCubeStructure = New PivotHyperCubeStructure(Me.AppConnector, lNxData, Me.HyperCube)
                lTable = Me.InitializeTable(lPivotHyperCubeStructure)
                Me.AssignCellTypes(lTable, lPivotHyperCubeStructure)
                Me.ApplyStyles(lTable, lPivotHyperCubeStructure)

                lResult = lTable
            End If

            Return lResult
        End Function
        ''' <summary>Gets the pivot hyper cube data as the Nx engine would.</summary>
        Private Shared Function GetPivotHyperCubeData(pGenericObject As GenericObject) As NxPivotPage
            ' Asks for the whole area in one page and keeps the first page. If no page comes back
            ' the result is Nothing.
            Return pGenericObject.GetHyperCubePivotData("/qHyperCubeDef", {New NxPage With {.Width = Int32.MaxValue, .Height = Int32.MaxValue}}).FirstOrDefault
        End Function
        ''' <summary>Initializes the table but only takes care of left header cells, top header cells, and data cells. Ignores everything else.</summary>
        Private Function InitializeTable(pStructure As PivotHyperCubeStructure) As Data.DataTable
            Dim lTable As Data.DataTable = Nothing
            Dim lCell As PivotHyperCubeDataCell = Nothing
            Dim lCellValueFormatHistoryByCellNumericFormatPosition As New Dictionary(Of Integer, List(Of String))

            lTable = New Data.DataTable

            'First, in combination with header rows, we generate the 'blank-filled' rows
            If pStructure.LeftHeaderRows.Count > 0 Then
                ' Left header rows and data rows both come from the leaves, so table row i pairs
                ' with data row i. Without left headers, one empty row is appended per data row.
                For Each lHeaderRow As PivotHyperCubeRow In pStructure.LeftHeaderRows
                    With lTable.AppendRow()
                        For Each lHeaderCell As PivotHyperCubeCell In lHeaderRow.Cells
                            .Cells.Add(New Data.DataTableCell)
                            With .Cells.Last
                                .Type = Data.DataTableCellType.DataLeftHeader
                                .Value = lHeaderCell.CastAs(Of PivotHyperCubeHeaderCell).NxCell.Text
                                .ValueType = Data.DataTableCellValueType.Raw
                            End With
                            Me.PivotCellsByDataTableCell.Add(.Cells.Last, lHeaderCell)
                        Next
                    End With
                Next
            Else
                For Each lDataRow As PivotHyperCubeRow In pStructure.DataRows
                    lTable.AppendRow()
                Next
            End If

            'Second, we add the values
            For lRowIndex As Integer = 0 To lTable.Rows.Count - 1
                With lTable.Rows(lRowIndex)
                    ' Table row and data row indexes still match here, because the top header rows
                    ' are inserted only in the next step.
                    For lColumnIndex As Integer = 0 To pStructure.DataRows(lRowIndex).Cells.Count - 1
                        'We initialize the history collection for a specific 'numeric' value cell number
                        If lCellValueFormatHistoryByCellNumericFormatPosition.ContainsKey(lColumnIndex) = False Then
                            lCellValueFormatHistoryByCellNumericFormatPosition.Add(lColumnIndex, New List(Of String))
                        End If

                        lCell = pStructure.DataRows(lRowIndex).Cells(lColumnIndex).CastAs(Of PivotHyperCubeDataCell)
                        ' Each cell's format is resolved against a copy of the formats already
                        ' seen in the same column, so values in one column can be padded alike.
                        lCell.HyperCubeCell = HyperCubeProcessor.HyperCubeCell.FromPivotValuePoint(lCell.NxValue, lCell.Measure.ValueFormat, lCellValueFormatHistoryByCellNumericFormatPosition(lColumnIndex).ToArray)

                        'We record all the formats per number position so we know where to keep the padding
                        'and/or how much padding we have to save (later, styled).
                        If lCell.HyperCubeCell.HasFormatString = True Then
                            With lCellValueFormatHistoryByCellNumericFormatPosition(lColumnIndex)
                                If .Contains(lCell.HyperCubeCell.FormatString) = False Then
                                    .Add(lCell.HyperCubeCell.FormatString)
                                End If
                            End With
                        End If

                        .Cells.Add(New Data.DataTableCell)
                        With .Cells.Last
                            .Type = Data.DataTableCellType.Data
                            .Value = lCell.HyperCubeCell.Value
                            .ValueType = Data.DataTableCellValueType.Raw
                        End With
                        Me.PivotCellsByDataTableCell.Add(.Cells.Last, lCell)
                    Next
                End With
            Next

            'Third, we add the 'top header filler' cells, so later we can add the headers in their reverse logical structure
            For lRowIndex As Integer = pStructure.TopHeaderRows.Count - 1 To 0 Step -1
                ' Top rows are inserted at position 0 from the last to the first, so the first top
                ' header row ends up on top. Every later step offsets data rows by
                ' TopHeaderRows.Count.
                lTable.Rows.Insert(0, New Data.DataTableRow)
                With lTable.Rows.First
                    ' Only the lowest top row carries the left dimension titles above the left
                    ' header columns. The rows above it get filler cells.
                    If lRowIndex = pStructure.TopHeaderRows.Count - 1 Then
                        'For the first iteration (from the bottom) the blanks cells will coincide with the 'top
                        'dimension counterparts (or will just be blanks themselves).
                        For lColumnIndex As Integer = 0 To pStructure.LeftHeaderColumnCount - 1
                            .Cells.Add(New Data.DataTableCell)
                            .Cells.Last.Type = Data.DataTableCellType.DataTopHeader
                            .Cells.Last.ValueType = Data.DataTableCellValueType.Raw

                            ' The measure column has no dimension, so its title is blank.
                            If pStructure.MeasureLocation = PivotHyperCubeMeasureLocation.Left AndAlso lColumnIndex = pStructure.MeasureRowOrColumnIndex Then
                                .Cells.Last.Value = String.Empty
                            Else
                                .Cells.Last.Value = pStructure.GetLeftDimension(lColumnIndex).FallbackTitle
                            End If
                        Next
                    Else
                        'For the subsequent iterations, the deeper conceptual levels of the left headers go
                        'all the way to the top.
                        For lColumnIndex As Integer = 0 To pStructure.LeftHeaderColumnCount - 1
                            .Cells.Add(New Data.DataTableCell)
                            .Cells.Last.Type = Data.DataTableCellType.Filler
                        Next
                    End If

                    For Each lHeaderCell As PivotHyperCubeCell In pStructure.TopHeaderRows(lRowIndex).Cells
                        .Cells.Add(New Data.DataTableCell)
                        With .Cells.Last
                            .Type = Data.DataTableCellType.DataTopHeader
                            .Value = lHeaderCell.CastAs(Of PivotHyperCubeHeaderCell).NxCell.Text
                            .ValueType = Data.DataTableCellValueType.Raw
                        End With
                        ' Repeated spanning cells register the same header cell under several
                        ' table cells.
                        Me.PivotCellsByDataTableCell.Add(.Cells.Last, lHeaderCell)
                    Next
                End With
            Next

            'Fourth, we add the extra-left column headers
            If lTable.Rows.Count <> 0 Then
                ' One column per cell of the first row. With top headers, that is the left header
                ' count plus the top header count; without them, it is the left header count plus
                ' the data width.
                For Each lFirstRowCell As Data.DataTableCell In lTable.Rows.First.Cells
                    lTable.Columns.Add(New Data.DataTableColumn(Data.DataTableColumnWidthType.Auto))
                Next
            End If

            Return lTable
        End Function

        ''' <summary>Assigns the respective types to the dimension and measure values.</summary>
        Private Sub AssignCellTypes(pTable As Data.DataTable, pStructure As PivotHyperCubeStructure)
            'Resolve top totals row for the left header rows
            For lLeftHeadersRowIndex As Integer = 0 To pStructure.LeftHeaderRows.Count - 1
                ' A total in the first left column marks a grand total row. All of its cells
                ' become Total, and then the left header part is retyped.
                If pStructure.LeftHeaderRows(lLeftHeadersRowIndex).Cells.Count > 0 AndAlso
                pStructure.LeftHeaderRows(lLeftHeadersRowIndex).Cells.First.CastAs(Of PivotHyperCubeHeaderCell).NxCell.Type = NxDimCellType.NX_DIM_CELL_TOTAL Then
                    With pTable.Rows(lLeftHeadersRowIndex + pStructure.TopHeaderRows.Count)
                        For Each lDataCell As Data.DataTableCell In .Cells
                            lDataCell.Type = Data.DataTableCellType.Total
                        Next
                        For lLeftHeaderColumnIndex As Integer = 0 To pStructure.LeftHeaderColumnCount - 1
                            .Cells(lLeftHeaderColumnIndex).Type = Data.DataTableCellType.TotalsLeftHeader
                        Next
                    End With
                End If
            Next

            'Resolve subtotals (if any)
            For lLeftHeadersRowIndex As Integer = 0 To pStructure.LeftHeaderRows.Count - 1
                ' Column 0 is skipped because a total there is a grand total, handled above.
                For lLeftHeadersColumnIndex As Integer = 1 To pStructure.LeftHeaderColumnCount - 1
                    'It will be a totals row if the previously totals column check didn't succeeded and we have detected
                    'a totals cell in the first header cell. This is just an extra aesthetic layer we apply to the left
                    'header subtotals.
                    If pStructure.LeftHeaderRows(lLeftHeadersRowIndex).Cells.First.CastAs(Of PivotHyperCubeHeaderCell).NxCell.Type <> NxDimCellType.NX_DIM_CELL_TOTAL AndAlso
                    pStructure.LeftHeaderRows(lLeftHeadersRowIndex).Cells(lLeftHeadersColumnIndex).CastAs(Of PivotHyperCubeHeaderCell).NxCell.Type = NxDimCellType.NX_DIM_CELL_TOTAL Then
                        'The subtotal rows apply to the cell on the right, from the column specified in 'i'.
                        With pTable.Rows(lLeftHeadersRowIndex + pStructure.TopHeaderRows.Count)
                            ' Retyping starts at the subtotal's own column, so parent columns to
                            ' its left keep their type.
                            For lDataCellIndex As Integer = lLeftHeadersColumnIndex To .Cells.Count - 1
                                With .Cells(lDataCellIndex)
                                    If lDataCellIndex <= pStructure.LeftHeaderColumnCount - 1 Then
                                        .Type = Data.DataTableCellType.SubTotalsLeftHeader
                                    ' A cell already typed Total keeps that type, so a grand total
                                    ' outranks a subtotal.
                                    ElseIf .Type <> Data.DataTableCellType.Total Then
                                        .Type = Data.DataTableCellType.SubTotal
                                    End If
                                End With
                            Next
                        End With

                    End If
                Next
            Next

            'Resolve totals columns
            If pStructure.TopHeaderRows.Count > 0 Then
                ' Total columns are resolved after the subtotal rows and overwrite them with
                ' Total. The subtotal column pass below then leaves them alone.
                With pStructure.TopHeaderRows.First
                    For lHeaderColumnIndex As Integer = 0 To pStructure.TopHeaderColumnCount - 1
                        If .Cells(lHeaderColumnIndex).CastAs(Of PivotHyperCubeHeaderCell).NxCell.Type = NxDimCellType.NX_DIM_CELL_TOTAL Then
                            For Each lTableRow As Data.DataTableRow In pTable.Rows
                                lTableRow.Cells(lHeaderColumnIndex + pStructure.LeftHeaderColumnCount).Type = Data.DataTableCellType.Total
                            Next
                            ' The header part of a total column is retyped after the whole column
                            ' was set to Total.
                            For lTopHeaderRowIndex As Integer = 0 To pStructure.TopHeaderRows.Count - 1
                                pTable.Rows(lTopHeaderRowIndex).Cells(lHeaderColumnIndex + pStructure.LeftHeaderColumnCount).Type = Data.DataTableCellType.TotalsTopHeader
                            Next
                        End If
                    Next
                End With
            End If

            'Resolve subtotals columns (if any)
            For lTopHeadersRowIndex As Integer = 1 To pStructure.TopHeaderRows.Count - 1
                ' Starts at row 1 for the same reason the row pass starts at column 1.
                For lTopHeadersColumnIndex As Integer = 0 To pStructure.TopHeaderColumnCount - 1
                    'It will be a totals row if the previously totals column check didn't succeeded and we have detected
                    'a totals cell in the first header cell. This is just an extra aesthetic layer we apply to the left
                    'header subtotals.
                    If pStructure.TopHeaderRows.First.Cells(lTopHeadersColumnIndex).CastAs(Of PivotHyperCubeHeaderCell).NxCell.Type <> NxDimCellType.NX_DIM_CELL_TOTAL AndAlso
                    pStructure.TopHeaderRows(lTopHeadersRowIndex).Cells(lTopHeadersColumnIndex).CastAs(Of PivotHyperCubeHeaderCell).NxCell.Type = NxDimCellType.NX_DIM_CELL_TOTAL Then
                        'The subtotal rows apply to the cell at the bottom, from the row specified in 'i'.
                        For lDataCellIndex As Integer = lTopHeadersRowIndex To pTable.Rows.Count - 1
                            With pTable.Rows(lDataCellIndex).Cells(lTopHeadersColumnIndex + pStructure.LeftHeaderColumnCount)
                                If lDataCellIndex <= pStructure.TopHeaderRows.Count - 1 Then
                                    .Type = Data.DataTableCellType.SubTotalsTopHeader
                                ElseIf .Type <> Data.DataTableCellType.Total Then
                                    .Type = Data.DataTableCellType.SubTotal
                                End If
                            End With
                        Next
                    End If
                Next
            Next
        End Sub
        ''' <summary>Applies the appropriate style based on both cell types and hyper cube settings.</summary>
        Private Sub ApplyStyles(pTable As Data.DataTable, pStructure As PivotHyperCubeStructure)
            Dim lColor As Color = Color.Empty
            Dim lLastDataValueCell As PivotHyperCubeDataCell = Nothing
            Dim lDividerColor As Color = Color.FromArgb(242, 242, 242)
            Dim lSubDividerColor As Color = Color.FromArgb(204, 204, 204)
            Dim lMeasure As PivotHyperCubeMeasure = Nothing

            'General table-wide theme
            For Each lDataTableRow As Data.DataTableRow In pTable.Rows
                With lDataTableRow
                    For Each lDataTableCell As Data.DataTableCell In .Cells
                        With lDataTableCell
                            ' Each pass below overwrites properties set by earlier passes, so the
                            ' order of the passes decides which rule wins.
                            .Style = New Styling.EffectiveDataTableCellStyle
                            .Style.FontName.SetValue("QlikView Sans")
                            .Style.FontSize.SetValue(10)
                            If .Style.TextColor.IsApplicable = False Then
                                Select Case lDataTableRow.GetRowArea()
                                    Case Data.DataTableArea.Header
                                        .Style.TextColor.SetValue(Me.Options.DefaultHeaderTextColor)
                                    Case Data.DataTableArea.Body
                                        .Style.TextColor.SetValue(Me.Options.DefaultBodyTextColor)
                                    Case Else
                                End Select
                            End If
                            .Style.WrapText.SetValue(True)
                            .Style.TopPadding.SetValue(5)
                            .Style.BottomPadding.SetValue(5)
                            .Style.LeftPadding.SetValue(5)
                            .Style.RightPadding.SetValue(5)
                            .Style.HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Left)
                            .Style.VerticalContentAlignment.SetValue(Data.VerticalContentAlignment.Top)

                            'Borders
                            .Style.TopBorderColor.SetValue(lDividerColor)
                            .Style.TopBorderLineType.SetValue(Data.LineType.SingleSolid)
                            .Style.TopBorderWidth.SetValue(1)
                            .Style.BottomBorderColor.SetValue(lDividerColor)
                            .Style.BottomBorderLineType.SetValue(Data.LineType.SingleSolid)
                            .Style.BottomBorderWidth.SetValue(1)
                            .Style.LeftBorderColor.SetValue(lDividerColor)
                            .Style.LeftBorderLineType.SetValue(Data.LineType.SingleSolid)
                            .Style.LeftBorderWidth.SetValue(1)
                            .Style.RightBorderColor.SetValue(lDividerColor)
                            .Style.RightBorderLineType.SetValue(Data.LineType.SingleSolid)
                            .Style.RightBorderWidth.SetValue(1)
                        End With
                    Next
                End With
            Next

            'Total & subtotals
            For Each lDataTableRow As Data.DataTableRow In pTable.Rows
                With lDataTableRow
                    For Each lDataTableCell As Data.DataTableCell In .Cells
                        With lDataTableCell
                            Select Case .Type
                                Case Data.DataTableCellType.TotalsTopHeader,
                                 Data.DataTableCellType.SubTotalsTopHeader,
                                 Data.DataTableCellType.TotalsLeftHeader,
                                 Data.DataTableCellType.SubTotalsLeftHeader,
                                 Data.DataTableCellType.Total,
                                 Data.DataTableCellType.SubTotal
                                    .Style.FontBold.SetValue(True)
                                Case Else
                            End Select
                        End With
                    Next
                End With
            Next

            'Number alignment
            For Each lDataTableRow As Data.DataTableRow In pTable.Rows
                With lDataTableRow
                    For Each lDataTableCell As Data.DataTableCell In .Cells
                        ' Data, total and subtotal cells are left alone here; their alignment is
                        ' set in the value formatting pass.
                        Select Case lDataTableCell.Type
                            Case Data.DataTableCellType.Data,
                             Data.DataTableCellType.Total, Data.DataTableCellType.SubTotal
                            Case Data.DataTableCellType.TotalsTopHeader,
                             Data.DataTableCellType.SubTotalsTopHeader,
                             Data.DataTableCellType.DataTopHeader,
                             Data.DataTableCellType.SubTotalsLeftHeader,
                             Data.DataTableCellType.TotalsLeftHeader,
                             Data.DataTableCellType.DataLeftHeader
                                lDataTableCell.Style.HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Left)
                            Case Else
                        End Select
                    Next
                End With
            Next

            'Left header cell alignment and bold text
            For Each lDataTableRow As Data.DataTableRow In pTable.Rows
                With lDataTableRow
                    ' Stops one column short, so the innermost left header column is not made
                    ' bold. With fewer than two left columns nothing happens.
                    For lDataTableLeftRowIndex As Integer = 0 To pStructure.LeftHeaderColumnCount - 2
                        With .Cells(lDataTableLeftRowIndex)
                            If .Type = Data.DataTableCellType.DataLeftHeader Then
                                With .Style
                                    .FontBold.SetValue(True)
                                    .HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Left)
                                End With
                            End If
                        End With
                    Next
                End With
            Next

            'Left line divider
            If pStructure.LeftHeaderColumnCount > 0 Then
                For Each lDataTableRow As Data.DataTableRow In pTable.Rows
                    ' Darker right border on the last left header column in every row, including
                    ' the top header rows.
                    lDataTableRow.Cells(pStructure.LeftHeaderColumnCount - 1).Style.RightBorderColor.SetValue(lSubDividerColor)
                Next
            End If

            'Top header cell bold text and padding (begin)
            If pStructure.TopHeaderRows.Count > 0 Then
                With pTable.Rows.First
                    For lTopHeaderColumnIndex As Integer = pStructure.LeftHeaderColumnCount To .Cells.Count - 1
                        With .Cells(lTopHeaderColumnIndex)
                            If .Type = Data.DataTableCellType.DataTopHeader Then
                                .Style.FontBold.SetValue(True)
                            End If
                        End With
                    Next
                End With
            End If

            'Top header cell bold text and padding (rest)
            For lTopHeaderRowIndex As Integer = 0 To pStructure.TopHeaderRows.Count - 1
                With pTable.Rows(lTopHeaderRowIndex)
                    For lTopHeaderColumnIndex As Integer = pStructure.LeftHeaderColumnCount To .Cells.Count - 1
                        With .Cells(lTopHeaderColumnIndex)
                            If .Type = Data.DataTableCellType.DataTopHeader OrElse
                            .Type = Data.DataTableCellType.SubTotalsTopHeader OrElse
                            .Type = Data.DataTableCellType.TotalsTopHeader Then
                                With .Style
                                    .TopPadding.SetValue(12)
                                    .BottomPadding.SetValue(12)
                                    .HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Centered)
                                    .VerticalContentAlignment.SetValue(Data.VerticalContentAlignment.Middle)
                                End With
                            End If
                        End With
                    Next
                End With
            Next

            'Top header absolute bottom-most line (if any)
            If pStructure.TopHeaderRows.Count > 0 Then
                ' Darker line under the last top header row, across left and top columns alike.
                With pTable.Rows(pStructure.TopHeaderRows.Count - 1)
                    For Each lDataTableCell As Data.DataTableCell In .Cells
                        lDataTableCell.Style.BottomBorderColor.SetValue(lSubDividerColor)
                    Next
                End With
            End If

            'Header fonts, padding and alignment
            For Each lHeaderRow As Data.DataTableRow In pTable.GetHeaderRows
                ' In header rows, the left columns hold the dimension titles, typed DataTopHeader
                ' in InitializeTable. Filler cells are not touched.
                With lHeaderRow
                    'Left headers
                    For lHeaderColumnIndex As Integer = 0 To pStructure.FirstDataColumnIndex - 1
                        With .Cells(lHeaderColumnIndex)
                            If .Type = Data.DataTableCellType.DataTopHeader Then
                                .Style.FontBold.SetValue(True)
                                .Style.HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Left)
                                .Style.VerticalContentAlignment.SetValue(Data.VerticalContentAlignment.Middle)
                            End If
                        End With
                    Next
                End With
            Next

            'Value formatting
            For lDataRowIndex As Integer = pStructure.FirstDataRowIndex To pTable.Rows.Count - 1
                With pTable.Rows(lDataRowIndex)
                    For lDataColumnIndex As Integer = pStructure.FirstDataColumnIndex To .Cells.Count - 1
                        With .Cells(lDataColumnIndex)
                            ' Table coordinates are converted back to structure coordinates by
                            ' removing the header offsets.
                            lLastDataValueCell = pStructure.DataRows(lDataRowIndex - pStructure.FirstDataRowIndex).Cells(lDataColumnIndex - pStructure.FirstDataColumnIndex)
                            If lLastDataValueCell.HyperCubeCell.HasFormatString = True Then
                                .Style.Format.SetValue(lLastDataValueCell.HyperCubeCell.FormatString)
                            End If

                            lMeasure = lLastDataValueCell.Measure
                            ' Without attribute values, no colour rules apply and the defaults
                            ' stay.
                            If lLastDataValueCell.NxValue.AttrExps IsNot Nothing Then
                                'Resolve the background colour
                                If lMeasure.HasBackgroundColorExpression = True Then
                                    lColor = QlikSenseAppConnector.ConvertToColor(lLastDataValueCell.NxValue.AttrExps.Values(lMeasure.BackgroundColorExpressionIndex))
                                    ' An empty colour from the conversion leaves the cell's style
                                    ' unchanged.
                                    If lColor.IsEmpty = False Then
                                        .Style.BackgroundPattern.SetValue(Data.TexturePattern.Solid)
                                        .Style.BackgroundColor.SetValue(lColor)
                                        ' A background colour also resets the text colour to one
                                        ' that contrasts with it. A text colour expression below
                                        ' still overrides it.
                                        .Style.TextColor.SetValue(QlikSenseAppConnector.GetDefaultTextColor(lColor))
                                    End If
                                End If

                                'Resolve the forecolour
                                If lMeasure.HasTextColorExpression = True Then
                                    lColor = QlikSenseAppConnector.ConvertToColor(lLastDataValueCell.NxValue.AttrExps.Values(lMeasure.TextColorExpressionIndex))
                                    If lColor.IsEmpty = False Then
                                        .Style.TextColor.SetValue(lColor)
                                    End If
                                End If
                            End If

                            ' Set last, so the value's own alignment overrides the left alignment
                            ' from the general pass.
                            .Style.HorizontalContentAlignment.SetValue(lLastDataValueCell.HyperCubeCell.DefaultHorizontalAlignment)
                        End With
                    Next
                End With
            Next
        End Sub

        ''' <summary>Gets the measure that corresponds to the given cell.</summary>
        Friend Function GetMeasure(pCell As Data.DataTableCell) As Qlik.Sense.Client.Visualizations.HyperCubeMeasureq
            ' Only table cells registered in InitializeTable can be looked up. Filler cells and
            ' the left dimension title cells are not registered, so the Dictionary indexer throws
            ' KeyNotFoundException for them.
            Return Me.PivotCellsByDataTableCell(pCell).CastAs(Of PivotHyperCubeDataCell).Measure.Measure
        End Function
        ''' <summary>Gets the dimension that corresponds to the given cell.</summary>
        Friend Function GetDimension(pCell As Data.DataTableCell) As Qlik.Sense.Client.Visualizations.HyperCubeDimensionq
            ' Meant for header cells; data cells hold no dimension.
            Return Me.PivotCellsByDataTableCell(pCell).CastAs(Of PivotHyperCubeHeaderCell).Dimension
        End Function
        ''' <summary>Gets the value that corresponds to the given cell.</summary>
        Friend Function GetValue(pCell As Data.DataTableCell) As NxPivotValuePoint
            Return Me.PivotCellsByDataTableCell(pCell).CastAs(Of PivotHyperCubeDataCell).NxValue
        End Function
        ''' <summary>Gets the dimension cell that corresponds to the given cell.</summary>
        Friend Function GetDimensionCell(pCell As Data.DataTableCell) As NxPivotDimensionCell
            Return Me.PivotCellsByDataTableCell(pCell).CastAs(Of PivotHyperCubeHeaderCell).NxCell
        End Function

        ''' <summary>Frees resources held by this instance.</summary>
        Protected Overrides Sub PerformDispose()
            ' Clears the map so the table cells no longer lead to the pivot cells.
            MyBase.PerformDispose()

            'Dispose of .NET's resources
            Me.PivotCellsByDataTableCell.Clear()
        End Sub
#End Region

    End Class
End Namespace
