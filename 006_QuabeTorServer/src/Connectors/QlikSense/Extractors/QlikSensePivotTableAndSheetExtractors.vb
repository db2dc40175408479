' Two extractors turn Qlik Sense visualizations into server objects: a pivot table into a styled
' DataTable, and a sheet into one composite bitmap Graphic. The pivot extractor relies on its base
' class's template: PrepareExtraction configures the hypercube from the request parameters,
' ExtractDataTableCellStyle then styles cells one at a time, and ApplyStyles finishes with a pass
' over the whole table that can only be done once every cell's type is known. The sheet extractor
' draws an optional title bar, then a browser capture of the whole sheet, and then redraws each
' grid cell that has its own dedicated extractor on top of that capture.
Imports System.Drawing
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Connectors.QlikSense.Web
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Fonts
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Rendering.GdiPlus

Namespace Connectors.QlikSense.Extractors

  ''' <summary>
  ''' This extractor class supports the extraction of <see cref="DatasourceObject"/>s containing <see cref="QsPivotTable"/> visualizations as regards the extraction of
  ''' <see cref="DataTable"/>s.
  ''' </summary>
  Friend Class QlikSensePivotTableDataTableExtractor
    Inherits QlikSenseDataTableExtractor

#Region "Constructors"

    ''' <summary>
    ''' Both font settings are worked out once from the connector's current theme font and reused
    ''' for every cell this instance styles.
    ''' </summary>
    Friend Sub New(pAppConnector As QsAppConnector, pDatasourceObject As Persistency.Entities.DatasourceObject,
      pVisualization As QsVisualization, pParameters As NamedValueCollection, pSettings As NamedValueCollection)
      MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pParameters, pSettings)

      _DefaultFontSettings = FontSupporter.EvaluateRegularFont(pAppConnector.CurrentThemeFont)
      _DefaultBoldFontSettings = FontSupporter.EvaluateSemiBoldFont(pAppConnector.CurrentThemeFont)
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Narrows the base visualization to QsPivotTable; DirectCast throws InvalidCastException if
    ''' the base holds any other visualization type.
    ''' </summary>
    Private ReadOnly Property Visualization As QsPivotTable
      Get
        Return DirectCast(MyBase.Visualization, QsPivotTable)
      End Get
    End Property

#Region "Fonts"

    ''' <summary>
    ''' Set only in the constructor; its Name supplies the regular font applied to every cell by
    ''' ExtractDataTableCellStyle.
    ''' </summary>
    Private _DefaultFontSettings As FontSettings = Nothing

    Private ReadOnly Property DefaultFontSettings As FontSettings
      Get
        Return _DefaultFontSettings
      End Get
    End Property

    ''' <summary>
    ''' Its Name and Bold values are applied wherever headers, totals and subtotals are emboldened,
    ''' both per cell and in ApplyStyles.
    ''' </summary>
    Private _DefaultBoldFontSettings As FontSettings = Nothing

    Private ReadOnly Property DefaultBoldFontSettings As FontSettings
      Get
        Return _DefaultBoldFontSettings
      End Get
    End Property

#End Region

