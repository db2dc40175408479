' Turns a Qlik Sense visualization's hypercube into the server's generic data table, and also
' defines a default graphic extractor for the same objects. Extract calls PrepareExtraction and
' then ExtractDataTable. It then calls PostProcessExtraction and ApplyStyles only on a non-empty
' result, and ApplyStyles also needs the task context's style flag. ExtractDataTable first builds
' a number formatting info and a list of suggested format strings for each value provider, keyed
' by provider Id. It then converts the Qlik rows cell by cell through the overridable cell and
' style hooks. The default table subclass fills those hooks with a fixed look, and the graphic
' extractor reads its browser timing options from the settings.
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Connectors.QlikSense.Web
Imports QuabeTor.Server.Styling
Imports QuabeTor.Server.Web

Namespace Connectors.QlikSense.Extractors

    ''' <summary>
    ''' Template for Qlik Sense table extraction: subclasses override the hooks PrepareExtraction,
    ''' ExtractDataTableCell, ExtractDataTableCellStyle, PostProcessExtraction and ApplyStyles,
    ''' which are empty here, while the row and formatting loop in ExtractDataTable stays fixed.
    ''' </summary>
    Friend MustInherit Class QlikSenseDataTableExtractor
        Inherits DatasourceObjectDataTableExtractor

#Region "Construction"

        Friend Sub New(pAppConnector As QsAppConnector,
                       pDatasourceObject As Persistency.Entities.DatasourceObject,
                       pVisualization As QsVisualization,
                       pParameters As Data.NamedValueCollection,
                       pSettings As Data.NamedValueCollection)

            ' pDatasourceObject is dereferenced here to pass its ObjectId to the base, so it must
            ' not be Nothing.
            MyBase.New(pDatasourceObject.ObjectId, pParameters, pSettings)
            _AppConnector = pAppConnector
            _DatasourceObject = pDatasourceObject
            _Visualization = pVisualization
            ' One cache per extractor instance; the same cache is handed to every
            ' ConvertFromQlikSenseValue call of the extraction.
            _ConversionResultCache = New QsAppConnector.ConversionResultCache()

        End Sub

#End Region

#Region "Declarations"

        Private _DatasourceObject As Persistency.Entities.DatasourceObject = Nothing
        Protected ReadOnly Property DatasourceObject As Persistency.Entities.DatasourceObject
            Get
                Return _DatasourceObject
            End Get
        End Property

        Private _AppConnector As QsAppConnector = Nothing
        Protected ReadOnly Property AppConnector As QsAppConnector
            Get
                Return _AppConnector
            End Get
        End Property

        Private _Visualization As QsVisualization = Nothing
        Friend ReadOnly Property Visualization As QsVisualization
            Get
                Return _Visualization
            End Get
        End Property

        Private _ConversionResultCache As QsAppConnector.ConversionResultCache = Nothing
        Protected ReadOnly Property ConversionResultCache As QsAppConnector.ConversionResultCache
            Get
                Return _ConversionResultCache
            End Get
        End Property

        ''' <summary>
        ''' Links each produced cell to the Qlik cell it came from, so later hooks can reach the
        ''' source cell. It is filled only while the task context asks for data table styles;
        ''' otherwise it stays empty.
        ''' </summary>
        Private _QsDataTableCellsByDataTableCell As New System.Collections.Generic.Dictionary(Of Data.DataTableCell, QsDataTableCell)
        Protected ReadOnly Property QsDataTableCellsByDataTableCell As System.Collections.Generic.Dictionary(Of Data.DataTableCell, QsDataTableCell)
            Get
                Return _QsDataTableCellsByDataTableCell
            End Get
        End Property

#End Region

