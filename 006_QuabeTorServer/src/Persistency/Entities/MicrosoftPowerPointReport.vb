' Turns one or more PowerPoint templates into a finished report presentation: it finds placeholder
' phrases in slide content and replaces, clones or deletes shapes and slides according to the
' report elements those phrases name by code. CreateReportDocument opens the first template and
' appends the rest. It then validates every phrase against the report's elements and the kind of
' shape holding it, and afterwards walks the slides. On each slide a repeater is handled first,
' cloning the slide run once per extra cross product; then a condition, which may delete the
' slide; then visualizations one at a time until none remain or the slide is gone. The nested
' phrase classes carry each match with its parsed code and parameters. The shared helpers rescan
' slides after every change, because replacements, clones and deletions move shapes and slide
' positions.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Expressions
Imports QuabeTor.Server.Io

Namespace Persistency.Entities

    ''' <summary>
    ''' Report entity whose output is a presentation. Templates, element lookup by code, exclusion
    ''' settings and document expiration come from TemplateBasedReport; this class adds the
    ''' slide-level processing and one culture expression property.
    ''' </summary>
    Friend Class MicrosoftPowerPointReport
        Inherits TemplateBasedReport
        Implements ICultureAwareReport

#Region "Nested Types"

        ''' <summary>
        ''' Immutable record of one placeholder match: the matched shape content, the full phrase
        ''' text, and the code and parameters parsed from it by the subclass constructor. Subclasses
        ''' decide which report element type the code must resolve to and which shapes may hold the
        ''' phrase.
        ''' </summary>
        Private MustInherit Class ReportElementPhrase

            ''' <summary>
            ''' Location of the match; its ShapeReference supplies the slide id and the shape, cell
            ''' or text portion that processing later replaces or deletes.
            ''' </summary>
            Private _Content As MicrosoftPowerPointPresentation.PresentationShapeContent = Nothing
            Private _Phrase As String = String.Empty
            Private _Prefix As String = String.Empty
            Private _Suffix As String = String.Empty
            ''' <summary>
            ''' Code naming the report element; Validate resolves it with GetElementByCode and
            ''' processing resolves it with GetElementInfoByCode.
            ''' </summary>
            Private _Code As String = String.Empty
            Private _Parameters() As String = Nothing

#Region "Constructors"

            ''' <summary>
            ''' Stores the values exactly as given with no parsing or checks, so each subclass
            ''' computes code and parameters from the phrase before calling it.
            ''' </summary>
            Friend Sub New(ByVal pContent As MicrosoftPowerPointPresentation.PresentationShapeContent, ByVal pPhrase As String, ByVal pPrefix As String, ByVal pSuffix As String, ByVal pCode As String, ByVal pParameters() As String)
                MyBase.New()
                _Content = pContent
                _Phrase = pPhrase
                _Prefix = pPrefix
                _Suffix = pSuffix
                _Code = pCode
                _Parameters = pParameters
            End Sub

#End Region

#Region "Methods"

#Region "Instance Methods"

            ''' <summary>
            ''' Implementations throw on the first broken rule instead of collecting issues, so
            ''' template validation stops at the first bad placeholder.
            ''' </summary>
            Friend MustOverride Sub Validate(ByVal pReport As TemplateBasedReport)

#End Region

#End Region

#Region "Properties"

#Region "Instance Properties"

            Friend ReadOnly Property Content() As MicrosoftPowerPointPresentation.PresentationShapeContent
                Get
                    Return _Content
                End Get
            End Property

            Friend ReadOnly Property Phrase() As String
                Get
                    Return _Phrase
                End Get
            End Property

            Friend ReadOnly Property Prefix() As String
                Get
                    Return _Prefix
                End Get
            End Property

            Friend ReadOnly Property Suffix() As String
                Get
                    Return _Suffix
                End Get
            End Property

            Friend ReadOnly Property Code() As String
                Get
                    Return _Code
                End Get
            End Property

            Friend ReadOnly Property Parameters() As String()
                Get
                    Return _Parameters
                End Get
            End Property

            ''' <summary>
            ''' Rejoins the parameters with the shared part separator; for example, parameters A and
            ''' B with separator S give A, S, B concatenated.
            ''' </summary>
            Friend ReadOnly Property ParameterText() As String
                Get
                    Return String.Join(TemplateBasedReport.ReportElementPhrasePartSeparator, Me.Parameters)
                End Get
            End Property

#End Region

#End Region

        End Class

        ''' <summary>
        ''' Placeholder for a visualization element such as an expression, chart, hyperlink, image
        ''' or table; its code and parameters are parsed with the visualization helpers of
        ''' TemplateBasedReport.
        ''' </summary>
        Private Class VisualizationReportElementPhrase
            Inherits ReportElementPhrase

            Friend Sub New(ByVal pContent As MicrosoftPowerPointPresentation.PresentationShapeContent, ByVal pPhrase As String)
                MyBase.New(pContent, pPhrase, TemplateBasedReport.VisualizationReportElementPhrasePrefix, TemplateBasedReport.VisualizationReportElementPhraseSuffix, TemplateBasedReport.GetVisualizationReportElementCode(pPhrase), TemplateBasedReport.GetVisualizationReportElementParameters(pPhrase))
            End Sub

            ''' <summary>
            ''' Resolves the code to a visualization element, then checks the hosting content
            ''' against the element's runtime type. Select Case on GetType compares Type objects for
            ''' equality, so a subclass of a listed type, or any unlisted type, passes with no
            ''' placement check.
            ''' </summary>
            Friend Overrides Sub Validate(ByVal pReport As TemplateBasedReport)

                Dim lVisualizationElement As ReportElement = Nothing

                lVisualizationElement = pReport.GetElementByCode(Of VisualizationReportElement)(Code)

                If lVisualizationElement Is Nothing Then Throw New Exception("A visualization report element with code '" & Code & "' does not exist.")

                Select Case lVisualizationElement.GetType()
                    Case GetType(ExpressionReportElement)

                        ' Expressions need text: the match must be a text portion whose reference
                        ' is a plain text shape, SmartArt text or table cell. The OrElse
                        ' short-circuit lets the casts run only after the content is known to be a
                        ' text portion.
                        If Not TypeOf Content Is MicrosoftPowerPointPresentation.PresentationShapeTextPortionContent _
                            OrElse (Not TypeOf CType(Content, MicrosoftPowerPointPresentation.PresentationShapeTextPortionContent).ShapeReference Is MicrosoftPowerPointPresentation.PresentationShapeTextPortionReference _
                                    AndAlso Not TypeOf CType(Content, MicrosoftPowerPointPresentation.PresentationShapeTextPortionContent).ShapeReference Is MicrosoftPowerPointPresentation.PresentationSmartArtTextPortionReference _
                                    AndAlso Not TypeOf CType(Content, MicrosoftPowerPointPresentation.PresentationShapeTextPortionContent).ShapeReference Is MicrosoftPowerPointPresentation.PresentationShapeTableCellReference) Then

                            Throw New Exception("Expression report elements can only be referenced in text shapes, smart arts, and table cells.")

                        End If

                    Case GetType(ChartReportElement)

                        ' Chart placeholders must be picture content; for graphic elements
                        ' ProcessVisualization casts the reference to a picture reference to read
                        ' its width and height.
                        If Not TypeOf Content Is MicrosoftPowerPointPresentation.PresentationShapePictureContent Then

                            Throw New Exception("Chart report elements can only be referenced in picture shapes.")

                        End If

                    Case GetType(HyperlinkReportElement)

                        ' Hyperlinks accept the same hosts as expressions except table cells.
                        If Not TypeOf Content Is MicrosoftPowerPointPresentation.PresentationShapeTextPortionContent _
                            OrElse (Not TypeOf CType(Content, MicrosoftPowerPointPresentation.PresentationShapeTextPortionContent).ShapeReference Is MicrosoftPowerPointPresentation.PresentationShapeTextPortionReference _
                                    AndAlso Not TypeOf CType(Content, MicrosoftPowerPointPresentation.PresentationShapeTextPortionContent).ShapeReference Is MicrosoftPowerPointPresentation.PresentationSmartArtTextPortionReference) Then

                            Throw New Exception("Hyperlink report elements can only be referenced in text shapes.")

                        End If

                    Case GetType(ImageReportElement)

                        If Not TypeOf Content Is MicrosoftPowerPointPresentation.PresentationShapePictureContent Then

                            Throw New Exception("Image report elements can only be referenced in picture shapes.")

                        End If

                    Case GetType(TableReportElement)

                        ' For tables the allowed host depends on the insertion mode of the
                        ' PowerPoint export settings, and this cast assumes the settings are of
                        ' that type. An insertion mode not listed below gets no placement check.
                        Select Case lVisualizationElement.CastAs(Of TableReportElement)().ExportSettings.CastAs(Of MicrosoftPowerPointDataTableExportSettings)().InsertionMode
                            Case MicrosoftPowerPointPresentation.MicrosoftPowerPointPresentationDataTableInsertionMode.CreateNewTable

                                ' A new table takes the place of the whole shape, so the phrase
                                ' must be the entire text of an auto shape; a false
                                ' ReferencesFullContent means other text shares that shape, and
                                ' the template is rejected.
                                If Not TypeOf Content Is MicrosoftPowerPointPresentation.PresentationShapeTextPortionContent _
                                    OrElse Not TypeOf CType(Content, MicrosoftPowerPointPresentation.PresentationShapeTextPortionContent).ShapeReference Is MicrosoftPowerPointPresentation.PresentationAutoShapeTextPortionReference _
                                    OrElse Not CType(CType(Content, MicrosoftPowerPointPresentation.PresentationShapeTextPortionContent).ShapeReference, MicrosoftPowerPointPresentation.PresentationAutoShapeTextPortionReference).ReferencesFullContent Then

                                    Throw New Exception("Table report elements with an insertion mode of 'Create New Table' can only be referenced in text shapes and no other content may be present in that text shape.")

                                End If

                            Case MicrosoftPowerPointPresentation.MicrosoftPowerPointPresentationDataTableInsertionMode.WriteIntoExistingTable

                                ' Only a table-cell reference qualifies here; on failure
                                ' ProcessVisualization sets the text of that cell or passes the
                                ' cell reference to DeleteShape.
                                If Not TypeOf Content Is MicrosoftPowerPointPresentation.PresentationShapeTextPortionContent _
                                    OrElse Not TypeOf Content.CastAs(Of MicrosoftPowerPointPresentation.PresentationShapeTextPortionContent)().ShapeReference Is MicrosoftPowerPointPresentation.PresentationShapeTableCellReference Then

                                    Throw New Exception("Table report elements with an insertion mode of 'Write Into Existing Table' can only be referenced from within a table cell.")

                                End If

                            Case MicrosoftPowerPointPresentation.MicrosoftPowerPointPresentationDataTableInsertionMode.FillMsoChart

                                ' The text portion must be a chart reference, which the message
                                ' describes as the chart's alternative text; on success
                                ' ProcessVisualization clears that chart's tag.
                                If Not TypeOf Content Is MicrosoftPowerPointPresentation.PresentationShapeTextPortionContent _
                                    OrElse Not TypeOf CType(Content, MicrosoftPowerPointPresentation.PresentationShapeTextPortionContent).ShapeReference Is MicrosoftPowerPointPresentation.PresentationShapeChartReference Then

                                    Throw New Exception("Table report elements with an insertion mode of 'Fill MSO Chart' can only be referenced in alternative texts of charts.")

                                End If

                        End Select

                End Select

            End Sub

        End Class

        ''' <summary>
        ''' Placeholder marking the first slide of a run of slides that is repeated once per cross
        ''' product.
        ''' </summary>
        Private Class RepeaterReportElementPhrase
            Inherits ReportElementPhrase

            Friend Sub New(ByVal pContent As MicrosoftPowerPointPresentation.PresentationShapeContent, ByVal pPhrase As String)
                MyBase.New(pContent, pPhrase, TemplateBasedReport.RepeaterReportElementPhrasePrefix, TemplateBasedReport.RepeaterReportElementPhraseSuffix, TemplateBasedReport.GetRepeaterReportElementCode(pPhrase), TemplateBasedReport.GetRepeaterReportElementParameters(pPhrase))
            End Sub

            ''' <summary>
            ''' Checks in this order: the element exists, the slide is not a master or layout slide,
            ''' and the phrase is the whole text of an auto shape. Processing deletes the entire
            ''' placeholder shape, so any other text sharing that shape would be lost.
            ''' </summary>
            Friend Overrides Sub Validate(ByVal pReport As TemplateBasedReport)

                If pReport.GetElementByCode(Of RepeaterReportElement)(Code) Is Nothing Then Throw New Exception("A repeater report element with code '" & Code & "' does not exist.")
                If Content.ShapeReference.IsMasterSlide Then Throw New Exception("Repeater report elements cannot be referenced on master or layout slides.")
                If Not TypeOf Content Is MicrosoftPowerPointPresentation.PresentationShapeTextPortionContent OrElse Not TypeOf CType(Content, MicrosoftPowerPointPresentation.PresentationShapeTextPortionContent).ShapeReference Is MicrosoftPowerPointPresentation.PresentationAutoShapeTextPortionReference OrElse Not CType(Content.ShapeReference, MicrosoftPowerPointPresentation.PresentationShapeTextPortionReference).ReferencesFullContent Then Throw New Exception("Repeater report elements can only be referenced in text shapes and no other content may be present in that text shape.")

            End Sub

        End Class

        ''' <summary>
        ''' Placeholder whose element decides whether its slide is kept; code and parameters come
        ''' from the condition helpers of TemplateBasedReport.
        ''' </summary>
        Private Class ConditionReportElementPhrase
            Inherits ReportElementPhrase

            Friend Sub New(ByVal pContent As MicrosoftPowerPointPresentation.PresentationShapeContent, ByVal pPhrase As String)
                MyBase.New(pContent, pPhrase, TemplateBasedReport.RepeaterReportElementPhrasePrefix, TemplateBasedReport.RepeaterReportElementPhraseSuffix, TemplateBasedReport.GetConditionReportElementCode(pPhrase), TemplateBasedReport.GetConditionReportElementParameters(pPhrase))
            End Sub

            ''' <summary>
            ''' Performs the same three checks as the repeater. A true condition deletes the whole
            ''' placeholder shape and a false one deletes the slide, which is why the phrase must be
            ''' alone in its shape.
            ''' </summary>
            Friend Overrides Sub Validate(ByVal pReport As TemplateBasedReport)

                If pReport.GetElementByCode(Of ConditionReportElement)(Code) Is Nothing Then Throw New Exception("A condition report element with code '" & Code & "' does not exist.")
                If Content.ShapeReference.IsMasterSlide Then Throw New Exception("Condition report elements cannot be referenced on master or layout slides.")
                If Not TypeOf Content Is MicrosoftPowerPointPresentation.PresentationShapeTextPortionContent OrElse Not TypeOf CType(Content, MicrosoftPowerPointPresentation.PresentationShapeTextPortionContent).ShapeReference Is MicrosoftPowerPointPresentation.PresentationAutoShapeTextPortionReference OrElse Not CType(Content.ShapeReference, MicrosoftPowerPointPresentation.PresentationShapeTextPortionReference).ReferencesFullContent Then Throw New Exception("Condition report elements can only be referenced in text shapes and no other content may be present in that text shape.")

            End Sub

        End Class

        ''' <summary>
        ''' How a visualization whose creation result is not Success gets removed.
        ''' ProcessVisualization accepts only some values for each element type and, for tables,
        ''' each insertion mode, and throws for the rest; values are stored as Byte.
        ''' </summary>
        Friend Enum MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior As Byte

            ''' <summary>
            ''' Removes only the placeholder; in table cells and text portions it is replaced with
            ''' the replacement text, or with empty text when there is none.
            ''' </summary>
            ExcludeElement = 0
            ''' <summary>
            ''' Deletes the slide that holds the placeholder.
            ''' </summary>
            ExcludeSlide = 1
            ''' <summary>
            ''' Accepted only for tables with the FillMsoChart insertion mode, where the chart
            ''' reference is passed to DeleteShape.
            ''' </summary>
            ExcludeChart = 2
            ''' <summary>
            ''' Accepted only for tables with the WriteIntoExistingTable insertion mode, where the
            ''' table-cell reference is passed to DeleteShape.
            ''' </summary>
            ExcludeParentTable = 3

        End Enum

