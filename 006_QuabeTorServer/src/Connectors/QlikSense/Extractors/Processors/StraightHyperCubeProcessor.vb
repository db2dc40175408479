' Turns a Qlik Sense straight-table hypercube into a DataTable with a header row, data and total
' rows, hyperlinks and styling. The constructor resolves the hypercube definition and the first
' pager, installs a default attribute-expression evaluator when none is given, and builds the
' column list. That list must exist before extraction, because row reading maps each matrix
' position to a column through it. ExtractDataTable writes the header row, and ReadRows splits the
' row range into pages, reads them on parallel threads through ReadRowsFromPager and joins the
' results in row order. An optional interceptor may then edit the table before columns, row
' heights and ApplyStyles are applied.
Imports System.Drawing
Imports QuabeTor.Server.Connectors.QlikSense.Objects
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Infrastructure
Imports QuabeTor.Server.Styling
Imports QuabeTor.Server.Threading
Imports Newtonsoft.Json.Linq
Imports Qlik.Engine

Namespace Connectors.QlikSense.Extractors.Processors
    '''-----------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Straight Hyper Cube processor.
    ''' <para>
    ''' <list type="bullet">
    ''' <item>The class is <b><i>NOT MULTI-THREADING SAFE</i></b>.</item>
    ''' </list>
    ''' </para>
    ''' </summary>
    '''-----------------------------------------------------------------------------------------------------------------------
    Friend Class StraightHyperCubeProcessor
        Inherits HyperCubeProcessor

        ''' <summary>
        ''' Kind of source for a column: a hypercube dimension or a measure.
        ''' </summary>
        Friend Enum HyperCubeColumnType As Byte
            Dimension
            Measure
        End Enum

        ''' <summary>
        ''' How a dimension column becomes a hyperlink: None keeps plain values, CellValueIsUrl uses
        ''' the cell text as the URL and takes the label from elsewhere, and CellValueIsLabel shows
        ''' the cell text and takes the URL from elsewhere.
        ''' </summary>
        Friend Enum HyperCubeColumnHyperlinkType As Byte
            None
            CellValueIsUrl
            CellValueIsLabel
        End Enum

        ''' <summary>
        ''' Work item for one reader thread. ReadRows fills Pages before the thread starts, the
        ''' thread fills Rows or Exception, and ReadRows reads them only after Join, so each
        ''' instance is used by one thread at a time.
        ''' </summary>
        Private Class HyperCubePageReaderParameter
            Public Sub New()
            End Sub

            Friend ReadOnly Property Pages As List(Of NxPage) = New List(Of NxPage)()
            Friend ReadOnly Property Rows As List(Of DataTableRow) = New List(Of DataTableRow)()
            Friend Property Exception As Exception = Nothing
        End Class

        ''' <summary>
        ''' Settings for the processor. When ColumnAttributeExpressionEvaluator is Nothing, the
        ''' processor constructor writes a default into this same instance, so an options object
        ''' reused for another processor already carries that default.
        ''' </summary>
        Friend Class StraightHyperCubeProcessorOptions
            Friend Sub New(pColumnAttributeExpressionEvaluator As Action(Of Integer, AbstractStructure, HyperCubeColumn), pExtractionInterceptor As Action(Of DataTable, StraightHyperCubeProcessor), pDefaultHeaderTextColor As Color, pDefaultBodyTextColor As Color)
                Me.ColumnAttributeExpressionEvaluator = pColumnAttributeExpressionEvaluator
                Me.ExtractionInterceptor = pExtractionInterceptor
                _DefaultHeaderTextColor = pDefaultHeaderTextColor
                _DefaultBodyTextColor = pDefaultBodyTextColor
            End Sub

            ''' <summary>
            ''' The shorter overloads use the same RGB value for both the header and the body text
            ''' colour.
            ''' </summary>
            Friend Sub New(pColumnAttributeExpressionEvaluator As Action(Of Integer, AbstractStructure, HyperCubeColumn), pExtractionInterceptor As Action(Of DataTable, StraightHyperCubeProcessor))
                Me.New(pColumnAttributeExpressionEvaluator, pExtractionInterceptor, Color.FromArgb(89, 89, 89), Color.FromArgb(89, 89, 89))
            End Sub

            Friend Sub New(pDefaultHeaderTextColor As Color, pDefaultBodyTextColor As Color)
                Me.New(Nothing, Nothing, pDefaultHeaderTextColor, pDefaultBodyTextColor)
            End Sub

            Friend Sub New()
                Me.New(Nothing, Nothing, Color.FromArgb(89, 89, 89), Color.FromArgb(89, 89, 89))
            End Sub

            ''' <summary>
            ''' Called once per attribute expression of each column during InitializeColumns, with
            ''' the expression's position, the expression and the column, so it can record which
            ''' position holds which styling or hyperlink value.
            ''' </summary>
            Friend Property ColumnAttributeExpressionEvaluator As Action(Of Integer, AbstractStructure, HyperCubeColumn) = Nothing
            ''' <summary>
            ''' Called after the data rows are appended and before columns, row heights and styles
            ''' are set, so rows it adds or changes are still styled.
            ''' </summary>
            Friend Property ExtractionInterceptor As Action(Of DataTable, StraightHyperCubeProcessor) = Nothing
            ''' <summary>
            ''' ApplyStyles uses these only for cells whose text colour was not already set.
            ''' </summary>
            Friend ReadOnly Property DefaultHeaderTextColor As Color = Color.Black
            Friend ReadOnly Property DefaultBodyTextColor As Color = Color.Black
        End Class

        ''' <summary>
        ''' One hypercube column, built by InitializeColumns. Every index property uses
        ''' Integer.MinValue to mean absent, and each Has property tests exactly that value.
        ''' </summary>
        Friend Class HyperCubeColumn
            Public Sub New()
            End Sub

            Friend Property Type As HyperCubeColumnType = HyperCubeColumnType.Dimension
            Friend Property SourceDimension As NxDimensionInfo = Nothing
            Friend Property SourceDimensionDefinition As NxDimension = Nothing
            Friend Property SourceMeasure As NxMeasureInfo = Nothing
            Friend Property SourceMeasureExpressionCode As String = String.Empty
            Friend Property Title As String = String.Empty
            Friend Property IsHidden As Boolean = False
            ''' <summary>
            ''' Position in dimensions-then-measures order; for example, with 2 dimensions and 1
            ''' measure the measure gets 2.
            ''' </summary>
            Friend Property DefinitionIndex As Integer = Integer.MinValue
            ''' <summary>
            ''' Position of the column both in the page matrix and in the output once hidden columns
            ''' are removed. Hidden columns hold Integer.MinValue, so no matrix position ever
            ''' resolves to them.
            ''' </summary>
            Friend Property DataAndPresentationIndex As Integer = Integer.MinValue
            Friend Property ValueFormat As HyperCubeValueFormat = Nothing
            Friend Property HyperlinkType As HyperCubeColumnHyperlinkType = HyperCubeColumnHyperlinkType.None
            ''' <summary>
            ''' Position, within the column's attribute expressions, of the value read as the link
            ''' label; the URL and colour indexes below work the same way.
            ''' </summary>
            Friend Property HyperlinkLabelExpressionIndex As Integer = Integer.MinValue
            Friend ReadOnly Property HasHyperlinkLabelExpression As Boolean
                Get
                    If Me.HyperlinkLabelExpressionIndex = Integer.MinValue Then
                        Return False
                    Else
                        Return True
                    End If
                End Get
            End Property
            Friend Property HyperlinkUrlExpressionIndex As Integer = Integer.MinValue
            Friend ReadOnly Property HasHyperlinkUrlExpression As Boolean
                Get
                    If Me.HyperlinkUrlExpressionIndex = Integer.MinValue Then
                        Return False
                    Else
                        Return True
                    End If
                End Get
            End Property
            Friend Property BackgroundColorExpressionIndex As Integer = Integer.MinValue
            Friend ReadOnly Property HasBackgroundColorExpression As Boolean
                Get
                    If Me.BackgroundColorExpressionIndex = Integer.MinValue Then
                        Return False
                    Else
                        Return True
                    End If
                End Get
            End Property
            Friend Property TextColorExpressionIndex As Integer = Integer.MinValue
            Friend ReadOnly Property HasTextColorExpression As Boolean
                Get
                    If Me.TextColorExpressionIndex = Integer.MinValue Then
                        Return False
                    Else
                        Return True
                    End If
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Reads the hypercube definition from the object's effective properties, at the path
        ''' stored for this object's datasource type, and takes the first pager. InitializeColumns
        ''' comes last because it calls the evaluator installed here.
        ''' </summary>
        Friend Sub New(pAppConnector As QlikSenseAppConnector, pQlikSenseObject As QlikSenseObject, pOptions As StraightHyperCubeProcessorOptions)
            MyBase.New(pAppConnector, pQlikSenseObject)

            _HyperCubeDefinition = QlikSenseAppConnector.GetAbstractStructureProperty(Of HyperCubeDef)(QlikSenseObject.GenericObject.GetEffectiveProperties(), pAppConnector.DatasourceCache.GetDatasourceObjectByObjectId(QlikSenseObject.Layout.Info.Id).Type.CastAs(Of Persistency.Entities.QlikSenseDatasourceObjectType)().HyperCubeDefinitionPath)
            _HyperCubePager = QlikSenseObject.GenericObject.GetAllHyperCubePagers().First
            _Options = pOptions
            ' Default evaluator. For NxAttrExprDef entries it maps the "id" text to the link
            ' label, link URL, background colour or text colour index. For NxAttrExprInfo entries
            ' it maps only the two colour ids. Unknown ids leave the column unchanged, and a later
            ' expression with the same id overwrites the earlier index.
            If pOptions.ColumnAttributeExpressionEvaluator Is Nothing Then
                pOptions.ColumnAttributeExpressionEvaluator = Sub(pIndex As Integer, pAttributeExpression As AbstractStructure, pColumn As HyperCubeColumn)
                                                                  If TypeOf pAttributeExpression Is NxAttrExprDef Then
                                                                      Dim lId As String = String.Empty
                                                                      With DirectCast(pAttributeExpression, NxAttrExprDef)
                                                                          lId = .Get(Of String)("id")
                                                                          Select Case .Get(Of String)("id")
                                                                              Case "urlLabel"
                                                                                  pColumn.HyperlinkLabelExpressionIndex = pIndex
                                                                              Case "url"
                                                                                  pColumn.HyperlinkUrlExpressionIndex = pIndex
                                                                              Case "cellBackgroundColor"
                                                                                  pColumn.BackgroundColorExpressionIndex = pIndex
                                                                              Case "cellForegroundColor"
                                                                                  pColumn.TextColorExpressionIndex = pIndex
                                                                          End Select
                                                                      End With
                                                                  End If
                                                                  If TypeOf pAttributeExpression Is NxAttrExprInfo Then
                                                                      Select Case DirectCast(pAttributeExpression, NxAttrExprInfo).As(Of Qlik.Sense.Client.Visualizations.HyperCubeAttrExpr)().Id
                                                                          Case Qlik.Sense.Client.Visualizations.AttrId.CellBackgroundColor
                                                                              pColumn.BackgroundColorExpressionIndex = pIndex
                                                                          Case Qlik.Sense.Client.Visualizations.AttrId.CellForegroundColor
                                                                              pColumn.TextColorExpressionIndex = pIndex
                                                                      End Select
                                                                  End If
                                                              End Sub
            End If

            InitializeColumns()
        End Sub

        ''' <summary>
        ''' Builds the complete table in order: header row, data rows, interceptor, columns,
        ''' automatic row heights and finally styles.
        ''' </summary>
        Friend Overrides Function ExtractDataTable() As DataTable
            ExtractDataTable = Nothing

            ExtractDataTable = New DataTable()

            ' Hidden columns get no header cell, matching data rows whose matrix positions skip
            ' them. The right alignment set here is provisional: ApplyStyles later derives header
            ' alignment from the column's data cells.
            Dim lFirstRow As DataTableRow = ExtractDataTable.AppendRow()
            For Each lColumn As HyperCubeColumn In Columns
                If Not lColumn.IsHidden Then
                    lFirstRow.Cells.Add(New DataTableCell())
                    With lFirstRow.Cells.Last
                        .Type = DataTableCellType.DataTopHeader
                        .Value = lColumn.Title
                        .ValueType = DataTableCellValueType.Raw
                        .Style = New EffectiveDataTableCellStyle()
                        .Style.HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Right)
                    End With
                End If
            Next
            lFirstRow = Nothing

            ' Data rows follow the header, so the first row is the header unless the interceptor
            ' moves it.
            ExtractDataTable.Rows.AddRange(ReadRows())
            If Options.ExtractionInterceptor IsNot Nothing Then
                Options.ExtractionInterceptor(ExtractDataTable, Me)
            End If

            ' The column count comes from the first row's cell count after the interceptor has
            ' run, so an interceptor that adds header cells also adds columns.
            If Not ExtractDataTable.IsEmpty Then
                For Each lTopHeaderCell As DataTableCell In ExtractDataTable.Rows.First.Cells
                    ExtractDataTable.Columns.Add(New DataTableColumn(DataTableColumnWidthType.Automatic))
                Next
            End If
            For Each lRow As DataTableRow In ExtractDataTable.Rows
                lRow.SetAutomaticHeight()
            Next

            ' Styling runs last so it also covers rows the interceptor added or changed.
            ApplyStyles(ExtractDataTable)
        End Function

        ''' <summary>
        ''' Splits the rows among at most one thread per processor, each reading a contiguous range
        ''' in pages no taller than the block height, and returns the rows in hypercube order.
        ''' </summary>
        Private Function ReadRows() As IEnumerable(Of DataTableRow)
            ReadRows = Nothing
            Dim lRows As New List(Of DataTableRow)()
            Dim lNumberOfRows As Integer = Integer.MinValue
            Dim lNumberOfColumns As Integer = Integer.MinValue
            Dim lBlockHeight As Integer = Integer.MinValue
            Dim lTotalWidth As Integer = Integer.MinValue
            Dim lThreadsNumber As Integer = Integer.MinValue
            Dim lPageHeight As Integer = Integer.MinValue
            Dim lRowCount As Integer = Integer.MinValue
            Dim lBlockCount As Integer = Integer.MinValue
            Dim lThreads As New List(Of System.Threading.Thread)()
            Dim lParameter As HyperCubePageReaderParameter = Nothing
            Dim lParameters As New List(Of HyperCubePageReaderParameter)()

            lNumberOfRows = HyperCubePager.NumberOfRows
            lNumberOfColumns = HyperCubePager.NumberOfColumns
            If lNumberOfRows = 0 OrElse lNumberOfColumns = 0 Then
                ' With no rows or no columns, no thread starts and the table keeps only its header
                ' row.
                Return lRows
            Else
                lTotalWidth = lNumberOfColumns
                ' Each GetData request holds at most 10000 cells, so a page has floor(10000 /
                ' columns) rows, or one row when a row alone holds more; with 7 columns that is 1428 rows.
                lBlockHeight = Math.Max(1, Convert.ToInt32(Math.Floor(10000 / lTotalWidth)))
                ' The thread count is the smaller of the processor count and the number of blocks,
                ' and each thread's share is the row count divided evenly and rounded up. Example:
                ' 3000 rows, 7 columns and 4 processors give ceil(3000/1428) = 3 blocks, so 3
                ' threads of 1000 rows each.
                lThreadsNumber = Convert.ToInt32(Math.Min(Environment.ProcessorCount, Math.Ceiling(lNumberOfRows / lBlockHeight)))
                lPageHeight = Convert.ToInt32(Math.Ceiling(lNumberOfRows / lThreadsNumber))
                lRowCount = 0
                lBlockCount = 0
                For lThreadIndex As Integer = 1 To lThreadsNumber
                    lParameter = New HyperCubePageReaderParameter()
                    With lParameter
                        ' lBlockCount is the first row of the current thread's share, so lRowCount
                        ' - lBlockCount is how many rows this thread already holds. Pages are
                        ' added until the share or the cube runs out.
                        Do While lRowCount < lNumberOfRows AndAlso lRowCount - lBlockCount < lPageHeight
                            Dim lPage As NxPage = New NxPage()
                            lPage.Left = 0
                            lPage.Top = lRowCount
                            lPage.Width = lTotalWidth
                            ' The page height is the smallest of the block height, the rows left
                            ' in the cube and the rows left in the share. Example: 100000 rows, 7
                            ' columns and 4 processors give shares of 25000, so each thread gets
                            ' 17 pages of 1428 rows and one page of 724.
                            lPage.Height = Math.Min(Math.Min(lBlockHeight, lNumberOfRows - lRowCount), lPageHeight - (lRowCount - lBlockCount))
                            .Pages.Add(lPage)
                            lRowCount += lPage.Height
                        Loop
                        lBlockCount = lRowCount
                    End With
                    lParameters.Add(lParameter)
                    ' Every thread reads its own pages through the same pager and the same Columns
                    ' list.
                    lThreads.Add(ThreadSupporter.CreateThread(Sub(pParameter) ReadRowsFromPager(pParameter)))
                    lThreads.Last.Start(lParameter)
                Next
                ' All threads are joined before any result is read, so Rows and Exception are
                ' complete.
                For Each lThread As System.Threading.Thread In lThreads
                    lThread.Join()

                Next
                ' The first failure in thread order is rethrown and no rows are returned, even if
                ' other threads succeeded.
                For Each lParameter In lParameters
                    If lParameter.Exception IsNot Nothing Then
                        Throw lParameter.Exception
                    End If
                Next

                ' Appending in thread order keeps the row order because the thread shares are
                ' consecutive ranges.
                For Each lParameter In lParameters
                    lRows.AddRange(lParameter.Rows)
                Next

                Return lRows
            End If

        End Function

        ''' <summary>
        ''' Runs on a reader thread. It fetches each page, converts each matrix cell to a
        ''' DataTableCell using the column at that matrix position, and stores the rows in
        ''' pParameter. Any exception stops the remaining pages and is stored rather than thrown, so
        ''' ReadRows can rethrow it after joining.
        ''' </summary>
        Private Sub ReadRowsFromPager(pParameter As HyperCubePageReaderParameter)
            Dim lNxCell As NxCell = Nothing
            Dim lNxDataPage As NxDataPage = Nothing
            Dim lColumn As HyperCubeColumn = Nothing
            Dim lBackgroundColor As Color = Color.Empty
            Dim lSourceData As HyperCubeCell = Nothing
            ' For each column position, the distinct format strings seen so far in this thread's
            ' pages. Each thread builds its own lists.
            Dim lDefinedFormatStrings As New Dictionary(Of Integer, List(Of String))()

            Try
                For Each lNxPage As NxPage In pParameter.Pages
                    lNxDataPage = HyperCubePager.GetData({lNxPage}).Single
                    ' Sized once per thread from the width of the first non-empty page.
                    If lDefinedFormatStrings.Count = 0 AndAlso lNxDataPage.Matrix.Count > 0 Then
                        For lColumnIndex As Integer = 0 To lNxDataPage.Matrix.First.Count - 1
                            lDefinedFormatStrings.Add(lColumnIndex, New List(Of String)())
                        Next
                    End If
                    For Each lNxDataPageRow In lNxDataPage.Matrix
                        pParameter.Rows.Add(New DataTableRow())
                        With pParameter.Rows.Last
                            For lColumnIndex As Integer = 0 To lNxDataPageRow.Count - 1
                                lNxCell = lNxDataPageRow(lColumnIndex)
                                lColumn = GetColumnByDataAndPresentationIndex(lColumnIndex)
                                ' The formats collected so far are passed as an array snapshot,
                                ' and this cell's format is added afterwards if it has not been
                                ' seen yet.
                                lSourceData = HyperCubeCell.FromCell(lNxCell, lColumn.ValueFormat, lDefinedFormatStrings(lColumnIndex).ToArray())
                                If lSourceData.HasFormatString AndAlso Not lDefinedFormatStrings(lColumnIndex).Contains(lSourceData.FormatString) Then
                                    lDefinedFormatStrings(lColumnIndex).Add(lSourceData.FormatString)
                                End If
                                With .AppendCell()
                                    If lNxCell.IsTotalCell Then
                                        .Type = DataTableCellType.Total
                                    Else
                                        .Type = DataTableCellType.Data
                                    End If
                                    ' The hyperlink kind, fixed per column in InitializeColumns,
                                    ' decides which part is the cell value and which is the URL.
                                    Select Case lColumn.HyperlinkType
                                        Case HyperCubeColumnHyperlinkType.None
                                            .Value = lSourceData.Value
                                            .ValueType = DataTableCellValueType.Raw
                                        Case HyperCubeColumnHyperlinkType.CellValueIsUrl
                                            .ValueType = DataTableCellValueType.Hyperlink
                                            .HyperlinkUrl = lSourceData.Value.ToString
                                            ' A per-row label expression takes precedence;
                                            ' otherwise every row uses the dimension's fixed
                                            ' urlLabel from its representation.
                                            If lColumn.HasHyperlinkLabelExpression Then
                                                .Value = lNxCell.AttrExps.Values(lColumn.HyperlinkLabelExpressionIndex).Text
                                            Else
                                                .Value = lColumn.SourceDimensionDefinition.Def.Get(Of JObject)("representation").Value(Of String)("urlLabel")
                                            End If
                                        Case HyperCubeColumnHyperlinkType.CellValueIsLabel
                                            .Value = lSourceData.Value
                                            .ValueType = DataTableCellValueType.Hyperlink
                                            ' A per-row URL expression takes precedence; otherwise
                                            ' every row uses the dimension's fixed linkUrl from
                                            ' its representation.
                                            If lColumn.HasHyperlinkUrlExpression Then
                                                .HyperlinkUrl = lNxCell.AttrExps.Values(lColumn.HyperlinkUrlExpressionIndex).Text
                                            Else
                                                .HyperlinkUrl = lColumn.SourceDimensionDefinition.Def.Get(Of JObject)("representation").Value(Of String)("linkUrl")
                                            End If
                                    End Select
                                    .Style = New EffectiveDataTableCellStyle()
                                    ' A background expression sets a solid fill and a text colour
                                    ' derived from it. The text colour expression below runs
                                    ' afterwards, so when both yield a colour the explicit text
                                    ' colour wins. An empty colour leaves the style unset, and
                                    ' ApplyStyles then applies the defaults.
                                    If lColumn.HasBackgroundColorExpression Then
                                        lBackgroundColor = QlikSenseAppConnector.ConvertToColor(lNxCell.AttrExps.Values(lColumn.BackgroundColorExpressionIndex))
                                        If Not lBackgroundColor.IsEmpty Then
                                            .Style.BackgroundPattern.SetValue(TexturePattern.Solid)
                                            .Style.BackgroundColor.SetValue(lBackgroundColor)
                                            .Style.TextColor.SetValue(QlikSenseAppConnector.GetDefaultTextColor(lBackgroundColor))
                                        End If
                                    End If
                                    If lColumn.HasTextColorExpression Then
                                        lBackgroundColor = QlikSenseAppConnector.ConvertToColor(lNxCell.AttrExps.Values(lColumn.TextColorExpressionIndex))
                                        If Not lBackgroundColor.IsEmpty Then
                                            .Style.TextColor.SetValue(lBackgroundColor)
                                        End If
                                    End If
                                    If lSourceData.HasFormatString Then
                                        .Style.Format.SetValue(lSourceData.FormatString)
                                    End If
                                    ' This per-cell alignment is what ApplyStyles later counts to
                                    ' align the header.
                                    .Style.HorizontalContentAlignment.SetValue(lSourceData.DefaultHorizontalAlignment)
                                End With
                            Next
                        End With
                    Next
                    ' The engine cells of a page are disposed once all of that page's rows are
                    ' built.
                    For Each lRow As List(Of Qlik.Engine.NxCell) In lNxDataPage.Matrix
                        For Each lCell As NxCell In lRow
                            lCell.Dispose()
                        Next
                    Next
                Next
            Catch lEx As Exception
                ' The rows already added stay in pParameter, but ReadRows discards them when it
                ' rethrows.
                pParameter.Exception = lEx
            End Try
        End Sub

        ''' <summary>
        ''' Builds one column per layout dimension and then one per measure, pairing each with the
        ''' definition at the same position. It then derives each column's matrix and output
        ''' position from the cube's column order, leaving hidden columns out of that numbering.
        ''' Throws when a URL dimension uses an unsupported urlPosition.
        ''' </summary>
        Private Sub InitializeColumns()
            Dim lFirst As Boolean = True
            Dim lOrderByPresentationIndex As Integer = Integer.MinValue
            Dim lDecrementOrderByPresentationIndex As Integer = Integer.MinValue
            Dim lColumn As HyperCubeColumn = Nothing
            Dim lColumns As New List(Of HyperCubeColumn)()
            Dim lHiddenColumns As New List(Of HyperCubeColumn)()
            Dim lMeasureIndex As Integer = Integer.MinValue
            Dim lDimensionIndex As Integer = Integer.MinValue
            Dim lDimensionInfo As NxDimension = Nothing
            Dim lDimensionInfos As New List(Of NxDimension)()

            ' Copied into a list so each dimension definition can be taken at the same position as
            ' its layout entry.
            For Each lDimension As NxDimension In HyperCubeDefinition.Dimensions
                lDimensionInfos.Add(lDimension)
            Next
            lDimensionIndex = 0
            For Each lHyperCubeDimensionq As Qlik.Sense.Client.Visualizations.HyperCubeDimensionq In HyperCube.DimensionInfo
                lDimensionInfo = lDimensionInfos(lDimensionIndex)
                lColumn = New HyperCubeColumn()
                lColumn.Type = HyperCubeColumnType.Dimension
                lColumn.SourceDimension = lHyperCubeDimensionq
                lColumn.SourceDimensionDefinition = lDimensionInfo
                ' A dimension or measure with an error is hidden: it keeps its DefinitionIndex but
                ' gets no header and no matrix position.
                If lHyperCubeDimensionq.Error IsNot Nothing Then
                    lColumn.IsHidden = True
                    lHiddenColumns.Add(lColumn)
                End If
                lColumn.Title = lHyperCubeDimensionq.FallbackTitle
                lColumn.DefinitionIndex = lColumns.Count
                lColumn.ValueFormat = GetValueFormat(lHyperCubeDimensionq)
                ' Only a representation of type "url" makes a hyperlink, and its urlPosition
                ' decides whether the cell text is the URL or the label.
                If lDimensionInfo.Def.Get(Of JObject)("representation") IsNot Nothing Then
                    Select Case lDimensionInfo.Def.Get(Of JObject)("representation").Value(Of String)("type")
                        Case "url"
                            Select Case lDimensionInfo.Def.Get(Of JObject)("representation").Value(Of String)("urlPosition")
                                Case "dimension"
                                    lColumn.HyperlinkType = HyperCubeColumnHyperlinkType.CellValueIsUrl
                                Case "attribute"
                                    lColumn.HyperlinkType = HyperCubeColumnHyperlinkType.CellValueIsLabel
                                Case Else
                                    Throw New Exception("The urlPosition '" & lDimensionInfo.Def.Get(Of JObject)("representation").Value(Of String)("urlPosition") & "' is not supported.")
                            End Select
                        Case Else
                            lColumn.HyperlinkType = HyperCubeColumnHyperlinkType.None
                    End Select
                Else
                    lColumn.HyperlinkType = HyperCubeColumnHyperlinkType.None
                End If
                ' Dimension expressions come from the definition and measure expressions from the
                ' layout's AttrExprInfo. The evaluator receives each expression's position in its
                ' own list.
                For lAttributeExpressionIndex As Integer = 0 To lDimensionInfo.AttributeExpressions.Count - 1
                    Options.ColumnAttributeExpressionEvaluator(lAttributeExpressionIndex, lDimensionInfo.AttributeExpressions(lAttributeExpressionIndex), lColumn)
                Next
                lColumns.Add(lColumn)
                lDimensionIndex += 1
            Next

            lMeasureIndex = 0
            For Each lHyperCubeMeasureq As Qlik.Sense.Client.Visualizations.HyperCubeMeasureq In HyperCube.MeasureInfo
                lColumn = New HyperCubeColumn()
                lColumn.Type = HyperCubeColumnType.Measure
                lColumn.SourceMeasure = lHyperCubeMeasureq
                ' Takes the measure definition at the same position as the layout entry.
                lColumn.SourceMeasureExpressionCode = HyperCubeDefinition.Measures(lMeasureIndex).Def.Def
                If lHyperCubeMeasureq.Error IsNot Nothing Then
                    lColumn.IsHidden = True
                    lHiddenColumns.Add(lColumn)
                End If
                lColumn.Title = lHyperCubeMeasureq.FallbackTitle
                lColumn.DefinitionIndex = lColumns.Count
                lColumn.ValueFormat = GetValueFormat(lHyperCubeMeasureq)
                lColumn.HyperlinkType = HyperCubeColumnHyperlinkType.None
                For lAttributeExpressionIndex As Integer = 0 To lHyperCubeMeasureq.AttrExprInfo.Count - 1
                    Options.ColumnAttributeExpressionEvaluator(lAttributeExpressionIndex, lHyperCubeMeasureq.AttrExprInfo(lAttributeExpressionIndex), lColumn)
                Next
                lColumns.Add(lColumn)
                lMeasureIndex += 1
            Next

            ' Starts from definition order; every data index listed in ColumnOrder is overwritten
            ' below.
            For lColumnDefinitionIndex As Integer = 0 To lColumns.Count - 1
                lColumns(lColumnDefinitionIndex).DataAndPresentationIndex = lColumnDefinitionIndex
            Next

            lOrderByPresentationIndex = 0
            ' ColumnOrder lists data indices in presentation order; for example, {2, 0, 1} gives
            ' column 2 position 0, column 0 position 1 and column 1 position 2.
            For Each lDataIndex As Integer In HyperCube.ColumnOrder
                lColumns(lDataIndex).DataAndPresentationIndex = lOrderByPresentationIndex
                lOrderByPresentationIndex += 1
            Next

            lDecrementOrderByPresentationIndex = 0
            ' lFirst stays True, so the first case matches hidden columns. Walking in presentation
            ' order, hidden columns get Integer.MinValue and each later visible column moves down
            ' by the number hidden before it. Example: positions 0 to 3 with position 1 hidden
            ' become 0, MinValue, 1, 2.
            For Each lSortableColumn As HyperCubeColumn In (From qColumn In lColumns Order By qColumn.DataAndPresentationIndex).ToList()
                Select Case lSortableColumn.IsHidden
                    Case lFirst
                        lDecrementOrderByPresentationIndex += 1
                        lSortableColumn.DataAndPresentationIndex = Integer.MinValue
                    Case Else
                        lSortableColumn.DataAndPresentationIndex -= lDecrementOrderByPresentationIndex
                End Select
            Next

            ' Columns ends up sorted by that position, with hidden columns first because
            ' Integer.MinValue sorts lowest.
            DirectCast(Columns, List(Of HyperCubeColumn)).AddRange((From qColumn In lColumns Order By qColumn.DataAndPresentationIndex))
        End Sub

        ''' <summary>
        ''' Linear search; returns Nothing when no visible column has that position.
        ''' </summary>
        Private Function GetColumnByDataAndPresentationIndex(pIndex As Integer) As HyperCubeColumn
            GetColumnByDataAndPresentationIndex = Nothing

            For Each lColumn As HyperCubeColumn In Columns
                If lColumn.DataAndPresentationIndex = pIndex Then
                    Return lColumn
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Applies a fixed look in several passes over all rows. The order matters: borders are set
        ''' before the header bottom border is overridden, and header alignment reads the data-cell
        ''' alignment set while reading rows.
        ''' </summary>
        Private Sub ApplyStyles(pTable As DataTable)
            Dim lBackgroundColor As Color = Color.FromArgb(242, 242, 242)
            Dim lBottomBorderColor As Color = Color.FromArgb(204, 204, 204)
            Dim lLeftAligned As Integer = 0
            Dim lRightAligned As Integer = 0

            For Each lRow As DataTableRow In pTable.Rows
                For lCellIndex As Integer = 0 To lRow.Cells.Count - 1
                    With lRow.Cells(lCellIndex).Style
                        .FontName.SetValue("QlikView Sans")
                        .FontSize.SetValue(10)
                        ' Colours already set by attribute expressions are kept. Other cells get
                        ' the hyperlink colour or the default header or body colour from Options.
                        If Not .TextColor.IsApplicable Then
                            Select Case lRow.Cells(lCellIndex).ValueType
                                Case DataTableCellValueType.Hyperlink
                                    .TextColor.SetValue(Color.FromArgb(96, 158, 192))
                                Case Else
                                    Select Case lRow.Cells(lCellIndex).Category
                                        Case DataTableCellCategory.TopHeader
                                            .TextColor.SetValue(Options.DefaultHeaderTextColor)
                                        Case DataTableCellCategory.Body
                                            .TextColor.SetValue(Options.DefaultBodyTextColor)
                                    End Select
                            End Select
                        End If
                        .TopPadding.SetValue(5)
                        .BottomPadding.SetValue(5)
                        .LeftPadding.SetValue(5)
                        .RightPadding.SetValue(5)
                        .VerticalContentAlignment.SetValue(VerticalContentAlignment.Top)
                    End With
                Next
            Next

            ' All four borders get a light colour; the header pass below replaces only the bottom
            ' border colour.
            For Each lRow As DataTableRow In pTable.Rows
                For Each lCell As DataTableCell In lRow.Cells
                    With lCell.Style
                        .TopBorderColor.SetValue(lBackgroundColor)
                        .TopBorderLineType.SetValue(LineType.SingleSolid)
                        .TopBorderWidth.SetValue(1)
                        .BottomBorderColor.SetValue(lBackgroundColor)
                        .BottomBorderLineType.SetValue(LineType.SingleSolid)
                        .BottomBorderWidth.SetValue(1)
                        .LeftBorderColor.SetValue(lBackgroundColor)
                        .LeftBorderLineType.SetValue(LineType.SingleSolid)
                        .LeftBorderWidth.SetValue(1)
                        .RightBorderColor.SetValue(lBackgroundColor)
                        .RightBorderLineType.SetValue(LineType.SingleSolid)
                        .RightBorderWidth.SetValue(1)
                    End With
                Next
            Next

            For Each lRow As DataTableRow In pTable.Rows
                For Each lCell As DataTableCell In lRow.Cells
                    If lCell.ValueType = DataTableCellValueType.Hyperlink Then
                        lCell.Style.FontUnderlined.SetValue(False)
                    End If
                Next
            Next

            For Each lRow As DataTableRow In pTable.Rows
                For Each lCell As DataTableCell In lRow.Cells
                    If lCell.Category = DataTableCellCategory.TopHeader Then
                        lCell.Style.BottomBorderColor.SetValue(lBottomBorderColor)
                    End If
                Next
            Next

            ' For each header cell, counts the alignment of Data cells in the same column across
            ' all rows, ignoring total cells. The header is left aligned only when at least one
            ' data cell is left aligned and no data cell has another alignment; otherwise it is
            ' right aligned, including when the column has no data cells.
            For Each lRow As DataTableRow In pTable.Rows
                For lColumnIndex As Integer = 0 To lRow.Cells.Count - 1
                    Select Case lRow.Cells(lColumnIndex).Type
                        Case DataTableCellType.DataTopHeader
                            lLeftAligned = 0
                            lRightAligned = 0
                            For Each lInnerRow As DataTableRow In pTable.Rows
                                ' Indexes every row by the header's column position, so each row
                                ' must have at least as many cells as the header row.
                                If lInnerRow.Cells(lColumnIndex).Type = DataTableCellType.Data Then
                                    Select Case lInnerRow.Cells(lColumnIndex).Style.HorizontalContentAlignment.Value
                                        Case HorizontalContentAlignment.Left
                                            lLeftAligned += 1
                                        Case Else
                                            lRightAligned += 1
                                    End Select
                                End If
                            Next
                            If lLeftAligned > 0 AndAlso lRightAligned = 0 Then
                                lRow.Cells(lColumnIndex).Style.HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Left)
                            Else
                                lRow.Cells(lColumnIndex).Style.HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Right)
                            End If
                    End Select
                Next
            Next

            For Each lRow As DataTableRow In pTable.Rows
                For Each lCell As DataTableCell In lRow.Cells
                    If lCell.Type = DataTableCellType.Total Then
                        lCell.Style.FontBold.SetValue(True)
                    End If
                Next
            Next

            For Each lRow As DataTableRow In pTable.Rows
                For Each lCell As DataTableCell In lRow.Cells
                    If lCell.Category = DataTableCellCategory.TopHeader Then
                        lCell.Style.FontBold.SetValue(True)
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Releases the hypercube and the pager after the base disposal.
        ''' </summary>
        Protected Overrides Sub PerformDispose()
            MyBase.PerformDispose()

            HyperCube.Dispose()
            HyperCubePager.Dispose()
        End Sub

        Private ReadOnly Property HyperCubeDefinition As HyperCubeDef
        Private ReadOnly Property HyperCubePager As HyperCubePager
        ''' <summary>
        ''' Exposed as a read-only sequence but backed by a List, which InitializeColumns fills once
        ''' through a cast during construction.
        ''' </summary>
        Friend ReadOnly Property Columns As IEnumerable(Of HyperCubeColumn) = New List(Of HyperCubeColumn)()
        Private ReadOnly Property Options As StraightHyperCubeProcessorOptions = Nothing
    End Class
End Namespace