#Region "Colors"

    ''' <summary>
    ''' Dark grey used as the text colour of every cell unless the theme or a colour attribute
    ''' replaces it.
    ''' </summary>
    Private Shared _DefaultTextColor As Color = Color.FromArgb(64, 64, 64)
    Private Shared ReadOnly Property DefaultTextColor As Color
      Get
        Return _DefaultTextColor
      End Get
    End Property

    ''' <summary>
    ''' Light grey applied to all four borders of every cell.
    ''' </summary>
    Private Shared _DefaultNormalBorderColor As Color = Color.FromArgb(242, 242, 242)
    Private Shared ReadOnly Property DefaultNormalBorderColor As Color
      Get
        Return _DefaultNormalBorderColor
      End Get
    End Property

    ''' <summary>
    ''' Darker grey that ApplyStyles puts only on the boundary between the header area and the data
    ''' area.
    ''' </summary>
    Private Shared _DefaultHeaderBorderColor As Color = Color.FromArgb(166, 166, 166)
    Private Shared ReadOnly Property DefaultHeaderBorderColor As Color
      Get
        Return _DefaultHeaderBorderColor
      End Get
    End Property

#End Region

#End Region

#Region "Methods"

#Region "PrepareExtraction override"

    ''' <summary>
    ''' The base preparation runs first, then the hypercube is configured from the request
    ''' parameters; missing parameters fall back to no indentation, no expansion and expansion level
    ''' 0.
    ''' </summary>
    Protected Overrides Sub PrepareExtraction()
      MyBase.PrepareExtraction()

      Visualization.HyperCube.ApplyConfiguration(New QsHyperCubeConfiguration(Parameters.GetFirstValueAs(Of Boolean)("IndentRows", False),
        Parameters.GetFirstValueAs(Of Boolean)("ExpandAllTopDimensions", False), Parameters.GetFirstValueAs(Of Integer)("TopDimensionExpansionLevel", 0),
        Parameters.GetFirstValueAs(Of Boolean)("ExpandAllLeftDimensions", False), Parameters.GetFirstValueAs(Of Integer)("LeftDimensionExpansionLevel", 0),
        Nothing
        ))
    End Sub

#End Region

