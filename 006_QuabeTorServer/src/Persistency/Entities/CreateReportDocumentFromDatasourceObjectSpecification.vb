' Turns one datasource object into a one-element report and renders it as a PDF, Word, Excel,
' PowerPoint or HTML document. PerformReportDocumentCreation calls BuildReport, which picks a
' format-specific builder by FileType. Each builder takes its element from BuildReportElement (a
' table when ExportAsTable is set, otherwise a chart), writes a template holding that element's
' placeholder phrase, and adds the element to the report. The entity properties are checked first
' by CollectValidationMessages and then steer the build: PageSize and PageOrientation size the
' page-based output, while IndentRows and IncludeTotals shape tables. The shared helpers only
' report which file types and export modes a datasource object or file type allows; they build
' nothing.
Imports System.Drawing
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Web
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Rendering.GdiPlus
Imports QuabeTor.Server.Localization

Namespace Persistency.Entities
    ''' <summary>
    ''' Report-creation specification for exporting a single datasource object. The base class
    ''' supplies FileType and CustomPreparationActions and calls the overridden validation, caption,
    ''' workspace and creation members.
    ''' </summary>
    Friend Class CreateReportDocumentFromDatasourceObjectSpecification : Inherits CreateReportDocumentSpecification


#Region "Enclosed types"

        ''' <summary>
        ''' Immutable answer to which file types and export modes a datasource object allows. It is
        ''' filled only by the shared GetCompatibilityInformation overload that takes a
        ''' DatasourceObjectReference. The initializers (an empty array and False) are what an
        ''' instance holds before its constructor assigns the arguments.
        ''' </summary>
        Friend Class DatasourceObjectCompatibilityInformation
            Friend ReadOnly Property CompatibleFileTypes As FileType() = {}
            Friend ReadOnly Property SupportsExportAsTable As Boolean = False
            Friend ReadOnly Property SupportsExportAsGraphic As Boolean = False

            Friend Sub New(pCompatibleFileTypes As FileType(), pSupportsExportAsTable As Boolean, pSupportsExportAsGraphic As Boolean)
                _CompatibleFileTypes = pCompatibleFileTypes
                _SupportsExportAsTable = pSupportsExportAsTable
                _SupportsExportAsGraphic = pSupportsExportAsGraphic
            End Sub

        End Class

        ''' <summary>
        ''' Immutable answer to which export modes and page layout a file type allows, produced by
        ''' the GetCompatibilityInformation overload that takes a FileType.
        ''' </summary>
        Friend Class FileTypeCompatibilityInformation
            Friend ReadOnly Property SupportsExportAsTable As Boolean = False
            Friend ReadOnly Property SupportsExportAsGraphic As Boolean = False
            Friend ReadOnly Property SupportsPageLayout As Boolean = False

            Friend Sub New(pSupportsExportAsTable As Boolean, pSupportsExportAsGraphic As Boolean, pSupportsPageLayout As Boolean)
                _SupportsExportAsTable = pSupportsExportAsTable
                _SupportsExportAsGraphic = pSupportsExportAsGraphic
                _SupportsPageLayout = pSupportsPageLayout
            End Sub

        End Class

#End Region

#Region "Instance Properties"

        ''' <summary>
        ''' Object to export. Validation requires it, and the caption, workspace, log parameters and
        ''' element building all dereference it and its Datasource.
        ''' </summary>
        <EntityProperty()>
        Friend Property DatasourceObject As DatasourceObjectReference = Nothing

        ''' <summary>
        ''' Chooses the element kind in BuildReportElement: True asks for a table, False for a
        ''' chart. Neither path falls back to the other; an unsupported kind throws.
        ''' </summary>
        <EntityProperty()>
        Friend Property ExportAsTable As Boolean = False

        ''' <summary>
        ''' Applied to the pivot settings only when the object type supports indented-rows pivoting;
        ''' otherwise rows are never indented and left dimensions are merged instead.
        ''' </summary>
        <EntityProperty()>
        Friend Property IndentRows As Boolean = True

        ''' <summary>
        ''' Copied unchanged into the table element; a chart export ignores it.
        ''' </summary>
        <EntityProperty()>
        Friend Property IncludeTotals As Boolean = True

        ''' <summary>
        ''' Page dimensions and margins. Validation requires it only where it is read: PDF and Word
        ''' always, and HTML only for chart exports.
        ''' </summary>
        <EntityProperty()>
        Friend Property PageSize As GlobalPageSize = Nothing

        ''' <summary>
        ''' Portrait uses the available content width and height as they are; Landscape swaps them
        ''' when sizing chart pictures and CSS boxes.
        ''' </summary>
        <EntityProperty()>
        Friend Property PageOrientation As PageOrientation = PageOrientation.Portrait

        ''' <summary>
        ''' Required title expression. It is assigned as the report's DocumentTitle, and HTML
        ''' exports also place it in the page title through a separate element.
        ''' </summary>
        <EntityProperty()>
        Friend Property ReportDocumentTitle As Expression = Nothing

