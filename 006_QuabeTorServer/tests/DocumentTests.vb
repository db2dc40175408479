Imports System.IO
Imports System.Text
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime
Imports Xunit

''' <summary>
''' Runs tasks as the engine's executor does once the licence check has let a duty through: a
''' task execution context bound to the thread, then Task.Execute with its actions. The runtime is
''' initialised once on a fresh root folder beside the tests (no services, no engines), emptied at
''' the next run.
''' The test classes share the collection "Server" with the other tests of the runtime, so that
''' none of them runs beside another.
''' </summary>
Public Class DocumentsFixture

  Public Sub New()
    Dim lRuntime As New RuntimeFixture()
    If Workspace Is Nothing OrElse RuntimeContext.Repository.QueryEntity(Of Workspace)(Workspace.Id) Is Nothing Then
      Workspace = New Workspace With {.Name = "Tests " & Guid.NewGuid().ToString("N")}
      Assert.True(RuntimeContext.Repository.PersistEntity(Workspace).Success)
    End If
  End Sub

  ' The tasks' workspace, stored in the repository (library documents refer to it).
  Private Shared Workspace As Workspace

  ''' <summary>Runs the actions as one task and returns its context (documents, file collections, log).</summary>
  Friend Shared Function Run(ParamArray pActions As Action()) As TaskExecutionContext
    Return RunIn(Workspace, {}, pActions)
  End Function

  ''' <summary>
  ''' Runs the actions as one task of the workspace, with the connectors of the datasources in its
  ''' context as the context creates them once its licence check has let them through.
  ''' </summary>
  Friend Shared Function RunIn(pWorkspace As Workspace, pDatasources As Datasource(), ParamArray pActions As Action()) As TaskExecutionContext
    Dim lTask = Task.Create(pWorkspace)
    lTask.Name = "Test task"
    lTask.Actions.AddRange(pActions)
    Dim lContext As New TaskExecutionContext(lTask, New EvaluatedParameterValue() {})
    TaskExecutionContext.Current = lContext
    Try
      Dim lConnectors = CType(GetType(TaskExecutionContext).GetProperty("DatasourceConnectorsByName", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lContext), Dictionary(Of String, Stack(Of QuabeTor.Server.Connectors.DatasourceConnector)))
      For Each lDatasource In pDatasources
        lConnectors(lDatasource.Name) = New Stack(Of QuabeTor.Server.Connectors.DatasourceConnector)({lDatasource.CreateConnector(Nothing)})
      Next
      lTask.Execute(New EvaluatedParameterValue() {})
    Finally
      TaskExecutionContext.Current = Nothing
      lContext.Shutdown()
    End Try
    Return lContext
  End Function

  Friend Shared Function CreateDocument(pName As String, pReport As Report, pFileType As FileType) As CreateReportDocumentAction
    pReport.Workspace = Workspace
    Return New CreateReportDocumentAction With {
      .ReportDocumentName = pName,
      .Specification = New CreateReportDocumentFromReportSpecification With {.Report = pReport, .FileType = pFileType}}
  End Function

  Friend Shared Function Template(pText As String) As ReportTemplate
    Return New ReportTemplate With {.Name = "Template", .Content = Encoding.UTF8.GetBytes(pText)}
  End Function
End Class

<Collection("Server")>
Public Class DocumentTests
  Implements IClassFixture(Of DocumentsFixture)

  Private Shared Function Create(pReport As Report, pFileType As FileType, ParamArray pDatasources As Datasource()) As ReportDocument
    Dim lAction = DocumentsFixture.CreateDocument("Document", pReport, pFileType)
    Return DocumentsFixture.RunIn(pReport.Workspace, pDatasources, lAction).GetReportDocument("Document")
  End Function

  <Fact>
  Public Sub CsvReportKeepsTheLinesOfAFulfilledConditionOnly()
    Dim lReport As New CsvReport With {.Name = "Csv"}
    lReport.Templates.Add(DocumentsFixture.Template("Head" & vbLf & "[[Yes]]" & vbLf & "kept" & vbLf & "[[/Yes]]" & vbLf & "[[No]]" & vbLf & "dropped" & vbLf & "[[/No]]"))
    lReport.Elements.Add(New ConditionReportElement With {.Code = "Yes", .Condition = Expression.FromCode("1 = 1")})
    lReport.Elements.Add(New ConditionReportElement With {.Code = "No", .Condition = Expression.FromCode("1 = 2")})
    Dim lDocument = Create(lReport, FileType.CsvFile)
    Assert.Equal(FileType.CsvFile, lDocument.FileType)
    Assert.Equal("Head" & Environment.NewLine & "kept" & Environment.NewLine, Encoding.UTF8.GetString(lDocument.Content))
  End Sub

  <Fact>
  Public Sub CsvReportIsWrittenInItsCodePage()
    Dim lReport As New CsvReport With {.Name = "Csv", .CodePage = 1252}
    lReport.Templates.Add(DocumentsFixture.Template("M" & ChrW(252) & "ller"))
    Assert.Equal(Encoding.GetEncoding(1252).GetBytes("M" & ChrW(252) & "ller" & Environment.NewLine), Create(lReport, FileType.CsvFile).Content)
  End Sub

  ''' <summary>The report with one template and its element "Total", as the designer saves them (with the exclusion settings of the report kind).</summary>
  Private Shared Function Filled(pReport As TemplateBasedReport, pTemplate As Byte(), pExclusionSettings As VisualizationReportElementExclusionSettings) As TemplateBasedReport
    pReport.Name = pReport.GetType().Name
    pReport.Templates.Add(New ReportTemplate With {.Name = "Template", .Content = pTemplate})
    pReport.Elements.Add(New ExpressionReportElement With {.Code = "Total", .Content = Expression.FromCode("""Total "" & (6 * 7).ToString()"), .ExclusionSettings = pExclusionSettings})
    Return pReport
  End Function

  Private Shared Sub AssertText(pExpected As String, pDocument As ReportDocument)
    Assert.Contains(pExpected, DocumentLooks.Text(pDocument))
  End Sub

  Private Shared ReadOnly Property A4 As PageSize
    Get
      Return New PageSize With {.Width = 21D, .Height = 29.7D, .MarginTop = 1D, .MarginBottom = 1D, .MarginLeft = 1D, .MarginRight = 1D}
    End Get
  End Property

  <Fact>
  Public Sub XmlReportFillsItsTemplate()
    Dim lReport = Filled(New XmlReport, Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><Report><Value>%%Total%%</Value></Report>"), New XmlReportVisualizationReportElementExclusionSettings)
    Dim lText = Encoding.UTF8.GetString(Create(lReport, FileType.XmlFile).Content)
    Assert.Contains("<Value>Total 42</Value>", lText)
  End Sub

  <Theory>
  <InlineData(CByte(FileType.HtmlDocument))>
  <InlineData(CByte(FileType.AdobePdfDocument))>
  Public Sub HtmlReportFillsItsTemplate(pFileTypeNumber As Byte)
    Dim lFileType = CType(pFileTypeNumber, FileType)
    Dim lReport = Filled(New HtmlReport, Encoding.UTF8.GetBytes("<html><head><title>T</title></head><body><h1>Sales</h1><p>%%Total%%</p></body></html>"), New HtmlReportVisualizationReportElementExclusionSettings)
    DirectCast(lReport, HtmlReport).PageSize = A4
    AssertText("Total 42", Create(lReport, lFileType))
  End Sub

  ''' <summary>A value with the characters of markup stands in the HTML document as the text it is.</summary>
  <Fact>
  Public Sub HtmlReportWritesAValueAsText()
    Dim lReport As New HtmlReport With {.Name = "Html", .PageSize = A4}
    lReport.Templates.Add(DocumentsFixture.Template("<html><body><p>%%Dish%%</p></body></html>"))
    lReport.Elements.Add(New ExpressionReportElement With {.Code = "Dish", .Content = Expression.FromCode("""Fish & Chips <fresh>"""), .ExclusionSettings = New HtmlReportVisualizationReportElementExclusionSettings})
    Assert.Contains("Fish &amp; Chips &lt;fresh&gt;", Encoding.UTF8.GetString(Create(lReport, FileType.HtmlDocument).Content))
  End Sub

  <Theory>
  <InlineData(CByte(FileType.MicrosoftWordDocument))>
  <InlineData(CByte(FileType.AdobePdfDocument))>
  <InlineData(CByte(FileType.HtmlDocument))>
  Public Sub WordReportFillsItsTemplate(pFileTypeNumber As Byte)
    Dim lFileType = CType(pFileTypeNumber, FileType)
    Dim lReport = Filled(New MicrosoftWordReport, DocumentLooks.WordTemplate("%%Total%%"), New MicrosoftWordReportVisualizationReportElementExclusionSettings)
    AssertText("Total 42", Create(lReport, lFileType))
  End Sub

  <Theory>
  <InlineData(CByte(FileType.MicrosoftExcelWorkbook))>
  <InlineData(CByte(FileType.MicrosoftExcelMacroEnabledWorkbook))>
  <InlineData(CByte(FileType.AdobePdfDocument))>
  <InlineData(CByte(FileType.HtmlDocument))>
  <InlineData(CByte(FileType.PngImage))>
  Public Sub ExcelReportFillsItsTemplate(pFileTypeNumber As Byte)
    Dim lFileType = CType(pFileTypeNumber, FileType)
    Dim lReport = Filled(New MicrosoftExcelReport, DocumentLooks.ExcelTemplate("%%Total%%"), New MicrosoftExcelReportVisualizationReportElementExclusionSettings)
    Dim lDocument = Create(lReport, lFileType)
    If lFileType = FileType.PngImage Then
      DocumentLooks.AssertImage(lDocument.Content)
    Else
      AssertText("Total 42", lDocument)
    End If
  End Sub

  ''' <summary>The value stands in a cell, in a table element's row of automatic height (ODBC) and in a row fitted by the row height tag.</summary>
  <Theory>
  <InlineData(True)>
  <InlineData(False)>
  Public Sub ExcelReportAsPdfGivesACellTheRowsOfItsLines(pWrapText As Boolean)
    Dim lValue = If(pWrapText, "alpha beta gamma" & vbLf & "delta epsilon zeta eta theta iota kappa lambda", "alpha beta gamma delta epsilon zeta eta theta iota kappa lambda")
    Dim lDatasource As New OdbcDatasource With {.Name = "Odbc", .ConnectionString = QuabeTor.Server.Data.EncryptedString.FromPlainText("Driver=SQLite3;Database=:memory:")}
    Dim lTable As New TableReportElement With {.Code = "Table", .Source = TableReportElement.TableReportElementSource.SqlQuery, .SqlQueryDatasource = lDatasource, .IncludeHeader = False,
      .SqlQuery = Expression.FromConstant("SELECT '" & lValue.Replace(vbLf, "' || char(10) || '") & "'"), .RowHeightType = TableReportElement.TableReportElementRowHeightType.Automatic,
      .ExclusionSettings = New MicrosoftExcelReportVisualizationReportElementExclusionSettings, .ExportSettings = New MicrosoftExcelDataTableExportSettings}
    lTable.CellSettings.Add(TableReportElementDataTableCellSettings.FromDefaultFallbackSettings())
    Using lWorkbook As New ClosedXML.Excel.XLWorkbook, lStream As New MemoryStream
      With lWorkbook.AddWorksheet("Sales")
        .Column(1).Width = 12
        .Column(1).Style.Alignment.WrapText = pWrapText
        .Cell(1, 1).Value = lValue
        .Cell(2, 1).Value = "%%Total%%"
        .Cell(3, 1).Value = "%%Table%%"
        .Cell(4, 1).Value = lValue
        .Cell(4, 2).Value = "<<MdAdjustRowHeight>>"
      End With
      lWorkbook.SaveAs(lStream)
      Dim lReport = Filled(New MicrosoftExcelReport, lStream.ToArray(), New MicrosoftExcelReportVisualizationReportElementExclusionSettings)
      lReport.Elements.Add(lTable)
      Dim lLines = DocumentLooks.PdfText(Create(lReport, FileType.AdobePdfDocument, lDatasource).Content).Split(ChrW(10)).Select(Function(l) l.Trim()).Where(Function(l) l.Length > 0).ToList()
      Assert.True(If(pWrapText, lLines.Count > 10, lLines.Count = 4), String.Join("|", lLines))
      Dim lText = lValue.Replace(vbLf, " ")
      Assert.Equal(String.Join(" ", {lText, "Total 42", lText, lText}), String.Join(" ", lLines))
    End Using
  End Sub

  ''' <summary>A value without wrap text runs on across empty cells and is cut at a filled one: to the right, to the left where right-aligned.</summary>
  <Fact>
  Public Sub ExcelReportAsPdfCutsAValueWithoutWrapTextAtAFilledCell()
    Using lWorkbook As New ClosedXML.Excel.XLWorkbook, lStream As New MemoryStream
      With lWorkbook.AddWorksheet("Sales")
        .Cell(1, 1).Value = "alpha beta gamma delta epsilon zeta eta theta iota kappa"
        .Cell(1, 3).Value = "Quay 7"
        .Cell(2, 1).Value = "%%Total%%"
        .Cell(2, 3).Value = "first second third fourth fifth sixth seventh eighth ninth tenth"
        .Cell(2, 3).Style.Alignment.Horizontal = ClosedXML.Excel.XLAlignmentHorizontalValues.Right
      End With
      lWorkbook.SaveAs(lStream)
      Dim lReport = Filled(New MicrosoftExcelReport, lStream.ToArray(), New MicrosoftExcelReportVisualizationReportElementExclusionSettings)
      Dim lText = DocumentLooks.PdfText(Create(lReport, FileType.AdobePdfDocument).Content)
      For Each lShown In {"alpha beta gamma", "Quay 7", "Total 42", "ninth tenth"} : Assert.Contains(lShown, lText) : Next
      For Each lCut In {"kappa", "first"} : Assert.DoesNotContain(lCut, lText) : Next
    End Using
  End Sub

  ''' <summary>Two tables synchronized in one row: one whose cell settings fit no cell and one without rows, which gives way to its replacement text.</summary>
  <Fact>
  Public Sub ExcelReportWritesSynchronizedTablesBesideAnEmptyOne()
    Dim lDatasource As New OdbcDatasource With {.Name = "Odbc", .ConnectionString = QuabeTor.Server.Data.EncryptedString.FromPlainText("Driver=SQLite3;Database=:memory:")}
    Dim lReport As New MicrosoftExcelReport With {.Name = "Synchronized"}
    For Each lCode In {"Sales", "None"}
      Dim lTable As New TableReportElement With {.Code = lCode, .Source = TableReportElement.TableReportElementSource.SqlQuery, .SqlQueryDatasource = lDatasource, .IncludeHeader = False,
        .SqlQuery = Expression.FromConstant(If(lCode = "Sales", "SELECT 'North', 42", "SELECT 1 WHERE 0")),
        .ExclusionSettings = New MicrosoftExcelReportVisualizationReportElementExclusionSettings With {.ReplacementText = Expression.FromConstant("No sales")}, .ExportSettings = New MicrosoftExcelDataTableExportSettings With {.SynchronizeCellInsertion = True}}
      lTable.CellSettings.AddRange({New TableReportElementDataTableCellSettings, New TableReportElementDataTableCellSettings})
      lReport.Elements.Add(lTable)
    Next
    Using lTemplate As New ClosedXML.Excel.XLWorkbook, lStream As New MemoryStream
      lTemplate.AddWorksheet("Sales").Cell(1, 1).Value = "%%Sales%%"
      lTemplate.Worksheet(1).Cell(1, 4).Value = "%%None%%"
      lTemplate.SaveAs(lStream)
      lReport.Templates.Add(New ReportTemplate With {.Name = "Template", .Content = lStream.ToArray()})
    End Using
    Using lWorkbook As New ClosedXML.Excel.XLWorkbook(New MemoryStream(Create(lReport, FileType.MicrosoftExcelWorkbook, lDatasource).Content))
      With lWorkbook.Worksheet(1)
        Assert.Equal({"North", "42", "No sales"}, {.Cell(1, 1).GetString(), .Cell(1, 2).GetString(), .Cell(1, 4).GetString()})
      End With
    End Using
  End Sub

  <Fact>
  Public Sub ExcelReportKeepsTheMacrosOfItsTemplate()
    Dim lMacros = Encoding.ASCII.GetBytes("macros of the template")
    Dim lReport = Filled(New MicrosoftExcelReport, DocumentLooks.MacroEnabledExcelTemplate("%%Total%%", lMacros), New MicrosoftExcelReportVisualizationReportElementExclusionSettings)
    Dim lDocument = Create(lReport, FileType.MicrosoftExcelMacroEnabledWorkbook)
    AssertText("Total 42", lDocument)
    Using lPackage = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(New MemoryStream(lDocument.Content), False), lMacrosRead As New MemoryStream
      Assert.Equal(DocumentFormat.OpenXml.SpreadsheetDocumentType.MacroEnabledWorkbook, lPackage.DocumentType)
      lPackage.WorkbookPart.VbaProjectPart.GetStream().CopyTo(lMacrosRead)
      Assert.Equal(lMacros, lMacrosRead.ToArray())
    End Using
  End Sub

  <Theory>
  <InlineData(CByte(FileType.MicrosoftPowerPointPresentation))>
  <InlineData(CByte(FileType.AdobePdfDocument))>
  Public Sub PowerPointReportFillsItsTemplate(pFileTypeNumber As Byte)
    Dim lFileType = CType(pFileTypeNumber, FileType)
    Dim lReport = Filled(New MicrosoftPowerPointReport, DocumentLooks.PowerPointTemplate("%%Total%%"), New MicrosoftPowerPointReportVisualizationReportElementExclusionSettings)
    AssertText("Total 42", Create(lReport, lFileType))
  End Sub

  <Fact>
  Public Sub AnHtmlReportInLandscapeGivesPdfPagesOfItsPageSize()
    Dim lReport = Filled(New HtmlReport, Encoding.UTF8.GetBytes("<html><body><p>%%Total%%</p></body></html>"), New HtmlReportVisualizationReportElementExclusionSettings)
    DirectCast(lReport, HtmlReport).PageSize = A4
    DirectCast(lReport, HtmlReport).PageOrientation = QuabeTor.Server.Data.PageOrientation.Landscape
    Dim lInfo = DocumentLooks.PdfInfo(Create(lReport, FileType.AdobePdfDocument).Content)
    Assert.Matches("Page size:\s+841\.\d+ x 595\.\d+ pts", lInfo)
  End Sub

End Class
