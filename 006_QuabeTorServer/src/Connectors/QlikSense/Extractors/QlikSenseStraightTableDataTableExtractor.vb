' Turns a straight-table visualization into a styled data table by layering straight-table rules
' on the base extractor. PrepareExtraction saves and turns off the visualization's pagination, and
' PostProcessExtraction puts it back, so the two must run as a pair around the extraction. For
' each cell, ExtractDataTableCell turns URL and image dimensions into hyperlink or image values.
' ExtractDataTableCellStyle then resets the cell to fixed defaults and applies theme,
' attribute-expression and hyperlink styling in that order, so later steps win. ApplyStyles
' finally works on the whole table: header, column alignment, total rows, stripes, row height and
' image scaling.
Imports System.Drawing
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Fonts

Namespace Connectors.QlikSense.Extractors

    ''' <summary>
    ''' Extracts a data table for a straight table visualization
    ''' </summary>
    Friend Class QlikSenseStraightTableDataTableExtractor
        Inherits QlikSenseDataTableExtractor

        ''' <summary>
        ''' Narrows the base visualization to a straight table; DirectCast throws
        ''' InvalidCastException if the extractor was built with any other visualization type.
        ''' </summary>
        Private ReadOnly Property Visualization As QsStraightTable
            Get
                Return DirectCast(MyBase.Visualization, QsStraightTable)
            End Get
        End Property

        ''' <summary>
        ''' Holds the pagination flag from PrepareExtraction until PostProcessExtraction writes it
        ''' back to the visualization.
        ''' </summary>
        Private Property OriginalUsePagination As Boolean = False
        ''' <summary>
        ''' Regular font worked out once in the constructor from the app's current theme font; its
        ''' name is the starting font of every cell.
        ''' </summary>
        Private ReadOnly Property DefaultFontSettings As FontSettings = Nothing
        ''' <summary>
        ''' Semi-bold font from the same theme font; its name and bold flag are used for total rows
        ''' in ApplyStyles.
        ''' </summary>
        Private ReadOnly Property DefaultBoldFontSettings As FontSettings = Nothing
        ''' <summary>
        ''' Starting text color of every cell before theme or attribute colors are applied.
        ''' </summary>
        Private Shared ReadOnly Property DefaultTextColor As Color = Color.FromArgb(64, 64, 64)
        ''' <summary>
        ''' Starting color of all four borders of every cell.
        ''' </summary>
        Private Shared ReadOnly Property DefaultNormalBorderColor As Color = Color.FromArgb(242, 242, 242)
        ''' <summary>
        ''' Bottom border color of the header row, set in ApplyStyles.
        ''' </summary>
        Private Shared ReadOnly Property DefaultHeaderBorderColor As Color = Color.FromArgb(204, 204, 204)
        ''' <summary>
        ''' Border color between a total row and the body, on the top of a bottom total row or the
        ''' bottom of a total row right under the header.
        ''' </summary>
        Private Shared ReadOnly Property DefaultTotalsBorderColor As Color = Color.FromArgb(166, 166, 166)

        ''' <summary>
        ''' Creates a visualization data extractor
        ''' </summary>
        ''' <param name="pAppConnector">A QlikSense app connector</param>
        ''' <param name="pDatasourceObject">The datasource object that will return the data</param>
        ''' <param name="pVisualization">The visualization to extract the data from</param>
        ''' <param name="pParameters">The parameters to use for the extraction</param>
        ''' <param name="pSettings">The settings to use for the extraction</param>
        Friend Sub New(pAppConnector As QsAppConnector, pDatasourceObject As Persistency.Entities.DatasourceObject, pVisualization As QsVisualization, pParameters As Data.NamedValueCollection, pSettings As Data.NamedValueCollection)
            ' The base constructor must run first because it sets the visualization and connector
            ' used by every override below.
            MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pParameters, pSettings)

            ' The theme font is read at construction, so fonts are fixed for the life of the
            ' extractor even if the app theme changes later.
            Me._DefaultFontSettings = FontSupporter.EvaluateRegularFont(pAppConnector.CurrentThemeFont)
            Me._DefaultBoldFontSettings = FontSupporter.EvaluateSemiBoldFont(pAppConnector.CurrentThemeFont)
        End Sub

        ''' <summary>
        ''' Prepares the extraction
        ''' </summary>
        Protected Overrides Sub PrepareExtraction()
            ' The base preparation runs first, and only then is pagination switched off, so the
            ' flag saved here is the visualization's own setting.
            MyBase.PrepareExtraction()

            Me.OriginalUsePagination = Me.Visualization.UsePagination
            ' With pagination off, the straight table is extracted as one table;
            ' PostProcessExtraction must run afterwards or the visualization keeps this changed
            ' setting.
            Me.Visualization.UsePagination = False
        End Sub

        ''' <summary>
        ''' Extracts a cell
        ''' </summary>
        ''' <param name="pQsCell">The qs cell to extract the cell from</param>
        ''' <param name="pNumberFormattingInfo">The number formatting info, if any</param>
        ''' <param name="pSuggestedFormatStrings">The list of suggested format strings</param>
        ''' <returns>The cell, or Nothing for no cell</returns>
        Protected Overrides Function ExtractDataTableCell(pQsCell As QsDataTableCell, pNumberFormattingInfo As Data.NumberFormattingInfo, pSuggestedFormatStrings As List(Of String)) As Data.DataTableCell
            ' Starts as Nothing only as a declaration; the base result replaces it on the next
            ' step.
            Dim lCellResult As Data.DataTableCell = Nothing

            ' The base extraction gives the plain value and cell type; the checks below only
            ' refine Data cells that come from a dimension.
            lCellResult = MyBase.ExtractDataTableCell(pQsCell, pNumberFormattingInfo, pSuggestedFormatStrings)

            'In QlikSense urls and images are not strongly typed, so we need to convert string to hyperlink and to images even after the basic extraction
            If lCellResult.Type = Data.DataTableCellType.Data AndAlso pQsCell.Dimension IsNot Nothing AndAlso pQsCell.Dimension.RepresentationType = QsRepresentationType.Url Then
                ' A null URL cell becomes an empty raw value rather than a hyperlink with no
                ' address.
                If pQsCell.IsNull Then
                    lCellResult.Value = Nothing
                    lCellResult.ValueType = Data.DataTableCellValueType.Raw
                Else
                    ' The URL's position decides which part is shown and which part is the link
                    ' target; any other position leaves the base result as it is.
                    Select Case pQsCell.Dimension.UrlPosition
                        Case QsUrlPosition.Dimension
                            ' The data text is the link target here, and the dimension's fixed
                            ' label is shown instead, so every row shows the same label.
                            lCellResult.Value = pQsCell.Dimension.HyperlinkLabel
                            lCellResult.HyperlinkUrl = pQsCell.Value.Text
                            lCellResult.ValueType = Data.DataTableCellValueType.Hyperlink
                        Case QsUrlPosition.Attribute
                            ' Here the data text is shown, and the target comes from the attribute
                            ' expression with id "url".
                            lCellResult.Value = pQsCell.Value.Text

                            ' Attribute ids and attribute values share the same index, so the
                            ' position of "url" in the id list picks the matching attribute.
                            For vIndex As Integer = 0 To pQsCell.Dimension.AttributeExpressionIds.Count - 1
                                ' The id check is case-sensitive, unlike the style loops, which
                                ' lowercase ids. The count check skips an id with no matching
                                ' value, so the hyperlink URL then stays as the base set it. If
                                ' "url" occurs more than once, the last matching one wins.
                                If pQsCell.Dimension.AttributeExpressionIds(vIndex) = "url" AndAlso pQsCell.Attributes.Count - 1 >= vIndex Then
                                    lCellResult.HyperlinkUrl = pQsCell.Attributes.GetAttribute(vIndex).Text
                                End If
                            Next

                            ' The value type becomes Hyperlink even when no "url" attribute
                            ' matched.
                            lCellResult.ValueType = Data.DataTableCellValueType.Hyperlink
                    End Select
                End If
            End If
            ' Checked apart from the URL case; both read the same representation type, so at most
            ' one of the two blocks runs for a cell.
            If lCellResult.Type = Data.DataTableCellType.Data AndAlso pQsCell.Dimension IsNot Nothing AndAlso pQsCell.Dimension.RepresentationType = QsRepresentationType.Image Then
                ' Any other image representation type leaves the cell as the base extracted it.
                Select Case pQsCell.Dimension.ImageRepresentationType
                    Case QsImageRepresentationType.DataContainsUrl
                        ' The cell's own text is treated as the image address, and the value is
                        ' replaced by the downloaded image.
                        lCellResult.Value = Network.NetworkSupporter.DownloadImage(lCellResult.Value.ToString)
                        lCellResult.ValueType = Data.DataTableCellValueType.Image
                    Case QsImageRepresentationType.DataContainsLabel
                        ' The shown value is only a label, so the address is taken from the
                        ' attribute at the index of the "imageUrl" expression.
                        lCellResult.Value = Network.NetworkSupporter.DownloadImage(pQsCell.Attributes.GetAttribute(pQsCell.Dimension.GetAttributeExpressionIndex("imageUrl")).Text)
                        lCellResult.ValueType = Data.DataTableCellValueType.Image
                End Select
            End If

            ' Image values are later turned into scaled graphics by ApplyStyles once the row
            ' height is known.
            Return lCellResult
        End Function

        ''' <summary>
        ''' Extracts the cell style
        ''' </summary>
        ''' <param name="pCell">The cell to contain the style</param>
        ''' <param name="pQsCell">The qs cell to extract the cell style from</param>
        ''' <param name="pQsRow">The qs row containing the cell</param>
        Protected Overrides Sub ExtractDataTableCellStyle(pCell As Data.DataTableCell, pQsCell As QsDataTableCell, pQsRow As QsDataTableRow)
            ' Saved before the base call and written back right after it, so the base styling
            ' cannot leave the cell's value changed.
            Dim lOriginalValue As Object = pCell.Value 'The value needs to be restored because DataTableCell.Style does some magic on the value
            Dim lCellColor As Color = Color.Empty
            ' Tracks, within one attribute loop, whether an explicit foreground color was set, so
            ' a later background color does not overwrite it with a computed contrast color.
            Dim lTextColorWasAlreadyApplied As Boolean = False

            ' Whatever the base sets is mostly overwritten by the fixed defaults next, so straight
            ' tables do not inherit the base font, border or padding choices.
            MyBase.ExtractDataTableCellStyle(pCell, pQsCell, pQsRow)

            pCell.Value = lOriginalValue 'Restore value

            With pCell.Style
                ' Fixed starting style for every cell: 9 point regular font, the default text
                ' color, 1-pixel solid borders in the normal border color, and 5 padding on each
                ' side. Theme and attribute steps below only override parts of it.
                .FontSize.SetValue(9)
                .FontBold.SetValue(False)
                .FontItalic.SetValue(False)
                .FontUnderlined.SetValue(False)
                .FontName.SetValue(Me.DefaultFontSettings.Name)
                .TextColor.SetValue(DefaultTextColor)
                .TopBorderColor.SetValue(DefaultNormalBorderColor)
                .TopBorderLineType.SetValue(Data.LineType.SingleSolid)
                .TopBorderWidth.SetValue(1)
                .BottomBorderColor.SetValue(DefaultNormalBorderColor)
                .BottomBorderLineType.SetValue(Data.LineType.SingleSolid)
                .BottomBorderWidth.SetValue(1)
                .LeftBorderColor.SetValue(DefaultNormalBorderColor)
                .LeftBorderLineType.SetValue(Data.LineType.SingleSolid)
                .LeftBorderWidth.SetValue(1)
                .RightBorderColor.SetValue(DefaultNormalBorderColor)
                .RightBorderLineType.SetValue(Data.LineType.SingleSolid)
                .RightBorderWidth.SetValue(1)
                .TopPadding.SetValue(5)
                .BottomPadding.SetValue(5)
                .LeftPadding.SetValue(5)
                .RightPadding.SetValue(5)
            End With


            With pCell.Style
                ' A cell with no value provider gets no horizontal alignment here, so header cells
                ' of such columns may stay unset until ApplyStyles chooses one.
                If pQsCell.ValueProvider IsNot Nothing Then
                    Select Case pQsCell.ValueProvider.TextAlignment
                        Case QsTextAlignment.Auto
                            ' Headers in Auto mode are left unset on purpose. ApplyStyles later
                            ' aligns them to match the data cells of their column.
                            If pCell.Type = Data.DataTableCellType.DataTopHeader Then
                                'Do nothing
                            ElseIf pCell.Value IsNot Nothing AndAlso pCell.ValueType = Data.DataTableCellValueType.Raw AndAlso (Data.TypeSupporter.IsOfNumericType(pCell.Value) OrElse TypeOf pCell.Value Is Date) Then
                                .HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Right)
                            Else
                                .HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Left)
                            End If
                        Case QsTextAlignment.Left
                            .HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Left)
                        Case QsTextAlignment.Centered
                            .HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Centered)
                        Case QsTextAlignment.Right
                            .HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Right)
                    End Select
                End If
            End With


            ' Header and total cells are centered vertically; all other cells, data included, sit
            ' at the top.
            If pCell.Type = Data.DataTableCellType.DataTopHeader OrElse pCell.Type = Data.DataTableCellType.Total Then
                pCell.Style.VerticalContentAlignment.SetValue(Data.VerticalContentAlignment.Middle)
            Else
                pCell.Style.VerticalContentAlignment.SetValue(Data.VerticalContentAlignment.Top)
            End If


            ' Theme settings are applied by cell type, and each is applied only when the theme
            ' says it has a value, so unset theme parts keep the defaults above.
            With pCell.Style
                Select Case pCell.Type
                    Case Data.DataTableCellType.DataTopHeader
                        If Me.Visualization.Theme.HasHeaderFontSize Then .FontSize.SetValue(Me.Visualization.Theme.HeaderFontSize)
                        If Me.Visualization.Theme.HasHeaderFontName Then .FontName.SetValue(Me.Visualization.Theme.HeaderFontName)
                        If Me.Visualization.Theme.HasHeaderTextColor Then .TextColor.SetValue(Me.Visualization.Theme.HeaderTextColor)
                        If Me.Visualization.Theme.HasHeaderBackgroundColor Then
                            .BackgroundPattern.SetValue(Data.TexturePattern.Solid)
                            .BackgroundColor.SetValue(Me.Visualization.Theme.HeaderBackgroundColor)
                        End If

                        If Me.Visualization.Theme.HasHeaderFontStyle Then
                            .FontBold.SetValue(Me.Visualization.Theme.HeaderBold)
                            .FontItalic.SetValue(Me.Visualization.Theme.HeaderItalic)
                            .FontUnderlined.SetValue(Me.Visualization.Theme.HeaderUnderlined)
                        End If
                    Case Data.DataTableCellType.Total
                        If Me.Visualization.Theme.HasTotalFontSize Then .FontSize.SetValue(Me.Visualization.Theme.TotalFontSize)
                        If Me.Visualization.Theme.HasTotalFontName Then .FontName.SetValue(Me.Visualization.Theme.TotalFontName)
                        If Me.Visualization.Theme.HasTotalTextColor Then .TextColor.SetValue(Me.Visualization.Theme.TotalTextColor)
                        If Me.Visualization.Theme.HasTotalBackgroundColor Then
                            .BackgroundPattern.SetValue(Data.TexturePattern.Solid)
                            .BackgroundColor.SetValue(Me.Visualization.Theme.TotalBackgroundColor)
                        End If

                        If Me.Visualization.Theme.HasTotalFontStyle Then
                            .FontBold.SetValue(Me.Visualization.Theme.TotalBold)
                            .FontItalic.SetValue(Me.Visualization.Theme.TotalItalic)
                            .FontUnderlined.SetValue(Me.Visualization.Theme.TotalUnderlined)
                        End If
                    Case Data.DataTableCellType.Data
                        ' Dimension and measure styling are two separate checks; a value provider
                        ' that is neither type gets no theme styling here.
                        If pQsCell.ValueProvider IsNot Nothing AndAlso TypeOf pQsCell.ValueProvider Is QsDimension Then
                            If Me.Visualization.Theme.HasDimensionFontSize Then .FontSize.SetValue(Me.Visualization.Theme.DimensionFontSize)
                            If Me.Visualization.Theme.HasDimensionFontName Then .FontName.SetValue(Me.Visualization.Theme.DimensionFontName)
                            If Me.Visualization.Theme.HasDimensionTextColor Then .TextColor.SetValue(Me.Visualization.Theme.DimensionTextColor)
                            If Me.Visualization.Theme.HasDimensionBackgroundColor Then
                                .BackgroundPattern.SetValue(Data.TexturePattern.Solid)
                                .BackgroundColor.SetValue(Me.Visualization.Theme.DimensionBackgroundColor)
                            End If

                            If Me.Visualization.Theme.HasDimensionFontStyle Then
                                .FontBold.SetValue(Me.Visualization.Theme.DimensionBold)
                                .FontItalic.SetValue(Me.Visualization.Theme.DimensionItalic)
                                .FontUnderlined.SetValue(Me.Visualization.Theme.DimensionUnderlined)
                            End If
                        End If

                        If pQsCell.ValueProvider IsNot Nothing AndAlso TypeOf pQsCell.ValueProvider Is QsMeasure Then
                            If Me.Visualization.Theme.HasMeasureFontSize Then .FontSize.SetValue(Me.Visualization.Theme.MeasureFontSize)
                            If Me.Visualization.Theme.HasMeasureFontName Then .FontName.SetValue(Me.Visualization.Theme.MeasureFontName)
                            If Me.Visualization.Theme.HasMeasureTextColor Then .TextColor.SetValue(Me.Visualization.Theme.MeasureTextColor)
                            If Me.Visualization.Theme.HasMeasureBackgroundColor Then
                                .BackgroundPattern.SetValue(Data.TexturePattern.Solid)
                                .BackgroundColor.SetValue(Me.Visualization.Theme.MeasureBackgroundColor)
                            End If

                            If Me.Visualization.Theme.HasMeasureFontStyle Then
                                .FontBold.SetValue(Me.Visualization.Theme.MeasureBold)
                                .FontItalic.SetValue(Me.Visualization.Theme.MeasureItalic)
                                .FontUnderlined.SetValue(Me.Visualization.Theme.MeasureUnderlined)
                            End If
                        End If

                        ' Runs after the measure block, so a null measure value ends up with
                        ' dimension styling, replacing any measure styling it just got.
                        If pCell.Value Is Nothing Then
                            'The valueProvider does not reflect what happens with null values, null values are styled like dimensions
                            If Me.Visualization.Theme.HasDimensionFontSize Then .FontSize.SetValue(Me.Visualization.Theme.DimensionFontSize)
                            If Me.Visualization.Theme.HasDimensionFontName Then .FontName.SetValue(Me.Visualization.Theme.DimensionFontName)
                            If Me.Visualization.Theme.HasDimensionTextColor Then .TextColor.SetValue(Me.Visualization.Theme.DimensionTextColor)
                            If Me.Visualization.Theme.HasDimensionBackgroundColor Then
                                .BackgroundPattern.SetValue(Data.TexturePattern.Solid)
                                .BackgroundColor.SetValue(Me.Visualization.Theme.DimensionBackgroundColor)
                            End If

                            If Me.Visualization.Theme.HasDimensionFontStyle Then
                                .FontBold.SetValue(Me.Visualization.Theme.DimensionBold)
                                .FontItalic.SetValue(Me.Visualization.Theme.DimensionItalic)
                                .FontUnderlined.SetValue(Me.Visualization.Theme.DimensionUnderlined)
                            End If
                        End If
                End Select
            End With

            ' Text wrapping is turned on for every cell type.
            pCell.Style.WrapText.SetValue(True)

            With pCell.Style
                ' Dimension attribute colors apply only to non-null data cells; headers, totals
                ' and nulls keep their theme colors.
                If pQsCell.Dimension IsNot Nothing AndAlso pCell.Type = Data.DataTableCellType.Data AndAlso Not pQsCell.IsNull Then
                    lTextColorWasAlreadyApplied = False

                    ' Ids are lowercased, so the match is case-insensitive. The attribute at the
                    ' same index holds the color expression's result.
                    For vIndex As Integer = 0 To (pQsCell.Dimension.AttributeExpressionIds.Count - 1)
                        Dim vAttributeId As String = pQsCell.Dimension.AttributeExpressionIds(vIndex).ToLower

                        Select Case vAttributeId
                            Case "cellbackgroundcolor"
                                lCellColor = QsAppConnector.ConvertToColor(pQsCell.Attributes.GetAttribute(vIndex))

                                ' An empty color from the conversion means no usable color, and
                                ' the cell keeps its current background.
                                If Not lCellColor.IsEmpty Then
                                    pCell.Style.BackgroundColor.SetValue(lCellColor)
                                    pCell.Style.BackgroundPattern.SetValue(Data.TexturePattern.Solid)

                                    ' Example: ids ["cellForegroundColor", "cellBackgroundColor"]
                                    ' keep the explicit text color and only add the background; in
                                    ' the reverse order the contrast color is set first and then
                                    ' replaced by the explicit one. Either way an explicit
                                    ' foreground wins.
                                    If Not lTextColorWasAlreadyApplied Then
                                        ' The text color is derived from the background so the
                                        ' text stays readable on it.
                                        pCell.Style.TextColor.SetValue(QsAppConnector.GetDefaultTextColor(lCellColor))
                                    End If
                                End If
                            Case "cellforegroundcolor"
                                lCellColor = QsAppConnector.ConvertToColor(pQsCell.Attributes.GetAttribute(vIndex))

                                If Not lCellColor.IsEmpty Then
                                    lTextColorWasAlreadyApplied = True

                                    pCell.Style.TextColor.SetValue(lCellColor)
                                End If
                        End Select
                    Next
                End If
            End With

            With pCell.Style
                ' The same color rules as the dimension loop, but driven by the measure's
                ' attribute ids. The flag is reset, so a dimension foreground does not stop a
                ' measure background from changing the text color.
                If pQsCell.Measure IsNot Nothing AndAlso pCell.Type = Data.DataTableCellType.Data AndAlso Not pQsCell.IsNull Then
                    lTextColorWasAlreadyApplied = False

                    For vIndex As Integer = 0 To (pQsCell.Measure.AttributeExpressionIds.Count - 1)
                        Dim vAttributeId As String = pQsCell.Measure.AttributeExpressionIds(vIndex).ToLower

                        Select Case vAttributeId
                            Case "cellbackgroundcolor"
                                lCellColor = QsAppConnector.ConvertToColor(pQsCell.Attributes.GetAttribute(vIndex))

                                If Not lCellColor.IsEmpty Then
                                    pCell.Style.BackgroundColor.SetValue(lCellColor)
                                    pCell.Style.BackgroundPattern.SetValue(Data.TexturePattern.Solid)

                                    If Not lTextColorWasAlreadyApplied Then
                                        pCell.Style.TextColor.SetValue(QsAppConnector.GetDefaultTextColor(lCellColor))
                                    End If
                                End If
                            Case "cellforegroundcolor"
                                lCellColor = QsAppConnector.ConvertToColor(pQsCell.Attributes.GetAttribute(vIndex))

                                If Not lCellColor.IsEmpty Then
                                    lTextColorWasAlreadyApplied = True

                                    pCell.Style.TextColor.SetValue(lCellColor)
                                End If
                        End Select
                    Next
                End If
            End With

            With pCell.Style
                ' Hyperlinks always get this fixed link color. It is set last, so it overrides
                ' theme, attribute and stripe colors set so far; only stripe text colors in
                ' ApplyStyles can still replace it.
                If pCell.ValueType = Data.DataTableCellValueType.Hyperlink Then
                    .TextColor.SetValue(Color.FromArgb(63, 128, 179))
                End If
            End With


            ' Image and graphic cells use the dimension's image alignment, replacing any text
            ' alignment chosen above.
            If pQsCell.Dimension IsNot Nothing Then
                If pCell.ValueType = Data.DataTableCellValueType.Image OrElse pCell.ValueType = Data.DataTableCellValueType.Graphic Then
                    pCell.Style.HorizontalContentAlignment.SetValue(pQsCell.Dimension.ImageAlignment)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Post-processes the extraction
        ''' </summary>
        ''' <param name="pTable">The table to post-process</param>
        Protected Overrides Sub PostProcessExtraction(pTable As Data.DataTable)
            ' The base post-processing runs before pagination is restored, so the whole extraction
            ' finishes with pagination still off.
            MyBase.PostProcessExtraction(pTable)

            ' Puts back the value saved in PrepareExtraction, leaving the visualization as it was
            ' before the extraction.
            Me.Visualization.UsePagination = Me.OriginalUsePagination
        End Sub

        ''' <summary>
        ''' Applies specific styling to the data table
        ''' </summary>
        ''' <param name="pTable">The data table</param>
        Protected Overrides Sub ApplyStyles(pTable As Data.DataTable)
            ' Set to -1 only as a starting value; it is computed again for each image cell before
            ' use.
            Dim lScalingFactor As Decimal = -1
            ' Counts, per column, the data cells that are not left-aligned; it decides the
            ' header's alignment.
            Dim lNonEmptyCellsCount As Integer = 0
            Dim lExtractedRowHeight As Integer = 0
            Dim lIsOddRow As Boolean = False

            'Fonts
            'Header font
            For Each lCell In pTable.Rows.First.Cells
                ' The first row is the header; it is always bold, whatever font style the theme
                ' gave it in the cell pass.
                lCell.Style.FontBold.SetValue(True)

                If Me.Visualization.Theme.HasHeaderFontSize Then lCell.Style.FontSize.SetValue(Me.Visualization.Theme.HeaderFontSize)
            Next

            'Header border
            For Each lCell In pTable.Rows.First.Cells
                ' Only the header's bottom border gets the darker header color; its other borders
                ' keep the normal color.
                lCell.Style.BottomBorderColor.SetValue(DefaultHeaderBorderColor)
            Next

            'Alignment
            With pTable.Rows.First
                For vIndex As Integer = 0 To .Cells.Count - 1
                    ' Only headers left unset by the cell pass, such as those in Auto mode, are
                    ' aligned here; headers with an explicit alignment are not touched.
                    If Not .Cells(vIndex).Style.HorizontalContentAlignment.IsApplicable Then
                        lNonEmptyCellsCount = 0
                        ' The header row itself is also visited, but only Data cells are counted,
                        ' so headers and totals do not affect the result.
                        For Each lRow In pTable.Rows
                            With lRow.Cells(vIndex)
                                If .Type = Data.DataTableCellType.Data Then
                                    If .Style.HorizontalContentAlignment.Value <> Data.HorizontalContentAlignment.Left Then lNonEmptyCellsCount += 1
                                End If
                            End With
                        Next

                        ' Example: a column whose data cells are Right, Left and Right counts 2,
                        ' so its header is right-aligned; an all-left column counts 0 and its
                        ' header goes left.
                        If lNonEmptyCellsCount = 0 Then
                            .Cells(vIndex).Style.HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Left)
                        Else
                            .Cells(vIndex).Style.HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Right)
                        End If
                    End If
                Next
            End With

            'Totals
            If pTable.Rows.Last.ContainsAnyCell(Data.DataTableCellType.Total) Then
                For Each lCell In pTable.Rows.Last.Cells
                    With lCell.Style
                        .FontName.SetValue(Me.DefaultBoldFontSettings.Name)
                        .FontBold.SetValue(Me.DefaultBoldFontSettings.Bold)

                        .TopBorderColor.SetValue(DefaultTotalsBorderColor)
                    End With
                Next
            End If
            ' A second row with total cells is treated as totals directly under the header, so the
            ' darker border goes on its bottom instead. The count check keeps a header-only table
            ' from reading past the end.
            If pTable.Rows.Count >= 2 AndAlso pTable.Rows(1).ContainsAnyCell(Data.DataTableCellType.Total) Then
                For Each lCell In pTable.Rows(1).Cells
                    With lCell.Style
                        .FontName.SetValue(Me.DefaultBoldFontSettings.Name)
                        .FontBold.SetValue(Me.DefaultBoldFontSettings.Bold)

                        .BottomBorderColor.SetValue(DefaultTotalsBorderColor)
                    End With
                Next
            End If


            'Stripes
            lIsOddRow = True

            ' Without stripes in the theme, rows keep their cell-level colors. With stripes, the
            ' row colors here replace cell background and text colors already set, including
            ' attribute and hyperlink colors.
            If Me.Visualization.Theme.HasStripes Then
                For Each lRow In pTable.GetBodyRows
                    If Not lRow.ContainsAnyCell(Data.DataTableCellType.Total) Then
                        For Each lCell In lRow.Cells
                            If lIsOddRow Then
                                If Me.Visualization.Theme.HasOddRowTextColor Then lCell.Style.TextColor.SetValue(Me.Visualization.Theme.OddRowTextColor)
                                If Me.Visualization.Theme.HasOddRowBackgroundColor Then
                                    lCell.Style.BackgroundPattern.SetValue(Data.TexturePattern.Solid)
                                    lCell.Style.BackgroundColor.SetValue(Me.Visualization.Theme.OddRowBackgroundColor)
                                End If
                            Else
                                If Me.Visualization.Theme.HasEvenRowTextColor Then lCell.Style.TextColor.SetValue(Me.Visualization.Theme.EvenRowTextColor)
                                If Me.Visualization.Theme.HasEvenRowBackgroundColor Then
                                    lCell.Style.BackgroundPattern.SetValue(Data.TexturePattern.Solid)
                                    lCell.Style.BackgroundColor.SetValue(Me.Visualization.Theme.EvenRowBackgroundColor)
                                End If
                            End If
                        Next

                        lIsOddRow = Not lIsOddRow
                    End If
                Next
            End If

            'row height
            lExtractedRowHeight = 9 + Me.Visualization.Theme.RowHeight * (1.33D * Math.Max(Me.Visualization.Theme.MeasureFontSize, Me.Visualization.Theme.DimensionFontSize))
            For Each lDataRow In pTable.GetBodyRows
                ' Empty rows and rows made only of filler cells keep their own height.
                If lDataRow.Cells.Count <> 0 AndAlso Not lDataRow.ContainsOnlyCells(Data.DataTableCellType.Filler) Then
                    lDataRow.HeightType = Data.DataTableRowHeightType.PixelsFromExpression
                    ' The height is stored as a constant expression, so every styled body row gets
                    ' the same height.
                    lDataRow.HeightExpression = Persistency.Entities.Expression.FromConstant(lExtractedRowHeight)

                    For Each lCell In lDataRow.Cells
                        If lCell.Value IsNot Nothing AndAlso lCell.ValueType = Data.DataTableCellValueType.Image Then
                            'Resize graphic to better fit into the row
                            lScalingFactor = 1 / ((lExtractedRowHeight - 9) / CDbl(DirectCast(lCell.Value, System.Drawing.Image).Height))
                            ' The downloaded image is wrapped as a graphic with this factor; from
                            ' here on the cell's value type is Graphic, which the image alignment
                            ' step in the cell pass also handles.
                            lCell.Value = New Data.Graphic(DirectCast(lCell.Value, System.Drawing.Image), lScalingFactor)
                            lCell.ValueType = Data.DataTableCellValueType.Graphic
                        End If
                    Next
                End If
            Next
        End Sub

    End Class

End Namespace
