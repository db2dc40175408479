' Holds a grid of columns and rows of cells, where the leading rows whose area is Header form the
' header and every row after them counts as body. Column edits change the column list and each
' row's cell list together, so cell j of a row stays under column j. Pivot handling scans
' left-header cells down the body rows and top-header cells across the header rows, collecting
' runs of equal values into nested groups, one nesting level per header column or row.
' ApplyPivotSettings uses those groups to fold left dimensions into one indented column and to
' mark cells for merging. Other members read typed column values, transpose the grid, sort body
' rows and write a debug HTML dump.
Imports System.Globalization
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Styling

Namespace Data

    ''' <summary>
    ''' Cell index j in any row corresponds to Columns(j); RemoveColumn, MoveColumn, CopyColumn,
    ''' AddColumn and InsertColumn each apply the same index change to Columns and to the cells of
    ''' every row.
    ''' </summary>
    Friend Class DataTable

        Private _Columns As New List(Of DataTableColumn)
        Private _Rows As New List(Of DataTableRow)
        ''' <summary>
        ''' Stays Nothing until assigned; while Nothing, ApplyPivotSettings changes nothing.
        ''' </summary>
        Private _PivotSettings As DataTablePivotSettings = Nothing
        ''' <summary>
        ''' Only stored and returned here; nothing in this class reads it.
        ''' </summary>
        Private _ExportSettings As DataTableExportSettings = Nothing

        ''' <summary>
        ''' Returns the live list, so adding or removing columns through it skips the per-row cell
        ''' changes that the column methods below make.
        ''' </summary>
        Friend ReadOnly Property Columns As List(Of DataTableColumn)
            Get
                Return _Columns
            End Get
        End Property
        ''' <summary>
        ''' Returns the live list; the header/body split is read from row order, so inserting rows
        ''' through it changes which rows count as header.
        ''' </summary>
        Friend ReadOnly Property Rows As List(Of DataTableRow)
            Get
                Return _Rows
            End Get
        End Property
        Friend Property PivotSettings As DataTablePivotSettings
            Get
                Return _PivotSettings
            End Get
            Set(value As DataTablePivotSettings)
                _PivotSettings = value
            End Set
        End Property
        Friend Property ExportSettings As DataTableExportSettings
            Get
                Return _ExportSettings
            End Get
            Set(value As DataTableExportSettings)
                _ExportSettings = value
            End Set
        End Property

        ''' <summary>
        ''' Rows.Last is the row just added, because List.Add appends at the end.
        ''' </summary>
        Friend Function AppendRow() As DataTableRow
            Rows.Add(New DataTableRow)
            Return Rows.Last
        End Function
        ''' <summary>
        ''' Linear scan from the top; Integer.MinValue is the not-found result, which
        ''' CalculateVerticalPivotGroups checks to detect a table without body rows.
        ''' </summary>
        Friend Function GetFirstRowIndex(pArea As DataTableArea) As Integer

            For i As Integer = 0 To Rows.Count - 1
                If Rows(i).GetRowArea = pArea Then
                    Return i
                End If
            Next

            Return Integer.MinValue

        End Function
        ''' <summary>
        ''' Same as GetFirstRowIndex but scans from the bottom, so it finds the last matching row;
        ''' Integer.MinValue again means no match.
        ''' </summary>
        Friend Function GetLastRowIndex(pArea As DataTableArea) As Integer

            For i As Integer = Rows.Count - 1 To 0 Step -1
                If Rows(i).GetRowArea = pArea Then
                    Return i
                End If
            Next

            Return Integer.MinValue

        End Function
        ''' <summary>
        ''' Only the unbroken block of Header rows at the top is returned, because the count comes
        ''' from GetHeaderRowCount.
        ''' </summary>
        Friend Function GetHeaderRows() As IEnumerable(Of DataTableRow)

            Dim lRows As New List(Of DataTableRow)

            For i As Integer = 0 To GetHeaderRowCount() - 1
                lRows.Add(Rows(i))
            Next

            Return lRows

        End Function
        ''' <summary>
        ''' True when at least one Header row sits at the very top.
        ''' </summary>
        Friend Function HasHeaderRows() As Boolean

            If GetHeaderRowCount() = 0 Then
                Return False
            Else
                Return True
            End If

        End Function
        ''' <summary>
        ''' The index of the first row that is not Header equals the size of the leading header
        ''' block; areas Header, Header, Body, Header give 2. An empty table gives 0, and an
        ''' all-Header table gives Rows.Count.
        ''' </summary>
        Friend Function GetHeaderRowCount() As Integer

            For i As Integer = 0 To Rows.Count - 1
                If Rows(i).GetRowArea <> DataTableArea.Header Then
                    Return i
                End If
            Next

            Return Rows.Count

        End Function
        Friend Function HasBodyRows() As Boolean

            If GetBodyRowCount() = 0 Then
                Return False
            Else
                Return True
            End If

        End Function
        ''' <summary>
        ''' Everything after the leading header block counts as body, including any later row whose
        ''' area is Header.
        ''' </summary>
        Friend Function GetBodyRowCount() As Integer
            Return Rows.Count - GetHeaderRowCount()
        End Function
        ''' <summary>
        ''' Starts right after the leading header block and runs to the last row, matching
        ''' GetBodyRowCount.
        ''' </summary>
        Friend Function GetBodyRows() As IEnumerable(Of DataTableRow)

            Dim lRows As New List(Of DataTableRow)

            For i As Integer = GetHeaderRowCount() To Rows.Count - 1
                lRows.Add(Rows(i))
            Next

            Return lRows

        End Function
        ''' <summary>
        ''' Counts leading LeftHeader-category cells in the first body row; categories LeftHeader,
        ''' LeftHeader, Data give 2. If every cell in that row is LeftHeader the result is
        ''' Columns.Count, and a table without body rows gives 0.
        ''' </summary>
        Private Function GetLeftHeaderColumnCount() As Integer

            If GetBodyRowCount() > 0 Then
                With Rows(GetHeaderRowCount())
                    For i As Integer = 0 To .Cells.Count - 1
                        If .Cells(i).Category <> DataTableCellCategory.LeftHeader Then
                            Return i
                        End If
                    Next
                End With
                Return Columns.Count
            Else
                Return 0
            End If

        End Function
        ''' <summary>
        ''' The column is removed first, so a bad index throws before any row is changed; afterwards
        ''' each row loses the cell at the same index.
        ''' </summary>
        Friend Sub RemoveColumn(pIndex As Integer)

            Columns.RemoveAt(pIndex)

            For Each lRow In Rows
                lRow.Cells.RemoveAt(pIndex)
            Next

        End Sub
        ''' <summary>
        ''' The column is removed and then inserted, so pToIndex counts positions after the removal:
        ''' moving 0 to 2 in A,B,C,D gives B,C,A,D. Each row's cells go through the same two steps
        ''' and stay aligned; equal indices leave the table unchanged.
        ''' </summary>
        Friend Sub MoveColumn(pFromIndex As Integer, pToIndex As Integer)

            Dim lCell As DataTableCell = Nothing
            Dim lColumn As DataTableColumn = Nothing

            If pFromIndex <> pToIndex Then

                lColumn = Columns(pFromIndex)
                Columns.Remove(lColumn)
                Columns.Insert(pToIndex, lColumn)
                For Each lRow In Rows
                    lCell = lRow.Cells(pFromIndex)
                    lRow.Cells.Remove(lCell)
                    lRow.Cells.Insert(pToIndex, lCell)
                Next

            End If

        End Sub
        ''' <summary>
        ''' Inserts copies at pToIndex and keeps the originals, so the table grows by one column.
        ''' Each source cell is read before the insert in its row, so the copy is taken from the
        ''' original even when pToIndex is at or before pFromIndex; in that case the original shifts
        ''' one place right.
        ''' </summary>
        Friend Sub CopyColumn(pFromIndex As Integer, pToIndex As Integer)

            Dim lCell As DataTableCell = Nothing
            Dim lColumn As DataTableColumn = Nothing

            If pFromIndex <> pToIndex Then

                lColumn = Columns(pFromIndex).GetCopy
                Columns.Insert(pToIndex, lColumn)
                For Each lRow In Rows
                    lCell = lRow.Cells(pFromIndex)
                    lRow.Cells.Insert(pToIndex, lCell.GetCopy)
                Next

            End If

        End Sub
        ''' <summary>
        ''' Each existing row gets a new empty cell at the end to match the new column.
        ''' </summary>
        Friend Sub AddColumn(pColumn As DataTableColumn)

            Columns.Add(pColumn)

            For Each lRow In Rows
                lRow.Cells.Add(New DataTableCell)
            Next

        End Sub
        ''' <summary>
        ''' Each row gets a new empty cell at pColumnIndex, so the cells to the right shift together
        ''' with their columns.
        ''' </summary>
        Friend Sub InsertColumn(pColumnIndex As Integer, pColumn As DataTableColumn)

            Columns.Insert(pColumnIndex, pColumn)

            For Each lRow In Rows
                lRow.Cells.Insert(pColumnIndex, New DataTableCell)
            Next

        End Sub
        ''' <summary>
        ''' True when there are no rows or no row has any cell; the inner loop returns False on the
        ''' first cell it meets, whatever that cell's value.
        ''' </summary>
        Friend Function IsEmpty() As Boolean

            If Rows.Count = 0 Then
                Return True
            Else
                For Each lRow In Rows
                    For Each lCell In lRow.Cells
                        Return False
                    Next
                Next
                Return True
            End If

        End Function
        ''' <summary>
        ''' True only for a single-row table whose first cell's type name contains "Header", which
        ''' covers the left and top header types of the data, totals and sub-totals kinds.
        ''' </summary>
        Friend Function IsTableHeaderOnly() As Boolean

            If Rows.Count = 1 AndAlso Rows(0).Cells(0).Type.ToString.Contains("Header") Then
                Return True
            Else
                Return False
            End If

        End Function
        ''' <summary>
        ''' Indentation runs first and removes left-header columns, so the merge groups below are
        ''' computed on the reshaped table.
        ''' </summary>
        Friend Sub ApplyPivotSettings()

            If PivotSettings IsNot Nothing Then
                If PivotSettings.IndentRows Then
                    ApplyRowIndention()
                End If
                If PivotSettings.MergeLeftDimensions Then
                    ' Only the first cell of each vertical group is marked; MergedCellCount gives
                    ' how many rows below it, itself included, the merge spans.
                    For Each lDimensionGroup In CalculateAllVerticalDimensionGroups()
                        ' For vertical groups FirstIndex is a row index and FirstCrossAxisIndex is
                        ' the left-header column.
                        With Rows(lDimensionGroup.FirstIndex).Cells(lDimensionGroup.FirstCrossAxisIndex)
                            .MergeVertically = True
                            .MergedCellCount = lDimensionGroup.Count
                            .VerticallyMergedCellsContentAlignment = PivotSettings.MergedLeftDimensionVerticalAlignment
                        End With
                    Next
                End If
                If PivotSettings.MergeTopDimensions Then
                    ' Horizontal groups swap the axes: FirstCrossAxisIndex is the header row and
                    ' FirstIndex is the first column of the run.
                    For Each lDimensionGroup In CalculateAllHorizontalDimensionGroups()
                        With Rows(lDimensionGroup.FirstCrossAxisIndex).Cells(lDimensionGroup.FirstIndex)
                            .MergeHorizontally = True
                            .MergedCellCount = lDimensionGroup.Count
                            .HorizontallyMergedCellsContentAlignment = PivotSettings.MergedTopDimensionHorizontalAlignment
                        End With
                    Next
                End If
            End If

        End Sub
        ''' <summary>
        ''' Left-header types are scanned down the rows and top-header types across the columns; any
        ''' other type throws. Both scans start without a parent, so they return top-level groups
        ''' with nested children.
        ''' </summary>
        Private Function CalculatePivotGroups(ParamArray pCellTypes As DataTableCellType()) As IEnumerable(Of DataTablePivotGroup)

            Dim lGroups As New List(Of DataTablePivotGroup)
            Dim lVerticalCellTypes As New List(Of DataTableCellType)
            Dim lHorizontalCellTypes As New List(Of DataTableCellType)

            For Each lCellType In pCellTypes
                Select Case lCellType
                    Case DataTableCellType.DataLeftHeader, DataTableCellType.TotalsLeftHeader, DataTableCellType.SubTotalsLeftHeader
                        lVerticalCellTypes.Add(lCellType)
                    Case DataTableCellType.DataTopHeader, DataTableCellType.TotalsTopHeader, DataTableCellType.SubTotalsTopHeader
                        lHorizontalCellTypes.Add(lCellType)
                    Case Else
                        Throw New Exception("Pivot dimension groups cannot be calculated for cell type '" & lCellType.ToString & "'.")
                End Select
            Next
            If lVerticalCellTypes.Count <> 0 Then
                lGroups.AddRange(CalculateVerticalPivotGroups(Nothing, lVerticalCellTypes.ToArray))
            End If
            If lHorizontalCellTypes.Count <> 0 Then
                lGroups.AddRange(CalculateHorizontalPivotDimensionGroups(Nothing, lHorizontalCellTypes.ToArray))
            End If
            Return lGroups

        End Function
        ''' <summary>
        ''' Flattens the per-level lists into one list, so every nesting level gets merged.
        ''' </summary>
        Private Function CalculateAllVerticalDimensionGroups() As IEnumerable(Of DataTablePivotGroup)

            Dim lAllDimensionGroups As New List(Of DataTablePivotGroup)

            For Each lDimensionGroups In CalculatePivotGroupsByCrossAxisIndex(DataTableCellType.DataLeftHeader, DataTableCellType.TotalsLeftHeader, DataTableCellType.SubTotalsLeftHeader)
                lAllDimensionGroups.AddRange(lDimensionGroups)
            Next

            Return lAllDimensionGroups

        End Function
        ''' <summary>
        ''' Same as the vertical version, for the top-header types.
        ''' </summary>
        Private Function CalculateAllHorizontalDimensionGroups() As IEnumerable(Of DataTablePivotGroup)

            Dim lAllDimensionGroups As New List(Of DataTablePivotGroup)

            For Each lDimensionGroups In CalculatePivotGroupsByCrossAxisIndex(DataTableCellType.DataTopHeader, DataTableCellType.TotalsTopHeader, DataTableCellType.SubTotalsTopHeader)
                lAllDimensionGroups.AddRange(lDimensionGroups)
            Next

            Return lAllDimensionGroups

        End Function
        ''' <summary>
        ''' Walks column lCrossAxisIndex from row lStartIdx to lEndIdx and closes a group whenever
        ''' the value or the cell type changes. Rows A,A,B at indices 3 to 5 in column 0 give group
        ''' A covering rows 3 and 4 and group B covering row 5; group A is then split by column 1
        ''' over rows 3 to 4 only.
        ''' </summary>
        Private Function CalculateVerticalPivotGroups(pParent As DataTablePivotGroup, pCellTypes As DataTableCellType()) As IEnumerable(Of DataTablePivotGroup)

            Dim lRow As DataTableRow = Nothing
            Dim lGroupCreated As Boolean = False
            Dim lNewGroup As DataTablePivotGroup = Nothing
            Dim lNewGroups As New List(Of DataTablePivotGroup)
            Dim lCurrentCategoryIdentifier As Object = Nothing
            Dim lCurrentCellType As DataTableCellType = DataTableCellType.Filler
            Dim lCurrentFirstRow As Integer = Integer.MinValue
            Dim lCrossAxisIndex As Integer = Integer.MinValue
            Dim lStartIdx As Integer = Integer.MinValue
            Dim lEndIdx As Integer = Integer.MinValue
            Dim lCategoryIdentifierChanged As Boolean = False
            Dim lRequestedLeftHeaderColumnFound As Boolean = False
            Dim lLeftHeaderColCount As Integer = 0

            ' Top-level groups use the first column; a child scan moves one column right of its
            ' parent.
            lCrossAxisIndex = If(pParent Is Nothing, 0, pParent.FirstCrossAxisIndex + 1)
            ' Without a parent the scan covers the body rows; a child scan stays within the
            ' parent's rows.
            lStartIdx = If(pParent Is Nothing, GetFirstRowIndex(DataTableArea.Body), pParent.FirstIndex)
            lEndIdx = If(pParent Is Nothing, Rows.Count - 1, pParent.LastIndex)
            ' No body row was found, so there is nothing to group.
            If lStartIdx = Integer.MinValue Then
                Return lNewGroups
            Else
                ' The number of left-header columns bounds how deep the recursion may go.
                lLeftHeaderColCount = GetLeftHeaderColumnCount()
                ' The extra pass at lEndIdx + 1 has no row and only closes a group that is still
                ' open at the end of the range.
                For i As Integer = lStartIdx To lEndIdx + 1
                    If i <= lEndIdx Then
                        lRow = Rows(i)
                    Else
                        lRow = Nothing
                    End If
                    lCategoryIdentifierChanged = False
                    lRequestedLeftHeaderColumnFound = False
                    If i > lEndIdx Then
                        lCategoryIdentifierChanged = True
                        lRequestedLeftHeaderColumnFound = False
                    ElseIf pCellTypes.Contains(lRow.Cells(lCrossAxisIndex).Type) Then
                        If lGroupCreated Then
                            ' Same value by DataSupporter.AreEqual and same cell type extend the
                            ' open group, so nothing else runs for this row.
                            If DataSupporter.AreEqual(lCurrentCategoryIdentifier, lRow.Cells(lCrossAxisIndex).Value) AndAlso lRow.Cells(lCrossAxisIndex).Type = lCurrentCellType Then
                                Continue For
                            Else
                                lCategoryIdentifierChanged = True
                                lRequestedLeftHeaderColumnFound = True
                            End If
                        Else
                            lRequestedLeftHeaderColumnFound = True
                        End If
                    Else
                        ' A cell of another type closes the open group and starts none, so such
                        ' rows separate groups.
                        lCategoryIdentifierChanged = True
                        lRequestedLeftHeaderColumnFound = False
                    End If
                    If lGroupCreated Then
                        If lCategoryIdentifierChanged Then
                            ' The group ends at the row before the change, and row i - 1 still
                            ' holds the group's value.
                            lNewGroup = New DataTablePivotGroup(pParent, lCurrentCellType, lCurrentFirstRow, i - 1, lCrossAxisIndex, Rows(i - 1).Cells(lCrossAxisIndex).Value)
                            ' A single-row group is not split further, and the last left-header
                            ' column has no column to its right to split by.
                            If lNewGroup.Count > 1 Then
                                If lCrossAxisIndex < lLeftHeaderColCount - 1 Then
                                    lNewGroup.ChildGroups.AddRange(CalculateVerticalPivotGroups(lNewGroup, pCellTypes))
                                End If
                            End If
                            lNewGroups.Add(lNewGroup)
                            ' Resetting here lets the same row start the next group just below.
                            lGroupCreated = False
                            lCurrentFirstRow = Integer.MinValue
                        End If
                    End If
                    ' Starts a group at the current row and remembers its value and type for
                    ' comparing the rows that follow.
                    If lRequestedLeftHeaderColumnFound Then
                        lGroupCreated = True
                        lCurrentFirstRow = i
                        lCurrentCategoryIdentifier = lRow.Cells(lCrossAxisIndex).Value
                        lCurrentCellType = lRow.Cells(lCrossAxisIndex).Type
                    End If
                Next
                Return lNewGroups
            End If

        End Function
        ''' <summary>
        ''' Mirrors CalculateVerticalPivotGroups along the columns: the scan reads header row
        ''' lCrossAxisIndex from left to right, and nesting moves down one header row at a time.
        ''' </summary>
        Private Function CalculateHorizontalPivotDimensionGroups(pParent As DataTablePivotGroup, pCellTypes As DataTableCellType()) As IEnumerable(Of DataTablePivotGroup)

            Dim lGroupCreated As Boolean = False
            Dim lNewGroup As DataTablePivotGroup = Nothing
            Dim lNewGroups As New List(Of DataTablePivotGroup)
            Dim lCurrentCategoryIdentifier As Object = Nothing
            Dim lCurrentCellType As DataTableCellType = DataTableCellType.Filler
            Dim lCurrentFirstCol As Integer = Integer.MinValue
            Dim lCrossAxisIndex As Integer = Integer.MinValue
            Dim lRow As DataTableRow = Nothing
            Dim lStartIdx As Integer = Integer.MinValue
            Dim lEndIdx As Integer = Integer.MinValue
            Dim lCategoryIdentifierChanged As Boolean = False
            Dim lRequestedHeaderColumnFound As Boolean = False
            Dim lHeaderRowCount As Integer = 0

            lCrossAxisIndex = If(pParent Is Nothing, 0, pParent.FirstCrossAxisIndex + 1)
            ' There are no rows, so there are no groups.
            If Rows.Count = 0 Then
                Return lNewGroups
            End If
            ' Top-level groups come from row 0; child groups read the row under their parent's
            ' row.
            lRow = Rows(lCrossAxisIndex)
            ' Without a parent the scan starts after the left-header columns; a child stays within
            ' its parent's columns.
            lStartIdx = If(pParent Is Nothing, GetLeftHeaderColumnCount, pParent.FirstIndex)
            lEndIdx = If(pParent Is Nothing, Columns.Count - 1, pParent.LastIndex)
            lHeaderRowCount = GetHeaderRowCount()
            ' The extra pass at lEndIdx + 1 only closes a group still open after the last column.
            For i As Integer = lStartIdx To lEndIdx + 1
                lCategoryIdentifierChanged = False
                lRequestedHeaderColumnFound = False
                If i > lEndIdx Then
                    lCategoryIdentifierChanged = True
                    lRequestedHeaderColumnFound = False
                ElseIf pCellTypes.Contains(lRow.Cells(i).Type) Then
                    If lGroupCreated Then
                        ' Equal value and type extend the run across the next column.
                        If DataSupporter.AreEqual(lCurrentCategoryIdentifier, lRow.Cells(i).Value) AndAlso lRow.Cells(i).Type = lCurrentCellType Then
                            Continue For
                        Else
                            lCategoryIdentifierChanged = True
                            lRequestedHeaderColumnFound = True
                        End If
                    Else
                        lRequestedHeaderColumnFound = True
                    End If
                Else
                    ' A column whose cell has another type ends the run without starting one.
                    lCategoryIdentifierChanged = True
                    lRequestedHeaderColumnFound = False
                End If
                If lGroupCreated Then
                    If lCategoryIdentifierChanged Then
                        ' The run ends at column i - 1, whose cell holds the run's value.
                        lNewGroup = New DataTablePivotGroup(pParent, lCurrentCellType, lCurrentFirstCol, i - 1, lCrossAxisIndex, lRow.Cells(i - 1).Value)
                        If lNewGroup.Count > 1 Then
                            ' Only runs wider than one column nest, and only while a header row
                            ' exists below the current one.
                            If lCrossAxisIndex < lHeaderRowCount - 1 Then
                                lNewGroup.ChildGroups.AddRange(CalculateHorizontalPivotDimensionGroups(lNewGroup, pCellTypes))
                            End If
                        End If
                        lNewGroups.Add(lNewGroup)
                        lGroupCreated = False
                        lCurrentFirstCol = Integer.MinValue
                    End If
                End If
                If lRequestedHeaderColumnFound Then
                    lGroupCreated = True
                    lCurrentFirstCol = i
                    lCurrentCategoryIdentifier = lRow.Cells(i).Value
                    lCurrentCellType = lRow.Cells(i).Type
                End If
            Next

            Return lNewGroups

        End Function
        ''' <summary>
        ''' Returns one list per nesting level: element 0 holds the top-level groups, element k the
        ''' children of all groups in element k - 1, and the loop stops at the first level with no
        ''' children. No top-level groups give an empty result.
        ''' </summary>
        Friend Function CalculatePivotGroupsByCrossAxisIndex(ParamArray pCellTypes As DataTableCellType()) As IEnumerable(Of IEnumerable(Of DataTablePivotGroup))

            Dim lGroups As New List(Of IEnumerable(Of DataTablePivotGroup))
            Dim lGroupsByAxis As List(Of DataTablePivotGroup) = Nothing

            lGroupsByAxis = New List(Of DataTablePivotGroup)
            For Each lGroup In CalculatePivotGroups(pCellTypes)
                lGroupsByAxis.Add(lGroup)
            Next
            If lGroupsByAxis.Count = 0 Then
                Return lGroups
            Else
                lGroups.Add(lGroupsByAxis)
                Do
                    lGroupsByAxis = New List(Of DataTablePivotGroup)
                    For Each lGroup In lGroups.Last
                        lGroupsByAxis.AddRange(lGroup.ChildGroups)
                    Next
                    If lGroupsByAxis.Count = 0 Then
                        Exit Do
                    Else
                        lGroups.Add(lGroupsByAxis)
                    End If
                Loop
                Return lGroups
            End If

        End Function
        ''' <summary>
        ''' Folds all left-header columns into the first column: deeper levels are copied into it
        ''' with an IndentLevel, and the extra columns are then removed. Only DataLeftHeader cells
        ''' form the groups here.
        ''' </summary>
        Private Sub ApplyRowIndention()

            Dim lVerticalGroupsByAxis As IEnumerable(Of IEnumerable(Of DataTablePivotGroup)) = Nothing

            lVerticalGroupsByAxis = CalculatePivotGroupsByCrossAxisIndex(DataTableCellType.DataLeftHeader)
            ' Each group above the deepest level must have a SubTotalsLeftHeader cell in the next
            ' column of its first row; otherwise this throws before anything is changed.
            For i As Integer = 0 To lVerticalGroupsByAxis.Count - 2
                For Each lGroup In lVerticalGroupsByAxis(i)
                    If Rows(lGroup.FirstIndex).Cells(i + 1).Type <> DataTableCellType.SubTotalsLeftHeader Then
                        Throw New Exception("Indent rows can only be applied if all left dimensions have sub-totals.")
                    End If
                Next
            Next
            ' Level i corresponds to column i. For each row of a level-i group, column i's value,
            ' value type, link and style go into the first cell with IndentLevel i; a row two
            ' levels deep gets column 2's value and IndentLevel 2. Levels run in increasing order,
            ' so deeper levels overwrite shallower ones for the same row.
            For i As Integer = 1 To lVerticalGroupsByAxis.Count - 1
                For Each lGroup In lVerticalGroupsByAxis(i)
                    For j As Integer = lGroup.FirstIndex To lGroup.LastIndex
                        With Rows(j).Cells.First
                            .Value = Rows(j).Cells(i).Value
                            .ValueType = Rows(j).Cells(i).ValueType
                            .HyperlinkUrl = Rows(j).Cells(i).HyperlinkUrl
                            .Style = Rows(j).Cells(i).Style
                            .IndentLevel = i
                        End With
                    Next
                Next
            Next
            ' Right-border settings are copied from the last left-header column while it still
            ' exists, since the column removal at the end deletes it.
            If lVerticalGroupsByAxis.Count > 0 Then
                For Each lRow In Rows
                    Select Case lRow.Cells.First.IndentationBehavior
                        Case DataTableCellIndentationBehavior.GetRightBorderFromLastLeftHeaderCell
                            With lRow.Cells.First.Style
                                .RightBorderColor.CopyFrom(lRow.Cells(lVerticalGroupsByAxis.Count - 1).Style.RightBorderColor)
                                .RightBorderLineType.CopyFrom(lRow.Cells(lVerticalGroupsByAxis.Count - 1).Style.RightBorderLineType)
                                .RightBorderWidth.CopyFrom(lRow.Cells(lVerticalGroupsByAxis.Count - 1).Style.RightBorderWidth)
                            End With
                    End Select
                Next
            End If
            ' The first row of each group above the deepest level becomes a sub-total header in
            ' the folded column.
            For i As Integer = 0 To lVerticalGroupsByAxis.Count - 2
                For Each lGroup In lVerticalGroupsByAxis(i)
                    Rows(lGroup.FirstIndex).Cells.First.Type = DataTableCellType.SubTotalsLeftHeader
                Next
            Next
            ' First-column cells still typed DataLeftHeader at this point lose their value and
            ' become fillers; cells whose type was changed above, or was never DataLeftHeader,
            ' keep their content.
            For Each lCell In Rows.Select(Function(qRow) qRow.Cells.First)
                Select Case lCell.Type
                    Case DataTableCellType.DataLeftHeader
                        lCell.Type = DataTableCellType.Filler
                        lCell.Value = Nothing
                End Select
            Next
            ' Columns are removed from the highest index down to 1, so earlier removals do not
            ' shift the indices still to be removed; column 0 keeps the folded values.
            For i As Integer = lVerticalGroupsByAxis.Count - 1 To 1 Step -1
                RemoveColumn(i)
            Next

        End Sub
        ''' <summary>
        ''' Reads the body cells of one column, skipping the leading header rows. Nothing for pType
        ''' returns the raw values; String, Date and Double convert each value, a Nothing value
        ''' stays Nothing, a non-Raw cell throws, and any other type throws.
        ''' </summary>
        Friend Function GetColumnValues(pType As Type, pColumnIndex As Integer, pCulture As CultureInfo) As Object()

            Dim lValues As New List(Of Object)
            Dim lDate As Date = Nothing

            If pType Is Nothing Then
                For i As Integer = GetHeaderRowCount() To Rows.Count - 1
                    With Rows(i).Cells(pColumnIndex)
                        If .ValueType <> DataTableCellValueType.Raw Then
                            Throw New Exception("HTML values or Images cannot be converted to a specific type.")
                        End If
                        lValues.Add(.Value)
                    End With
                Next
                Return lValues.ToArray
            ElseIf pType Is GetType(String) Then
                For i As Integer = GetHeaderRowCount() To Rows.Count - 1
                    With Rows(i).Cells(pColumnIndex)
                        If .ValueType <> DataTableCellValueType.Raw Then
                            Throw New Exception("HTML values or Images cannot be converted to a specific type.")
                        ElseIf .Value Is Nothing Then
                            lValues.Add(Nothing)
                        Else
                            ' Strings come from GetDisplayValue, so they follow the cell's display
                            ' formatting rather than the raw value.
                            lValues.Add(.GetDisplayValue)
                        End If
                    End With
                Next
                Return lValues.ToArray
            ElseIf pType Is GetType(Date) Then
                For i As Integer = GetHeaderRowCount() To Rows.Count - 1
                    With Rows(i).Cells(pColumnIndex)
                        If .ValueType <> DataTableCellValueType.Raw Then
                            Throw New Exception("HTML values cannot be converted to a specific type.")
                        ElseIf .Value Is Nothing Then
                            lValues.Add(Nothing)
                        ElseIf TypeOf .Value Is Date Then
                            lValues.Add(.Value)
                        ElseIf TypeSupporter.IsOfNumericType(.Value) AndAlso DataSupporter.IsValidOleAutDateTime(Convert.ToDouble(.Value)) Then
                            lValues.Add(Date.FromOADate(Convert.ToDouble(.Value)))
                        ElseIf TypeOf .Value Is String AndAlso Date.TryParse(.Value.ToString, pCulture, DateTimeStyles.None, lDate) Then
                            lValues.Add(lDate)
                        Else
                            Throw New Exception("The value '" & .Value.ToString & "' of type '" & .Value.GetType.Name & "' cannot be converted to date-time.")
                        End If
                    End With
                Next
                Return lValues.ToArray
            ElseIf pType Is GetType(Double) Then
                For i As Integer = GetHeaderRowCount() To Rows.Count - 1
                    With Rows(i).Cells(pColumnIndex)
                        If .ValueType <> DataTableCellValueType.Raw Then
                            Throw New Exception("HTML values cannot be converted to a specific type.")
                        ElseIf .Value Is Nothing Then
                            lValues.Add(Nothing)
                        ElseIf TypeSupporter.IsOfNumericType(.Value) Then
                            lValues.Add(Convert.ToDouble(.Value))
                        Else
                            Throw New Exception("The value '" & .Value.ToString & "' of type '" & .Value.GetType.Name & "' cannot be converted to date-time.")
                        End If
                    End With
                Next
                Return lValues.ToArray
            Else
                Throw New Exception("The type '" & pType.Name & "' cannot be used to get values from a data table column.")
            End If

        End Function
        ''' <summary>
        ''' Old row i becomes new column i and its cell j moves into new row j, so a 2 by 3 table
        ''' becomes 3 by 2. The cell objects are moved, the old column objects are replaced by
        ''' automatic-width columns, and left and top header types swap so headers keep their role
        ''' on the new axes.
        ''' </summary>
        Friend Sub Transpose()

            Dim lRows As New List(Of DataTableRow)
            Dim lColumns As New List(Of DataTableColumn)

            lRows.AddRange(Rows)
            lColumns.AddRange(Columns)
            Rows.Clear()
            Columns.Clear()
            ' One new row per old column, so Rows(j) exists for every cell index j read below.
            For Each lColumn In lColumns
                Rows.Add(New DataTableRow)
            Next
            For Each lRow In lRows
                Columns.Add(New DataTableColumn(DataTableColumnWidthType.Automatic))
            Next
            For i As Integer = 0 To lRows.Count - 1
                For j As Integer = 0 To lRows(i).Cells.Count - 1
                    Rows(j).Cells.Add(lRows(i).Cells(j))
                Next
            Next
            ' Data, totals and sub-totals header types are swapped in pairs; other cell types keep
            ' their type.
            For Each lRow In Rows
                For Each lCell In lRow.Cells
                    Select Case lCell.Type
                        Case DataTableCellType.DataLeftHeader : lCell.Type = DataTableCellType.DataTopHeader
                        Case DataTableCellType.DataTopHeader : lCell.Type = DataTableCellType.DataLeftHeader
                        Case DataTableCellType.SubTotalsLeftHeader : lCell.Type = DataTableCellType.SubTotalsTopHeader
                        Case DataTableCellType.SubTotalsTopHeader : lCell.Type = DataTableCellType.SubTotalsLeftHeader
                        Case DataTableCellType.TotalsLeftHeader : lCell.Type = DataTableCellType.TotalsTopHeader
                        Case DataTableCellType.TotalsTopHeader : lCell.Type = DataTableCellType.TotalsLeftHeader
                    End Select
                Next
            Next

        End Sub
        ''' <summary>
        ''' Reorders body rows by the value in pColumnIndex; SortOrder.None leaves the table as it
        ''' is. Header rows and total rows before the first plain row stay on top, total rows after
        ''' it go to the bottom, and rows with no value are placed after the sorted rows.
        ''' </summary>
        Friend Sub OrderBy(pColumnIndex As Integer, pOrder As SortOrder)

            Dim lHeaderRows As New List(Of DataTableRow)
            Dim lFooterRows As New List(Of DataTableRow)
            Dim lUnsortedRows As New List(Of DataTableRow)
            Dim lNullCellsRows As New List(Of DataTableRow)
            Dim lSortedRows As New List(Of DataTableRow)
            Dim lTotalFound As Boolean = False
            Dim lFirstNullCellRowIndex As Integer = Integer.MinValue

            If pOrder <> SortOrder.None Then

                ' Sub-total rows belong to the rows around them, so any such row stops the sort
                ' before anything moves.
                For Each lRow In Rows
                    If lRow.ContainsAnyCell(DataTableCellType.SubTotal) Then
                        Throw New Exception("A table with sub-totals cannot be sorted.")
                    End If
                Next

                For Each lRow In GetHeaderRows()
                    lHeaderRows.Add(lRow)
                Next
                ' lTotalFound becomes True once a plain body row has been seen; total rows before
                ' that stay with the header, later ones become footer rows.
                For Each lRow In GetBodyRows()
                    If lRow.ContainsAnyCell(DataTableCellType.Total) Then
                        If lTotalFound Then
                            lFooterRows.Add(lRow)
                        Else
                            lHeaderRows.Add(lRow)
                        End If
                    Else
                        lUnsortedRows.Add(lRow)
                        lTotalFound = True
                    End If
                Next

                ' Only rows that will be sorted are checked for raw values; header and total rows
                ' are not compared.
                For Each lRow In lUnsortedRows
                    If lRow.Cells(pColumnIndex).ValueType <> DataTableCellValueType.Raw Then
                        Throw New Exception("Only cells with raw values (no images, HTML etc.) may be sorted.")
                    End If
                Next

                ' The index is not advanced after RemoveAt, because the next row has shifted into
                ' the same position.
                lFirstNullCellRowIndex = 0
                Do
                    If lFirstNullCellRowIndex > lUnsortedRows.Count - 1 Then
                        Exit Do
                    ElseIf lUnsortedRows(lFirstNullCellRowIndex).Cells(pColumnIndex).Value Is Nothing Then
                        lNullCellsRows.Add(lUnsortedRows(lFirstNullCellRowIndex))
                        lUnsortedRows.RemoveAt(lFirstNullCellRowIndex)
                    Else
                        lFirstNullCellRowIndex = lFirstNullCellRowIndex + 1
                    End If
                Loop

                Select Case pOrder
                    Case SortOrder.Ascending
                        ' Query syntax Order By compares the cell values with the default
                        ' comparer, so the values in the column must be comparable with each
                        ' other; rows with equal values keep their relative order.
                        For Each lRow In From qRow In lUnsortedRows Order By qRow.Cells(pColumnIndex).Value
                            lSortedRows.Add(lRow)
                        Next
                    Case SortOrder.Descending
                        For Each lRow In From qRow In lUnsortedRows Order By qRow.Cells(pColumnIndex).Value Descending
                            lSortedRows.Add(lRow)
                        Next
                    Case Else
                        Throw New Exception("The sort order '" & pOrder.ToString & "' is not supported.")
                End Select

                ' Final order: header and leading totals, sorted rows, rows with no value,
                ' trailing totals.
                Rows.Clear()
                Rows.AddRange(lHeaderRows)
                Rows.AddRange(lSortedRows)
                Rows.AddRange(lNullCellsRows)
                Rows.AddRange(lFooterRows)

            End If

        End Sub
        Public Sub TestStyleRange()

        End Sub
        ''' <summary>
        ''' Writes every row as an HTML table with one background colour per cell type, followed by
        ''' a legend table using the same colours, and overwrites pFilePath. Each cell with a value
        ''' shows its type name, indented value, display value, value type and link; a cell with no
        ''' value shows Nothing, and a missing cell is drawn black.
        ''' </summary>
        Friend Sub DumpToHtml(pFilePath As String)

            Dim lHtml As New System.Text.StringBuilder()

            lHtml.AppendLine("<html><body><table border=1>")
            For Each lRow In Rows
                lHtml.AppendLine("<tr>")
                For Each lCell In lRow.Cells
                    If lCell Is Nothing Then
                        lHtml.AppendLine("<td bgcolor=black></td>")
                    Else
                        Select Case lCell.Type
                            ' Cell types not listed here produce no opening td tag.
                            Case DataTableCellType.Filler : lHtml.AppendLine("<td bgcolor='#C1C1C1'>")
                            Case DataTableCellType.TotalsTopHeader : lHtml.AppendLine("<td bgcolor='#5D9FEA'>")
                            Case DataTableCellType.SubTotalsTopHeader : lHtml.AppendLine("<td bgcolor='#90BEED'>")
                            Case DataTableCellType.DataTopHeader : lHtml.AppendLine("<td bgcolor='#BAD7EF'>")
                            Case DataTableCellType.TotalsLeftHeader : lHtml.AppendLine("<td bgcolor='#E25C4A'>")
                            Case DataTableCellType.SubTotalsLeftHeader : lHtml.AppendLine("<td bgcolor='#E58677'>")
                            Case DataTableCellType.DataLeftHeader : lHtml.AppendLine("<td bgcolor='#E8A59D'>")
                            Case DataTableCellType.Total : lHtml.AppendLine("<td bgcolor='#DBAB57'>")
                            Case DataTableCellType.SubTotal : lHtml.AppendLine("<td bgcolor='#DDCDA1'>")
                            Case DataTableCellType.Data : lHtml.AppendLine("<td bgcolor='#E0DEC7'>")
                        End Select
                        If lCell.Value Is Nothing Then
                            lHtml.Append("<i>Nothing</i>")
                        Else
                            ' Indentation is six spaces per IndentLevel turned into non-breaking
                            ' spaces, so level 2 gives 12 of them.
                            lHtml.Append("<b>" & lCell.Value.GetType.Name & ":</b> " & Space(6 * lCell.IndentLevel).Replace(Space(1), "&nbsp;") & lCell.Value.ToString)
                            lHtml.Append("<br><b>Display:</b> " & lCell.GetDisplayValue)
                            lHtml.Append("<br><b>Type:</b> " & lCell.ValueType.ToString)
                            lHtml.Append("<br><b>URL:</b> " & lCell.HyperlinkUrl)
                        End If
                        lHtml.Append("</td>")
                    End If
                Next
                lHtml.AppendLine("</tr>")
            Next
            lHtml.AppendLine("</table></body></html>")
            ' The legend is appended after the closing html tag and lists the colours in the same
            ' order as the Select above.
            lHtml.AppendLine("<br/><br/>")
            lHtml.AppendLine("<table>")
            lHtml.AppendLine("<tr><td bgcolor='#C1C1C1'>FILLER CELL</td></tr>")
            lHtml.AppendLine("<tr><td bgcolor='#5D9FEA'>TOP HEADER TOTALS</td></tr>")
            lHtml.AppendLine("<tr><td bgcolor='#90BEED'>TOP HEADER SUB-TOTALS</td></tr>")
            lHtml.AppendLine("<tr><td bgcolor='#BAD7EF'>TOP HEADER DATA</td></tr>")
            lHtml.AppendLine("<tr><td bgcolor='#E25C4A'>LEFT HEADER TOTALS</td></tr>")
            lHtml.AppendLine("<tr><td bgcolor='#E58677'>LEFT HEADER SUB-TOTALS</td></tr>")
            lHtml.AppendLine("<tr><td bgcolor='#E8A59D'>LEFT HEADER DATA</td></tr>")
            lHtml.AppendLine("<tr><td bgcolor='#DBAB57'>TOTAL</td></tr>")
            lHtml.AppendLine("<tr><td bgcolor='#DDCDA1'>SUB-TOTAL</td></tr>")
            lHtml.AppendLine("<tr><td bgcolor='#E0DEC7'>DATA</td></tr>")
            lHtml.AppendLine("</table>")

            ' File.WriteAllText creates or replaces the file with the whole document in one write.
            System.IO.File.WriteAllText(pFilePath, lHtml.ToString)

        End Sub

    End Class

End Namespace
