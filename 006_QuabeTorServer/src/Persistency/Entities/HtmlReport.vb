' Turns an HTML template into a finished report by finding report element phrases in its text,
' checking them, and replacing them with evaluated content. CreateReportDocument runs a fixed
' sequence. It isolates phrases into their own text nodes, validates every phrase and the nesting
' of repeater and condition blocks, then keeps processing the earliest remaining phrase until none
' are left. Finally it saves the document to a temporary file whose bytes become the report. The
' nested phrase classes parse a matched phrase into a code and parameters and keep the document
' content where it was found, and the pair classes join an opening and a closing phrase into a
' document range. Repeaters run the same processing loop again on separate copies of their
' content, one per evaluated cross product, before splicing the copies back into the main
' document.
Imports System.IO
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Mapping
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Runtime

Namespace Persistency.Entities
  ''' <summary>
  ''' Report entity whose template is a single HTML document; its page size and orientation only
  ''' matter when the filled document is saved, and its culture expression is exposed through
  ''' ICultureAwareReport.
  ''' </summary>
  Friend Class HtmlReport
    Inherits TemplateBasedReport
    Implements ICultureAwareReport

#Region "Nested Types"
    ''' <summary>
    ''' Byte-backed choice of what to do when a visualization cannot be created;
    ''' ProcessVisualization handles only ExcludeElement and throws for any other value.
    ''' </summary>
    Friend Enum HtmlReportVisualizationReportElementExclusionBehavior As Byte

      ''' <summary>Removes the element from the document.</summary>
      ExcludeElement = 0
    End Enum

    ''' <summary>
    ''' Base for one phrase found in the template: it ties the document content where the match was
    ''' found to the raw phrase text and to the code and parameters parsed from it, while each
    ''' subclass supplies its own prefix, suffix and parsing helpers and decides in Validate which
    ''' elements and locations are allowed.
    ''' </summary>
    Private MustInherit Class ReportElementPhrase

      Friend Sub New(ByVal pContent As HtmlDocument.DocumentContent,
                     ByVal pPhrase As String,
                     ByVal pPrefix As String,
                     ByVal pSuffix As String,
                     ByVal pCode As String,
                     ByVal pParameters As String())

        _Content = pContent
        _Phrase = pPhrase
        _Prefix = pPrefix
        _Suffix = pSuffix
        _Code = pCode
        _Parameters = pParameters

      End Sub

      ''' <summary>
      ''' Throws when the code does not name an element of the matching kind in the report, or when
      ''' the phrase sits in a location that kind cannot fill; ValidateReportTemplate calls it for
      ''' each phrase before any processing starts.
      ''' </summary>
      Friend MustOverride Sub Validate(ByVal pReport As TemplateBasedReport)

#Region "Properties"
      Private _Content As HtmlDocument.DocumentContent = Nothing
      Friend ReadOnly Property Content As HtmlDocument.DocumentContent
        Get
          Return _Content
        End Get
      End Property

      Private _Phrase As String = String.Empty
      Friend ReadOnly Property Phrase As String
        Get
          Return _Phrase
        End Get
      End Property

      Private _Prefix As String = String.Empty
      Friend ReadOnly Property Prefix As String
        Get
          Return _Prefix
        End Get
      End Property

      Private _Suffix As String = String.Empty
      Friend ReadOnly Property Suffix As String
        Get
          Return _Suffix
        End Get
      End Property

      Private _Code As String = String.Empty
      Friend ReadOnly Property Code As String
        Get
          Return _Code
        End Get
      End Property

      Private _Parameters As String() = Nothing
      Friend ReadOnly Property Parameters As String()
        Get
          Return _Parameters
        End Get
      End Property

      ''' <summary>
      ''' Joins the parsed parameters with the report's phrase part separator, so parameters a and b
      ''' come back as a, the separator, then b, in one string.
      ''' </summary>
      Friend ReadOnly Property ParameterText As String
        Get
          Return String.Join(TemplateBasedReport.ReportElementPhrasePartSeparator, Parameters)
        End Get
      End Property
#End Region

    End Class

    Private Class VisualizationReportElementPhrase
      Inherits ReportElementPhrase

      Friend Sub New(ByVal pContent As HtmlDocument.DocumentContent, ByVal pPhrase As String)
        ' Code and parameters are parsed once from the raw phrase here, so a phrase object does
        ' not follow later changes to the document; the processing loop re-queries the document to
        ' get fresh phrases.
        MyBase.New(pContent, pPhrase, VisualizationReportElementPhrasePrefix, VisualizationReportElementPhraseSuffix, GetVisualizationReportElementCode(pPhrase), GetVisualizationReportElementParameters(pPhrase))
      End Sub

      Friend Overrides Sub Validate(ByVal pReport As TemplateBasedReport)

        If pReport.GetElementByCode(Of VisualizationReportElement)(Code) Is Nothing Then
          Throw New Exception(
          String.Concat(
            "A visualization report element with code '",
            Code,
            "' does not exist."))
        End If

        ' The Select compares the exact runtime type, so an element whose type only derives from
        ' one of the listed types matches no case and passes without any location check.
        Select Case pReport.GetElementByCode(Of VisualizationReportElement)(Code).GetType()

          ' Expressions are accepted in document text or in attribute values; any other content
          ' kind, such as a picture, is rejected.
          Case GetType(ExpressionReportElement)
            If Not TypeOf Content Is HtmlDocument.DocumentText AndAlso
             Not TypeOf Content Is HtmlDocument.DocumentAttributeValue Then
              Throw New Exception("Expression report elements can only be referenced in document text or element attributes.")
            End If

          Case GetType(HyperlinkReportElement)
            If Not TypeOf Content Is HtmlDocument.DocumentText Then
              Throw New Exception("Hyperlink report elements can only be referenced in document text.")
            End If

          ' Charts are accepted in pictures or attribute values; in an attribute value the owning
          ' node must also carry non-empty width and height attributes, which ProcessVisualization
          ' later parses as the size to render.
          Case GetType(ChartReportElement)
            If Not TypeOf Content Is HtmlDocument.DocumentPicture AndAlso
             Not TypeOf Content Is HtmlDocument.DocumentAttributeValue Then
              Throw New Exception("Chart report elements can only be referenced in pictures.")
            End If

            If TypeOf Content Is HtmlDocument.DocumentAttributeValue Then
              With DirectCast(Content, HtmlDocument.DocumentAttributeValue)
                If .ContainerReference.Node.SourceNode.GetAttributeValue("width", String.Empty) = String.Empty OrElse .ContainerReference.Node.SourceNode.GetAttributeValue("height", String.Empty) = String.Empty Then
                  Throw New Exception("Chart report elements referenced in attribute values require a 'height' and a 'width' property on the node.")
                End If
              End With
            End If

          ' Images follow the same rule as charts, including the width and height requirement when
          ' they are placed in an attribute value.
          Case GetType(ImageReportElement)
            If Not TypeOf Content Is HtmlDocument.DocumentPicture AndAlso
             Not TypeOf Content Is HtmlDocument.DocumentAttributeValue Then
              Throw New Exception("Image report elements can only be referenced in pictures.")
            End If

            If TypeOf Content Is HtmlDocument.DocumentAttributeValue Then
              With DirectCast(Content, HtmlDocument.DocumentAttributeValue)
                If .ContainerReference.Node.SourceNode.GetAttributeValue("width", String.Empty) = String.Empty OrElse .ContainerReference.Node.SourceNode.GetAttributeValue("height", String.Empty) = String.Empty Then
                  Throw New Exception("Image report elements referenced in attribute values require a 'height' and a 'width' property on the node.")
                End If
              End With
            End If

        End Select

      End Sub

    End Class

    Private Class RepeaterReportElementPhrase
      Inherits ReportElementPhrase

      Friend Sub New(ByVal pContent As HtmlDocument.DocumentContent, ByVal pPhrase As String)
        MyBase.New(pContent, pPhrase, RepeaterReportElementPhrasePrefix, RepeaterReportElementPhraseSuffix, GetRepeaterReportElementCode(pPhrase), GetRepeaterReportElementParameters(pPhrase))
        ' Closing status is read from the raw phrase once and drives both the nesting check in
        ' ValidateReportTemplate and the pairing in GetRepeaterReportElementPhrasePairs.
        _IsClosingPhrase = IsRepeaterReportElementClosingPhrase(pPhrase)
      End Sub

      Friend Overrides Sub Validate(ByVal pReport As TemplateBasedReport)

        If pReport.GetElementByCode(Of RepeaterReportElement)(Code) Is Nothing Then
          Throw New Exception(
            String.Concat(
              "A repeater report element with code '",
              Code,
              "' does not exist."))
        End If

        ' Repeater phrases must sit in text because their pair becomes a range between two text
        ' nodes.
        If Not TypeOf Content Is HtmlDocument.DocumentText Then
          Throw New Exception("Repeater report elements can only be referenced in text.")
        End If

      End Sub

      Private _IsClosingPhrase As Boolean = False
      Friend ReadOnly Property IsClosingPhrase As Boolean
        Get
          Return _IsClosingPhrase
        End Get
      End Property

    End Class

    ''' <summary>
    ''' Matches an opening repeater phrase with a closing one and holds the range from the opening
    ''' phrase's text node to the closing one's; ProcessRepeater deletes, extracts or replaces
    ''' exactly this range.
    ''' </summary>
    Private Class RepeaterReportElementPhrasePair

      Friend Sub New(
        ByVal pOpeningPhrase As RepeaterReportElementPhrase,
        ByVal pClosingPhrase As RepeaterReportElementPhrase)

        _OpeningPhrase = pOpeningPhrase
        _ClosingPhrase = pClosingPhrase
        ' DirectCast throws InvalidCastException if either container node is not a
        ' DocumentTextNode; Validate only admits DocumentText content for repeater phrases, and
        ' validation runs before any pair is built.
        _Range =
        New HtmlDocument.DocumentRange(
          DirectCast(pOpeningPhrase.Content.ContainerReference.Node,
                     HtmlDocument.DocumentTextNode),
          DirectCast(pClosingPhrase.Content.ContainerReference.Node,
                     HtmlDocument.DocumentTextNode))
      End Sub

