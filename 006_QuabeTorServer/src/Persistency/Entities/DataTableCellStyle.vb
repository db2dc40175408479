' Holds a data table cell's formatting as one typed style property per attribute: font, text
' color, format, wrapping, alignment, background, and line type, width and color for each border
' side, plus padding per side. The constructor gives every attribute its own property object, so
' code can call SetConstant on any of them without a Nothing check. FromCssStyle builds such a
' style from a parsed CSS style. It starts from all-unset, lays down no-border and zero-padding
' baselines, then copies over each CSS property that is present.
' GetAvailableExpressionParameterValues supplies the named values that expressions evaluated for
' one particular cell of a table can refer to.
Imports QuabeTor.Server.Compilers.ExpressionCompilerTypeProvider
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Web

Namespace Persistency.Entities
  Friend Class DataTableCellStyle
    Inherits Style

    ''' <summary>
    ''' Each property receives a fresh instance rather than a shared one, so setting a constant on
    ''' one attribute, such as TopBorderWidth, never affects another of the same type, such as
    ''' BottomBorderWidth; FromCssStyle depends on all of these being non-Nothing.
    ''' </summary>
    Public Sub New()
      FontName = New StringStyleProperty
      FontSize = New Int16StyleProperty
      FontBold = New BooleanStyleProperty
      FontItalic = New BooleanStyleProperty
      FontUnderlined = New BooleanStyleProperty
      TextColor = New ColorStyleProperty
      Format = New StringStyleProperty
      WrapText = New BooleanStyleProperty
      HorizontalContentAlignment = New HorizontalContentAlignmentStyleProperty
      VerticalContentAlignment = New VerticalContentAlignmentStyleProperty
      BackgroundPattern = New TexturePatternStyleProperty
      BackgroundColor = New ColorStyleProperty
      TopBorderLineType = New LineTypeStyleProperty
      TopBorderWidth = New Int16StyleProperty
      TopBorderColor = New ColorStyleProperty
      BottomBorderLineType = New LineTypeStyleProperty
      BottomBorderWidth = New Int16StyleProperty
      BottomBorderColor = New ColorStyleProperty
      LeftBorderLineType = New LineTypeStyleProperty
      LeftBorderWidth = New Int16StyleProperty
      LeftBorderColor = New ColorStyleProperty
      RightBorderLineType = New LineTypeStyleProperty
      RightBorderWidth = New Int16StyleProperty
      RightBorderColor = New ColorStyleProperty
      TopPadding = New Int16StyleProperty
      BottomPadding = New Int16StyleProperty
      LeftPadding = New Int16StyleProperty
      RightPadding = New Int16StyleProperty
    End Sub


    ''' <summary>
    ''' The properties follow the constructor's order and grouping, with borders grouped as line
    ''' type, width and color per side, top, bottom, left, right, and paddings in the same side
    ''' order.
    ''' </summary>
    <EntityProperty()>
    Friend Property FontName As StringStyleProperty

    <EntityProperty()>
    Friend Property FontSize As Int16StyleProperty

    <EntityProperty()>
    Friend Property FontBold As BooleanStyleProperty

    <EntityProperty()>
    Friend Property FontItalic As BooleanStyleProperty

    <EntityProperty()>
    Friend Property FontUnderlined As BooleanStyleProperty

    <EntityProperty()>
    Friend Property TextColor As ColorStyleProperty

    <EntityProperty()>
    Friend Property Format As StringStyleProperty

    <EntityProperty()>
    Friend Property WrapText As BooleanStyleProperty

    <EntityProperty()>
    Friend Property HorizontalContentAlignment As HorizontalContentAlignmentStyleProperty

    <EntityProperty()>
    Friend Property VerticalContentAlignment As VerticalContentAlignmentStyleProperty

    <EntityProperty()>
    Friend Property BackgroundPattern As TexturePatternStyleProperty

    <EntityProperty()>
    Friend Property BackgroundColor As ColorStyleProperty

    <EntityProperty()>
    Friend Property TopBorderLineType As LineTypeStyleProperty

    <EntityProperty()>
    Friend Property TopBorderWidth As Int16StyleProperty

    <EntityProperty()>
    Friend Property TopBorderColor As ColorStyleProperty

    <EntityProperty()>
    Friend Property BottomBorderLineType As LineTypeStyleProperty

    <EntityProperty()>
    Friend Property BottomBorderWidth As Int16StyleProperty

    <EntityProperty()>
    Friend Property BottomBorderColor As ColorStyleProperty

    <EntityProperty()>
    Friend Property LeftBorderLineType As LineTypeStyleProperty

    <EntityProperty()>
    Friend Property LeftBorderWidth As Int16StyleProperty

    <EntityProperty()>
    Friend Property LeftBorderColor As ColorStyleProperty

    <EntityProperty()>
    Friend Property RightBorderLineType As LineTypeStyleProperty

    <EntityProperty()>
    Friend Property RightBorderWidth As Int16StyleProperty

    <EntityProperty()>
    Friend Property RightBorderColor As ColorStyleProperty

    <EntityProperty()>
    Friend Property TopPadding As Int16StyleProperty

    <EntityProperty()>
    Friend Property BottomPadding As Int16StyleProperty

    <EntityProperty()>
    Friend Property LeftPadding As Int16StyleProperty

    <EntityProperty()>
    Friend Property RightPadding As Int16StyleProperty

    ''' <summary>
    ''' Converts CSS into a cell style that only sets the attributes the CSS provides, plus fixed
    ''' border and padding baselines; pCssStyle must not be Nothing, because its properties are read
    ''' without a check.
    ''' </summary>
    Friend Shared Function FromCssStyle(pCssStyle As CssStyle) As DataTableCellStyle

      Dim vResult As New DataTableCellStyle

      ' Clearing everything first means attributes with no CSS counterpart (bold, italic,
      ' underline, wrap, format, background) and CSS properties that are absent stay unset instead
      ' of taking a value.
      vResult.SetAllPropertiesToDoNotSet()
      ' Borders default to no line and padding to zero before the CSS is read; these calls must
      ' come before the CSS blocks below, which overwrite them only when the CSS gives a value, so
      ' a CSS without any border-style still yields explicit no-border cells.
      vResult.TopBorderLineType.SetConstant(LineType.None)
      vResult.BottomBorderLineType.SetConstant(LineType.None)
      vResult.LeftBorderLineType.SetConstant(LineType.None)
      vResult.RightBorderLineType.SetConstant(LineType.None)
      vResult.TopPadding.SetConstant(0.0)
      vResult.BottomPadding.SetConstant(0.0)
      vResult.LeftPadding.SetConstant(0.0)
      vResult.RightPadding.SetConstant(0.0)

      ' Each block below is guarded the same way: a CSS property that is Nothing leaves the target
      ' with whatever the lines above gave it.
      If pCssStyle.FontFamilyProperty IsNot Nothing Then
        vResult.FontName.SetConstant(pCssStyle.FontFamilyProperty.Text)
      End If
      If pCssStyle.FontSizeProperty IsNot Nothing Then
        ' Pixel sizes are rounded to a whole number by CInt and then converted to points, so a
        ' value of 13.6 becomes 14 before conversion; point sizes are copied directly, and any
        ' other length type leaves FontSize unset.
        Select Case pCssStyle.FontSizeProperty.Type
          Case CssStyleLengthValueProperty.LengthType.Pixels
            vResult.FontSize.SetConstant(CssSupporter.ConvertPixelsToPoints(CInt(pCssStyle.FontSizeProperty.Value)))
          Case CssStyleLengthValueProperty.LengthType.Points
            vResult.FontSize.SetConstant(pCssStyle.FontSizeProperty.Value)
        End Select
      End If
      If pCssStyle.ColorProperty IsNot Nothing Then
        vResult.TextColor.SetConstant(pCssStyle.ColorProperty.Color)
      End If
      If pCssStyle.TextAlignProperty IsNot Nothing Then
        vResult.HorizontalContentAlignment.SetConstant(pCssStyle.TextAlignProperty.ToHorizontalContentAlignment())
      End If
      If pCssStyle.VerticalAlignProperty IsNot Nothing Then
        vResult.VerticalContentAlignment.SetConstant(pCssStyle.VerticalAlignProperty.ToVerticalContentAlignment())
      End If
      If pCssStyle.BorderTopColorProperty IsNot Nothing Then
        vResult.TopBorderColor.SetConstant(pCssStyle.BorderTopColorProperty.Color)
      End If
      ' A CSS border style replaces the None baseline set above; color, style and width of a side
      ' are read independently, so CSS may set a color while the line type stays None.
      If pCssStyle.BorderTopStyleProperty IsNot Nothing Then
        vResult.TopBorderLineType.SetConstant(pCssStyle.BorderTopStyleProperty.ToLineType)
      End If
      ' Border widths take the raw Value without looking at its length type, unlike the font size,
      ' so the number is stored whatever unit it was given in.
      If pCssStyle.BorderTopWidthProperty IsNot Nothing Then
        vResult.TopBorderWidth.SetConstant(pCssStyle.BorderTopWidthProperty.Value)
      End If
      If pCssStyle.BorderBottomColorProperty IsNot Nothing Then
        vResult.BottomBorderColor.SetConstant(pCssStyle.BorderBottomColorProperty.Color)
      End If
      If pCssStyle.BorderBottomStyleProperty IsNot Nothing Then
        vResult.BottomBorderLineType.SetConstant(pCssStyle.BorderBottomStyleProperty.ToLineType)
      End If
      If pCssStyle.BorderBottomWidthProperty IsNot Nothing Then
        vResult.BottomBorderWidth.SetConstant(pCssStyle.BorderBottomWidthProperty.Value)
      End If
      If pCssStyle.BorderLeftColorProperty IsNot Nothing Then
        vResult.LeftBorderColor.SetConstant(pCssStyle.BorderLeftColorProperty.Color)
      End If
      If pCssStyle.BorderLeftStyleProperty IsNot Nothing Then
        vResult.LeftBorderLineType.SetConstant(pCssStyle.BorderLeftStyleProperty.ToLineType)
      End If
      If pCssStyle.BorderLeftWidthProperty IsNot Nothing Then
        vResult.LeftBorderWidth.SetConstant(pCssStyle.BorderLeftWidthProperty.Value)
      End If
      If pCssStyle.BorderRightColorProperty IsNot Nothing Then
        vResult.RightBorderColor.SetConstant(pCssStyle.BorderRightColorProperty.Color)
      End If
      If pCssStyle.BorderRightStyleProperty IsNot Nothing Then
        vResult.RightBorderLineType.SetConstant(pCssStyle.BorderRightStyleProperty.ToLineType)
      End If
      If pCssStyle.BorderRightWidthProperty IsNot Nothing Then
        vResult.RightBorderWidth.SetConstant(pCssStyle.BorderRightWidthProperty.Value)
      End If
      ' Padding values are also copied as raw numbers without a length-type check, replacing the
      ' zero baseline only for sides the CSS names.
      If pCssStyle.PaddingTopProperty IsNot Nothing Then
        vResult.TopPadding.SetConstant(pCssStyle.PaddingTopProperty.Value)
      End If
      If pCssStyle.PaddingBottomProperty IsNot Nothing Then
        vResult.BottomPadding.SetConstant(pCssStyle.PaddingBottomProperty.Value)
      End If
      If pCssStyle.PaddingLeftProperty IsNot Nothing Then
        vResult.LeftPadding.SetConstant(pCssStyle.PaddingLeftProperty.Value)
      End If
      If pCssStyle.PaddingRightProperty IsNot Nothing Then
        vResult.RightPadding.SetConstant(pCssStyle.PaddingRightProperty.Value)
      End If

      Return vResult

    End Function

    ''' <summary>
    ''' Builds the parameter list for the cell at zero-based pRowIndex and pColumnIndex; both
    ''' indexes must address an existing cell, since the cell is read directly. Row and column
    ''' numbers are exposed one-based: for pRowIndex 3 the list holds RowNumber 4, IsEvenRowNumber
    ''' True and IsOddRowNumber False, and for pRowIndex 0 it holds RowNumber 1 with IsOddRowNumber
    ''' True.
    ''' </summary>
    Friend Shared Function GetAvailableExpressionParameterValues(pTable As DataTable, pRowIndex As Int32, pColumnIndex As Int32) As IEnumerable(Of Expression.ExpressionParameterValue)
      Dim vResult As New List(Of Expression.ExpressionParameterValue)
      With vResult
        .Add(New Expression.ExpressionParameterValue("CellValue", New ExpressionValue(pTable.Rows(pRowIndex).Cells(pColumnIndex).Value)))
        .Add(New Expression.ExpressionParameterValue("CellType", New ExpressionValue(pTable.Rows(pRowIndex).Cells(pColumnIndex).Type)))
        .Add(New Expression.ExpressionParameterValue("IsEvenRowNumber", New ExpressionValue((pRowIndex + 1) Mod 2 = 0)))
        .Add(New Expression.ExpressionParameterValue("IsOddRowNumber", New ExpressionValue((pRowIndex + 1) Mod 2 <> 0)))
        ' The result of TypeSupporter.IsOfNumericType is passed as returned, without being wrapped
        ' in a new ExpressionValue like the other entries.
        .Add(New Expression.ExpressionParameterValue("IsCellValueNumeric", TypeSupporter.IsOfNumericType(pTable.Rows(pRowIndex).Cells(pColumnIndex).Value)))
        .Add(New Expression.ExpressionParameterValue("RowNumber", New ExpressionValue(pRowIndex + 1)))
        .Add(New Expression.ExpressionParameterValue("RowCount", New ExpressionValue(pTable.Rows.Count)))
        .Add(New Expression.ExpressionParameterValue("ColumnNumber", New ExpressionValue(pColumnIndex + 1)))
        .Add(New Expression.ExpressionParameterValue("ColumnCount", New ExpressionValue(pTable.Columns.Count)))
        ' Besides the values for this cell, expressions also get the whole table wrapped as an
        ' ExpressionDataTable and a KeepOriginal indicator object that carries no data from the
        ' table.
        .Add(New Expression.ExpressionParameterValue("Table", New ExpressionDataTable(pTable)))
        .Add(New Expression.ExpressionParameterValue("KeepOriginal", New ExpressionKeepOriginalStylePropertyValueIndicator))
      End With
      Return vResult
    End Function

  End Class

End Namespace
