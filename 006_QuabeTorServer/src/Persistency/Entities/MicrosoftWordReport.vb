' Builds a Word report from one or more Word templates by finding marker phrases in the text and
' replacing them with generated content. CreateReportDocument joins the templates into one
' document, splits each phrase into its own run, validates every phrase, then processes phrases
' one by one until none is left. Visualization phrases are replaced by rendered content. Condition
' phrase pairs keep or drop the text between them. Repeater phrase pairs copy their area once per
' cross product and process each copy recursively. The nested phrase classes carry the code and
' parameters parsed from a phrase, and the pair classes bind an opening and a closing phrase to
' the run range between them.
Namespace Persistency.Entities
  Partial Friend Class MicrosoftWordReport
    Inherits TemplateBasedReport
    Implements ICultureAwareReport

#Region "REPORT ELEMENT PHRASE"
    ''' <summary>
    ''' Says what ProcessVisualization removes when an element yields no visualization. ExcludeChart
    ''' and ExcludeParentTable have their own cases there; ExcludeElement, and any other value,
    ''' falls to the generic container deletion.
    ''' </summary>
    Friend Enum MicrosoftWordReportVisualizationReportElementExclusionBehavior As Byte
      ExcludeElement
      ExcludeChart
      ExcludeParentTable
    End Enum

    ''' <summary>
    ''' One marker phrase found in the document: the content that holds it, its raw text, and the
    ''' code and parameters that the TemplateBasedReport helpers parse from that text. Subclasses
    ''' fix the prefix and suffix for their kind and check in Validate that the report defines an
    ''' element with the parsed code.
    ''' </summary>
    Private MustInherit Class ReportElementPhrase
      Implements Io.MicrosoftWordDocument.ISortableDocumentContentHolder

      Private _Content As Io.MicrosoftWordDocument.DocumentContent = Nothing
      Private _Phrase As String = String.Empty
      Private _Prefix As String = String.Empty
      Private _Suffix As String = String.Empty
      Private _Code As String = String.Empty
      Private _Parameters() As String = Nothing

      ''' <summary>
      ''' Gives the document's sorting helpers the same content object as Content, so phrases can be
      ''' ordered by where they were found.
      ''' </summary>
      Private ReadOnly Property SortContent As Io.MicrosoftWordDocument.DocumentContent Implements Io.MicrosoftWordDocument.ISortableDocumentContentHolder.SortContent
        Get
          Return Me._Content
        End Get
      End Property

      Friend MustOverride Sub Validate(pReport As TemplateBasedReport)

      Friend ReadOnly Property Content As Io.MicrosoftWordDocument.DocumentContent
        Get
          Return Me._Content
        End Get
      End Property

      Friend ReadOnly Property Phrase As String
        Get
          Return Me._Phrase
        End Get
      End Property

      Friend ReadOnly Property Prefix As String
        Get
          Return Me._Prefix
        End Get
      End Property

      Friend ReadOnly Property Suffix As String
        Get
          Return Me._Suffix
        End Get
      End Property

      Friend ReadOnly Property Code As String
        Get
          Return Me._Code
        End Get
      End Property

      Friend ReadOnly Property Parameters As String()
        Get
          Return Me._Parameters
        End Get
      End Property

      ''' <summary>
      ''' Joins the parsed parameters back together with the phrase part separator; for example,
      ''' parameters "a" and "b" become "a", separator, "b".
      ''' </summary>
      Friend ReadOnly Property ParameterText As String
        Get
          Return String.Join(TemplateBasedReport.ReportElementPhrasePartSeparator, Me.Parameters)
        End Get
      End Property

      ''' <summary>
      ''' Stores the values as given. The subclass constructors compute code and parameters from the
      ''' phrase text before this runs.
      ''' </summary>
      Friend Sub New(pContent As Io.MicrosoftWordDocument.DocumentContent, pPhrase As String, pPrefix As String, pSuffix As String, pCode As String, pParameters() As String)
        Me._Content = pContent
        Me._Phrase = pPhrase
        Me._Prefix = pPrefix
        Me._Suffix = pSuffix
        Me._Code = pCode
        Me._Parameters = pParameters
      End Sub

    End Class

    ''' <summary>
    ''' Marker for a visualization element, which the phrase's own content is replaced with.
    ''' </summary>
    Private Class VisualizationReportElementPhrase
      Inherits ReportElementPhrase

      Friend Sub New(pContent As Io.MicrosoftWordDocument.DocumentContent, pPhrase As String)
        MyBase.New(pContent, pPhrase, TemplateBasedReport.VisualizationReportElementPhrasePrefix, TemplateBasedReport.VisualizationReportElementPhraseSuffix,
                   TemplateBasedReport.GetVisualizationReportElementCode(pPhrase),
                   TemplateBasedReport.GetVisualizationReportElementParameters(pPhrase))
      End Sub

      ''' <summary>
      ''' Fails the whole template when no visualization element with the parsed code exists, before
      ''' any content is changed.
      ''' </summary>
      Friend Overrides Sub Validate(pReport As TemplateBasedReport)
        If pReport.GetElementByCode(Of VisualizationReportElement)(Code) Is Nothing Then Throw New Exception("A visualization report element with code '" & Code & "' does not exist.")
      End Sub
    End Class

    ''' <summary>
    ''' Marker that opens or closes a repeated area. Openings and closings share a code and differ
    ''' only in what IsRepeaterReportElementClosingPhrase reads from the text.
    ''' </summary>
    Private Class RepeaterReportElementPhrase
      Inherits ReportElementPhrase

      Private _IsClosingPhrase As Boolean = False

      Friend ReadOnly Property IsClosingPhrase As Boolean
        Get
          Return Me._IsClosingPhrase
        End Get
      End Property

      Friend Sub New(pContent As Io.MicrosoftWordDocument.DocumentContent, pPhrase As String)
        MyBase.New(pContent, pPhrase, TemplateBasedReport.RepeaterReportElementPhrasePrefix, TemplateBasedReport.RepeaterReportElementPhraseSuffix,
                   TemplateBasedReport.GetRepeaterReportElementCode(pPhrase),
                   TemplateBasedReport.GetRepeaterReportElementParameters(pPhrase))
        ' Set once from the raw text. ValidateReportTemplate and the pair search use it to tell
        ' openings from closings.
        Me._IsClosingPhrase = TemplateBasedReport.IsRepeaterReportElementClosingPhrase(pPhrase)
      End Sub

      Friend Overrides Sub Validate(pReport As TemplateBasedReport)
        If pReport.GetElementByCode(Of RepeaterReportElement)(Code) Is Nothing Then Throw New Exception("A repeater report element with code '" & Code & "' does not exist.")
      End Sub
    End Class

    ''' <summary>
    ''' An opening and a closing repeater phrase with the same code, plus the run range they bound,
    ''' which ProcessRepeater deletes, repeats or strips.
    ''' </summary>
    Private Class RepeaterReportElementPhrasePair
      Private _OpeningPhrase As RepeaterReportElementPhrase
      Private _ClosingPhrase As RepeaterReportElementPhrase
      Private _Range As Io.MicrosoftWordDocument.DocumentRunRange

      Friend Sub New(pOpeningPhrase As RepeaterReportElementPhrase, pClosingPhrase As RepeaterReportElementPhrase)
        Me._OpeningPhrase = pOpeningPhrase
        Me._ClosingPhrase = pClosingPhrase
        ' Both phrases must have been found as document runs, or DirectCast throws.
        ' IsolateReportElementPhrases runs first for this reason, so each phrase can be treated as
        ' one run.
        Me._Range = New Io.MicrosoftWordDocument.DocumentRunRange(DirectCast(pOpeningPhrase.Content, Io.MicrosoftWordDocument.DocumentRun), DirectCast(pClosingPhrase.Content, Io.MicrosoftWordDocument.DocumentRun))
      End Sub

      Friend ReadOnly Property OpeningPhrase As RepeaterReportElementPhrase
        Get
          Return Me._OpeningPhrase
        End Get
      End Property

      Friend ReadOnly Property ClosingPhrase As RepeaterReportElementPhrase
        Get
          Return Me._ClosingPhrase
        End Get
      End Property

      Friend ReadOnly Property Range As Io.MicrosoftWordDocument.DocumentRunRange
        Get
          Return Me._Range
        End Get
      End Property
    End Class

    ''' <summary>
    ''' Marker that opens or closes a conditional area, built like the repeater phrase but checked
    ''' against condition elements.
    ''' </summary>
    Private Class ConditionReportElementPhrase
      Inherits ReportElementPhrase

      Private _IsClosingPhrase As Boolean = False

      Friend ReadOnly Property IsClosingPhrase As Boolean
        Get
          Return Me._IsClosingPhrase
        End Get
      End Property

      Friend Sub New(pContent As Io.MicrosoftWordDocument.DocumentContent, pPhrase As String)
        MyBase.New(pContent, pPhrase, TemplateBasedReport.ConditionReportElementPhrasePrefix, TemplateBasedReport.ConditionReportElementPhraseSuffix,
                   TemplateBasedReport.GetConditionReportElementCode(pPhrase),
                   TemplateBasedReport.GetConditionReportElementParameters(pPhrase))
        Me._IsClosingPhrase = TemplateBasedReport.IsConditionReportElementClosingPhrase(pPhrase)
      End Sub

      Friend Overrides Sub Validate(pReport As TemplateBasedReport)
        If pReport.GetElementByCode(Of ConditionReportElement)(Code) Is Nothing Then Throw New Exception("A condition report element with code '" & Code & "' does not exist.")
      End Sub
    End Class

    ''' <summary>
    ''' Opening and closing condition phrases with the run range between them, which
    ''' ProcessCondition strips or deletes as a whole.
    ''' </summary>
    Private Class ConditionReportElementPhrasePair

      Private _OpeningPhrase As ConditionReportElementPhrase
      Private _ClosingPhrase As ConditionReportElementPhrase
      Private _Range As Io.MicrosoftWordDocument.DocumentRunRange

      Friend Sub New(pOpeningPhrase As ConditionReportElementPhrase, pClosingPhrase As ConditionReportElementPhrase)
        Me._OpeningPhrase = pOpeningPhrase
        Me._ClosingPhrase = pClosingPhrase
        Me._Range = New Io.MicrosoftWordDocument.DocumentRunRange(DirectCast(pOpeningPhrase.Content, Io.MicrosoftWordDocument.DocumentRun), DirectCast(pClosingPhrase.Content, Io.MicrosoftWordDocument.DocumentRun))
      End Sub

      Friend ReadOnly Property OpeningPhrase As ConditionReportElementPhrase
        Get
          Return Me._OpeningPhrase
        End Get
      End Property

      Friend ReadOnly Property ClosingPhrase As ConditionReportElementPhrase
        Get
          Return Me._ClosingPhrase
        End Get
      End Property

      Friend ReadOnly Property Range As Io.MicrosoftWordDocument.DocumentRunRange
        Get
          Return Me._Range
        End Get
      End Property

    End Class

