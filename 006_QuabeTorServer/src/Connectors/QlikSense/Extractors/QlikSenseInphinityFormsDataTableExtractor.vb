' Extracts an Inphinity Forms grid from a Qlik Sense single-object page into a DataTable by having
' the grid export its cells as JSON in the browser, instead of reading the rendered markup.
' Extract loads the object page with injected JavaScript that records each element registering a
' listener for the export event. The content extractor then calls ExtractExportedData, which
' dispatches that event on a recorded element inside the object's content element and polls a
' window state object until the export completes, fails or times out, retrying after failures. The
' collected JSON is stored in ExportedData and read by Extract once GetContent returns; Extract
' turns each row array into a table row and each cell object into a styled cell through GetCell
' and GetCellType.
Imports AngleSharp.Common
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Connectors.QlikSense.Web
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Web
Imports Newtonsoft.Json.Linq

Namespace Connectors.QlikSense.Extractors
    Friend Class QlikSenseInphinityFormsDataTableExtractor
        Inherits QlikSenseDataTableExtractor

        ''' <summary>
        ''' Taken from the app connector in the constructor and passed unchanged to every value
        ''' conversion in GetCell.
        ''' </summary>
        Private ReadOnly _NumberFormattingInfo As NumberFormattingInfo = Nothing
        ''' <summary>
        ''' Format strings per column index of the output row, filled by the value conversion so
        ''' that cells of one column can share guessed formats across rows.
        ''' </summary>
        Private ReadOnly _CachedFormatStringsByColumnIndex As Dictionary(Of Integer, List(Of String)) = New Dictionary(Of Integer, List(Of String))

        ''' <summary>
        ''' Defines how long the extraction of the exported data may take at most.
        ''' </summary>
        Private Shared ReadOnly Property ExportTimeout As TimeSpan = TimeSpan.FromMinutes(2)

        ''' <summary>
        ''' Defines how many times the exporting is initiated if a certain attempt fails.
        ''' </summary>
        Private Shared ReadOnly Property MaximumExportAttempts As Integer = 5

        ''' <summary>
        ''' Defines the time to wait before another attempt of exporting the data is made.
        ''' </summary>
        Private Shared ReadOnly Property ExportRetryDelay As TimeSpan = TimeSpan.FromSeconds(3)

        ''' <summary>
        ''' Defines the name of the JavaScript window variable holding the state of the export.
        ''' </summary>
        Private Shared ReadOnly Property ExportStateVariableName As String = "window.quabeTorInphinityFormsExport"

        ''' <summary>
        ''' Defines the suffix of the content element ID (i.e. "[object ID]_content").
        ''' </summary>
        Private Shared ReadOnly Property ContentElementIdSuffix As String = "_content"

        ''' <summary>
        ''' Defines the name of the JavaScript window array holding the root elements.
        ''' </summary>
        Private Shared ReadOnly Property RootElementsVariableName As String = "window.quabeTorInphinityFormsRootElements"

        ''' <summary>
        ''' Defines the name of the event that causes the data to be exported.
        ''' </summary>
        Private Shared ReadOnly Property ExportEventName As String = "inphinity:export-data"

        Private ReadOnly Property NumberFormattingInfo As NumberFormattingInfo
            Get
                Return _NumberFormattingInfo
            End Get
        End Property

        Private ReadOnly Property CachedFormatStringsByColumnIndex As Dictionary(Of Integer, List(Of String))
            Get
                Return _CachedFormatStringsByColumnIndex
            End Get
        End Property

        ''' <summary>
        ''' Contains the exported data.
        ''' </summary>
        Private Property ExportedData As String = String.Empty

        Friend Sub New(pAppConnector As QsAppConnector, pDatasourceObject As DatasourceObject, pVisualization As QsVisualization, pParameters As NamedValueCollection, pSettings As NamedValueCollection)
            MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pParameters, pSettings)

            ' Fetched once per extractor instance, so every Extract call on the same instance
            ' converts values with the same number formatting.
            _NumberFormattingInfo = pAppConnector.GetEffectiveNumberFormattingInfo()
        End Sub

        ''' <summary>
        ''' Works in two phases: GetContent drives the browser and, through the ExtractExportedData
        ''' callback, leaves the raw JSON in ExportedData; only after that call returns is the JSON
        ''' parsed into rows and cells.
        ''' </summary>
        Friend NotOverridable Overrides Function Extract() As Object
            Dim lDataTable As DataTable = Nothing
            Dim lDataTableRow As DataTableRow = Nothing
            Dim lExportData As JsonObject = Nothing

            ' Cleared on every run so format strings guessed during an earlier extraction cannot
            ' influence this one.
            CachedFormatStringsByColumnIndex.Clear()

            ' The injected script goes along with the page load so the addEventListener hook is in
            ' place when the grid registers its export listener; ExtractExportedData is handed
            ' over as the callback that performs the export inside the loaded page.
            AppConnector.WebBrowser.GetContent(New WebBrowserContentExtractionOptions(AppConnector.GetSingleObjectUrl(ObjectId),
                                                                                      1000,
                                                                                      1000,
                                                                                      0,
                                                                                      Decimal.One,
                                                                                      TimeSpan.FromMinutes(2),
                                                                                      String.Empty,
                                                                                      GetInjectedJavaScriptCode()),
                                               New QlikSenseWebBrowserContentExtractor(TimeSpan.FromSeconds(1),
                                                                                       False,
                                                                                       False,
                                                                                       AddressOf ExtractExportedData),
                                               Nothing)

            ' The exported data have the following format:
            ' {
            '    "cells": [
            '        [
            '            {
            '                "amount": 10
            '                "cellType": "string",
            '                "columnId": "IUe",
            '                "columnType": "builtin",
            '                "firstCol": true,
            '                "firstRow": false,
            '                "formattedValue": "Row header",
            '                "lastCol": false,
            '                "lastRow": true,
            '                "preferredWrap": true,
            '                "rowId": "RUe",
            '                "rowType": "aggr",
            '                "scope": "RUe",
            '                "scopeLabel": "Aggregation #4",
            '                "textAlign": "left",
            '                "value": "Row header",
            '                "width": 300,
            '                "wrapText": false
            '            },
            '            {
            '                "aggregatedColumn": true,
            '                "aggregatedRow": true,
            '                "amount": 10
            '                "cellType": "number",
            '                "columnId": "IUe",
            '                "columnType": "builtin",
            '                "firstCol": true,
            '                "firstRow": false,
            '                "formattedValue": "100.00",
            '                "isTotal": false,
            '                "lastCol": false,
            '                "lastRow": true,
            '                "preferredWrap": true,
            '                "rowId": "RUe",
            '                "rowType": "aggr",
            '                "scope": "RUe",
            '                "scopeLabel": "Aggregation #4",
            '                "textAlign": "right",
            '                "value": 100.0,
            '                "wrapText": false
            '            }
            '        ]
            '    ]
            '}

            lDataTable = New DataTable

            ' ExportedData holds the chunks pushed by the onSuccess callback joined into one
            ' string; a string result from the grid is kept as is, anything else was serialized
            ' with JSON.stringify.
            lExportData = JsonObject.FromJsonString(ExportedData)

            ' Each element of "cells" is one row array; the empty default means an export without
            ' a "cells" key yields a table with no rows and no columns.
            For Each lRowNode As JsonNode In lExportData.GetArray("cells", New JsonArray)
                lDataTableRow = New DataTableRow
                lDataTable.Rows.Add(lDataTableRow)

                ' Cells are appended in order, so a cell's column index equals the number of cells
                ' already in the row, filler cells included.
                For Each lCellNode As JsonNode In lRowNode.AsArray()
                    ' A null entry stands for an empty grid position; it becomes a filler cell
                    ' without value so later cells keep their positions, and it adds no column.
                    If lCellNode Is Nothing Then
                        lDataTableRow.Cells.Add(New DataTableCell)
                        lDataTableRow.Cells.Last.Value = Nothing
                        lDataTableRow.Cells.Last.ValueType = DataTableCellValueType.Raw
                        lDataTableRow.Cells.Last.Type = DataTableCellType.Filler
                    Else
                        ' Columns come only from the non-null cells of the first row, each using
                        ' its "width" (0 when absent) as a constant expression. Example: a first
                        ' row [null, {width:300}, {width:100}] yields two columns, 300 and 100,
                        ' while that row holds three cells.
                        If lDataTable.Rows.Count = 1 Then lDataTable.Columns.Add(New DataTableColumn(DataTableColumnWidthType.PercentageFromExpression,
                                                                                                 Persistency.Entities.Expression.FromConstant(lCellNode.GetInt32("width", 0))))
                        ' The index passed is the count before this cell is added, e.g. the third
                        ' cell of a row gets index 2.
                        lDataTableRow.Cells.Add(GetCell(CType(lCellNode, JsonObject), lDataTableRow.Cells.Count))
                    End If
                Next
            Next

            Return lDataTable
        End Function

        ''' <summary>
        ''' Called by the content extractor while the object page is loaded. It either stores the
        ''' export and returns True or throws, so failure is never reported through the return
        ''' value.
        ''' </summary>
        Private Function ExtractExportedData(pBrowserView As WebBrowserView) As Boolean
            Dim lExportData As String = String.Empty
            Dim lExportError As String = String.Empty
            Dim lExportStateJson As String = String.Empty
            ' The deadline is computed once before the first attempt, so ExportTimeout bounds all
            ' attempts together, retry delays included, rather than each attempt.
            Dim lTimeoutReachedAt As DateTime = DateTime.Now.Add(ExportTimeout)

            ' Up to MaximumExportAttempts requests are made, each followed by polling for its
            ' result.
            For lExportAttemptCount As Integer = 1 To MaximumExportAttempts
                ' Reset per attempt so data or an error message from a failed attempt never
                ' carries into the next one.
                lExportData = String.Empty
                lExportError = String.Empty

                ' Each request script replaces the window state object with a fresh one, so the
                ' polling below only sees the result of the current attempt.
                pBrowserView.ExecuteJavaScript(GetRequestExportJavaScriptCode(ObjectId & ContentElementIdSuffix))

                ' Polls every 100 ms until the state reports completion or the shared deadline
                ' passes; while no state object exists yet, the state script reports IsCompleted
                ' false and the loop keeps waiting.
                Do
                    ' Convert.ToString turns a null script result into an empty string, which
                    ' skips parsing for this round.
                    lExportStateJson = Convert.ToString(pBrowserView.ExecuteJavaScript(Of Object)(GetExportStateJavaScriptCode()))

                    If lExportStateJson <> String.Empty Then
                        With JObject.Parse(lExportStateJson)
                            ' Data and ErrorMessage are read on every poll, so at completion they
                            ' hold the final values; a null ErrorMessage becomes empty, which
                            ' counts as success.
                            lExportData = If(.Value(Of String)("Data"), String.Empty)
                            lExportError = If(.Value(Of String)("ErrorMessage"), String.Empty)

                            If .Value(Of Boolean)("IsCompleted") Then Exit Do
                        End With
                    End If

                    ' Reaching the deadline sets an error even if some data arrived, so the
                    ' exception below is thrown rather than partial data being stored.
                    If DateTime.Now > lTimeoutReachedAt Then
                        lExportError = "The export has not been completed within " & ExportTimeout.TotalSeconds.ToString(Globalization.CultureInfo.InvariantCulture) & " seconds."
                        Exit Do
                    End If

                    System.Threading.Thread.Sleep(100)
                Loop

                ' Stops on success or once the deadline has passed; otherwise waits
                ' ExportRetryDelay before the next attempt, except after the last one. Example:
                ' attempts that fail after 10 s each start at 0, 13, 26, 39 and 52 s, all within
                ' the 120 s deadline.
                If lExportError = String.Empty OrElse DateTime.Now > lTimeoutReachedAt Then
                    Exit For
                ElseIf lExportAttemptCount < MaximumExportAttempts Then
                    System.Threading.Thread.Sleep(ExportRetryDelay)
                End If
            Next

            ' Whatever error remains after the loop, from the last attempt or the timeout, aborts
            ' the extraction with the object ID in the message; data from a failed attempt is
            ' discarded.
            If lExportError <> String.Empty Then Throw New Exception("The data export of the Inphinity Forms object with ID '" & ObjectId & "' failed: " & lExportError)

            ' Stored only on success; Extract parses it after GetContent returns.
            Me.ExportedData = lExportData

            Return True
        End Function

        ''' <summary>
        ''' Builds one cell from an exported cell object. String cells pass their "value" as text;
        ''' number cells pass "formattedValue" as text and "value" as number; other cell types and
        ''' cells without "value" pass empty text and NaN. Styling is a fixed grid look plus
        ''' optional per-cell background and text colors.
        ''' </summary>
        Private Function GetCell(pCellObject As JsonObject, pColumnIndex As Integer) As DataTableCell
            Dim lCell As DataTableCell = Nothing
            Dim lTextValue As String = String.Empty
            Dim lNumericValue As Double = Double.MinValue
            Dim lConversionResult As QsAppConnector.ConversionResult = Nothing

            ' Guarantees a list exists for this column before it is handed to the conversion,
            ' which can add format strings to it for later rows.
            If Not Me.CachedFormatStringsByColumnIndex.ContainsKey(pColumnIndex) Then Me.CachedFormatStringsByColumnIndex.Add(pColumnIndex, New List(Of String))

            lTextValue = String.Empty
            lNumericValue = Double.NaN

            ' cellType is compared in lower case. Example:
            ' {"cellType":"number","value":100.0,"formattedValue":"100.00"} gives text "100.00"
            ' and number 100.
            If pCellObject.GetNode("value") IsNot Nothing Then
                If pCellObject.GetString("cellType", "").ToLower = "string" Then lTextValue = pCellObject.GetString("value", "")
                If pCellObject.GetString("cellType", "").ToLower = "number" Then
                    lTextValue = pCellObject.GetString("formattedValue", "")
                    lNumericValue = pCellObject.GetDouble("value", 0)
                End If
            End If

            ' The first argument is True only when the "value" key is absent; the column's format
            ' list and the inherited ConversionResultCache are shared across all cells of the
            ' extraction.
            lConversionResult = QsAppConnector.ConvertFromQlikSenseValue(pCellObject.GetNode("value") Is Nothing,
                                                                         lNumericValue,
                                                                         lTextValue,
                                                                         NumberFormattingInfo,
                                                                         Me.CachedFormatStringsByColumnIndex(pColumnIndex),
                                                                         ConversionResultCache)

            lCell = New DataTableCell
            lCell.Value = lConversionResult.Value
            lCell.ValueType = DataTableCellValueType.Raw
            lCell.Type = GetCellType(pCellObject)
            ' A format is set on the cell only when the conversion guessed one.
            If lConversionResult.GuessedFormatString <> String.Empty Then lCell.Style.Format.SetValue(lConversionResult.GuessedFormatString)

            ' Looked up with the same index as the format cache; the JSON of this value provider,
            ' not that of the cell, decides the alignment below.
            Dim lColumn As QsValueProvider = Visualization.HyperCube.OrderedValueProviders.GetItemByIndex(pColumnIndex)

            ' For Inphinity Forms grids, font size and text color are not contained in the JSON object, but are equal for each cell.
            ' Thus, they are set manually here.
            lCell.Style.FontSize.SetValue(11)
            lCell.Style.TextColor.SetValue(QsAppConnector.ConvertToColor("#595959"))

            ' For Inphinity Forms grids, padding and borders are not contained in the JSON object, but are equal for each cell.
            ' Thus, they are set manually here.
            lCell.Style.BottomPadding.SetValue(6)
            lCell.Style.TopPadding.SetValue(7)
            lCell.Style.LeftPadding.SetValue(14)
            lCell.Style.RightPadding.SetValue(14)
            lCell.Style.LeftBorderLineType.SetValue(LineType.SingleSolid)
            lCell.Style.LeftBorderColor.SetValue(QsAppConnector.ConvertToColor("#E6E6E6"))
            lCell.Style.LeftBorderWidth.SetValue(1)
            lCell.Style.RightBorderLineType.SetValue(LineType.SingleSolid)
            lCell.Style.RightBorderColor.SetValue(QsAppConnector.ConvertToColor("#E6E6E6"))
            lCell.Style.RightBorderWidth.SetValue(1)
            lCell.Style.TopBorderLineType.SetValue(LineType.SingleSolid)
            lCell.Style.TopBorderColor.SetValue(QsAppConnector.ConvertToColor("#E6E6E6"))
            lCell.Style.TopBorderWidth.SetValue(1)
            lCell.Style.BottomBorderLineType.SetValue(LineType.SingleSolid)
            lCell.Style.BottomBorderColor.SetValue(QsAppConnector.ConvertToColor("#E6E6E6"))
            lCell.Style.BottomBorderWidth.SetValue(1)

            ' A missing "textAlign" defaults to left; any value other than the three listed leaves
            ' the alignment unset.
            Select Case lColumn.JsonObject.GetString("textAlign", "left").ToLower()
                Case "left"
                    lCell.Style.HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Left)
                Case "center"
                    lCell.Style.HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Centered)
                Case "right"
                    lCell.Style.HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Right)
            End Select

            ' The solid pattern is set together with the color so the background color is actually
            ' shown.
            If pCellObject.HasProperty("backgroundColor") Then
                lCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
                lCell.Style.BackgroundColor.SetValue(QsAppConnector.ConvertToColor(pCellObject.GetString("backgroundColor", "")))
            End If

            ' Applied after the fixed default color, so a per-cell text color overrides it.
            If pCellObject.HasProperty("textColor") Then lCell.Style.TextColor.SetValue(QsAppConnector.ConvertToColor(pCellObject.GetString("textColor", "")))

            Return lCell
        End Function

        ''' <summary>
        ''' Only body cells aggregated by row but not by column become Total; every other
        ''' combination, such as the "aggr" rows of the sample or column aggregates, is Data.
        ''' rowType is compared case-sensitively.
        ''' </summary>
        Private Function GetCellType(pCellObject As JsonObject) As DataTableCellType
            If (pCellObject.GetString("rowType", "") = "body" AndAlso Not pCellObject.GetBoolean("aggregatedRow", False) AndAlso Not pCellObject.GetBoolean("aggregatedColumn", False)) Then
                Return DataTableCellType.Data
            ElseIf (pCellObject.GetString("rowType", "") = "body" AndAlso pCellObject.GetBoolean("aggregatedRow", False) AndAlso Not pCellObject.GetBoolean("aggregatedColumn", False)) Then
                Return DataTableCellType.Total
            Else
                Return DataTableCellType.Data
            End If
        End Function

        ''' <summary>
        ''' Sets the printing flag and wraps EventTarget.prototype.addEventListener so that any
        ''' object registering a listener for the export event is recorded once in the root elements
        ''' array. The early return keeps a repeated injection from wrapping the method twice; the
        ''' original method is always called afterwards, and errors in the bookkeeping are swallowed
        ''' so registration itself is never disturbed.
        ''' </summary>
        Private Shared Function GetInjectedJavaScriptCode() As String
            Return "window.quabeTorPrinting = true;
                    (function () {
                        if (" & RootElementsVariableName & ") return;
                        " & RootElementsVariableName & " = [];
                        var lAddEventListener = EventTarget.prototype.addEventListener;
                        EventTarget.prototype.addEventListener = function (pType, pListener, pOptions) {
                            try {
                                if (pType === '" & ExportEventName & "' &&
                                    " & RootElementsVariableName & ".indexOf(this) < 0) {
                                    " & RootElementsVariableName & ".push(this);
                                }
                            } catch (tError) { }
                            return lAddEventListener.call(this, pType, pListener, pOptions);
                        };
                    })();"
        End Function

        ''' <summary>
        ''' Candidates are recorded objects that are connected element nodes inside the content
        ''' element; the one registered last is used. Lookup failures mark the state completed with
        ''' an error at once, so the polling loop ends immediately and the retry logic applies.
        ''' Error descriptions include the stack, with whitespace collapsed and cut to 1500
        ''' characters.
        ''' </summary>
        Private Shared Function GetRequestExportJavaScriptCode(pContentElementId As String) As String
            ' Locates the root element below the content element and dispatches the "inphinity:export-data" event.
            ' The root element is represented by any element that was registered to listen for the "inphinity:export-data" event.
            ' This approach is the most reliable, as it does not rely on the knowledge of any implementation details of the element.
            ' The export happens asynchronously. Thus, the result (success / failure / progress) is transmitted back to this code
            ' via callback functions.
            ' - The callback function "onSuccess" is invoked when the export finished successfully, providing the exported data.
            ' - The callback function "onError" is invoked when the export fails, providing the thrown exception.
            Return "(function () {
                         var lState = { Data: [], ErrorMessage: null, IsCompleted: false };
                         " & ExportStateVariableName & " = lState;

                         var lContentElement = document.getElementById('" & pContentElementId & "');
                         if (!lContentElement) {
                             lState.ErrorMessage = 'The content element with the ID " & pContentElementId & " could not be found.';
                             lState.IsCompleted = true;
                             return;
                         }

                         var lCandidates = (" & RootElementsVariableName & " || []).filter(function (pElement) {
                             return pElement.nodeType === 1 && pElement.isConnected && lContentElement.contains(pElement);
                         });
                         if (lCandidates.length === 0) {
                             lState.ErrorMessage = 'No element below the content element with the ID " & pContentElementId & " has registered a listener for the event " & ExportEventName & ".';
                             lState.IsCompleted = true;
                             return;
                         }
                         var lRootElement = lCandidates[lCandidates.length - 1];

                         var lDescribeError = function (pError, pSource) {
                             var lMessage = (pError && pError.message) ? pError.message : String(pError);
                             if (pError && pError.stack) lMessage += ' | ' + String(pError.stack).replace(/\s+/g, ' ').substring(0, 1500);
                             return '[' + pSource + '] ' + lMessage;
                         };

                         try {
                             lRootElement.dispatchEvent(new CustomEvent('" & ExportEventName & "', {
                                 detail: {
                                     onSuccess: function (pData) {
                                         try {
                                             lState.Data.push(typeof pData === 'string' ? pData : JSON.stringify(pData));
                                         } catch (tError) {
                                             lState.ErrorMessage = lDescribeError(tError, 'onSuccess');
                                         }
                                         lState.IsCompleted = true;
                                     },
                                     onError: function (pError) {
                                         lState.ErrorMessage = lDescribeError(pError, 'onError');
                                         lState.IsCompleted = true;
                                     },
                                     onProgress: function (pProgress) { }
                                 }
                             }));
                         } catch (tError) {
                             lState.ErrorMessage = lDescribeError(tError, 'dispatchEvent');
                             lState.IsCompleted = true;
                         }
                     })();"
        End Function

        ''' <summary>
        ''' Returns the state as a JSON string; before any request it reports an incomplete state,
        ''' and the data chunks are joined so the caller always reads "Data" as one string.
        ''' </summary>
        Private Shared Function GetExportStateJavaScriptCode() As String
            Return "(function () {
                         var lState = " & ExportStateVariableName & ";
                         if (!lState) return JSON.stringify({ Data: '', ErrorMessage: null, IsCompleted: false });
                         return JSON.stringify({ Data: lState.Data.join(''), ErrorMessage: lState.ErrorMessage, IsCompleted: lState.IsCompleted });
                     })();"
        End Function

    End Class

End Namespace
