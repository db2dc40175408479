Imports System.Collections.Generic
Imports System.Linq
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Scripting

Namespace Persistency.Entities

  Friend Class MicrosoftExcelReport
    Inherits TemplateBasedReport
    Implements ICultureAwareReport

    ''' <summary>
    ''' Represents the behavior of exclusion of a visualization report element.
    ''' </summary>
    Friend Enum MicrosoftExcelReportVisualizationReportElementExclusionBehavior As Byte

      ExcludeElement = 0

      ExcludeRows = 1

      ExcludeChart = 2

      ExcludeSheet = 3

    End Enum

#Region "Report Element Phrase"

    ''' <summary>
    ''' Represents a report element phrase in the report template.
    ''' </summary>
    Private MustInherit Class ReportElementPhrase

      ''' <summary>
      ''' Contains the content instance of the report element phrase (e.g. Excel cell).
      ''' </summary>
      Private _Content As MicrosoftExcelWorkbook.WorkbookContent = Nothing

      ''' <summary>
      ''' Contains the report element phrase (e.g. "[[MyElement:22]]").
      ''' </summary>
      Private _Phrase As String = String.Empty

      ''' <summary>
      ''' Contains the prefix of the report element phrase (e.g. "[[").
      ''' </summary>
      Private _Prefix As String = String.Empty

      ''' <summary>
      ''' Contains the suffix of the report element phrase (e.g. "]]").
      ''' </summary>
      Private _Suffix As String = String.Empty

      ''' <summary>
      ''' Contains the report element code of the report element phrase (e.g. "MyElement").
      ''' </summary>
      Private _Code As String = String.Empty

      ''' <summary>
      ''' Contains the parameters of the report element phrase (e.g. "22").
      ''' </summary>
      Private _Parameters As String() = Nothing

      ''' <summary>
      ''' Gets the content instance of the report element phrase.
      ''' </summary>
      Friend ReadOnly Property Content As MicrosoftExcelWorkbook.WorkbookContent
        Get
          Return _Content
        End Get
      End Property

      ''' <summary>
      ''' Gets the report element phrase (e.g. "[[MyElement:22]]").
      ''' </summary>
      Friend ReadOnly Property Phrase As String
        Get
          Return _Phrase
        End Get
      End Property

      ''' <summary>
      ''' Gets the prefix of the report element phrase (e.g. "[[").
      ''' </summary>
      Friend ReadOnly Property Prefix As String
        Get
          Return _Prefix
        End Get
      End Property

      ''' <summary>
      ''' Gets the suffix of the report element phrase (e.g. "]]").
      ''' </summary>
      Friend ReadOnly Property Suffix As String
        Get
          Return _Suffix
        End Get
      End Property

      ''' <summary>
      ''' Gets the report element code of the report element phrase (e.g. "MyElement").
      ''' </summary>
      Friend ReadOnly Property Code As String
        Get
          Return _Code
        End Get
      End Property

      ''' <summary>
      ''' Gets the parameters of the report element phrase (e.g. "22").
      ''' </summary>
      Friend ReadOnly Property Parameters As String()
        Get
          Return _Parameters
        End Get
      End Property

      ''' <summary>
      ''' Gets the parameter text of the report element phrase (e.g. "22").
      ''' </summary>
      Friend ReadOnly Property ParameterText As String
        Get
          Return String.Join(ReportElementPhrasePartSeparator, Parameters)
        End Get
      End Property

      ''' <summary>
      ''' Creates a new instance.
      ''' </summary>
      ''' <param name="pContent">The content instance of the report element phrase.</param>
      ''' <param name="pPhrase">The report element phrase (e.g. "[[MyElement:22]]").</param>
      ''' <param name="pPrefix">The prefix of the report element phrase (e.g. "[[").</param>
      ''' <param name="pSuffix">The suffix of the report element phrase (e.g. "]]").</param>
      ''' <param name="pCode">The report element code of the report element phrase (e.g. "MyElement").</param>
      ''' <param name="pParameters">The parameters of the report element phrase (e.g. "22").</param>
      Friend Sub New(ByVal pContent As MicrosoftExcelWorkbook.WorkbookContent, ByVal pPhrase As String, ByVal pPrefix As String, ByVal pSuffix As String, ByVal pCode As String, ByVal pParameters As String())

        _Content = pContent
        _Phrase = pPhrase
        _Prefix = pPrefix
        _Suffix = pSuffix
        _Code = pCode
        _Parameters = pParameters

      End Sub

      ''' <summary>
      ''' Validates the current report element phrase.
      ''' </summary>
      ''' <param name="pReport">The report that the element phrase belongs to.</param>
      Friend MustOverride Sub Validate(ByVal pReport As TemplateBasedReport)

    End Class

    ''' <summary>
    ''' Represents a visualization report element phrase in the report template.
    ''' </summary>
    Private Class VisualizationReportElementPhrase
      Inherits ReportElementPhrase

      Friend Sub New(ByVal pContent As MicrosoftExcelWorkbook.WorkbookContent, ByVal pPhrase As String)

        MyBase.New(pContent, pPhrase, VisualizationReportElementPhrasePrefix, VisualizationReportElementPhraseSuffix, GetVisualizationReportElementCode(pPhrase), GetVisualizationReportElementParameters(pPhrase))

      End Sub

      Friend Overrides Sub Validate(ByVal pReport As TemplateBasedReport)

        Dim qElement As VisualizationReportElement = Nothing
        Dim qDisplayName As String = String.Empty

        Dim qExclusionBehavior As MicrosoftExcelReportVisualizationReportElementExclusionBehavior = MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeElement

        qElement = pReport.GetElementByCode(Of VisualizationReportElement)(Code)
        If qElement Is Nothing Then
          Throw New Exception("A visualization report element with code '" + Code + "' does not exist.")
        End If
        qDisplayName = qElement.Name + " (" + qElement.Code + ")"

        'check whether the report element phrase is present in the correct context in respect to various restrictions

        Select Case qElement.GetType

          Case GetType(ExpressionReportElement)

            If TypeOf Content IsNot MicrosoftExcelWorkbook.WorkbookCellContent AndAlso
             TypeOf Content IsNot MicrosoftExcelWorkbook.WorkbookWorksheetNamePortion AndAlso
             TypeOf Content IsNot MicrosoftExcelWorkbook.WorkbookWorksheetPageSetupAreaSectionPortion AndAlso
             TypeOf Content IsNot MicrosoftExcelWorkbook.WorkbookTextBoxPortion Then
              Throw New Exception("Expression report elements can only be referenced in cells, text boxes, worksheet names, or headers/footers of page setups of worksheets. Expression report element '" + qDisplayName + "' does not fulfill that requirement.")
            End If

          Case GetType(ChartReportElement)

            If TypeOf Content IsNot MicrosoftExcelWorkbook.WorkbookPicture Then
              Throw New Exception("Chart report elements can only be referenced in pictures. Chart report element '" + qDisplayName + "' does not fulfill that requirement.")
            End If

          Case GetType(HyperlinkReportElement)

            If TypeOf Content IsNot MicrosoftExcelWorkbook.WorkbookCellContent Then
              Throw New Exception("Hyperlink report elements can only be referenced in cells and hyperlinks in cells. Hyperlink report element '" + qDisplayName + "' does not fulfill that requirement.")
            End If

          Case GetType(ImageReportElement)

            If TypeOf Content IsNot MicrosoftExcelWorkbook.WorkbookPicture AndAlso
             TypeOf Content IsNot MicrosoftExcelWorkbook.WorkbookWorksheetPageSetupAreaSectionPortion Then
              Throw New Exception("Image report elements can only be referenced in pictures or in the header or footer (but only if 'Keep Original Size' is enabled).")
            End If

            'in addition some validation needs to be done for image report elements
            If TypeOf Content Is MicrosoftExcelWorkbook.WorkbookWorksheetPageSetupAreaSectionPortion AndAlso
             Not qElement.CastAs(Of ImageReportElement)().KeepOriginalSize Then
              Throw New Exception("Image report elements can only be used in headers/footers when 'Keep Original Size' is enabled. Image report element '" + qDisplayName + "' does not fulfill that requirement.")
            End If

          Case GetType(TableReportElement)

            Select Case qElement.CastAs(Of TableReportElement).ExportSettings.CastAs(Of MicrosoftExcelDataTableExportSettings).InsertionMode

              Case MicrosoftExcelWorkbook.MicrosoftExcelWorkbookDataTableInsertionMode.WriteToWorksheet

                If TypeOf Content IsNot MicrosoftExcelWorkbook.WorkbookCellContent Then
                  Throw New Exception("Table report elements with an insertion mode of 'Write To Worksheet' can only be referenced in cells. Table report element '" + qDisplayName + "' does not fulfill that requirement.")
                End If

              Case MicrosoftExcelWorkbook.MicrosoftExcelWorkbookDataTableInsertionMode.FillMsoChart

                If TypeOf Content IsNot MicrosoftExcelWorkbook.WorkbookChart Then
                  Throw New Exception("Table report elements with an insertion mode of 'Fill MSO Chart' can only be referenced in charts. Table report element '" + qDisplayName + "' does not fulfill that requirement.")
                End If

            End Select

        End Select

        'check whether the report element exclusion behavior is viable in the current context

        qExclusionBehavior = qElement.CastAs(Of VisualizationReportElement).ExclusionSettings.CastAs(Of MicrosoftExcelReportVisualizationReportElementExclusionSettings).ExclusionBehavior

        Select Case qElement.GetType

          Case GetType(ExpressionReportElement)

            If qExclusionBehavior = MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeChart Then
              Throw New Exception("Expression report elements cannot have exclusion behavior 'Exclude Chart'. Expression report element '" + qDisplayName + "' does not fulfill that requirement.")
            End If

            Select Case Content.GetType

              Case GetType(MicrosoftExcelWorkbook.WorkbookWorksheetNamePortion)

                If qExclusionBehavior = MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeRows Then
                  Throw New Exception("Expression report elements referenced in worksheet names cannot have exclusion behavior 'Exclude Rows'. Expression report element '" + qDisplayName + "' does not fulfill that requirement.")
                End If

              Case GetType(MicrosoftExcelWorkbook.WorkbookWorksheetPageSetupAreaSectionPortion)

                If qExclusionBehavior = MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeRows Then
                  Throw New Exception("Expression report elements referenced in headers/footers cannot have exclusion behavior 'Exclude Rows'. Expression report element '" + qDisplayName + "' does not fulfill that requirement.")
                End If
                If qExclusionBehavior = MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeSheet Then
                  Throw New Exception("Expression report elements referenced in worksheet names cannot have exclusion behavior 'Exclude Sheet'. Expression report element '" + qDisplayName + "' does not fulfill that requirement.")
                End If

            End Select

          Case GetType(TableReportElement)

            Select Case Content.GetType

              Case GetType(MicrosoftExcelWorkbook.WorkbookCellContent)

                If qExclusionBehavior = MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeChart Then
                  Throw New Exception("Table report elements referenced in worksheet cells cannot have exclusion behavior 'Exclude Chart'. Table report element '" + qDisplayName + "' does not fulfill that requirement.")
                End If

              Case GetType(MicrosoftExcelWorkbook.WorkbookChart)

                If qExclusionBehavior = MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeElement Then
                  Throw New Exception("Table report elements feeding MSO charts cannot have exclusion behavior 'Exclude Element'. Table report element '" + qDisplayName + "' does not fulfill that requirement.")
                End If

            End Select

          Case GetType(ChartReportElement)

            If qExclusionBehavior = MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeChart Then
              Throw New Exception("Chart report elements cannot have exclusion behavior 'Exclude Chart'. Chart report element '" + qDisplayName + "' does not fulfill that requirement.")
            End If

          Case GetType(ImageReportElement)

            If qExclusionBehavior = MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeChart Then
              Throw New Exception("Image report elements cannot have exclusion behavior 'Exclude Chart'. Image report element '" + qDisplayName + "' does not fulfill that requirement.")
            End If

            'in addition some validation needs to be done for image report elements
            If Content.GetType() Is GetType(MicrosoftExcelWorkbook.WorkbookWorksheetPageSetupAreaSectionPortion) Then
              If qExclusionBehavior = MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeRows Then
                Throw New Exception("Image report elements referenced in headers/footers cannot have exclusion behavior 'Exclude Rows'. Image report element '" + qDisplayName + "' does not fulfill that requirement.")
              End If
              If qExclusionBehavior = MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeSheet Then
                Throw New Exception("Image report elements referenced in headers/footers cannot have exclusion behavior 'Exclude Sheet'. Image report element '" + qDisplayName + "' does not fulfill that requirement.")
              End If
            End If

          Case GetType(HyperlinkReportElement)

            If qExclusionBehavior = MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeChart Then
              Throw New Exception("Hyperlink report elements cannot have exclusion behavior 'Exclude Chart'. Hyperlink report element '" + qDisplayName + "' does not fulfill that requirement.")
            End If

        End Select

      End Sub

    End Class

    ''' <summary>
    ''' Represents a repeater report element phrase in the report template.
    ''' </summary>
    Private Class RepeaterReportElementPhrase
      Inherits ReportElementPhrase

      Private _IsClosingPhrase As Boolean = False

      ''' <summary>
      ''' Gets a value indicating whether the current repeater report element phrase is a closing phrase.
      ''' </summary>
      Friend ReadOnly Property IsClosingPhrase As Boolean
        Get
          Return _IsClosingPhrase
        End Get
      End Property

      Friend Sub New(ByVal pContent As MicrosoftExcelWorkbook.WorkbookContent, ByVal pPhrase As String)

        MyBase.New(pContent, pPhrase, RepeaterReportElementPhrasePrefix, RepeaterReportElementPhraseSuffix, GetRepeaterReportElementCode(pPhrase), GetRepeaterReportElementParameters(pPhrase))

        _IsClosingPhrase = IsRepeaterReportElementClosingPhrase(pPhrase)

      End Sub

      Friend Overrides Sub Validate(ByVal pReport As TemplateBasedReport)

        'check whether the report element reference is valid
        If pReport.GetElementByCode(Of RepeaterReportElement)(Code) Is Nothing Then
          Throw New Exception("A repeater report element with code '" + Code + "' does not exist.")
        End If

        'repeater report elements can only be referenced in cells
        If TypeOf Content IsNot MicrosoftExcelWorkbook.WorkbookCellContent Then
          Throw New Exception("Repeater report elements can only be referenced in cells.")
        End If

      End Sub

    End Class

    ''' <summary>
    ''' Represents a repeater report element phrase pair in the report template.
    ''' </summary>
    Private Class RowRepeaterReportElementPhrasePair

      Private _OpeningPhrase As RepeaterReportElementPhrase = Nothing
      Private _ClosingPhrase As RepeaterReportElementPhrase = Nothing

      Friend ReadOnly Property OpeningPhrase As RepeaterReportElementPhrase
        Get
          Return _OpeningPhrase
        End Get
      End Property

      Friend ReadOnly Property ClosingPhrase As RepeaterReportElementPhrase
        Get
          Return _ClosingPhrase
        End Get
      End Property

      Friend Sub New(ByVal pOpeningPhrase As RepeaterReportElementPhrase, ByVal pClosingPhrase As RepeaterReportElementPhrase)

        _OpeningPhrase = pOpeningPhrase
        _ClosingPhrase = pClosingPhrase

      End Sub

    End Class

    ''' <summary>
    ''' Represents a condition report element phrase in the report template.
    ''' </summary>
    Private Class ConditionReportElementPhrase
      Inherits ReportElementPhrase

      Private _IsClosingPhrase As Boolean = False

      ''' <summary>
      ''' Gets a value indicating whether the current condition report element phrase is a closing phrase.
      ''' </summary>
      Friend ReadOnly Property IsClosingPhrase As Boolean
        Get
          Return _IsClosingPhrase
        End Get
      End Property

      Friend Sub New(ByVal pContent As MicrosoftExcelWorkbook.WorkbookContent, ByVal pPhrase As String)

        MyBase.New(pContent, pPhrase, ConditionReportElementPhrasePrefix, ConditionReportElementPhraseSuffix, GetConditionReportElementCode(pPhrase), GetConditionReportElementParameters(pPhrase))

        _IsClosingPhrase = IsConditionReportElementClosingPhrase(pPhrase)

      End Sub

      Friend Overrides Sub Validate(ByVal pReport As TemplateBasedReport)

        'check whether the report element reference is valid
        If pReport.GetElementByCode(Of ConditionReportElement)(Code) Is Nothing Then
          Throw New Exception("A condition report element with code '" + Code + "' does not exist.")
        End If

        'condition report elements can only be referenced in cells
        If TypeOf Content IsNot MicrosoftExcelWorkbook.WorkbookCellContent Then
          Throw New Exception("Condition report elements can only be referenced in cells.")
        End If

      End Sub

    End Class

    ''' <summary>
    ''' Represents a condition report element phrase pair in the report template.
    ''' </summary>
    Private Class RowConditionReportElementPhrasePair

      Private _OpeningPhrase As ConditionReportElementPhrase = Nothing
      Private _ClosingPhrase As ConditionReportElementPhrase = Nothing

      Friend ReadOnly Property OpeningPhrase As ConditionReportElementPhrase
        Get
          Return _OpeningPhrase
        End Get
      End Property

      Friend ReadOnly Property ClosingPhrase As ConditionReportElementPhrase
        Get
          Return _ClosingPhrase
        End Get
      End Property

      Friend Sub New(ByVal pOpeningPhrase As ConditionReportElementPhrase, ByVal pClosingPhrase As ConditionReportElementPhrase)

        _OpeningPhrase = pOpeningPhrase
        _ClosingPhrase = pClosingPhrase

      End Sub

    End Class

#End Region

    ''' <summary>
    ''' Gets or sets the expression yielding the name of the culture to be used by the current report.
    ''' </summary>
    <EntityProperty()>
    Friend Property CultureName As Expression = Nothing Implements ICultureAwareReport.CultureName

    Friend Overrides Function GetDefaultFileType() As FileType
      Return FileType.MicrosoftExcelWorkbook
    End Function

    Friend Overrides Function GetSupportedFileTypes() As IEnumerable(Of FileType)
      Return MicrosoftExcelWorkbook.GetSupportedOutputFileTypes()
    End Function

    Protected Overrides Function CreateReportDocument(ByVal pFileType As FileType, ByVal pTitle As String) As ReportDocument

      Dim qReportTemplates As IEnumerable(Of ReportTemplate) = Nothing

      qReportTemplates = GetTemplates()
      Using qWorkbook As MicrosoftExcelWorkbook = New MicrosoftExcelWorkbook(qReportTemplates.First().Content)

        'set the CultureInfo, if a custom one has been provided
        If CultureName IsNot Nothing Then
          qWorkbook.SetCulture(Globalization.CultureInfo.GetCultureInfo(CultureName.EvaluateScalar(Of String)()))
        End If

        'append all subsequent report templates
        For qTemplateIndex As Integer = 1 To qReportTemplates.Count - 1
          qWorkbook.Append(qReportTemplates.ElementAtOrDefault(qTemplateIndex).Content)
        Next qTemplateIndex

        ValidateReportTemplate(qWorkbook)

        'process all report elements
        ProcessReportElements(qWorkbook)

        qWorkbook.AutoAdjustColumnWidths("<<MdAdjustColumnWidth>>")
        qWorkbook.AutoAdjustRowHeights("<<MdAdjustRowHeight>>")

        Return New ReportDocument(Me, pTitle, pFileType, qWorkbook.GetContent(pFileType), TaskExecutionContext.Current.GetReportParameterValues(), GetEffectiveReportDocumentExpirationDateTimeUtc())

      End Using

    End Function

    Private Sub ValidateReportTemplate(ByVal pWorkbook As MicrosoftExcelWorkbook)

      Dim qValidVisualizationReportElementCodes As List(Of String) = New List(Of String)
      Dim qRepeaterReportElementCodesPerSheet As List(Of String) = New List(Of String)
      Dim qOpeningRepeaterReportElementCodesPerSheet As List(Of String) = New List(Of String)
      Dim qDuplicatedRepeaterReportElementCodes As List(Of String) = New List(Of String)
      Dim qValidConditionReportElementCodes As List(Of String) = New List(Of String)
      Dim qConditionReportElementCodesPerSheet As List(Of String) = New List(Of String)
      Dim qOpeningConditionReportElementCodesPerSheet As List(Of String) = New List(Of String)
      Dim qDuplicatedConditionReportElementCodes As List(Of String) = New List(Of String)
      Dim qReportElementCodeStack As Stack(Of String) = New Stack(Of String)()
      Dim qAllReportElementPhrases As List(Of ReportElementPhrase) = New List(Of ReportElementPhrase)
      Dim qSheetIndex As Integer = Integer.MinValue
      Dim qVisualizationReportElementPhrases As IEnumerable(Of VisualizationReportElementPhrase) = Nothing
      Dim qRepeaterReportElementPhrases As IEnumerable(Of RepeaterReportElementPhrase) = Nothing
      Dim qConditionReportElementPhrases As IEnumerable(Of ConditionReportElementPhrase) = Nothing
      Dim qDuplicatedWorkbookContentIdentifierCondition As String = String.Empty
      Dim qDuplicatedWorkbookContentIdentifiers As List(Of String) = New List(Of String)

      qVisualizationReportElementPhrases = GetReportElementPhrases(Of VisualizationReportElementPhrase)(pWorkbook)
      qRepeaterReportElementPhrases = GetReportElementPhrases(Of RepeaterReportElementPhrase)(pWorkbook)
      qConditionReportElementPhrases = GetReportElementPhrases(Of ConditionReportElementPhrase)(pWorkbook)
      qAllReportElementPhrases.AddRange(qVisualizationReportElementPhrases)
      qAllReportElementPhrases.AddRange(qRepeaterReportElementPhrases)
      qAllReportElementPhrases.AddRange(qConditionReportElementPhrases)

      'validate all report element phrases
      For Each qPhrase In qAllReportElementPhrases
        qPhrase.Validate(Me)
      Next qPhrase

      'validate the repeater report elements in all worksheets
      For Each qWorksheetId In pWorkbook.GetWorksheetIds()

        qSheetIndex = pWorkbook.GetWorksheetIndex(qWorksheetId) + 1

        qRepeaterReportElementCodesPerSheet.Clear()
        qDuplicatedRepeaterReportElementCodes.Clear()
        qOpeningRepeaterReportElementCodesPerSheet.Clear()

        'check for repeater report elements that may not be used in conjunction with other repeater report elements on the same worksheet
        For Each qPhrase In GetRepeaterReportElementPhrases(pWorkbook, qWorksheetId)
          If Not qRepeaterReportElementCodesPerSheet.Contains(qPhrase.Code) Then
            qRepeaterReportElementCodesPerSheet.Add(qPhrase.Code)
          End If
          If qPhrase.IsClosingPhrase Then
            If qOpeningRepeaterReportElementCodesPerSheet.Contains(qPhrase.Code) Then
              qOpeningRepeaterReportElementCodesPerSheet.Remove(qPhrase.Code)
            End If
            If Not qDuplicatedRepeaterReportElementCodes.Contains(qPhrase.Code) Then
              qDuplicatedRepeaterReportElementCodes.Add(qPhrase.Code)
            End If
          Else
            If Not qDuplicatedRepeaterReportElementCodes.Contains(qPhrase.Code) AndAlso Not qOpeningRepeaterReportElementCodesPerSheet.Contains(qPhrase.Code) Then
              qOpeningRepeaterReportElementCodesPerSheet.Add(qPhrase.Code)
            End If
          End If
        Next qPhrase

        'ensure there is only one sheet repeater
        If qOpeningRepeaterReportElementCodesPerSheet.Count > 1 Then
          Throw New Exception("Worksheet number " + qSheetIndex.ToString() + " has more than one sheet repeater element. Only one sheet repeater element is allowed per worksheet.")
        End If

        qValidVisualizationReportElementCodes.Clear()

        'validate sheet repeater report elements
        For Each qPhrase In GetRepeaterReportElementPhrases(pWorkbook, qWorksheetId)

          If qOpeningRepeaterReportElementCodesPerSheet.Contains(qPhrase.Code) AndAlso qValidVisualizationReportElementCodes.Contains(qPhrase.Code) Then
            Throw New Exception("Sheet repeater element '" + qPhrase.Code + "' occurs more than once on worksheet number " + qSheetIndex.ToString() + ". Any sheet repeater element can only be present once on a worksheet.")
          End If
          qValidVisualizationReportElementCodes.Add(qPhrase.Code)

        Next qPhrase

        qReportElementCodeStack.Clear()

        'validate the nesting of row repeater report elements
        For Each qOrderedPhrase In GetRepeaterReportElementPhrases(pWorkbook, qWorksheetId).Select(Function(qPhrase As RepeaterReportElementPhrase) qPhrase).OrderBy(Function(qPhrase As RepeaterReportElementPhrase) DirectCast(qPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex)

          If qDuplicatedRepeaterReportElementCodes.Contains(qOrderedPhrase.Code) Then
            If qOrderedPhrase.IsClosingPhrase Then
              If qReportElementCodeStack.Count = 0 Then
                Throw New Exception("Row repeater element '" + qOrderedPhrase.Code + "' is closed unexpectedly in worksheet number " + qSheetIndex.ToString() + ", row number " + DirectCast(qOrderedPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex.ToString() + ".")
              ElseIf qReportElementCodeStack.Peek() <> qOrderedPhrase.Code Then
                Throw New Exception("Row repeater element '" + qOrderedPhrase.Code + "' is closed unexpectedly in worksheet number " + qSheetIndex.ToString() + ", row number " + DirectCast(qOrderedPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex.ToString() + ". Closing of row repeater element '" + qReportElementCodeStack.Peek() + "' was expected.")
              Else
                qReportElementCodeStack.Pop()
                If qReportElementCodeStack.Contains(qOrderedPhrase.Code) Then
                  Throw New Exception("Row repeater element '" + qOrderedPhrase.Code + "' is nested in itself in worksheet number " + qSheetIndex.ToString() + ".")
                End If
              End If
            Else
              qReportElementCodeStack.Push(qOrderedPhrase.Code)
            End If
          End If

        Next qOrderedPhrase

        If qReportElementCodeStack.Count <> 0 Then
          Throw New Exception("Row repeater element '" + qReportElementCodeStack.Peek() + "' is not closed in worksheet number " + qSheetIndex.ToString() + ".")
        End If

        'ensure that all opening and closing repeater phrases are not in the same row
        For Each qPhrasePair In GetRowRepeaterReportElementPhrasePairs(pWorkbook, qWorksheetId)
          If DirectCast(qPhrasePair.OpeningPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex = DirectCast(qPhrasePair.ClosingPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex Then
            Throw New Exception("Row repeater element '" + qPhrasePair.OpeningPhrase.Code + "' has its opening and closing phrase in the same row in worksheet number " + qSheetIndex.ToString() + ".")
          End If
        Next qPhrasePair

      Next qWorksheetId

      'validate the condition report elements in all worksheets
      For Each qWorksheetId In pWorkbook.GetWorksheetIds()

        qSheetIndex = pWorkbook.GetWorksheetIndex(qWorksheetId) + 1

        qConditionReportElementCodesPerSheet.Clear()
        qDuplicatedConditionReportElementCodes.Clear()
        qOpeningConditionReportElementCodesPerSheet.Clear()

        'check for condition report elements that may not be used in conjunction with
        'other condition report elements on the same worksheet
        For Each qPhrase In GetConditionReportElementPhrases(pWorkbook, qWorksheetId)
          If Not qConditionReportElementCodesPerSheet.Contains(qPhrase.Code) Then
            qConditionReportElementCodesPerSheet.Add(qPhrase.Code)
          End If
          If qPhrase.IsClosingPhrase Then
            If qOpeningConditionReportElementCodesPerSheet.Contains(qPhrase.Code) Then
              qOpeningConditionReportElementCodesPerSheet.Remove(qPhrase.Code)
            End If
            If Not qDuplicatedConditionReportElementCodes.Contains(qPhrase.Code) Then
              qDuplicatedConditionReportElementCodes.Add(qPhrase.Code)
            End If
          Else
            If Not qDuplicatedConditionReportElementCodes.Contains(qPhrase.Code) AndAlso
             Not qOpeningConditionReportElementCodesPerSheet.Contains(qPhrase.Code) Then
              qOpeningConditionReportElementCodesPerSheet.Add(qPhrase.Code)
            End If
          End If
        Next qPhrase

        'ensure there is only one sheet condition per sheet
        If qOpeningConditionReportElementCodesPerSheet.Count > 1 Then
          Throw New Exception("Worksheet number " + qSheetIndex.ToString() + " has more than one sheet condition element. Only one sheet condition element is allowed per worksheet.")
        End If

        qValidVisualizationReportElementCodes.Clear()

        'validate sheet condition report elements
        For Each qPhrase In GetConditionReportElementPhrases(pWorkbook, qWorksheetId)
          If qOpeningConditionReportElementCodesPerSheet.Contains(qPhrase.Code) AndAlso
           qValidVisualizationReportElementCodes.Contains(qPhrase.Code) Then
            Throw New Exception("Sheet condition element '" + qPhrase.Code + "' occurs more than once on worksheet number " + qSheetIndex.ToString() + ". Any sheet condition element can only be present once on a worksheet.")
          End If
          qValidVisualizationReportElementCodes.Add(qPhrase.Code)
        Next qPhrase

        qReportElementCodeStack.Clear()

        'validate the nesting of row condition report elements
        For Each qOrderedPhrase In GetConditionReportElementPhrases(pWorkbook, qWorksheetId).Select(Function(qPhrase As ConditionReportElementPhrase) qPhrase).OrderBy(Function(qPhrase As ConditionReportElementPhrase) DirectCast(qPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex)
          If qDuplicatedConditionReportElementCodes.Contains(qOrderedPhrase.Code) Then
            If qOrderedPhrase.IsClosingPhrase Then
              If qReportElementCodeStack.Count = 0 Then
                Throw New Exception("Row condition element '" + qOrderedPhrase.Code + "' is closed unexpectedly in worksheet number " + qSheetIndex.ToString() + ", row number " + DirectCast(qOrderedPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex.ToString() + ".")
              ElseIf qReportElementCodeStack.Peek() <> qOrderedPhrase.Code Then
                Throw New Exception("Row condition element '" + qOrderedPhrase.Code + "' is closed unexpectedly in worksheet number " + qSheetIndex.ToString() + ", row number " + DirectCast(qOrderedPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex.ToString() + ". Closing of row repeater element '" + qReportElementCodeStack.Peek() + "' was expected.")
              Else
                qReportElementCodeStack.Pop()
                If qReportElementCodeStack.Contains(qOrderedPhrase.Code) Then
                  Throw New Exception("Row condition element '" + qOrderedPhrase.Code + "' is nested in itself in worksheet number " + qSheetIndex.ToString() + ".")
                End If
              End If
            Else
              qReportElementCodeStack.Push(qOrderedPhrase.Code)
            End If
          End If
        Next qOrderedPhrase

        If qReportElementCodeStack.Count <> 0 Then
          Throw New Exception("Row condition element '" + qReportElementCodeStack.Peek() + "' is not closed in worksheet number " + qSheetIndex.ToString() + ".")
        End If

        'ensure that all opening and closing condition phrases are not in the same row
        For Each qPhrasePair In GetRowConditionReportElementPhrasePairs(pWorkbook, qWorksheetId)
          If DirectCast(qPhrasePair.OpeningPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex = DirectCast(qPhrasePair.ClosingPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex Then
            Throw New Exception("Row condition element '" + qPhrasePair.OpeningPhrase.Code + "' has its opening and closing phrase in the same row in worksheet number " + qSheetIndex.ToString() + ".")
          End If
        Next qPhrasePair

      Next qWorksheetId

      'ensure that every header/footer section references at most one image report element
      For Each qPhrase In qVisualizationReportElementPhrases
        If TypeOf GetElementInfoByCode(qPhrase.Code).Element Is ImageReportElement AndAlso
         TypeOf qPhrase.Content Is MicrosoftExcelWorkbook.WorkbookWorksheetPageSetupAreaSectionPortion Then

          Dim qPortionReference As MicrosoftExcelWorkbook.WorkbookWorksheetPageSetupAreaSectionPortionReference = qPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookWorksheetPageSetupAreaSectionPortionReference)()

          qDuplicatedWorkbookContentIdentifierCondition = qPortionReference.Area.ToString() + "☼" +
                                                          qPortionReference.AreaType.ToString() + "☼" +
                                                          qPortionReference.Section.ToString()
          If qDuplicatedWorkbookContentIdentifiers.Contains(qDuplicatedWorkbookContentIdentifierCondition) Then
            Throw New Exception("Every header/footer section may only contain the reference to a single image report element.")
          Else
            qDuplicatedWorkbookContentIdentifiers.Add(qDuplicatedWorkbookContentIdentifierCondition)
          End If

        End If
      Next qPhrase

    End Sub

    ''' <summary>
    ''' Processes all report elements that are part of the current report.
    ''' </summary>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    Private Sub ProcessReportElements(ByVal pWorkbook As MicrosoftExcelWorkbook)

      Dim qEvaluatedSheetIds As New List(Of String)

      For Each qWorksheetId In pWorkbook.GetWorksheetIds()

        qEvaluatedSheetIds.AddRange(ProcessSheetRepeater(pWorkbook, qWorksheetId))

        'otherwise the sheet repeater has already processed all report elements on it
        If Not qEvaluatedSheetIds.Contains(qWorksheetId) Then
          ProcessReportElements(pWorkbook, qWorksheetId)
        End If

      Next qWorksheetId

    End Sub

    ''' <summary>
    ''' Processes all report elements that are part of the current report on a given worksheet.
    ''' </summary>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    ''' <param name="pWorksheetId">The ID of the worksheet to be processed.</param>
    Private Sub ProcessReportElements(ByVal pWorkbook As MicrosoftExcelWorkbook, ByVal pWorksheetId As String)

      Dim qFirstReportElementPhrase As ReportElementPhrase = Nothing
      Dim qSubsequentReportElementPhrases As IEnumerable(Of ReportElementPhrase) = Nothing
      Dim qConcurrentReportElementPhrases As List(Of ReportElementPhrase) = New List(Of ReportElementPhrase)
      Dim qTableReportElements As List(Of TableReportElement) = New List(Of TableReportElement)
      Dim qConcurrentTableReportElementPhrases As List(Of VisualizationReportElementPhrase) = New List(Of VisualizationReportElementPhrase)
      Dim qReportElementInformation As TemplateBasedReport.ReportElementInformation = Nothing
      Dim qConditionReportElementGroup As ReportElementGroup = Nothing

      Dim qSheetConditionPhrase As ConditionReportElementPhrase = Nothing
      Dim qSecondVisualizationPhrase As VisualizationReportElementPhrase = Nothing

      'check whether the sheet condition of the given worksheet is fulfilled
      qSheetConditionPhrase = GetSheetConditionReportElementPhrase(pWorkbook, pWorksheetId)
      If qSheetConditionPhrase IsNot Nothing Then

        qReportElementInformation = GetElementInfoByCode(qSheetConditionPhrase.Code)
        qConditionReportElementGroup = qReportElementInformation.Group

        'if the condition is fulfilled only the report element phrase is removed, otherwise the whole worksheet is deleted
        If DirectCast(qReportElementInformation.Element, ConditionReportElement).Evaluate(qConditionReportElementGroup) Then
          pWorkbook.SetContainerContent(qSheetConditionPhrase.Content.ContainerReference, Nothing)
        Else
          pWorkbook.DeleteWorksheet(pWorksheetId)
          Exit Sub
        End If

      End If

      'process the first cell-based report element phrase of the current worksheet
      'if the phrases in its row belong to synchronized tables, process all those tables together
      'repeat this step until no cell-based phrase is left
      Do

        'on every iteration, we need to get the first report element phrase in the template, and depending on its type, we need to
        'update the report elements present of either the same row or set of rows
        qSubsequentReportElementPhrases = GetReportElementPhrases(Of ReportElementPhrase)(pWorkbook, pWorksheetId).Select(Function(qPhrase As ReportElementPhrase) qPhrase).Where(Function(qPhrase As ReportElementPhrase) TypeOf qPhrase.Content.ContainerReference Is MicrosoftExcelWorkbook.WorkbookCellBasedReference).OrderBy(Function(qPhrase As ReportElementPhrase) DirectCast(qPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellBasedReference).RowIndex)
        qFirstReportElementPhrase = qSubsequentReportElementPhrases.FirstOrDefault()

        If qFirstReportElementPhrase Is Nothing Then
          Exit Do
        End If

        qConcurrentReportElementPhrases.Clear()
        For Each qPhrase In qSubsequentReportElementPhrases
          If qPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookCellBasedReference).RowIndex = qFirstReportElementPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookCellBasedReference).RowIndex Then
            qConcurrentReportElementPhrases.Add(qPhrase)
          End If
        Next qPhrase

        qTableReportElements.Clear()
        qConcurrentTableReportElementPhrases.Clear()
        For Each qPhrase In qConcurrentReportElementPhrases
          qReportElementInformation = GetElementInfoByCode(qPhrase.Code)
          If TypeOf qReportElementInformation.Element Is TableReportElement Then
            qTableReportElements.Add(qReportElementInformation.Element)
            qConcurrentTableReportElementPhrases.Add(qPhrase)
          End If
        Next qPhrase

        If qTableReportElements.Count >= 1 AndAlso qTableReportElements.First().ExportSettings.CastAs(Of MicrosoftExcelDataTableExportSettings).SynchronizeCellInsertion Then

          'whether cell insertion is synchronized is decided by the first table in the row

          ProcessSynchronizedTables(pWorkbook, pWorksheetId, qConcurrentTableReportElementPhrases)

          If Not pWorkbook.HasWorksheet(pWorksheetId) Then
            Exit Do
          End If

        Else

          'process the report element phrase based on its type (as each needs a different treatment)
          Select Case qFirstReportElementPhrase.GetType()

            Case GetType(ConditionReportElementPhrase)
              ProcessRowCondition(pWorkbook, qFirstReportElementPhrase)

            Case GetType(RepeaterReportElementPhrase)
              ProcessRowRepeater(pWorkbook, qFirstReportElementPhrase)

            Case GetType(VisualizationReportElementPhrase)
              ProcessVisualization(pWorkbook, qFirstReportElementPhrase)

          End Select

          If Not pWorkbook.HasWorksheet(pWorksheetId) Then
            Exit Do
          End If

        End If

      Loop

      'process all other visualization report elements that are part of the current worksheet (i.e. those that are not in cells)
      Do

        qSecondVisualizationPhrase = GetVisualizationReportElementPhrases(pWorkbook, pWorksheetId).Select(Function(qPhrase As VisualizationReportElementPhrase) qPhrase).Where(Function(qPhrase As VisualizationReportElementPhrase) Not TypeOf qPhrase.Content Is MicrosoftExcelWorkbook.WorkbookCellContent).FirstOrDefault()
        If qSecondVisualizationPhrase Is Nothing Then
          Exit Do
        End If

        ProcessVisualization(pWorkbook, qSecondVisualizationPhrase)

        'the element processing might have caused the current worksheet to be deleted
        If Not pWorkbook.HasWorksheet(pWorksheetId) Then
          Exit Do
        End If

      Loop

    End Sub

    ''' <summary>
    ''' Processes a given subset of the report elements that are part of the current report on a given worksheet.
    ''' </summary>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    ''' <param name="pWorksheetId">The ID of the worksheet to be processed.</param>
    ''' <param name="pFromRowIndex">The index of the first row to be processed.</param>
    ''' <param name="pToRowIndex">The index of the last row to be processed.</param>
    ''' <returns>A changeset containing all changes that have been performed in the course of the processing.</returns>
    Private Function ProcessReportElements(ByVal pWorkbook As MicrosoftExcelWorkbook, ByVal pWorksheetId As String, ByVal pFromRowIndex As Integer, ByVal pToRowIndex As Integer) As MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges

      Dim qCurrentFromRowIndex As Integer = Integer.MinValue
      Dim qCurrentToRowIndex As Integer = Integer.MinValue
      Dim qFirstReportElementPhrase As ReportElementPhrase = Nothing
      Dim qSubsequentReportElementPhrases As IEnumerable(Of ReportElementPhrase) = Nothing
      Dim qConcurrentReportElementPhrases As List(Of ReportElementPhrase) = New List(Of ReportElementPhrase)
      Dim qTableReportElements As List(Of TableReportElement) = New List(Of TableReportElement)
      Dim qConcurrentTableReportElementPhrases As List(Of VisualizationReportElementPhrase) = New List(Of VisualizationReportElementPhrase)
      Dim qWorkbookChanges As MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges = New MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges
      Dim qReportElementInformation As TemplateBasedReport.ReportElementInformation = Nothing

      qCurrentFromRowIndex = pFromRowIndex
      qCurrentToRowIndex = pToRowIndex

      Do

        'on every iteration, we need to get the first report element phrase in the template, and depending on its type, we need to
        'update the report elements present of either the same row or set of rows
        qSubsequentReportElementPhrases = GetReportElementPhrases(Of ReportElementPhrase)(pWorkbook, pWorksheetId, qCurrentFromRowIndex, qCurrentToRowIndex)
        qFirstReportElementPhrase = qSubsequentReportElementPhrases.FirstOrDefault()

        If qFirstReportElementPhrase Is Nothing Then
          Exit Do
        End If

        qConcurrentReportElementPhrases.Clear()
        For Each qPhrase In qSubsequentReportElementPhrases
          If qPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookCellBasedReference).RowIndex = qFirstReportElementPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookCellBasedReference).RowIndex Then
            qConcurrentReportElementPhrases.Add(qPhrase)
          End If
        Next qPhrase

        qTableReportElements.Clear()
        qConcurrentTableReportElementPhrases.Clear()
        For Each qConcurrentReportElementPhrase In qConcurrentReportElementPhrases
          qReportElementInformation = GetElementInfoByCode(qConcurrentReportElementPhrase.Code)
          If TypeOf qReportElementInformation.Element Is TableReportElement Then
            qTableReportElements.Add(qReportElementInformation.Element)
            qConcurrentTableReportElementPhrases.Add(qConcurrentReportElementPhrase)
          End If
        Next qConcurrentReportElementPhrase

        If qTableReportElements.Count >= 1 AndAlso qTableReportElements.First().ExportSettings.CastAs(Of MicrosoftExcelDataTableExportSettings).SynchronizeCellInsertion Then

          qWorkbookChanges.Add(ProcessSynchronizedTables(pWorkbook, pWorksheetId, qConcurrentTableReportElementPhrases))

          If Not pWorkbook.HasWorksheet(pWorksheetId) Then
            Exit Do
          Else
            'adjust the processing range, as otherwise further changes would be neglected
            qCurrentToRowIndex = pToRowIndex + qWorkbookChanges.GetEffectivelyAddedOrRemovedRows()
          End If

        Else

          Select Case qFirstReportElementPhrase.GetType()

            Case GetType(ConditionReportElementPhrase)
              qWorkbookChanges.Add(ProcessRowCondition(pWorkbook, qFirstReportElementPhrase))

            Case GetType(RepeaterReportElementPhrase)
              qWorkbookChanges.Add(ProcessRowRepeater(pWorkbook, qFirstReportElementPhrase))

            Case GetType(VisualizationReportElementPhrase)
              qWorkbookChanges.Add(ProcessVisualization(pWorkbook, qFirstReportElementPhrase))

          End Select

          'adjust the processing range, as otherwise further changes would be neglected
          qCurrentToRowIndex = pToRowIndex + qWorkbookChanges.GetEffectivelyAddedOrRemovedRows()

          If Not pWorkbook.GetWorksheetIds().Contains(pWorksheetId) Then
            Exit Do
          End If

        End If

      Loop

      Return qWorkbookChanges

    End Function

    Private Function ProcessSynchronizedTables(ByVal pWorkbook As MicrosoftExcelWorkbook, ByVal pWorksheetId As String, ByVal pPhrases As IEnumerable(Of VisualizationReportElementPhrase)) As MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges

      Dim qDataTableRowCount As Integer = 0
      Dim qTopRowIndex As Integer = 0
      Dim qMaximalDataTableRowCount As Integer = 0
      Dim qVisualizationReportElementCreationResults As New List(Of VisualizationReportElement.VisualizationReportElementCreationResult)
      Dim qVisualizationReportElementCreationResultMap As Dictionary(Of VisualizationReportElement.VisualizationReportElementCreationResult, VisualizationReportElementPhrase) = New Dictionary(Of VisualizationReportElement.VisualizationReportElementCreationResult, VisualizationReportElementPhrase)
      Dim qWorkbookChanges As MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges = New MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges

      qTopRowIndex = pPhrases.First().Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookCellBasedReference).RowIndex

      'note that for evaluating dynamic visualizations, the phrases need to be given - this provides the context, on which most dynamic visualizations rely
      For Each qPhrase In pPhrases
        qVisualizationReportElementCreationResults.Add(EvaluateVisualizationResult(qPhrase))
        qVisualizationReportElementCreationResultMap(qVisualizationReportElementCreationResults.Last()) = qPhrase
      Next qPhrase

      For Each qVisualizationReportElementCreationResult In qVisualizationReportElementCreationResults
        If qVisualizationReportElementCreationResult.Type = VisualizationReportElement.VisualizationReportElementCreationResultType.Success Then
          qDataTableRowCount = DirectCast(qVisualizationReportElementCreationResult.Visualization, Data.DataTable).Rows.Count
          If qDataTableRowCount > qMaximalDataTableRowCount Then
            qMaximalDataTableRowCount = qDataTableRowCount
          End If
        End If
      Next qVisualizationReportElementCreationResult

      'insert spare rows if necessary
      If qMaximalDataTableRowCount > 1 Then
        pWorkbook.InsertRows(pWorksheetId, qTopRowIndex + 2, qMaximalDataTableRowCount - 1)
        qWorkbookChanges.RegisterRowChange(False, qTopRowIndex + 2, qTopRowIndex + qMaximalDataTableRowCount, 0, Integer.MaxValue)
      End If

      For Each qVisualizationReportElementCreationResult In qVisualizationReportElementCreationResults

        If qVisualizationReportElementCreationResult.Type = VisualizationReportElement.VisualizationReportElementCreationResultType.Success Then
          DirectCast(qVisualizationReportElementCreationResult.Visualization, Data.DataTable).ExportSettings.CastAs(Of MicrosoftExcelDataTableExportSettings).RowInsertionMode = MicrosoftExcelWorkbook.MicrosoftExcelWorkbookDataTableRowInsertionMode.Overwrite
        End If
        qWorkbookChanges.Add(ProcessVisualizationResult(pWorkbook, qVisualizationReportElementCreationResultMap(qVisualizationReportElementCreationResult), qVisualizationReportElementCreationResult))

        'the element processing might have caused the current worksheet to be deleted
        If Not pWorkbook.HasWorksheet(pWorksheetId) Then
          Return qWorkbookChanges
        End If

      Next qVisualizationReportElementCreationResult

      pWorkbook.DeleteRows(pWorksheetId, qTopRowIndex + qMaximalDataTableRowCount, 1)
      pWorkbook.DeleteRows(pWorksheetId, qTopRowIndex + qMaximalDataTableRowCount, 1)
      pWorkbook.DeleteRows(pWorksheetId, qTopRowIndex + qMaximalDataTableRowCount, 1)
      qWorkbookChanges.RegisterRowChange(True, qTopRowIndex + qMaximalDataTableRowCount, qTopRowIndex + qMaximalDataTableRowCount + 2, 0, Integer.MaxValue)

      Return qWorkbookChanges

    End Function

    ''' <summary>
    ''' Processes the sheet repeater of a given worksheet.
    ''' </summary>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    ''' <param name="pWorksheetId">The ID of the worksheet to be processed.</param>
    ''' <returns>The list of IDs of all worksheets affected by the processing.</returns>
    Private Function ProcessSheetRepeater(ByVal pWorkbook As MicrosoftExcelWorkbook, ByVal pWorksheetId As String) As String()

      Dim qSheetRepeaterElement As RepeaterReportElement = Nothing
      Dim qSheetRepeaterGroup As ReportElementGroup = Nothing
      Dim qSheetRepeaterPhrase As RepeaterReportElementPhrase = Nothing
      Dim qCloningTargetSheetIndex As Integer = Integer.MinValue
      Dim qCloningWorksheetIds As List(Of String) = New List(Of String)
      Dim qWorksheetNames As List(Of String) = New List(Of String)
      Dim qCurrentSheetRepeatedItemIndex As Integer = Integer.MinValue
      Dim qTargetSheetIndex As Integer = Integer.MinValue
      Dim qDeletedWorksheetCount As Integer = Integer.MinValue
      Dim qClonedWorksheetIds As List(Of String) = New List(Of String)
      Dim qClonedFromWorksheetIdsMapping As Dictionary(Of String, String) = New Dictionary(Of String, String)
      Dim qSheetRepeaterInitiallyAffectedSheet As Boolean = False
      Dim qNextSheetIndex As Integer = Integer.MinValue
      Dim qSheetRepeaterElementInformation As TemplateBasedReport.ReportElementInformation = Nothing

      qSheetRepeaterPhrase = GetSheetRepeaterReportElementPhrase(pWorkbook, pWorksheetId)

      'check whether there is a sheet repeater active for the provided worksheet
      If qSheetRepeaterPhrase Is Nothing Then

        Return {}

      Else

        qCloningTargetSheetIndex = pWorkbook.GetWorksheetIndex(pWorksheetId)

        'if the repeated worksheet is the active one, the active index in the workbook has to be restored afterwards
        If qCloningTargetSheetIndex = pWorkbook.GetActiveWorksheetIndex() Then
          qSheetRepeaterInitiallyAffectedSheet = True
          qNextSheetIndex = qCloningTargetSheetIndex
        End If

        qSheetRepeaterElementInformation = GetElementInfoByCode(qSheetRepeaterPhrase.Code)
        qSheetRepeaterElement = qSheetRepeaterElementInformation.Element.CastAs(Of RepeaterReportElement)()
        qSheetRepeaterGroup = qSheetRepeaterElementInformation.Group

        'remember the IDs and names of all worksheets covered by the sheet repeater
        For qSheetRepeaterItemIndex As Integer = 0 To qSheetRepeaterElement.NumberOfRepeatedItems - 1
          qCloningWorksheetIds.Add(pWorkbook.GetWorksheetId(qCloningTargetSheetIndex + qSheetRepeaterItemIndex))
          qWorksheetNames.Add(pWorkbook.GetWorksheetName(pWorkbook.GetWorksheetId(qCloningTargetSheetIndex + qSheetRepeaterItemIndex)))
        Next qSheetRepeaterItemIndex

        'evaluate all cross products of the sheet repeater and process the worksheets accordingly
        qSheetRepeaterElement.EvaluateCrossProducts(qSheetRepeaterGroup,
          Sub(pCrossProducts As IEnumerable(Of RepeaterReportElement.RepeatedCrossProduct))

            'if there are no cross products, all covered worksheets have to be deleted
            If pCrossProducts.Count = 0 Then

              For Each qCloningWorksheetId In qCloningWorksheetIds
                pWorkbook.DeleteWorksheet(qCloningWorksheetId)
              Next qCloningWorksheetId

            Else

              'remove the sheet repeater phrase
              pWorkbook.SetContainerContent(qSheetRepeaterPhrase.Content.ContainerReference, Nothing)
              'n.b. do not delete the row, as this will only use additional resources due to the subsequent update of references

              'use random GUIDs in order to ensure no accidental overwrites happen
              For Each qCloningWorksheetId In qCloningWorksheetIds
                pWorkbook.SetWorksheetName(qCloningWorksheetId, Guid.NewGuid().ToString().Substring(0, 30))
              Next qCloningWorksheetId

              'loop through all cross products and clone the worksheets as required; the original worksheets are used for the first cross product last
              qCurrentSheetRepeatedItemIndex = 1
              qDeletedWorksheetCount = 0
              Do

                If qCurrentSheetRepeatedItemIndex = pCrossProducts.Count() Then
                  qCurrentSheetRepeatedItemIndex = 0
                End If

                qClonedWorksheetIds.Clear()
                qClonedFromWorksheetIdsMapping.Clear()

                For qSheetRepeaterItemIndex As Integer = 0 To qSheetRepeaterElement.NumberOfRepeatedItems - 1

                  qTargetSheetIndex = qCloningTargetSheetIndex + qCurrentSheetRepeatedItemIndex * qSheetRepeaterElement.NumberOfRepeatedItems + qSheetRepeaterItemIndex
                  If qCurrentSheetRepeatedItemIndex > 0 Then
                    qTargetSheetIndex -= qDeletedWorksheetCount
                  End If

                  If qCurrentSheetRepeatedItemIndex = 0 Then
                    pWorkbook.SetWorksheetName(qCloningWorksheetIds(qSheetRepeaterItemIndex), qWorksheetNames(qSheetRepeaterItemIndex))
                  End If
                  If qCurrentSheetRepeatedItemIndex >= 1 Then
                    pWorkbook.CloneWorksheet(qCloningWorksheetIds(qSheetRepeaterItemIndex), qTargetSheetIndex, qWorksheetNames(qSheetRepeaterItemIndex))
                  End If

                  qClonedWorksheetIds.Add(pWorkbook.GetWorksheetId(qTargetSheetIndex))
                  qClonedFromWorksheetIdsMapping.Add(qClonedWorksheetIds.Last(), qCloningWorksheetIds(qSheetRepeaterItemIndex))

                Next qSheetRepeaterItemIndex

                'let the newly cloned worksheets reference each other instead of the source worksheets
                If qCurrentSheetRepeatedItemIndex >= 1 Then
                  For Each qClonedWorksheetId In qClonedWorksheetIds
                    For Each qClonedFromWorksheetId In qClonedWorksheetIds
                      pWorkbook.ReplaceSheetReferences(qClonedWorksheetId, qClonedFromWorksheetIdsMapping(qClonedFromWorksheetId), qClonedFromWorksheetId)
                    Next qClonedFromWorksheetId
                  Next qClonedWorksheetId
                End If

                'update every worksheet according to the current cross product
                For Each qResultingSheetId In qClonedWorksheetIds
                  Using pCrossProducts.ElementAtOrDefault(qCurrentSheetRepeatedItemIndex).CreateActivatedContext(qCurrentSheetRepeatedItemIndex = 0, qCurrentSheetRepeatedItemIndex = pCrossProducts.Count() - 1)
                    ProcessReportElements(pWorkbook, qResultingSheetId)
                  End Using
                  If Not pWorkbook.GetWorksheetIds().Contains(qResultingSheetId) Then
                    qDeletedWorksheetCount += 1
                  End If
                Next qResultingSheetId

                If qCurrentSheetRepeatedItemIndex = 0 Then
                  Exit Do
                Else
                  qCurrentSheetRepeatedItemIndex += 1
                End If

              Loop

            End If

          End Sub)

        If qSheetRepeaterInitiallyAffectedSheet Then
          pWorkbook.SetActiveWorksheetIndex(qNextSheetIndex)
        End If

        Return qCloningWorksheetIds.ToArray()

      End If

    End Function

    Private Function ProcessRowRepeater(ByVal pWorkbook As MicrosoftExcelWorkbook, ByVal pPhrase As RepeaterReportElementPhrase) As MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges

      Dim qRowRepeaterElement As RepeaterReportElement = Nothing
      Dim qConditionReportElementGroup As ReportElementGroup = Nothing
      Dim qRowRepeaterOpeningPhrase As RowRepeaterReportElementPhrasePair = Nothing
      Dim qOriginalOpeningRowIndex As Integer = Integer.MinValue
      Dim qOriginalClosingRowIndex As Integer = Integer.MinValue
      Dim qOriginalSpan As Integer = Integer.MinValue
      Dim qCurrentRowRepeatedItemIndex As Integer = Integer.MinValue
      Dim qCurrentOpeningRowIndex As Integer = Integer.MinValue
      Dim qCurrentClosingRowIndex As Integer = Integer.MinValue
      Dim qTotalSpan As Integer = Integer.MinValue
      Dim qSheetId As String = String.Empty
      Dim qAdditionalRows As Integer = Integer.MinValue
      Dim qRowIndexAddition As Integer = Integer.MinValue
      Dim qWorkbookChanges As New MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges
      Dim qReportElementInformation As TemplateBasedReport.ReportElementInformation = Nothing

      qRowRepeaterOpeningPhrase = GetRowRepeaterReportElementPhrasePairs(pWorkbook, pPhrase.Content.ContainerReference.WorksheetId).Select(Function(qPair As RowRepeaterReportElementPhrasePair) qPair).Where(Function(qPair As RowRepeaterReportElementPhrasePair) qPair.OpeningPhrase.Code = pPhrase.Code AndAlso DirectCast(qPair.OpeningPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex = DirectCast(pPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex).First()

      qReportElementInformation = GetElementInfoByCode(pPhrase.Code)
      qRowRepeaterElement = qReportElementInformation.Element
      qConditionReportElementGroup = qReportElementInformation.Group

      'save the sheet ID, as it will be used for the workbook changeset as well
      qSheetId = pPhrase.Content.ContainerReference.WorksheetId

      'determine the original row range of the row repeater
      qOriginalOpeningRowIndex = DirectCast(qRowRepeaterOpeningPhrase.OpeningPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex
      qOriginalClosingRowIndex = DirectCast(qRowRepeaterOpeningPhrase.ClosingPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex

      qOriginalSpan = qOriginalClosingRowIndex - qOriginalOpeningRowIndex + 1

      'ensure that the list of workbook changes is empty
      qWorkbookChanges.Reset()

      qAdditionalRows = 0
      qRowIndexAddition = 0

      qRowRepeaterElement.EvaluateCrossProducts(qConditionReportElementGroup,
        Sub(pCrossProducts As IEnumerable(Of RepeaterReportElement.RepeatedCrossProduct))

          If pCrossProducts.Count = 0 Then

            'without cross products the whole row range of the repeater is removed
            pWorkbook.DeleteRows(qSheetId, qOriginalOpeningRowIndex, qOriginalSpan)
            qCurrentOpeningRowIndex = qOriginalOpeningRowIndex
            qTotalSpan = 0
            qRowIndexAddition = -1 * qOriginalSpan

          Else

            'remove the rows holding the opening and closing phrases
            pWorkbook.DeleteRows(qSheetId, qOriginalClosingRowIndex, 1)
            pWorkbook.DeleteRows(qSheetId, qOriginalOpeningRowIndex, 1)
            qOriginalClosingRowIndex -= 2
            qOriginalSpan -= 2
            qRowIndexAddition -= 2

            qCurrentRowRepeatedItemIndex = 1
            qTotalSpan = 0

            Do

              If qCurrentRowRepeatedItemIndex = pCrossProducts.Count() Then
                qCurrentRowRepeatedItemIndex = 0
              End If

              If qCurrentRowRepeatedItemIndex >= 1 Then

                'insert a copy of the original rows below the rows processed so far
                qCurrentOpeningRowIndex = qOriginalClosingRowIndex + qTotalSpan + 1
                qCurrentClosingRowIndex = qCurrentOpeningRowIndex + qOriginalSpan - 1

                pWorkbook.InsertRows(qSheetId, qCurrentOpeningRowIndex, qOriginalSpan)
                pWorkbook.CopyRows(qSheetId, qOriginalOpeningRowIndex, qCurrentOpeningRowIndex, qOriginalSpan)
                qRowIndexAddition += qOriginalSpan
                qTotalSpan += qOriginalSpan

              Else

                qCurrentOpeningRowIndex = qOriginalOpeningRowIndex
                qCurrentClosingRowIndex = qOriginalClosingRowIndex

              End If

              'publish the cross product into the context (in order to make it available for any report elements)
              Using pCrossProducts.ElementAtOrDefault(qCurrentRowRepeatedItemIndex).CreateActivatedContext(qCurrentRowRepeatedItemIndex = 0, qCurrentRowRepeatedItemIndex = pCrossProducts.Count() - 1)
                qAdditionalRows = ProcessReportElements(pWorkbook, qSheetId, qCurrentOpeningRowIndex, qCurrentClosingRowIndex).GetEffectivelyAddedOrRemovedRows()
                qTotalSpan += qAdditionalRows
                qRowIndexAddition += qAdditionalRows
                'due to any condition, the worksheet might not be present at all
                If Not pWorkbook.ContainsWorksheet(qSheetId) Then
                  Exit Do
                End If
              End Using

              If qCurrentRowRepeatedItemIndex = 0 Then
                Exit Do
              Else
                qCurrentRowRepeatedItemIndex += 1
              End If

            Loop

          End If

        End Sub)

      If qRowIndexAddition > 0 Then
        qWorkbookChanges.RegisterRowChange(False, qCurrentOpeningRowIndex, qCurrentOpeningRowIndex + qRowIndexAddition - 1, 0, Integer.MaxValue)
      End If

      If qRowIndexAddition < 0 Then
        qWorkbookChanges.RegisterRowChange(True, qCurrentOpeningRowIndex, qCurrentOpeningRowIndex + qRowIndexAddition * -1 - 1, 0, Integer.MaxValue)
      End If

      Return qWorkbookChanges

    End Function

    Private Function ProcessRowCondition(ByVal pWorkbook As MicrosoftExcelWorkbook, ByVal pPhrase As ConditionReportElementPhrase) As MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges

      Dim qRowConditionElement As ConditionReportElement = Nothing
      Dim qConditionReportElementGroup As ReportElementGroup = Nothing
      Dim qRowConditionPhrase As RowConditionReportElementPhrasePair = Nothing
      Dim qWorkbookChanges As New MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges

      qRowConditionPhrase = GetRowConditionReportElementPhrasePairs(pWorkbook, pPhrase.Content.ContainerReference.WorksheetId).Select(Function(qPair As RowConditionReportElementPhrasePair) qPair).Where(Function(qPair As RowConditionReportElementPhrasePair) qPair.OpeningPhrase.Code = pPhrase.Code AndAlso DirectCast(qPair.OpeningPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex = DirectCast(pPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex).First()

      Dim qReportElementInformation As TemplateBasedReport.ReportElementInformation = GetElementInfoByCode(pPhrase.Code)
      qRowConditionElement = qReportElementInformation.Element
      qConditionReportElementGroup = qReportElementInformation.Group

      'evaluate the condition itself, and depending on the outcome of the condition element, delete the phrases or the spanned row range
      If qRowConditionElement.Evaluate(qConditionReportElementGroup) Then

        pWorkbook.DeleteRows(pPhrase.Content.ContainerReference.WorksheetId, DirectCast(qRowConditionPhrase.OpeningPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex, 1)
        pWorkbook.DeleteRows(pPhrase.Content.ContainerReference.WorksheetId, DirectCast(qRowConditionPhrase.ClosingPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex - 1, 1)

        qWorkbookChanges.RegisterRowChange(True, DirectCast(qRowConditionPhrase.OpeningPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex, DirectCast(qRowConditionPhrase.OpeningPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex, 0, Integer.MaxValue)
        qWorkbookChanges.RegisterRowChange(True, DirectCast(qRowConditionPhrase.ClosingPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex, DirectCast(qRowConditionPhrase.ClosingPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex, 0, Integer.MaxValue)

        Return qWorkbookChanges

      Else

        pWorkbook.DeleteRows(qRowConditionPhrase.OpeningPhrase.Content.ContainerReference.WorksheetId, DirectCast(qRowConditionPhrase.OpeningPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex, DirectCast(qRowConditionPhrase.ClosingPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex - DirectCast(qRowConditionPhrase.OpeningPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex + 1)

        qWorkbookChanges.RegisterRowChange(True, DirectCast(qRowConditionPhrase.OpeningPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex, DirectCast(qRowConditionPhrase.ClosingPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex, 0, Integer.MaxValue)

        Return qWorkbookChanges

      End If

    End Function

    Private Function ProcessVisualization(ByVal pWorkbook As MicrosoftExcelWorkbook, ByVal pPhrase As VisualizationReportElementPhrase) As MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges

      'note that the visualization result needs to be evaluated here already, because all dynamically determined information depend on the actual report context
      Return ProcessVisualizationResult(pWorkbook, pPhrase, EvaluateVisualizationResult(pPhrase))

    End Function

    Private Function ProcessVisualizationResult(ByVal pWorkbook As MicrosoftExcelWorkbook, ByVal pPhrase As VisualizationReportElementPhrase, ByVal pResult As VisualizationReportElement.VisualizationReportElementCreationResult) As MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges

      Dim qElementExclusionSettings As MicrosoftExcelReportVisualizationReportElementExclusionSettings = Nothing
      Dim qVisualizationReportElement As VisualizationReportElement = Nothing
      Dim qWorkbookChanges As New MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges
      Dim qReportElementInformation As TemplateBasedReport.ReportElementInformation = Nothing

      qReportElementInformation = GetElementInfoByCode(pPhrase.Code)
      qVisualizationReportElement = qReportElementInformation.Element.CastAs(Of VisualizationReportElement)
      qElementExclusionSettings = qReportElementInformation.Element.CastAs(Of VisualizationReportElement).ExclusionSettings.CastAs(Of MicrosoftExcelReportVisualizationReportElementExclusionSettings)

      Select Case pResult.Type

        'if the visualization is not excluded, replace the current placeholders in the worksheet with the resulting values
        Case VisualizationReportElement.VisualizationReportElementCreationResultType.Success

          'set the content of the given container
          qWorkbookChanges = pWorkbook.SetContainerContent(pPhrase.Content.ContainerReference, pResult.Visualization)

          If qVisualizationReportElement.VisualizationType = VisualizationReportElement.VisualizationReportElementVisualizationType.Graphic AndAlso TypeOf pPhrase.Content.ContainerReference Is MicrosoftExcelWorkbook.WorkbookPictureReference Then
            pWorkbook.SetPictureTag(pPhrase.Content.ContainerReference, String.Empty)
          End If

          If TypeOf qVisualizationReportElement Is TableReportElement AndAlso
             qVisualizationReportElement.CastAs(Of TableReportElement).ExportSettings.CastAs(Of MicrosoftExcelDataTableExportSettings).InsertionMode = MicrosoftExcelWorkbook.MicrosoftExcelWorkbookDataTableInsertionMode.FillMsoChart Then
            pWorkbook.SetChartTag(pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookChartReference), String.Empty)
          End If

          Return qWorkbookChanges

        Case Else

          'an excluded worksheet title would leave the worksheet without a name, which Excel does not support
          If TypeOf pPhrase.Content.ContainerReference Is MicrosoftExcelWorkbook.WorkbookWorksheetNamePortionReference Then
            Throw New Exception("The report element that is being used as a worksheet title is excluded (e.g. due to a condition not being fulfilled or a filter check having failed). This is not allowed, since an empty worksheet title is not suppored by Microsoft Excel.")
          End If

          Select Case qVisualizationReportElement.GetType()

            Case GetType(TableReportElement)

              Select Case qElementExclusionSettings.ExclusionBehavior

                Case MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeElement
                  qWorkbookChanges = pWorkbook.SetContainerContent(pPhrase.Content.ContainerReference, If(pResult.HasReplacementText, pResult.ReplacementText, String.Empty))
                  Return qWorkbookChanges

                Case MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeChart
                  pWorkbook.DeleteChart(pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookChartReference), pResult.HasReplacementText, pResult.ReplacementText)
                  Return New MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges

                Case MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeRows
                  Select Case pPhrase.Content.ContainerReference.GetType()
                    Case GetType(MicrosoftExcelWorkbook.WorkbookCellReference)
                      pWorkbook.DeleteRows(pPhrase.Content.ContainerReference.WorksheetId, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex, 1)
                      qWorkbookChanges.RegisterRowChange(True, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex, 0, Integer.MaxValue)
                      Return qWorkbookChanges
                    Case GetType(MicrosoftExcelWorkbook.WorkbookChartReference)
                      pWorkbook.DeleteRows(pPhrase.Content.ContainerReference.WorksheetId, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookChartReference).RowIndex, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookChartReference).RowSpan)
                      qWorkbookChanges.RegisterRowChange(True, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookChartReference).RowIndex, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookChartReference).RowIndex + pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookChartReference).RowSpan - 1, 0, Integer.MaxValue)
                      Return qWorkbookChanges
                  End Select

                Case MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeSheet
                  pWorkbook.DeleteWorksheet(pPhrase.Content.ContainerReference.WorksheetId)
                  Return New MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges

              End Select

            Case GetType(ChartReportElement)

              Select Case qElementExclusionSettings.ExclusionBehavior

                Case MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeElement
                  pWorkbook.DeleteContainer(pPhrase.Content.ContainerReference, pResult.HasReplacementText, pResult.ReplacementText)
                  Return New MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges

                Case MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeRows
                  pWorkbook.DeleteRows(pPhrase.Content.ContainerReference.WorksheetId, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookPictureReference).RowIndex, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookPictureReference).RowSpan)
                  qWorkbookChanges.RegisterRowChange(True, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookPictureReference).RowIndex, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookPictureReference).RowIndex + pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookPictureReference).RowSpan - 1, 0, Integer.MaxValue)
                  Return qWorkbookChanges

                Case MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeSheet
                  pWorkbook.DeleteWorksheet(pPhrase.Content.ContainerReference.WorksheetId)
                  Return New MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges

              End Select

            Case GetType(ImageReportElement)

              Select Case qElementExclusionSettings.ExclusionBehavior

                Case MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeElement
                  pWorkbook.DeleteContainer(pPhrase.Content.ContainerReference, pResult.HasReplacementText, pResult.ReplacementText)
                  Return New MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges

                Case MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeRows
                  pWorkbook.DeleteRows(pPhrase.Content.ContainerReference.WorksheetId, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookPictureReference).RowIndex, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookPictureReference).RowSpan)
                  qWorkbookChanges.RegisterRowChange(True, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookPictureReference).RowIndex, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookPictureReference).RowIndex + pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookPictureReference).RowSpan - 1, 0, Integer.MaxValue)
                  Return qWorkbookChanges

                Case MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeSheet
                  pWorkbook.DeleteWorksheet(pPhrase.Content.ContainerReference.WorksheetId)
                  Return New MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges

                Case Else
                  Throw New Exception("The exclusion behavior '" + qElementExclusionSettings.ExclusionBehavior.ToString() + "' is not supported for report elements of type '" + qVisualizationReportElement.GetType().Name + "'.")

              End Select

            Case GetType(HyperlinkReportElement)

              Select Case qElementExclusionSettings.ExclusionBehavior

                Case MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeElement
                  pWorkbook.DeleteContainer(pPhrase.Content.ContainerReference, pResult.HasReplacementText, pResult.ReplacementText)
                  Return New MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges

                Case MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeRows
                  pWorkbook.DeleteRows(pPhrase.Content.ContainerReference.WorksheetId, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex, 1)
                  qWorkbookChanges.RegisterRowChange(True, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex, 0, Integer.MaxValue)
                  Return qWorkbookChanges

                Case MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeSheet
                  pWorkbook.DeleteWorksheet(pPhrase.Content.ContainerReference.WorksheetId)
                  Return New MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges

                Case Else
                  Throw New Exception("The exclusion behavior '" + qElementExclusionSettings.ExclusionBehavior.ToString() + "' is not supported for report elements of type '" + qVisualizationReportElement.GetType().Name + "'.")

              End Select

            Case GetType(ExpressionReportElement)

              Select Case qElementExclusionSettings.ExclusionBehavior

                Case MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeElement
                  pWorkbook.DeleteContainer(pPhrase.Content.ContainerReference, pResult.HasReplacementText, pResult.ReplacementText)
                  Return New MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges

                Case MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeRows
                  pWorkbook.DeleteRows(pPhrase.Content.ContainerReference.WorksheetId, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex, 1)
                  qWorkbookChanges.RegisterRowChange(True, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex, pPhrase.Content.ContainerReference.CastAs(Of MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex, 0, Integer.MaxValue)
                  Return qWorkbookChanges

                Case MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeSheet
                  pWorkbook.DeleteWorksheet(pPhrase.Content.ContainerReference.WorksheetId)
                  Return New MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges

                Case Else
                  Throw New Exception("The exclusion behavior '" + qElementExclusionSettings.ExclusionBehavior.ToString() + "' is not supported for report elements of type '" + qVisualizationReportElement.GetType().Name + "'.")

              End Select

          End Select

      End Select

      Return New MicrosoftExcelWorkbook.MicrosoftExcelWorkbookChanges

    End Function

    Private Function EvaluateVisualizationResult(ByVal pPhrase As VisualizationReportElementPhrase) As VisualizationReportElement.VisualizationReportElementCreationResult

      Dim qVisualizationReportElement As VisualizationReportElement = Nothing
      Dim qWorkbookPictureReference As MicrosoftExcelWorkbook.WorkbookPictureReference = Nothing
      Dim qReportElementInformation As TemplateBasedReport.ReportElementInformation = Nothing

      qReportElementInformation = GetElementInfoByCode(pPhrase.Code)
      qVisualizationReportElement = qReportElementInformation.Element.CastAs(Of VisualizationReportElement)

      If TypeOf qVisualizationReportElement Is GraphicVisualizationReportElement Then

        If TypeOf pPhrase.Content Is MicrosoftExcelWorkbook.WorkbookPicture Then

          qWorkbookPictureReference = DirectCast(pPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookPictureReference)
          Return qVisualizationReportElement.Create(qReportElementInformation.Group, {NamedValue.FromScalar("Width", qWorkbookPictureReference.Width), NamedValue.FromScalar("Height", qWorkbookPictureReference.Height)})

        ElseIf TypeOf pPhrase.Content Is MicrosoftExcelWorkbook.WorkbookWorksheetPageSetupAreaSectionPortion Then

          Dim qWorkbookWorksheetPageSetupAreaSectionPortionReference As MicrosoftExcelWorkbook.WorkbookWorksheetPageSetupAreaSectionPortionReference = DirectCast(pPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookWorksheetPageSetupAreaSectionPortionReference)
          Return qVisualizationReportElement.Create(qReportElementInformation.Group, {NamedValue.FromScalar("Width", 50), NamedValue.FromScalar("Height", 50)})

        End If

      End If

      Return qVisualizationReportElement.Create(qReportElementInformation.Group)

    End Function

#Region "Reporting Element Phrase Management"

    ''' <summary>
    ''' Gets all report element phrases in the workbook of the given type.
    ''' </summary>
    ''' <typeparam name="T">The type of report element to be returned.</typeparam>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    ''' <returns>The list of report element phrases in the given workbook of the given type.</returns>
    Private Shared Function GetReportElementPhrases(Of T As ReportElementPhrase)(ByVal pWorkbook As MicrosoftExcelWorkbook) As IEnumerable(Of T)

      Dim qElementPhrases As List(Of T) = New List(Of T)

      For Each qWorksheetId In pWorkbook.GetWorksheetIds()
        qElementPhrases.AddRange(GetReportElementPhrases(Of T)(pWorkbook, qWorksheetId))
      Next qWorksheetId

      Return qElementPhrases

    End Function

    ''' <summary>
    ''' Gets all report element phrases in the given worksheet of the given type.
    ''' </summary>
    ''' <typeparam name="T">The type of report element to be returned.</typeparam>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    ''' <param name="pWorksheetId">The ID of the worksheet to be used.</param>
    ''' <returns>The list of report element phrases in the given workbook of the given type.</returns>
    Private Shared Function GetReportElementPhrases(Of T As ReportElementPhrase)(ByVal pWorkbook As MicrosoftExcelWorkbook, ByVal pWorksheetId As String) As IEnumerable(Of T)

      Dim qContentBasedElementPhrases As List(Of ReportElementPhrase) = New List(Of ReportElementPhrase)
      Dim qElementPhrases As List(Of T) = New List(Of T)

      'add visualization report element phrases
      For Each qCellContent In pWorkbook.FindContent(pWorksheetId, VisualizationReportElementPhrasePattern)
        qContentBasedElementPhrases.Add(New VisualizationReportElementPhrase(qCellContent, qCellContent.Text))
      Next qCellContent

      'add repeater report element phrases
      For Each qCellContent In pWorkbook.FindContent(pWorksheetId, RepeaterReportElementPhrasePattern)
        qContentBasedElementPhrases.Add(New RepeaterReportElementPhrase(qCellContent, qCellContent.Text))
      Next qCellContent

      'add condition report element phrases
      For Each qCellContent In pWorkbook.FindContent(pWorksheetId, ConditionReportElementPhrasePattern)
        qContentBasedElementPhrases.Add(New ConditionReportElementPhrase(qCellContent, qCellContent.Text))
      Next qCellContent

      'add all content phrases that are of type T to the list
      For Each qContentBasedElementPhrase In qContentBasedElementPhrases
        If TypeOf qContentBasedElementPhrase Is T Then
          qElementPhrases.Add(DirectCast(qContentBasedElementPhrase, T))
        End If
      Next qContentBasedElementPhrase

      Return qElementPhrases

    End Function

    ''' <summary>
    ''' Gets all cell-based report element phrases in the given worksheet of the given type within the given row range, ordered by row.
    ''' </summary>
    ''' <typeparam name="T">The type of report element to be returned.</typeparam>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    ''' <param name="pWorksheetId">The ID of the worksheet to be used.</param>
    ''' <param name="pFirstRowIndex">Only those phrases located on or after the provided row index are returned.</param>
    ''' <param name="pLastRowIndex">Only those phrases located on or before the provided row index are returned.</param>
    ''' <returns>The list of report element phrases in the given workbook of the given type.</returns>
    Private Shared Function GetReportElementPhrases(Of T As ReportElementPhrase)(ByVal pWorkbook As MicrosoftExcelWorkbook, ByVal pWorksheetId As String, ByVal pFirstRowIndex As Integer, ByVal pLastRowIndex As Integer) As IEnumerable(Of T)

      Dim qElementPhrases As List(Of T) = New List(Of T)

      For Each qElementPhrase In GetReportElementPhrases(Of T)(pWorkbook, pWorksheetId)
        If TypeOf qElementPhrase.Content.ContainerReference Is MicrosoftExcelWorkbook.WorkbookCellBasedReference Then
          With DirectCast(qElementPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellBasedReference)
            If .RowIndex >= pFirstRowIndex AndAlso .RowIndex <= pLastRowIndex Then
              qElementPhrases.Add(qElementPhrase)
            End If
          End With
        End If
      Next qElementPhrase

      Return qElementPhrases.Select(Function(qPhrase As T) qPhrase).OrderBy(Function(qPhrase As T) DirectCast(qPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellBasedReference).RowIndex)

    End Function

    ''' <summary>
    ''' Gets all repeater report element phrases in the workbook.
    ''' </summary>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    ''' <returns>The list of repeater report element phrases in the given workbook.</returns>
    Private Shared Function GetRepeaterReportElementPhrases(ByVal pWorkbook As MicrosoftExcelWorkbook) As IEnumerable(Of RepeaterReportElementPhrase)
      Return GetReportElementPhrases(Of RepeaterReportElementPhrase)(pWorkbook)
    End Function

    ''' <summary>
    ''' Gets all repeater report element phrases in the given worksheet.
    ''' </summary>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    ''' <param name="pWorksheetId">The ID of the worksheet to be used.</param>
    ''' <returns>The list of repeater report element phrases in the given workbook matching the given context.</returns>
    Private Shared Function GetRepeaterReportElementPhrases(ByVal pWorkbook As MicrosoftExcelWorkbook, ByVal pWorksheetId As String) As IEnumerable(Of RepeaterReportElementPhrase)
      Return GetReportElementPhrases(Of RepeaterReportElementPhrase)(pWorkbook, pWorksheetId)
    End Function

    ''' <summary>
    ''' Gets all sheet repeater report element phrases in the workbook.
    ''' </summary>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    ''' <returns>The list of sheet repeater report element phrases in the given workbook.</returns>
    Private Shared Function GetSheetRepeaterReportElementPhrases(ByVal pWorkbook As MicrosoftExcelWorkbook) As IEnumerable(Of RepeaterReportElementPhrase)

      Dim qSheetRepeaterReportElementPhrases As List(Of RepeaterReportElementPhrase) = New List(Of RepeaterReportElementPhrase)
      Dim qFoundAsRowRepeaterOpeningElement As Boolean = False

      'get all repeaters and check each sheet for the repeater's role
      For Each qRepeaterReportElementPhrase In GetRepeaterReportElementPhrases(pWorkbook)
        qFoundAsRowRepeaterOpeningElement = False
        For Each qRowRepeaterReportElementPhrasePair In GetRowRepeaterReportElementPhrasePairs(pWorkbook, qRepeaterReportElementPhrase.Content.ContainerReference.WorksheetId)
          If qRowRepeaterReportElementPhrasePair.OpeningPhrase.Code = qRepeaterReportElementPhrase.Code Then
            qFoundAsRowRepeaterOpeningElement = True
            Exit For
          End If
        Next qRowRepeaterReportElementPhrasePair
        If Not qFoundAsRowRepeaterOpeningElement Then
          qSheetRepeaterReportElementPhrases.Add(qRepeaterReportElementPhrase)
        End If
      Next qRepeaterReportElementPhrase

      Return qSheetRepeaterReportElementPhrases

    End Function

    ''' <summary>
    ''' Gets the sheet repeater report element phrase of the given worksheet.
    ''' </summary>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    ''' <param name="pWorksheetId">The ID of the worksheet to be used.</param>
    ''' <returns>If present, the sheet repeater report element phrase of the given worksheet; otherwise Nothing.</returns>
    Private Shared Function GetSheetRepeaterReportElementPhrase(ByVal pWorkbook As MicrosoftExcelWorkbook, ByVal pWorksheetId As String) As RepeaterReportElementPhrase

      For Each qSheetRepeaterReportElementPhrase In GetSheetRepeaterReportElementPhrases(pWorkbook)
        If qSheetRepeaterReportElementPhrase.Content.ContainerReference.WorksheetId = pWorksheetId Then
          Return qSheetRepeaterReportElementPhrase
        End If
      Next qSheetRepeaterReportElementPhrase

      Return Nothing

    End Function

    ''' <summary>
    ''' Gets all row repeater report element phrase pairs in the given worksheet.
    ''' </summary>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    ''' <param name="pWorksheetId">The ID of the worksheet to be used.</param>
    ''' <returns>The list of row repeater report element phrase pairs in the given worksheet.</returns>
    Private Shared Function GetRowRepeaterReportElementPhrasePairs(ByVal pWorkbook As MicrosoftExcelWorkbook, ByVal pWorksheetId As String) As IEnumerable(Of RowRepeaterReportElementPhrasePair)

      Dim qRowRepeaterReportElementPhrasePair As List(Of RowRepeaterReportElementPhrasePair) = New List(Of RowRepeaterReportElementPhrasePair)
      Dim qRepeaterReportElementPhrases As IEnumerable(Of RepeaterReportElementPhrase) = Nothing
      Dim qProcessedRowRepeaterReportElementCodes As List(Of String) = New List(Of String)

      qRepeaterReportElementPhrases = GetRepeaterReportElementPhrases(pWorkbook, pWorksheetId).Select(Function(qPhrase As RepeaterReportElementPhrase) qPhrase).OrderBy(Function(qPhrase As RepeaterReportElementPhrase) DirectCast(qPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex)

      'in order to find matches more quickly, get all closing report elements
      For Each qRepeaterReportElementPhrase In qRepeaterReportElementPhrases
        If qRepeaterReportElementPhrase.IsClosingPhrase AndAlso Not qProcessedRowRepeaterReportElementCodes.Contains(qRepeaterReportElementPhrase.Code) Then
          qProcessedRowRepeaterReportElementCodes.Add(qRepeaterReportElementPhrase.Code)
        End If
      Next qRepeaterReportElementPhrase

      'then get all matching opening elements
      For Each qRepeaterReportElementPhrase In (From qPhrase In qRepeaterReportElementPhrases Where Not qPhrase.IsClosingPhrase)
        If qProcessedRowRepeaterReportElementCodes.Contains(qRepeaterReportElementPhrase.Code) Then
          For Each qMatchingClosingRepeaterReportElementPhrase In (From qPhrase In qRepeaterReportElementPhrases Where qPhrase.IsClosingPhrase)
            'match the first closing phrase of the same code that is not above the opening phrase
            If DirectCast(qMatchingClosingRepeaterReportElementPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex >= DirectCast(qRepeaterReportElementPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex AndAlso qMatchingClosingRepeaterReportElementPhrase.Code = qRepeaterReportElementPhrase.Code Then
              qRowRepeaterReportElementPhrasePair.Add(New RowRepeaterReportElementPhrasePair(qRepeaterReportElementPhrase, qMatchingClosingRepeaterReportElementPhrase))
              Exit For
            End If
          Next qMatchingClosingRepeaterReportElementPhrase
        End If
      Next qRepeaterReportElementPhrase

      Return qRowRepeaterReportElementPhrasePair

    End Function

    ''' <summary>
    ''' Gets all condition report element phrases in the workbook.
    ''' </summary>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    ''' <returns>The list of condition report element phrases in the given workbook.</returns>
    Private Shared Function GetConditionReportElementPhrases(ByVal pWorkbook As MicrosoftExcelWorkbook) As IEnumerable(Of ConditionReportElementPhrase)
      Return GetReportElementPhrases(Of ConditionReportElementPhrase)(pWorkbook)
    End Function

    ''' <summary>
    ''' Gets all condition report element phrases in the given worksheet.
    ''' </summary>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    ''' <param name="pWorksheetId">The ID of the worksheet to be used.</param>
    ''' <returns>The list of condition report element phrases in the given workbook matching the given context.</returns>
    Private Shared Function GetConditionReportElementPhrases(ByVal pWorkbook As MicrosoftExcelWorkbook, ByVal pWorksheetId As String) As IEnumerable(Of ConditionReportElementPhrase)
      Return GetReportElementPhrases(Of ConditionReportElementPhrase)(pWorkbook, pWorksheetId)
    End Function

    ''' <summary>
    ''' Gets the condition report element phrases that are valid for the complete sheet.
    ''' </summary>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    ''' <param name="pWorksheetId">The ID of the worksheet to be used.</param>
    ''' <returns>All condition report element phrases that can be considered sheet conditions.</returns>
    Private Shared Function GetSheetConditionReportElementPhrases(ByVal pWorkbook As MicrosoftExcelWorkbook, ByVal pWorksheetId As String) As IEnumerable(Of ConditionReportElementPhrase)

      Dim qSheetConditionReportElementPhrase As List(Of ConditionReportElementPhrase) = New List(Of ConditionReportElementPhrase)
      Dim qFoundAsOpeningSheetConditionReportElementPhrase As Boolean = False

      'every condition that does not open a row condition is a sheet condition
      For Each qConditionReportElementPhrase In GetConditionReportElementPhrases(pWorkbook, pWorksheetId)
        qFoundAsOpeningSheetConditionReportElementPhrase = False
        For Each qRowConditionReportElementPhrasePair In GetRowConditionReportElementPhrasePairs(pWorkbook, qConditionReportElementPhrase.Content.ContainerReference.WorksheetId)
          If qRowConditionReportElementPhrasePair.OpeningPhrase.Code = qConditionReportElementPhrase.Code Then
            qFoundAsOpeningSheetConditionReportElementPhrase = True
            Exit For
          End If
        Next qRowConditionReportElementPhrasePair
        If Not qFoundAsOpeningSheetConditionReportElementPhrase Then
          qSheetConditionReportElementPhrase.Add(qConditionReportElementPhrase)
        End If
      Next qConditionReportElementPhrase

      Return qSheetConditionReportElementPhrase

    End Function

    ''' <summary>
    ''' Gets the condition report element phrase that is valid for the complete sheet.
    ''' </summary>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    ''' <param name="pWorksheetId">The ID of the worksheet to be used.</param>
    ''' <returns>If present, the sheet condition report element phrase in the given context; otherwise the return value of the function is NULL.</returns>
    Private Shared Function GetSheetConditionReportElementPhrase(ByVal pWorkbook As MicrosoftExcelWorkbook, ByVal pWorksheetId As String) As ConditionReportElementPhrase
      Return GetSheetConditionReportElementPhrases(pWorkbook, pWorksheetId).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Gets all row condition report element phrase pairs in the given worksheet.
    ''' </summary>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    ''' <param name="pWorksheetId">The ID of the worksheet to be used.</param>
    ''' <returns>The list of row condition report element phrase pairs in the given worksheet.</returns>
    Private Shared Function GetRowConditionReportElementPhrasePairs(ByVal pWorkbook As MicrosoftExcelWorkbook, ByVal pWorksheetId As String) As IEnumerable(Of RowConditionReportElementPhrasePair)

      Dim qRowConditionReportElementPhrasePair As List(Of RowConditionReportElementPhrasePair) = New List(Of RowConditionReportElementPhrasePair)
      Dim qConditionReportElementPhrases As IEnumerable(Of ConditionReportElementPhrase) = Nothing
      Dim qProcessedRowConditionReportElementCodes As List(Of String) = New List(Of String)

      qConditionReportElementPhrases = GetConditionReportElementPhrases(pWorkbook, pWorksheetId).Select(Function(qPhrase As ConditionReportElementPhrase) qPhrase).OrderBy(Function(qPhrase As ConditionReportElementPhrase) DirectCast(qPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex)

      'in order to find matches more quickly, get all closing report elements
      For Each qConditionReportElementPhrase In qConditionReportElementPhrases
        If qConditionReportElementPhrase.IsClosingPhrase AndAlso Not qProcessedRowConditionReportElementCodes.Contains(qConditionReportElementPhrase.Code) Then
          qProcessedRowConditionReportElementCodes.Add(qConditionReportElementPhrase.Code)
        End If
      Next qConditionReportElementPhrase

      'then get all matching opening elements
      For Each qConditionReportElementPhrase In (From qPhrase In qConditionReportElementPhrases Where Not qPhrase.IsClosingPhrase)
        If qProcessedRowConditionReportElementCodes.Contains(qConditionReportElementPhrase.Code) Then
          For Each qMatchingClosingConditionReportElementPhrase In (From qPhrase In qConditionReportElementPhrases Where qPhrase.IsClosingPhrase)
            'match the first closing phrase of the same code that is not above the opening phrase
            If DirectCast(qMatchingClosingConditionReportElementPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex >= DirectCast(qConditionReportElementPhrase.Content.ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference).RowIndex AndAlso qMatchingClosingConditionReportElementPhrase.Code = qConditionReportElementPhrase.Code Then
              qRowConditionReportElementPhrasePair.Add(New RowConditionReportElementPhrasePair(qConditionReportElementPhrase, qMatchingClosingConditionReportElementPhrase))
              Exit For
            End If
          Next qMatchingClosingConditionReportElementPhrase
        End If
      Next qConditionReportElementPhrase

      Return qRowConditionReportElementPhrasePair

    End Function

    ''' <summary>
    ''' Gets all visualization report element phrases in the workbook.
    ''' </summary>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    ''' <returns>The list of visualization report element phrases in the given workbook.</returns>
    Private Shared Function GetVisualizationReportElementPhrases(ByVal pWorkbook As MicrosoftExcelWorkbook) As IEnumerable(Of VisualizationReportElementPhrase)
      Return GetReportElementPhrases(Of VisualizationReportElementPhrase)(pWorkbook)
    End Function

    ''' <summary>
    ''' Gets all visualization report element phrases in the given worksheet.
    ''' </summary>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    ''' <param name="pWorksheetId">The ID of the worksheet to be used.</param>
    ''' <returns>The list of visualization report element phrases in the given worksheet.</returns>
    Private Shared Function GetVisualizationReportElementPhrases(ByVal pWorkbook As MicrosoftExcelWorkbook, ByVal pWorksheetId As String) As IEnumerable(Of VisualizationReportElementPhrase)

      Dim qVisualizationReportElementPhrases As List(Of VisualizationReportElementPhrase) = New List(Of VisualizationReportElementPhrase)

      For Each qVisualizationReportElementPhrase In GetVisualizationReportElementPhrases(pWorkbook)
        If qVisualizationReportElementPhrase.Content.ContainerReference.WorksheetId = pWorksheetId Then
          qVisualizationReportElementPhrases.Add(qVisualizationReportElementPhrase)
        End If
      Next qVisualizationReportElementPhrase

      Return qVisualizationReportElementPhrases

    End Function

    ''' <summary>
    ''' Gets all visualization report element phrases in the given worksheet within the given row range.
    ''' </summary>
    ''' <param name="pWorkbook">The workbook to be used.</param>
    ''' <param name="pWorksheetId">The ID of the worksheet to be used.</param>
    ''' <param name="pFromRowIndex">Only those phrases located on or after the provided row index are returned. Pass Integer.MinValue together with Integer.MaxValue for no bounds.</param>
    ''' <param name="pToRowIndex">Only those phrases located on or before the provided row index are returned. Pass Integer.MaxValue together with Integer.MinValue for no bounds.</param>
    ''' <returns>The list of visualization report element phrases in the given worksheet matching the given range.</returns>
    Private Shared Function GetVisualizationReportElementPhrases(ByVal pWorkbook As MicrosoftExcelWorkbook, ByVal pWorksheetId As String, ByVal pFromRowIndex As Integer, ByVal pToRowIndex As Integer) As IEnumerable(Of VisualizationReportElementPhrase)

      Dim qVisualizationReportElementPhrases As List(Of VisualizationReportElementPhrase) = New List(Of VisualizationReportElementPhrase)

      For Each qVisualizationReportElementPhrase In GetReportElementPhrases(Of VisualizationReportElementPhrase)(pWorkbook, pWorksheetId)
        If pFromRowIndex = Integer.MinValue AndAlso pToRowIndex = Integer.MaxValue Then
          qVisualizationReportElementPhrases.Add(qVisualizationReportElementPhrase)
        ElseIf TypeOf qVisualizationReportElementPhrase.Content Is MicrosoftExcelWorkbook.WorkbookCellContent Then
          With DirectCast(DirectCast(qVisualizationReportElementPhrase.Content, MicrosoftExcelWorkbook.WorkbookCellContent).ContainerReference, MicrosoftExcelWorkbook.WorkbookCellReference)
            If .RowIndex >= pFromRowIndex AndAlso .RowIndex <= pToRowIndex Then
              qVisualizationReportElementPhrases.Add(qVisualizationReportElementPhrase)
            End If
          End With
        End If
      Next qVisualizationReportElementPhrase

      Return qVisualizationReportElementPhrases

    End Function

#End Region

  End Class

End Namespace
