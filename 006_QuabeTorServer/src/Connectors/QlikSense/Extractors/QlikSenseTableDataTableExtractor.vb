' Converts a Qlik Sense straight-table visualization into a DataTable styled to look like the
' table in Qlik Sense, building on the base extractor's cell and style extraction.
' ExtractDataTableCell takes the base cell value and turns URL dimensions into hyperlinks and
' image dimensions into Image values, decoded from Base64 or downloaded. ExtractDataTableCellStyle
' then styles each cell in layers, where each later layer overrides the earlier ones: fixed
' defaults, alignment, theme sizes and colours, wrapping, attribute colours, hyperlink colour and
' image alignment. ApplyStyles works on the whole table and reads the alignments and value types
' set per cell, so those must already be in place. It resolves header alignment, emphasises totals
' rows, fixes body row heights and turns images into scaled Graphic values.
Imports System.Drawing

Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Fonts
Imports QuabeTor.Server.Network
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Styling

Namespace Connectors.QlikSense.Extractors
    ''' <summary>
    ''' Only table-specific behaviour is defined here; data fetching and base cell styling are
    ''' inherited, and the two font settings resolved in the constructor supply the default font and
    ''' the totals font.
    ''' </summary>
    Friend Class QlikSenseTableDataTableExtractor : Inherits QlikSenseDataTableExtractor

#Region "Properties"

        ''' <summary>
        ''' Narrows the base visualization to QsTable so that theme and wrap settings can be read;
        ''' DirectCast throws InvalidCastException if the extractor was built with a visualization
        ''' of another type.
        ''' </summary>
        Private Shadows ReadOnly Property Visualization As QsTable
            Get
                Return DirectCast(MyBase.Visualization, QsTable)
            End Get
        End Property

        ''' <summary>
        ''' Regular variant of the theme font, resolved once per extractor; its Name is the default
        ''' font of every cell.
        ''' </summary>
        Private ReadOnly Property DefaultFontSettings As FontSettings = Nothing

        ''' <summary>
        ''' Semi-bold variant of the theme font; its Name and Bold flag are applied to every cell of
        ''' a totals row.
        ''' </summary>
        Private ReadOnly Property DefaultBoldFontSettings As FontSettings = Nothing

        ''' <summary>
        ''' Text colour given to every cell before theme, attribute or hyperlink colours can
        ''' override it.
        ''' </summary>
        Private Shared ReadOnly Property DefaultTextColor As Color = Color.FromArgb(64, 64, 64)

        ''' <summary>
        ''' Colour given to all four borders of every cell as the starting default.
        ''' </summary>
        Private Shared ReadOnly Property DefaultNormalBorderColor As Color = Color.FromArgb(242, 242, 242)

        ''' <summary>
        ''' Replaces the bottom border colour of every cell in the first row, which ApplyStyles
        ''' treats as the header.
        ''' </summary>
        Private Shared ReadOnly Property DefaultHeaderBorderColor As Color = Color.FromArgb(204, 204, 204)

        ''' <summary>
        ''' Separates a totals row from the body: it becomes the top border of a totals row at the
        ''' bottom, or the bottom border of a totals row placed just under the header.
        ''' </summary>
        Private Shared ReadOnly Property DefaultTotalsBorderColor As Color = Color.FromArgb(166, 166, 166)

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Besides the base setup, resolves both font variants from the connector's current theme
        ''' font; the style methods read their Name, so they must be set here.
        ''' </summary>
        Friend Sub New(pAppConnector As QsAppConnector, pDatasourceObject As DatasourceObject, pVisualization As QsVisualization, pParameters As NamedValueCollection, pSettings As NamedValueCollection) 'Obbligatorio per l'utilizzo di questa classe all'interno della factory
            MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pParameters, pSettings)

            Me._DefaultFontSettings = FontSupporter.EvaluateRegularFont(pAppConnector.CurrentThemeFont)
            Me._DefaultBoldFontSettings = FontSupporter.EvaluateSemiBoldFont(pAppConnector.CurrentThemeFont)
        End Sub

#End Region

#Region "Table methods"

        ''' <summary>
        ''' Only Data cells whose dimension is represented as a URL or as an image are changed;
        ''' headers, totals, measures and other dimensions are returned exactly as the base built
        ''' them. A dimension has a single representation type, so at most one of the two blocks
        ''' below applies to a cell.
        ''' </summary>
        Protected Overrides Function ExtractDataTableCell(pQsCell As QsDataTableCell, pNumberFormattingInfo As NumberFormattingInfo, pSuggestedFormatStrings As List(Of String)) As DataTableCell
            Dim lDataTableCell As DataTableCell = Nothing

            'Estrazione dei dati della cella
            lDataTableCell = MyBase.ExtractDataTableCell(pQsCell, pNumberFormattingInfo, pSuggestedFormatStrings)

            'Gestione dell'hyperlink nella singola cella, se presente
            If lDataTableCell.Type = DataTableCellType.Data AndAlso pQsCell.Dimension IsNot Nothing AndAlso pQsCell.Dimension.RepresentationType = QsRepresentationType.Url Then
                ' A null cell gets no link at all, and resetting ValueType to Raw keeps the later
                ' hyperlink colouring from applying to it.
                If pQsCell.IsNull Then 'Se nulla sovrascrive l'eventuale valore squallido (-)
                    lDataTableCell.Value = Nothing
                    lDataTableCell.ValueType = DataTableCellValueType.Raw
                Else
                    ' Any other UrlPosition leaves the base value and value type unchanged.
                    Select Case pQsCell.Dimension.UrlPosition
                        Case QsUrlPosition.Dimension 'Qui pQsCell.Value.Text contiene l'url dell'hyperlink
                            ' A configured label replaces the displayed text in every row of the
                            ' column; with no label the URL itself stays visible as the text.
                            If pQsCell.Dimension.HyperlinkLabel <> String.Empty Then
                                lDataTableCell.Value = pQsCell.Dimension.HyperlinkLabel
                            End If

                            lDataTableCell.HyperlinkUrl = pQsCell.Value.Text
                            lDataTableCell.ValueType = DataTableCellValueType.Hyperlink

                        Case QsUrlPosition.Attribute 'Qui pQsCell.Value.Text contiene il testo etichetta dell'hyperlink e si deve recuperare l'url tra gli attributi
                            lDataTableCell.Value = pQsCell.Value.Text

                            ' Finds the attribute slot whose expression id is exactly "url"; the
                            ' count check skips ids that have no attribute in this cell. If
                            ' several ids match, the last one present wins, and if none matches,
                            ' HyperlinkUrl keeps whatever the base set while the cell is still
                            ' marked as Hyperlink.
                            For iAttributeExpressionId As Integer = 0 To pQsCell.Dimension.AttributeExpressionIds.Count - 1
                                If pQsCell.Dimension.AttributeExpressionIds(iAttributeExpressionId) = "url" AndAlso pQsCell.Attributes.Count - 1 >= iAttributeExpressionId Then
                                    lDataTableCell.HyperlinkUrl = pQsCell.Attributes.GetAttribute(iAttributeExpressionId).Text
                                End If
                            Next

                            lDataTableCell.ValueType = DataTableCellValueType.Hyperlink

                        Case Else
                    End Select
                End If
            End If

            'Gestione delle immagini (può essere estratta qui l'immagine o l'url dell'immagine oppure anche sia url che etichetta◦)
            If lDataTableCell.Type = DataTableCellType.Data AndAlso pQsCell.Dimension IsNot Nothing AndAlso pQsCell.Dimension.RepresentationType = QsRepresentationType.Image Then
                ' Other image representation types leave the cell as the base built it.
                Select Case pQsCell.Dimension.ImageRepresentationType
                    Case QsImageRepresentationType.DataContainsUrl
                        ' A cell with no value is left untouched and keeps the base value type.
                        If lDataTableCell.Value IsNot Nothing Then
                            If lDataTableCell.Value.ToString().StartsWith("data:") Then 'Se si tratta di immagine in codice Base64
                                lDataTableCell.Value = ImageSupporter.ConvertBase64ToImage(lDataTableCell.Value.ToString())
                            Else 'Se si tratta di url di un'immagine
                                lDataTableCell.Value = NetworkSupporter.DownloadImage(lDataTableCell.Value.ToString()) 'Se l'immagine non può essere scaricata, viene reso null e lascerà spazio alla cella originale
                            End If

                            ' ValueType follows whether an Image was obtained, and ApplyStyles
                            ' checks exactly this before scaling the image to the row height.
                            If lDataTableCell.Value Is Nothing Then
                                lDataTableCell.ValueType = DataTableCellValueType.Raw
                            Else
                                lDataTableCell.ValueType = DataTableCellValueType.Image
                            End If
                        End If

                    Case QsImageRepresentationType.DataContainsLabel
                        ' In this mode the cell text is only the label: the image comes from the
                        ' dimension's ImageUrl when that is inline Base64, and otherwise from the
                        ' cell attribute whose expression id is "imageUrl".
                        If pQsCell.Dimension.ImageUrl.StartsWith("data:") Then 'Se si tratta di immagine in codice Base64
                            lDataTableCell.Value = ImageSupporter.ConvertBase64ToImage(pQsCell.Dimension.ImageUrl)
                        Else 'Se si tratta di url di un'immagine
                            lDataTableCell.Value = NetworkSupporter.DownloadImage(pQsCell.Attributes.GetAttribute(pQsCell.Dimension.GetAttributeExpressionIndex("imageUrl")).Text) 'Se l'immagine non può essere scaricata, viene reso null e lascerà spazio alla cella originale
                        End If

                        If lDataTableCell.Value Is Nothing Then
                            lDataTableCell.ValueType = DataTableCellValueType.Raw
                        Else
                            lDataTableCell.ValueType = DataTableCellValueType.Image
                        End If

                    Case Else
                End Select
            End If

            Return lDataTableCell
        End Function

        ''' <summary>
        ''' The base call may replace the cell value, so the value is saved before the call and
        ''' written back after it, keeping what ExtractDataTableCell produced. After that, the order
        ''' of the blocks decides precedence: each block overwrites only the properties it sets.
        ''' </summary>
        Protected Overrides Sub ExtractDataTableCellStyle(pCell As DataTableCell, pQsCell As QsDataTableCell, pQsRow As QsDataTableRow)
            Dim lCellValue As Object = Nothing
            Dim lBackgroundColor As Color = Color.Empty
            Dim lCustomTextColorDefined As Boolean = False
            Dim lEffectiveCellStyle As EffectiveDataTableCellStyle

            'Salvataggio del valore della cella qui contenuto
            lCellValue = pCell.Value

            'Estrazione del colore di sfondo della cella
            MyBase.ExtractDataTableCellStyle(pCell, pQsCell, pQsRow)

            'Ripristino del valore della cella salvato precedentemente
            pCell.Value = lCellValue

            'Impostazione dei valori predefiniti
            lEffectiveCellStyle = pCell.Style
            With lEffectiveCellStyle
                ' Every cell starts at font size 10, regular, in the default text colour, with
                ' 1-pixel solid borders in the normal border colour and a padding of 5 on each
                ' side.
                .FontSize.SetValue(10)
                .FontBold.SetValue(False)
                .FontItalic.SetValue(False)
                .FontUnderlined.SetValue(False)
                .FontName.SetValue(Me.DefaultFontSettings.Name)
                .TextColor.SetValue(QlikSenseTableDataTableExtractor.DefaultTextColor)
                .TopBorderColor.SetValue(QlikSenseTableDataTableExtractor.DefaultNormalBorderColor)
                .TopBorderLineType.SetValue(LineType.SingleSolid)
                .TopBorderWidth.SetValue(1)
                .BottomBorderColor.SetValue(QlikSenseTableDataTableExtractor.DefaultNormalBorderColor)
                .BottomBorderLineType.SetValue(LineType.SingleSolid)
                .BottomBorderWidth.SetValue(1)
                .LeftBorderColor.SetValue(QlikSenseTableDataTableExtractor.DefaultNormalBorderColor)
                .LeftBorderLineType.SetValue(LineType.SingleSolid)
                .LeftBorderWidth.SetValue(1)
                .RightBorderColor.SetValue(QlikSenseTableDataTableExtractor.DefaultNormalBorderColor)
                .RightBorderLineType.SetValue(LineType.SingleSolid)
                .RightBorderWidth.SetValue(1)
                .TopPadding.SetValue(5)
                .BottomPadding.SetValue(5)
                .LeftPadding.SetValue(5)
                .RightPadding.SetValue(5)
            End With

            'Estrazione degli stili delle celle direttamente dalle proprietà della cella
            With pCell.Style
                If pQsCell.ValueProvider IsNot Nothing Then
                    ' Auto right-aligns raw numeric and date values and left-aligns everything
                    ' else, including hyperlinks and images; for example, a raw 12.5 goes right
                    ' and "abc" goes left. A top header cell gets nothing here, so ApplyStyles can
                    ' choose its alignment from its column. Without a value provider, no
                    ' horizontal alignment is set at this step.
                    Select Case pQsCell.ValueProvider.TextAlignment
                        Case QsTextAlignment.Auto
                            If pCell.Type <> DataTableCellType.DataTopHeader Then
                                If pCell.Value IsNot Nothing AndAlso pCell.ValueType = DataTableCellValueType.Raw Then
                                    If TypeSupporter.IsOfNumericType(pCell.Value) OrElse TypeOf pCell.Value Is Date Then
                                        .HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Right)
                                    Else
                                        .HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Left)
                                    End If
                                Else
                                    .HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Left)
                                End If
                            End If

                        Case QsTextAlignment.Left
                            .HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Left)

                        Case QsTextAlignment.Centered
                            .HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Centered)

                        Case QsTextAlignment.Right
                            .HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Right)

                        Case Else
                    End Select
                End If
            End With

            ' Headers and totals are centred vertically, and all other cells are top-aligned.
            If pCell.Type = DataTableCellType.DataTopHeader OrElse pCell.Type = DataTableCellType.Total Then
                pCell.Style.VerticalContentAlignment.SetValue(VerticalContentAlignment.Middle)
            Else
                pCell.Style.VerticalContentAlignment.SetValue(VerticalContentAlignment.Top)
            End If

            'Eventuale acquisizione dello stile utente predefinito della grafica (estensione https://github.com/qlik-oss/sense-themes)
            With pCell.Style
                ' The theme overrides the default size and colour only where it defines them.
                ' Filler cells follow the data settings, and totals keep the defaults. CByte
                ' throws OverflowException for a size above 255.
                Select Case pCell.Type
                    Case DataTableCellType.DataTopHeader
                        If Visualization.Theme.HasHeaderFontSize = True Then
                            .FontSize.SetValue(CByte(Visualization.Theme.HeaderFontSize))
                        End If

                        If Visualization.Theme.HasHeaderTextColor = True Then
                            .TextColor.SetValue(Visualization.Theme.HeaderTextColor)
                        End If

                    Case DataTableCellType.Data, DataTableCellType.Filler
                        If Visualization.Theme.HasDataFontSize = True Then
                            .FontSize.SetValue(CByte(Visualization.Theme.DataFontSize))
                        End If

                        If Visualization.Theme.HasDataTextColor = True Then
                            .TextColor.SetValue(Visualization.Theme.DataTextColor)
                        End If

                    Case Else
                End Select
            End With

            'Acquisizione della proprietà "A capo automatico"
            With pCell.Style
                ' Only top header cells use the header wrap flag; totals and fillers follow the
                ' body setting.
                If pCell.Type = DataTableCellType.DataTopHeader Then
                    .WrapText.SetValue(Visualization.WrapTextInHeaderCells)
                Else
                    .WrapText.SetValue(Visualization.WrapTextInBodyCells)
                End If
            End With

            'Acquisizione degli eventuali attributi delle dimensioni (non si può assumere che la prima sia quella corretta, quindi vengono considerate tutte)
            With pCell.Style
                ' Attribute colours apply only to non-null Data cells. The index into the
                ' attribute expression ids is also used as the index into the cell's attributes,
                ' so the two lists must line up position by position.
                If pQsCell.Dimension IsNot Nothing AndAlso pCell.Type = DataTableCellType.Data AndAlso pQsCell.IsNull = False Then
                    lCustomTextColorDefined = False

                    For iCellAttribute As Integer = 0 To pQsCell.Dimension.AttributeExpressionIds.Count - 1
                        Select Case pQsCell.Dimension.AttributeExpressionIds(iCellAttribute).ToLower()
                            ' A background colour also sets a contrasting text colour, unless an
                            ' explicit foreground colour was already read in this loop. A
                            ' foreground colour listed after the background is set later and still
                            ' wins, so the id orders [foreground, background] and [background,
                            ' foreground] both end with the explicit text colour.
                            Case "cellbackgroundcolor"
                                lBackgroundColor = QsAppConnector.ConvertToColor(pQsCell.Attributes.GetAttribute(iCellAttribute))

                                ' An empty converted colour is ignored, leaving the earlier
                                ' styling as it was.
                                If lBackgroundColor.IsEmpty = False Then
                                    pCell.Style.BackgroundColor.SetValue(lBackgroundColor)
                                    pCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)

                                    If lCustomTextColorDefined = False Then
                                        pCell.Style.TextColor.SetValue(QsAppConnector.GetDefaultTextColor(lBackgroundColor))
                                    End If
                                End If

                            Case "cellforegroundcolor"
                                lBackgroundColor = QsAppConnector.ConvertToColor(pQsCell.Attributes.GetAttribute(iCellAttribute))

                                If lBackgroundColor.IsEmpty = False Then
                                    lCustomTextColorDefined = True
                                    pCell.Style.TextColor.SetValue(lBackgroundColor)
                                End If

                            Case Else
                        End Select
                    Next
                End If
            End With

            'Acquisizione degli eventuali attributi delle misure (non si può assumere che la prima sia quella corretta, quindi vengono considerate tutte)
            With pCell.Style
                If pQsCell.Measure IsNot Nothing AndAlso pCell.Type = DataTableCellType.Data AndAlso pQsCell.IsNull = False Then
                    ' The flag starts fresh here, so a background colour from the measure can
                    ' replace a foreground colour set by the dimension loop.
                    lCustomTextColorDefined = False

                    For iCellAttribute As Integer = 0 To pQsCell.Measure.AttributeExpressionIds.Count - 1
                        Select Case pQsCell.Measure.AttributeExpressionIds(iCellAttribute).ToLower()
                            Case "cellbackgroundcolor"
                                lBackgroundColor = QsAppConnector.ConvertToColor(pQsCell.Attributes.GetAttribute(iCellAttribute))

                                If lBackgroundColor.IsEmpty = False Then
                                    pCell.Style.BackgroundColor.SetValue(lBackgroundColor)
                                    pCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)

                                    If lCustomTextColorDefined = False Then
                                        pCell.Style.TextColor.SetValue(QsAppConnector.GetDefaultTextColor(lBackgroundColor))
                                    End If
                                End If

                            Case "cellforegroundcolor"
                                lBackgroundColor = QsAppConnector.ConvertToColor(pQsCell.Attributes.GetAttribute(iCellAttribute))

                                If lBackgroundColor.IsEmpty = False Then
                                    lCustomTextColorDefined = True
                                    pCell.Style.TextColor.SetValue(lBackgroundColor)
                                End If

                            Case Else
                        End Select
                    Next
                End If
            End With

            'Gestione particolare dell'hyperlink nella singola cella, se presente
            With pCell.Style
                ' The fixed hyperlink colour is applied after the theme and attribute colours, so
                ' it overrides both.
                If pCell.ValueType = DataTableCellValueType.Hyperlink Then
                    .TextColor.SetValue(Color.FromArgb(63, 128, 179))
                End If
            End With

            'Gestione dell'allineamento delle immagini
            If pQsCell.Dimension IsNot Nothing Then
                ' Graphic is included because ApplyStyles turns Image values into Graphic. Image
                ' cells take the dimension's configured alignment instead of the one set earlier.
                If pCell.ValueType = DataTableCellValueType.Image OrElse pCell.ValueType = DataTableCellValueType.Graphic Then
                    pCell.Style.HorizontalContentAlignment.SetValue(pQsCell.Dimension.ImageAlignment)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The first row is treated as the header; First() throws InvalidOperationException on a
        ''' table with no rows.
        ''' </summary>
        Protected Overrides Sub ApplyStyles(pTable As DataTable)
            Dim lFontSize As Integer = 0
            Dim lBodyRowHeight As Integer = 0
            Dim lImageScaleFactor As Decimal = New Decimal(-1, -1, -1, True, 0)

            'Personalizzazione della linea inferiore dell'intestazione
            For Each lCell As DataTableCell In pTable.Rows.First().Cells
                lCell.Style.BottomBorderColor.SetValue(QlikSenseTableDataTableExtractor.DefaultHeaderBorderColor)
            Next

            'In base all'allineamento configurato in Qlik Sense, questo indica se vi sono dei dati nelle colonne dimensione o misura
            With pTable.Rows.First()
                For iColumnIndex As Integer = 0 To .Cells.Count - 1
                    ' Header cells with Auto alignment get no alignment in
                    ' ExtractDataTableCellStyle, so they are resolved here from the column. If any
                    ' data cell in the column is not left-aligned, the header goes right;
                    ' otherwise it goes left. Rows with fewer cells than the column index are
                    ' skipped.
                    If .Cells(iColumnIndex).Style.HorizontalContentAlignment.IsApplicable = False Then 'Si gestisce lo stile dell'allineamento dei dati in tabella solo se non è già stato impostato un allineamento esplicito nel passo precedente
                        ' Example: data cells aligned Right, Right and Left give a count of 2, so
                        ' the header becomes Right; if every data cell is Left, the count is 0 and
                        ' the header becomes Left.
                        Dim lBodyValuesCount As Integer = 0

                        For Each lTableBodyRow As DataTableRow In pTable.Rows
                            If lTableBodyRow.Cells.Count <= iColumnIndex Then
                                Continue For
                            End If

                            With lTableBodyRow.Cells(iColumnIndex)
                                If .Type = DataTableCellType.Data Then
                                    If .Style.HorizontalContentAlignment.Value <> HorizontalContentAlignment.Left Then
                                        lBodyValuesCount += 1
                                    End If
                                End If
                            End With
                        Next

                        If lBodyValuesCount = 0 Then
                            .Cells(iColumnIndex).Style.HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Left)
                        Else
                            .Cells(iColumnIndex).Style.HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Right)
                        End If
                    End If
                Next
            End With

            'Configurazione della riga dei totali, se presente
            If pTable.Rows.Last.ContainsAnyCell(DataTableCellType.Total) = True Then
                For Each lCell As DataTableCell In pTable.Rows.Last.Cells
                    With lCell.Style
                        .FontName.SetValue(Me.DefaultBoldFontSettings.Name)
                        .FontBold.SetValue(Me.DefaultBoldFontSettings.Bold)
                        .TopBorderColor.SetValue(QlikSenseTableDataTableExtractor.DefaultTotalsBorderColor)
                    End With
                Next
            End If

            'Configurazione della riga dei totali in testa nella tabella
            If pTable.Rows.Count >= 2 Then
                ' Totals in the second row mean totals are shown right under the header, so the
                ' darker border goes below that row. In a two-row table whose second row holds
                ' totals, that row also got the bottom-row treatment above.
                If pTable.Rows(1).ContainsAnyCell(DataTableCellType.Total) = True Then
                    For Each lCell As DataTableCell In pTable.Rows(1).Cells
                        With lCell.Style
                            .FontName.SetValue(Me.DefaultBoldFontSettings.Name)
                            .FontBold.SetValue(Me.DefaultBoldFontSettings.Bold)
                            .BottomBorderColor.SetValue(QlikSenseTableDataTableExtractor.DefaultTotalsBorderColor)
                        End With
                    Next
                End If
            End If

            'Calcolo della dimensione testo delle righe dati
            If Visualization.Theme.HasDataFontSize = True Then
                ' The result is rounded when stored in the integer: a theme data size of 12 gives
                ' 15.96, stored as 16. The fallback of 13 matches the default size of 10 times
                ' 1.33, which is 13.3.
                lFontSize = Visualization.Theme.DataFontSize * 1.33 'Conversione da pt a px
            Else
                lFontSize = 13
            End If

            'Calcolo dell'altezza fissa da applicare alle righe di dettaglio (proporzionale alla dimensione del testo preso da lFontSize e al parametro Custom Theme Settings/Body Row Height in Qlik Sense)
            lBodyRowHeight = lFontSize * (0.4616D + 1.47D * Visualization.Theme.BodyRowHeightLines) 'Bug 7741

            ' Every body row that is neither empty nor made only of filler cells gets the same
            ' fixed height. Example: with 13 px text and BodyRowHeightLines 1, the height is 13 ×
            ' (0.4616 + 1.47) = 25.11, stored as 25; each extra line adds about 19 pixels.
            For Each lDetailRow As DataTableRow In pTable.GetBodyRows
                If lDetailRow.Cells.Count = 0 OrElse lDetailRow.ContainsOnlyCells(DataTableCellType.Filler) = True Then
                    Continue For 'Non vengono gestite righe vuote o righe che contengono solo cella per il drilldown
                End If

                'Impostazione dell'altezza delle righe dettaglio
                lDetailRow.HeightType = DataTableRowHeightType.PixelsFromExpression

                lDetailRow.HeightExpression = Expression.FromConstant(lBodyRowHeight)

                'Ridimensionamento delle immagini in base all'altezza delle cell
                For Each lDetailCell As DataTableCell In lDetailRow.Cells
                    ' Each image is scaled to the row height less 9 pixels. Example: a row height
                    ' of 25 and an image 32 pixels high give 16 / 32 = 0.5. The value then becomes
                    ' a Graphic, so the Image check no longer matches this cell.
                    If lDetailCell.Value IsNot Nothing AndAlso lDetailCell.ValueType = DataTableCellValueType.Image Then
                        lImageScaleFactor = (lBodyRowHeight - 9) / CType(lDetailCell.Value, Image).Height

                        lDetailCell.Value = New Graphic(lDetailCell.Value, lImageScaleFactor)
                        lDetailCell.ValueType = DataTableCellValueType.Graphic
                    End If
                Next
            Next
        End Sub

#End Region
    End Class
End Namespace
