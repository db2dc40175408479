' Turns a Vizlib pivot table visualization into a styled DataTable by extending the shared Qlik
' Sense extractor. PrepareExtraction configures the visualization's hypercube.
' ExtractDataTableCellStyle then styles each cell from four sources: its Qlik cell type, the
' visualization's settings, the measure or dimension behind it, and per-cell attribute values.
' ApplyStyles walks the built table to set row heights, borders, striping, bold header levels and
' zero-value colors. The private helpers resolve each style property by a fixed precedence per
' cell type, usually cell attribute, then measure or dimension override, then visualization
' default. The content-border and striping passes in ApplyStyles leave cells alone whose property
' is already applicable, while the zero-value pass overwrites.
Imports System.Drawing
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities

Namespace Connectors.QlikSense.Extractors

    ''' <summary>
    ''' Extracts a <see cref="DataTable" /> from a Vizlib Pivot Table.
    ''' </summary>
    Friend Class QlikSenseVizlibPivotTableDataTableExtractor
        Inherits QlikSenseDataTableExtractor

        ''' <summary>
        ''' Every access casts the base class's visualization, so the visualization handed to the
        ''' constructor must be a QsVizlibPivotTable; CType throws InvalidCastException for any
        ''' other reference type.
        ''' </summary>
        Private ReadOnly Property Visualization As QsVizlibPivotTable
            Get
                Return CType(MyBase.Visualization, QsVizlibPivotTable)
            End Get
        End Property

        ''' <summary>
        ''' Passes everything through to the base extractor; the parameters collection is where
        ''' PrepareExtraction later reads IndentRows from.
        ''' </summary>
        Friend Sub New(ByVal pAppConnector As QsAppConnector, ByVal pDatasourceObject As DatasourceObject, ByVal pVisualization As QsVisualization, ByVal pParameters As Data.NamedValueCollection,
                       ByVal pSettings As Data.NamedValueCollection)
            MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pParameters, pSettings)
        End Sub

        Protected Overrides Sub PrepareExtraction()
            ' The base preparation runs first, so the hypercube configuration applied below is
            ' layered on top of whatever the base set up.
            MyBase.PrepareExtraction()

            Dim conf As Model.QsHyperCubeConfiguration

            ' Only the first argument varies: the IndentRows parameter, False when the caller gave
            ' none; all other arguments are fixed. ApplyStyles and the left-header color helpers
            ' later branch on the same hypercube's IndentMode.
            conf = New Model.QsHyperCubeConfiguration(Me.Parameters.GetFirstValueAs(Of Boolean)("IndentRows", False), True, Integer.MinValue, True, Integer.MinValue, Nothing)

            Me.Visualization.HyperCube.ApplyConfiguration(conf)
        End Sub

        ''' <summary>
        ''' Runs the base styling first and then overwrites font, text color, background and
        ''' alignment from the helpers below, so these helpers win over the base for those
        ''' properties. Borders are set here only for content cells whose measure uses custom
        ''' borders; all other borders come from ApplyStyles.
        ''' </summary>
        Protected Overrides Sub ExtractDataTableCellStyle(pCell As DataTableCell, pQsCell As Model.QsDataTableCell, pQsRow As Model.QsDataTableRow)
            Dim bgColor As Color = Color.Empty
            Dim borderType As LineType = LineType.None
            Dim borderWidth As Integer = Integer.MinValue
            Dim borderColor As Color = Color.Empty

            MyBase.ExtractDataTableCellStyle(pCell, pQsCell, pQsRow)

            ' The helper returns an Integer that CByte narrows, so the effective font size has to
            ' lie between 0 and 255.
            pCell.Style.FontSize.SetValue(CByte(Me.GetEffectiveFontSize(pQsCell)))
            pCell.Style.FontBold.SetValue(Me.GetEffectiveFontBold(pQsCell))
            pCell.Style.FontItalic.SetValue(Me.GetEffectiveFontItalic(pQsCell))
            pCell.Style.FontUnderlined.SetValue(Me.GetEffectiveFontUnderlined(pQsCell))
            pCell.Style.TextColor.SetValue(Me.GetEffectiveTextColor(pQsCell, pQsRow))

            ' An empty color means no background is chosen, so BackgroundColor and pattern stay
            ' unset. GetEffectiveBackgroundColor returns Color.Empty for plain Data cells when
            ' striping is on, which leaves those cells for the striping pass in ApplyStyles.
            bgColor = Me.GetEffectiveBackgroundColor(pQsCell, pQsRow)
            If Not bgColor.IsEmpty Then
                pCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
                pCell.Style.BackgroundColor.SetValue(bgColor)
            End If

            pCell.Style.VerticalContentAlignment.SetValue(Me.GetEffectiveVerticalAlignment(pQsCell))
            pCell.Style.HorizontalContentAlignment.SetValue(Me.GetEffectiveHorizontalAlignment(pQsCell))

            'Measure specific Styles
            Select Case pQsCell.Type
                ' Custom borders apply to content cells only. The CType below assumes
                ' GetValueProvider yields a measure, which it does whenever the cell has one.
                Case QsDataTableCellType.Data, QsDataTableCellType.Total, QsDataTableCellType.SubTotal
                    'Custom Borders
                    If CType(Me.GetValueProvider(pQsCell), QsVizlibPivotTableMeasure).UseCustomBorders Then
                        ' Attribute 6 of the cell becomes the color of all four borders and
                        ' attribute 7 their width; the line type here is always single solid.
                        borderColor = QsAppConnector.ConvertToColor(pQsCell.Attributes.GetAttribute(6))

                        borderType = LineType.SingleSolid

                        ' A NaN width becomes 0; otherwise CInt rounds to nearest with ties to
                        ' even, so 2.5 gives 2 and 2.6 gives 3.
                        borderWidth = CInt(If(Double.IsNaN(pQsCell.Attributes.GetAttribute(7).Number), 0, pQsCell.Attributes.GetAttribute(7).Number))

                        ' The content-border pass in ApplyStyles only touches cells whose
                        ' TopBorderColor is not yet applicable, so what is written here decides
                        ' whether that pass reaches this cell.
                        pCell.Style.TopBorderColor.SetValue(borderColor)
                        pCell.Style.TopBorderWidth.SetValue(CByte(borderWidth))
                        pCell.Style.TopBorderLineType.SetValue(borderType)

                        pCell.Style.BottomBorderColor.SetValue(borderColor)
                        pCell.Style.BottomBorderWidth.SetValue(CByte(borderWidth))
                        pCell.Style.BottomBorderLineType.SetValue(borderType)

                        pCell.Style.LeftBorderColor.SetValue(borderColor)
                        pCell.Style.LeftBorderWidth.SetValue(CByte(borderWidth))
                        pCell.Style.LeftBorderLineType.SetValue(borderType)

                        pCell.Style.RightBorderColor.SetValue(borderColor)
                        pCell.Style.RightBorderWidth.SetValue(CByte(borderWidth))
                        pCell.Style.RightBorderLineType.SetValue(borderType)
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Works on the whole table rather than single cells, in this order: row heights, header
        ''' borders, left-header borders, content borders, striped backgrounds, bold header levels,
        ''' zero-value colors. Where two passes touch the same property the later one wins, unless
        ''' it checks IsApplicable first.
        ''' </summary>
        Protected Overrides Sub ApplyStyles(pTable As DataTable)
            Dim height As Integer = [Integer].MinValue
            Dim borderType As LineType = LineType.None
            Dim borderWidth As Integer = [Integer].MinValue
            Dim borderColor As Color = Color.Empty
            Dim firstContentBodyRow As Boolean = False
            Dim firstFooterColumn As Boolean = False
            Dim defaultBackgroundColor As Color = Color.Empty
            Dim defaultAlternatingBackgroundColor As Color = Color.Empty
            Dim hasAlternatingBackgrounds As Boolean = False
            Dim pivotHeaderRows As IEnumerable(Of DataTableRow) = Nothing
            Dim zeroTextColor As Color = Color.Empty
            Dim zeroBackgroundColor As Color = Color.Empty

            ' Every header row gets the top header height and every body row the body row height,
            ' both stored as constant pixel expressions.
            height = Me.Visualization.TopHeaderRowHeight

            For Each dataTableHeaderRow As DataTableRow In pTable.GetHeaderRows()
                dataTableHeaderRow.HeightType = DataTableRowHeightType.PixelsFromExpression
                dataTableHeaderRow.HeightExpression = Expression.FromConstant(height)
            Next

            height = Me.Visualization.BodyRowHeight

            For Each dataTableBodyRow As DataTableRow In pTable.GetBodyRows()
                dataTableBodyRow.HeightType = DataTableRowHeightType.PixelsFromExpression
                dataTableBodyRow.HeightExpression = Expression.FromConstant(height)
            Next

            'Header
            borderType = LineType.SingleSolid

            ' When header borders are hidden only the line type becomes None; color and width are
            ' still written, so each header cell ends up with explicit values on all four sides.
            If Not Me.Visualization.ShowTopHeaderBorders Then
                borderType = LineType.None
            End If

            borderWidth = Visualization.TopHeaderBorderWidth
            borderColor = Me.Visualization.TopHeaderBorderColor

            For Each dataTableHeaderRows As DataTableRow In pTable.GetHeaderRows()
                For Each dataTableHeaderCell As DataTableCell In dataTableHeaderRows.Cells
                    dataTableHeaderCell.Style.TopBorderColor.SetValue(borderColor)
                    dataTableHeaderCell.Style.TopBorderWidth.SetValue(CByte(borderWidth))
                    dataTableHeaderCell.Style.TopBorderLineType.SetValue(borderType)

                    dataTableHeaderCell.Style.BottomBorderColor.SetValue(borderColor)
                    dataTableHeaderCell.Style.BottomBorderWidth.SetValue(CByte(borderWidth))
                    dataTableHeaderCell.Style.BottomBorderLineType.SetValue(borderType)

                    dataTableHeaderCell.Style.LeftBorderColor.SetValue(borderColor)
                    dataTableHeaderCell.Style.LeftBorderWidth.SetValue(CByte(borderWidth))
                    dataTableHeaderCell.Style.LeftBorderLineType.SetValue(borderType)

                    dataTableHeaderCell.Style.RightBorderColor.SetValue(borderColor)
                    dataTableHeaderCell.Style.RightBorderWidth.SetValue(CByte(borderWidth))
                    dataTableHeaderCell.Style.RightBorderLineType.SetValue(borderType)
                Next
            Next

            'Left Header
            borderType = LineType.SingleSolid

            ' Same scheme as the header borders, using the left-header visibility, width and
            ' color.
            If Not Me.Visualization.ShowLeftHeaderBorders Then
                borderType = LineType.None
            End If

            borderWidth = Me.Visualization.LeftHeaderBorderWidth
            borderColor = Me.Visualization.LeftHeaderBorderColor

            ' Scans every row, not only body rows, and picks cells by type, so a left-header cell
            ' gets these borders wherever it sits, replacing any borders an earlier pass wrote on
            ' it.
            For Each dataTableRows As DataTableRow In pTable.Rows
                For Each dataTableCell As DataTableCell In dataTableRows.Cells
                    If dataTableCell.Type = DataTableCellType.DataLeftHeader OrElse dataTableCell.Type = DataTableCellType.TotalsLeftHeader OrElse dataTableCell.Type = DataTableCellType.SubTotalsLeftHeader Then
                        dataTableCell.Style.TopBorderColor.SetValue(borderColor)
                        dataTableCell.Style.TopBorderWidth.SetValue(CByte(borderWidth))
                        dataTableCell.Style.TopBorderLineType.SetValue(borderType)

                        dataTableCell.Style.BottomBorderColor.SetValue(borderColor)
                        dataTableCell.Style.BottomBorderWidth.SetValue(CByte(borderWidth))
                        dataTableCell.Style.BottomBorderLineType.SetValue(borderType)

                        dataTableCell.Style.LeftBorderColor.SetValue(borderColor)
                        dataTableCell.Style.LeftBorderWidth.SetValue(CByte(borderWidth))
                        dataTableCell.Style.LeftBorderLineType.SetValue(borderType)

                        dataTableCell.Style.RightBorderColor.SetValue(borderColor)
                        dataTableCell.Style.RightBorderWidth.SetValue(CByte(borderWidth))
                        dataTableCell.Style.RightBorderLineType.SetValue(borderType)
                    End If
                Next
            Next

            'Content / Body
            borderType = LineType.SingleSolid

            ' Hidden content borders still get color and width written with line type None; the
            ' skip rules below decide which sides are written at all.
            If Not Me.Visualization.ShowContentCellsBorders Then
                borderType = LineType.None
            End If

            borderWidth = Me.Visualization.ContentCellsBorderWidth
            borderColor = Me.Visualization.ContentCellsBorderColor

            ' Draws only the inner grid: the first body row gets no top border and the first
            ' content cell of each row no left border. For two body rows of two Data cells, row 0
            ' cell 0 gets bottom and right, row 0 cell 1 gets bottom, left and right, and row 1
            ' cell 0 gets top, bottom and right.
            firstContentBodyRow = True

            For Each dataTableBodyRow As DataTableRow In pTable.GetBodyRows()
                ' Reset per row and cleared only after a content cell is styled, so left-header
                ' cells before the data never count as the first column.
                firstFooterColumn = True

                For Each dataTableBodyCell As DataTableCell In dataTableBodyRow.Cells
                    If dataTableBodyCell.Type = DataTableCellType.Data OrElse dataTableBodyCell.Type = DataTableCellType.Total OrElse dataTableBodyCell.Type = DataTableCellType.SubTotal Then
                        ' A cell that already has a TopBorderColor keeps all four borders as they
                        ' are; ExtractDataTableCellStyle sets one for measures with custom
                        ' borders.
                        If Not dataTableBodyCell.Style.TopBorderColor.IsApplicable Then
                            If Not firstContentBodyRow Then
                                dataTableBodyCell.Style.TopBorderColor.SetValue(borderColor)
                                dataTableBodyCell.Style.TopBorderWidth.SetValue(CByte(borderWidth))
                                dataTableBodyCell.Style.TopBorderLineType.SetValue(borderType)
                            End If

                            dataTableBodyCell.Style.BottomBorderColor.SetValue(borderColor)
                            dataTableBodyCell.Style.BottomBorderWidth.SetValue(CByte(borderWidth))
                            dataTableBodyCell.Style.BottomBorderLineType.SetValue(borderType)

                            If Not firstFooterColumn Then
                                dataTableBodyCell.Style.LeftBorderColor.SetValue(borderColor)
                                dataTableBodyCell.Style.LeftBorderWidth.SetValue(CByte(borderWidth))
                                dataTableBodyCell.Style.LeftBorderLineType.SetValue(borderType)
                            End If

                            dataTableBodyCell.Style.RightBorderColor.SetValue(borderColor)
                            dataTableBodyCell.Style.RightBorderWidth.SetValue(CByte(borderWidth))
                            dataTableBodyCell.Style.RightBorderLineType.SetValue(borderType)

                            firstFooterColumn = False
                        End If
                    End If
                Next

                ' Cleared after every body row, even one without content cells, so only the very
                ' first body row is spared a top border.
                firstContentBodyRow = False
            Next

            'Content / Body Background
            If Me.Visualization.DefaultContentCellsHaveStripedBackground Then
                ' Rows alternate starting with the normal color: hasAlternatingBackgrounds starts
                ' False and flips after each row, so rows 0, 2 and 4 get
                ' DefaultContentCellBackgroundColor and rows 1 and 3 the odd color. Any cell of a
                ' body row with no background yet is painted, whatever its type.
                defaultBackgroundColor = Me.Visualization.DefaultContentCellBackgroundColor
                defaultAlternatingBackgroundColor = Me.Visualization.DefaultContentCellBackgroundColorOdd

                For Each dataTableBodyRow As DataTableRow In pTable.GetBodyRows()
                    For Each dataTableBodyCell As DataTableCell In dataTableBodyRow.Cells
                        If Not dataTableBodyCell.Style.BackgroundColor.IsApplicable Then
                            If hasAlternatingBackgrounds Then
                                dataTableBodyCell.Style.BackgroundColor.SetValue(defaultAlternatingBackgroundColor)
                            Else
                                dataTableBodyCell.Style.BackgroundColor.SetValue(defaultBackgroundColor)
                            End If

                            dataTableBodyCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
                        End If
                    Next
                    ' Flips even when no cell of the row was painted, so the color follows row
                    ' position, not the number of painted rows.
                    hasAlternatingBackgrounds = Not hasAlternatingBackgrounds
                Next
            End If

            '2 single header lines of a typical Qlik pivot table should be bold
            pivotHeaderRows = pTable.GetHeaderRows()
            ' Bolds every header row except the last: with three header rows, rows 0 and 1 become
            ' bold; with a single header row the range 0 To -1 is empty and nothing changes.
            For i As Integer = 0 To pivotHeaderRows.Count - 2
                For Each cell As DataTableCell In pivotHeaderRows(i).Cells
                    cell.Style.FontBold.SetValue(True)
                Next
            Next

            'In case the row header is indented all parent left header cells have to be bold
            If Me.Visualization.HyperCube.IndentMode Then
                For Each bodyRow As DataTableRow In pTable.GetBodyRows()
                    ' Stops one short of the last cell because each cell is compared with its
                    ' right neighbour. In a row of left header, left header, Data, the first cell
                    ' turns bold and the second, the innermost level, keeps its style.
                    For i As Integer = 0 To bodyRow.Cells.Count - 2
                        Dim cell As DataTableCell = bodyRow.Cells(i)

                        If cell.Type = DataTableCellType.DataLeftHeader OrElse cell.Type = DataTableCellType.SubTotalsLeftHeader OrElse cell.Type = DataTableCellType.TotalsLeftHeader Then
                            If bodyRow.Cells(i + 1).Type = DataTableCellType.DataLeftHeader OrElse bodyRow.Cells(i + 1).Type = DataTableCellType.SubTotalsLeftHeader OrElse bodyRow.Cells(i + 1).Type = DataTableCellType.TotalsLeftHeader Then
                                cell.Style.FontBold.SetValue(True)
                            End If
                        End If
                    Next
                Next
            End If

            'Handle Zero Values
            If Me.Visualization.UseCustomZeroValueStyles Then
                ' Runs last, so a zero content cell gets the zero text and background colors even
                ' over striping or custom colors set before. All rows are scanned and filtered by
                ' cell type; DataSupporter.AreEqual decides what counts as zero.
                zeroTextColor = Me.Visualization.CustomZeroValueTextColor
                zeroBackgroundColor = Me.Visualization.CustomZeroValueBackgroundColor

                For Each row As DataTableRow In pTable.Rows
                    For Each cell As DataTableCell In row.Cells
                        If cell.Type = DataTableCellType.Data OrElse cell.Type = DataTableCellType.Total OrElse cell.Type = DataTableCellType.SubTotal Then
                            If DataSupporter.AreEqual(cell.Value, 0.0) Then
                                cell.Style.TextColor.SetValue(zeroTextColor)
                                cell.Style.BackgroundColor.SetValue(zeroBackgroundColor)
                                cell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
                            End If
                        End If
                    Next
                Next
            End If
        End Sub

