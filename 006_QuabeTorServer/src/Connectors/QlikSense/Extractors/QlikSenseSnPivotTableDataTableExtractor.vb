' Converts a pivot-table visualization into the server's DataTable, filling in cell values and
' styles. The constructor resolves a regular and a semi-bold variant of the app's theme font once.
' PrepareExtraction pushes the expansion and indentation parameters into the hypercube.
' ExtractDataTableCell turns URL dimension cells into hyperlinks and image dimension cells into
' images. ExtractDataTableCellStyle applies a fixed baseline style to each cell and then layers
' the visualization's settings and the attribute colors on top. ApplyStyles works on a whole
' table, using the cell types and Image values that the per-cell methods produced.
Imports System.Drawing

Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Fonts


Namespace Connectors.QlikSense.Extractors


  ''' <summary>
  ''' PrepareExtraction and both cell overrides start from the base result and then adjust it.
  ''' ApplyStyles does all of its work here and does not call the base.
  ''' </summary>
  Friend Class QlikSenseSnPivotTableDataTableExtractor
    Inherits QlikSenseDataTableExtractor


#Region "Private definitions"

    ''' <summary>
    ''' Dark gray (64/64/64) used as the baseline text color of every cell and as the fallback text
    ''' color of the dimension header cells in ApplyStyles.
    ''' </summary>
    Private Shared _DefaultTextColor As Color = Color.FromArgb(64, 64, 64)
    ''' <summary>
    ''' Light gray drawn on all four borders of every cell by ExtractDataTableCellStyle.
    ''' </summary>
    Private Shared _DefaultNormalBorderColor As Color = Color.FromArgb(242, 242, 242)
    ''' <summary>
    ''' Darker gray that ApplyStyles uses for the separator under the last header row and right of
    ''' the last column before the body.
    ''' </summary>
    Private Shared _DefaultHeaderBorderColor As Color = Color.FromArgb(166, 166, 166)

#End Region

#Region "Private properties"

    ''' <summary>
    ''' Narrows the base visualization to the pivot-table model. The DirectCast throws
    ''' InvalidCastException if the extractor was built with any other visualization type.
    ''' </summary>
    Private ReadOnly Property Visualization As QsSnPivotTable
      Get
        Return DirectCast(MyBase.Visualization, QsSnPivotTable)
      End Get
    End Property

#End Region

#Region "Private properties"

    ''' <summary>
    ''' Both values are set once in the constructor from the app's theme font. The regular one
    ''' supplies the baseline font name, and the semi-bold one is used for totals, subtotals and
    ''' header rows and columns.
    ''' </summary>
    Private ReadOnly Property DefaultFontSettings As FontSettings = Nothing
    Private ReadOnly Property DefaultBoldFontSettings As FontSettings = Nothing

    Private Shared ReadOnly Property DefaultTextColor As Color
      Get
        Return _DefaultTextColor
      End Get
    End Property

    Private Shared ReadOnly Property DefaultNormalBorderColor As Color
      Get
        Return _DefaultNormalBorderColor
      End Get
    End Property

    Private Shared ReadOnly Property DefaultHeaderBorderColor As Color
      Get
        Return _DefaultHeaderBorderColor
      End Get
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' The theme font variants are resolved once here, so every cell styled later reuses the same
    ''' names. Writing to the backing fields is what fills the two ReadOnly auto-properties.
    ''' </summary>
    Friend Sub New(pAppConnector As QsAppConnector, pDatasourceObject As Persistency.Entities.DatasourceObject, pVisualization As QsVisualization, pParameters As NamedValueCollection, pSettings As NamedValueCollection)
      MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pParameters, pSettings)
      Me._DefaultFontSettings = FontSupporter.EvaluateRegularFont(pAppConnector.CurrentThemeFont)
      Me._DefaultBoldFontSettings = FontSupporter.EvaluateSemiBoldFont(pAppConnector.CurrentThemeFont)
    End Sub

#End Region

