' Models one table row as an ordered list of cells plus a height setting, and answers questions
' about the row from its cells. HeightType and HeightExpression are changed together through the
' three Set…Height methods, so an expression is kept only while the type is PixelsFromExpression.
' The shared EvaluateHeightExpression runs a height expression against a table and validates every
' value it yields. ConvertToExpressionValueArray hands the cell values to expressions in 1-based
' order.
Imports QuabeTor.Server.Compilers
Imports QuabeTor.Server.Persistency.Entities

Namespace Data
  Friend Class DataTableRow

#Region "Construction and Destruction"

    Public Sub New()
      Me.HeightType = DataTableRowHeightType.DoNotSet
      Me.HeightExpression = Nothing
    End Sub

#End Region

#Region "Public Properties"

    Friend ReadOnly Property Cells As New List(Of DataTableCell)

    Friend Property HeightType As DataTableRowHeightType
    Friend Property HeightExpression As Expression

#End Region

#Region "Friend Methodes"

    ''' <summary>
    ''' A single TopHeader cell anywhere in the row makes the whole row a header row; a row with no
    ''' cells counts as body.
    ''' </summary>
    Friend Function GetRowArea() As DataTableArea
      For Each wCell In Me.Cells
        If wCell.Category = DataTableCellCategory.TopHeader Then
          Return DataTableArea.Header
        End If
      Next
      Return DataTableArea.Body
    End Function

    Friend Function ContainsAnyCell(ByVal pType As DataTableCellType) As Boolean
      For Each wCell In Me.Cells
        If wCell.Type = pType Then Return True
      Next
      Return False
    End Function

    ''' <summary>
    ''' An empty row returns False here rather than the vacuous True, so "only" always means at
    ''' least one matching cell.
    ''' </summary>
    Friend Function ContainsOnlyCells(ByVal pType As DataTableCellType) As Boolean
      If Me.Cells.Count = 0 Then Return False
      For Each wCell In Me.Cells
        If wCell.Type <> pType Then Return False
      Next
      Return True
    End Function

    Friend Function ContainsOnlyCells(ByVal pCategory As DataTableCellCategory) As Boolean
      If Me.Cells.Count = 0 Then Return False
      For Each wCell In Me.Cells
        If wCell.Category <> pCategory Then Return False
      Next
      Return True
    End Function

    ''' <summary>
    ''' Returns the new cell so the caller can fill it in place; it is the list's last element right
    ''' after the Add.
    ''' </summary>
    Friend Function AppendCell() As DataTableCell
      Me.Cells.Add(New DataTableCell)
      Return Cells.Last
    End Function

    Friend Sub SetDoNotSetHeight()
      Me.HeightType = DataTableRowHeightType.DoNotSet
      Me.HeightExpression = Nothing
    End Sub

    Friend Sub SetAutomaticHeight()
      Me.HeightType = DataTableRowHeightType.Automatic
      Me.HeightExpression = Nothing
    End Sub

    Friend Sub SetPixelsFromExpressionHeight(ByVal pExpression As Expression)
      Me.HeightType = DataTableRowHeightType.PixelsFromExpression
      Me.HeightExpression = pExpression
    End Sub

    ''' <summary>
    ''' Needs an expression set through SetPixelsFromExpressionHeight; in the other height modes
    ''' HeightExpression is Nothing.
    ''' </summary>
    Friend Function EvaluateHeightExpression() As Integer
      Return Me.HeightExpression.EvaluateScalar(Of Integer)()
    End Function

    ''' <summary>
    ''' The expression sees RowNumber, RowCount (taken from pTable.Rows.Count) and the table itself.
    ''' Several values may come back and all are returned. An empty result, a null entry or any
    ''' non-numeric entry throws, so the caller gets either a fully numeric list or an exception.
    ''' </summary>
    Friend Shared Function EvaluateHeightExpression(ByVal pExpression As Expression, ByVal pTable As DataTable, ByVal pRowNumber As Integer) As Server.Collections.ObjectList
      Dim wResult As Server.Collections.ObjectList = Nothing

      wResult = pExpression.Evaluate(
        New Expression.ExpressionParameterValue("RowNumber", New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pRowNumber})),
        New Expression.ExpressionParameterValue("RowCount", New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pTable.Rows.Count})),
        New Expression.ExpressionParameterValue("Table", New ExpressionCompilerTypeProvider.ExpressionDataTable(pTable))
      ).ToObjectList
      If wResult.Count = 0 Then
        Throw New Exception("The row height expression did not return any value.")
      Else
        For Each wHeight In wResult
          If wHeight Is Nothing Then
            Throw New Exception("The row height expression returned null.")
          End If
          If Not TypeSupporter.IsOfNumericType(wHeight) Then
            Throw New Exception("The row height expression returned value '" & wHeight.ToString & "' which is not numeric. Row heights need to be numeric.")
          End If
        Next
      End If

      Return wResult
    End Function

    Friend Function ConvertToExpressionValueArray() As ExpressionCompilerTypeProvider.ExpressionValue()
      Dim wResult As New List(Of ExpressionCompilerTypeProvider.ExpressionValue)
      ' Placeholder at index 0 so cell n sits at index n; a row with 3 cells yields an array of
      ' length 4, with the first cell at index 1.
      wResult.Add(Nothing) 'index base is 1
      For Each wCell In Me.Cells
        wResult.Add(New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {wCell.Value}))
      Next
      Return wResult.ToArray
    End Function

#End Region

  End Class

End Namespace
