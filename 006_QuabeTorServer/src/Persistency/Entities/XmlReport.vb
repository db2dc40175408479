' Turns one or more XML templates into a finished XML report document by expanding the
' report-element phrases embedded in them. CreateReportDocument joins the templates into one
' XmlFile and then runs three passes in a fixed order. ValidateReportTemplate checks that every
' phrase names a known element and that repeater and condition openers and closers nest correctly.
' ProcessReportElementPhrases then replaces phrases one at a time from the start of the text.
' Finally, RemoveXmlElements parses the result and prunes the elements that carry the removal
' marker. GetReportElementPhrases is the scanner that feeds both validation and processing, and
' the marker string is the only state linking processing to removal.
Imports System.Text
Imports System.Xml

Namespace Persistency.Entities
  Friend Class XmlReport
    Inherits TemplateBasedReport
    ''' <exclude />
    Friend Enum XmlReportVisualizationReportElementExclusionBehavior As Byte
      ExcludeElement = 0
      ExcludeParentXmlElement = 1
    End Enum
#Region "Private Classes"
    ''' <summary>
    ''' StringWriter reports UTF-16 as its encoding by default, and XmlWriter writes that encoding
    ''' into the XML declaration; overriding Encoding makes the declaration carry the encoding
    ''' passed in instead.
    ''' </summary>
    Private Class XmlStringWriter
      Inherits System.IO.StringWriter

      Private ReadOnly m_Encoding As Encoding

      Friend Sub New(ByVal sb As StringBuilder, ByVal encoding As Encoding)
        MyBase.New(sb)
        m_Encoding = encoding
      End Sub

      Public Overrides ReadOnly Property Encoding As Encoding
        Get
          Return m_Encoding
        End Get
      End Property
    End Class

    ''' <summary>
    ''' Pairs a phrase's opening portion with its closing portion and the element code read from the
    ''' opener; EndPortion stays Nothing for visualization phrases and for openers that have no
    ''' closer.
    ''' </summary>
    Private Class ReportElementPhrase
#Region "Instance Members"
      Private _StartPortion As Io.XmlFile.XmlPortion = Nothing
      Private _EndPortion As Io.XmlFile.XmlPortion = Nothing
      Private _ElementCode As String = String.Empty

      Friend ReadOnly Property StartPortion As Io.XmlFile.XmlPortion
        Get
          Return _StartPortion
        End Get
      End Property

      Friend ReadOnly Property EndPortion As Io.XmlFile.XmlPortion
        Get
          Return _EndPortion
        End Get
      End Property

      Friend ReadOnly Property ElementCode As String
        Get
          Return _ElementCode
        End Get
      End Property
#End Region

#Region "Instance Constructors/Destructors"
      Friend Sub New(ByVal pStartPortion As Io.XmlFile.XmlPortion, ByVal pEndPortion As Io.XmlFile.XmlPortion, ByVal pElementCode As String)
        MyBase.New()
        _StartPortion = pStartPortion
        _EndPortion = pEndPortion
        _ElementCode = pElementCode
      End Sub
#End Region
    End Class
#End Region

#Region "Instance Members"
    Private _CodePage As Integer
    Private _Encoding As Encoding
    ''' <summary>
    ''' Marker text written in place of an excluded expression; RemoveXmlElements later looks for it
    ''' in element names, attribute names and values, and sole text children, so templates must not
    ''' otherwise contain it.
    ''' </summary>
    Private Shared _RemoveParentXmlElementIndicator As String = "⟺a97403aa-5fd8-4d70-b710-9ed9cd76cb45⟺367fe5f3-5fe1-4cc4-ac42-ae18527a1705⟺"

    <Model.EntityProperty()>
    Friend Property CodePage As Integer
      Get
        Return _CodePage
      End Get
      Set(ByVal pCodePage As Integer)
        _CodePage = pCodePage
      End Set
    End Property

    Friend Property Encoding As Encoding
      Get
        Return _Encoding
      End Get
      Set(ByVal pEncoding As Encoding)
        _Encoding = pEncoding
      End Set
    End Property

    Private Shared ReadOnly Property RemoveParentXmlElementIndicator As String
      Get
        Return _RemoveParentXmlElementIndicator
      End Get
    End Property

    Friend Overrides Function GetCaption() As Localization.LocalizableString
      ' The caption phrase is looked up by the runtime type, so a subclass gets its own phrase,
      ' and the report's Name is passed as the phrase's only argument.
      Return New Localization.LocalizableString(Localization.LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType()), New Localization.LocalizableString() {Me.Name})
    End Function

    Friend Overrides Function GetDefaultFileType() As Io.FileType
      Return Io.FileType.XmlFile
    End Function

    Friend Overrides Function GetSupportedFileTypes() As IEnumerable(Of Io.FileType)
      Return Io.XmlFile.GetSupportedOutputFileTypes()
    End Function

    Protected Overrides Function CreateReportDocument(ByVal pFileType As Io.FileType, ByVal pTitle As String) As ReportDocument
      Dim lTemplatesCode As String = String.Empty
      Dim lTemplates As IEnumerable(Of ReportTemplate) = Nothing
      Dim lXmlFile As Io.XmlFile = Nothing

      ' Templates are decoded as UTF-8 and joined with a newline between them, none before the
      ' first, so templates A and B become A, newline, B; after processing, the joined text has to
      ' form one well-formed document for the later XmlDocument load.
      lTemplates = Me.GetTemplates()
      For Each lTemplate In lTemplates
        If lTemplatesCode <> String.Empty Then lTemplatesCode &= Environment.NewLine
        lTemplatesCode &= Encoding.UTF8.GetString(lTemplate.Content)
      Next
      lXmlFile = New Io.XmlFile(Encoding.UTF8.GetBytes(lTemplatesCode))
      ' Validation runs first because processing dereferences element lookups and EndPortion
      ' values without checking them, and removal runs last because the marker is only written
      ' during processing.
      Me.ValidateReportTemplate(lXmlFile)
      Me.ProcessReportElementPhrases(lXmlFile)
      Me.RemoveXmlElements(lXmlFile)

      ' The document is typed Io.FileType.XmlFile whatever pFileType was requested, and it carries
      ' the parameter values of the current task execution context.
      Return New ReportDocument(Me, pTitle, Io.FileType.XmlFile, lXmlFile.GetContent(), Execution.TaskExecutionContext.Current.GetReportParameterValues(), Me.GetEffectiveReportDocumentExpirationDateTimeUtc())
    End Function

    ''' <summary>
    ''' Throws on the first template error found. All element codes are checked for existence before
    ''' any nesting check. Portions are then walked in text order, using one stack of element kinds
    ''' shared by repeaters and conditions plus a separate code stack for each kind.
    ''' </summary>
    Private Sub ValidateReportTemplate(ByVal pXmlFile As Io.XmlFile)
      Dim lReportElementInformation As ReportElementInformation = Nothing
      Dim lReportElementPhrase As ReportElementPhrase = Nothing
      Dim lReportElementPhrases As New List(Of ReportElementPhrase)
      Dim lReportElementPhraseByXmlPortion As New Dictionary(Of Io.XmlFile.XmlPortion, ReportElementPhrase)
      Dim lClosingPortions As New List(Of Io.XmlFile.XmlPortion)
      Dim lLinearizedPortions As New List(Of Io.XmlFile.XmlPortion)
      Dim lRepeaterReportElementNames As New Stack(Of String)
      Dim lRepeaterReportElementCodeStack As New Stack(Of String)
      Dim lConditionReportElementCodeStack As New Stack(Of String)

      For Each lReportElementPhrase In Me.GetReportElementPhrases(pXmlFile)
        lReportElementPhrases.Add(lReportElementPhrase)
        ' Dictionary.Add throws if the same portion is registered twice.
        lReportElementPhraseByXmlPortion.Add(lReportElementPhrase.StartPortion, lReportElementPhrase)
        If lReportElementPhrase.EndPortion IsNot Nothing Then
          lReportElementPhraseByXmlPortion.Add(lReportElementPhrase.EndPortion, lReportElementPhrase)
          lClosingPortions.Add(lReportElementPhrase.EndPortion)
        End If
      Next
      ' Sorting every opener and closer by StartIndex reproduces their order in the text, which
      ' the stack walk below relies on.
      lLinearizedPortions.AddRange(From qPortion In lReportElementPhraseByXmlPortion.Keys Order By qPortion.StartIndex)

      For Each lReportElementPhrase In lReportElementPhrases
        lReportElementInformation = Me.GetElementInfoByCode(lReportElementPhrase.ElementCode)
        If lReportElementInformation Is Nothing Then Throw New Exception($"A report element with code '{lReportElementPhrase.ElementCode}' does not exist.")
      Next
      For Each lPortion In lLinearizedPortions
        lReportElementPhrase = lReportElementPhraseByXmlPortion(lPortion)
        lReportElementInformation = Me.GetElementInfoByCode(lReportElementPhrase.ElementCode)
        ' Visualization phrases take no part in the nesting check.
        If TypeOf lReportElementInformation.Element Is RepeaterReportElement OrElse TypeOf lReportElementInformation.Element Is ConditionReportElement Then
          If Not lClosingPortions.Contains(lPortion) Then
            lRepeaterReportElementNames.Push(lReportElementInformation.Element.GetType().Name)
            Select Case lReportElementInformation.Element.GetType()
              Case GetType(RepeaterReportElement) : lRepeaterReportElementCodeStack.Push(lReportElementPhrase.ElementCode)
              Case GetType(ConditionReportElement) : lConditionReportElementCodeStack.Push(lReportElementPhrase.ElementCode)
            End Select
          End If
          ' The shared kind stack rejects interleaving: with opener R, opener C, closer R, the top
          ' kind is ConditionReportElement when R closes, so "cannot be placed" is thrown; the
          ' per-kind stack then requires the innermost open code of that kind to match.
          If lClosingPortions.Contains(lPortion) Then
            Select Case lReportElementInformation.Element.GetType()
              Case GetType(RepeaterReportElement)
                If lRepeaterReportElementNames.Peek() <> "RepeaterReportElement" Then Throw New Exception($"The closing tag for repeater element '{lReportElementPhrase.ElementCode}' cannot be placed at this position.")
                If lRepeaterReportElementCodeStack.Count = 0 Then Throw New Exception($"The closing tag for repeater element '{lReportElementPhrase.ElementCode}' does not have a corresponding opening tag.")
                If lRepeaterReportElementCodeStack.Peek() <> lReportElementPhrase.ElementCode Then Throw New Exception($"The closing tag for repeater element '{lReportElementPhrase.ElementCode}' is misplaced, because closing of repeater '{lRepeaterReportElementCodeStack.Peek()}' was expected.")
                lRepeaterReportElementCodeStack.Pop()
              Case GetType(ConditionReportElement)
                If lRepeaterReportElementNames.Peek() <> "ConditionReportElement" Then Throw New Exception($"The closing tag for condition element '{lReportElementPhrase.ElementCode}' cannot be placed at this position.")
                If lConditionReportElementCodeStack.Count = 0 Then Throw New Exception($"The closing tag for condition element '{lReportElementPhrase.ElementCode}' does not have a corresponding opening tag.")
                If lConditionReportElementCodeStack.Peek() <> lReportElementPhrase.ElementCode Then Throw New Exception($"The closing tag for condition element '{lReportElementPhrase.ElementCode}' is misplaced, because closing of condition '{lConditionReportElementCodeStack.Peek()}' was expected.")
                lConditionReportElementCodeStack.Pop()
            End Select
            lRepeaterReportElementNames.Pop()
          End If
        End If
      Next
      ' Openers without closers never pop, so anything left on a code stack is reported here,
      ' naming only the innermost such code.
      If lRepeaterReportElementCodeStack.Count <> 0 Then Throw New Exception($"Repeater element '{lRepeaterReportElementCodeStack.Peek()}' does not have a corresponding closing tag.")
      If lConditionReportElementCodeStack.Count <> 0 Then Throw New Exception($"Condition element '{lConditionReportElementCodeStack.Peek()}' does not have a corresponding closing tag.")
    End Sub

    ''' <summary>
    ''' Scans forward from the line after pLineIndex, counting nested openers and closers that carry
    ''' code pCode, and returns the line where the count first reaches zero. Lines with other codes
    ''' are ignored. The loop has no other exit, so a matching closer must follow. For lines open X,
    ''' open X, close X, close X starting at 0, the count goes 2, 1, 0 and 3 is returned.
    ''' </summary>
    Private Function FindConditionElementClosingLineIndex(ByVal pLines As List(Of String), ByVal pLineIndex As Integer, ByVal pCode As String) As Integer
      Dim lLineIndex As Integer
      Dim lLine As String = String.Empty
      Dim lOpenedConditionCount As Integer

      lLineIndex = pLineIndex + 1
      lOpenedConditionCount = 1
      Do
        lLine = pLines(lLineIndex)
        If Text.RegularExpressionSupporter.Matches(ConditionReportElementPhrasePattern, lLine) Then
          If GetConditionReportElementCode(lLine) = pCode Then
            If IsConditionReportElementClosingPhrase(lLine) Then
              lOpenedConditionCount -= 1
              If lOpenedConditionCount = 0 Then Return lLineIndex
            Else
              lOpenedConditionCount += 1
            End If
          End If
        End If
        lLineIndex += 1
      Loop
    End Function

    ''' <summary>
    ''' Collects phrases one kind at a time and returns them ordered by opener position, so the
    ''' first item is the earliest phrase in the text.
    ''' </summary>
    Private Function GetReportElementPhrases(ByVal pXmlFile As Io.XmlFile) As IEnumerable(Of ReportElementPhrase)
      Dim lReportElementPhrases As New List(Of ReportElementPhrase)
      Dim lSortedReportElementPhrases As New List(Of ReportElementPhrase)
      Dim lRepeaterStartPortions As New Stack(Of Io.XmlFile.XmlPortion)

      For Each lVisualizationElementPhrasePortion In pXmlFile.FindContent(VisualizationReportElementPhrasePattern)
        ' Visualization phrases are single portions, so they get no EndPortion.
        lReportElementPhrases.Add(New ReportElementPhrase(lVisualizationElementPhrasePortion, Nothing, GetVisualizationReportElementCode(lVisualizationElementPhrasePortion.Content)))
      Next

      lRepeaterStartPortions.Clear()
      For Each lRepeaterElementPhrasePortion In pXmlFile.FindContent(RepeaterReportElementPhrasePattern)
        ' A closer pairs with the most recent unmatched opener of the same kind, and the phrase
        ' takes its code from that opener, not from the closer; a closer with no open opener makes
        ' Stack.Peek throw InvalidOperationException.
        If lRepeaterElementPhrasePortion.Content.StartsWith(RepeaterReportElementPhrasePrefix & RepeaterReportElementPhraseCloser) Then
          lReportElementPhrases.Add(New ReportElementPhrase(lRepeaterStartPortions.Peek(), lRepeaterElementPhrasePortion, GetRepeaterReportElementCode(lRepeaterStartPortions.Peek().Content)))
          lRepeaterStartPortions.Pop()
        Else
          lRepeaterStartPortions.Push(lRepeaterElementPhrasePortion)
        End If
      Next
      ' Openers still on the stack have no closer; they are kept with a Nothing EndPortion so that
      ' validation can report them.
      For Each lRepeaterStartPortion In lRepeaterStartPortions
        lReportElementPhrases.Add(New ReportElementPhrase(lRepeaterStartPortion, Nothing, GetRepeaterReportElementCode(lRepeaterStartPortion.Content)))
      Next

      ' The same stack is cleared and reused for condition phrases, which follow the identical
      ' pairing rule.
      lRepeaterStartPortions.Clear()
      For Each lConditionElementPhrasePortion In pXmlFile.FindContent(ConditionReportElementPhrasePattern)
        If lConditionElementPhrasePortion.Content.StartsWith(ConditionReportElementPhrasePrefix & ConditionReportElementPhraseCloser) Then
          lReportElementPhrases.Add(New ReportElementPhrase(lRepeaterStartPortions.Peek(), lConditionElementPhrasePortion, GetConditionReportElementCode(lRepeaterStartPortions.Peek().Content)))
          lRepeaterStartPortions.Pop()
        Else
          lRepeaterStartPortions.Push(lConditionElementPhrasePortion)
        End If
      Next
      For Each lRepeaterStartPortion In lRepeaterStartPortions
        lReportElementPhrases.Add(New ReportElementPhrase(lRepeaterStartPortion, Nothing, GetConditionReportElementCode(lRepeaterStartPortion.Content)))
      Next

      lSortedReportElementPhrases.AddRange(From qPhrase In lReportElementPhrases Order By qPhrase.StartPortion.StartIndex)
      Return lSortedReportElementPhrases
    End Function

    ''' <summary>
    ''' Rescans the file after every replacement and handles only the first phrase each time,
    ''' because each SetContent changes the text, so positions found before it may no longer match.
    ''' The loop ends once a scan finds no phrase. Phrases inside a repeater body are handled by the
    ''' recursive call on each copy, not by this loop.
    ''' </summary>
    Private Sub ProcessReportElementPhrases(ByVal pXmlFile As Io.XmlFile)
      Dim lReportElementInformation As ReportElementInformation = Nothing
      Dim lReportElementPhrase As ReportElementPhrase = Nothing
      Dim lRepeaterXmlFile As Io.XmlFile = Nothing
      Dim lRepeaterBodyXml As String = String.Empty
      Dim lXmlCode As String = String.Empty

      Do
        lReportElementPhrase = GetReportElementPhrases(pXmlFile).FirstOrDefault()
        If lReportElementPhrase Is Nothing Then Exit Do
        lReportElementInformation = Me.GetElementInfoByCode(lReportElementPhrase.ElementCode)

        Select Case lReportElementInformation.Element.GetType()

          Case GetType(ExpressionReportElement)
            ' Create evaluates the expression against the element's group; only a Success result
            ' inserts the visualization text, and every other result type goes through the
            ' exclusion settings.
            Dim lCreationResult As VisualizationReportElement.VisualizationReportElementCreationResult = DirectCast(lReportElementInformation.Element, ExpressionReportElement).Create(lReportElementInformation.Group)
            Select Case lCreationResult.Type
              Case VisualizationReportElement.VisualizationReportElementCreationResultType.Success
                pXmlFile.SetContent(lReportElementPhrase.StartPortion, lCreationResult.Visualization.ToString())
              Case Else
                Dim lXmlReportElement As ExpressionReportElement = lReportElementInformation.Element.CastAs(Of ExpressionReportElement)()
                ' CastAs expects the element's exclusion settings to be the XML-specific kind that
                ' carries ExclusionBehavior.
                Dim lXmlReportElementExclusionSettings As XmlReportVisualizationReportElementExclusionSettings = lXmlReportElement.ExclusionSettings.CastAs(Of XmlReportVisualizationReportElementExclusionSettings)()
                Select Case lXmlReportElementExclusionSettings.ExclusionBehavior
                  Case XmlReportVisualizationReportElementExclusionBehavior.ExcludeElement
                    ' Replacement text, when present, stands in for the phrase; otherwise the
                    ' phrase is simply deleted and the surrounding XML is left as it is.
                    pXmlFile.SetContent(lReportElementPhrase.StartPortion, If(lCreationResult.HasReplacementText, lCreationResult.ReplacementText, String.Empty))
                  Case XmlReportVisualizationReportElementExclusionBehavior.ExcludeParentXmlElement
                    ' If the element is not visible, then its phrase will be replaced
                    ' by the value of the 'RemoveParentXmlElementIndicator' property.
                    ' The containing XML element will be removed completely by a subsequent XML-element-removal process.
                    pXmlFile.SetContent(lReportElementPhrase.StartPortion, RemoveParentXmlElementIndicator)
                End Select
            End Select

          Case GetType(ConditionReportElement)
            If Not DirectCast(lReportElementInformation.Element, ConditionReportElement).Evaluate(lReportElementInformation.Group) Then
              ' Condition evaluated as invalid. Remove complete ConditionReportElement XML code block.
              pXmlFile.SetContent(lReportElementPhrase.StartPortion.StartIndex, lReportElementPhrase.EndPortion.EndIndex, String.Empty)
            Else
              ' Condition evaluated as valid. Remove conditional XML opener and closer.
              pXmlFile.SetContent(lReportElementPhrase.EndPortion, String.Empty)
              ' The opener is removed after the closer: the closer lies later in the text, so
              ' deleting it first leaves the opener's positions unchanged.
              pXmlFile.SetContent(lReportElementPhrase.StartPortion, String.Empty)
            End If

          Case GetType(RepeaterReportElement)
            ' Save body XML code of RepeaterReportElement.
            lRepeaterBodyXml = pXmlFile.GetXmlCode(lReportElementPhrase.StartPortion.EndIndex + 1, lReportElementPhrase.EndPortion.StartIndex - 1)
            ' Collects one processed copy of the body for each cross product; if there are none,
            ' the whole block is replaced by empty text.
            lXmlCode = String.Empty

            ' Each copy is processed inside the Using block of CreateActivatedContext, so the
            ' recursive call runs while that cross product's context is active, and the context is
            ' disposed right after.
            DirectCast(lReportElementInformation.Element, RepeaterReportElement).EvaluateCrossProducts(lReportElementInformation.Group, Sub(pCrossProducts)
                                                                                                                                   Dim lIsFirstCrossProduct As Boolean = False
                                                                                                                                   Dim lIsLastCrossProduct As Boolean = False

                                                                                                                                   For lCrossProductIndex As Integer = 0 To pCrossProducts.Count - 1
                                                                                                                                     Dim lCrossProduct = pCrossProducts(lCrossProductIndex)

                                                                                                                                     ' For three cross products the flags are first only,
                                                                                                                                     ' neither, then last only; a single cross product is
                                                                                                                                     ' both first and last.
                                                                                                                                     lIsFirstCrossProduct = (lCrossProductIndex = 0)
                                                                                                                                     lIsLastCrossProduct = (lCrossProductIndex = (pCrossProducts.Count - 1))

                                                                                                                                     Using lCrossProduct.CreateActivatedContext(lIsFirstCrossProduct, lIsLastCrossProduct)
                                                                                                                                       ' A fresh XmlFile is built from the saved body each
                                                                                                                                       ' time, because processing replaces phrases in place
                                                                                                                                       ' and would otherwise use them up after the first
                                                                                                                                       ' copy.
                                                                                                                                       lRepeaterXmlFile = New Io.XmlFile(Encoding.UTF8.GetBytes(lRepeaterBodyXml))
                                                                                                                                       Me.ProcessReportElementPhrases(lRepeaterXmlFile)
                                                                                                                                       ' Copies are appended without separators, in
                                                                                                                                       ' cross-product order.
                                                                                                                                       lXmlCode &= lRepeaterXmlFile.GetXmlCode()
                                                                                                                                     End Using
                                                                                                                                   Next
                                                                                                                                 End Sub)
            ' Replace RepeaterReportElement XML code block with processed body XML code.
            pXmlFile.SetContent(lReportElementPhrase.StartPortion.StartIndex, lReportElementPhrase.EndPortion.EndIndex, lXmlCode)

        End Select
      Loop While lReportElementPhrase IsNot Nothing
    End Sub

    ''' <summary>
    ''' Round-trips the text through XmlDocument so that marked elements can be removed as nodes.
    ''' The result is written back tab-indented with each attribute on its own line, and
    ''' GetXmlEncoding keeps the declared encoding. Loading throws if the processed text is not
    ''' well-formed XML.
    ''' </summary>
    Private Sub RemoveXmlElements(ByVal pXmlFile As Io.XmlFile)
      Dim xml As New XmlDocument()
      Dim builder As New StringBuilder()
      Dim settings As New XmlWriterSettings()

      xml.LoadXml(pXmlFile.GetXmlCode())
      Me.RemoveXmlElements(xml.DocumentElement, True)

      settings.Indent = True
      settings.IndentChars = ControlChars.Tab
      ' None leaves line breaks inside text and attribute values as they are, without normalizing
      ' or entitizing them.
      settings.NewLineHandling = NewLineHandling.None
      settings.NewLineOnAttributes = True
      Using writer As New XmlStringWriter(builder, GetXmlEncoding(xml.OuterXml))
        Using xmlWriter As XmlWriter = XmlWriter.Create(writer, settings)
          xml.Save(xmlWriter)
        End Using
      End Using
      pXmlFile.SetXmlCode(builder.ToString())
    End Sub

    ''' <summary>
    ''' Prunes depth-first: an element is removed when its name, any attribute name or value, or its
    ''' single text child contains the marker, and a removed subtree is not visited further. For
    ''' &lt;a&gt;&lt;b&gt;marker&lt;/b&gt;&lt;c/&gt;&lt;/a&gt;, b is removed and a keeps c, while
    ''' marker text next to sibling nodes removes nothing.
    ''' </summary>
    Private Sub RemoveXmlElements(ByVal pXmlNode As XmlNode, ByVal pIsRootElement As Boolean)
      Dim lIsElementRemovalRequested As Boolean = False
      Dim lElement As XmlElement = Nothing
      Dim lChildNodes As List(Of XmlNode) = Nothing

      If pXmlNode.NodeType = XmlNodeType.Element Then
        lElement = DirectCast(pXmlNode, XmlElement)
        lIsElementRemovalRequested = False

        If lElement.Name.Contains(RemoveParentXmlElementIndicator) Then lIsElementRemovalRequested = True
        For Each lAttribute In lElement.Attributes
          If TypeOf lAttribute Is XmlAttribute Then
            If DirectCast(lAttribute, XmlAttribute).Name.Contains(RemoveParentXmlElementIndicator) Then lIsElementRemovalRequested = True
            If DirectCast(lAttribute, XmlAttribute).Value.Contains(RemoveParentXmlElementIndicator) Then lIsElementRemovalRequested = True
          End If
          If lIsElementRemovalRequested Then Exit For
        Next

        ' If pXmlNode has only a single child node of type XmlNodeType.Text whose text
        ' contains the 'RemoveParentXmlElementIndicator' value, then the element is removed as well.
        If lElement.ChildNodes.Count = 1 AndAlso lElement.ChildNodes(0).NodeType = XmlNodeType.Text AndAlso lElement.ChildNodes(0).Value.Contains(RemoveParentXmlElementIndicator) Then lIsElementRemovalRequested = True

        If lIsElementRemovalRequested Then
          ' Removing the root would leave no document element, so a marker that reaches the root
          ' is raised as an error instead.
          If pIsRootElement Then Throw New Exception("The root element of an XML document cannot be removed.")
          lElement.ParentNode.RemoveChild(pXmlNode)
          Exit Sub
        End If

        lElement = Nothing
      End If

      ' Children are copied first because RemoveChild during recursion changes
      ' pXmlNode.ChildNodes, which would disturb a direct enumeration.
      lChildNodes = New List(Of XmlNode)
      For Each lChildNode In pXmlNode.ChildNodes
        lChildNodes.Add(lChildNode)
      Next
      For Each lChildNode In lChildNodes
        Me.RemoveXmlElements(lChildNode, False)
      Next
    End Sub

    ''' <summary>
    ''' Reads only the first node: an encoding attribute in the XML declaration picks the encoding
    ''' by name, and when the attribute is absent or empty, UTF-8 is used.
    ''' </summary>
    Private Shared Function GetXmlEncoding(ByVal pXmlCode As String) As Encoding
      Using lStringReader As New System.IO.StringReader(pXmlCode)
        Using lReader As XmlReader = XmlReader.Create(lStringReader, New XmlReaderSettings())
          lReader.Read()
          If lReader.GetAttribute("encoding") = String.Empty Then
            Return Encoding.UTF8
          Else
            ' Encoding.GetEncoding throws ArgumentException for a name it does not recognize.
            Return Encoding.GetEncoding(lReader.GetAttribute("encoding"))
          End If
        End Using
      End Using
    End Function
#End Region

#Region "Instance Constructors/Destructors"
    Public Sub New()
      MyBase.New()

      ' CodePage starts as UTF-8's code page.
      Me.CodePage = Encoding.UTF8.CodePage
    End Sub
#End Region
  End Class
End Namespace