#Region "ExtractDataTableCellStyle override"

    ''' <summary>
    ''' Later blocks overwrite earlier ones, so the order of the steps decides the final style: base
    ''' style, fixed defaults, bold totals headers, alignment, theme size and colour, then colours
    ''' from cell attributes.
    ''' </summary>
    Protected Overrides Sub ExtractDataTableCellStyle(pCell As DataTableCell, pQsCell As QsDataTableCell, pQsRow As QsDataTableRow)
      Dim vColor As Color = Color.Empty

      MyBase.ExtractDataTableCellStyle(pCell, pQsCell, pQsRow)

      ' Header cells get their plain text as the value, except for hyperlink, image and graphic
      ' cells, whose values from the base call are kept.
      If pQsCell.Type = QsDataTableCellType.DataLeftHeader OrElse
        pQsCell.Type = QsDataTableCellType.TopHeader OrElse
        pQsCell.Type = QsDataTableCellType.SubTotalsLeftHeader OrElse
        pQsCell.Type = QsDataTableCellType.SubTotalsTopHeader OrElse
        pQsCell.Type = QsDataTableCellType.TotalsLeftHeader OrElse
        pQsCell.Type = QsDataTableCellType.TotalsTopHeader Then
        'Datatable Headers
        If pCell.ValueType <> DataTableCellValueType.Hyperlink AndAlso
           pCell.ValueType <> DataTableCellValueType.Image AndAlso
           pCell.ValueType <> DataTableCellValueType.Graphic Then
          'As regards duplicates: if text is wrapped by utilizing a complete line for each delimited part (instead of wrapping text automatically),
          'the wrapping functionality of the datatable cell does not have to be utilized since already handled by the datasource object connector
          pCell.Value = pQsCell.Value.Text
        End If
      End If

      'Fonts
      With pCell.Style
        ' These fixed defaults deliberately overwrite font, border, padding and alignment values
        ' the base call may have set, so every pivot cell starts from the same look.
        .FontSize.SetValue(10)
        .FontBold.SetValue(False)
        .FontItalic.SetValue(False)
        .FontUnderlined.SetValue(False)
        .FontName.SetValue(DefaultFontSettings.Name)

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

      ' Only totals and subtotals headers are emboldened here; plain top and left headers stay
      ' regular until ApplyStyles looks at their position.
      If pQsCell.Type = QsDataTableCellType.TotalsTopHeader OrElse
        pQsCell.Type = QsDataTableCellType.TotalsLeftHeader OrElse
        pQsCell.Type = QsDataTableCellType.SubTotalsLeftHeader OrElse
        pQsCell.Type = QsDataTableCellType.SubTotalsTopHeader Then

        'Font
        pCell.Style.FontName.SetValue(DefaultBoldFontSettings.Name)
        pCell.Style.FontBold.SetValue(DefaultBoldFontSettings.Bold)
      End If

      With pCell.Style
        ' Without a value provider no horizontal alignment is set here, so the cell keeps whatever
        ' alignment it already has.
        If pQsCell.ValueProvider IsNot Nothing Then
          Select Case pQsCell.ValueProvider.TextAlignment
            Case QsTextAlignment.Auto

              ' Under Auto, a top header that belongs to a measure is centred at once and the rest
              ' of the type-based choice is skipped.
              If pQsCell.Type = QsDataTableCellType.TopHeader AndAlso pQsCell.Measure IsNot Nothing Then
                .HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Centered)

                Exit Select
              End If

              Select Case pQsCell.Type
                Case QsDataTableCellType.TopHeader, QsDataTableCellType.TotalsTopHeader, QsDataTableCellType.SubTotalsTopHeader
                  .HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Centered)
                Case QsDataTableCellType.DataLeftHeader, QsDataTableCellType.TotalsLeftHeader, QsDataTableCellType.SubTotalsLeftHeader
                  .HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Left)
                Case QsDataTableCellType.Data,
                  QsDataTableCellType.Total,
                  QsDataTableCellType.SubTotal
                  ' Only raw values are checked; a numeric value or a Date aligns right, while
                  ' text, Nothing or any non-raw value type aligns left.
                  If pCell.Value IsNot Nothing AndAlso pCell.ValueType = DataTableCellValueType.Raw Then
                    If TypeSupporter.IsOfNumericType(pCell.Value) OrElse TypeOf (pCell.Value) Is Date Then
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
      End With

      ' Runs after the alignment block so it wins over any alignment the value provider asked for.
      If pCell.Type = DataTableCellType.DataLeftHeader AndAlso pQsCell.Measure IsNot Nothing Then
        'Measure labels occurring in the left header of a pivot table are always aligned to the left
        pCell.Style.HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Left)
      End If

      With pCell.Style
        ' Theme settings are chosen by the converted cell's type, not the Qlik cell's type: top
        ' headers take the header size and colour, and left headers, data, totals and subtotals
        ' take the data size and colour.
        Select Case pCell.Type
          Case DataTableCellType.DataTopHeader, DataTableCellType.TotalsTopHeader, DataTableCellType.SubTotalsTopHeader
            If Visualization.Theme.HasHeaderFontSize Then
              ' CByte rounds to the nearest whole number and raises OverflowException for a theme
              ' size outside 0 to 255.
              .FontSize.SetValue(CByte(Visualization.Theme.HeaderFontSize))
            End If

            If Visualization.Theme.HasHeaderTextColor Then
              .TextColor.SetValue(Visualization.Theme.HeaderTextColor)
            End If
          Case DataTableCellType.DataLeftHeader, DataTableCellType.TotalsLeftHeader, DataTableCellType.SubTotalsLeftHeader,
            DataTableCellType.Data, DataTableCellType.Total, DataTableCellType.SubTotal
            If Visualization.Theme.HasDataFontSize Then
              .FontSize.SetValue(CByte(Visualization.Theme.DataFontSize))
            End If

            If Visualization.Theme.HasDataTextColor Then
              .TextColor.SetValue(Visualization.Theme.DataTextColor)
            End If
        End Select
      End With

      With pCell.Style
        ' Attribute colours apply to dimension header cells, but empty totals and subtotals
        ' headers are excluded so they do not get a coloured background.
        If pQsCell.Dimension IsNot Nothing AndAlso pQsCell.Attributes.Count > 0 AndAlso
          Not (pQsCell.Type = QsDataTableCellType.TotalsLeftHeader AndAlso pQsCell.IsEmpty) AndAlso
          Not (pQsCell.Type = QsDataTableCellType.TotalsTopHeader AndAlso pQsCell.IsEmpty) AndAlso
          Not (pQsCell.Type = QsDataTableCellType.SubTotalsTopHeader AndAlso pQsCell.IsEmpty) AndAlso
          Not (pQsCell.Type = QsDataTableCellType.SubTotalsLeftHeader AndAlso pQsCell.IsEmpty) AndAlso
          (pCell.Type = DataTableCellType.DataTopHeader OrElse
            pCell.Type = DataTableCellType.DataLeftHeader OrElse
            pCell.Type = DataTableCellType.SubTotalsTopHeader OrElse
            pCell.Type = DataTableCellType.SubTotalsLeftHeader OrElse
            pCell.Type = DataTableCellType.TotalsTopHeader OrElse
            pCell.Type = DataTableCellType.TotalsLeftHeader
          ) Then
          ' The cell's default indexer is tested at index 0 before attribute 0 is read as the
          ' background colour; an empty converted colour leaves the style unchanged.
          If pQsCell(0) Then
            'Background Color
            vColor = QsAppConnector.ConvertToColor(pQsCell.Attributes.GetAttribute(0))
            If Not vColor.IsEmpty Then
              pCell.Style.BackgroundColor.SetValue(vColor)
              pCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
              ' A background colour also picks a matching default text colour, which a text colour
              ' attribute below may still replace.
              pCell.Style.TextColor.SetValue(QsAppConnector.GetDefaultTextColor(vColor))
            End If
          End If

          ' Checked after the background so that an explicit text colour attribute wins over the
          ' colour derived from the background.
          If pQsCell(1) Then
            'Text Color
            vColor = QsAppConnector.ConvertToColor(pQsCell.Attributes.GetAttribute(1))
            If Not vColor.IsEmpty Then
              pCell.Style.TextColor.SetValue(vColor)
            End If
          End If
        End If
      End With

      With pCell.Style
        ' Same two-attribute handling as for dimension headers, here for measure cells in data,
        ' totals and subtotals positions.
        If pQsCell.Measure IsNot Nothing AndAlso pQsCell.Attributes.Count > 0 AndAlso
           (pCell.Type = DataTableCellType.Data OrElse
            pCell.Type = DataTableCellType.Total OrElse
            pCell.Type = DataTableCellType.SubTotal
           ) Then

          If pQsCell(0) Then
            'Background Color
            vColor = QsAppConnector.ConvertToColor(pQsCell.Attributes.GetAttribute(0))
            If Not vColor.IsEmpty Then
              pCell.Style.BackgroundColor.SetValue(vColor)
              pCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
              pCell.Style.TextColor.SetValue(QsAppConnector.GetDefaultTextColor(vColor))
            End If
          End If

          If pQsCell(1) Then
            'Text Color
            vColor = QsAppConnector.ConvertToColor(pQsCell.Attributes.GetAttribute(1))
            If Not vColor.IsEmpty Then
              pCell.Style.TextColor.SetValue(vColor)
            End If
          End If
        End If
      End With
    End Sub

#End Region

#Region "ApplyStyles override"

    ''' <summary>
    ''' Works out where the data block begins and styles the header area from that position. X holds
    ''' the index of the first row, and Y the index of the first column, that contain a data, total
    ''' or subtotal cell.
    ''' </summary>
    Protected Overrides Sub ApplyStyles(pTable As DataTable)
      ' Integer.MinValue means not found, and every later step that uses the index checks for it
      ' first.
      Dim vTableContentStartIndexX As Integer = Integer.MinValue
      Dim vTableContentStartIndexY As Integer = Integer.MinValue

      'Evaluate the index of the first row containing table content
      For i = 0 To pTable.Rows.Count - 1
        For Each Cell In pTable.Rows(i).Cells
          If Cell.Type = DataTableCellType.Data OrElse Cell.Type = DataTableCellType.SubTotal OrElse Cell.Type = DataTableCellType.Total Then
            vTableContentStartIndexX = i
            Exit For
          End If
        Next
        ' Stops at the first row that holds content, so X is the smallest such row index.
        If vTableContentStartIndexX <> Integer.MinValue Then
          Exit For
        End If
      Next

      'Evaluate the index of the first column containing table content
      For Each Row In pTable.Rows
        For i = 0 To Row.Cells.Count - 1
          If Row.Cells(i).Type = DataTableCellType.Data OrElse Row.Cells(i).Type = DataTableCellType.SubTotal OrElse Row.Cells(i).Type = DataTableCellType.Total Then
            vTableContentStartIndexY = i
            Exit For
          End If
        Next
        ' Y is taken from the first row that holds any content cell, so rows that start their
        ' content further right do not change it.
        If vTableContentStartIndexY <> Integer.MinValue Then
          Exit For
        End If
      Next

      'Apply bold text to header cells occurring above the table content
      If vTableContentStartIndexX <> Integer.MinValue AndAlso vTableContentStartIndexY <> Integer.MinValue Then
        ' Every header row except the last one is emboldened from column Y onward; with X = 3,
        ' rows 0 and 1 become bold and row 2 gets the darker bottom border below.
        For i = 0 To vTableContentStartIndexX - 2
          With pTable.Rows(i)
            For x = vTableContentStartIndexY To .Cells.Count - 1
              .Cells(x).Style.FontName.SetValue(DefaultBoldFontSettings.Name)
              .Cells(x).Style.FontBold.SetValue(DefaultBoldFontSettings.Bold)
            Next
          End With
        Next
      End If

      'Apply more visible bottom border to last header row
      If vTableContentStartIndexX <> Integer.MinValue AndAlso vTableContentStartIndexX <> 0 Then
        ' The row directly above the content gets the darker bottom border; when X is 0 there are
        ' no header rows and this step is skipped.
        For Each Cell In pTable.Rows(vTableContentStartIndexX - 1).Cells
          Cell.Style.BottomBorderColor.SetValue(DefaultHeaderBorderColor)
        Next
      End If

      'Apply bold text to header cells occurring left of the table content
      If vTableContentStartIndexY <> Integer.MinValue Then
        For Each Row In pTable.Rows
          ' Columns 0 to Y - 2 are emboldened in every row; with Y = 2 only column 0 is emboldened
          ' and column 1 gets the darker right border.
          For i = 0 To vTableContentStartIndexY - 2
            Row.Cells(i).Style.FontName.SetValue(DefaultBoldFontSettings.Name)
            Row.Cells(i).Style.FontBold.SetValue(DefaultBoldFontSettings.Bold)
          Next
        Next
      End If

      'Apply more visible right border to last header column
      If vTableContentStartIndexY <> Integer.MinValue AndAlso vTableContentStartIndexY <> 0 Then
        For Each Row In pTable.Rows
          ' Expects each row to have at least Y cells, because column Y - 1 is indexed directly in
          ' every row.
          Row.Cells(vTableContentStartIndexY - 1).Style.RightBorderColor.SetValue(DefaultHeaderBorderColor)
        Next
      End If

      ' Totals and subtotals data cells are emboldened in every position, not only inside the data
      ' block.
      For Each Row In pTable.Rows
        For Each Cell In Row.Cells
          If Cell.Type = DataTableCellType.SubTotal OrElse Cell.Type = DataTableCellType.Total Then
            Cell.Style.FontName.SetValue(DefaultBoldFontSettings.Name)
            Cell.Style.FontBold.SetValue(DefaultBoldFontSettings.Bold)
          End If
        Next
      Next

      For Each Row In pTable.Rows
        For Each Cell In Row.Cells
          ' Only cells without a value are considered, so totals headers that carry a label keep
          ' their background pattern.
          If Cell.Value IsNot Nothing Then
            Continue For
          End If

          ' Empty totals and subtotals header cells lose their background pattern, so any solid
          ' fill set earlier does not show.
          Select Case Cell.Type
            Case DataTableCellType.TotalsTopHeader, DataTableCellType.TotalsLeftHeader, DataTableCellType.SubTotalsLeftHeader, DataTableCellType.SubTotalsTopHeader
              Cell.Style.BackgroundPattern.SetValue(TexturePattern.None)
          End Select
        Next
      Next
    End Sub

