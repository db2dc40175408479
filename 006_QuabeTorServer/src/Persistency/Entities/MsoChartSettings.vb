Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Styling
Imports System.Drawing
Imports System.Resources

Namespace Persistency.Entities

''' <summary>
''' Represents a MSO Chart Settings component.
''' </summary>
Friend Class MsoChartSettings
    Inherits ComponentEntity

#Region "Properties"
    Private _Title As Expression = Nothing
    Private _PrimaryAxisMinValue As Expression = Nothing
    Private _PrimaryAxisMaxValue As Expression = Nothing
    Private _PrimaryAxisLineColor As Expression = Nothing
    Private _SecondaryAxisMinValue As Expression = Nothing
    Private _SecondaryAxisMaxValue As Expression = Nothing
    Private _SecondaryAxisLineColor As Expression = Nothing
    Private _SeriesLineColors As Expression = Nothing
    Private _SeriesFillColors As Expression = Nothing
    Private _TransformSecondColumnToSeries As Boolean = False

    ''' <summary>
    ''' The title of the chart.
    ''' </summary>
    <EntityProperty>
    Friend Property Title As Expression
        Get
            Return _Title
        End Get
        Set
            _Title = Value
        End Set
    End Property

    ''' <summary>
    ''' The minimum value for the primary axis.
    ''' </summary>
    <EntityProperty>
    Friend Property PrimaryAxisMinValue As Expression
        Get
            Return _PrimaryAxisMinValue
        End Get
        Set
            _PrimaryAxisMinValue = Value
        End Set
    End Property

    ''' <summary>
    ''' The maximum value for the primary axis.
    ''' </summary>
    <EntityProperty>
    Friend Property PrimaryAxisMaxValue As Expression
        Get
            Return _PrimaryAxisMaxValue
        End Get
        Set
            _PrimaryAxisMaxValue = Value
        End Set
    End Property

    ''' <summary>
    ''' The line color of the primary axis.
    ''' </summary>
    <EntityProperty>
    Friend Property PrimaryAxisLineColor As Expression
        Get
            Return _PrimaryAxisLineColor
        End Get
        Set
            _PrimaryAxisLineColor = Value
        End Set
    End Property

    ''' <summary>
    ''' The minimum value for the secondary axis (if any).
    ''' </summary>
    <EntityProperty>
    Friend Property SecondaryAxisMinValue As Expression
        Get
            Return _SecondaryAxisMinValue
        End Get
        Set
            _SecondaryAxisMinValue = Value
        End Set
    End Property

    ''' <summary>
    ''' The maximum value for the secondary axis (if any).
    ''' </summary>
    <EntityProperty>
    Friend Property SecondaryAxisMaxValue As Expression
        Get
            Return _SecondaryAxisMaxValue
        End Get
        Set
            _SecondaryAxisMaxValue = Value
        End Set
    End Property

    ''' <summary>
    ''' The line color of the secondary axis (if any).
    ''' </summary>
    <EntityProperty>
    Friend Property SecondaryAxisLineColor As Expression
        Get
            Return _SecondaryAxisLineColor
        End Get
        Set
            _SecondaryAxisLineColor = Value
        End Set
    End Property

    ''' <summary>
    ''' The array of line colors for every series.
    ''' </summary>
    <EntityProperty>
    Friend Property SeriesLineColors As Expression
        Get
            Return _SeriesLineColors
        End Get
        Set
            _SeriesLineColors = Value
        End Set
    End Property

    ''' <summary>
    ''' The array of fill colors for every series.
    ''' </summary>
    <EntityProperty>
    Friend Property SeriesFillColors As Expression
        Get
            Return _SeriesFillColors
        End Get
        Set
            _SeriesFillColors = Value
        End Set
    End Property

    ''' <summary>
    ''' Specifies whether the second data column should be transformed to series or not.
    ''' </summary>
    <EntityProperty>
    Friend Property TransformSecondColumnToSeries As Boolean
        Get
            Return _TransformSecondColumnToSeries
        End Get
        Set
            _TransformSecondColumnToSeries = Value
        End Set
    End Property
#End Region

#Region "Shared Methods"
    ''' <summary>
    ''' Converts the specified value to a <see cref="Color"/> instance.
    ''' </summary>
    ''' <param name="pValue"></param>
    ''' <returns></returns>
    ''' <remark>If the specified value cannot be converted, the black color will be returned.</remark>
    Friend Shared Function ConvertToColor(pValue As Object) As Color
        ' Color instances pass through unchanged, and any other value is parsed as a CSS color
        ' value.
        If TypeOf pValue Is Color Then
            Return DirectCast(pValue, Color)
        Else
            Return ColorSupporter.FromCssColorValue(pValue)
        End If
    End Function

    ''' <summary>
    ''' Converts objects in the specified list to <see cref="Color"/> instances.
    ''' </summary>
    ''' <param name="pList"></param>
    Friend Shared Sub ConvertToColors(pList As ObjectList)
        ' All items are converted before the list is cleared, so a conversion that throws leaves
        ' pList untouched. The same list instance is refilled in the original order.
        Dim colors As New List(Of Color)
        For Each item In pList
            colors.Add(ConvertToColor(item))
        Next

        pList.Clear()

        For Each colorValue In colors
            pList.Add(colorValue)
        Next
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Prepares the necessary data in the specified table.
    ''' </summary>
    ''' <param name="pTable"></param>
    Friend Sub PrepareTable(pTable As DataTable)
        ' Without the flag, the table is left exactly as it was loaded.
        If TransformSecondColumnToSeries Then TransformSecondDimensionToSeries(pTable)
    End Sub

    ''' <summary>
    ''' Transforms the second dimension of data in the specified table to series (if it has two dimensions of which the second contains only one data column).
    ''' </summary>
    ''' <param name="pTable"></param>
    Private Shared Sub TransformSecondDimensionToSeries(pTable As DataTable)
        ' The pivot applies only to a non-empty table with exactly three columns: the first
        ' column, a second-dimension column and a value column. Any other table is left unchanged.
        If Not pTable.IsEmpty() AndAlso pTable.Columns.Count = 3 Then
            ' If any body row's second cell is neither a Filler nor a DataLeftHeader, the method
            ' exits before anything has been modified.
            For Each row In pTable.GetBodyRows()
                If row.Cells(1).Type <> DataTableCellType.Filler AndAlso row.Cells(1).Type <> DataTableCellType.DataLeftHeader Then Exit Sub
            Next
            ' Maps each distinct second-column value to its target column index, starting at 1 in
            ' first-seen order. For example, values A, B, A, C give A=1, B=2, C=3.
            Dim categories As Dictionary(Of Object, Integer) = New Dictionary(Of Object, Integer)
            Dim columnIndex = 0
            ' Pivot groups are computed before any cell, column or row is changed, so their row
            ' indexes refer to the original layout.
            Dim pivotGroups = pTable.CalculatePivotGroupsByCrossAxisIndex(DataTableCellType.DataLeftHeader)
            For Each row In pTable.GetBodyRows()
                Dim cell = row.Cells(1)
                If cell.Type <> DataTableCellType.Filler Then
                    If Not categories.ContainsKey(cell.Value) Then
                        categories.Add(cell.Value, 1 + categories.Count)
                        cell = Nothing
                    End If
                End If
            Next

            ' The result needs one column for the first dimension plus one per category, and three
            ' columns already exist. For example, 4 categories need 5 columns, so 2 are added.
            Dim columnCount = categories.Count - 2
            For i = 1 To columnCount
                pTable.Columns.Add(New DataTableColumn(DataTableColumnWidthType.DoNotSet))
            Next

            For Each row In pTable.Rows
                ' Every row, including the header row, is padded with empty Raw data cells up to
                ' one cell per category plus the first column. The existing cells are kept and
                ' overwritten later.
                Do While row.Cells.Count < categories.Count + 1
                    row.Cells.Add(New DataTableCell())
                    With row.Cells.Last
                        .Type = DataTableCellType.Data
                        .Value = Nothing
                        .ValueType = DataTableCellValueType.Raw
                        .Style = New EffectiveDataTableCellStyle
                    End With
                Loop
            Next

            ' The first row becomes the header row, with each category's value placed at its
            ' assigned column index.
            For Each category In categories
                With pTable.Rows.First.Cells(category.Value)
                    .Type = DataTableCellType.DataTopHeader
                    .Value = category.Key
                End With
            Next

            ' Row 0 is the header row, so output rows start at 1. Each top-level pivot group
            ' produces exactly one output row.
            Dim rowIndex = 1
            For Each pivotGroup In pivotGroups.First
                pTable.Rows(rowIndex).Cells.First.Value = pivotGroup.Value
                Dim filledIndexes As New HashSet(Of Integer)
                ' A group of one row has no child groups (only larger groups are split): its own
                ' row stands for its one category.
                For Each child In If(pivotGroup.Count > 1 OrElse pTable.Rows(pivotGroup.FirstIndex).Cells(1).Type = DataTableCellType.Filler, pivotGroup.ChildGroups.ToArray, {New DataTablePivotGroup(pivotGroup, DataTableCellType.DataLeftHeader, pivotGroup.FirstIndex, pivotGroup.FirstIndex, 1, pTable.Rows(pivotGroup.FirstIndex).Cells(1).Value)})
                    filledIndexes.Add(categories(child.Value))
                    With pTable.Rows(rowIndex).Cells(categories(child.Value))
                        .Type = DataTableCellType.Data
                        ' The value comes from the third column of the first source row of the
                        ' child group. FirstIndex is an index into the original rows.
                        .Value = pTable.Rows(child.FirstIndex).Cells(2).Value
                        .ValueType = DataTableCellValueType.Raw
                        .Style = New EffectiveDataTableCellStyle
                    End With
                Next
                ' Categories without a child in this group get an empty Raw data cell.
                For Each category In categories
                    If Not filledIndexes.Contains(category.Value) Then
                        With pTable.Rows(rowIndex).Cells(category.Value)
                            .Type = DataTableCellType.Data
                            .Value = Nothing
                            .ValueType = DataTableCellValueType.Raw
                            .Style = New EffectiveDataTableCellStyle
                        End With
                    End If
                Next
                rowIndex += 1
            Next

            ' Trailing rows are dropped until only the header row and one row per top-level group
            ' remain. For example, 6 body rows forming 3 groups leave 4 rows.
            Do Until pTable.Rows.Count = pivotGroups.First.Count + 1
                pTable.Rows.Remove(pTable.Rows.Last)
            Loop
            ' A single category needs two columns only: the old value column is dropped.
            If columnCount < 0 Then pTable.RemoveColumn(2)

        End If
    End Sub
#End Region

End Class
End Namespace