#Region "Extraction"

        ''' <summary>
        ''' Fixed order: prepare, build the table, post-process, then style. Both final hooks are
        ''' skipped when IsEmpty reports the table as empty, and ApplyStyles also needs
        ''' ExtractDataTableStyles to be set.
        ''' </summary>
        Friend Overrides Function Extract() As Object

            Dim extractedDataTable As Data.DataTable = Nothing

            PrepareExtraction()
            extractedDataTable = ExtractDataTable()

            If (Not extractedDataTable.IsEmpty()) Then PostProcessExtraction(extractedDataTable)
            If (Not extractedDataTable.IsEmpty()) AndAlso (Execution.TaskExecutionContext.Current.ExtractDataTableStyles) Then ApplyStyles(extractedDataTable)

            Return extractedDataTable

        End Function

        Protected Overridable Sub PrepareExtraction()

        End Sub

        Protected Function ExtractDataTable() As Data.DataTable

            Dim resultDataTable As New Data.DataTable
            Dim qsDataTable As QsDataTable = Nothing
            Dim qsRow As QsDataTableRow = Nothing
            Dim qsCell As QsDataTableCell = Nothing
            Dim numberFormattingInfo As Data.NumberFormattingInfo = Nothing

            Dim decimalSeparator As String = String.Empty
            Dim groupSeparator As String = String.Empty

            Dim effectiveNumberFormattingInfo As Data.NumberFormattingInfo = Nothing
            Dim numberFormattingInfos As New System.Collections.Generic.Dictionary(Of Integer, Data.NumberFormattingInfo)
            Dim formatString As String = String.Empty
            Dim suggestedFormatStringsByValueProviderId As New System.Collections.Generic.Dictionary(Of Integer, System.Collections.Generic.List(Of String))
            Dim effectiveDataTableCellStyle As New EffectiveDataTableCellStyle()

            ' The connector's effective formatting is the fallback for every provider that defines
            ' no custom separator.
            effectiveNumberFormattingInfo = AppConnector.GetEffectiveNumberFormattingInfo()
            ' The Integer.MinValue key serves cells without a value provider. Add throws if a
            ' provider Id is also Integer.MinValue or if two providers share an Id.
            numberFormattingInfos.Add(Integer.MinValue, effectiveNumberFormattingInfo)
            suggestedFormatStringsByValueProviderId.Add(Integer.MinValue, New System.Collections.Generic.List(Of String)())
            For Each valueProvider As QsValueProvider In Visualization.HyperCube.ValueProviders

                ' With neither custom separator set, the provider reuses the effective info object
                ' itself instead of a new one.
                If (Not valueProvider.NumberFormat.HasCustomDecimalSeparator) AndAlso (Not valueProvider.NumberFormat.HasCustomThousandsSeparator) Then

                    numberFormattingInfo = effectiveNumberFormattingInfo

                Else

                    ' Money formats take their default separators from the currency settings,
                    ' other formats from the number settings; a custom separator replaces only its
                    ' own part.
                    If valueProvider.NumberFormat.Type = QsNumberFormatType.MoneyType Then
                        decimalSeparator = effectiveNumberFormattingInfo.CurrencyFormatInfo.CurrencyDecimalSeparator
                        groupSeparator = effectiveNumberFormattingInfo.CurrencyFormatInfo.CurrencyGroupSeparator
                    Else
                        decimalSeparator = effectiveNumberFormattingInfo.NumberFormatInfo.NumberDecimalSeparator
                        groupSeparator = effectiveNumberFormattingInfo.NumberFormatInfo.NumberGroupSeparator
                    End If

                    ' The group separator is the first argument and the decimal separator the
                    ' second. For example, effective number separators "," (decimal) and "."
                    ' (group) with a custom thousands separator " " give group " " and decimal
                    ' ",".
                    numberFormattingInfo = New Data.NumberFormattingInfo((If(valueProvider.NumberFormat.HasCustomThousandsSeparator, valueProvider.NumberFormat.CustomThousandsSeparator, groupSeparator)),
                                                                         (If(valueProvider.NumberFormat.HasCustomDecimalSeparator, valueProvider.NumberFormat.CustomDecimalSeparator, decimalSeparator)))

                End If

                numberFormattingInfos.Add(valueProvider.Id, numberFormattingInfo)
                suggestedFormatStringsByValueProviderId.Add(valueProvider.Id, New System.Collections.Generic.List(Of String)())

                ' A provider's own Sense format string is converted using that provider's
                ' separators and becomes the first entry of its suggestion list.
                If valueProvider.NumberFormat.HasFormatString Then

                    If valueProvider.NumberFormat.Type = QsNumberFormatType.MoneyType Then
                        formatString = QsAppConnector.ConvertFromSenseFormatString(valueProvider.NumberFormat.FormatString, numberFormattingInfo.CurrencyFormatInfo.CurrencyDecimalSeparator, numberFormattingInfo.CurrencyFormatInfo.CurrencyGroupSeparator)
                    Else
                        formatString = QsAppConnector.ConvertFromSenseFormatString(valueProvider.NumberFormat.FormatString, numberFormattingInfo.NumberFormatInfo.NumberDecimalSeparator, numberFormattingInfo.NumberFormatInfo.NumberGroupSeparator)
                    End If

                    suggestedFormatStringsByValueProviderId(valueProvider.Id).Add(formatString)

                End If

            Next valueProvider

            qsDataTable = Visualization.HyperCube.BuildDataTable()

            ' Popping from the end of the reversed list, as the loop below does, yields the rows
            ' in their original order. It also empties qsDataTable's row list as the rows are
            ' consumed.
            qsDataTable.Rows.Reverse() 'The rows are reversed because we use RemoveAt to remove the rows one by one so to get a good performance.

            While (qsDataTable.Rows.Count > 0)

                qsRow = qsDataTable.Rows.Last()
                qsDataTable.Rows.RemoveAt(qsDataTable.Rows.Count - 1)

                Dim dataTableRow As Data.DataTableRow
                dataTableRow = resultDataTable.AppendRow()

                For i As Integer = 0 To (qsRow.Cells.Count - 1)

                    qsCell = qsRow.Cells(i)

                    ' The lookup key is the cell's provider Id, or Integer.MinValue when the cell
                    ' has no provider. Item throws if a provider is not among the hypercube's
                    ' ValueProviders, because only those were registered above.
                    dataTableRow.Cells.Add(ExtractDataTableCell(qsCell, numberFormattingInfos.Item(If(qsCell.ValueProvider Is Nothing, Integer.MinValue, qsCell.ValueProvider.Id)), suggestedFormatStringsByValueProviderId.Item(If(qsCell.ValueProvider Is Nothing, Integer.MinValue, qsCell.ValueProvider.Id))))

                    ' With style extraction on, the style hook runs and the cell is mapped back to
                    ' its source. Otherwise each cell gets the single effectiveDataTableCellStyle
                    ' instance created above, which replaces the style set by ExtractDataTableCell
                    ' and is shared by all those cells.
                    If (Execution.TaskExecutionContext.Current.ExtractDataTableStyles) Then
                        ExtractDataTableCellStyle(dataTableRow.Cells.Last(), qsCell, qsRow)
                        QsDataTableCellsByDataTableCell(dataTableRow.Cells.Last()) = qsCell
                    Else
                        dataTableRow.Cells.Last().Style = effectiveDataTableCellStyle
                    End If

                Next i

            End While

            'At the moment columns are not used by the Sense data tables; in case we decide to use them, add code here below to extract them.

            'At this point I consider the page header and footer tables equal in terms of width, so that a column width policy of auto width can be assigned to such columns; since no column information is extracted, just add as many columns to the data table as are the data table cells of each row.
            If (resultDataTable.Rows.Count > 0) Then

                ' The column count comes from the first row only, one automatic-width column per
                ' cell. A table without rows gets no columns.
                For Each dataTableCell As Data.DataTableCell In resultDataTable.Rows.First().Cells

                    resultDataTable.Columns.Add(New Data.DataTableColumn(Data.DataTableColumnWidthType.Automatic))

                Next dataTableCell

            End If

            Return resultDataTable

        End Function

        ''' <summary>
        ''' Both empty header kinds become header cells with a null raw value and a fresh style, and
        ''' skip value conversion. Every other cell gets a mapped type, and its value is the number
        ''' when numeric, the text otherwise, or Nothing when null.
        ''' </summary>
        Protected Overridable Function ExtractDataTableCell(pQsCell As QsDataTableCell, pNumberFormattingInfo As Data.NumberFormattingInfo, pSuggestedFormatStrings As System.Collections.Generic.List(Of String)) As Data.DataTableCell

            Dim dataTableCell As New Data.DataTableCell()
            Dim conversionResult As QsAppConnector.ConversionResult = Nothing

            If (pQsCell.Type = QsDataTableCellType.EmptyTopHeader) Then

                dataTableCell.Type = Data.DataTableCellType.DataTopHeader
                dataTableCell.Value = Nothing
                dataTableCell.ValueType = Data.DataTableCellValueType.Raw
                dataTableCell.Style = New EffectiveDataTableCellStyle()
                Return dataTableCell

            ElseIf (pQsCell.Type = QsDataTableCellType.EmptyLeftHeader) Then

                dataTableCell.Type = Data.DataTableCellType.DataLeftHeader
                dataTableCell.Value = Nothing
                dataTableCell.ValueType = Data.DataTableCellValueType.Raw
                dataTableCell.Style = New EffectiveDataTableCellStyle()
                Return dataTableCell

            Else

                With dataTableCell

                    .Type = ConvertToCellType(pQsCell.Type)

                    If (pQsCell.IsNull) Then
                        .Value = Nothing
                    Else
                        If (pQsCell.Value.IsNumeric) Then .Value = pQsCell.Value.Number Else .Value = pQsCell.Value.Text
                    End If
                    .ValueType = Data.DataTableCellValueType.Raw

                    .Style = New EffectiveDataTableCellStyle()

                    ' The converter is called even for null cells and gets the IsNull flag. The
                    ' shared cache lets it reuse results across cells.
                    conversionResult = QsAppConnector.ConvertFromQlikSenseValue(pQsCell.IsNull, pQsCell.Value.Number, pQsCell.Value.Text, pNumberFormattingInfo, pSuggestedFormatStrings, ConversionResultCache)

                    ' The converted value replaces the raw one only for a non-null cell whose
                    ' ValueType gives byte 0. A guessed format string becomes the cell's format
                    ' and is added once to the list. That list is the same object stored per
                    ' provider in ExtractDataTable, so later cells of the same provider receive it
                    ' too.
                    If (.Value IsNot Nothing) AndAlso (CByte(.ValueType) = 0) Then
                        .Value = conversionResult.Value
                        If (conversionResult.GuessedFormatString <> String.Empty) Then
                            .Style.Format.SetValue(conversionResult.GuessedFormatString)
                            If Not pSuggestedFormatStrings.Contains(conversionResult.GuessedFormatString) Then pSuggestedFormatStrings.Add(conversionResult.GuessedFormatString)
                        End If
                    End If

                End With

                Return dataTableCell

            End If

        End Function

        ''' <summary>
        ''' Empty hook, called once per cell and only when style extraction is on. It runs after the
        ''' cell has been appended to its row.
        ''' </summary>
        Protected Overridable Sub ExtractDataTableCellStyle(pCell As Data.DataTableCell, pQsCell As QsDataTableCell, pQsRow As QsDataTableRow)

        End Sub

        ''' <summary>
        ''' Empty hook, run once on the finished table when it is not empty.
        ''' </summary>
        Protected Overridable Sub PostProcessExtraction(pTable As Data.DataTable)

        End Sub

        ''' <summary>
        ''' Empty hook, run after PostProcessExtraction when the table is not empty and styles are
        ''' requested.
        ''' </summary>
        Protected Overridable Sub ApplyStyles(pTable As Data.DataTable)

        End Sub

#End Region

#Region "Tools"

        ''' <summary>
        ''' EmptyTopHeader and EmptyLeftHeader never reach this mapping because ExtractDataTableCell
        ''' handles them first. Any type not listed stops the extraction with an exception.
        ''' </summary>
        Private Function ConvertToCellType(pQsCellType As QsDataTableCellType) As Data.DataTableCellType

            Select Case pQsCellType
                Case QsDataTableCellType.Data
                    Return Data.DataTableCellType.Data
                Case QsDataTableCellType.DataLeftHeader
                    Return Data.DataTableCellType.DataLeftHeader
                Case QsDataTableCellType.DataTopHeader
                    Return Data.DataTableCellType.DataTopHeader
                Case QsDataTableCellType.Filler
                    Return Data.DataTableCellType.Filler
                Case QsDataTableCellType.SubTotal
                    Return Data.DataTableCellType.SubTotal
                Case QsDataTableCellType.SubTotalsLeftHeader
                    Return Data.DataTableCellType.SubTotalsLeftHeader
                Case QsDataTableCellType.SubTotalsTopHeader
                    Return Data.DataTableCellType.SubTotalsTopHeader
                Case QsDataTableCellType.Total
                    Return Data.DataTableCellType.Total
                Case QsDataTableCellType.TotalsLeftHeader
                    Return Data.DataTableCellType.TotalsLeftHeader
                Case QsDataTableCellType.TotalsTopHeader
                    Return Data.DataTableCellType.TotalsTopHeader
                Case Else
                    Throw New Exception("The data table cell type '" & pQsCellType.ToString() & "' is not supported.")
            End Select

        End Function

        ''' <summary>
        ''' Auto has no direct equivalent and falls into Case Else, so callers must resolve Auto
        ''' themselves before calling.
        ''' </summary>
        Protected Function ConvertToHorizontalContentAlignment(pQsTextAlignment As QsTextAlignment) As Data.HorizontalContentAlignment

            Select Case pQsTextAlignment
                Case QsTextAlignment.Left
                    Return Data.HorizontalContentAlignment.Left
                Case QsTextAlignment.Centered
                    Return Data.HorizontalContentAlignment.Centered
                Case QsTextAlignment.Right
                    Return Data.HorizontalContentAlignment.Right
                Case Else
                    Throw New Exception("The Qlik Sense text alignment '" & pQsTextAlignment.ToString() & "' cannot be converted.")
            End Select

        End Function

#End Region

    End Class

    ''' <summary>
    ''' Default table extractor: while style extraction is on, every cell receives a fixed font,
    ''' text color, one-pixel solid borders, padding, and alignment from its value provider;
    ''' table-level styling is left empty.
    ''' </summary>
    Friend Class QlikSenseDefaultDataTableExtractor
        Inherits QlikSenseDataTableExtractor

