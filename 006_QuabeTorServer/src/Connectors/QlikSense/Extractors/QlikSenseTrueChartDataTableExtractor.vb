' Turns a rendered trueChart object into a data table by loading the object's single-object page
' with a table-export query parameter in the app connector's web browser and parsing the resulting
' HTML. Extract empties the per-column format cache, fetches the page and passes its HTML to
' ExtractDataTable. ExtractDataTable finds the export div for the configured sub-chart, builds one
' column per header cell of the first head row, then adds the other head rows as top-header rows
' and the body rows as data rows through ExtractDataTableRow. ExtractDataTableRow converts each
' cell's style, value, column span and height, using ApplyInlineStyle to map a few CSS properties.
' The format cache is shared by every row of one extraction, so the formats guessed for a column
' accumulate from row to row.
Imports System.Globalization
Imports HtmlAgilityPack
Imports Newtonsoft.Json.Linq

Namespace Connectors.QlikSense.Extractors

    ''' <summary>
    ''' Extracts data tables from QlikSense trueChart objects.
    ''' </summary>
    Friend Class QlikSenseTrueChartDataTableExtractor
        Inherits QlikSenseDataTableExtractor

#Region "Private fields"

        ''' <summary>
        ''' Number formatting of the app connector, read once at construction; it is the culture
        ''' used to recognise non-native numeric cell text and is passed on to the value conversion.
        ''' </summary>
        Private ReadOnly _NumberFormattingInfo As Data.NumberFormattingInfo = Nothing
        ''' <summary>
        ''' Maps a cell's zero-based position within a built row to the format strings guessed so
        ''' far for that position. Positions count the placeholder cells added for column spans, so
        ''' they line up with data table columns rather than with HTML cells.
        ''' </summary>
        Private ReadOnly _CachedFormatStringsByColumnIndex As New Dictionary(Of Integer, List(Of String))
        ''' <summary>
        ''' Sub-chart identifier taken from the "TrueChart_SubChartId" parameter, empty when the
        ''' parameter is absent; ExtractDataTable refuses to run while it is empty.
        ''' </summary>
        Private ReadOnly _SubChartId As String = String.Empty

#End Region

#Region "Private properties"

        Private ReadOnly Property NumberFormattingInfo As Data.NumberFormattingInfo
            Get
                Return _NumberFormattingInfo
            End Get
        End Property

        Private ReadOnly Property CachedFormatStringsByColumnIndex As Dictionary(Of Integer, List(Of String))
            Get
                Return _CachedFormatStringsByColumnIndex
            End Get
        End Property

        Private ReadOnly Property SubChartId As String
            Get
                Return _SubChartId
            End Get
        End Property

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Reads the effective number formatting and the sub-chart identifier once, so every
        ''' extraction by this instance uses the same values.
        ''' </summary>
        Friend Sub New(pAppConnector As QsAppConnector,
                       pDatasourceObject As Persistency.Entities.DatasourceObject,
                       pVisualization As Model.QsVisualization,
                       pParameters As Data.NamedValueCollection,
                       pSettings As Data.NamedValueCollection)
            MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pParameters, pSettings)
            _NumberFormattingInfo = pAppConnector.GetEffectiveNumberFormattingInfo()
            _SubChartId = pParameters.GetFirstValueAs(Of String)("TrueChart_SubChartId", String.Empty)
        End Sub

#End Region