#Region "Protected methods"

    ''' <summary>
    ''' Runs after the base preparation. Each parameter falls back to False or 0 when the request
    ''' does not supply it, and the last configuration argument is passed as Nothing.
    ''' </summary>
    Protected Overrides Sub PrepareExtraction()
      MyBase.PrepareExtraction()
      Me.Visualization.HyperCube.ApplyConfiguration(New QsHyperCubeConfiguration(Me.Parameters.GetFirstValueAs(Of Boolean)("IndentRows", False),
                                                                                 Me.Parameters.GetFirstValueAs(Of Boolean)("ExpandAllTopDimensions", False),
                                                                                 Me.Parameters.GetFirstValueAs(Of Integer)("TopDimensionExpansionLevel", 0),
                                                                                 Me.Parameters.GetFirstValueAs(Of Boolean)("ExpandAllLeftDimensions", False),
                                                                                 Me.Parameters.GetFirstValueAs(Of Integer)("LeftDimensionExpansionLevel", 0),
                                                                                 Nothing))
    End Sub

    ''' <summary>
    ''' Refines the base cell in two cases: data cells of a URL dimension become hyperlinks, and
    ''' left-header cells of an image dimension become images. Any other cell is returned as the
    ''' base built it.
    ''' </summary>
    Protected Overrides Function ExtractDataTableCell(pQsCell As QsDataTableCell, pNumberFormattingInfo As NumberFormattingInfo, pSuggestedFormatStrings As List(Of String)) As DataTableCell
      Dim cell As DataTableCell = Nothing

      cell = MyBase.ExtractDataTableCell(pQsCell, pNumberFormattingInfo, pSuggestedFormatStrings)
      If cell.Type = DataTableCellType.Data Then
        If pQsCell.Dimension IsNot Nothing AndAlso pQsCell.Dimension.RepresentationType = QsRepresentationType.Url Then
          ' A null value becomes a Raw cell with no value, so no hyperlink is produced without a
          ' target.
          If pQsCell.IsNull Then
            cell.Value = Nothing
            cell.ValueType = DataTableCellValueType.Raw
          Else
            Select Case pQsCell.Dimension.UrlPosition
              ' Every cell of the dimension shows the same configured label, and the cell's own
              ' text is the link target.
              Case QsUrlPosition.Dimension
                cell.Value = pQsCell.Dimension.HyperlinkLabel
                cell.HyperlinkUrl = pQsCell.Value.Text
                cell.ValueType = DataTableCellValueType.Hyperlink

              ' The visible text stays the cell text, and the link comes from the attribute whose
              ' expression id is "url". Ids and attributes are matched by position i, and the
              ' Count check skips ids that have no attribute at that index. If several ids are
              ' "url", the last one wins. If none are, HyperlinkUrl keeps what the base set, but
              ' the type still becomes Hyperlink.
              Case QsUrlPosition.Attribute
                cell.Value = pQsCell.Value.Text
                For i As Integer = 0 To pQsCell.Dimension.AttributeExpressionIds.Count - 1
                  If pQsCell.Dimension.AttributeExpressionIds(i) = "url" AndAlso pQsCell.Attributes.Count - 1 >= i Then
                    cell.HyperlinkUrl = pQsCell.Attributes.GetAttribute(i).Text
                  End If
                Next
                cell.ValueType = DataTableCellValueType.Hyperlink
            End Select
          End If
        End If
      End If

      If cell.Type = DataTableCellType.DataLeftHeader Then
        If pQsCell.Dimension IsNot Nothing AndAlso pQsCell.Dimension.RepresentationType = QsRepresentationType.Image Then
          Select Case pQsCell.Dimension.ImageRepresentationType
            ' Every cell of the dimension loads the same ImageUrl. A "data:" prefix marks an
            ' inline base64 data URI, and any other value is downloaded.
            Case QsImageRepresentationType.DataContainsLabel
              If pQsCell.Dimension.ImageUrl.StartsWith("data:") Then
                cell.Value = ImageSupporter.ConvertBase64ToImage(pQsCell.Dimension.ImageUrl)
              Else
                cell.Value = Network.NetworkSupporter.DownloadImage(pQsCell.Dimension.ImageUrl)
              End If
              ' When decoding or downloading yields Nothing, the cell falls back to Raw with no
              ' value. For header cells, ExtractDataTableCellStyle later restores the text,
              ' because it only skips Hyperlink, Image and Graphic cells.
              If cell.Value Is Nothing Then
                cell.ValueType = DataTableCellValueType.Raw
              Else
                cell.ValueType = DataTableCellValueType.Image
              End If

            ' Here the cell's own value is the image source. A cell with no value is left
            ' untouched.
            Case QsImageRepresentationType.DataContainsUrl
              If cell.Value IsNot Nothing Then
                If cell.Value.ToString.StartsWith("data:") Then
                  cell.Value = ImageSupporter.ConvertBase64ToImage(cell.Value.ToString)
                Else
                  cell.Value = Network.NetworkSupporter.DownloadImage(cell.Value.ToString)
                End If
                If cell.Value Is Nothing Then
                  cell.ValueType = DataTableCellValueType.Raw
                Else
                  cell.ValueType = DataTableCellValueType.Image
                End If
              End If
          End Select
        End If
      End If

      Return cell
    End Function

    ''' <summary>
    ''' Styling is applied in layers, and each later block overwrites the properties it touches. The
    ''' order is: base style, fixed baseline, bold totals, alignment, dimension values, measure
    ''' headers, total values, dimension attribute colors, measure attribute colors, image
    ''' alignment.
    ''' </summary>
    Protected Overrides Sub ExtractDataTableCellStyle(pCell As DataTableCell, pQsCell As QsDataTableCell, pQsRow As QsDataTableRow)
      Dim cellColor As Color = Color.Empty

      MyBase.ExtractDataTableCellStyle(pCell, pQsCell, pQsRow)
      ' Header cells show the raw displayed text rather than the value the base produced.
      ' Hyperlink, image and graphic values are kept, so the work of ExtractDataTableCell
      ' survives.
      If pQsCell.Type = QsDataTableCellType.DataLeftHeader OrElse pQsCell.Type = QsDataTableCellType.DataTopHeader OrElse pQsCell.Type = QsDataTableCellType.SubTotalsLeftHeader OrElse pQsCell.Type = QsDataTableCellType.SubTotalsTopHeader OrElse pQsCell.Type = QsDataTableCellType.TotalsLeftHeader OrElse pQsCell.Type = QsDataTableCellType.TotalsTopHeader Then
        If pCell.ValueType <> DataTableCellValueType.Hyperlink AndAlso pCell.ValueType <> DataTableCellValueType.Image AndAlso pCell.ValueType <> DataTableCellValueType.Graphic Then
          pCell.Value = pQsCell.Value.Text
        End If
      End If

      ' This baseline overwrites whatever the base set for these properties: 10 pt regular theme
      ' font, wrapped text, 1-pixel solid light borders, 5-pixel padding and vertical centering.
      With pCell.Style
        .FontSize.SetValue(10)
        .FontBold.SetValue(False)
        .FontItalic.SetValue(False)
        .FontUnderlined.SetValue(False)
        .FontName.SetValue(Me.DefaultFontSettings.Name)
        .WrapText.SetValue(True)
        .TextColor.SetValue(DefaultTextColor)
        .TopBorderColor.SetValue(DefaultNormalBorderColor)
        .TopBorderLineType.SetValue(LineType.SingleSolid)
        .TopBorderWidth.SetValue(1)
        .BottomBorderColor.SetValue(DefaultNormalBorderColor)
        .BottomBorderLineType.SetValue(LineType.SingleSolid)
        .BottomBorderWidth.SetValue(1)
        .LeftBorderColor.SetValue(DefaultNormalBorderColor)
        .LeftBorderLineType.SetValue(LineType.SingleSolid)
        .LeftBorderWidth.SetValue(1)
        .RightBorderColor.SetValue(DefaultNormalBorderColor)
        .RightBorderLineType.SetValue(LineType.SingleSolid)
        .RightBorderWidth.SetValue(1)
        .TopPadding.SetValue(5)
        .BottomPadding.SetValue(5)
        .LeftPadding.SetValue(5)
        .RightPadding.SetValue(5)
        .VerticalContentAlignment.SetValue(VerticalContentAlignment.Middle)
      End With
      ' Only Data cells get the measure value text color here. Totals and subtotals keep the
      ' baseline color unless a later block changes it.
      If pCell.Type = DataTableCellType.Data AndAlso Me.Visualization.HasMeasureValueTextColor Then
        pCell.Style.TextColor.SetValue(Me.Visualization.MeasureValueTextColor)
      End If

      ' The type test uses the source cell type, so total and subtotal headers get the semi-bold
      ' theme font whatever type the base mapped them to.
      If pQsCell.Type = QsDataTableCellType.TotalsTopHeader OrElse pQsCell.Type = QsDataTableCellType.TotalsLeftHeader OrElse pQsCell.Type = QsDataTableCellType.SubTotalsLeftHeader OrElse pQsCell.Type = QsDataTableCellType.SubTotalsTopHeader Then
        pCell.Style.FontName.SetValue(Me.DefaultBoldFontSettings.Name)
        pCell.Style.FontBold.SetValue(Me.DefaultBoldFontSettings.Bold)
      End If

      With pCell.Style
        ' Without a value provider, horizontal alignment is left as the base set it, apart from
        ' the later overrides.
        If pQsCell.ValueProvider IsNot Nothing Then
          ' Measure names in the top header are always centered, whatever alignment the provider
          ' reports.
          If pQsCell.Type = QsDataTableCellType.DataTopHeader AndAlso pQsCell.Measure IsNot Nothing Then
            .HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Centered)
          Else
            Select Case pQsCell.ValueProvider.TextAlignment
              ' Auto alignment centers top headers and left-aligns left headers. Body cells are
              ' right-aligned only for a raw numeric or Date value. For example, a raw 12.5 goes
              ' right, while hyperlinks, images and text go left.
              Case QsTextAlignment.Auto
                Select Case pCell.Type
                  Case DataTableCellType.DataTopHeader, DataTableCellType.TotalsTopHeader, DataTableCellType.SubTotalsTopHeader
                    .HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Centered)

                  Case DataTableCellType.DataLeftHeader, DataTableCellType.TotalsLeftHeader, DataTableCellType.SubTotalsLeftHeader
                    .HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Left)

                  Case DataTableCellType.Data, DataTableCellType.Total, DataTableCellType.SubTotal
                    If pCell.Value IsNot Nothing AndAlso pCell.ValueType = DataTableCellValueType.Raw Then
                      If TypeSupporter.IsOfNumericType(pCell.Value) OrElse TypeOf pCell.Value Is Date Then
                        .HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Right)
                      Else
                        .HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Left)
                      End If
                    Else
                      .HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Left)
                    End If
                End Select

              Case QsTextAlignment.Left
                .HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Left)

              Case QsTextAlignment.Centered
                .HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Centered)

              Case QsTextAlignment.Right
                .HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Right)
            End Select
          End If
        End If
      End With

      ' Measure labels placed in the left header column are forced to the left, overriding any
      ' provider alignment above.
      If pCell.Type = DataTableCellType.DataLeftHeader Then
        If pQsCell.Measure IsNot Nothing Then
          pCell.Style.HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Left)
        End If
      End If

      With pCell.Style
        ' Dimension value settings apply only to top and left header cells that belong to a
        ' dimension, and each setting is applied only when the visualization defines it.
        If pQsCell.Dimension IsNot Nothing Then
          If pCell.Type = DataTableCellType.DataTopHeader OrElse pCell.Type = DataTableCellType.DataLeftHeader Then
            If Me.Visualization.HasDimensionValueBackgroundColor Then
              .BackgroundColor.SetValue(Me.Visualization.DimensionValueBackgroundColor)
              .BackgroundPattern.SetValue(TexturePattern.Solid)
            End If
            If Me.Visualization.HasDimensionValueTextColor Then
              .TextColor.SetValue(Me.Visualization.DimensionValueTextColor)
            End If
            If Me.Visualization.HasDimensionValueFont Then
              .FontName.SetValue(Me.Visualization.DimensionValueFont)
            End If
            If Me.Visualization.HasDimensionValueFontSize Then
              ' Configured sizes are scaled by 0.75, so 16 becomes 12. CByte rounds the result and
              ' throws if it exceeds 255.
              .FontSize.SetValue(CByte(Me.Visualization.DimensionValueFontSize * 0.75))
            End If
            If Me.Visualization.IsDimensionValueBold Then
              .FontBold.SetValue(True)
            End If
            If Me.Visualization.IsDimensionValueItalic Then
              .FontItalic.SetValue(True)
            End If
            If Me.Visualization.IsDimensionValueUnderlined Then
              .FontUnderlined.SetValue(True)
            End If
          End If
        End If
      End With

      ' Measure header settings use the same pattern and scaling as the dimension values. They run
      ' later, so they win on a header cell that has both a dimension and a measure.
      With pCell.Style
        If pQsCell.Measure IsNot Nothing Then
          If pCell.Type = DataTableCellType.DataTopHeader OrElse pCell.Type = DataTableCellType.DataLeftHeader Then
            If Me.Visualization.HasMeasureHeaderBackgroundColor Then
              .BackgroundColor.SetValue(Me.Visualization.MeasureHeaderBackgroundColor)
              .BackgroundPattern.SetValue(TexturePattern.Solid)
            End If
            If Me.Visualization.HasMeasureHeaderTextColor Then
              .TextColor.SetValue(Me.Visualization.MeasureHeaderTextColor)
            End If
            If Me.Visualization.HasMeasureHeaderFont Then
              .FontName.SetValue(Me.Visualization.MeasureHeaderFont)
            End If
            If Me.Visualization.HasMeasureHeaderFontSize Then
              .FontSize.SetValue(CByte(Me.Visualization.MeasureHeaderFontSize * 0.75))
            End If
            If Me.Visualization.IsMeasureHeaderBold Then
              .FontBold.SetValue(True)
            End If
            If Me.Visualization.IsMeasureHeaderItalic Then
              .FontItalic.SetValue(True)
            End If
            If Me.Visualization.IsMeasureHeaderUnderlined Then
              .FontUnderlined.SetValue(True)
            End If
          End If
        End If
      End With

      With pCell.Style
        ' Total value settings reach only grand-total body cells and the left totals header. Top
        ' totals headers and all subtotal cells are not affected.
        If pCell.Type = DataTableCellType.Total OrElse pCell.Type = DataTableCellType.TotalsLeftHeader Then
          If Me.Visualization.HasTotalValueBackgroundColor Then
            .BackgroundColor.SetValue(Me.Visualization.TotalValueBackgroundColor)
            .BackgroundPattern.SetValue(TexturePattern.Solid)
          End If
          If Me.Visualization.HasTotalValueTextColor Then
            .TextColor.SetValue(Me.Visualization.TotalValueTextColor)
          End If
          If Me.Visualization.HasTotalValueFont Then
            .FontName.SetValue(Me.Visualization.TotalValueFont)
          End If
          If Me.Visualization.HasTotalValueFontSize Then
            .FontSize.SetValue(CByte(Me.Visualization.TotalValueFontSize * 0.75))
          End If
          If Me.Visualization.IsTotalValueBold Then
            .FontBold.SetValue(True)
          End If
          If Me.Visualization.IsTotalValueItalic Then
            .FontItalic.SetValue(True)
          End If
          If Me.Visualization.IsTotalValueUnderlined Then
            .FontUnderlined.SetValue(True)
          End If
        End If
      End With

      ' The four nested checks skip total and subtotal header cells only when they are empty. All
      ' other header types pass through to the expression loop.
      With pCell.Style
        If pQsCell.Dimension IsNot Nothing Then
          If pQsCell.Attributes.Count > 0 Then
            If pQsCell.Type <> QsDataTableCellType.TotalsLeftHeader OrElse Not pQsCell.IsEmpty Then
              If pQsCell.Type <> QsDataTableCellType.TotalsTopHeader OrElse Not pQsCell.IsEmpty Then
                If pQsCell.Type <> QsDataTableCellType.SubTotalsTopHeader OrElse Not pQsCell.IsEmpty Then
                  If pQsCell.Type <> QsDataTableCellType.SubTotalsLeftHeader OrElse Not pQsCell.IsEmpty Then
                    If pCell.Type = DataTableCellType.DataTopHeader OrElse pCell.Type = DataTableCellType.DataLeftHeader OrElse pCell.Type = DataTableCellType.SubTotalsTopHeader OrElse pCell.Type = DataTableCellType.SubTotalsLeftHeader OrElse pCell.Type = DataTableCellType.TotalsTopHeader OrElse pCell.Type = DataTableCellType.TotalsLeftHeader Then
                      ' Attributes are matched to expression ids by position, with no count check.
                      ' When a background color is set, the text color is also reset to a
                      ' contrasting default, so the result depends on the order of the ids. If
                      ' "cellForegroundColor" comes first, the background entry replaces that text
                      ' color. If it comes second, the foreground color wins.
                      For i As Integer = 0 To pQsCell.Dimension.AttributeExpressionIds.Count - 1
                        Select Case pQsCell.Dimension.AttributeExpressionIds(i)
                          Case "cellForegroundColor"
                            cellColor = QsAppConnector.ConvertToColor(pQsCell.Attributes.GetAttribute(i))
                            ' A value that converts to Color.Empty leaves the current style
                            ' unchanged.
                            If Not cellColor.IsEmpty Then
                              pCell.Style.TextColor.SetValue(cellColor)
                            End If
                          Case "cellBackgroundColor"
                            cellColor = QsAppConnector.ConvertToColor(pQsCell.Attributes.GetAttribute(i))
                            If Not cellColor.IsEmpty Then
                              pCell.Style.BackgroundColor.SetValue(cellColor)
                              pCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
                              pCell.Style.TextColor.SetValue(QsAppConnector.GetDefaultTextColor(cellColor))
                            End If
                        End Select
                      Next
                    End If
                  End If
                End If
              End If
            End If
          End If
        End If
      End With

      ' Measure attribute colors follow the same positional matching and order rules, but apply
      ' only to body cells (data, totals and subtotals).
      With pCell.Style
        If pQsCell.Measure IsNot Nothing Then
          If pQsCell.Attributes.Count > 0 Then
            If pCell.Type = DataTableCellType.Data OrElse pCell.Type = DataTableCellType.Total OrElse pCell.Type = DataTableCellType.SubTotal Then
              For i As Integer = 0 To pQsCell.Measure.AttributeExpressionIds.Count - 1
                Select Case pQsCell.Measure.AttributeExpressionIds(i)
                  Case "cellForegroundColor"
                    cellColor = QsAppConnector.ConvertToColor(pQsCell.Attributes.GetAttribute(i))
                    If Not cellColor.IsEmpty Then
                      pCell.Style.TextColor.SetValue(cellColor)
                    End If
                  Case "cellBackgroundColor"
                    cellColor = QsAppConnector.ConvertToColor(pQsCell.Attributes.GetAttribute(i))
                    If Not cellColor.IsEmpty Then
                      pCell.Style.BackgroundColor.SetValue(cellColor)
                      pCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
                      pCell.Style.TextColor.SetValue(QsAppConnector.GetDefaultTextColor(cellColor))
                    End If
                End Select
              Next
            End If
          End If
        End If
      End With

      ' Placed last, so the dimension's image alignment overrides every alignment chosen above for
      ' image and graphic cells.
      If pQsCell.Dimension IsNot Nothing Then
        If pCell.ValueType = DataTableCellValueType.Image OrElse pCell.ValueType = DataTableCellValueType.Graphic Then
          pCell.Style.HorizontalContentAlignment.SetValue(pQsCell.Dimension.ImageAlignment)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Integer.MinValue serves as the "not found" marker for both indexes. When there is no body
    ''' cell, both stay at MinValue and every index-based loop below gets an empty range. When there
    ''' is a body cell, both are found, because both scans look for the same three cell types.
    ''' </summary>
    Protected Overrides Sub ApplyStyles(pTable As DataTable)
      Dim firstBodyRowIndex As Integer = Integer.MinValue
      Dim firstLeftDimensionColumnIndex As Integer = Integer.MinValue
      Dim dimensionHeaderColor As Color = Color.Empty
      Dim dimensionHeaderBackgroundColor As Color = Color.Empty
      Dim dimensionHeaderFont As String = String.Empty
      Dim dimensionHeaderFontSize As Integer = Integer.MinValue
      Dim dimensionHeaderBold As Boolean = False
      Dim dimensionHeaderItalic As Boolean = False
      Dim dimensionHeaderUnderlined As Boolean = False
      Dim measureValueColor As Color = Color.Empty
      Dim measureValueBackgroundColor As Color = Color.Empty
      Dim measureValueFont As String = String.Empty
      Dim measureValueFontSize As Integer = Integer.MinValue
      Dim measureValueBold As Boolean = False
      Dim measureValueItalic As Boolean = False
      Dim measureValueUnderlined As Boolean = False
      Dim generalBackgroundColor As Color = Color.Empty
      Dim rowHeight As Integer = Integer.MinValue
      Dim imageScaling As Decimal = Decimal.MinValue

      ' The first body row is the first row containing any Data, SubTotal or Total cell.
      For i As Integer = 0 To pTable.Rows.Count - 1
        For Each cell In pTable.Rows(i).Cells
          If cell.Type = DataTableCellType.Data OrElse cell.Type = DataTableCellType.SubTotal OrElse cell.Type = DataTableCellType.Total Then
            firstBodyRowIndex = i
            Exit For
          End If
        Next
        If firstBodyRowIndex <> Integer.MinValue Then Exit For
      Next
      ' Scanning rows in order, this takes the index of the first body cell in the first row that
      ' has one. For example, with two left-header columns it is 2.
      For Each row In pTable.Rows
        For i As Integer = 0 To row.Cells.Count - 1
          If row.Cells(i).Type = DataTableCellType.Data OrElse row.Cells(i).Type = DataTableCellType.SubTotal OrElse row.Cells(i).Type = DataTableCellType.Total Then
            firstLeftDimensionColumnIndex = i
            Exit For
          End If
        Next
        If firstLeftDimensionColumnIndex <> Integer.MinValue Then Exit For
      Next

      ' Header rows above the last header row are set to the semi-bold font from the first body
      ' column on. For example, with firstBodyRowIndex 3, rows 0 and 1 change and row 2 keeps its
      ' style.
      For i As Integer = 0 To If(firstBodyRowIndex = Integer.MinValue, -1, firstBodyRowIndex - 2)
        With pTable.Rows(i)
          For j As Integer = firstLeftDimensionColumnIndex To .Cells.Count - 1
            .Cells(j).Style.FontName.SetValue(Me.DefaultBoldFontSettings.Name)
            .Cells(j).Style.FontBold.SetValue(Me.DefaultBoldFontSettings.Bold)
          Next
        End With
      Next
      ' The row directly above the body gets the darker bottom border. This is skipped when the
      ' body starts at row 0.
      If firstBodyRowIndex <> Integer.MinValue AndAlso firstBodyRowIndex <> 0 Then
        For Each cell In pTable.Rows(firstBodyRowIndex - 1).Cells
          cell.Style.BottomBorderColor.SetValue(DefaultHeaderBorderColor)
        Next
      End If
      For Each row In pTable.Rows
        ' Columns before the last left-header column are set to the semi-bold font in every row.
        ' For example, with index 3, columns 0 and 1 change. Every row must have at least index -
        ' 1 cells.
        For i As Integer = 0 To If(firstLeftDimensionColumnIndex = Integer.MinValue, -1, firstLeftDimensionColumnIndex - 2)
          row.Cells(i).Style.FontName.SetValue(Me.DefaultBoldFontSettings.Name)
          row.Cells(i).Style.FontBold.SetValue(Me.DefaultBoldFontSettings.Bold)
        Next
      Next
      ' Every row gets the darker right border on the column just before the body.
      If firstLeftDimensionColumnIndex <> Integer.MinValue AndAlso firstLeftDimensionColumnIndex <> 0 Then
        For Each row In pTable.Rows
          row.Cells(firstLeftDimensionColumnIndex - 1).Style.RightBorderColor.SetValue(DefaultHeaderBorderColor)
        Next
      End If

      For Each row In pTable.Rows
        For Each cell In row.Cells
          If cell.Type = DataTableCellType.SubTotal OrElse cell.Type = DataTableCellType.Total Then
            cell.Style.FontName.SetValue(Me.DefaultBoldFontSettings.Name)
            cell.Style.FontBold.SetValue(Me.DefaultBoldFontSettings.Bold)
          End If
        Next
      Next
      ' Total and subtotal header cells with no value lose their background pattern.
      For Each row In pTable.Rows
        For Each cell In row.Cells
          If cell.Value Is Nothing Then
            If cell.Type = DataTableCellType.TotalsLeftHeader OrElse cell.Type = DataTableCellType.TotalsTopHeader OrElse cell.Type = DataTableCellType.SubTotalsLeftHeader OrElse cell.Type = DataTableCellType.SubTotalsTopHeader Then
              cell.Style.BackgroundPattern.SetValue(TexturePattern.None)
            End If
          End If
        Next
      Next

      ' Dimension header settings go to the first row's cells 0 through
      ' firstLeftDimensionColumnIndex - 1, the corner above the left headers. An unset background
      ' is cleared with SetDoNotSet, and an unset text color falls back to the dark gray default.
      If pTable.Rows.Count > 0 Then
        dimensionHeaderFont = String.Empty
        dimensionHeaderFontSize = Integer.MinValue
        dimensionHeaderBold = Me.Visualization.IsDimensionHeaderBold
        dimensionHeaderItalic = Me.Visualization.IsDimensionHeaderItalic
        dimensionHeaderUnderlined = Me.Visualization.IsDimensionHeaderUnderlined
        dimensionHeaderColor = Color.Empty
        dimensionHeaderBackgroundColor = Color.Empty
        If Me.Visualization.HasDimensionHeaderFont Then
          dimensionHeaderFont = Me.Visualization.DimensionHeaderFont
        End If
        If Me.Visualization.HasDimensionHeaderFontSize Then
          ' The header size is scaled by 0.75 once here, and the scaled value is then converted to
          ' a byte.
          dimensionHeaderFontSize = CInt(Me.Visualization.DimensionHeaderFontSize * 0.75)
        End If
        If Me.Visualization.HasDimensionHeaderBackgroundColor Then
          dimensionHeaderBackgroundColor = Me.Visualization.DimensionHeaderBackgroundColor
        End If
        If Me.Visualization.HasDimensionHeaderTextColor Then
          dimensionHeaderColor = Me.Visualization.DimensionHeaderTextColor
        End If
        For i As Integer = 0 To If(firstLeftDimensionColumnIndex = Integer.MinValue, -1, firstLeftDimensionColumnIndex - 1)
          With pTable.Rows.First.Cells(i).Style
            If dimensionHeaderFont <> String.Empty Then .FontName.SetValue(dimensionHeaderFont)
            If dimensionHeaderFontSize <> Integer.MinValue Then .FontSize.SetValue(CByte(dimensionHeaderFontSize))
            If dimensionHeaderBold Then .FontBold.SetValue(dimensionHeaderBold)
            If dimensionHeaderItalic Then .FontItalic.SetValue(dimensionHeaderItalic)
            If dimensionHeaderUnderlined Then .FontUnderlined.SetValue(dimensionHeaderUnderlined)
            If Not dimensionHeaderBackgroundColor.IsEmpty Then
              .BackgroundColor.SetValue(dimensionHeaderBackgroundColor)
              .BackgroundPattern.SetValue(TexturePattern.Solid)
            Else
              .BackgroundColor.SetDoNotSet()
              .BackgroundPattern.SetDoNotSet()
            End If
            If Not dimensionHeaderColor.IsEmpty Then
              .TextColor.SetValue(dimensionHeaderColor)
            Else
              .TextColor.SetValue(DefaultTextColor)
            End If
          End With
        Next
      End If

      measureValueFont = String.Empty
      measureValueFontSize = Integer.MinValue
      measureValueBold = Me.Visualization.IsMeasureValueBold
      measureValueItalic = Me.Visualization.IsMeasureValueItalic
      measureValueUnderlined = Me.Visualization.IsMeasureValueUnderlined
      measureValueColor = Color.Empty
      measureValueBackgroundColor = Color.Empty
      ' The measure size is stored unscaled and scaled by 0.75 when it is applied below.
      If Me.Visualization.HasMeasureValueFontSize Then
        measureValueFontSize = Me.Visualization.MeasureValueFontSize
      End If
      If Me.Visualization.HasMeasureValueFont Then
        measureValueFont = Me.Visualization.MeasureValueFont
      End If
      If Me.Visualization.HasMeasureValueTextColor Then
        measureValueColor = Me.Visualization.MeasureValueTextColor
      End If
      If Me.Visualization.HasMeasureValueBackgroundColor Then
        measureValueBackgroundColor = Me.Visualization.MeasureValueBackgroundColor
      End If
      ' Only Data cells in body rows are affected. Background and text color are set only where
      ' the style does not already report them as applicable. Font name, size and emphasis are set
      ' whenever they are configured.
      For Each row In pTable.GetBodyRows
        For Each cell In row.Cells
          If cell.Type = DataTableCellType.Data Then
            If Not cell.Style.BackgroundColor.IsApplicable AndAlso Not measureValueBackgroundColor.IsEmpty Then
              cell.Style.BackgroundColor.SetValue(measureValueBackgroundColor)
              cell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
            End If
            If Not cell.Style.TextColor.IsApplicable AndAlso Not measureValueColor.IsEmpty Then
              cell.Style.TextColor.SetValue(measureValueColor)
            End If
            If measureValueFont <> String.Empty Then cell.Style.FontName.SetValue(measureValueFont)
            If measureValueFontSize <> Integer.MinValue Then cell.Style.FontSize.SetValue(CByte(measureValueFontSize * 0.75))
            If measureValueBold Then cell.Style.FontBold.SetValue(True)
            If measureValueItalic Then cell.Style.FontItalic.SetValue(True)
            If measureValueUnderlined Then cell.Style.FontUnderlined.SetValue(True)
          End If
        Next
      Next

      ' Every cell still without an applicable background takes the visualization's general
      ' background color.
      If Me.Visualization.HasBackgroundColor Then
        generalBackgroundColor = Me.Visualization.BackgroundColor
        For Each row In pTable.Rows
          For Each cell In row.Cells
            If Not cell.Style.BackgroundColor.IsApplicable Then
              cell.Style.BackgroundColor.SetValue(generalBackgroundColor)
              cell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
            End If
          Next
        Next
      End If

      ' For example, sizes 12 and 14 with RowHeight 2 give 8 + 14 * 2 = 36. Any result below 24 is
      ' raised to 24. Both font sizes are read whether or not they are flagged as set.
      rowHeight = 8 + Math.Max(Me.Visualization.DimensionValueFontSize, Me.Visualization.MeasureValueFontSize) * Me.Visualization.RowHeight
      If rowHeight < 24 Then rowHeight = 24
      For Each row In pTable.GetBodyRows
        ' Empty rows and rows that contain only filler cells keep their height type.
        If row.Cells.Count <> 0 AndAlso Not row.ContainsOnlyCells(DataTableCellType.Filler) Then
          row.HeightType = DataTableRowHeightType.PixelsFromExpression
          row.HeightExpression = Persistency.Entities.Expression.FromConstant(rowHeight)
          For Each cell In row.Cells
            ' Images in body rows become Graphics whose scaling is the image height divided by
            ' rowHeight - 9. For example, a 60-pixel image in a 24-pixel row gives 1 / (15 / 60) =
            ' 4. The 24-pixel floor keeps the divisor at 15 or more. Images in header rows are not
            ' converted.
            If cell.Value IsNot Nothing AndAlso cell.ValueType = DataTableCellValueType.Image Then
              imageScaling = CDec(1 / ((rowHeight - 9) / DirectCast(cell.Value, Image).Height))
              cell.Value = New Graphic(DirectCast(cell.Value, Image), imageScaling)
              cell.ValueType = DataTableCellValueType.Graphic
            End If
          Next
        End If
      Next
    End Sub

#End Region

  End Class

End Namespace