#Region "Construction"

        Friend Sub New(pAppConnector As QsAppConnector,
                       pDatasourceObject As Persistency.Entities.DatasourceObject,
                       pVisualization As QsVisualization,
                       pParameters As Data.NamedValueCollection,
                       pSettings As Data.NamedValueCollection)

            MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pParameters, pSettings)

            ' The regular font is derived from the app connector's current theme font and supplies
            ' the font name for every cell.
            _DefaultFontSettings = Fonts.FontSupporter.EvaluateRegularFont(pAppConnector.CurrentThemeFont)
            _DefaultBoldFontSettings = Fonts.FontSupporter.EvaluateSemiBoldFont(pAppConnector.CurrentThemeFont)

        End Sub

#End Region

#Region "Declarations"

        Private _DefaultFontSettings As Fonts.FontSettings = Nothing
        Private ReadOnly Property DefaultFontSettings As Fonts.FontSettings
            Get
                Return _DefaultFontSettings
            End Get
        End Property

        Private _DefaultBoldFontSettings As Fonts.FontSettings = Nothing
        Private ReadOnly Property DefaultBoldFontSettings As Fonts.FontSettings
            Get
                Return _DefaultBoldFontSettings
            End Get
        End Property

        Private Shared _DefaultTextColor As Drawing.Color = Drawing.Color.FromArgb(64, 64, 64)
        Private Shared ReadOnly Property DefaultTextColor As Drawing.Color
            Get
                Return _DefaultTextColor
            End Get
        End Property

        Private Shared _DefaultBorderColor As Drawing.Color = Drawing.Color.FromArgb(217, 217, 217)
        Private Shared ReadOnly Property DefaultBorderColor As Drawing.Color
            Get
                Return _DefaultBorderColor
            End Get
        End Property

        Private Shared _DefaultHeaderBackgroundColor As Drawing.Color = Drawing.Color.FromArgb(250, 250, 250)
        Private Shared ReadOnly Property DefaultHeaderBackgroundColor As Drawing.Color
            Get
                Return _DefaultHeaderBackgroundColor
            End Get
        End Property