#End Region

    ''' <summary>
    ''' Persisted through EntityProperty and exposed through ICultureAwareReport as an expression
    ''' rather than a fixed name.
    ''' </summary>
    <EntityProperty()>
    Friend Property CultureName As Expression = Nothing Implements ICultureAwareReport.CultureName

    Friend Overrides Function GetDefaultFileType() As Io.FileType
      Return Io.FileType.MicrosoftWordDocument
    End Function

    ''' <summary>
    ''' Whatever output types the Word document class can produce are the report's supported types.
    ''' </summary>
    Friend Overrides Function GetSupportedFileTypes() As IEnumerable(Of Io.FileType)
      Return Io.MicrosoftWordDocument.GetSupportedOutputFileTypes()
    End Function

    ''' <summary>
    ''' Fills the templates into one Word document, validates it, replaces all phrases, and wraps
    ''' the result with the current task's parameter values and the report's expiry time.
    ''' </summary>
    Protected Overrides Function CreateReportDocument(pFileType As Io.FileType, pTitle As String) As ReportDocument
      Dim lTemplates As IEnumerable(Of ReportTemplate) = Nothing

      lTemplates = Me.GetTemplates()

      ' The first template opens the document, so an empty template list makes First throw. The
      ' document is disposed when the Using block ends, after its content has been taken.
      Using lDocument As New Io.MicrosoftWordDocument(lTemplates.First().Content)
        ' The remaining templates are appended in order, starting at index 1 because index 0
        ' already opened the document.
        For lIndex = 1 To lTemplates.Count - 1
          lDocument.Append(lTemplates(lIndex).Content)
        Next

        ' Phrases are split into runs of their own before any search, because validation and
        ' processing treat each phrase's content as a single run.
        MicrosoftWordReport.IsolateReportElementPhrases(lDocument)

        ' Validation comes before any change, so a template with an unknown code or badly nested
        ' areas fails without partial processing.
        Me.ValidateReportTemplate(lDocument)
        Me.ProcessReportElements(lDocument)

        ' The content is rendered in the requested file type while the document is still open
        ' inside the Using block.
        Return New ReportDocument(Me, pTitle, pFileType, lDocument.GetContent(pFileType), Execution.TaskExecutionContext.Current.GetReportParameterValues(), Me.GetEffectiveReportDocumentExpirationDateTimeUtc())
      End Using
    End Function

    ''' <summary>
    ''' Rejects the template if any phrase names a missing element, or if repeater or condition
    ''' areas do not nest properly. Repeaters and conditions are checked on separate stacks, so this
    ''' pass does not relate one kind's areas to the other's.
    ''' </summary>
    Private Sub ValidateReportTemplate(pDocument As Io.MicrosoftWordDocument)
      Dim lLines As New List(Of String)()
      Dim lParagraphs As New List(Of String)()
      Dim lRows As New List(Of String)()
      Dim lPhrases As New List(Of ReportElementPhrase)()
      Dim lOpeningPhrases As New Stack(Of String)()
      Dim lVisualizationPhrases As IEnumerable(Of VisualizationReportElementPhrase) = Nothing
      Dim lRepeaterPhrases As IEnumerable(Of RepeaterReportElementPhrase) = Nothing
      Dim lConditionPhrases As IEnumerable(Of ConditionReportElementPhrase) = Nothing

      ' All three kinds are collected in document order per kind, only so each can run its own
      ' Validate.
      lVisualizationPhrases = Me.GetReportElementPhrases(Of VisualizationReportElementPhrase)(pDocument)
      lRepeaterPhrases = Me.GetReportElementPhrases(Of RepeaterReportElementPhrase)(pDocument)
      lConditionPhrases = Me.GetReportElementPhrases(Of ConditionReportElementPhrase)(pDocument)

      lPhrases.AddRange(lVisualizationPhrases)
      lPhrases.AddRange(lRepeaterPhrases)
      lPhrases.AddRange(lConditionPhrases)

      ' The first phrase with an unknown code throws and ends validation.
      For Each lPhrase In lPhrases
        lPhrase.Validate(Me)
      Next

      ' Stack of open repeater codes, in document order. For example, the sequence open A, open B,
      ' close A finds B on top and throws "closed unexpectedly".
      lOpeningPhrases.Clear()
      For Each lPhrase In Me.GetRepeaterReportElementPhrases(pDocument)
        If lPhrase.IsClosingPhrase = True Then
          'The phrase closes an area.
          If lOpeningPhrases.Count = 0 Then
            'No repeater has been opened yet.
            Throw New Exception($"Repeater element '{lPhrase.Code}' is closed unexpectedly.")
          Else
            'At least one repeater has been opened.
            If lOpeningPhrases.Peek() = lPhrase.Code Then
              'The closed repeater is the top-most one.
              lOpeningPhrases.Pop()

              ' After popping, the same code still on the stack means an area was opened inside
              ' itself. For example, open A, open A, close A pops one A and finds the other.
              If lOpeningPhrases.Contains(lPhrase.Code) Then
                'The closed repeater is nested in the same repeater.
                Throw New Exception($"Repeater element '{lPhrase.Code}' is nested in itself.")
              End If
            Else
              'The closed repeater is not the top-most one.
              Throw New Exception($"Repeater element '{lPhrase.Code}' is closed unexpectedly.")
            End If
          End If
        Else
          'The phrase opens an area.
          lOpeningPhrases.Push(lPhrase.Code)
        End If
      Next

      ' Anything left on the stack was never closed; the message names the innermost one.
      If lOpeningPhrases.Count <> 0 Then
        'At least one repeat has not been closed.
        Throw New Exception($"Repeater element '{lOpeningPhrases.Peek()}' is not closed.")
      End If

      ' The same stack check again, this time for condition phrases.
      lOpeningPhrases.Clear()
      For Each lPhrase In Me.GetConditionReportElementPhrases(pDocument)
        If lPhrase.IsClosingPhrase = True Then
          'The phrase closes an area.
          If lOpeningPhrases.Count = 0 Then
            'No condition has been opened yet.
            Throw New Exception($"Condition element '{lPhrase.Code}' is closed unexpectedly.")
          Else
            'At least one condition has been opened.
            If lOpeningPhrases.Peek() = lPhrase.Code Then
              'The closed condition is the top-most one.
              lOpeningPhrases.Pop()
            Else
              'The closed condition is not the top-most one.
              Throw New Exception($"Condition element '{lPhrase.Code}' is closed unexpectedly.")
            End If

            ' For a mismatched closing, the Else branch above has already thrown, so this check
            ' only runs after a successful pop.
            If lOpeningPhrases.Contains(lPhrase.Code) Then
              'The closed condition is nested in the same condition.
              Throw New Exception($"Condition element '{lPhrase.Code}' is nested in itself.")
            End If
          End If
        Else
          'The phrase opens an area.
          lOpeningPhrases.Push(lPhrase.Code)
        End If
      Next

      If lOpeningPhrases.Count <> 0 Then
        'At least one condition has not been closed.
        Throw New Exception($"Condition element '{lOpeningPhrases.Peek()}' is not closed.")
      End If
    End Sub

    ''' <summary>
    ''' Each pass asks the document afresh for the next phrase of any kind and hands it to
    ''' ProcessReportElement. The loop ends only when FindNextContent reports no further match.
    ''' </summary>
    Private Sub ProcessReportElements(pDocument As Io.MicrosoftWordDocument)
      Dim lPhrase As ReportElementPhrase = Nothing

      Do
        lPhrase = GetNextReportElementPhrase(Of ReportElementPhrase)(pDocument)
        If lPhrase Is Nothing Then
          Exit Do
        End If

        Me.ProcessReportElement(pDocument, lPhrase)
      Loop
    End Sub

    ''' <summary>
    ''' The same loop limited to one repeated copy, so nested phrases are handled with that copy's
    ''' cross product active.
    ''' </summary>
    Private Sub ProcessReportElements(pDocument As Io.MicrosoftWordDocument, pRange As Io.MicrosoftWordDocument.DocumentRunRange)
      Dim lPhrase As ReportElementPhrase = Nothing

      Do
        ' The search is bounded by the range's start and end runs, so phrases in other copies are
        ' not touched.
        lPhrase = GetNextReportElementPhrase(Of ReportElementPhrase)(pDocument, pRange)
        If lPhrase Is Nothing Then
          Exit Do
        End If

        Me.ProcessReportElement(pDocument, lPhrase)
      Loop
    End Sub

    ''' <summary>
    ''' Dispatches on the exact runtime type, so only the three concrete phrase classes are handled;
    ''' any other type is ignored.
    ''' </summary>
    Private Sub ProcessReportElement(pDocument As Io.MicrosoftWordDocument, pPhrase As ReportElementPhrase)
      Select Case pPhrase.GetType()
        Case GetType(ConditionReportElementPhrase)
          Me.ProcessCondition(pDocument, DirectCast(pPhrase, ConditionReportElementPhrase))

        Case GetType(RepeaterReportElementPhrase)
          Me.ProcessRepeater(pDocument, DirectCast(pPhrase, RepeaterReportElementPhrase))

        Case GetType(VisualizationReportElementPhrase)
          Me.ProcessVisualization(pDocument, DirectCast(pPhrase, VisualizationReportElementPhrase))

      End Select
    End Sub

    ''' <summary>
    ''' Finds the area for this repeater code, asks the element for its cross products, then
    ''' deletes, or copies and fills, the area. A closing phrase, or an opening without a closing,
    ''' leaves the document unchanged here.
    ''' </summary>
    Private Sub ProcessRepeater(pDocument As Io.MicrosoftWordDocument, pPhrase As RepeaterReportElementPhrase)
      Dim lElement As RepeaterReportElement = Nothing
      Dim lGroup As ReportElementGroup = Nothing

      Dim lOpeningPhrasePair As RepeaterReportElementPhrasePair = Nothing
      Dim lRanges As IEnumerable(Of Io.MicrosoftWordDocument.DocumentRunRange) = Nothing

      If pPhrase.IsClosingPhrase = False Then
        'The element is an opening element.
        'NOTE: Starting from an opening element avoids processing more than once.
        lOpeningPhrasePair = GetNextRepeaterReportElementPhrasePair(pDocument, pPhrase)
        ' The pair search can return Nothing when no matching closing phrase follows the opening
        ' one.
        If lOpeningPhrasePair IsNot Nothing Then
          With MyBase.GetElementInfoByCode(pPhrase.Code)
            lElement = DirectCast(.Element, RepeaterReportElement)
            lGroup = .Group
          End With

          ' The element evaluates against its group and passes the cross products to this
          ' callback, where all document changes happen.
          lElement.EvaluateCrossProducts(lGroup, Sub(pCrossProducts As IEnumerable(Of RepeaterReportElement.RepeatedCrossProduct))
                                                   If pCrossProducts.Count() = 0 Then
                                                     '• Remove elements in ranges without content and delete ranges without content (like a FOR EACH in VB.NET)
                                                     pDocument.DeleteRange(lOpeningPhrasePair.Range)
                                                   Else
                                                     '• Make a copy of the range for each entry in the table and process them for each copy. The order of process is important in order to maintain correct run indexes.
                                                     lRanges = pDocument.RepeatRange(lOpeningPhrasePair.Range, pCrossProducts.Count())
                                                     ' Copy lIndex is filled with cross product lIndex.
                                                     ' For example, with three products, copy 0 is
                                                     ' flagged as first and copy 2 as last.
                                                     For lIndex = 0 To pCrossProducts.Count() - 1
                                                       ' The activated context is disposed after each copy,
                                                       ' so the next copy is processed with its own product
                                                       ' only.
                                                       Using lRepeatedReportContext As RepeaterReportElement.RepeatedCrossProduct.ActivatedRepeatedCrossProductContext = pCrossProducts(lIndex).CreateActivatedContext(lIndex = 0, lIndex = pCrossProducts.Count() - 1)
                                                         Me.ProcessReportElements(pDocument, lRanges(lIndex))
                                                       End Using
                                                     Next

                                                     ' After every copy is filled, the repeater markers
                                                     ' are stripped from each copy.
                                                     For Each lRange In lRanges
                                                       pDocument.StripRange(lRange)
                                                     Next
                                                   End If
                                                 End Sub)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Keeps or removes the text between a condition's opening and closing phrases, based on a
    ''' single evaluation of the element against its group.
    ''' </summary>
    Private Sub ProcessCondition(pDocument As Io.MicrosoftWordDocument, pPhrase As ConditionReportElementPhrase)
      Dim lElement As ConditionReportElement = Nothing
      Dim lGroup As ReportElementGroup = Nothing

      Dim lOpeningPhrasePair As ConditionReportElementPhrasePair = Nothing

      If pPhrase.IsClosingPhrase = False Then
        'The element is an opening element.
        'NOTE: Starting from an opening element avoids processing more than once.
        lOpeningPhrasePair = GetNextConditionReportElementPhrasePair(pDocument, pPhrase)
        If lOpeningPhrasePair IsNot Nothing Then
          ' The element info is looked up by the phrase's code, which validation has already
          ' checked exists.
          With MyBase.GetElementInfoByCode(pPhrase.Code)
            lElement = DirectCast(.Element, ConditionReportElement)
            lGroup = .Group
          End With

          ' True keeps the content and removes only the markers; False removes the whole range,
          ' markers included.
          If lElement.Evaluate(lGroup) = True Then
            '• Remove elements in ranges without content and strip ranges that do have content (as a condition in VB.NET).
            pDocument.StripRange(lOpeningPhrasePair.Range)
          Else
            '• Remove ranges in ranges without content and also delete all ranges without content (as a condition in VB.NET).
            pDocument.DeleteRange(lOpeningPhrasePair.Range)
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Splits runs so that each match of the repeater, condition and visualization patterns can be
    ''' addressed as whole document content.
    ''' </summary>
    Private Shared Sub IsolateReportElementPhrases(pDocument As Io.MicrosoftWordDocument)
      pDocument.IsolateRuns(TemplateBasedReport.RepeaterReportElementPhrasePattern)
      pDocument.IsolateRuns(TemplateBasedReport.ConditionReportElementPhrasePattern)
      pDocument.IsolateRuns(TemplateBasedReport.VisualizationReportElementPhrasePattern)
    End Sub

    ''' <summary>
    ''' Chooses which phrase patterns to search for, based on whether each phrase class is
    ''' compatible with T as judged by Data.TypeSupporter.IsCompatible. ProcessReportElements passes
    ''' the base class and expects all three kinds.
    ''' </summary>
    Private Shared Function GetReportElementPatterns(Of T)() As String()
      Dim lType As Type = GetType(T)
      Dim lPatterns As New List(Of String)()

      If Data.TypeSupporter.IsCompatible(GetType(VisualizationReportElementPhrase), lType) = True Then
        lPatterns.Add(TemplateBasedReport.VisualizationReportElementPhrasePattern)
      End If

      If Data.TypeSupporter.IsCompatible(GetType(RepeaterReportElementPhrase), lType) = True Then
        lPatterns.Add(TemplateBasedReport.RepeaterReportElementPhrasePattern)
      End If

      If Data.TypeSupporter.IsCompatible(GetType(ConditionReportElementPhrase), lType) = True Then
        lPatterns.Add(TemplateBasedReport.ConditionReportElementPhrasePattern)
      End If