#Region "Helper"

        ''' <summary>
        ''' A measure takes precedence when a cell has both a measure and a dimension, and a cell
        ''' with neither yields Nothing. Several helpers cast the result to
        ''' QsVizlibPivotTableMeasure or read its properties directly, so on those paths the cell
        ''' must carry a measure.
        ''' </summary>
        Private Function GetValueProvider(ByVal pCell As Model.QsDataTableCell) As QsVizlibPivotTableValueProvider
            If pCell.Measure IsNot Nothing Then
                Return QsVizlibPivotTableMeasure.FromMeasure(pCell.Measure)
            ElseIf pCell.Dimension IsNot Nothing Then
                Return QsVizlibPivotTableDimension.FromDimension(pCell.Dimension)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Gets the effective FontSize.
        ''' </summary>
        Private Function GetEffectiveFontSize(ByVal pCell As QsDataTableCell) As Integer
            ' Header cells take the top or left header size. Content cells use attribute 3 scaled
            ' by 0.75 when their measure supplies it, otherwise the default content size. Any
            ' other type, such as Filler or the empty headers, gets 11.
            Select Case pCell.Type
                Case QsDataTableCellType.DataTopHeader, QsDataTableCellType.TotalsTopHeader, QsDataTableCellType.SubTotalsTopHeader
                    Return Me.Visualization.TopHeaderFontSize
                Case QsDataTableCellType.DataLeftHeader, QsDataTableCellType.TotalsLeftHeader, QsDataTableCellType.SubTotalsLeftHeader
                    Return Me.Visualization.LeftHeaderFontSize
                Case QsDataTableCellType.Data, QsDataTableCellType.Total, QsDataTableCellType.SubTotal
                    If pCell.Measure IsNot Nothing Then
                        ' The count check keeps index 3 in range and NaN means no value. CInt
                        ' rounds ties to even, so 16 gives 12, 15 gives 11 from 11.25, and 14
                        ' gives 10 from 10.5.
                        If pCell.Attributes.Count >= 4 AndAlso Not Double.IsNaN(pCell.Attributes.GetAttribute(3).Number) Then
                            Return CInt(pCell.Attributes.GetAttribute(3).Number * 0.75)
                        Else
                            Return Me.Visualization.DefaultContentCellFontSize
                        End If
                    Else
                        Return Me.Visualization.DefaultContentCellFontSize
                    End If
                Case Else
                    Return 11
            End Select
        End Function

        ''' <summary>
        ''' Gets the effective FontBold.
        ''' </summary>
        Private Function GetEffectiveFontBold(ByVal pCell As QsDataTableCell) As Boolean
            Dim pivotTableMeasure As QsVizlibPivotTableMeasure

            ' Filler shares the top header setting and empty headers are never bold. Every other
            ' type goes through the content rules: a bold content default wins outright;
            ' otherwise, when the measure uses custom font styles, a positive numeric attribute 8
            ' or the measure's CustomFontBold makes the cell bold.
            Select Case pCell.Type
                Case QsDataTableCellType.DataTopHeader, QsDataTableCellType.TotalsTopHeader, QsDataTableCellType.SubTotalsTopHeader, QsDataTableCellType.Filler
                    Return Me.Visualization.TopHeaderFontBold
                Case QsDataTableCellType.DataLeftHeader, QsDataTableCellType.TotalsLeftHeader, QsDataTableCellType.SubTotalsLeftHeader
                    Return Me.Visualization.LeftHeaderFontBold
                Case QsDataTableCellType.EmptyTopHeader, QsDataTableCellType.EmptyLeftHeader
                    Return False
                Case Else
                    If Me.Visualization.DefaultContentCellFontBold Then
                        Return Me.Visualization.DefaultContentCellFontBold
                    Else
                        pivotTableMeasure = CType(Me.GetValueProvider(pCell), QsVizlibPivotTableMeasure)

                        If pivotTableMeasure.UseCustomFontStyles Then
                            ' The count check keeps index 8 in range. A zero or non-numeric
                            ' attribute does not force False but falls through to CustomFontBold,
                            ' so the attribute can only switch bold on.
                            If pCell.Attributes.Count >= 9 AndAlso pCell.Attributes.GetAttribute(8).IsNumeric AndAlso pCell.Attributes.GetAttribute(8).Number > 0 Then
                                Return True
                            ElseIf pivotTableMeasure.CustomFontBold Then
                                Return True
                            End If
                        End If

                        Return False
                    End If
            End Select
        End Function

        ''' <summary>
        ''' Gets the effective FontItalic.
        ''' </summary>
        Private Function GetEffectiveFontItalic(ByVal pCell As QsDataTableCell) As Boolean
            Dim pivotTableMeasure As QsVizlibPivotTableMeasure

            ' Same precedence as GetEffectiveFontBold with the italic settings and attribute 9,
            ' guarded by Count >= 10; again the attribute can only switch italic on.
            Select Case pCell.Type
                Case QsDataTableCellType.DataTopHeader, QsDataTableCellType.TotalsTopHeader, QsDataTableCellType.SubTotalsTopHeader, QsDataTableCellType.Filler
                    Return Me.Visualization.TopHeaderFontItalic
                Case QsDataTableCellType.DataLeftHeader, QsDataTableCellType.TotalsLeftHeader, QsDataTableCellType.SubTotalsLeftHeader
                    Return Me.Visualization.LeftHeaderFontItalic
                Case QsDataTableCellType.EmptyTopHeader, QsDataTableCellType.EmptyLeftHeader
                    Return False
                Case Else
                    If Me.Visualization.DefaultContentCellFontItalic Then
                        Return Me.Visualization.DefaultContentCellFontItalic
                    Else
                        pivotTableMeasure = CType(Me.GetValueProvider(pCell), QsVizlibPivotTableMeasure)

                        If pivotTableMeasure.UseCustomFontStyles Then
                            If pCell.Attributes.Count >= 10 AndAlso pCell.Attributes.GetAttribute(9).IsNumeric AndAlso pCell.Attributes.GetAttribute(9).Number > 0 Then
                                Return True
                            ElseIf pivotTableMeasure.CustomFontItalic Then
                                Return True
                            End If
                        End If

                        Return False
                    End If
            End Select
        End Function

        ''' <summary>
        ''' Gets the effective FontUnderlined.
        ''' </summary>
        Private Function GetEffectiveFontUnderlined(ByVal pCell As QsDataTableCell) As Boolean
            Dim pivotTableMeasure As QsVizlibPivotTableMeasure

            ' Mirrors the bold and italic helpers with the underline settings and attribute 10,
            ' guarded by Count >= 11.
            Select Case pCell.Type
                Case QsDataTableCellType.DataTopHeader, QsDataTableCellType.TotalsTopHeader, QsDataTableCellType.SubTotalsTopHeader, QsDataTableCellType.Filler
                    Return Me.Visualization.TopHeaderFontUnderlined
                Case QsDataTableCellType.DataLeftHeader, QsDataTableCellType.TotalsLeftHeader, QsDataTableCellType.SubTotalsLeftHeader
                    Return Me.Visualization.LeftHeaderFontUnderlined
                Case QsDataTableCellType.EmptyTopHeader, QsDataTableCellType.EmptyLeftHeader
                    Return False
                Case Else
                    If Me.Visualization.DefaultContentCellFontUnderlined Then
                        Return Me.Visualization.DefaultContentCellFontUnderlined
                    Else
                        pivotTableMeasure = CType(Me.GetValueProvider(pCell), QsVizlibPivotTableMeasure)

                        If pivotTableMeasure.UseCustomFontStyles Then
                            If pCell.Attributes.Count >= 11 AndAlso pCell.Attributes.GetAttribute(10).IsNumeric AndAlso pCell.Attributes.GetAttribute(10).Number > 0 Then
                                Return True
                            ElseIf pivotTableMeasure.CustomFontUnderlined Then
                                Return True
                            End If
                        End If

                        Return False
                    End If
            End Select
        End Function

        ''' <summary>
        ''' Gets the effective TextColor.
        ''' </summary>
        Private Function GetEffectiveTextColor(pCell As QsDataTableCell, pRow As QsDataTableRow) As Color
            Dim pivotValueProvider As QsVizlibPivotTableValueProvider = Nothing
            Dim setColor As Color = Color.Empty

            ' The flags needed for a custom color differ by type. Top headers need
            ' UseCustomTextColor and UseCustomTextColorForHeader; left headers only
            ' UseCustomTextColor; totals UseCustomTextColor and UseCustomTextColorForTotals.
            ' Null-value colors apply only after custom colors are ruled out, except for Data
            ' cells, where null is checked first.
            Select Case pCell.Type
                Case QsDataTableCellType.DataTopHeader
                    pivotValueProvider = Me.GetValueProvider(pCell)

                    If pivotValueProvider.UseCustomTextColor AndAlso pivotValueProvider.UseCustomTextColorForHeader Then
                        Return pivotValueProvider.CustomTextColor
                    Else
                        If pCell.IsNull Then
                            Return Me.Visualization.TopHeaderNullValueTextColor
                        End If

                        Return Me.Visualization.DefaultTopHeaderCellTextColor
                    End If

                Case QsDataTableCellType.DataLeftHeader
                    pivotValueProvider = Me.GetValueProvider(pCell)

                    If pivotValueProvider.UseCustomTextColor Then
                        Return pivotValueProvider.CustomTextColor
                    Else
                        If pCell.IsNull Then
                            Return Me.Visualization.LeftHeaderNullValueTextColor
                        End If

                        ' In indent mode a left-header cell takes the total text color when its
                        ' own row holds any Total or SubTotal cell, so the label of a total row is
                        ' colored like its values.
                        If Me.Visualization.HyperCube.IndentMode Then
                            For Each cell As Model.QsDataTableCell In pRow.Cells
                                If cell.Type = QsDataTableCellType.Total OrElse cell.Type = QsDataTableCellType.SubTotal Then
                                    Return Me.Visualization.TotalCellTextColor
                                End If
                            Next
                        End If

                        Return Me.Visualization.DefaultLeftHeaderCellTextColor
                    End If

                Case QsDataTableCellType.Data
                    If pCell.IsNull Then
                        Return Me.Visualization.ContentNullValueTextColor
                    End If

                    ' The measure's cellForegroundColor attribute expression gives the index of
                    ' the cell attribute holding a per-cell color. A non-empty result beats the
                    ' provider and default colors; an empty one falls through to them.
                    If pCell.Measure IsNot Nothing AndAlso pCell.Measure.HasAttributeExpressionId("cellForegroundColor") Then
                        setColor = QsAppConnector.ConvertToColor(pCell.Attributes.GetAttribute(pCell.Measure.GetAttributeExpressionIndex("cellForegroundColor")))

                        If Not setColor.IsEmpty Then
                            Return setColor
                        End If
                    End If

                    ' Reached for non-null Data cells without a usable expression color; the
                    ' provider's properties are read directly, so it must not be Nothing here.
                    pivotValueProvider = Me.GetValueProvider(pCell)

                    If pivotValueProvider.UseCustomTextColor Then
                        Return pivotValueProvider.CustomTextColor
                    Else
                        Return Me.Visualization.DefaultContentCellTextColor
                    End If

                Case QsDataTableCellType.Total, QsDataTableCellType.SubTotal
                    pivotValueProvider = Me.GetValueProvider(pCell)

                    If pivotValueProvider.UseCustomTextColor AndAlso pivotValueProvider.UseCustomTextColorForTotals Then
                        Return pivotValueProvider.CustomTextColor
                    Else
                        Return Me.Visualization.TotalCellTextColor
                    End If

                Case QsDataTableCellType.TotalsTopHeader, QsDataTableCellType.SubTotalsTopHeader, QsDataTableCellType.TotalsLeftHeader, QsDataTableCellType.SubTotalsLeftHeader
                    Return Me.Visualization.TotalCellTextColor

                Case QsDataTableCellType.Filler
                    Return Me.Visualization.DefaultTopHeaderCellTextColor

                Case Else
                    ' Empty top and left headers and any other type get black text.
                    Return Color.Black
            End Select
        End Function

        ''' <summary>
        ''' Gets the effective BackgroundColor.
        ''' </summary>
        Private Function GetEffectiveBackgroundColor(ByVal pCell As QsDataTableCell, pRow As QsDataTableRow) As Color
            Dim pivotValueProvider As QsVizlibPivotTableValueProvider = Nothing
            Dim setColor As Color = Color.Empty

            ' Follows the same branches as GetEffectiveTextColor with background settings in place
            ' of text ones. Color.Empty means no background, which ExtractDataTableCellStyle then
            ' leaves unset.
            Select Case pCell.Type
                Case QsDataTableCellType.DataTopHeader
                    pivotValueProvider = Me.GetValueProvider(pCell)

                    If pivotValueProvider.UseCustomBackgroundColor AndAlso pivotValueProvider.UseCustomBackgroundColorForHeader Then
                        Return pivotValueProvider.CustomBackgroundColor
                    Else
                        If pCell.IsNull Then
                            Return Me.Visualization.TopHeaderNullValueBackgroundColor
                        End If
                        Return Me.Visualization.DefaultTopHeaderCellBackgroundColor
                    End If

                Case QsDataTableCellType.DataLeftHeader
                    pivotValueProvider = Me.GetValueProvider(pCell)

                    If pivotValueProvider.UseCustomBackgroundColor Then
                        Return pivotValueProvider.CustomBackgroundColor
                    Else
                        If pCell.IsNull Then
                            Return Me.Visualization.LeftHeaderNullValueBackgroundColor
                        End If

                        If Me.Visualization.HyperCube.IndentMode Then
                            For Each cell As Model.QsDataTableCell In pRow.Cells
                                If cell.Type = QsDataTableCellType.Total OrElse cell.Type = QsDataTableCellType.SubTotal Then
                                    Return Me.Visualization.TotalCellBackgroundColor
                                End If
                            Next
                        End If

                        Return Me.Visualization.DefaultLeftHeaderCellBackgroundColor
                    End If

                Case QsDataTableCellType.Data
                    If pCell.IsNull Then
                        Return Me.Visualization.ContentNullValueBackgroundColor
                    End If

                    If pCell.Measure IsNot Nothing AndAlso pCell.Measure.HasAttributeExpressionId("cellBackgroundColor") Then
                        setColor = QsAppConnector.ConvertToColor(pCell.Attributes.GetAttribute(pCell.Measure.GetAttributeExpressionIndex("cellBackgroundColor")))

                        If Not setColor.IsEmpty Then
                            Return setColor
                        End If
                    End If

                    pivotValueProvider = Me.GetValueProvider(pCell)

                    If pivotValueProvider.UseCustomBackgroundColor Then
                        Return pivotValueProvider.CustomBackgroundColor
                    Else
                        ' With striping on, plain Data cells return Color.Empty, so
                        ' ExtractDataTableCellStyle sets no background and the striping pass in
                        ' ApplyStyles paints them. Without striping they get the default content
                        ' background here.
                        If Not Me.Visualization.DefaultContentCellsHaveStripedBackground Then
                            Return Me.Visualization.DefaultContentCellBackgroundColor
                        Else
                            Return Color.Empty
                        End If
                    End If

                Case QsDataTableCellType.Total, QsDataTableCellType.SubTotal
                    pivotValueProvider = Me.GetValueProvider(pCell)

                    ' Total and subtotal cells take the provider's custom background only when
                    ' UseCustomBackgroundColor and UseCustomBackgroundColorForHeader are both set;
                    ' otherwise the total background applies.
                    If pivotValueProvider.UseCustomBackgroundColor AndAlso pivotValueProvider.UseCustomBackgroundColorForHeader Then
                        Return pivotValueProvider.CustomBackgroundColor
                    Else
                        Return Me.Visualization.TotalCellBackgroundColor
                    End If

                Case QsDataTableCellType.TotalsTopHeader, QsDataTableCellType.SubTotalsTopHeader, QsDataTableCellType.TotalsLeftHeader, QsDataTableCellType.SubTotalsLeftHeader
                    Return Me.Visualization.TotalCellBackgroundColor

                Case QsDataTableCellType.Filler
                    Return Me.Visualization.DefaultTopHeaderCellBackgroundColor

                Case Else
                    ' Empty headers and any other type get no background from here.
                    Return Color.Empty
            End Select
        End Function

        ''' <summary>
        ''' Gets the effective HorizontalContentAlignment.
        ''' </summary>
        Private Function GetEffectiveHorizontalAlignment(pCell As QsDataTableCell) As HorizontalContentAlignment
            Dim pivotTableMeasure As QsVizlibPivotTableMeasure

            ' Left headers, top headers and Filler use the visualization's header alignments.
            ' Content cells with a measure use its custom alignment when enabled, otherwise the
            ' default content alignment. Any other type is right-aligned, and every value passes
            ' through the inherited ConvertToHorizontalContentAlignment.
            Select Case pCell.Type
                Case QsDataTableCellType.DataLeftHeader, QsDataTableCellType.TotalsLeftHeader, QsDataTableCellType.SubTotalsLeftHeader
                    Return Me.ConvertToHorizontalContentAlignment(Me.Visualization.LeftHeaderCellTextAlignment)
                Case QsDataTableCellType.DataTopHeader, QsDataTableCellType.TotalsTopHeader, QsDataTableCellType.SubTotalsTopHeader, QsDataTableCellType.Filler
                    Return Me.ConvertToHorizontalContentAlignment(Me.Visualization.TopHeaderCellTextAlignment)
                Case QsDataTableCellType.Data, QsDataTableCellType.Total, QsDataTableCellType.SubTotal
                    If pCell.Measure IsNot Nothing Then
                        pivotTableMeasure = CType(Me.GetValueProvider(pCell), QsVizlibPivotTableMeasure)

                        If pivotTableMeasure.UseCustomTextAlignment Then
                            Return Me.ConvertToHorizontalContentAlignment(pivotTableMeasure.CustomTextAlignment)
                        Else
                            Return Me.ConvertToHorizontalContentAlignment(Me.Visualization.DefaultContentCellTextAlignment)
                        End If
                    Else
                        Return Me.ConvertToHorizontalContentAlignment(Me.Visualization.DefaultContentCellTextAlignment)
                    End If
                Case Else
                    Return HorizontalContentAlignment.Right
            End Select
        End Function

        ''' <summary>
        ''' Gets the effective VerticalAlignment.
        ''' </summary>
        Private Function GetEffectiveVerticalAlignment(ByVal pCell As Model.QsDataTableCell) As VerticalContentAlignment
            ' Every cell is vertically centered regardless of its type or the visualization's
            ' settings.
            Return VerticalContentAlignment.Middle
        End Function

#End Region

    End Class
End Namespace