#End Region

#Region "Extraction"

        ''' <summary>
        ''' The style is rebuilt on every call: a fixed 10-point regular font, four solid borders of
        ''' width 1 in the default border color, and padding 5 on each side. Alignment and
        ''' background are then added on top of these defaults.
        ''' </summary>
        Protected Overrides Sub ExtractDataTableCellStyle(pCell As Data.DataTableCell, pQsCell As QsDataTableCell, pQsRow As QsDataTableRow)

            Dim fontColor As Drawing.Color = Drawing.Color.Empty 'For the moment Sense table cells are forcibly painted with black regardless of the font color defined by the theme (the color is taken from the appearance JSON section called "properties")

            ' The base hook is empty, but calling it keeps any behaviour a base class adds running
            ' before the defaults.
            MyBase.ExtractDataTableCellStyle(pCell, pQsCell, pQsRow)

            'Set here the default style

            With pCell.Style

                .FontSize.SetValue(10)
                .FontBold.SetValue(False)
                .FontItalic.SetValue(False)
                .FontUnderlined.SetValue(False)
                .FontName.SetValue(DefaultFontSettings.Name)
                .TextColor.SetValue(DefaultTextColor)
                .TopBorderColor.SetValue(DefaultBorderColor)
                .TopBorderLineType.SetValue(Data.LineType.SingleSolid)
                .TopBorderWidth.SetValue(1)
                .BottomBorderColor.SetValue(DefaultBorderColor)
                .BottomBorderLineType.SetValue(Data.LineType.SingleSolid)
                .BottomBorderWidth.SetValue(1)
                .LeftBorderColor.SetValue(DefaultBorderColor)
                .LeftBorderLineType.SetValue(Data.LineType.SingleSolid)
                .LeftBorderWidth.SetValue(1)
                .RightBorderColor.SetValue(DefaultBorderColor)
                .RightBorderLineType.SetValue(Data.LineType.SingleSolid)
                .RightBorderWidth.SetValue(1)
                .TopPadding.SetValue(5)
                .BottomPadding.SetValue(5)
                .LeftPadding.SetValue(5)
                .RightPadding.SetValue(5)

            End With

            With pCell.Style

                ' Cells without a value provider, such as the empty header cells, get no alignment
                ' from this block.
                If (pQsCell.ValueProvider IsNot Nothing) Then

                    Select Case pQsCell.ValueProvider.TextAlignment
                        Case QsTextAlignment.Auto
                            ' For Auto, numeric and Date values align right and everything else,
                            ' including null, aligns left. For example, 12.5 aligns right and
                            ' "abc" aligns left.
                            If pCell.Value IsNot Nothing AndAlso CByte(pCell.ValueType) = 0 Then 'at the moment Sense tables cannot contain streams
                                If Data.TypeSupporter.IsOfNumericType(pCell.Value) OrElse TypeOf pCell.Value Is Date Then .HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Right) _
                                Else .HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Left)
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

            With pCell.Style

                ' Only cells whose Type converts to byte 0 get a solid background in the default
                ' header color; other cells keep the background they already have.
                If CByte(pCell.Type) = 0 Then
                    .BackgroundPattern.SetValue(Data.TexturePattern.Solid)
                    .BackgroundColor.SetValue(DefaultHeaderBackgroundColor)
                End If

            End With

        End Sub

        Protected Overrides Sub ApplyStyles(pTable As Data.DataTable)

            'table styles are empty so no action is taken

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Graphic extractor that renders the object through the web browser with wait and check
    ''' options read from the settings. The second constructor also stores a callback that receives
    ''' the browser content and view after extraction.
    ''' </summary>
    Friend Class QlikSenseDefaultGraphicExtractor
        Inherits QlikSenseGraphicExtractor