#Region "Methods"

        ''' <inheritdoc />
        Friend NotOverridable Overrides Function Extract() As Object
            ' The cache must start empty for each extraction, otherwise format strings guessed in
            ' an earlier run would be offered as candidates for the new table's columns.
            CachedFormatStringsByColumnIndex.Clear()

            ' The page is rendered first and only its HTML code is used, so the whole table is
            ' built from the export markup and not from engine data.
            Return ExtractDataTable(ExtractTrueChartWebBrowserContent().HtmlCode)
        End Function

        ''' <summary>
        ''' Builds the browser extraction options from the object's single-object URL with
        ''' "&amp;tcTableExporter=madv3" appended. Because the suffix starts with "&amp;", it joins
        ''' the query string of the returned URL, and the page it asks for carries the table-export
        ''' divs that ExtractDataTable parses.
        ''' </summary>
        Private Function ExtractTrueChartWebBrowserContent() As Server.Web.WebBrowserContent
            'Add the tcTableExporter query parameter with the value "madv3" to the URL
            Return Contexts.TrueChartContext.ExtractWebBrowserContent(AppConnector.WebBrowser,
                                                                      New Server.Web.WebBrowserContentExtractionOptions(
                                                                        AppConnector.GetSingleObjectUrl(ObjectId) & "&tcTableExporter=madv3",
                                                                        1000,
                                                                        1080,
                                                                        10,
                                                                        1,
                                                                        TimeSpan.FromMinutes(2),
                                                                        String.Empty,
                                                                        String.Empty),
                                                                      New Web.QlikSenseWebBrowserContentExtractor(
                                                                        TimeSpan.FromSeconds(2.5),
                                                                        False,
                                                                        False,
                                                                        Nothing))
        End Function

        Private Function ExtractDataTable(pHtmlCode As String) As Data.DataTable
            Dim lDataTable As Data.DataTable = Nothing
            Dim lHtmlDocument As Io.HtmlDocument = Nothing
            Dim lTableExportDiv As Io.HtmlDocument.DocumentDivElement = Nothing
            Dim lTable As Io.HtmlDocument.DocumentElement = Nothing
            Dim lTableHead As Io.HtmlDocument.DocumentElement = Nothing
            Dim lTableHeadRow As Io.HtmlDocument.DocumentElement = Nothing
            Dim lTableBody As Io.HtmlDocument.DocumentElement = Nothing
            Dim lColumnStyle As Server.Web.CssStyle = Nothing

            ' Checked before any parsing, because the sub-chart identifier is the only way to
            ' choose among the export divs on the page.
            If SubChartId = String.Empty Then
                Throw New Exception("The trueChart sub-chart ID was not provided for the extraction of the data table.")
            End If

            lDataTable = New Data.DataTable

            lHtmlDocument = Io.HtmlDocument.FromHtmlCode(pHtmlCode)

            Dim lAllExportIds As New List(Of String)

            ' Takes the first div whose data-export-id ends with an underscore followed by the
            ' sub-chart identifier, e.g. identifier "abc" matches "chart1_abc" but not
            ' "chart1abc". Divs without the attribute yield an empty string, which can never match
            ' because the suffix is never empty here.
            For Each lDivElement In lHtmlDocument.RootElement.GetAllChildren(Of Io.HtmlDocument.DocumentDivElement)
                lAllExportIds.Add(lDivElement.GetAttribute("data-export-id", ""))
                If lDivElement.GetAttribute("data-export-id", "").EndsWith("_" & SubChartId) Then
                    lTableExportDiv = lDivElement
                    Exit For
                End If
            Next

            ' Each missing element of the expected div, table, thead and tr chain raises an
            ' exception that names the object and sub-chart, so a page without the export never
            ' yields a partial table.
            If lTableExportDiv Is Nothing Then Throw New Exception("The trueChart object with ID '" & ObjectId & "' does not contain a table export for sub-chart '" & SubChartId & "'.")

            'Retrieve the table element
            For Each lElement In lTableExportDiv.GetAllChildren(Of Io.HtmlDocument.DocumentElement)
                ' Tag names are compared in lower case, so the casing of the markup does not
                ' matter. Here and in the following searches the first match wins.
                If lElement.SourceNode.Name.ToLower = "table" Then
                    lTable = lElement
                    Exit For
                End If
            Next

            If lTable Is Nothing Then Throw New Exception("The export table for trueChart object with ID '" & ObjectId & "' for sub-chart '" & SubChartId & "' could not be found within the export div.")

            'Determine the table header element
            For Each lElement In lTable.GetAllChildren(Of Io.HtmlDocument.DocumentElement)
                If lElement.SourceNode.Name.ToLower = "thead" Then
                    lTableHead = lElement
                    Exit For
                End If
            Next

            If lTableHead Is Nothing Then Throw New Exception("The export table for trueChart object with ID '" & ObjectId & "' for sub-chart '" & SubChartId & "' does not contain a valid table header (<thead>).")

            'Determine the table header row
            For Each lElement In lTableHead.GetAllChildren(Of Io.HtmlDocument.DocumentElement)
                If lElement.SourceNode.Name.ToLower = "tr" Then
                    lTableHeadRow = lElement
                    Exit For
                End If
            Next

            If lTableHeadRow Is Nothing Then Throw New Exception("The export table for trueChart object with ID '" & ObjectId & "' for sub-chart '" & SubChartId & "' does not contain a valid table header row (<thead>.<tr).")

            'Create the columns for data and add them to the main data table
            For Each lColumnHeader In lTableHeadRow.GetAllChildren(Of Io.HtmlDocument.DocumentElement)
                ' Only th elements of the first head row create columns; each starts with
                ' automatic width and is then adjusted from its inline style.
                If lColumnHeader.SourceNode.Name.ToLower = "th" Then
                    lDataTable.Columns.Add(New Data.DataTableColumn(Data.DataTableColumnWidthType.Automatic))

                    With lDataTable.Columns.Last

                        lColumnStyle = lColumnHeader.GetInlineStyle

                        'Retrieve and apply the width of the current column, if provided
                        If lColumnStyle IsNot Nothing AndAlso lColumnStyle.WidthProperty IsNot Nothing Then
                            ' Pixel and percentage widths become constant width expressions of the
                            ' matching type, and "auto" resets to automatic width. Any other
                            ' length type keeps the automatic width set when the column was
                            ' created.
                            Select Case lColumnStyle.WidthProperty.Type
                                Case Server.Web.CssStyleLengthValueProperty.LengthType.Pixels
                                    .WidthType = Data.DataTableColumnWidthType.PixelsFromExpression
                                    .WidthExpression = Persistency.Entities.Expression.FromConstant(lColumnStyle.WidthProperty.Value)

                                Case Server.Web.CssStyleLengthValueProperty.LengthType.Percentage
                                    .WidthType = Data.DataTableColumnWidthType.PercentageFromExpression
                                    .WidthExpression = Persistency.Entities.Expression.FromConstant(lColumnStyle.WidthProperty.Value)

                                Case Server.Web.CssStyleLengthValueProperty.LengthType.Auto
                                    .WidthType = Data.DataTableColumnWidthType.Automatic
                                    .WidthExpression = Nothing
                            End Select
                        End If

                    End With
                End If
            Next lColumnHeader

            ' A head row without th cells gives a table with no columns, which is returned at
            ' once, without top-header or body rows.
            If lDataTable.Columns.Count = 0 Then Return lDataTable

            'Extract the eventual top headers and add them to the main data table
            For Each lElement In lTableHead.GetAllChildren(Of Io.HtmlDocument.DocumentElement)
                ' Every head row other than the one that defined the columns becomes a top-header
                ' row built from its th cells. These rows are added before any body row, so they
                ' come first in the table.
                If lElement IsNot lTableHeadRow AndAlso
                   lElement.SourceNode.Name.ToLower = "tr" Then
                    lDataTable.Rows.Add(ExtractDataTableRow(Data.DataTableCellType.DataTopHeader,
                                                            lElement,
                                                            "th"))
                End If
            Next

            'Retrieve the table body
            For Each lElement In lTable.GetAllChildren(Of Io.HtmlDocument.DocumentElement)
                ' The body is optional: without a tbody the table holds only columns and
                ' top-header rows.
                If lElement.SourceNode.Name.ToLower = "tbody" Then
                    lTableBody = lElement
                    Exit For
                End If
            Next

            'Extract the rows from the body
            If lTableBody IsNot Nothing Then
                For Each lElement In lTableBody.GetAllChildren(Of Io.HtmlDocument.DocumentElement)
                    If lElement IsNot lTableHeadRow AndAlso
                       lElement.SourceNode.Name.ToLower = "tr" Then
                        ' Each body tr becomes a data row built from its td cells, in document
                        ' order.
                        lDataTable.Rows.Add(ExtractDataTableRow(Data.DataTableCellType.Data,
                                                                lElement,
                                                                "td"))
                    End If
                Next
            End If

            Return lDataTable
        End Function

        ''' <summary>
        ''' Builds one table row from the child elements of pElement that carry the given tag name,
        ''' ignoring all others. For each cell it sets style, value, merging and placeholder cells,
        ''' and it tracks the tallest pixel height, which sets the row height once the loop ends.
        ''' </summary>
        Private Function ExtractDataTableRow(pCellType As Data.DataTableCellType,
                                             pElement As Io.HtmlDocument.DocumentElement,
                                             pCellElementTagName As String) As Data.DataTableRow
            Dim lReturnValue As New Data.DataTableRow
            Dim lCell As Data.DataTableCell = Nothing
            Dim lCellIndex As Integer = Integer.MinValue
            Dim lCellValueElement As Io.HtmlDocument.DocumentElement = Nothing
            Dim lCellValueHtmlCode As String = String.Empty
            Dim lCellNumericalValue As Double = Double.MinValue
            Dim lColSpan As Integer = Integer.MinValue
            Dim lCellStyle As Server.Web.CssStyle = Nothing
            ' Integer.MinValue marks that no cell has supplied a pixel height yet.
            Dim lRowHeight As Integer = Integer.MinValue
            Dim lCurrentFormatStrings As List(Of String) = Nothing
            Dim lTrueChartExportData As JObject = Nothing

            For Each lCellElement In pElement.GetAllChildren(Of Io.HtmlDocument.DocumentElement)
                'Skip all the possible nodes ewhich are not together with child nodes whose text defines the cell value
                If lCellElement.SourceNode.Name.ToLower = pCellElementTagName.ToLower Then
                    lCell = New Data.DataTableCell
                    lReturnValue.Cells.Add(lCell)
                    lCell.Type = pCellType
                    ' The index counts cells already in the built row, placeholders included. For
                    ' example, if the first HTML cell has colspan 2 it fills positions 0 and 1, so
                    ' the next HTML cell gets index 2.
                    lCellIndex = lReturnValue.Cells.Count - 1
                    ' The cache entry is created on first use and then shared by every later row,
                    ' so lCurrentFormatStrings refers to the list that collects this column's
                    ' formats.
                    If Not CachedFormatStringsByColumnIndex.ContainsKey(lCellIndex) Then CachedFormatStringsByColumnIndex.Add(lCellIndex, New List(Of String))
                    lCurrentFormatStrings = CachedFormatStringsByColumnIndex(lCellIndex)

                    'Check if this cell has other child cells, which usually means that it is the header for both data and top headers,
                    'in which case we need to check first if these child cells contains any meaningful data.
                    lCellValueElement = lCellElement.ChildNodes.FirstOrDefault

                    ' Without a child element the cell's own inline style is used. Otherwise the
                    ' child's inline style is the base and is patched with the cell element's
                    ' inline style, and this merged style also supplies the row height further
                    ' down.
                    If lCellValueElement Is Nothing Then
                        lCellStyle = lCellElement.GetInlineStyle
                    Else
                        lCellStyle = lCellValueElement.GetInlineStyle
                        lCellStyle.PatchEmptyProperties(lCellElement.GetInlineStyle)
                    End If

                    ' The cell style is built from the merged CSS before any trueChart or inline
                    ' adjustments, which then only overwrite single properties.
                    lCell.Style = Styling.EffectiveDataTableCellStyle.FromCssStyle(lCellStyle)

                    ' A data-export-data attribute holds HTML-encoded JSON. It is converted to
                    ' text and parsed, and its "type" picks the fill: "filled" gives a solid
                    ' background and "hatched" gives diagonal upward stripes, both in "color1".
                    ' Any other type leaves the background as built. When the attribute is
                    ' present, the cell element's inline style is not applied through
                    ' ApplyInlineStyle.
                    If lCellElement.GetAttribute("data-export-data", "") <> String.Empty Then
                        lTrueChartExportData = Newtonsoft.Json.JsonConvert.DeserializeObject(Server.Web.HtmlSupporter.ConvertHtmlToText(lCellElement.GetAttribute("data-export-data", "")))

                        Select Case lTrueChartExportData.Value(Of String)("type").ToLower
                            Case "filled"
                                lCell.Style.BackgroundPattern.SetValue(Data.TexturePattern.Solid)
                                lCell.Style.BackgroundColor.SetValue(Server.Web.CssSupporter.ConvertCssValueToColor(lTrueChartExportData.Value(Of String)("color1")))

                            Case "hatched"
                                lCell.Style.BackgroundPattern.SetValue(Data.TexturePattern.DiagonalUpwardStripes)
                                lCell.Style.BackgroundColor.SetValue(Server.Web.CssSupporter.ConvertCssValueToColor(lTrueChartExportData.Value(Of String)("color1")))

                        End Select
                    Else
                        'Check if the cell or its child element has defined style to apply and eventually apply it to the cell
                        ApplyInlineStyle(lCell.Style, lCellElement.GetInlineStyle)
                    End If


                    'Check if the cell has a value
                    If lCellValueElement Is Nothing Then
                        ' A cell with no child element has no value; it stays a raw Nothing.
                        lCell.ValueType = Data.DataTableCellValueType.Raw
                        lCell.Value = Nothing
                    Else
                        lCellValueHtmlCode = lCellValueElement.SourceNode.InnerHtml

                        If lCellValueHtmlCode = String.Empty Then
                            lCell.ValueType = Data.DataTableCellValueType.Raw
                            lCell.Value = Nothing
                        Else
                            ' Only the presence of data-nativevalue is checked, not its value;
                            ' data-type then decides how the child's inner HTML is read. "text"
                            ' gives plain text, "number" is parsed, and any other type keeps the
                            ' inner HTML as a raw string.
                            If lCellElement.HasAttribute("data-nativevalue") Then
                                'We have to check for a native value
                                Dim lValueType As String = lCellElement.GetAttribute("data-type", "").ToLower

                                Select Case lValueType
                                    Case "text"
                                        lCell.ValueType = Data.DataTableCellValueType.Raw
                                        lCell.Value = Server.Web.HtmlSupporter.ConvertHtmlToPlainText(lCellValueHtmlCode)

                                    Case "number"
                                        ' Whitespace-only numeric content counts as empty, so the
                                        ' cell gets no value, but it still receives the
                                        ' data-format string below.
                                        If lCellValueHtmlCode.Trim = String.Empty Then
                                            lCell.ValueType = Data.DataTableCellValueType.Raw
                                            lCell.Value = Nothing
                                        Else
                                            Try
                                                lCell.ValueType = Data.DataTableCellValueType.Raw

                                                ' Numbers are always parsed with US English rules,
                                                ' whatever the app's formatting. A percent sign is
                                                ' removed and the result divided by 100, e.g.
                                                ' "12.5%" gives 12.5 / 100 = 0.125.
                                                If lCellValueHtmlCode.Contains("%") Then
                                                    lCell.Value = Decimal.Parse(lCellValueHtmlCode.Replace("%", String.Empty), NumberStyles.Any, CultureInfo.GetCultureInfo("en-US")) / 100D
                                                Else
                                                    lCell.Value = Decimal.Parse(lCellValueHtmlCode, NumberStyles.Any, CultureInfo.GetCultureInfo("en-US"))
                                                End If

                                            Catch ex As Exception
                                                ' Text that cannot be parsed is kept as HTML instead
                                                ' of failing the whole extraction.
                                                lCell.ValueType = Data.DataTableCellValueType.Html
                                                lCell.Value = lCellValueHtmlCode
                                            End Try
                                        End If

                                        ' The data-format attribute becomes the cell's format even
                                        ' when the value could not be parsed; it is empty when the
                                        ' attribute is missing.
                                        lCell.Style.Format.SetValue(lCellElement.GetAttribute("data-format", ""))

                                    Case Else
                                        lCell.ValueType = Data.DataTableCellValueType.Raw
                                        lCell.Value = lCellValueHtmlCode
                                End Select
                            ElseIf Double.TryParse(lCellValueHtmlCode, NumberStyles.Number, NumberFormattingInfo.NumberFormatInfo, lCellNumericalValue) OrElse
                                   Double.TryParse(lCellValueHtmlCode, NumberStyles.Currency, NumberFormattingInfo.NumberFormatInfo, lCellNumericalValue) Then
                                'We have a number
                                Dim lConversionResult As QsAppConnector.ConversionResult

                                ' Reached when the text parses as a number with the app's number
                                ' format info, first with number style and then with currency
                                ' style. The parsed double, the original text and the formats
                                ' collected so far for this column go to
                                ' ConvertFromQlikSenseValue, which supplies the stored value and a
                                ' guessed format string.
                                lConversionResult = QsAppConnector.ConvertFromQlikSenseValue(False,
                                                                                             lCellNumericalValue,
                                                                                             lCellValueHtmlCode,
                                                                                             NumberFormattingInfo,
                                                                                             lCurrentFormatStrings.ToArray,
                                                                                             ConversionResultCache)

                                lCell.ValueType = Data.DataTableCellValueType.Raw
                                lCell.Value = lConversionResult.Value
                                lCell.Style.Format.SetValue(lConversionResult.GuessedFormatString)

                                ' A new non-empty guessed format is remembered, so cells in later
                                ' rows of this column are converted with it among their candidate
                                ' formats.
                                If lConversionResult.GuessedFormatString <> String.Empty AndAlso
                                   Not lCurrentFormatStrings.Contains(lConversionResult.GuessedFormatString) Then
                                    lCurrentFormatStrings.Add(lConversionResult.GuessedFormatString)
                                End If
                            Else
                                'We have an html string that might or not contain formatted text (e.g. <b></b> or <i></i>)
                                lCell.ValueType = Data.DataTableCellValueType.Html
                                ' Text that is neither native nor numeric keeps its markup, such
                                ' as bold or italic tags, as an HTML value.
                                lCell.Value = lCellValueHtmlCode
                            End If

                            ' The child's inline style is applied after the value is set and after
                            ' the cell-level styling, so its bold, border and alignment settings
                            ' take precedence.
                            ApplyInlineStyle(lCell.Style, lCellValueElement.GetInlineStyle)
                        End If
                    End If

                    'Check if the cell should be merged horizontally
                    lColSpan = Convert.ToInt32(lCellElement.GetAttribute("colspan", "1"))

                    ' The colspan attribute defaults to "1". Its text is converted with
                    ' Convert.ToInt32, which throws on non-numeric text. A span of 3, for example,
                    ' marks the cell as merging 3 cells with centred content.
                    If lColSpan > 1 Then
                        lCell.MergeHorizontally = True
                        lCell.MergedCellCount = lColSpan
                        lCell.HorizontallyMergedCellsContentAlignment = Data.HorizontalContentAlignment.Centered
                    End If

                    'Check if we need to add a dummy cell
                    For I As Integer = 2 To lColSpan
                        ' For a span of n, n - 1 placeholder cells copy the first cell's indent,
                        ' style, type and value. They keep later cells aligned with the columns
                        ' and the format cache indices.
                        lReturnValue.Cells.Add(New Data.DataTableCell)

                        With lReturnValue.Cells.Last
                            .IndentLevel = lCell.IndentLevel
                            .Style = lCell.Style
                            .Type = lCell.Type
                            .Value = lCell.Value
                            .ValueType = lCell.ValueType
                        End With
                    Next

                    'Check if the cell defines a row height
                    If lCellStyle.HeightProperty IsNot Nothing AndAlso
                       lCellStyle.HeightProperty.Type = Server.Web.CssStyleLengthValueProperty.LengthType.Pixels AndAlso
                       lCellStyle.HeightProperty.Value > lRowHeight Then
                        ' Only pixel heights count, and the tallest one wins. Starting from
                        ' Integer.MinValue, the first pixel height always replaces the sentinel;
                        ' e.g. cells of 20 and 24 pixels give 24. The CInt conversion rounds
                        ' fractional heights.
                        lRowHeight = CInt(lCellStyle.HeightProperty.Value)
                    End If
                End If
            Next lCellElement

            'Check if we need to set the row height
            If lRowHeight <> Integer.MinValue Then
                ' Any pixel height found fixes the row height as a constant expression; otherwise
                ' the row sizes itself automatically.
                lReturnValue.SetPixelsFromExpressionHeight(Persistency.Entities.Expression.FromConstant(lRowHeight))
            Else
                lReturnValue.SetAutomaticHeight()
            End If

            Return lReturnValue
        End Function

        ''' <summary>
        ''' Copies a few CSS properties onto the cell style. It only sets the properties the CSS
        ''' defines and never clears values set earlier. A font weight above 400 counts as bold,
        ''' e.g. 700 is bold and 400 is not.
        ''' </summary>
        Private Sub ApplyInlineStyle(pStyle As Styling.EffectiveDataTableCellStyle, pCssStyle As Server.Web.CssStyle)
            'Check if the cell should be bold
            If pCssStyle.FontWeightProperty IsNot Nothing AndAlso
               pCssStyle.FontWeightProperty.Value > 400 Then
                pStyle.FontBold.SetValue(True)
            End If

            'Check if the cell has a bottom border color
            If pCssStyle.BorderBottomColorProperty IsNot Nothing Then
                pStyle.BottomBorderColor.SetValue(pCssStyle.BorderBottomColorProperty.Color)
            End If

            'Check if the cell has a bottom border width
            If pCssStyle.BorderBottomWidthProperty IsNot Nothing Then
                ' The border width is converted with CByte, so a value above 255 raises an
                ' overflow exception, and fractional values are rounded.
                pStyle.BottomBorderWidth.SetValue(CByte(pCssStyle.BorderBottomWidthProperty.Value))
            End If

            'Check if the cell has a bottom border style type
            If pCssStyle.BorderBottomStyleProperty IsNot Nothing Then
                ' The CSS border style keyword is mapped to the data table's line type through
                ' ToLineType, and text-align to a horizontal alignment through
                ' ToHorizontalContentAlignment.
                pStyle.BottomBorderLineType.SetValue(pCssStyle.BorderBottomStyleProperty.ToLineType)
            End If

            'Check if the cell has a horizontal content alignment
            If pCssStyle.TextAlignProperty IsNot Nothing Then
                pStyle.HorizontalContentAlignment.SetValue(pCssStyle.TextAlignProperty.ToHorizontalContentAlignment)
            End If
        End Sub

#End Region

    End Class

End Namespace
