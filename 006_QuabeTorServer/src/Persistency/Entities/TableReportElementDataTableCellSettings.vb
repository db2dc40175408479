' Persisted rule for the cells of a table report element: which cells it selects, what value they
' get and how styles are applied. The Selector value decides which of the stored criteria count:
' cell types, column and row number ranges, or a custom condition expression.
' FromDefaultFallbackSettings builds a catch-all rule that keeps the original styling.
' GetAvailableExpressionParameterValues supplies the named values that an expression can read for
' a single cell.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class TableReportElementDataTableCellSettings
    Inherits ComponentEntity

    ''' <summary>
    ''' Backed by Byte and stored through the Selector property, so the numbers given to existing
    ''' members must stay as they are.
    ''' </summary>
    Friend Enum TableReportElementDataTableCellSettingsCellSelector As Byte
      Fallback = 0
      ByCellType = 1
      ByColumnNumber = 2
      ByColumnNumberAndCellType = 3
      ByRowNumber = 4
      ByRowNumberAndCellType = 5
      ByRowAndColumnNumber = 6
      ByCustomCondition = 7
    End Enum

#Region "Properties"

#Region "Persisted"

#Region "Name"
    <EntityProperty()>
    Friend Property Name As String = String.Empty
#End Region

#Region "Selector"
    <EntityProperty()>
    Friend Property Selector As TableReportElementDataTableCellSettingsCellSelector = TableReportElementDataTableCellSettingsCellSelector.ByCellType
#End Region

#Region "SelectorCellTypes"
    <EntityProperty()>
    Friend Property SelectorCellTypes As Data.DataTableCellType() = {}
#End Region

#Region "SelectorFromColumnNumber"
    ''' <summary>
    ''' Column and row numbers start at 1, the same base as the RowNumber and ColumnNumber values
    ''' built below from index + 1.
    ''' </summary>
    <EntityProperty()>
    Friend Property SelectorFromColumnNumber As Integer = 1
#End Region

#Region "SelectorToColumnNumber"
    <EntityProperty()>
    Friend Property SelectorToColumnNumber As Integer = 1
#End Region

#Region "SelectorFromRowNumber"
    <EntityProperty()>
    Friend Property SelectorFromRowNumber As Integer = 1
#End Region

#Region "SelectorToRowNumber"
    <EntityProperty()>
    Friend Property SelectorToRowNumber As Integer = 1
#End Region

#Region "SelectorCondition"
    <EntityProperty()>
    Friend Property SelectorCondition As Expression = Nothing
#End Region

#Region "CellValue"
    <EntityProperty()>
    Friend Property CellValue As Expression = Nothing
#End Region

#Region "StyleApplicationSettings"
    <EntityProperty()>
    Friend Property StyleApplicationSettings As New DataTableCellStyleApplicationSettings
#End Region

#End Region

#Region "Not Persisted"

#End Region

#End Region

    ''' <summary>
    ''' The Fallback selector has no ranges or condition. The style settings made by the initializer
    ''' are replaced with a fresh instance whose mode is KeepOriginal, so the default rule leaves
    ''' cell styling unchanged.
    ''' </summary>
    Friend Shared Function FromDefaultFallbackSettings() As TableReportElementDataTableCellSettings
      Dim lSettings As New TableReportElementDataTableCellSettings
      lSettings.Selector = TableReportElementDataTableCellSettingsCellSelector.Fallback
      lSettings.CellValue = Nothing
      lSettings.StyleApplicationSettings = New DataTableCellStyleApplicationSettings
      lSettings.StyleApplicationSettings.ApplicationMode = Persistency.Entities.StyleApplicationSettings(Of DataTableCellStyle, GlobalDataTableCellStyle).StyleApplicationMode.KeepOriginal

      Return lSettings
    End Function

    ''' <summary>
    ''' pRowIndex and pColumnIndex are zero-based and must point at an existing cell. Numbers are
    ''' passed on 1-based. Example: pRowIndex 2 gives RowNumber 3, IsOddRowNumber True and
    ''' IsEvenRowNumber False.
    ''' </summary>
    Friend Shared Function GetAvailableExpressionParameterValues(pTable As Data.DataTable, pRowIndex As Integer, pColumnIndex As Integer) As IEnumerable(Of Expression.ExpressionParameterValue)
      Dim lParameters As New List(Of Expression.ExpressionParameterValue)
      With lParameters
        .Add(New Expression.ExpressionParameterValue("Table", New Server.Compilers.ExpressionCompilerTypeProvider.ExpressionDataTable(pTable)))
        ' The cell's raw value and its type are wrapped unchanged, so a condition can test either
        ' one.
        .Add(New Expression.ExpressionParameterValue("CellValue", New Server.Compilers.ExpressionCompilerTypeProvider.ExpressionValue(pTable.Rows(pRowIndex).Cells(pColumnIndex).Value)))
        .Add(New Expression.ExpressionParameterValue("CellType", New Server.Compilers.ExpressionCompilerTypeProvider.ExpressionValue(pTable.Rows(pRowIndex).Cells(pColumnIndex).Type)))
        .Add(New Expression.ExpressionParameterValue("RowNumber", New Server.Compilers.ExpressionCompilerTypeProvider.ExpressionValue(pRowIndex + 1)))
        ' RowCount and ColumnCount cover the whole table, not just the cells this rule matches.
        .Add(New Expression.ExpressionParameterValue("RowCount", New Server.Compilers.ExpressionCompilerTypeProvider.ExpressionValue(pTable.Rows.Count)))
        .Add(New Expression.ExpressionParameterValue("ColumnNumber", New Server.Compilers.ExpressionCompilerTypeProvider.ExpressionValue(pColumnIndex + 1)))
        .Add(New Expression.ExpressionParameterValue("ColumnCount", New Server.Compilers.ExpressionCompilerTypeProvider.ExpressionValue(pTable.Columns.Count)))
        .Add(New Expression.ExpressionParameterValue("IsEvenRowNumber", New Server.Compilers.ExpressionCompilerTypeProvider.ExpressionValue((pRowIndex + 1) Mod 2 = 0)))
        .Add(New Expression.ExpressionParameterValue("IsOddRowNumber", New Server.Compilers.ExpressionCompilerTypeProvider.ExpressionValue((pRowIndex + 1) Mod 2 <> 0)))
      End With

      Return lParameters
    End Function

  End Class
End Namespace