#Region "Construction"

        Friend Sub New(pAppConnector As QsAppConnector,
                       pDatasourceObject As Persistency.Entities.DatasourceObject,
                       pVisualization As QsVisualization,
                       pIntendedWidth As Integer,
                       pIntendedHeight As Integer,
                       pZoomFactor As Decimal,
                       pParameters As Data.NamedValueCollection,
                       pSettings As Data.NamedValueCollection)

            MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pIntendedWidth, pIntendedHeight, pZoomFactor, pParameters, pSettings)

        End Sub

        Friend Sub New(pAppConnector As QsAppConnector,
                       pDatasourceObject As Persistency.Entities.DatasourceObject,
                       pVisualization As QsVisualization,
                       pIntendedWidth As Integer,
                       pIntendedHeight As Integer,
                       pZoomFactor As Decimal,
                       pParameters As Data.NamedValueCollection,
                       pSettings As Data.NamedValueCollection,
                       pPostExtractionInterceptor As System.Action(Of WebBrowserContent, WebBrowserView))

            MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pIntendedWidth, pIntendedHeight, pZoomFactor, pParameters, pSettings)
            _PostExtractionInterceptor = pPostExtractionInterceptor

        End Sub

#End Region

#Region "Declarations"

        Private _PostExtractionInterceptor As System.Action(Of WebBrowserContent, WebBrowserView) = Nothing
        Private ReadOnly Property PostExtractionInterceptor As System.Action(Of WebBrowserContent, WebBrowserView)
            Get
                Return _PostExtractionInterceptor
            End Get
        End Property

        Private Shared _DefaultWaitTime As TimeSpan = TimeSpan.FromMilliseconds(500) 'this wait time was not chosen naively; 200-ms times are not sufficient in some cases and lead to unresolved network requests towards Qlik Sense

        Friend Shared ReadOnly Property DefaultWaitTime As TimeSpan
            Get
                Return _DefaultWaitTime
            End Get
        End Property