#Region "Properties"
      Private _OpeningPhrase As RepeaterReportElementPhrase = Nothing
      Friend ReadOnly Property OpeningPhrase As RepeaterReportElementPhrase
        Get
          Return _OpeningPhrase
        End Get
      End Property

      Private _ClosingPhrase As RepeaterReportElementPhrase = Nothing
      Friend ReadOnly Property ClosingPhrase As RepeaterReportElementPhrase
        Get
          Return _ClosingPhrase
        End Get
      End Property

      Private _Range As HtmlDocument.DocumentRange = Nothing
      Friend ReadOnly Property Range As HtmlDocument.DocumentRange
        Get
          Return _Range
        End Get
      End Property
#End Region

    End Class

    ''' <summary>
    ''' Phrase that opens or closes a condition block, parsed like a repeater phrase but with the
    ''' condition prefix, suffix and helpers.
    ''' </summary>
    Private Class ConditionReportElementPhrase
      Inherits ReportElementPhrase

      Friend Sub New(ByVal pContent As HtmlDocument.DocumentContent, ByVal pPhrase As String)
        MyBase.New(pContent, pPhrase, ConditionReportElementPhrasePrefix, ConditionReportElementPhraseSuffix, GetConditionReportElementCode(pPhrase), GetConditionReportElementParameters(pPhrase))
        _IsClosingPhrase = IsConditionReportElementClosingPhrase(pPhrase)
      End Sub

      Friend Overrides Sub Validate(ByVal pReport As TemplateBasedReport)

        If pReport.GetElementByCode(Of ConditionReportElement)(Code) Is Nothing Then
          Throw New Exception(
            String.Concat(
              "A condition report element with code '",
              Code,
              "' does not exist."))
        End If

        ' Condition phrases must sit in text, since their pairs build a range between text nodes.
        If Not TypeOf Content Is HtmlDocument.DocumentText Then
          Throw New Exception("Condition report elements can only be referenced in text.")
        End If

      End Sub

      Private _IsClosingPhrase As Boolean = False
      Friend ReadOnly Property IsClosingPhrase As Boolean
        Get
          Return _IsClosingPhrase
        End Get
      End Property

    End Class

    ''' <summary>
    ''' Same shape as the repeater pair; ProcessCondition strips its range of the phrases when the
    ''' condition holds and deletes the range when it does not.
    ''' </summary>
    Private Class ConditionReportElementPhrasePair

      Friend Sub New(
        ByVal pOpeningPhrase As ConditionReportElementPhrase,
        ByVal pClosingPhrase As ConditionReportElementPhrase)

        _OpeningPhrase = pOpeningPhrase
        _ClosingPhrase = pClosingPhrase
        ' The same InvalidCastException applies here if a condition phrase's node is not a
        ' DocumentTextNode.
        _Range =
        New HtmlDocument.DocumentRange(
          DirectCast(pOpeningPhrase.Content.ContainerReference.Node,
                     HtmlDocument.DocumentTextNode),
          DirectCast(pClosingPhrase.Content.ContainerReference.Node,
                     HtmlDocument.DocumentTextNode))
      End Sub