#End Region

#End Region

  End Class

  ''' <summary>
  ''' Represents a <see cref="QlikSenseGraphicExtractor"/> that supports the extraction of <see cref="DatasourceObject"/>s
  ''' containing <see cref="QsSheet"/> visualizations.
  ''' </summary>
  Friend Class QlikSenseSheetGraphicExtractor
    Inherits QlikSenseGraphicExtractor

#Region "Constructors"

    Friend Sub New(pAppConnector As QsAppConnector,
      pDatasourceObject As Persistency.Entities.DatasourceObject, pVisualization As QsVisualization,
      pIntendedWidth As Integer, pIntendedHeight As Integer,
      pZoomFactor As Decimal, pParameters As NamedValueCollection, pSettings As NamedValueCollection)
      MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pIntendedWidth, pIntendedHeight, pZoomFactor, pParameters, pSettings)
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Narrows the base visualization to QsSheet, whose Rows, Columns and Cells describe the
    ''' sheet's layout grid.
    ''' </summary>
    Private ReadOnly Property Visualization As QsSheet
      Get
        Return DirectCast(MyBase.Visualization, QsSheet)
      End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Builds one bitmap from three layers in drawing order: the optional title bar, a capture of
    ''' the whole sheet, and then a fresh rendering of each cell that has a dedicated extractor. All
    ''' pixel sizes are the intended sizes scaled by ZoomFactor.
    ''' </summary>
    Friend Overrides Function Extract() As Object
      Const TITLE_BAR_FONT_SIZE As Single = 17.0F
      Dim vWidth As Integer = Integer.MinValue
      Dim vHeight As Integer = Integer.MinValue
      Dim vSheetWidth As Integer = Integer.MinValue
      Dim vSheetHeight As Integer = Integer.MinValue
      Dim vTitle As String = String.Empty
      Dim vTitleHeight As Integer = Integer.MinValue
      Dim vTitleBarFontSize As Single = Single.MinValue
      Dim vOverallRendition As Bitmap = Nothing
      Dim vCellWidth As Double = Double.MinValue
      Dim vCellHeight As Double = Double.MinValue
      Dim vLeft As Integer = Integer.MinValue
      Dim vTop As Integer = Integer.MinValue
      Dim vCellRenditionWidth As Integer = Integer.MinValue
      Dim vCellRenditionHeight As Integer = Integer.MinValue
      Dim vObjectGraphic As Graphic = Nothing
      Dim vTitleBarVisible As Boolean = False

      vTitle = Visualization.Title
      ' The bold markup is added only to a non-empty title, so an empty title stays empty for the
      ' visibility check.
      If vTitle <> String.Empty Then
        vTitle = $"<b>{vTitle}</b>"
      End If
      ' The title bar is drawn only when the sheet has a title and the title extraction mode is
      ' not Hide.
      If vTitle = String.Empty OrElse TitleExtractionMode = DatasourceObjectTitleExtractionMode.Hide Then
        vTitleBarVisible = False
      Else
        vTitleBarVisible = True
      End If

      ' Example: ZoomFactor 2 with an intended size of 800 by 600 gives a 1600 by 1200 bitmap.
      vWidth = Convert.ToInt32(ZoomFactor * IntendedWidth)
      vHeight = Convert.ToInt32(ZoomFactor * IntendedHeight)

      If Not vTitleBarVisible Then
        vTitleHeight = 0
        vTitleBarFontSize = 0
        vSheetHeight = vHeight
        vSheetWidth = vWidth
        vTop = 0
      Else
        ' The title bar is 50 units high and uses a 17 point font, both scaled; in the example
        ' above it is 100 pixels high with a 34 point font, leaving 1100 pixels for the sheet.
        vTitleHeight = Convert.ToInt32(ZoomFactor * 50D)
        vTitleBarFontSize = Convert.ToSingle(ZoomFactor) * TITLE_BAR_FONT_SIZE
        vSheetHeight = vHeight - vTitleHeight
        vSheetWidth = vWidth
        vTop = vTitleHeight
      End If

      ' Size of one grid unit in the sheet area; the division is floating point, so cell positions
      ' built from it are rounded only when they are converted to Integer below.
      vCellHeight = vSheetHeight / Visualization.Rows
      vCellWidth = vSheetWidth / Visualization.Columns

      ' Ownership of this bitmap passes to the returned Graphic, so it is not disposed here.
      vOverallRendition = New Bitmap(vWidth, vHeight)
      Using vGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(vOverallRendition)
        '
        'Render sheet title, if title bar visible
        '
        If vTitleBarVisible Then
          ' Title text is drawn in light grey on a white band across the full width of the bitmap,
          ' left-aligned and vertically centred.
          Using vTitleBrush As New SolidBrush(Color.White), vTitleFont As New Font("Segoe UI", vTitleBarFontSize, FontStyle.Regular)
            'Fill title rectangle
            vGraphics.FillRectangle(vTitleBrush, New Rectangle(0, 0, vWidth, vTitleHeight))
            'Render title
            GdiPlusRenderer.RenderText(vGraphics, New Rectangle(0, 0, vWidth, vTitleHeight), vTitle,
              vTitleFont, Color.FromArgb(175, 175, 175),
                                            HorizontalContentAlignment.Left, VerticalContentAlignment.Middle, False)
          End Using
        End If

        ' The sheet size is divided by the zoom factor before the whole-sheet capture, and the
        ' result is drawn below the title bar. The returned image is disposed straight after
        ' drawing because only its pixels are needed.
        With ExtractSingleObjectGraphic(New QlikSenseWebBrowserContentExtractor(QlikSenseDefaultGraphicExtractor.DefaultWaitTime, True, True, Nothing),
                Convert.ToInt32(vSheetWidth / ZoomFactor), Convert.ToInt32(vSheetHeight / ZoomFactor),
                String.Empty, String.Empty, Nothing)
          vGraphics.DrawImage(.Image, 0, vTop)
          .Image.Dispose()
        End With

        For Each Cell In Visualization.Cells
          ' Each cell is inset by 7 pixels on every side; with a grid unit 100 pixels wide, a cell
          ' at column 2 spanning 4 columns gets left 207 and width 386.
          vCellRenditionWidth = CInt(Cell.ColumnSpan * vCellWidth - 14)
          vCellRenditionHeight = CInt(Cell.RowSpan * vCellHeight - 14)
          vLeft = CInt(Cell.Column * vCellWidth + 7)
          ' vTop is reused here for the cell's offset inside the sheet area, so the title height
          ' has to be added back when the cell is drawn.
          vTop = CInt(Cell.Row * vCellHeight + 7)

          ' Only cells whose extractor lookup succeeds with a non-default extractor are redrawn;
          ' every other cell keeps its look from the whole-sheet capture.
          Dim vQueryResult = AppConnector.QueryExtractorTypeInformation(Cell.Name, GetType(Graphic), GetType(QlikSenseGraphicExtractor))
          If vQueryResult.ResultType = DatasourceConnector.ExtractorTypeQueryResultType.Success AndAlso
            Not QlikSenseDefaultGraphicExtractor.IsDefaultExtractor(vQueryResult.TypeInformation) Then
            ' Sizes go back to unzoomed units for the nested extraction, which always shows the
            ' object's title and receives an empty parameter collection.
            vObjectGraphic = AppConnector.ExtractGraphic(Cell.Name, Convert.ToInt32(vCellRenditionWidth / ZoomFactor), Convert.ToInt32(vCellRenditionHeight / ZoomFactor),
              ZoomFactor, DatasourceObjectTitleExtractionMode.Show, New NamedValueCollection())

            ' Drawing onto the capture covers that cell's area, and its image is disposed once its
            ' pixels have been copied.
            vGraphics.DrawImage(vObjectGraphic.Image, vLeft, vTitleHeight + vTop)
            vObjectGraphic.Image.Dispose()
          End If
        Next
      End Using

      ' The composite bitmap is returned together with the zoom factor it was rendered at.
      Return New Graphic(vOverallRendition, ZoomFactor)
    End Function

#End Region

  End Class

End Namespace