#End Region

#Region "Constructors"

        ''' <summary>
        ''' CultureName starts as Nothing until it is set on the entity.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.CultureName = Nothing
        End Sub

#End Region

#Region "Methods"

#Region "Instance Methods"

        Friend Overrides Function GetDefaultFileType() As FileType

            Return FileType.MicrosoftPowerPointPresentation

        End Function

        ''' <summary>
        ''' Output types are whatever the presentation class can export; CreateReportDocument passes
        ''' the chosen one to GetContent.
        ''' </summary>
        Friend Overrides Function GetSupportedFileTypes() As IEnumerable(Of FileType)

            Return MicrosoftPowerPointPresentation.GetSupportedOutputFileTypes()

        End Function

#Region "Report Document Creation"

        ''' <summary>
        ''' Builds the whole document inside one Using block, so the presentation is disposed only
        ''' after GetContent has produced the content for the chosen file type. Validation runs
        ''' before any change, and the title is set after all elements are processed.
        ''' </summary>
        Protected Overrides Function CreateReportDocument(ByVal pFileType As FileType, ByVal pTitle As String) As ReportDocument

            Dim lTaskExecutionContext As TaskExecutionContext = Nothing
            Dim lTemplates As IEnumerable(Of ReportTemplate) = Nothing

            ' The context is captured before processing, so the parameter values attached to the
            ' document come from the context that was current when creation began.
            lTaskExecutionContext = TaskExecutionContext.Current
            ' First, below, throws InvalidOperationException when no template exists; the first
            ' template opens the presentation and the others are appended in order.
            lTemplates = GetTemplates()

            'Create a presentation using the report template.
            Using lPresentation As New MicrosoftPowerPointPresentation(lTemplates.First().Content)

                'Append all other templates if more than one template has been specified.
                For lIndex As Integer = 1 To lTemplates.Count - 1

                    ' Appending starts at position one because position zero already opened the
                    ' presentation; the slides of each later template follow those of the earlier
                    ' ones.
                    lPresentation.Append(lTemplates(lIndex).Content)

                Next
                'Validate the report template to make sure that all report elements are properly referenced.
                ValidateReportTemplate(lPresentation)

                'Process the report elements; the report template is adjusted to the data in the database.
                ProcessReportElements(lPresentation)

                'Set the title of the presentation.
                lPresentation.SetTitle(pTitle)

                'Generate and return the report document.
                Return New ReportDocument(Me, pTitle, pFileType, lPresentation.GetContent(pFileType), lTaskExecutionContext.GetReportParameterValues(), GetEffectiveReportDocumentExpirationDateTimeUtc())

            End Using

        End Function

        ''' <summary>
        ''' Scans every slide for all three phrase kinds and validates each phrase against this
        ''' report. It then enforces at most one repeater and at most one condition per slide. Any
        ''' problem throws, so processing never starts on a template that failed these checks.
        ''' </summary>
        Private Sub ValidateReportTemplate(ByVal pPresentation As MicrosoftPowerPointPresentation)

            Dim lReportElementReferencingIssues As New List(Of String)()
            Dim lReportElementPhrases As List(Of ReportElementPhrase) = Nothing
            Dim lVisualizationReportElementPhrases As IEnumerable(Of VisualizationReportElementPhrase) = Nothing
            Dim lRepeaterReportElementPhrases As IEnumerable(Of RepeaterReportElementPhrase) = Nothing
            Dim lConditionReportElementPhrases As IEnumerable(Of ConditionReportElementPhrase) = Nothing

            lReportElementPhrases = New List(Of ReportElementPhrase)()

            'Find all report element phrases.
            lVisualizationReportElementPhrases = GetReportElementPhrases(Of VisualizationReportElementPhrase)(pPresentation)
            lRepeaterReportElementPhrases = GetReportElementPhrases(Of RepeaterReportElementPhrase)(pPresentation)
            lConditionReportElementPhrases = GetReportElementPhrases(Of ConditionReportElementPhrase)(pPresentation)

            ' Visualization phrases are validated first, then repeaters, then conditions, so when
            ' several problems exist the reported one follows this order.
            lReportElementPhrases.AddRange(lVisualizationReportElementPhrases)
            lReportElementPhrases.AddRange(lRepeaterReportElementPhrases)
            lReportElementPhrases.AddRange(lConditionReportElementPhrases)

            'Check if the report elements are properly referenced.
            For Each lPhrase As ReportElementPhrase In lReportElementPhrases

                lPhrase.Validate(Me)

            Next
            'Check if each slide contains a maximum of one repeater.
            For Each lSlideId As Long In pPresentation.GetSlideIds()

                ' ProcessSlideRepeater and ProcessSlideCondition use only the first phrase of
                ' their kind on a slide, so a second one would never be processed. The slide
                ' number in the message is one-based; for example, index 2 is reported as slide 3.
                If lRepeaterReportElementPhrases.Where(Function(qPhrase) qPhrase.Content.ShapeReference.SlideId = lSlideId).Count() > 1 Then Throw New Exception("Slide number " & (pPresentation.GetSlideIndex(lSlideId) + 1).ToString() & " has more than one repeater. Each slide may only contain one repeater.")

            Next
            'Check if each slide contains a maximum of one condition.
            For Each lSlideId As Long In pPresentation.GetSlideIds()

                If lConditionReportElementPhrases.Where(Function(qPhrase) qPhrase.Content.ShapeReference.SlideId = lSlideId).Count() > 1 Then Throw New Exception("Slide number " & (pPresentation.GetSlideIndex(lSlideId) + 1).ToString() & " has more than one condition. Each slide may only contain one condition.")

            Next

        End Sub

        ''' <summary>
        ''' Walks the slides in order. A slide with a repeater hands back the ids of its template
        ''' run, which ProcessSlideRepeater has already filled, and those ids are skipped when the
        ''' loop reaches them.
        ''' </summary>
        Private Sub ProcessReportElements(ByVal pPresentation As MicrosoftPowerPointPresentation)

            Dim lProcessedCloneSlideIds As New List(Of Long)()

            ' The loop enumerates what GetSlideIds returned when it started, while slides are
            ' deleted and cloned during the loop; the Contains check below uses a fresh call for
            ' that reason.
            For Each lSlideId As Long In pPresentation.GetSlideIds()

                'Make sure that the slide has not been deleted in the previous steps.
                If pPresentation.GetSlideIds().Contains(lSlideId) Then

                    'Check if the slide with the given Id is contained through creation during repeater processing of another slide.
                    lProcessedCloneSlideIds.AddRange(ProcessSlideRepeater(pPresentation, lSlideId))

                    'Only process the report elements of the slide if it is not contained in the previously processed slides.
                    If Not lProcessedCloneSlideIds.Contains(lSlideId) Then

                        ' Runs only for slides not covered by a repeater. For example, a two-slide
                        ' repeater on slide A followed by slide B returns both ids, so B is
                        ' skipped when the loop reaches it and A is not processed twice.
                        ProcessReportElements(pPresentation, lSlideId)

                    End If

                End If

            Next

        End Sub

        ''' <summary>
        ''' Processes one slide, condition first and then visualizations. Repeaters are not handled
        ''' here, so calling this on clones from ProcessSlideRepeater never triggers another
        ''' repetition.
        ''' </summary>
        Private Sub ProcessReportElements(ByVal pPresentation As MicrosoftPowerPointPresentation, ByVal pSlideId As Long)

            Dim lVisualizationReportElementPhrase As ReportElementPhrase = Nothing

            ' A True result means the condition deleted the slide, so no visualization is looked
            ' up on it.
            If Not ProcessSlideCondition(pPresentation, pSlideId) Then

                Do

                    'Always replace the first remaining visualization placeholder.
                    'This makes sure that the first replace is first processed before the second replace is queried, and so on.
                    lVisualizationReportElementPhrase = GetVisualizationReportElementPhrases(pPresentation, pSlideId).FirstOrDefault()

                    If lVisualizationReportElementPhrase Is Nothing Then

                        Exit Do

                    Else

                        ' ProcessVisualization replaces or removes this phrase, which is why each
                        ' pass rescans the slide instead of walking a list of matches found up
                        ' front.
                        ProcessVisualization(pPresentation, CType(lVisualizationReportElementPhrase, VisualizationReportElementPhrase))

                    End If

                    'Do not decode any further report elements on the current slide if the slide has been deleted as a result of a visualization replace.
                Loop While pPresentation.GetSlideIds().Contains(pSlideId)

            End If

        End Sub

        ''' <summary>
        ''' Expands the first repeater on the slide. The slide and the next NumberOfRepeatedItems
        ''' minus one slides form the template run, which is cloned once per extra cross product and
        ''' filled under that cross product's context. Returns the ids of the original run,
        ''' including any that were deleted, or an empty array when the slide has no repeater.
        ''' </summary>
        Private Function ProcessSlideRepeater(ByVal pPresentation As MicrosoftPowerPointPresentation, ByVal pSlideId As Long) As Long()

            Dim lRepeaterElement As RepeaterReportElement = Nothing
            Dim lGroup As ReportElementGroup = Nothing
            Dim lRepeaterReportElementPhrase As RepeaterReportElementPhrase = Nothing
            Dim lSlideIndex As Integer = Integer.MinValue
            Dim lTemplateSlideIds As New List(Of Long)()
            Dim lCrossProductIndex As Integer = Integer.MinValue
            Dim lCloneSlideId As Long = Long.MinValue
            Dim lCloneSlideIndex As Integer = Integer.MinValue
            Dim lDeletedSlideCount As Integer = Integer.MinValue

            lRepeaterReportElementPhrase = GetRepeaterReportElementPhrases(pPresentation, pSlideId).FirstOrDefault()

            If lRepeaterReportElementPhrase Is Nothing Then

                Return New Long() {}

            Else

                ' Index of the repeater slide; every clone position below is computed from it.
                lSlideIndex = CInt(pPresentation.GetSlideIndex(pSlideId))

                ' The code resolves to both the element and its group; the group is passed to
                ' cross-product evaluation.
                With GetElementInfoByCode(lRepeaterReportElementPhrase.Code)
                    lRepeaterElement = .Element.CastAs(Of RepeaterReportElement)()
                    lGroup = .Group
                End With

                'Remember the slides that make up one repetition.
                For lIndex As Integer = 0 To lRepeaterElement.NumberOfRepeatedItems - 1

                    ' Ids rather than indexes are kept because cloning inserts slides and shifts
                    ' indexes. For example, a repeater at index 4 with two repeated items records
                    ' the ids found at indexes 4 and 5.
                    lTemplateSlideIds.Add(pPresentation.GetSlideId(lSlideIndex + lIndex))

                Next

                ' All slide work happens inside the callback, which receives the evaluated cross
                ' products.
                lRepeaterElement.EvaluateCrossProducts(lGroup,
                    Sub(pCrossProducts As IEnumerable(Of RepeaterReportElement.RepeatedCrossProduct))

                        ' With no cross products the whole run is removed, placeholders included.
                        If pCrossProducts.Count() = 0 Then

                            'No data; delete the repeated slides.
                            For Each lTemplateSlideId As Long In lTemplateSlideIds

                                pPresentation.DeleteSlide(lTemplateSlideId)

                            Next

                        Else

                            'Delete the repeater report element placeholder.
                            pPresentation.DeleteShape(lRepeaterReportElementPhrase.Content.ShapeReference, False, String.Empty)

                            ' Starts with the second cross product. Every clone is made from the
                            ' still unprocessed originals before the originals are filled with the
                            ' first cross product; otherwise later clones would copy content that
                            ' had already been replaced.
                            lCrossProductIndex = 1
                            lDeletedSlideCount = 0

                            Do

                                'The first cross product is processed last on the original slides.
                                If lCrossProductIndex = pCrossProducts.Count() Then lCrossProductIndex = 0

                                For lItemIndex As Integer = 0 To lRepeaterElement.NumberOfRepeatedItems - 1

                                    ' Target position of this item's copy. For example, a run at
                                    ' index 4 with two items and three cross products gives 6 and
                                    ' 7 for cross product 1 and 8 and 9 for cross product 2, right
                                    ' after the originals at 4 and 5. For cross product 0 this
                                    ' value is not used, because the original id is taken.
                                    lCloneSlideIndex = lSlideIndex + lCrossProductIndex * lRepeaterElement.NumberOfRepeatedItems + lItemIndex

                                    ' Clones deleted while they were processed no longer take up
                                    ' positions, so the target moves back by their count. For
                                    ' example, if the clone at 6 was deleted, item 1 of that cross
                                    ' product goes to 7 minus 1, which is 6.
                                    If lCrossProductIndex > 0 Then lCloneSlideIndex -= lDeletedSlideCount

                                    ' Pass 0 does not clone; it uses the original slide recorded
                                    ' for that item. Every other pass clones from the template ids
                                    ' recorded before any slide was changed.
                                    If lCrossProductIndex >= 1 Then pPresentation.CloneSlide(lTemplateSlideIds(lItemIndex), lCloneSlideIndex)

                                    ' The clone's id is read back from its target index, since
                                    ' CloneSlide returns nothing that is used here.
                                    lCloneSlideId = If(lCrossProductIndex = 0, lTemplateSlideIds(lItemIndex), pPresentation.GetSlideId(lCloneSlideIndex))

                                    ' The cross product's context is active only while this one
                                    ' slide is processed. The first flag is True in the originals'
                                    ' pass, at index 0, and the second for the last cross product;
                                    ' with a single cross product both are True.
                                    Using pCrossProducts(lCrossProductIndex).CreateActivatedContext(lCrossProductIndex = 0, lCrossProductIndex = pCrossProducts.Count() - 1)

                                        ProcessReportElements(pPresentation, lCloneSlideId)

                                    End Using

                                    ' Counts slides deleted during processing, for example by a
                                    ' false condition or by ExcludeSlide, for the index correction
                                    ' above. Deletions in the final originals' pass need no
                                    ' correction because no clone follows them.
                                    If Not pPresentation.GetSlideIds().Contains(lCloneSlideId) Then lDeletedSlideCount += 1

                                Next

                                ' The originals' pass always comes last, so the loop ends after
                                ' it; with one cross product the index drops to 0 at once and only
                                ' the originals are filled.
                                If lCrossProductIndex = 0 Then Exit Do

                                lCrossProductIndex += 1

                            Loop

                        End If

                    End Sub)

                ' The caller uses these ids to skip the run's other slides; the clones' ids are
                ' not part of this array.
                Return lTemplateSlideIds.ToArray()

            End If

        End Function

        ''' <summary>
        ''' Returns True only when the slide has been deleted, which tells the caller not to look
        ''' for visualizations on it.
        ''' </summary>
        Private Function ProcessSlideCondition(ByVal pPresentation As MicrosoftPowerPointPresentation, ByVal pSlideId As Long) As Boolean

            Dim lConditionElement As ConditionReportElement = Nothing
            Dim lElementInformation As ReportElementInformation = Nothing
            Dim lGroup As ReportElementGroup = Nothing
            Dim lConditionReportElementPhrase As ConditionReportElementPhrase = Nothing

            ' Only the first condition phrase is used; validation limits each slide to one.
            lConditionReportElementPhrase = GetConditionReportElementPhrases(pPresentation, pSlideId).FirstOrDefault()

            If lConditionReportElementPhrase Is Nothing Then

                Return False

            Else

                lElementInformation = GetElementInfoByCode(lConditionReportElementPhrase.Code)
                lConditionElement = CType(lElementInformation.Element, ConditionReportElement)
                lGroup = lElementInformation.Group

                ' A true condition keeps the slide and deletes the placeholder shape; a false one
                ' deletes the slide that holds the placeholder.
                If lConditionElement.Evaluate(lGroup) Then

                    'Delete the condition report element placeholder.
                    pPresentation.DeleteShape(lConditionReportElementPhrase.Content.ShapeReference, False, String.Empty)

                    Return False

                Else

                    'Condition evaluates to false; delete the entire slide.
                    pPresentation.DeleteSlide(lConditionReportElementPhrase.Content.ShapeReference.SlideId)

                    Return True

                End If

            End If

        End Function

        ''' <summary>
        ''' Creates the visualization for one phrase and puts it into the placeholder. When creation
        ''' does not succeed, it applies the element's exclusion behavior instead. The allowed
        ''' behaviors depend on the element's exact type and, for tables, on the insertion mode; any
        ''' other pairing throws.
        ''' </summary>
        Private Sub ProcessVisualization(ByVal pPresentation As MicrosoftPowerPointPresentation, ByVal pPhrase As VisualizationReportElementPhrase)

            Dim lElementInformation As ReportElementInformation = Nothing
            Dim lExclusionSettings As MicrosoftPowerPointReportVisualizationReportElementExclusionSettings = Nothing
            Dim lDataTableExportSettings As MicrosoftPowerPointDataTableExportSettings = Nothing
            Dim lVisualizationElement As VisualizationReportElement = Nothing
            Dim lCreationResult As VisualizationReportElement.VisualizationReportElementCreationResult = Nothing

            lElementInformation = GetElementInfoByCode(pPhrase.Code)
            lVisualizationElement = lElementInformation.Element.CastAs(Of VisualizationReportElement)()
            ' The cast assumes exclusion settings of the PowerPoint type.
            lExclusionSettings = lVisualizationElement.ExclusionSettings.CastAs(Of MicrosoftPowerPointReportVisualizationReportElementExclusionSettings)()

            ' Graphic elements are sized to the placeholder picture through the named values Width
            ' and Height; the cast throws if the reference is not a picture reference.
            If TypeOf lVisualizationElement Is GraphicVisualizationReportElement Then

                Dim lPictureShapeReference As MicrosoftPowerPointPresentation.PresentationShapePictureReference = CType(pPhrase.Content.ShapeReference, MicrosoftPowerPointPresentation.PresentationShapePictureReference)

                lCreationResult = lVisualizationElement.Create(lElementInformation.Group, New NamedValue() {NamedValue.FromScalar("Width", lPictureShapeReference.Width), NamedValue.FromScalar("Height", lPictureShapeReference.Height)})

            Else

                ' Other elements are created with no extra values.
                lCreationResult = lVisualizationElement.Create(lElementInformation.Group, New NamedValue() {})

            End If

            If lCreationResult.Type = VisualizationReportElement.VisualizationReportElementCreationResultType.Success Then

                ' Puts the created visualization into the placeholder's shape, cell or text
                ' portion.
                pPresentation.SetShapeContent(pPhrase.Content.ShapeReference, lCreationResult.Visualization)

                If lVisualizationElement.VisualizationType = VisualizationReportElement.VisualizationReportElementVisualizationType.Graphic Then

                    ' Once the picture content is set, the picture's tag is cleared as well.
                    pPresentation.SetPictureTag(CType(pPhrase.Content.ShapeReference, MicrosoftPowerPointPresentation.PresentationShapePictureReference), String.Empty)

                End If

                If TypeOf lVisualizationElement Is TableReportElement AndAlso lVisualizationElement.CastAs(Of TableReportElement)().ExportSettings.CastAs(Of MicrosoftPowerPointDataTableExportSettings)().InsertionMode = MicrosoftPowerPointPresentation.MicrosoftPowerPointPresentationDataTableInsertionMode.FillMsoChart Then

                    'Chart is generated from table - eliminate tag.
                    pPresentation.SetChartTag(pPhrase.Content.ShapeReference.CastAs(Of MicrosoftPowerPointPresentation.PresentationShapeChartReference)(), String.Empty)

                End If

            End If

            ' Any result other than Success leads here; this block and the one above never both
            ' run.
            If lCreationResult.Type <> VisualizationReportElement.VisualizationReportElementCreationResultType.Success Then

                Select Case lVisualizationElement.GetType()
                    ' Table failures are handled by the insertion mode that validation already
                    ' checked against the placeholder's host.
                    Case GetType(TableReportElement)

                        lDataTableExportSettings = lVisualizationElement.CastAs(Of TableReportElement)().ExportSettings.CastAs(Of MicrosoftPowerPointDataTableExportSettings)()

                        Select Case lDataTableExportSettings.InsertionMode
                            Case MicrosoftPowerPointPresentation.MicrosoftPowerPointPresentationDataTableInsertionMode.CreateNewTable

                                Select Case lExclusionSettings.ExclusionBehavior
                                    Case MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior.ExcludeElement

                                        'Delete the report element placeholder.
                                        pPresentation.DeleteShape(pPhrase.Content.ShapeReference, lCreationResult.HasReplacementText, lCreationResult.ReplacementText)

                                    Case MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior.ExcludeSlide

                                        'Delete the entire slide.
                                        pPresentation.DeleteSlide(pPhrase.Content.ShapeReference.SlideId)

                                    Case Else

                                        Throw New Exception("The exclusion behavior '" & lExclusionSettings.ExclusionBehavior.ToString() & "' is not supported for table elements with an insertion mode of '" & lDataTableExportSettings.InsertionMode.ToString() & "'.")
                                End Select

                            Case MicrosoftPowerPointPresentation.MicrosoftPowerPointPresentationDataTableInsertionMode.WriteIntoExistingTable

                                Select Case lExclusionSettings.ExclusionBehavior
                                    ' Inside an existing table the cell is given the replacement
                                    ' text, or emptied when there is none, instead of being
                                    ' deleted.
                                    Case MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior.ExcludeElement

                                        'Replace report element placeholder with replacement text.
                                        pPresentation.SetShapeContent(pPhrase.Content.ShapeReference, If(lCreationResult.HasReplacementText, lCreationResult.ReplacementText, String.Empty))

                                    Case MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior.ExcludeSlide

                                        'Delete the entire slide.
                                        pPresentation.DeleteSlide(pPhrase.Content.ShapeReference.SlideId)

                                    ' The table-cell reference is passed to DeleteShape together
                                    ' with any replacement text.
                                    Case MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior.ExcludeParentTable

                                        pPresentation.DeleteShape(pPhrase.Content.ShapeReference, lCreationResult.HasReplacementText, lCreationResult.ReplacementText)

                                    Case Else

                                        Throw New Exception("The exclusion behavior '" & lExclusionSettings.ExclusionBehavior.ToString() & "' is not supported for table elements with an insertion mode of '" & lDataTableExportSettings.InsertionMode.ToString() & "'.")
                                End Select

                            Case MicrosoftPowerPointPresentation.MicrosoftPowerPointPresentationDataTableInsertionMode.FillMsoChart

                                Select Case lExclusionSettings.ExclusionBehavior
                                    Case MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior.ExcludeSlide

                                        'Delete the entire slide.
                                        pPresentation.DeleteSlide(pPhrase.Content.ShapeReference.SlideId)

                                    ' The chart reference is passed to DeleteShape together with
                                    ' any replacement text.
                                    Case MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior.ExcludeChart

                                        'Delete the chart.
                                        pPresentation.DeleteShape(pPhrase.Content.ShapeReference, lCreationResult.HasReplacementText, lCreationResult.ReplacementText)

                                    Case Else

                                        Throw New Exception("The exclusion behavior '" & lExclusionSettings.ExclusionBehavior.ToString() & "' is not supported for table elements with an insertion mode of '" & lDataTableExportSettings.InsertionMode.ToString() & "'.")
                                End Select

                        End Select

                    ' Charts and images share the same two accepted behaviors.
                    Case GetType(ChartReportElement), GetType(ImageReportElement)

                        Select Case lExclusionSettings.ExclusionBehavior
                            Case MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior.ExcludeElement

                                'Delete the report element placeholder.
                                pPresentation.DeleteShape(pPhrase.Content.ShapeReference, lCreationResult.HasReplacementText, lCreationResult.ReplacementText)

                            Case MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior.ExcludeSlide

                                'Delete the entire slide.
                                pPresentation.DeleteSlide(pPhrase.Content.ShapeReference.SlideId)

                            Case Else

                                Throw New Exception("The exclusion behavior '" & lExclusionSettings.ExclusionBehavior.ToString() & "' is not supported for report elements of type '" & lVisualizationElement.GetType().Name & "'.")
                        End Select

                    ' Expressions and hyperlinks share the same two accepted behaviors; the
                    ' reference kind decides how ExcludeElement is carried out.
                    Case GetType(ExpressionReportElement), GetType(HyperlinkReportElement)

                        Select Case lExclusionSettings.ExclusionBehavior
                            Case MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior.ExcludeElement

                                ' Table cells get their text replaced and text portions are
                                ' removed with DeletePortion; a reference of neither kind is left
                                ' unchanged by this branch.
                                If TypeOf pPhrase.Content.ShapeReference Is MicrosoftPowerPointPresentation.PresentationShapeTableCellReference Then

                                    'Replace the report element placeholder with the replacement text.
                                    pPresentation.SetShapeContent(pPhrase.Content.ShapeReference, If(lCreationResult.HasReplacementText, lCreationResult.ReplacementText, String.Empty))

                                End If

                                If TypeOf pPhrase.Content.ShapeReference Is MicrosoftPowerPointPresentation.PresentationShapeTextPortionReference Then

                                    'Delete the report element placeholder.
                                    pPresentation.DeletePortion(pPhrase.Content.ShapeReference.CastAs(Of MicrosoftPowerPointPresentation.PresentationShapeTextPortionReference)(), lCreationResult.HasReplacementText, lCreationResult.ReplacementText)

                                End If

                            Case MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior.ExcludeSlide

                                'Delete the entire slide.
                                pPresentation.DeleteSlide(pPhrase.Content.ShapeReference.SlideId)

                            Case Else

                                Throw New Exception("The exclusion behavior '" & lExclusionSettings.ExclusionBehavior.ToString() & "' is not supported for report elements of type '" & lVisualizationElement.GetType().Name & "'.")
                        End Select

                End Select

            End If

        End Sub

