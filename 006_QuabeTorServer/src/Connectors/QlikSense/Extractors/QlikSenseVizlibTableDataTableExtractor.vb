Imports System.Drawing
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Styling

Namespace Connectors.QlikSense.Extractors
''' <summary>
''' Styles Vizlib table cells in two passes. Per-cell fonts, colours, titles and column borders are
''' set during extraction. ApplyStyles then sets row heights, paddings, stripes and table-level
''' borders, and later steps overwrite earlier ones.
''' </summary>
Friend Class QlikSenseVizlibTableDataTableExtractor: Inherits QlikSenseDataTableExtractor

    ''' <summary>The default color used for the header bottom border.</summary>
    Private Shared _DefaultHeaderBottomBorderColor As Color = Color.FromArgb(204, 204, 204)
   
    ''' <summary>
    ''' Gets the Vizlib table visualization currently being processed.
    ''' </summary>
    Private Shadows ReadOnly Property Visualization As QsVizlibTable
        Get
            ' DirectCast throws InvalidCastException unless the visualization passed to the
            ' constructor is a QsVizlibTable.
            Return DirectCast(MyBase.Visualization, QsVizlibTable)
        End Get
    End Property
    
    ''' <summary>The default color used for the header bottom border.</summary>
    Private Shared ReadOnly Property DefaultHeaderBottomBorderColor As Color
        Get
            ' Light grey bottom border that every header cell receives before any custom header
            ' border replaces it.
            Return _DefaultHeaderBottomBorderColor
        End Get
    End Property
    
    ''' <summary>
    ''' Initializes a new instance of the <see cref="QlikSenseVizlibTableDataTableExtractor"/> class.
    ''' </summary>
    ''' <param name="pAppConnector">The <see cref="QsAppConnector"/> that is using the current instance.</param>
    ''' <param name="pDatasourceObject">The datasource object to extract.</param>
    ''' <param name="pVisualization">The visualization to be processed.</param>
    ''' <param name="pParameters">The parameters to be used for this extractions.</param>
    ''' <param name="pSettings">The default settings to be used for this extraction.</param>
    Friend Sub New(pAppConnector As QsAppConnector, pDatasourceObject As DatasourceObject, pVisualization As QsVisualization, pParameters As NamedValueCollection,
                   pSettings As NamedValueCollection)
        MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pParameters, pSettings)
    End Sub

    ''' <summary>
    ''' Extracts the cell style.
    ''' </summary>
    ''' <param name="pCell">The cell to fill.</param>
    ''' <param name="pQsCell">The visualization cell to process.</param>
    ''' <param name="pQsRow">The table row containing the current cell.</param>
    Protected Overrides Sub ExtractDataTableCellStyle(pCell As DataTableCell, pQsCell As QsDataTableCell, pQsRow As QsDataTableRow)
        Dim lBackgroundColor As Color = Color.Empty
        Dim lValueProvider As QsVizlibTableValueProvider = Nothing

        ' The base style is applied first so every setting below overrides it.
        MyBase.ExtractDataTableCellStyle(pCell, pQsCell, pQsRow)
        
        ' This is Nothing when the cell has neither a measure nor a dimension. The title and
        ' border steps below use it without a check, so each styled cell needs one of the two.
        lValueProvider = Me.GetValueProvider(pQsCell)

        ' Alignments.
        pCell.Style.VerticalContentAlignment.SetValue(Me.GetEffectiveVerticalTextAlignment(pQsCell))
        pCell.Style.HorizontalContentAlignment.SetValue(Me.GetEffectiveHorizontalTextAlignment(pQsCell))
        
        ' Fonts.
        pCell.Style.FontName.SetValue(Me.GetEffectiveFontName(pQsCell))
        ' CByte throws OverflowException for sizes outside 0 to 255.
        pCell.Style.FontSize.SetValue(CByte(Me.GetEffectiveFontSize(pQsCell)))
        pCell.Style.FontBold.SetValue(Me.GetEffectiveFontBold(pQsCell))
        pCell.Style.FontItalic.SetValue(Me.GetEffectiveFontItalic(pQsCell))
        pCell.Style.FontUnderlined.SetValue(Me.GetEffectiveFontUnderline(pQsCell))
        
        ' Background and texts.
        pCell.Style.TextColor.SetValue(Me.GetEffectiveTextColor(pQsCell))
        
        lBackgroundColor = Me.GetEffectiveBackgroundColor(pQsCell)
        ' An empty colour leaves the background unset. ApplyStyles only fills cells whose
        ' background is not applicable, so stripe and non-striped colours still reach these cells.
        If Not lBackgroundColor.IsEmpty Then
            pCell.Style.BackgroundColor.SetValue(lBackgroundColor)
            pCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
        End If

        ' Replace the cell content with the title, if defined.
        If pQsCell.Type = QsDataTableCellType.DataTopHeader AndAlso lValueProvider.HasCustomTitle Then
            pCell.Value = lValueProvider.CustomTitle
            pCell.ValueType = DataTableCellValueType.Raw
        End If

        ' Borders.
        If lValueProvider.ShowRightBorder Then
            ' The right border of each row's last cell is cleared again in ApplyStyles. CByte
            ' throws for widths above 255.
            pCell.Style.RightBorderColor.SetValue(lValueProvider.RightBorderColor)
            pCell.Style.RightBorderLineType.SetValue(LineType.SingleSolid)
            pCell.Style.RightBorderWidth.SetValue(CByte(lValueProvider.RightBorderWidth))
        End If
    End Sub

    ''' <summary>
    ''' Executes post-processing actions when the <see cref="DataTable"/> creation has been done.
    ''' </summary>
    ''' <param name="pTable">The table to post-process.</param>
    Protected Overrides Sub PostProcessExtraction(pTable As DataTable)
        ' There is no extra post-processing beyond the base class.
        MyBase.PostProcessExtraction(pTable)
    End Sub
    
    ''' <summary>
    ''' <para>
    '''     Applies styles to the generated table.
    ''' </para>
    ''' <para>
    '''     Note that the visualization style is expected to have been extracted.
    ''' </para>
    ''' </summary>
    ''' <param name="pTable">The table to apply the style to.</param>
    Protected Overrides Sub ApplyStyles(pTable As DataTable)
        ' The step order matters. Border steps overwrite bottom borders set earlier: the default
        ' header border is replaced by the custom header border when one is enabled.
        Dim lCustomRowHeight As Integer = 0
        Dim lBodyOddRowBackgroundColor As Color = Nothing
        Dim lBodyEvenRowBackgroundColor As Color = Nothing
        Dim lBodyNonStripedRowBackgroundColor As Color = Nothing
        Dim lBodyRows As IEnumerable(Of DataTableRow) = Nothing
        Dim lTotalsBorderWidth As Integer = 0
        Dim lBorderLine As LineType = LineType.None
        Dim lTotalsBorderColor As Color = Nothing
        
        ' Set the row height.
        If Not Visualization.UseBodyRowAutoHeight Then
            lCustomRowHeight = Visualization.CustomBodyRowHeight
            For Each lRow As DataTableRow In pTable.GetBodyRows
                ' Only rows made entirely of body text cells are sized here. Rows holding totals
                ' are handled by the next step.
                If lRow.ContainsOnlyCells(DataTableCellType.Data) Then
                    lRow.HeightType = DataTableRowHeightType.PixelsFromExpression
                    lRow.HeightExpression = Expression.FromConstant(lCustomRowHeight)
                End If
            Next
        Else
            For Each lRow As DataTableRow In pTable.GetBodyRows
                If lRow.ContainsOnlyCells(DataTableCellType.Data) Then
                    lRow.HeightType = DataTableRowHeightType.Automatic
                End If
            Next
        End If

        ' Set the total row height.
        If Not Visualization.UseTotalsRowAutoHeight Then
            lCustomRowHeight = Visualization.CustomTotalsRowHeight
            ' Totals rows are searched among the body rows. With automatic totals height, these
            ' rows keep whatever height type they already had.
            For Each lRow As DataTableRow In pTable.GetBodyRows
                If lRow.ContainsAnyCell(DataTableCellType.Total) Then
                    lRow.HeightType = DataTableRowHeightType.PixelsFromExpression
                    lRow.HeightExpression = Expression.FromConstant(lCustomRowHeight)
                End If
            Next
        End If
        
        ' Apply default paddings first.
        For Each lRow In pTable.GetHeaderRows()
            For Each lCell In lRow.Cells
                ' Header paddings are fixed at 4 px vertically and 5 px horizontally.
                lCell.Style.TopPadding.SetValue(4)
                lCell.Style.BottomPadding.SetValue(4)
                lCell.Style.LeftPadding.SetValue(5)
                lCell.Style.RightPadding.SetValue(5)
            Next
        Next
        If Visualization.UseTotalsRowAutoHeight Then
            For Each lRow In pTable.GetBodyRows()
                For Each lCell In lRow.Cells
                    If lCell.Type = DataTableCellType.Total Then
                        lCell.Style.TopPadding.SetValue(4)
                        lCell.Style.BottomPadding.SetValue(4)
                        lCell.Style.LeftPadding.SetValue(5)
                        lCell.Style.RightPadding.SetValue(5)
                    End If
                Next
            Next
        End If
        
        ' Determine body background colors.
        If Not Visualization.StripedBodyRowBackground Then
            ' Only data cells without a background from an attribute expression take the
            ' non-striped colour. Totals and other cell types keep theirs.
            lBodyNonStripedRowBackgroundColor = Visualization.NonStripedBodyRowBackground
            If Not lBodyNonStripedRowBackgroundColor.IsEmpty Then
                For Each lRow In pTable.GetBodyRows()
                    For Each lCell As DataTableCell In lRow.Cells
                        If lCell.Type = DataTableCellType.Data AndAlso Not lCell.Style.BackgroundColor.IsApplicable Then
                            lCell.Style.BackgroundColor.SetValue(lBodyNonStripedRowBackgroundColor)
                            lCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
                        End If
                    Next
                Next
            End If
        End If

        ' Apply background color for striped rows.
        If Visualization.StripedBodyRowBackground Then
            lBodyOddRowBackgroundColor = Visualization.StripedBodyOddRowBackground
            lBodyEvenRowBackgroundColor = Visualization.StripedBodyEvenRowBackground
            lBodyRows = pTable.GetBodyRows
            
            ' Index 0 is skipped, so the first body row never receives a stripe colour. Unlike the
            ' non-striped case, every cell type in the row is filled.
            For iRowIndex As Integer = 1 To lBodyRows.Count - 1
                For Each lCell As DataTableCell In lBodyRows(iRowIndex).Cells
                    If Not lCell.Style.BackgroundColor.IsApplicable Then
                        ' A non-zero remainder converts to True. Rows 1, 3 and 5 take the odd
                        ' colour, and rows 2, 4 and 6 take the even colour.
                        If iRowIndex Mod 2 Then
                            If Not lBodyOddRowBackgroundColor.IsEmpty Then
                                lCell.Style.BackgroundColor.SetValue(lBodyOddRowBackgroundColor)
                                lCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
                            End If
                        Else
                            If Not lBodyEvenRowBackgroundColor.IsEmpty Then
                                lCell.Style.BackgroundColor.SetValue(lBodyEvenRowBackgroundColor)
                                lCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
                            End If
                        End If
                    End If
                Next
            Next
        End If

        ' Handle borders.
        lBorderLine = Visualization.TotalsBorderType
        ' Totals borders are applied to Total cells in every row, header rows included. CType to
        ' Byte throws for widths above 255.
        lTotalsBorderWidth = Visualization.TotalsBorderWidth
        lTotalsBorderColor = Visualization.TotalsBorderColor
        For Each lRow In pTable.Rows
            For Each lCell As DataTableCell In lRow.Cells
                ' Totals.
                If lCell.Type = DataTableCellType.Total Then
                    If Visualization.HasTotalsTopBorders Then
                        lCell.Style.TopBorderWidth.SetValue(CType(lTotalsBorderWidth, Byte))
                        lCell.Style.TopBorderColor.SetValue(lTotalsBorderColor)
                        lCell.Style.TopBorderLineType.SetValue(lBorderLine)
                    End If
                    If Visualization.HasTotalsBottomBorders Then
                        lCell.Style.BottomBorderWidth.SetValue(CType(lTotalsBorderWidth, Byte))
                        lCell.Style.BottomBorderColor.SetValue(lTotalsBorderColor)
                        lCell.Style.BottomBorderLineType.SetValue(lBorderLine)
                    Else
                        ' Without a custom totals bottom border, totals still get a 1 px solid
                        ' grey bottom line.
                        lCell.Style.BottomBorderWidth.SetValue(1)
                        lCell.Style.BottomBorderColor.SetValue(Color.FromArgb(166, 166, 166))
                        lCell.Style.BottomBorderLineType.SetValue(LineType.SingleSolid)
                    End If
                End If
            Next
        Next
        
        ' Apply horizontal borders.
        If Visualization.ShowHorizontalBodyBorders AndAlso Not CByte(Visualization.HorizontalBodyBorderType) = 0 Then
            lBorderLine = Visualization.HorizontalBodyBorderType
            lTotalsBorderWidth = Visualization.HorizontalBodyBorderWidth
            lTotalsBorderColor = Visualization.HorizontalBodyBorderColor
            
            For Each lRow In pTable.GetBodyRows()
                For Each lCell In lRow.Cells
                    ' Data.
                    If lCell.Type = DataTableCellType.Data Then
                        lCell.Style.BottomBorderColor.SetValue(lTotalsBorderColor)
                        lCell.Style.BottomBorderLineType.SetValue(lBorderLine)
                        lCell.Style.BottomBorderWidth.SetValue(CType(lTotalsBorderWidth, Byte))
                    End If
                Next
            Next
        End If
        
        For Each lRow As DataTableRow In pTable.Rows
            ' Erase a potential right border in the row.
            Dim lRightBorderCell As DataTableCell = lRow.Cells.Last
            lRightBorderCell.Style.RightBorderLineType.SetValue(LineType.None)
        Next
        
        ' Use default grid near body borders.
        For Each lRow As DataTableRow In pTable.GetHeaderRows()
            For iCellIndex As Integer = 0 To lRow.Cells.Count - 1
                With lRow.Cells(iCellIndex).Style
                    ' This is set on every header cell unconditionally, overwriting any bottom
                    ' border from earlier steps.
                    .BottomBorderColor.SetValue(DefaultHeaderBottomBorderColor)
                    .BottomBorderLineType.SetValue(LineType.SingleSolid)
                    .BottomBorderWidth.SetValue(1)
                End With
            Next
        Next

        ' Use custom color for borders on the header.
        If Visualization.HasHeaderBorders Then
            lTotalsBorderColor = Visualization.HeaderBorderColor
            lBorderLine = Visualization.HeaderBorderStyle
            lTotalsBorderWidth = Visualization.HeaderBorderWidth

            For Each lRow In pTable.GetHeaderRows()
                For iCellIndex As Integer = 0 To lRow.Cells.Count - 1
                    With lRow.Cells(iCellIndex).Style
                        If Visualization.HasTopHeaderBorder Then
                            .TopBorderColor.SetValue(lTotalsBorderColor)
                            .TopBorderLineType.SetValue(lBorderLine)
                            .TopBorderWidth.SetValue(CByte(lTotalsBorderWidth))
                        End If
                        If Visualization.HasBottomHeaderBorder Then
                            .BottomBorderColor.SetValue(lTotalsBorderColor)
                            .BottomBorderLineType.SetValue(lBorderLine)
                            .BottomBorderWidth.SetValue(CByte(lTotalsBorderWidth))
                        End If
                        ' With inner borders enabled, every cell but the last gets a right border.
                        ' The last one follows the right header border setting. For example, 3
                        ' cells with inner borders on and the right border off give 2 right borders.
                        If (iCellIndex = lRow.Cells.Count - 1 AndAlso Visualization.HasRightHeaderBorder) OrElse
                           (iCellIndex < lRow.Cells.Count - 1 AndAlso Visualization.HasInnerHeaderBorders) Then
                            .RightBorderColor.SetValue(lTotalsBorderColor)
                            .RightBorderLineType.SetValue(lBorderLine)
                            .RightBorderWidth.SetValue(CByte(lTotalsBorderWidth))
                        End If
                        ' Only the first cell gets a left border. Separators between cells come
                        ' from right borders.
                        If iCellIndex = 0 AndAlso Visualization.HasLeftHeaderBorder Then
                            .LeftBorderColor.SetValue(lTotalsBorderColor)
                            .LeftBorderLineType.SetValue(lBorderLine)
                            .LeftBorderWidth.SetValue(CByte(lTotalsBorderWidth))
                        End If

                    End With
                Next
            Next
        End If
    End Sub
    
    ''' <summary>
    ''' Gets the <see cref="QsVizlibTableValueProvider"/> corresponding to the value in the specified cell.
    ''' </summary>
    ''' <param name="pCell">The cell.</param>
    ''' <returns>A <see cref="QsVizlibTableValueProvider"/>, or <c>Nothing</c>.</returns>
    Private Function GetValueProvider(pCell As QsDataTableCell) As QsVizlibTableValueProvider
        ' When a cell has both, the measure takes precedence over the dimension.
        If pCell.Measure IsNot Nothing Then
            Return QsVizlibTableValueProvider.FromValueProvider(pCell.Measure)
        ElseIf pCell.Dimension IsNot Nothing Then
            Return QsVizlibTableValueProvider.FromValueProvider(pCell.Dimension)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Gets the effective font name for the specified cell.
    ''' </summary>
    ''' <param name="pCell">The cell.</param>
    ''' <returns>A <see cref="System.String"/>.</returns>
    Private Function GetEffectiveFontName(pCell As QsDataTableCell) As String
        Select Case pCell.Type
            Case QsDataTableCellType.DataTopHeader
                Return Visualization.HeaderFontName
            Case Else
                Return Visualization.BodyFontName
        End Select
    End Function
    
    ''' <summary>
    ''' Gets the effective font size for the specified cell.
    ''' </summary>
    ''' <param name="pCell">The cell.</param>
    ''' <returns>An <see cref="System.Int32"/>.</returns>
    Private Function GetEffectiveFontSize(pCell As QsDataTableCell) As Integer
        Select Case pCell.Type
            Case QsDataTableCellType.DataTopHeader
                Return Visualization.HeaderFontSize
            Case QsDataTableCellType.Total
                Return Visualization.TotalsFontSize
            Case Else
                Return Visualization.BodyFontSize
        End Select
    End Function
    
    ''' <summary>
    ''' Gets the effective font bold state for the specified cell.
    ''' </summary>
    ''' <param name="pCell">The cell.</param>
    ''' <returns>A <see cref="System.Boolean"/>.</returns>
    Private Function GetEffectiveFontBold(pCell As QsDataTableCell) As Boolean
        Select Case pCell.Type
            Case QsDataTableCellType.DataTopHeader
                Return Visualization.HeaderFontBold
            Case QsDataTableCellType.Total
                ' Totals are always bold and never italic or underlined, whatever the
                ' visualization settings.
                Return True
            Case Else
                ' Body cells must have a measure or dimension, or this dereferences Nothing.
                Return GetValueProvider(pCell).BodyTextBold
        End Select
    End Function
    
    ''' <summary>
    ''' Gets the effective font italic state for the specified cell.
    ''' </summary>
    ''' <param name="pCell">The cell.</param>
    ''' <returns>A <see cref="System.Boolean"/>.</returns>
    Private Function GetEffectiveFontItalic(pCell As QsDataTableCell) As Boolean
        Select Case pCell.Type
            Case QsDataTableCellType.DataTopHeader
                Return Visualization.HeaderFontItalic
            Case QsDataTableCellType.Total
                Return False
            Case Else
                Return GetValueProvider(pCell).BodyTextItalic
        End Select
    End Function
    
    ''' <summary>
    ''' Gets the effective font underlined state for the specified cell.
    ''' </summary>
    ''' <param name="pCell">The cell.</param>
    ''' <returns>A <see cref="System.Boolean"/>.</returns>
    Private Function GetEffectiveFontUnderline(pCell As QsDataTableCell) As Boolean
        Select Case pCell.Type
            Case QsDataTableCellType.DataTopHeader
                Return Visualization.HeaderFontUnderline
            Case QsDataTableCellType.Total
                Return False
            Case Else
                Return GetValueProvider(pCell).BodyTextUnderline
        End Select
    End Function
    
    ''' <summary>
    ''' Gets the effective horizontal text alignment for the specified cell.
    ''' </summary>
    ''' <param name="pCell">The cell.</param>
    ''' <returns>Am <see cref="HorizontalContentAlignment"/> object.</returns>
    Private Function GetEffectiveHorizontalTextAlignment(pCell As QsDataTableCell) As HorizontalContentAlignment
        Dim lTitleAlignment As QsTextAlignment = QsTextAlignment.Auto
        Dim lHorizontalHeaderTextAlignment As QsTextAlignment = QsTextAlignment.Auto
        Dim lTextAlignment As QsTextAlignment = QsTextAlignment.Auto

        Select Case pCell.Type
            Case QsDataTableCellType.DataTopHeader
                lHorizontalHeaderTextAlignment = Visualization.DefaultHeaderTextAlignment

                lTitleAlignment = GetValueProvider(pCell).TitleAlignment
                ' A column title alignment of Auto falls back to the visualization's default
                ' header alignment.
                If lTitleAlignment = QsTextAlignment.Auto Then
                    lTextAlignment = lHorizontalHeaderTextAlignment
                Else
                    lTextAlignment = lTitleAlignment
                End If
            Case Else
                lTextAlignment = GetValueProvider(pCell).BodyTextAlignment
        End Select

        Select Case lTextAlignment
            Case QsTextAlignment.Left
                Return HorizontalContentAlignment.Left
            Case QsTextAlignment.Centered
                Return HorizontalContentAlignment.Centered
            Case QsTextAlignment.Right
                Return HorizontalContentAlignment.Right
            Case Else
                ' Auto reaching this point throws, so a body alignment of Auto aborts styling. The
                ' same happens when both the title and the default header alignment are Auto.
                Throw New Exception("The effective horizontal alignment could not be determined.")
        End Select
    End Function

    ''' <summary>
    ''' Gets the effective vertical text alignment for the specified cell.
    ''' </summary>
    ''' <param name="pCell">The cell.</param>
    ''' <returns>A <see cref="VerticalContentAlignment"/> object.</returns>
    Private Function GetEffectiveVerticalTextAlignment(pCell As QsDataTableCell) As VerticalContentAlignment
        Select Case pCell.Type
            Case QsDataTableCellType.Data
                ' Only data cells use the column's vertical alignment. Headers, totals and all
                ' other cells are vertically centred.
                Return GetValueProvider(pCell).BodyTextVerticalAlignment
            Case Else
                Return VerticalContentAlignment.Middle
        End Select
    End Function
    
    ''' <summary>
    ''' Gets the effective text color for the specified cell.
    ''' </summary>
    ''' <param name="pCell">The cell.</param>
    ''' <returns>A <see cref="System.Drawing.Color"/>.</returns>
    Private Function GetEffectiveTextColor(pCell As QsDataTableCell) As Color
        Dim lHeaderValueProvider As QsVizlibTableValueProvider = Nothing
        Dim lTextColor As Color = Nothing
        
        Select Case pCell.Type
            Case QsDataTableCellType.DataTopHeader
                ' TitleTextColor will always have priority over all the headers.
                lHeaderValueProvider = GetValueProvider(pCell)
                ' A column title colour overrides the visualization header colour.
                If Not lHeaderValueProvider.TitleTextColor.IsEmpty Then
                    Return lHeaderValueProvider.TitleTextColor
                End If

                lHeaderValueProvider = Nothing
                Return Visualization.HeaderTextColor
            Case QsDataTableCellType.Total
                Return Visualization.TotalsTextColor
            Case Else
                ' Check for qAttributeExpressions.
                If pCell.Attributes.Count >= 1 Then
                    ' The first attribute expression supplies the text colour. An empty conversion
                    ' falls through to the default grey.
                    lTextColor = QsAppConnector.ConvertToColor(pCell.Attributes.GetAttribute(0))
                    If Not lTextColor.IsEmpty Then
                        Return lTextColor
                    End If
                End If

                ' Otherwise apply the default color.
                Return Color.FromArgb(128, 128, 128)
        End Select
    End Function

    ''' <summary>
    ''' Gets the effective background color for the specified cell.
    ''' </summary>
    ''' <param name="pCell">The cell.</param>
    ''' <returns>A <see cref="System.Drawing.Color"/>.</returns>
    Private Function GetEffectiveBackgroundColor(pCell As QsDataTableCell) As Color
        Dim lBackgroundColor As Color = Color.Empty
        Dim lHeaderValueProvider As QsVizlibTableValueProvider = Nothing
        
        Select Case pCell.Type
            Case QsDataTableCellType.DataTopHeader
                lHeaderValueProvider = GetValueProvider(pCell)
                If Not lHeaderValueProvider.TitleBackgroundColor.IsEmpty Then
                    Return lHeaderValueProvider.TitleBackgroundColor
                End If

                lHeaderValueProvider = Nothing
                Return Visualization.HeaderBackgroundColor
            Case QsDataTableCellType.Total
                Return Visualization.TotalsBackgroundColor
            Case Else
                ' Check for qAttributeExpressions.
                If pCell.Attributes.Count >= 2 Then
                    ' The second attribute expression supplies the background colour. The first is
                    ' read as the text colour.
                    lBackgroundColor = QsAppConnector.ConvertToColor(pCell.Attributes.GetAttribute(1))
                    If Not lBackgroundColor.IsEmpty Then
                        Return lBackgroundColor
                    End If
                End If

                ' Otherwise return transparent, which will allow returning the default table background color.
                Return Color.Empty
        End Select
    End Function
    
End Class
End Namespace