#Region "Properties"
      Private _OpeningPhrase As ConditionReportElementPhrase = Nothing
      Friend ReadOnly Property OpeningPhrase As ConditionReportElementPhrase
        Get
          Return _OpeningPhrase
        End Get
      End Property

      Private _ClosingPhrase As ConditionReportElementPhrase = Nothing
      Friend ReadOnly Property ClosingPhrase As ConditionReportElementPhrase
        Get
          Return _ClosingPhrase
        End Get
      End Property

      Private _Range As HtmlDocument.DocumentRange = Nothing
      Friend ReadOnly Property Range As HtmlDocument.DocumentRange
        Get
          Return _Range
        End Get
      End Property
#End Region

    End Class
#End Region

#Region "Properties"
    ''' <summary>
    ''' Culture expression exposed to code that works with ICultureAwareReport.
    ''' </summary>
    <EntityProperty()>
    Friend Property CultureName As Expression = Nothing Implements ICultureAwareReport.CultureName

    ''' <summary>
    ''' Passed unchanged to HtmlDocument.SaveAs together with PageOrientation; neither affects how
    ''' phrases are processed.
    ''' </summary>
    <EntityProperty()>
    Friend Property PageSize As PageSize = Nothing

    <EntityProperty()>
    Friend Property PageOrientation As PageOrientation = PageOrientation.Portrait
#End Region

#Region "Methods"
    ''' <summary>
    ''' HTML is the default output type; GetSupportedFileTypes returns whatever HtmlDocument reports
    ''' as supported output types.
    ''' </summary>
    Friend Overrides Function GetDefaultFileType() As FileType
      Return FileType.HtmlDocument
    End Function

    Friend Overrides Function GetSupportedFileTypes() As IEnumerable(Of FileType)
      Return HtmlDocument.GetSupportedOutputFileTypes()
    End Function

    ''' <summary>
    ''' Builds the report bytes. It loads the single template, prepares and fills it in place, and
    ''' saves it to a temporary file in the requested type. It then wraps the file's contents with
    ''' the title, the current task's report parameter values and the effective expiration time.
    ''' </summary>
    Protected Overrides Function CreateReportDocument(ByVal pFileType As FileType, ByVal pTitle As String) As ReportDocument

      Dim lTemplates As IEnumerable(Of ReportTemplate) = Nothing
      ' A new GUID gives each call its own file name in the runtime's temporary directory, so
      ' reports built at the same time do not overwrite each other's output.
      Dim lFilePath As String = String.Concat(RuntimeContext.TemporaryDataDirectoryPath, "\", Guid.NewGuid().ToString())
      Dim lCurrentTask As TaskExecutionContext = TaskExecutionContext.Current
      Dim lReportDocument As ReportDocument

      lTemplates = GetTemplates()

      ' Only one template is allowed; with none, First below throws InvalidOperationException.
      If lTemplates.Count > 1 Then Throw New Exception("HTML reports do not support merging templates.")

      ' The Using disposes the HtmlDocument even when validation, processing or saving throws.
      Using lDocument = New HtmlDocument(lTemplates.First.Content)

        ' Depending on the tags and their position, some of the elements' 
        ' tag parts (beginning, end & parameters) may be separated because 
        ' they are defined on different text nodes. The following method reorganizes 
        ' the template in such a way that there is one text node per element 
        ' tag part in the template. See HtmlDocument.IsolateTextNodes in order to 
        ' get more information.
        IsolateReportElementPhrases(lDocument)
        ' Validation must come after isolation, so each phrase is matched in its own text node,
        ' and before processing, which relies on every block being paired and every code resolving
        ' to an element.
        ValidateReportTemplate(lDocument)
        ' Rewrites the document in place until no phrase of any kind remains.
        ProcessReportElements(lDocument)
        ' The Finally removes the temporary file whether SaveAs or the read fails; File.Delete
        ' does not throw when SaveAs never created the file.
        Try
          lDocument.SaveAs(lFilePath, pFileType, PageSize, PageOrientation)

          lReportDocument =
            New ReportDocument(
              Me, pTitle, pFileType,
              File.ReadAllBytes(lFilePath), TaskExecutionContext.Current.GetReportParameterValues(), GetEffectiveReportDocumentExpirationDateTimeUtc())
        Finally
          File.Delete(lFilePath)
        End Try

        Return lReportDocument

      End Using

    End Function

    ''' <summary>Validates the template against the configuration settings defined in the report.</summary>
    ''' <exception cref="Exception">If at least one error was detected in the report.</exception>
    Private Sub ValidateReportTemplate(ByVal pDocument As HtmlDocument)

      Dim lNonExistingExpressionCodes As New List(Of String)
      Dim lNonExistingQueryCodes As New List(Of String)
      Dim lNonExistingImageCodes As New List(Of String)
      Dim lNestingValidationStack As New Stack(Of String)
      Dim lAllReportElementPhrases As New List(Of ReportElementPhrase)
      Dim lVisualizationReportElementPhrases As IEnumerable(Of VisualizationReportElementPhrase) = Nothing
      Dim lRepeaterReportElementPhrases As IEnumerable(Of RepeaterReportElementPhrase) = Nothing
      Dim lConditionReportElementPhrases As IEnumerable(Of ConditionReportElementPhrase) = Nothing

      ' Each kind is gathered by the same search the processing uses, so validation sees exactly
      ' the phrases that will later be processed.
      lVisualizationReportElementPhrases = GetReportElementPhrases(Of VisualizationReportElementPhrase)(pDocument)
      lRepeaterReportElementPhrases = GetReportElementPhrases(Of RepeaterReportElementPhrase)(pDocument)
      lConditionReportElementPhrases = GetReportElementPhrases(Of ConditionReportElementPhrase)(pDocument)

      lAllReportElementPhrases.AddRange(lVisualizationReportElementPhrases)
      lAllReportElementPhrases.AddRange(lRepeaterReportElementPhrases)
      lAllReportElementPhrases.AddRange(lConditionReportElementPhrases)

      ' The first failing phrase throws, so one run reports only one error.
      For Each lReportElement In lAllReportElementPhrases
        lReportElement.Validate(Me)
      Next

      ' Checks whether all defined repeaters are opened and closed.
      lNestingValidationStack.Clear()

      ' A stack of codes tracks open repeaters in document order. Open A, open B, close B, close A
      ' moves the stack through [A], [A,B], [A], [] and passes. Open A, open B, close A finds B on
      ' top, so A is closed unexpectedly. Open A, open A, close A pops to [A], which still holds
      ' A, so A is nested in itself.
      For Each lRepeaterReportElementPhrase In GetRepeaterReportElementPhrases(pDocument)

        If lRepeaterReportElementPhrase.IsClosingPhrase Then
          If lNestingValidationStack.Count = 0 Then
            Throw New Exception(
            String.Concat(
              "Repeater element '",
              lRepeaterReportElementPhrase.Code,
              "' is closed unexpectedly."))
          Else
            If lNestingValidationStack.Peek() = lRepeaterReportElementPhrase.Code Then
              lNestingValidationStack.Pop()

              If lNestingValidationStack.Contains(lRepeaterReportElementPhrase.Code) Then
                Throw New Exception(
                String.Concat(
                  "Repeater element '",
                  lRepeaterReportElementPhrase.Code,
                  "' is nested in itself."))
              Else
                Continue For
              End If
            Else
              Throw New Exception(
              String.Concat(
                "Repeater element '",
                lRepeaterReportElementPhrase.Code,
                "' is closed unexpectedly."))
            End If
          End If
        Else
          lNestingValidationStack.Push(lRepeaterReportElementPhrase.Code)
        End If

      Next

      ' Any code left on the stack was never closed; the message names the innermost one, which is
      ' the top of the stack.
      If lNestingValidationStack.Count <> 0 Then
        Throw New Exception(
          String.Concat(
            "Repeater element '",
            lNestingValidationStack.Peek,
            "' is not closed."))
      End If

      ' Checks whether all defined conditions are opened and closed.
      lNestingValidationStack.Clear()

      ' Conditions get the same check on a cleared stack, separately from repeaters, so a sequence
      ' such as open repeater, open condition, close repeater, close condition passes both checks.
      For Each lConditionReportElementPhrase In GetConditionReportElementPhrases(pDocument)

        If lConditionReportElementPhrase.IsClosingPhrase Then
          If lNestingValidationStack.Count = 0 Then
            Throw New Exception(
            String.Concat(
              "Condition element '",
              lConditionReportElementPhrase.Code,
              "' is closed unexpectedly."))
          Else
            If lNestingValidationStack.Peek() = lConditionReportElementPhrase.Code Then
              lNestingValidationStack.Pop()

              If lNestingValidationStack.Contains(lConditionReportElementPhrase.Code) Then
                Throw New Exception(
                String.Concat(
                  "Condition element '",
                  lConditionReportElementPhrase.Code,
                  "' is nested in itself."))
              Else
                Continue For
              End If
            Else
              Throw New Exception(
              String.Concat(
                "Condition element '",
                lConditionReportElementPhrase.Code,
                "' is closed unexpectedly."))
            End If
          End If
        Else
          lNestingValidationStack.Push(lConditionReportElementPhrase.Code)
        End If

      Next

      If lNestingValidationStack.Count <> 0 Then
        Throw New Exception(
          String.Concat(
            "Condition element '",
            lNestingValidationStack.Peek,
            "' is not closed."))
      End If

    End Sub

    Private Sub ProcessReportElements(ByVal pDocument As HtmlDocument)

      Dim lNextReportElementPhrase As ReportElementPhrase = Nothing

      ' Each pass re-queries the document because every processed phrase changes it. Taking the
      ' earliest phrase by position means an opening repeater or condition is handled before
      ' anything inside it. The loop ends only when no phrase is found, so each handler must
      ' remove or replace the phrase it is given.
      Do
        ' Searching for the next top-most element.
        lNextReportElementPhrase = GetReportElementPhrases(Of ReportElementPhrase)(pDocument).FirstOrDefault

        If lNextReportElementPhrase Is Nothing Then
          Exit Do
        Else
          ProcessReportElement(pDocument, lNextReportElementPhrase)
        End If

      Loop

    End Sub

    Private Sub ProcessReportElement(ByVal pDocument As HtmlDocument, ByVal pPhrase As ReportElementPhrase)

      ' Dispatch is on the exact runtime type; a phrase of any other type matches no case and is
      ' left in the document.
      Select Case pPhrase.GetType()

        Case GetType(ConditionReportElementPhrase)
          ProcessCondition(pDocument, DirectCast(pPhrase, ConditionReportElementPhrase))

        Case GetType(RepeaterReportElementPhrase)
          ProcessRepeater(pDocument, DirectCast(pPhrase, RepeaterReportElementPhrase))

        Case GetType(VisualizationReportElementPhrase)
          ProcessVisualization(pDocument, DirectCast(pPhrase, VisualizationReportElementPhrase))

      End Select

    End Sub

    Private Sub ProcessRepeater(ByVal pDocument As HtmlDocument, ByVal pPhrase As RepeaterReportElementPhrase)

      Dim lRepeaterReportElement As RepeaterReportElement = Nothing
      Dim lReportElementGroup As ReportElementGroup = Nothing
      Dim lRepeaterReportElementPhrasePair As RepeaterReportElementPhrasePair = Nothing
      Dim lRepeatedDocuments As New List(Of HtmlDocument)
      Dim lContent As String = String.Empty

      ' pPhrase is the earliest phrase left, and validation forbids a closing phrase before its
      ' opening, so the first pair starts at pPhrase; because closing phrases are paired in
      ' ascending order, First also takes the nearest closing phrase with the same code.
      lRepeaterReportElementPhrasePair = GetRepeaterReportElementPhrasePairs(pDocument).First

      ' The code lookup yields both the repeater element and its group, and the group is what the
      ' cross products are evaluated against.
      With GetElementInfoByCode(pPhrase.Code)
        lRepeaterReportElement = DirectCast(.Element, RepeaterReportElement)
        lReportElementGroup = .Group
      End With

      ' Iterating over each of the group instances generated by the repeater.
      lRepeaterReportElement.EvaluateCrossProducts(
        lReportElementGroup,
        Sub(pCrossProducts As IEnumerable(Of RepeaterReportElement.RepeatedCrossProduct))

          ' If the repeater was not used in the document, then we need to remove it from the document without
          ' actually repeating its content.
          If pCrossProducts.Count = 0 Then
            pDocument.DeleteRange(lRepeaterReportElementPhrasePair.Range)

          Else
            ' The range is read out once as HTML and parsed into a separate document per product,
            ' so each copy is processed on its own and changes to one copy cannot reach another.
            lContent = pDocument.ExtractRange(lRepeaterReportElementPhrasePair.Range)

            ' Creating a new HtmlDocument instance to reprocess the content of the text inside the repeater.
            For lDocumentIndex = 1 To pCrossProducts.Count
              lRepeatedDocuments.Add(HtmlDocument.FromHtmlCode(lContent))
            Next

            For lProductIndex = 0 To pCrossProducts.Count - 1
              ' Each product's context is active only while its copy is processed, and the flags
              ' mark the first and the last product. With three products the flag pairs are (True,
              ' False), (False, False), (False, True); with one product both are True. The copy
              ' runs through the same loop as the main document, so repeaters and conditions
              ' nested inside it are expanded recursively.
              Using pCrossProducts(lProductIndex).CreateActivatedContext(lProductIndex = 0, lProductIndex = pCrossProducts.Count - 1)
                ' Processing the repeated content on the specific repeated document.
                ProcessReportElements(lRepeatedDocuments(lProductIndex))
              End Using
            Next

            ' Reconstituting the code to replace the repeater's content.
            Dim lStringBuilder As New System.Text.StringBuilder()

            ' Copies are appended in product order, which is the order in which the callback
            ' received them.
            For Each lRepeatedContent In lRepeatedDocuments
              lStringBuilder.Append(lRepeatedContent.GetHtmlCode())
            Next

            ' The concatenated copies go into the range of the main document that the pair was
            ' built from.
            pDocument.ReplaceRange(lRepeaterReportElementPhrasePair.Range, lStringBuilder.ToString)

          End If

        End Sub)

    End Sub

    Private Sub ProcessCondition(ByVal pDocument As HtmlDocument, ByVal pPhrase As ConditionReportElementPhrase)

      Dim lConditionReportElement As ConditionReportElement = Nothing
      Dim lReportElementGroup As ReportElementGroup = Nothing
      Dim lConditionReportElementPhrasePair As ConditionReportElementPhrasePair = Nothing

      ' As in ProcessRepeater, the first pair in document order belongs to pPhrase, the earliest
      ' remaining phrase.
      lConditionReportElementPhrasePair = GetConditionReportElementPhrasePairs(pDocument).First

      With GetElementInfoByCode(pPhrase.Code)
        lConditionReportElement = DirectCast(.Element, ConditionReportElement)
        lReportElementGroup = .Group
      End With

      ' The condition is evaluated against the group returned by the code lookup.
      If lConditionReportElement.Evaluate(lReportElementGroup) Then
        ' Condition was true. We strip only the element markup 
        ' phrases and keep the content.

        pDocument.StripRange(lConditionReportElementPhrasePair.Range)

      Else
        ' Condition was false. We purge the entire content of the conditional block.

        pDocument.DeleteRange(lConditionReportElementPhrasePair.Range)

      End If

    End Sub

    Private Sub ProcessVisualization(ByVal pDocument As HtmlDocument, ByVal pPhrase As VisualizationReportElementPhrase)

      ' Integer.MinValue only marks the size as unset; both values are assigned before use in the
      ' attribute branch.
      Dim lReportElementWidth As Integer = Integer.MinValue
      Dim lReportElementHeight As Integer = Integer.MinValue
      Dim lReportElementInfo As ReportElementInformation = Nothing
      Dim lExclusionSettings As HtmlReportVisualizationReportElementExclusionSettings = Nothing
      Dim lVisualizationReportElement As VisualizationReportElement = Nothing
      Dim lVisualizationReportElementCreationResult As VisualizationReportElement.VisualizationReportElementCreationResult = Nothing

      lReportElementInfo = GetElementInfoByCode(pPhrase.Code)
      lVisualizationReportElement = lReportElementInfo.Element.CastAs(Of VisualizationReportElement)()
      ' CastAs gives the HTML-specific exclusion settings, whose ExclusionBehavior decides what
      ' happens when creation does not succeed.
      lExclusionSettings = lVisualizationReportElement.ExclusionSettings.CastAs(Of HtmlReportVisualizationReportElementExclusionSettings)()

      ' Graphic elements need a size, taken either from the picture or from the node's attributes;
      ' every other element is created from its group alone.
      If TypeOf lVisualizationReportElement Is GraphicVisualizationReportElement Then

        ' Overriding the report element's dimensions if
        ' the phrase defined a custom size.

        If TypeOf pPhrase.Content.ContainerReference Is HtmlDocument.DocumentPictureReference Then
          ' A picture container supplies its own Width and Height, which are passed on as named
          ' values.
          With DirectCast(pPhrase.Content.ContainerReference, HtmlDocument.DocumentPictureReference)
            lVisualizationReportElementCreationResult =
            lVisualizationReportElement.Create(
              lReportElementInfo.Group,
              NamedValue.FromScalar("Width", .Width),
              NamedValue.FromScalar("Height", .Height))
          End With
        End If

        ' The pixels suffix is just decorative and has no importance to the
        ' backend (we just get numeric values from it). Converting it to
        ' its numeric equivalent. Values with suffixes other that 
        ' none nor 'px' will cause an error, which is the expected 
        ' behavior.
        If TypeOf pPhrase.Content.ContainerReference Is HtmlDocument.DocumentAttributeReference Then
          With DirectCast(pPhrase.Content.ContainerReference, HtmlDocument.DocumentAttributeReference)
            ' Missing attributes default to 500. A width of 320PX becomes 320px, then 320, then
            ' the integer 320, while 50% makes Convert.ToInt32 throw FormatException.
            lReportElementWidth = Convert.ToInt32(.Node.SourceNode.GetAttributeValue(Of String)("width", "500").ToLower().Replace("px", String.Empty))
            lReportElementHeight = Convert.ToInt32(.Node.SourceNode.GetAttributeValue(Of String)("height", "500").ToLower().Replace("px", String.Empty))

            lVisualizationReportElementCreationResult =
            lVisualizationReportElement.Create(
              lReportElementInfo.Group,
              NamedValue.FromScalar("Width", lReportElementWidth),
              NamedValue.FromScalar("Height", lReportElementHeight))
          End With
        End If

      Else

        ' Create a VisualizationReportElementCreationResult from a non-graphic VisualizationReportElement.
        lVisualizationReportElementCreationResult = lVisualizationReportElement.Create(lReportElementInfo.Group)

      End If

      ' On success the visualization becomes the container's content, taking the place of the
      ' phrase.
      If lVisualizationReportElementCreationResult.Type = VisualizationReportElement.VisualizationReportElementCreationResultType.Success Then

        pDocument.SetContainerContent(pPhrase.Content.ContainerReference, lVisualizationReportElementCreationResult.Visualization)

        If lVisualizationReportElement.VisualizationType = VisualizationReportElement.VisualizationReportElementVisualizationType.Graphic Then
          ' For graphics placed in a picture, the picture tag is also set to an empty string.
          If TypeOf pPhrase.Content.ContainerReference Is HtmlDocument.DocumentPictureReference Then
            pDocument.SetPictureTag(DirectCast(pPhrase.Content.ContainerReference, HtmlDocument.DocumentPictureReference), String.Empty)
          End If
        End If
      End If

      ' Failure is handled only through the exclusion settings: ExcludeElement puts in the
      ' replacement text when the result has one and otherwise deletes the container, and any
      ' other behavior throws.
      If lVisualizationReportElementCreationResult.Type <> VisualizationReportElement.VisualizationReportElementCreationResultType.Success Then

        Select Case lExclusionSettings.ExclusionBehavior

          Case HtmlReportVisualizationReportElementExclusionBehavior.ExcludeElement
            If lVisualizationReportElementCreationResult.HasReplacementText Then
              pDocument.SetContainerContent(pPhrase.Content.ContainerReference, lVisualizationReportElementCreationResult.ReplacementText)
            Else
              pDocument.DeleteContainer(pPhrase.Content.ContainerReference)
            End If

          Case Else
            Throw New Exception(
            String.Concat(
              "The exclusion behavior '",
              lExclusionSettings.ExclusionBehavior.ToString(),
              "' is not compatible with report elements of type '",
              lVisualizationReportElement.GetType().Name,
              "'."))

        End Select
      End If

    End Sub

    ''' <summary>
    '''   Slices the text nodes in the document so that no more than one report element phrase is
    '''   defined in each text node. This does not necessarily mean that the whole phrase will be
    '''   located withing a single text node. It is possible that an element phrase gets split into 
    '''   two or more text nodes, but there won't be another one</summary>
    ''' <remarks>
    '''   <para>This apparently weird behavior is possible due to printing format tags that may 
    '''   "break" the element tag definition. E.g.: <![CDATA[<mail>this part of the name is in bold<b>]]> 
    '''   or <![CDATA[<mail>this part of the name is<i>in italics</i></mail>]]></para>
    '''   <para>In the former case (<b>), the user probably meant to render 'mail' as regular text
    '''   and any part of the name in bold. However, we need to remove all the bold tags because they
    '''   would conflict with the element tags.</para></remarks>
    Private Shared Sub IsolateReportElementPhrases(ByVal pDocument As HtmlDocument)

      ' These are the same three patterns GetReportElementPhrases searches with, so every phrase
      ' found later sits in a text node that was split off for it.
      pDocument.IsolateTextNodes(
        {RepeaterReportElementPhrasePattern,
         ConditionReportElementPhrasePattern,
         VisualizationReportElementPhrasePattern})

    End Sub

    Private Shared Function GetReportElementPhrases(Of T As ReportElementPhrase)(ByVal pDocument As HtmlDocument) As IEnumerable(Of T)

      ' Finds the phrases of all three kinds, keeps those of type T and sorts them by the start
      ' index of their container node, so passing ReportElementPhrase keeps every kind.
      Dim lReportElementPhrases As New List(Of ReportElementPhrase)
      Dim lMatchingReportElementPhrases As New List(Of T)

      For Each lTextMatch In pDocument.FindContent(VisualizationReportElementPhrasePattern)
        lReportElementPhrases.Add(New VisualizationReportElementPhrase(lTextMatch, lTextMatch.Text))
      Next

      For Each lTextMatch In pDocument.FindContent(RepeaterReportElementPhrasePattern)
        lReportElementPhrases.Add(New RepeaterReportElementPhrase(lTextMatch, lTextMatch.Text))
      Next

      For Each lTextMatch In pDocument.FindContent(ConditionReportElementPhrasePattern)
        lReportElementPhrases.Add(New ConditionReportElementPhrase(lTextMatch, lTextMatch.Text))
      Next

      For Each lPhrase In lReportElementPhrases
        If TypeOf lPhrase Is T Then
          lMatchingReportElementPhrases.Add(DirectCast(lPhrase, T))
        End If
      Next

      ' Order By in LINQ is stable, so phrases whose nodes share a start index keep their
      ' insertion order: visualizations, then repeaters, then conditions.
      Return (From qPhrase In lMatchingReportElementPhrases Order By qPhrase.Content.ContainerReference.Node.StartIndex Ascending)

    End Function

    Private Shared Function GetVisualizationReportElementPhrases(ByVal pDocument As HtmlDocument) As IEnumerable(Of VisualizationReportElementPhrase)
      Return GetReportElementPhrases(Of VisualizationReportElementPhrase)(pDocument)
    End Function

    Private Shared Function GetRepeaterReportElementPhrases(ByVal pDocument As HtmlDocument) As IEnumerable(Of RepeaterReportElementPhrase)
      Return GetReportElementPhrases(Of RepeaterReportElementPhrase)(pDocument)
    End Function

    Private Shared Function GetRepeaterReportElementPhrasePairs(ByVal pDocument As HtmlDocument) As IEnumerable(Of RepeaterReportElementPhrasePair)

      Dim lPairs As New List(Of RepeaterReportElementPhrasePair)
      Dim lRepeaterReportElementPhrases As IEnumerable(Of RepeaterReportElementPhrase) = Nothing

      lRepeaterReportElementPhrases = GetRepeaterReportElementPhrases(pDocument)

      ' For each opening phrase, a pair is added with every later closing phrase of the same code,
      ' in ascending position. For example, open A at 10, close A at 40, open A at 60 and close A
      ' at 90 give the pairs (10,40), (10,90) and (60,90). Callers take only First, which is
      ' (10,40).
      For lIndex = 0 To lRepeaterReportElementPhrases.Count - 1
        If Not lRepeaterReportElementPhrases(lIndex).IsClosingPhrase Then
          For lClosingPhraseIndex = lIndex + 1 To lRepeaterReportElementPhrases.Count - 1
            If lRepeaterReportElementPhrases(lClosingPhraseIndex).IsClosingPhrase AndAlso
             lRepeaterReportElementPhrases(lClosingPhraseIndex).Code = lRepeaterReportElementPhrases(lIndex).Code Then
              lPairs.Add(New RepeaterReportElementPhrasePair(lRepeaterReportElementPhrases(lIndex), lRepeaterReportElementPhrases(lClosingPhraseIndex)))
            End If
          Next
        End If
      Next

      Return lPairs

    End Function

    Private Shared Function GetConditionReportElementPhrases(ByVal pDocument As HtmlDocument) As IEnumerable(Of ConditionReportElementPhrase)
      Return GetReportElementPhrases(Of ConditionReportElementPhrase)(pDocument)
    End Function

    Private Shared Function GetConditionReportElementPhrasePairs(ByVal pDocument As HtmlDocument) As IEnumerable(Of ConditionReportElementPhrasePair)

      Dim lPairs As New List(Of ConditionReportElementPhrasePair)
      Dim lConditionReportElementPhrases As IEnumerable(Of ConditionReportElementPhrase) = Nothing

      lConditionReportElementPhrases = GetConditionReportElementPhrases(pDocument)

      ' Built the same way as the repeater pairs; ProcessCondition uses only the first pair.
      For lIndex = 0 To lConditionReportElementPhrases.Count - 1
        If Not lConditionReportElementPhrases(lIndex).IsClosingPhrase Then
          For lClosingPhraseIndex = lIndex + 1 To lConditionReportElementPhrases.Count - 1
            If lConditionReportElementPhrases(lClosingPhraseIndex).IsClosingPhrase AndAlso
             lConditionReportElementPhrases(lClosingPhraseIndex).Code = lConditionReportElementPhrases(lIndex).Code Then
              lPairs.Add(New ConditionReportElementPhrasePair(lConditionReportElementPhrases(lIndex), lConditionReportElementPhrases(lClosingPhraseIndex)))
            End If
          Next
        End If
      Next

      Return lPairs

    End Function

    ''' <summary>
    '''   Appends the parameter to all the phrase parts (begin tag, parameters and end tag) in the 
    '''   specified document.
    ''' </summary>
    Private Shared Sub AppendParameterToReportElementPhrase(ByVal pPhrase As ReportElementPhrase, ByVal pParameter As String, ByVal pDocument As HtmlDocument)

      ' Rebuilds the phrase text with one extra parameter after the existing ones, using the
      ' phrase builder for its kind and keeping its closing flag, then writes that text back into
      ' the phrase's container.
      Dim lPhraseStringReplacement As String = String.Empty
      Dim lParameters As New List(Of String)

      ' The existing parameters are copied into a new list, so the phrase object keeps its old
      ' parameters and code.
      lParameters.AddRange(pPhrase.Parameters)

      lParameters.Add(pParameter)

      Select Case pPhrase.GetType
        Case GetType(VisualizationReportElementPhrase)
          lPhraseStringReplacement = GetVisualizationReportElementPhrase(pPhrase.Code, lParameters.ToArray)
        Case GetType(RepeaterReportElementPhrase)
          With DirectCast(pPhrase, RepeaterReportElementPhrase)
            lPhraseStringReplacement = GetRepeaterReportElementPhrase(pPhrase.Code, .IsClosingPhrase, lParameters.ToArray)
          End With
        Case GetType(ConditionReportElementPhrase)
          With DirectCast(pPhrase, ConditionReportElementPhrase)
            lPhraseStringReplacement = GetConditionReportElementPhrase(pPhrase.Code, .IsClosingPhrase, lParameters.ToArray)
          End With
      End Select

      ' Only text and picture containers are rewritten; for any other container type, such as an
      ' attribute, the document is left as it is.
      Select Case pPhrase.Content.ContainerReference.GetType

        Case GetType(HtmlDocument.DocumentTextReference)
          pDocument.SetContainerContent(pPhrase.Content.ContainerReference, lPhraseStringReplacement)

        Case GetType(HtmlDocument.DocumentPictureReference)
          pDocument.SetPictureTag(DirectCast(pPhrase.Content.ContainerReference, HtmlDocument.DocumentPictureReference), lPhraseStringReplacement)

      End Select

    End Sub
#End Region

  End Class
End Namespace