#If DEBUG Then
      ' In debug builds, execution breaks here when T matches no phrase class, because an empty
      ' pattern list could find nothing.
      If lPatterns.Count() = 0 Then
        Stop
      End If
#End If

      Return lPatterns.ToArray()
    End Function

    ''' <summary>
    ''' The key is the pattern that matched, compared by string value, and selects which phrase
    ''' class to build from the matched content and its text.
    ''' </summary>
    Private Shared Function GetReportElementPhrase(pContent As KeyValuePair(Of String, Io.MicrosoftWordDocument.DocumentContent)) As Object
      Select Case pContent.Key
        Case TemplateBasedReport.VisualizationReportElementPhrasePattern
          Return New VisualizationReportElementPhrase(pContent.Value, pContent.Value.Text)

        Case TemplateBasedReport.RepeaterReportElementPhrasePattern
          Return New RepeaterReportElementPhrase(pContent.Value, pContent.Value.Text)

        Case TemplateBasedReport.ConditionReportElementPhrasePattern
          Return New ConditionReportElementPhrase(pContent.Value, pContent.Value.Text)

        Case Else
          Throw New Exception($"The pattern '{pContent.Key}' does not match a report element phrase pattern.")

      End Select
    End Function

    ''' <summary>
    ''' Builds a phrase for every match of T's patterns in document order, then keeps only those of
    ''' type T.
    ''' </summary>
    Private Shared Function GetReportElementPhrases(Of T As ReportElementPhrase)(pDocument As Io.MicrosoftWordDocument) As IEnumerable(Of T)
      Dim lPhrases As New List(Of ReportElementPhrase)()

      For Each lContent In pDocument.FindContent(MicrosoftWordReport.GetReportElementPatterns(Of T)())
        lPhrases.Add(DirectCast(GetReportElementPhrase(lContent), ReportElementPhrase))
      Next

      ' OfType drops phrases of other kinds when T's patterns also match them.
      Return lPhrases.OfType(Of T)()
    End Function

    ''' <summary>
    ''' Returns Nothing when the document holds no further match for T's patterns.
    ''' </summary>
    Private Shared Function GetNextReportElementPhrase(Of T As ReportElementPhrase)(pDocument As Io.MicrosoftWordDocument) As T
      Dim lContent As KeyValuePair(Of String, Io.MicrosoftWordDocument.DocumentContent) = Nothing

      If pDocument.FindNextContent(MicrosoftWordReport.GetReportElementPatterns(Of T)(), lContent) = True Then
        Return CType(GetReportElementPhrase(lContent), T)
      Else
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Like the overload above, but FindNextContent only looks between the range's start and end
    ''' runs.
    ''' </summary>
    Private Shared Function GetNextReportElementPhrase(Of T As ReportElementPhrase)(pDocument As Io.MicrosoftWordDocument, pRange As Io.MicrosoftWordDocument.DocumentRunRange) As T
      Dim lContent As KeyValuePair(Of String, Io.MicrosoftWordDocument.DocumentContent) = Nothing

      If pDocument.FindNextContent(MicrosoftWordReport.GetReportElementPatterns(Of T)(), pRange.StartRun, pRange.EndRun, lContent) = True Then
        Return CType(GetReportElementPhrase(lContent), T)
      Else
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Places the visualization of the phrase's element where the phrase stands; an element without
    ''' content is excluded as its exclusion settings say.
    ''' </summary>
    Private Sub ProcessVisualization(pDocument As Io.MicrosoftWordDocument, pPhrase As VisualizationReportElementPhrase)
      ' The element is looked up by the phrase's code, which validation has already checked
      ' exists.
      Dim lReportElementInfo As ReportElementInformation = GetElementInfoByCode(pPhrase.Code)
      Dim lVisualizationReportElement As VisualizationReportElement = lReportElementInfo.Element.CastAs(Of VisualizationReportElement)()
      Dim lResult As VisualizationReportElement.VisualizationReportElementCreationResult = Nothing
      Dim lReference As Io.MicrosoftWordDocument.DocumentContentContainerReference = pPhrase.Content.ContainerReference

      ' Graphic elements placed in a picture get the picture's width and height as named values;
      ' every other case is created without size hints.
      If TypeOf lVisualizationReportElement Is GraphicVisualizationReportElement AndAlso TypeOf lReference Is Io.MicrosoftWordDocument.DocumentPictureReference Then
        With DirectCast(lReference, Io.MicrosoftWordDocument.DocumentPictureReference)
          lResult = lVisualizationReportElement.Create(lReportElementInfo.Group, Data.NamedValue.FromScalar("Width", .Width), Data.NamedValue.FromScalar("Height", .Height))
        End With
      Else
        lResult = lVisualizationReportElement.Create(lReportElementInfo.Group)
      End If

      ' On success the content takes the rendered visualization, and the method returns before any
      ' exclusion is applied.
      If lResult.Type = VisualizationReportElement.VisualizationReportElementCreationResultType.Success Then
        pDocument.SetContainerContent(lReference, lResult.Visualization)
        ' The picture's tag is cleared once its content has been replaced.
        If TypeOf lReference Is Io.MicrosoftWordDocument.DocumentPictureReference Then pDocument.SetPictureTag(DirectCast(lReference, Io.MicrosoftWordDocument.DocumentPictureReference), String.Empty)
        Return
      End If

      ' Only when creation did not succeed. The element's exclusion settings must be the
      ' Word-specific settings type for CastAs to work.
      Select Case lVisualizationReportElement.ExclusionSettings.CastAs(Of MicrosoftWordReportVisualizationReportElementExclusionSettings)().ExclusionBehavior
        Case MicrosoftWordReportVisualizationReportElementExclusionBehavior.ExcludeChart
          ' Requires the phrase to sit in a chart, since the reference is cast to a chart
          ' reference; replacement text is passed on when the result has any.
          pDocument.DeleteContainerChart(DirectCast(lReference, Io.MicrosoftWordDocument.DocumentChartReference), lResult.HasReplacementText, lResult.ReplacementText)
        Case MicrosoftWordReportVisualizationReportElementExclusionBehavior.ExcludeParentTable
          ' Requires the phrase's container to be a run, which is cast before the enclosing table
          ' is removed.
          pDocument.DeleteContainerParentTable(DirectCast(lReference, Io.MicrosoftWordDocument.DocumentRunReference), lResult.HasReplacementText, lResult.ReplacementText)
        Case Else
          pDocument.DeleteContainer(lReference, lResult.HasReplacementText, lResult.ReplacementText)
      End Select
    End Sub

    ''' <summary>
    ''' The first area that opens with the phrase's code, up to the next phrase that closes it.
    ''' </summary>
    Private Shared Function GetNextRepeaterReportElementPhrasePair(pDocument As Io.MicrosoftWordDocument, pPhrase As RepeaterReportElementPhrase) As RepeaterReportElementPhrasePair
      ' Rescans the whole document, so the pair starts at the first opening phrase with this code
      ' rather than at pPhrase's own position.
      Dim lPhrases As List(Of RepeaterReportElementPhrase) = GetRepeaterReportElementPhrases(pDocument).ToList
      Dim lOpening = lPhrases.FirstOrDefault(Function(p) Not p.IsClosingPhrase AndAlso p.Code = pPhrase.Code)
      If lOpening Is Nothing Then Return Nothing
      ' Takes the first closing phrase with the same code after the opening. Validation forbids an
      ' area nested in itself, so this is its matching close. For example, in open A, open B,
      ' close B, close A, the search for A skips to index 1 and finds close A at index 3.
      Dim lClosing = lPhrases.Skip(lPhrases.IndexOf(lOpening) + 1).FirstOrDefault(Function(p) p.IsClosingPhrase AndAlso p.Code = pPhrase.Code)
      If lClosing Is Nothing Then Return Nothing
      Return New RepeaterReportElementPhrasePair(lOpening, lClosing)
    End Function

    ''' <summary>
    ''' Pairs condition phrases the same way: the first opening with the code, then the first
    ''' closing with that code after it.
    ''' </summary>
    Private Shared Function GetNextConditionReportElementPhrasePair(pDocument As Io.MicrosoftWordDocument, pPhrase As ConditionReportElementPhrase) As ConditionReportElementPhrasePair
      Dim lPhrases As List(Of ConditionReportElementPhrase) = GetConditionReportElementPhrases(pDocument).ToList
      Dim lOpening = lPhrases.FirstOrDefault(Function(p) Not p.IsClosingPhrase AndAlso p.Code = pPhrase.Code)
      If lOpening Is Nothing Then Return Nothing
      Dim lClosing = lPhrases.Skip(lPhrases.IndexOf(lOpening) + 1).FirstOrDefault(Function(p) p.IsClosingPhrase AndAlso p.Code = pPhrase.Code)
      If lClosing Is Nothing Then Return Nothing
      Return New ConditionReportElementPhrasePair(lOpening, lClosing)
    End Function

    ''' <summary>
    ''' Typed shortcut used by validation and the pair search to list every repeater phrase in
    ''' document order.
    ''' </summary>
    Private Shared Function GetRepeaterReportElementPhrases(pDocument As Io.MicrosoftWordDocument) As IEnumerable(Of RepeaterReportElementPhrase)
      Return GetReportElementPhrases(Of RepeaterReportElementPhrase)(pDocument)
    End Function

    Private Shared Function GetConditionReportElementPhrases(pDocument As Io.MicrosoftWordDocument) As IEnumerable(Of ConditionReportElementPhrase)
      Return GetReportElementPhrases(Of ConditionReportElementPhrase)(pDocument)
    End Function

  End Class
End Namespace