#End Region

#Region "Extraction"

        Friend Overrides Function Extract() As Object

            ' WaitTime is read in milliseconds and defaults to DefaultWaitTime (500 ms); a setting
            ' of 1000 gives one second. Both check flags default to False, and the interceptor is
            ' Nothing unless the second constructor set it.
            Return ExtractSingleObjectGraphic(New QlikSenseWebBrowserContentExtractor(TimeSpan.FromMilliseconds(Settings.GetFirstValueAs(Of Double)("WaitTime", DefaultWaitTime.TotalMilliseconds)),
                                                                                      Settings.GetFirstValueAs(Of Boolean)("CheckForStaticImage", False),
                                                                                      Settings.GetFirstValueAs(Of Boolean)("CheckForResolvedNetworkRequests", False),
                                                                                      Nothing),
                                              String.Empty, String.Empty, PostExtractionInterceptor)

        End Function

#End Region

#Region "Tools"

        ''' <summary>
        ''' Returns True only when the type is exactly this class, since a subclass's Type object
        ''' differs. WaitTime must also equal the default, and a missing WaitTime falls back to the
        ''' default and counts as equal. For example, 500 gives True and 200 gives False; the other
        ''' settings are not checked.
        ''' </summary>
        Friend Shared Function IsDefaultExtractor(pTypeInformation As DatasourceConnector.ExtractorTypeInformation) As Boolean

            If (pTypeInformation.Type IsNot GetType(QlikSenseDefaultGraphicExtractor)) Then

                Return False

            ElseIf (pTypeInformation.Settings.GetFirstValueAs(Of Double)("WaitTime", DefaultWaitTime.TotalMilliseconds) <> DefaultWaitTime.TotalMilliseconds) Then

                Return False

            Else

                Return True

            End If

        End Function

#End Region

    End Class

End Namespace
