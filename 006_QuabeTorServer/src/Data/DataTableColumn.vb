' Holds how a table column's width is determined: not set, automatic, or a pixel or percentage
' value computed by an expression. The constructors and the Set methods keep WidthType and
' WidthExpression consistent by clearing the expression for the two non-expression types. The
' instance EvaluateWidthExpression reads a single integer from the stored expression. The shared
' overload passes the column number and column count to a given expression and checks that every
' result is numeric.
Namespace Data

  Friend Class DataTableColumn

    Friend Property WidthType As DataTableColumnWidthType = DataTableColumnWidthType.DoNotSet
    Friend Property WidthExpression As Persistency.Entities.Expression = Nothing 'Applies only when 'Me.WidthType' is set to 'XXX_FROM_EXPRESSION'.

    ''' <summary>
    ''' This constructor refuses the expression-based types because they need an expression. An
    ''' unlisted width type leaves the DoNotSet defaults in place.
    ''' </summary>
    Friend Sub New(ByVal pWidthType As DataTableColumnWidthType)
      Select Case pWidthType
        Case Is = DataTableColumnWidthType.DoNotSet : Me.SetDoNotSetWidth()
        Case Is = DataTableColumnWidthType.Automatic : Me.SetAutomaticWidth()
        Case Is = DataTableColumnWidthType.PixelsFromExpression,
                  DataTableColumnWidthType.PercentageFromExpression : Throw New Exception("Width type 'Pixels From Expression' or 'PercentageFromExpression' cannot be set without providing a width expression.")
      End Select
    End Sub
    ''' <summary>
    ''' An expression passed with DoNotSet or Automatic is discarded, because those setters clear
    ''' WidthExpression.
    ''' </summary>
    Friend Sub New(ByVal pWidthType As DataTableColumnWidthType, ByVal pWidthExpression As Persistency.Entities.Expression)
      Select Case pWidthType
        Case Is = DataTableColumnWidthType.DoNotSet : Me.SetDoNotSetWidth()
        Case Is = DataTableColumnWidthType.Automatic : Me.SetAutomaticWidth()
        Case Is = DataTableColumnWidthType.PixelsFromExpression : Me.SetPixelsFromExpressionWidth(pWidthExpression)
        Case Is = DataTableColumnWidthType.PercentageFromExpression : Me.SetPercentagesFromExpressionWidth(pWidthExpression)
      End Select
    End Sub

    Friend Function GetCopy() As DataTableColumn
      ' Starting from DoNotSet avoids the one-argument constructor's exception. The initializer
      ' then copies both fields directly, so the copy refers to the same expression object.
      Return New DataTableColumn(DataTableColumnWidthType.DoNotSet) With {.WidthType = Me.WidthType,
                                                                          .WidthExpression = Me.WidthExpression}
    End Function

    Friend Sub SetDoNotSetWidth()
      Me.WidthType = DataTableColumnWidthType.DoNotSet
      Me.WidthExpression = Nothing
    End Sub

    Friend Sub SetAutomaticWidth()
      Me.WidthType = DataTableColumnWidthType.Automatic
      Me.WidthExpression = Nothing
    End Sub

    Friend Sub SetPixelsFromExpressionWidth(ByVal pExpression As Persistency.Entities.Expression)
      Me.WidthType = DataTableColumnWidthType.PixelsFromExpression
      Me.WidthExpression = pExpression
    End Sub

    Friend Sub SetPercentagesFromExpressionWidth(ByVal pExpression As Persistency.Entities.Expression)
      Me.WidthType = DataTableColumnWidthType.PercentageFromExpression
      Me.WidthExpression = pExpression
    End Sub

    Friend Function EvaluateWidthExpression() As Integer
      ' Evaluates without parameters and needs WidthExpression to be set, which the setters ensure
      ' only for the two expression width types.
      Return Me.WidthExpression.EvaluateScalar(Of Integer)()
    End Function
    Friend Shared Function EvaluateWidthExpression(ByVal pExpression As Persistency.Entities.Expression, ByVal pColumnNumber As Integer, ByVal pColumnCount As Integer) As Collections.ObjectList
      ' The expression receives parameters named ColumnNumber and ColumnCount, so one expression
      ' can yield a different width for each column.
      Dim lEvaluationResult = pExpression.Evaluate(New Persistency.Entities.Expression.ExpressionParameterValue("ColumnNumber", New Compilers.ExpressionCompilerTypeProvider.ExpressionValue(pColumnNumber)),
                                                   New Persistency.Entities.Expression.ExpressionParameterValue("ColumnCount", New Compilers.ExpressionCompilerTypeProvider.ExpressionValue(pColumnCount)))
      Dim lObjectList As Collections.ObjectList = lEvaluationResult.ToObjectList
      ' An empty result throws, and so does any item that is null or not numeric. Otherwise the
      ' whole list is returned unchanged, and it may hold several values.
      If lObjectList.Count = 0 Then Throw New Exception("The column width expression did not return any value.")
      For Each lItem In lObjectList
        If lItem Is Nothing Then Throw New Exception("The column width expression returned null.")
        If Not TypeSupporter.IsOfNumericType(lItem) Then Throw New Exception("The column width expression returned value '" & lItem.ToString & "' which is not numeric. Column widths need to be numeric.")
      Next
      Return lObjectList
    End Function

  End Class

End Namespace
