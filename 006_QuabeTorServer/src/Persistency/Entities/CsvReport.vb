' Turns text templates into a CSV document by walking the template lines in order. Plain lines are
' copied through unchanged. A condition marker line either lets the following lines render or
' jumps past its matching closing marker. A visualization marker line is replaced by the rows of a
' table element, one delimited line per row. The template is checked as a whole before rendering,
' and the finished text is encoded in the configured code page.
Imports System.Text
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Text

Namespace Persistency.Entities
#Region "Report"

Friend Class CsvReport

  Inherits TemplateBasedReport

  Implements ICultureAwareReport

#Region "Properties"

  <EntityProperty()>
  Friend Property CultureName As Expression Implements ICultureAwareReport.CultureName
  <EntityProperty()>
  Friend Property Separator As String = ";"
  <EntityProperty()>
  Friend Property CodePage As Integer = Encoding.UTF8.CodePage
  <EntityProperty()>
  Friend Property EnforceRfc4180 As Boolean = False

#End Region

#Region "Methods"

  Friend Overrides Function GetCaption() As LocalizableString

    Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType), Me.Name)

  End Function

  Friend Overrides Function GetDefaultFileType() As FileType

    Return FileType.CsvFile

  End Function

  Friend Overrides Function GetSupportedFileTypes() As System.Collections.Generic.IEnumerable(Of FileType)

    Return CsvFile.GetSupportedOutputFileTypes()

  End Function

  Protected Overrides Function CreateReportDocument(pFileType As FileType, pTitle As String) As ReportDocument

    Dim lCellValue As Object = Nothing
    Dim lLine As String = String.Empty
    Dim lLineSeparator As String = String.Empty
    Dim lTemplates As IEnumerable(Of ReportTemplate) = Nothing
    Dim lTemplateLines As New List(Of String)
    Dim lTemplateLineIndex As Integer = Integer.MinValue
    Dim lCurrentConditionElementCode As String = String.Empty
    Dim lInfo As TemplateBasedReport.ReportElementInformation = Nothing
    Dim lResult As StringBuilder = Nothing
    Dim lRow As DataTableRow = Nothing
    Dim lRowLine As StringBuilder = Nothing
    Dim lCellClosingLineIndex As Integer = Integer.MinValue

    lTemplates = GetTemplates()

    ' Templates are joined with one line break between them. For example, templates "a" and "b"
    ' give "a", a newline, then "b", with no break at the start or end.
    For Each lTemplate In lTemplates

      If lLine <> String.Empty Then lLine += Environment.NewLine

      lLine += Encoding.UTF8.GetString(lTemplate.Content)

    Next

    ' CR LF, LF and CR breaks are all turned into CR before splitting, so mixed line endings give
    ' the same lines. StringSplitOptions.None keeps empty lines, so a trailing break yields a
    ' final empty line that is emitted as an empty output line.
    lTemplateLines.AddRange(lLine.Replace(Environment.NewLine, vbCr).Replace(vbLf, vbCr).Split({vbCr}, StringSplitOptions.None))

    ' Runs before any element is evaluated, so structural errors surface with 1-based line
    ' numbers.
    ValidateReportTemplate(lTemplateLines)

    lTemplateLineIndex = 0

    lResult = New StringBuilder

    While lTemplateLineIndex <= lTemplateLines.Count - 1

      lLine = lTemplateLines(lTemplateLineIndex)

      If RegularExpressionSupporter.Matches(ConditionReportElementPhrasePattern, lLine) Then

        ' Closing markers produce no output; reaching one only means its block was rendered.
        If IsConditionReportElementClosingPhrase(lLine) Then

          lTemplateLineIndex += 1

        Else

          lCurrentConditionElementCode = GetConditionReportElementCode(lLine)
          ' The matching closer is located before evaluating the condition so that a false result
          ' can skip the whole block, including nested blocks.
          lCellClosingLineIndex = FindConditionElementClosingLineIndex(lTemplateLines, lTemplateLineIndex, lCurrentConditionElementCode)
          lInfo = GetElementInfoByCode(lCurrentConditionElementCode)

          ' If true, rendering continues inside the block, and the closing marker is later passed
          ' over by the branch above.
          If lInfo.Element.CastAs(Of ConditionReportElement).Evaluate(lInfo.Group) Then

            lTemplateLineIndex += 1

          Else

            lTemplateLineIndex = lCellClosingLineIndex + 1

          End If

        End If

      ElseIf RegularExpressionSupporter.Matches(VisualizationReportElementPhrasePattern, lLine) Then

        lInfo = GetElementInfoByCode(GetVisualizationReportElementCode(lLine))

        ' An exact type match is required here, so only TableReportElement itself is rendered. Any
        ' other type, derived ones included, reaches the exception below.
        If lInfo.Element.GetType = GetType(TableReportElement) Then

          Dim lTableReportElementInstance = lInfo.Element.CastAs(Of TableReportElement).Create(lInfo.Group, New NamedValue() {})

          ' If creation does not succeed, the marker line contributes nothing, but rendering still
          ' moves on to the next line.
          If lTableReportElementInstance.Type = VisualizationReportElement.VisualizationReportElementCreationResultType.Success Then

            For Each lRow In DirectCast(lTableReportElementInstance.Visualization, DataTable).Rows

              ' Reset per row and set only after the first cell, so ";" with cells 1, "a" and
              ' Nothing gives "1;a;" when EnforceRfc4180 is off.
              lLineSeparator = String.Empty

              lRowLine = New StringBuilder

              For Each lCell In lRow.Cells

                lRowLine.Append(lLineSeparator)

                Select Case lCell.ValueType

                  ' Hyperlink cells export their URL rather than the cell value.
                  Case DataTableCellValueType.Hyperlink

                    lCellValue = lCell.HyperlinkUrl

                  Case DataTableCellValueType.Image

                    ' One image or graphic cell aborts the whole report, not just that row.
                    Throw New Exception("A table that contains images cannot be used in CSV reports.")

                  Case DataTableCellValueType.Graphic

                    Throw New Exception("A table that contains graphics cannot be used in CSV reports.")

                  Case Else

                    lCellValue = lCell.Value

                End Select

                If EnforceRfc4180 Then

                  lRowLine.Append(GetRfc4180CompliantValue(lCellValue))

                Else

                  lRowLine.Append(If(lCellValue Is Nothing, String.Empty, lCellValue.ToString))

                End If

                lLineSeparator = Me.Separator

              Next

              lResult.AppendLine(lRowLine.ToString)

              lRowLine = Nothing

            Next

          End If

          lTableReportElementInstance = Nothing

          lTemplateLineIndex += 1

        Else

          Throw New Exception($"The report element type '{lInfo.Element.GetType.Name}' is not supported in CSV reports.")

        End If

      Else

        lResult.AppendLine(lLine)

        lTemplateLineIndex += 1

      End If

    End While

    ' The text is encoded in the configured code page with GetBytes, which writes no byte order mark.
    Return New ReportDocument(Me, pTitle, FileType.CsvFile, Encoding.GetEncoding(Me.CodePage).GetBytes(lResult.ToString), TaskExecutionContext.Current.GetReportParameterValues, GetEffectiveReportDocumentExpirationDateTimeUtc)

  End Function

  ''' <summary>
  ''' Checks every line before rendering. Condition markers must refer to existing condition
  ''' elements, and closers must close the most recently opened code. Repeater markers are rejected.
  ''' Visualization markers must refer to table elements. Any marker must fill its line alone, and a
  ''' line may hold at most one marker.
  ''' </summary>
  Private Sub ValidateReportTemplate(pLines As List(Of String))

    Dim lLine As String = String.Empty
    Dim lCurrentElementCode As String = String.Empty
    Dim lInfo As TemplateBasedReport.ReportElementInformation = Nothing
    Dim lElementCountInLine As Integer = Integer.MinValue
    ' Holds the codes of open condition blocks, innermost on top.
    Dim lConditionElementStack As New Stack(Of String)

    For lLineIndex = 0 To pLines.Count - 1

      lElementCountInLine = 0

      lLine = pLines(lLineIndex)

      For Each lMatch In RegularExpressionSupporter.GetAllMatches(ConditionReportElementPhrasePattern, lLine)

        lCurrentElementCode = GetConditionReportElementCode(lMatch.Value)
        lInfo = GetElementInfoByCode(lCurrentElementCode)

        If lInfo Is Nothing Then
          Throw New Exception($"Line {(lLineIndex + 1).ToString} contains a reference to a condition element with code '{lCurrentElementCode}' but a report element with that code does not exist.")
        ElseIf TypeOf lInfo.Element IsNot ConditionReportElement Then
          Throw New Exception($"Line {(lLineIndex + 1).ToString} contains a reference to a condition element with code '{lCurrentElementCode}' but the report element with that code is not a condition element.")
        ElseIf lMatch.Value <> lLine Then
          Throw New Exception($"Line {(lLineIndex + 1).ToString} contains a reference to a condition element but also contains other content which is not allowed.")
        ElseIf IsConditionReportElementClosingPhrase(lMatch.Value) Then
          If lConditionElementStack.Count = 0 Then
            Throw New Exception($"Line {(lLineIndex + 1).ToString} closes condition element with code '{lCurrentElementCode}' which was not opened before.")
          ElseIf lConditionElementStack.Peek <> lCurrentElementCode Then
            Throw New Exception($"Line {(lLineIndex + 1).ToString} closes condition element with code '{lCurrentElementCode}' but closing of condition element with code '{lConditionElementStack.Peek}' was expected.")
          Else
            lConditionElementStack.Pop()
          End If
        Else
          lConditionElementStack.Push(lCurrentElementCode)
        End If

        lElementCountInLine += 1

      Next

      If RegularExpressionSupporter.GetAllMatches(RepeaterReportElementPhrasePattern, lLine).Count > 0 Then
        Throw New Exception($"Line {(lLineIndex + 1).ToString} contains a reference to a repeater element, but repeater elements are not supported in CSV reports.")
      End If

      For Each lMatch In RegularExpressionSupporter.GetAllMatches(VisualizationReportElementPhrasePattern, lLine)

        lCurrentElementCode = GetVisualizationReportElementCode(lMatch.Value)
        lInfo = GetElementInfoByCode(lCurrentElementCode)

        If lInfo Is Nothing Then
          Throw New Exception($"Line {(lLineIndex + 1).ToString} contains a reference to a visualization element with code '{lCurrentElementCode}' but a report element with that code does not exist.")
        ElseIf TypeOf lInfo.Element IsNot TableReportElement Then
          Throw New Exception($"Line {(lLineIndex + 1).ToString} contains a reference to a visualization element that is not a table. Only table elements are allowed in CSV reports.")
        ElseIf lMatch.Value <> lLine Then
          Throw New Exception($"Line {(lLineIndex + 1).ToString} contains a reference to a visualization element but also contains other content which is not allowed.")
        End If

        lElementCountInLine += 1

      Next

      ' Counts both condition and visualization matches found on the same line.
      If lElementCountInLine > 1 Then
        Throw New Exception($"Line {(lLineIndex + 1).ToString} contains a reference to more than one report element which is not allowed.")
      End If

    Next

  End Sub

  ''' <summary>
  ''' Scans forward from the line after the opener and counts only markers with the same code. An
  ''' opener raises the level and a closer lowers it, and the scan returns when the level reaches
  ''' zero. For example, A opens at 3, A opens at 5, A closes at 7 and A closes at 9: the level goes
  ''' 2, 1, 0, so the result is 9.
  ''' </summary>
  Private Function FindConditionElementClosingLineIndex(pLines As List(Of String), pLineIndex As Integer, pCode As String) As Integer

    Dim lLine As String = String.Empty
    Dim lCurrentLineIndex As Integer = pLineIndex + 1
    Dim lEmbeddingLevel As Integer = 1

    While True

      lLine = pLines(lCurrentLineIndex)

      If RegularExpressionSupporter.Matches(ConditionReportElementPhrasePattern, lLine) Then
        If GetConditionReportElementCode(lLine) = pCode Then
          If IsConditionReportElementClosingPhrase(lLine) Then
            lEmbeddingLevel -= 1
            If lEmbeddingLevel = 0 Then
              Return lCurrentLineIndex
            End If
          Else
            lEmbeddingLevel += 1
          End If
        End If
      End If

      lCurrentLineIndex += 1

    End While

  End Function

  ''' <summary>
  ''' Nothing becomes an empty, unquoted field. Single, Double and Decimal go through Decimal and
  ''' the invariant culture, so 1.5 is written as "1.5" whatever the culture. A string is wrapped in
  ''' quotes with inner quotes doubled, so He said "hi" becomes "He said ""hi""". Any other type
  ''' uses its own ToString, unquoted.
  ''' </summary>
  Private Function GetRfc4180CompliantValue(pValue As Object) As String

    If pValue Is Nothing Then

      Return String.Empty

    Else

      Select Case pValue.GetType

        Case GetType(Single), GetType(Double), GetType(Decimal)

          Return Convert.ToDecimal(pValue).ToString(System.Globalization.CultureInfo.InvariantCulture)

        Case GetType(String)

          Return String.Concat("""", DirectCast(pValue, String).Replace("""", """"""), """")

        Case Else

          Return pValue.ToString

      End Select

    End If

  End Function

#End Region

End Class

#End Region
End Namespace