#End Region

#Region "Instance Methods"

        ''' <summary>
        ''' Adds one message per missing required property, so a caller sees all the gaps at once
        ''' instead of stopping at the first.
        ''' </summary>
        Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)

            MyBase.CollectValidationMessages(pResult)

            ' The checks run after the base checks. Each empty property adds its own message.
            If ReportDocumentTitle Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(ReportDocumentTitle)))
            If DatasourceObject Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(DatasourceObject)))
            ' Example: Excel or PowerPoint never needs PageSize. HTML with ExportAsTable True
            ' passes without it, because BuildHtmlReport reads PageSize only for charts. HTML with
            ' a chart, PDF or Word without PageSize gets a message.
            If PageSize Is Nothing AndAlso (FileType = FileType.AdobePdfDocument OrElse FileType = FileType.MicrosoftWordDocument OrElse (FileType = FileType.HtmlDocument AndAlso Not ExportAsTable)) Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(PageSize)))

        End Sub

        ''' <summary>
        ''' Fills the localized action phrase with the document name, the object's title and its
        ''' datasource name, in that order. DatasourceObject must be set.
        ''' </summary>
        Friend Overrides Function GetFormattedActionCaption(pReportDocumentName As String) As LocalizableString

            Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType, NameOf(Action)), {pReportDocumentName, DatasourceObject.GetDatasourceObjectTitle, DatasourceObject.Datasource.Name})

        End Function

        ''' <summary>
        ''' The workspace comes from the exported object's datasource. BuildReport assigns it to the
        ''' report it builds.
        ''' </summary>
        Friend Overrides Function GetWorkspace() As Workspace

            Return DatasourceObject.Datasource.Workspace

        End Function

        ''' <summary>
        ''' Builds a fresh report on every call and renders it in the requested FileType, passing
        ''' the base class's custom preparation actions through.
        ''' </summary>
        Protected Overrides Function PerformReportDocumentCreation() As Report.ReportDocumentCreationResult

            Dim lReportDocumentCreationResult As Report.ReportDocumentCreationResult = Nothing

            lReportDocumentCreationResult = BuildReport().CreateReportDocument(FileType, {}, CustomPreparationActions.ToArray)
            ' Only a successful result has a document to tag. Other results are returned
            ' untouched, without an origin.
            If lReportDocumentCreationResult.Type = Report.ReportDocumentCreationResultType.Success Then
                lReportDocumentCreationResult.ReportDocument.SetOriginDatasourceObject(DatasourceObject)
            End If

            Return lReportDocumentCreationResult

        End Function

        ''' <summary>
        ''' Dispatches on FileType. PDF deliberately reuses the Word builder, so PDF output is laid
        ''' out as a Word template and converted by CreateReportDocument.
        ''' </summary>
        Private Function BuildReport() As Report

            Dim lReport As Report = Nothing

            Select Case FileType
                Case FileType.AdobePdfDocument, FileType.MicrosoftWordDocument
                    lReport = BuildMicrosoftWordReport()
                Case FileType.MicrosoftExcelWorkbook
                    lReport = BuildMicrosoftExcelReport()
                Case FileType.MicrosoftPowerPointPresentation
                    lReport = BuildMicrosoftPowerPointReport()
                Case FileType.HtmlDocument
                    lReport = BuildHtmlReport()
            End Select

            ' Any FileType outside the four cases leaves lReport empty, so export is refused here
            ' before any property is copied.
            If lReport Is Nothing Then Throw New Exception("The file type '" & FileType.ToString() & "' cannot be used for the extraction of a datasource object.")

            lReport.Name = "Datasource Object Export"
            lReport.DocumentTitle = ReportDocumentTitle
            lReport.Workspace = GetWorkspace()

            ' Each built report takes the server's current default expiry settings for library
            ' documents rather than per-entity values.
            With ServerConfiguration.Read
                lReport.ActivateTimeBasedLibraryReportDocumentExpiration = .ActivateDefaultTimeBasedLibraryReportDocumentExpiration
                lReport.MaximumLibraryReportDocumentAge = .DefaultMaximumLibraryReportDocumentAge
            End With

            Return lReport

        End Function

        ''' <summary>
        ''' Excel accepts only tables: the template is a new workbook whose first worksheet carries
        ''' the element's placeholder phrase in its top-left cell.
        ''' </summary>
        Private Function BuildMicrosoftExcelReport() As MicrosoftExcelReport

            Dim lMsWorkbook As MicrosoftExcelWorkbook = Nothing
            Dim lReportElement As VisualizationReportElement = Nothing
            Dim lReport As New MicrosoftExcelReport

            lReportElement = BuildReportElement()
            lReportElement.ExclusionSettings = New MicrosoftExcelReportVisualizationReportElementExclusionSettings()

            lMsWorkbook = New MicrosoftExcelWorkbook()
            ' The comparison is on the exact runtime type, so a chart element (ExportAsTable
            ' False) reaches the Else branch and throws.
            If lReportElement.GetType Is GetType(TableReportElement) Then
                lReportElement.CastAs(Of TableReportElement).ExportSettings = New MicrosoftExcelDataTableExportSettings
                ' Cell (0, 0) of worksheet index 0 receives the phrase built from the element's
                ' Code. The same element is added to Elements below, so the template and the
                ' element share that Code.
                lMsWorkbook.SetContainerContent(New MicrosoftExcelWorkbook.WorkbookCellReference(lMsWorkbook.GetWorksheetId(0), 0, 0), TemplateBasedReport.GetVisualizationReportElementPhrase(lReportElement.Code))
            Else
                Throw New Exception("Report elements of type '" & lReportElement.GetType.Name & "' cannot be used in datasource object exports to Microsoft Excel.")
            End If

            With lReport
                .Templates.Add(New ReportTemplate())
                With .Templates.Last
                    ' The in-memory workbook is serialized into the template's content; the
                    ' workbook object itself is not kept.
                    .Content = lMsWorkbook.GetContent(FileType.MicrosoftExcelWorkbook)
                    .Name = "Template"
                End With
                .Elements.Add(lReportElement)
            End With
            Return lReport

        End Function

        ''' <summary>
        ''' A chart becomes a picture shape and a table becomes a text shape holding the placeholder
        ''' phrase, both placed on the presentation's first slide.
        ''' </summary>
        Private Function BuildMicrosoftPowerPointReport() As MicrosoftPowerPointReport

            Dim lMsPresentation As MicrosoftPowerPointPresentation = Nothing
            Dim lReportElement As VisualizationReportElement = Nothing
            ' Placeholder bitmap used only for charts. It is replaced below by the image that
            ' EncodeImageData returns for the element's phrase.
            Dim lTemplateImage As Image = My.Resources.BaseResources.Image_512_ChartReportElementPlaceholder
            Dim lReport As New MicrosoftPowerPointReport

            lReportElement = BuildReportElement()
            lReportElement.ExclusionSettings = New MicrosoftPowerPointReportVisualizationReportElementExclusionSettings

            lMsPresentation = New MicrosoftPowerPointPresentation()
            ' Cases match the exact runtime type. BuildReportElement only returns
            ' ChartReportElement or TableReportElement instances, so one of the two branches runs.
            Select Case lReportElement.GetType()
                Case GetType(ChartReportElement)
                    lTemplateImage = GdiPlusRenderer.EncodeImageData(lTemplateImage, TemplateBasedReport.GetVisualizationReportElementPhrase(lReportElement.Code))
                    lMsPresentation.AddPictureShape(lTemplateImage, lMsPresentation.GetSlideId(0), 1)
                Case GetType(TableReportElement)
                    lReportElement.CastAs(Of TableReportElement)().ExportSettings = New MicrosoftPowerPointDataTableExportSettings
                    lMsPresentation.AddTextShape(TemplateBasedReport.GetVisualizationReportElementPhrase(lReportElement.Code), lMsPresentation.GetSlideId(0), 1)
            End Select

            With lReport
                .Templates.Add(New ReportTemplate())
                With .Templates.Last
                    .Content = lMsPresentation.GetContent(FileType.MicrosoftPowerPointPresentation)
                    .Name = "Template"
                End With
                .Elements.Add(lReportElement)
            End With
            Return lReport

        End Function

        ''' <summary>
        ''' Used for both Word and PDF. It reads PageSize without a null check, which the validation
        ''' rule for these two file types covers.
        ''' </summary>
        Private Function BuildMicrosoftWordReport() As MicrosoftWordReport

            Dim lMsDocument As MicrosoftWordDocument = Nothing
            Dim lReportElement As VisualizationReportElement = Nothing
            Dim lTemplateImage As Image = My.Resources.BaseResources.Image_512_ChartReportElementPlaceholder
            Dim lReport As New MicrosoftWordReport

            lReportElement = BuildReportElement()
            lReportElement.ExclusionSettings = New MicrosoftWordReportVisualizationReportElementExclusionSettings

            ' Page dimensions, the four margins and the orientation come from PageSize and
            ' PageOrientation, so the template page matches the requested layout.
            lMsDocument = New MicrosoftWordDocument(PageSize.Size.Width, PageSize.Size.Height, _
                                                    PageSize.Size.MarginTop, PageSize.Size.MarginBottom, PageSize.Size.MarginLeft, PageSize.Size.MarginRight, _
                                                    PageOrientation)
            Select Case lReportElement.GetType()
                Case GetType(ChartReportElement)
                    lTemplateImage = GdiPlusRenderer.EncodeImageData(lTemplateImage, TemplateBasedReport.GetVisualizationReportElementPhrase(lReportElement.Code))
                    ' The picture fills the available content area scaled by ten and rounded by
                    ' CInt. Example: an available width of 17.5 and height of 24.7 give 175 by 247
                    ' in portrait, and 247 by 175 in landscape.
                    Select Case PageOrientation
                        Case PageOrientation.Portrait : lMsDocument.AppendPicture(lTemplateImage, CInt(PageSize.Size.GetAvailableContentWidth() * 10), CInt(PageSize.Size.GetAvailableContentHeight() * 10))
                        Case PageOrientation.Landscape : lMsDocument.AppendPicture(lTemplateImage, CInt(PageSize.Size.GetAvailableContentHeight() * 10), CInt(PageSize.Size.GetAvailableContentWidth() * 10))
                    End Select
                Case GetType(TableReportElement)
                    With lReportElement.CastAs(Of TableReportElement)()
                        .ExportSettings = New MicrosoftWordDataTableExportSettings
                        ' Header rows are repeated after each page break so a table that spans
                        ' several pages keeps its column titles. Only the Word export settings set
                        ' this.
                        .ExportSettings.CastAs(Of MicrosoftWordDataTableExportSettings)().RepeatHeaderRowsOnPageBreak = True
                        ' The table placeholder is appended as centered text; the chart branch
                        ' appends a sized picture instead.
                        lMsDocument.AppendText(TemplateBasedReport.GetVisualizationReportElementPhrase(lReportElement.Code), HorizontalContentAlignment.Centered)
                    End With
            End Select

            With lReport
                .Templates.Add(New ReportTemplate())
                With .Templates.Last
                    .Content = lMsDocument.GetContent(FileType.MicrosoftWordDocument)
                    .Name = "Template"
                End With
                .Elements.Add(lReportElement)
            End With
            Return lReport

        End Function

        ''' <summary>
        ''' Builds the HTML template by string concatenation. A title element fills the page title,
        ''' and the body holds either a sized placeholder image for a chart or the raw placeholder
        ''' phrase for a table.
        ''' </summary>
        Private Function BuildHtmlReport() As HtmlReport

            Dim lHtmlDocument As HtmlDocument = Nothing
            Dim lHtmlCode As String = String.Empty
            Dim lReportElement As VisualizationReportElement = Nothing
            Dim lTitleElement As ExpressionReportElement = Nothing
            Dim lTemplateImage As Image = My.Resources.BaseResources.Image_512_ChartReportElementPlaceholder
            Dim lCssStyle As String = String.Empty
            Dim lReport As New HtmlReport

            lReportElement = BuildReportElement()
            lReportElement.ExclusionSettings = New HtmlReportVisualizationReportElementExclusionSettings

            ' Second report element, coded expTitle. It lets the title expression be evaluated
            ' into the head's title tag through its placeholder phrase.
            lTitleElement = New ExpressionReportElement
            With lTitleElement
                .Code = "expTitle"
                .Name = "Title"
                .Content = ReportDocumentTitle
                .ExclusionSettings = New HtmlReportVisualizationReportElementExclusionSettings
            End With

            lHtmlCode = String.Empty
            ' The title placeholder sits inside the title tag, so whatever the title element
            ' yields becomes the browser page title.
            lHtmlCode &= "<html>
                             <head>
                                 <title>" & TemplateBasedReport.GetVisualizationReportElementPhrase(lTitleElement.Code) & "</title>
                             </head>
                             <body>"
            ' PageSize is read only in the chart branch, which is why validation demands it for
            ' HTML only when ExportAsTable is False.
            Select Case lReportElement.GetType()
                Case GetType(ChartReportElement)
                    Select Case PageOrientation
                        ' The box size comes straight from the available content size in
                        ' centimeters, with width and height swapped for Landscape. Each
                        ' ToCssDeclaration result is concatenated into one style attribute.
                        Case PageOrientation.Portrait : lCssStyle = CssStyleWidthProperty.FromCentimeters(CDbl(PageSize.Size.GetAvailableContentWidth())).ToCssDeclaration() & CssStyleHeightProperty.FromCentimeters(CDbl(PageSize.Size.GetAvailableContentHeight())).ToCssDeclaration()
                        Case PageOrientation.Landscape : lCssStyle = CssStyleWidthProperty.FromCentimeters(CDbl(PageSize.Size.GetAvailableContentHeight())).ToCssDeclaration() & CssStyleHeightProperty.FromCentimeters(CDbl(PageSize.Size.GetAvailableContentWidth())).ToCssDeclaration()
                    End Select
                    ' The encoded placeholder image is embedded inline as a base64 data source, so
                    ' the template needs no separate image file.
                    lHtmlCode &= "<img src='" & HtmlSupporter.ConvertToBase64ImageSource(GdiPlusRenderer.EncodeImageData(lTemplateImage, TemplateBasedReport.GetVisualizationReportElementPhrase(lReportElement.Code))) & "' style='" & lCssStyle & "' />"
                Case GetType(TableReportElement)
                    ' For tables, the placeholder phrase goes directly into the body with no
                    ' wrapping markup.
                    lHtmlCode &= TemplateBasedReport.GetVisualizationReportElementPhrase(lReportElement.Code)
            End Select
            lHtmlCode &= "   </body>
                          </html>"

            lHtmlDocument = HtmlDocument.FromHtmlCode(lHtmlCode)
            With lReport
                .Templates.Add(New ReportTemplate())
                With .Templates.Last
                    ' Content is produced with Portrait regardless of PageOrientation; orientation
                    ' has already been applied through the swapped CSS width and height.
                    .Content = lHtmlDocument.GetContent(FileType.HtmlDocument, Nothing, PageOrientation.Portrait)
                    .Name = "Template"
                End With
                .Elements.Add(lReportElement)
                ' The title element is registered next to the visualization element so its
                ' placeholder in the head has a matching element.
                .Elements.Add(lTitleElement)
            End With
            Return lReport

        End Function

        ''' <summary>
        ''' Loads the real object behind the reference and builds either a table or a chart element
        ''' bound to that reference. The object's ObjectId becomes the element's Code, and so the
        ''' template's placeholder.
        ''' </summary>
        Private Function BuildReportElement() As VisualizationReportElement

            Dim lDatasourceObject As DatasourceObject = Nothing

            lDatasourceObject = DatasourceObject.GetDatasourceObject(True)
            ' Support is decided by the element type names the object type lists, checked as the
            ' literal class names.
            If ExportAsTable Then
                'Try to export as table
                If lDatasourceObject.Type.VisualizationReportElementTypeNames.Contains("TableReportElement") Then
                    Dim lTableReportElement As New TableReportElement()
                    With lTableReportElement
                        .Code = lDatasourceObject.ObjectId
                        .Name = lDatasourceObject.Name
                        .IncludeHeader = True
                        .IncludeTotals = IncludeTotals
                        ' Row heights and column widths are kept as the source provides them only
                        ' when the object type declares it provides them; otherwise they are left
                        ' Automatic.
                        If lDatasourceObject.Type.SupportsFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesRowHeights) Then
                            .RowHeightType = TableReportElement.TableReportElementRowHeightType.KeepOriginal
                        Else
                            .RowHeightType = TableReportElement.TableReportElementRowHeightType.Automatic
                        End If
                        If lDatasourceObject.Type.SupportsFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths) Then
                            .ColumnWidthType = TableReportElement.TableReportElementColumnWidthType.KeepOriginal
                        Else
                            .ColumnWidthType = TableReportElement.TableReportElementColumnWidthType.Automatic
                        End If
                        ' Pivot settings are created only for object types that accept them;
                        ' otherwise PivotSettings is not set here.
                        If lDatasourceObject.Type.SupportsFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings) Then
                            .PivotSettings = New DataTablePivotSettings
                            .PivotSettings.MergeTopDimensions = True
                            .PivotSettings.MergedTopDimensionHorizontalAlignment = HorizontalContentAlignment.Centered
                            ' Example: with indented pivoting supported and IndentRows True, rows
                            ' are indented and left dimensions stay unmerged. With IndentRows
                            ' False, or without that support, IndentRows is False and the
                            ' following block merges left dimensions, aligned to the top.
                            If lDatasourceObject.Type.SupportsFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting) Then
                                .PivotSettings.IndentRows = IndentRows
                                .PivotSettings.MergeLeftDimensions = False
                            Else
                                .PivotSettings.IndentRows = False
                            End If
                            If Not .PivotSettings.IndentRows Then
                                .PivotSettings.MergeLeftDimensions = True
                                .PivotSettings.MergedLeftDimensionVerticalAlignment = VerticalContentAlignment.Top
                            End If
                        End If
                        ' The element holds the reference, not the loaded object. CellSettings
                        ' starts from the default fallback settings.
                        .DatasourceObject = DatasourceObject
                        .CellSettings.Add(TableReportElementDataTableCellSettings.FromDefaultFallbackSettings)
                    End With
                    Return lTableReportElement
                Else
                    Throw New Exception("The object '" & DatasourceObject.GetDatasourceObjectTitle() & "' of datasource '" & DatasourceObject.Datasource.Name & "' cannot be exported as table.")
                End If
            Else
                ' A chart is used whenever ExportAsTable is False. It is rendered at UltraHigh
                ' quality with scale factor 1.
                If lDatasourceObject.Type.VisualizationReportElementTypeNames.Contains("ChartReportElement") Then
                    'Try to export as graphic
                    Return New ChartReportElement With {
                                                       .Code = lDatasourceObject.ObjectId,
                                                       .Name = lDatasourceObject.Name,
                                                       .Quality = GraphicQuality.UltraHigh,
                                                       .DatasourceObject = DatasourceObject,
                                                       .ScaleFactor = 1
                                                       }
                Else
                    Throw New Exception("The object '" & DatasourceObject.ObjectId & "' of datasource '" & DatasourceObject.Datasource.Name & "' cannot be exported.")
                End If
            End If

        End Function

        ''' <summary>
        ''' Answers, without building a report, which file types and modes fit an object. A missing
        ''' reference or an object that cannot be loaded yields no file types and neither mode.
        ''' </summary>
        Friend Shared Function GetCompatibilityInformation(pDatasourceObject As DatasourceObjectReference) As DatasourceObjectCompatibilityInformation

            Dim lDatasourceObject As DatasourceObject = Nothing
            Dim lCompatibleFileTypes As New List(Of FileType)
            Dim lSupportsExportAsTable As Boolean = False
            Dim lSupportsExportAsGraphic As Boolean = False

            If pDatasourceObject Is Nothing Then Return New DatasourceObjectCompatibilityInformation({}, False, False)
            lDatasourceObject = pDatasourceObject.GetDatasourceObject(False)
            If lDatasourceObject Is Nothing Then Return New DatasourceObjectCompatibilityInformation({}, False, False)

            ' Compatibility is judged by the simple-extraction features, not by the element type
            ' names that BuildReportElement checks.
            If lDatasourceObject.Type.SupportsFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction) Then
                lSupportsExportAsTable = True
                ' The file-type lists are merged without duplicates, keeping first-seen order.
                ' Example: both features give PDF, HTML, Excel, PowerPoint, Word; graphic alone
                ' gives PDF, HTML, PowerPoint, Word.
                For Each lFileType As FileType In GetCompatibleTableExportFileTypes()
                    If Not lCompatibleFileTypes.Contains(lFileType) Then lCompatibleFileTypes.Add(lFileType)
                Next
            End If
            If lDatasourceObject.Type.SupportsFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction) Then
                lSupportsExportAsGraphic = True
                For Each lFileType As FileType In GetCompatibleGraphicExportFileTypes()
                    If Not lCompatibleFileTypes.Contains(lFileType) Then lCompatibleFileTypes.Add(lFileType)
                Next
            End If

            Return New DatasourceObjectCompatibilityInformation(lCompatibleFileTypes.ToArray, lSupportsExportAsTable, lSupportsExportAsGraphic)

        End Function

        ''' <summary>
        ''' Every file type allows table export. The four listed types also allow graphics, while
        ''' Excel and any other type fall to table only. Page layout is reported from
        ''' GetCompatiblePageLayoutedFileTypes.
        ''' </summary>
        Friend Shared Function GetCompatibilityInformation(pFileType As FileType) As FileTypeCompatibilityInformation

            Dim lSupportsExportAsTable As Boolean = False
            Dim lSupportsExportAsGraphic As Boolean = False
            Dim lSupportsPageLayout As Boolean = Nothing

            Select Case pFileType
                Case FileType.AdobePdfDocument, FileType.MicrosoftPowerPointPresentation, FileType.MicrosoftWordDocument, FileType.HtmlDocument
                    lSupportsExportAsTable = True
                    lSupportsExportAsGraphic = True
                Case Else
                    lSupportsExportAsTable = True
                    lSupportsExportAsGraphic = False
            End Select
            lSupportsPageLayout = GetCompatiblePageLayoutedFileTypes.Contains(pFileType)


            Return New FileTypeCompatibilityInformation(lSupportsExportAsTable, lSupportsExportAsGraphic, lSupportsPageLayout)

        End Function

        ''' <summary>
        ''' The three page-based types. These are the same types for which validation may demand
        ''' PageSize.
        ''' </summary>
        Friend Shared Function GetCompatiblePageLayoutedFileTypes() As IEnumerable(Of FileType)

            Return {FileType.AdobePdfDocument, FileType.HtmlDocument, FileType.MicrosoftWordDocument}

        End Function

        ''' <summary>
        ''' Every format that BuildReport can produce accepts a table.
        ''' </summary>
        Friend Shared Function GetCompatibleTableExportFileTypes() As IEnumerable(Of FileType)

            Return {FileType.AdobePdfDocument, FileType.HtmlDocument, FileType.MicrosoftExcelWorkbook, FileType.MicrosoftPowerPointPresentation, FileType.MicrosoftWordDocument}

        End Function

        ''' <summary>
        ''' Excel is absent because BuildMicrosoftExcelReport rejects chart elements.
        ''' </summary>
        Friend Shared Function GetCompatibleGraphicExportFileTypes() As IEnumerable(Of FileType)

            Return {FileType.AdobePdfDocument, FileType.HtmlDocument, FileType.MicrosoftPowerPointPresentation, FileType.MicrosoftWordDocument}

        End Function

        ''' <summary>
        ''' Same three values, in the same order, as the parameters of the action caption.
        ''' </summary>
        Friend Overrides Function GetStartExecutionLogEntryParameters(pReportDocumentName As String) As LocalizableString()

            Return {pReportDocumentName, DatasourceObject.GetDatasourceObjectTitle, DatasourceObject.Datasource.Name}

        End Function

#End Region

    End Class

End Namespace