#End Region

#Region "Shared Methods"

        ''' <summary>
        ''' Collects the phrases of type T slide by slide, in the order GetSlideIds returns the
        ''' slides.
        ''' </summary>
        Private Shared Function GetReportElementPhrases(Of T As ReportElementPhrase)(ByVal pPresentation As MicrosoftPowerPointPresentation) As IEnumerable(Of T)

            Dim lReportElementPhrases As New List(Of T)()

            For Each lSlideId As Long In pPresentation.GetSlideIds()

                lReportElementPhrases.AddRange(GetReportElementPhrases(Of T)(pPresentation, lSlideId))

            Next

            Return lReportElementPhrases

        End Function

        ''' <summary>
        ''' Builds phrase objects for all three patterns found on the slide, then keeps those of
        ''' type T, so every match is parsed even when only one kind is wanted. Within a kind the
        ''' order is that of FindContent, which decides the phrase FirstOrDefault picks during
        ''' processing.
        ''' </summary>
        Private Shared Function GetReportElementPhrases(Of T As ReportElementPhrase)(ByVal pPresentation As MicrosoftPowerPointPresentation, ByVal pSlideId As Long) As IEnumerable(Of T)

            Dim lReportElementPhrases As New List(Of ReportElementPhrase)()
            Dim lReportElementPhrasesOfType As New List(Of T)()

            ' Each match's text is the full phrase, which the subclass constructor parses for code
            ' and parameters.
            For Each lPhraseMatch As MicrosoftPowerPointPresentation.PresentationShapeContent In pPresentation.FindContent(pSlideId, TemplateBasedReport.VisualizationReportElementPhrasePattern)

                lReportElementPhrases.Add(New VisualizationReportElementPhrase(lPhraseMatch, lPhraseMatch.Text))

            Next
            For Each lPhraseMatch As MicrosoftPowerPointPresentation.PresentationShapeContent In pPresentation.FindContent(pSlideId, TemplateBasedReport.RepeaterReportElementPhrasePattern)

                lReportElementPhrases.Add(New RepeaterReportElementPhrase(lPhraseMatch, lPhraseMatch.Text))

            Next
            For Each lPhraseMatch As MicrosoftPowerPointPresentation.PresentationShapeContent In pPresentation.FindContent(pSlideId, TemplateBasedReport.ConditionReportElementPhrasePattern)

                lReportElementPhrases.Add(New ConditionReportElementPhrase(lPhraseMatch, lPhraseMatch.Text))

            Next

            For Each lReportElementPhrase As ReportElementPhrase In lReportElementPhrases

                ' T is constrained to ReportElementPhrase, so this TypeOf test is allowed and
                ' accepts T itself or any subclass.
                If TypeOf lReportElementPhrase Is T Then

                    lReportElementPhrasesOfType.Add(CType(lReportElementPhrase, T))

                End If

            Next

            Return lReportElementPhrasesOfType

        End Function

        ''' <summary>
        ''' Typed wrappers over the generic scans follow, each for the whole presentation or for one
        ''' slide.
        ''' </summary>
        Private Shared Function GetVisualizationReportElementPhrases(ByVal pPresentation As MicrosoftPowerPointPresentation) As IEnumerable(Of VisualizationReportElementPhrase)

            Return GetReportElementPhrases(Of VisualizationReportElementPhrase)(pPresentation)

        End Function

        Private Shared Function GetVisualizationReportElementPhrases(ByVal pPresentation As MicrosoftPowerPointPresentation, ByVal pSlideId As Long) As IEnumerable(Of VisualizationReportElementPhrase)

            Return GetReportElementPhrases(Of VisualizationReportElementPhrase)(pPresentation, pSlideId)

        End Function

        Private Shared Function GetRepeaterReportElementPhrases(ByVal pPresentation As MicrosoftPowerPointPresentation) As IEnumerable(Of RepeaterReportElementPhrase)

            Return GetReportElementPhrases(Of RepeaterReportElementPhrase)(pPresentation)

        End Function

        Private Shared Function GetRepeaterReportElementPhrases(ByVal pPresentation As MicrosoftPowerPointPresentation, ByVal pSlideId As Long) As IEnumerable(Of RepeaterReportElementPhrase)

            Return GetReportElementPhrases(Of RepeaterReportElementPhrase)(pPresentation, pSlideId)

        End Function

        Private Shared Function GetConditionReportElementPhrases(ByVal pPresentation As MicrosoftPowerPointPresentation) As IEnumerable(Of ConditionReportElementPhrase)

            Return GetReportElementPhrases(Of ConditionReportElementPhrase)(pPresentation)

        End Function

        Private Shared Function GetConditionReportElementPhrases(ByVal pPresentation As MicrosoftPowerPointPresentation, ByVal pSlideId As Long) As IEnumerable(Of ConditionReportElementPhrase)

            Return GetReportElementPhrases(Of ConditionReportElementPhrase)(pPresentation, pSlideId)

        End Function

#End Region

#End Region

#End Region

#Region "Properties"

#Region "Instance Properties"

        ''' <summary>
        ''' Culture expression required by ICultureAwareReport, marked as an entity property; the
        ''' constructor sets it to Nothing.
        ''' </summary>
        <EntityProperty()>
        Friend Property CultureName As Expression Implements ICultureAwareReport.CultureName

#End Region

#End Region

    End Class

End Namespace
