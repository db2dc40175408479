Imports System.Drawing
Imports System.IO
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Entities
Imports Xunit

''' <summary>
''' The rules the documents rest on: a table written into a workbook's placeholder cell as the Excel
''' report writes it (cell styles and number formats), an element that yields nothing (as an empty
''' table does), a chart table whose second column becomes series, a report split by the values of
''' a field through a cycle, a repeater of nested levels, and a program that a task runs.
''' </summary>
<Collection("Server")>
Public Class RulesTests
  Implements IClassFixture(Of DocumentsFixture)

  Public Sub New(pFixture As DocumentsFixture)
  End Sub

  Private Shared Function Cell(pType As DataTableCellType, pValue As Object) As DataTableCell
    Return New DataTableCell With {.Type = pType, .Value = pValue}
  End Function

  ''' <summary>A header row ("Region", "Sales") and one data row ("North", 1234.5).</summary>
  Private Shared Function SalesTable() As QuabeTor.Server.Data.DataTable
    Dim lTable As New QuabeTor.Server.Data.DataTable With {.ExportSettings = New MicrosoftExcelDataTableExportSettings}
    lTable.AddColumn(New DataTableColumn(DataTableColumnWidthType.DoNotSet))
    lTable.AddColumn(New DataTableColumn(DataTableColumnWidthType.DoNotSet))
    Dim lHeader As New DataTableRow
    lHeader.Cells.AddRange({Cell(DataTableCellType.DataTopHeader, "Region"), Cell(DataTableCellType.DataTopHeader, "Sales")})
    Dim lData As New DataTableRow
    lData.Cells.AddRange({Cell(DataTableCellType.Data, "North"), Cell(DataTableCellType.Data, 1234.5)})
    lTable.Rows.AddRange({lHeader, lData})
    Return lTable
  End Function

  Private Shared Function WriteToWorkbook(pTable As QuabeTor.Server.Data.DataTable) As ClosedXML.Excel.XLWorkbook
    Dim lWorkbook As New MicrosoftExcelWorkbook(DocumentLooks.ExcelTemplate("%%Table%%"))
    lWorkbook.SetContainerContent(lWorkbook.FindContent("%%Table%%").Single().ContainerReference, pTable)
    Return New ClosedXML.Excel.XLWorkbook(New MemoryStream(lWorkbook.GetContent(FileType.MicrosoftExcelWorkbook)))
  End Function

  <Fact>
  Public Sub ATableKeepsItsCellStylesAndNumberFormats()
    Dim lTable = SalesTable()
    With lTable.Rows(0).Cells(1).Style
      .FontBold.SetValue(True)
      .BackgroundPattern.SetValue(TexturePattern.Solid)
      .BackgroundColor.SetValue(Color.FromArgb(255, 200, 0, 0))
    End With
    lTable.Rows(1).Cells(1).Style.Format.SetValue("#,##0.00")
    Using lWorkbook = WriteToWorkbook(lTable)
      With lWorkbook.Worksheet(1)
        Assert.Equal("Sales", .Cell(2, 2).GetString())
        Assert.True(.Cell(2, 2).Style.Font.Bold)
        Assert.Equal(Color.FromArgb(255, 200, 0, 0).ToArgb(), .Cell(2, 2).Style.Fill.BackgroundColor.Color.ToArgb())
        Assert.Equal(1234.5, .Cell(3, 2).GetDouble())
        Assert.Equal("#,##0.00", .Cell(3, 2).Style.NumberFormat.Format)
        Assert.Equal("1,234.50", .Cell(3, 2).GetFormattedString())
      End With
    End Using
  End Sub

  <Fact>
  Public Sub AnElementWithoutContentGivesItsReplacementText()
    Dim lReport As New MicrosoftExcelReport With {.Name = "Empty"}
    lReport.Templates.Add(New ReportTemplate With {.Name = "Template", .Content = DocumentLooks.ExcelTemplate("%%Table%%")})
    lReport.Elements.Add(New ExpressionReportElement With {.Code = "Table", .Content = Expression.FromCode("Nothing"), .ExclusionSettings = New MicrosoftExcelReportVisualizationReportElementExclusionSettings With {.ReplacementText = Expression.FromConstant("No sales")}})
    Dim lDocument = DocumentsFixture.Run(DocumentsFixture.CreateDocument("Document", lReport, FileType.MicrosoftExcelWorkbook)).GetReportDocument("Document")
    Using lWorkbook As New ClosedXML.Excel.XLWorkbook(New MemoryStream(lDocument.Content))
      Assert.Equal("No sales", lWorkbook.Worksheet(1).Cell(2, 1).GetString())
    End Using
  End Sub

  ''' <summary>In a presentation the placeholder that is a shape's whole text gives way to the replacement text, and the shape stays.</summary>
  <Fact>
  Public Sub APresentationElementWithoutContentGivesItsReplacementText()
    Dim lReport As New MicrosoftPowerPointReport With {.Name = "Empty"}
    lReport.Templates.Add(New ReportTemplate With {.Name = "Template", .Content = DocumentLooks.PowerPointTemplate("%%Total%%")})
    lReport.Elements.Add(New ExpressionReportElement With {.Code = "Total", .Content = Expression.FromCode("Nothing"), .ExclusionSettings = New MicrosoftPowerPointReportVisualizationReportElementExclusionSettings With {.ReplacementText = Expression.FromConstant("No sales")}})
    Dim lDocument = DocumentsFixture.Run(DocumentsFixture.CreateDocument("Document", lReport, FileType.MicrosoftPowerPointPresentation)).GetReportDocument("Document")
    Assert.Contains("No sales", DocumentLooks.Text(lDocument))
  End Sub

  ''' <summary>Pivots the rows "Region:Product:Sales" as an MSO chart with its second column as series does (within ten seconds) and gives its rows, "|" between the cells.</summary>
  Private Shared Function Series(ParamArray pRows As String()) As String
    Dim lTable As New QuabeTor.Server.Data.DataTable
    For Each lRow In ("Region:Product:Sales " & String.Join(" ", pRows)).Split(" "c)
      Dim lCells = lRow.Split(":"c)
      If lTable.Rows.Count = 0 Then lTable.Columns.AddRange(lCells.Select(Function(c) New DataTableColumn(DataTableColumnWidthType.DoNotSet)))
      lTable.Rows.Add(New DataTableRow)
      lTable.Rows.Last.Cells.AddRange(lCells.Select(Function(c, i) Cell(If(lTable.Rows.Count = 1, DataTableCellType.DataTopHeader, If(i < 2, DataTableCellType.DataLeftHeader, DataTableCellType.Data)), c)))
    Next
    Assert.True(Threading.Tasks.Task.Run(Sub() Call New MsoChartSettings With {.TransformSecondColumnToSeries = True}.PrepareTable(lTable)).Wait(10000))
    Return String.Join(" ", lTable.Rows.Select(Function(r) String.Join("|", r.Cells.Select(Function(c) c.Value))))
  End Function

  <Fact>
  Public Sub AChartTableGivesEachCategoryOfItsSecondColumnASeries()
    Assert.Equal("Region|A|B North|1|2 South|3|", Series("North:A:1", "North:B:2", "South:A:3"))
    Assert.Equal("Region|A North|1 South|2", Series("North:A:1", "South:A:2"))
  End Sub

  <Fact>
  Public Sub ACycleSplitsTheReportByTheValuesOfAField()
    Dim lFolder = Path.Combine(Path.GetTempPath(), "quabetor-cycle-" & Guid.NewGuid().ToString("N"))
    Try
      Dim lReport As New XmlReport With {.Name = "Region"}
      lReport.Templates.Add(New ReportTemplate With {.Name = "Template", .Content = System.Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><Report><Region>%%Region%%</Region></Report>")})
      lReport.Elements.Add(New ExpressionReportElement With {.Code = "Region", .Content = Expression.FromCode("[CycleValue].[Region]"), .ExclusionSettings = New XmlReportVisualizationReportElementExclusionSettings})
      Dim lCycle As New CycleAction With {.Source = CycleAction.CycleActionSource.Expression, .Values = Expression.FromCode("{""North"", ""South""}"), .ValueName = "Region"}
      lCycle.Actions.Add(DocumentsFixture.CreateDocument("Document", lReport, FileType.XmlFile))
      lCycle.Actions.Add(New SaveContentToFileSystemAction With {.ContentReference = New ContentReference With {.ContentName = "Document"}, .OutputPath = Expression.FromCode("""" & lFolder & "/"" & [CycleValue].[Region]")})
      DocumentsFixture.Run(lCycle)
      Assert.Equal({"North.xml", "South.xml"}, Directory.GetFiles(lFolder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n).ToArray())
      Assert.Contains("<Region>South</Region>", File.ReadAllText(Path.Combine(lFolder, "South.xml")))
    Finally
      If Directory.Exists(lFolder) Then Directory.Delete(lFolder, True)
    End Try
  End Sub

  <Fact>
  Public Sub ARepeaterRepeatsItsBodyForEachValueOfItsNestedLevels()
    Dim lReport As New XmlReport With {.Name = "Repeated"}
    lReport.Templates.Add(DocumentsFixture.Template("<?xml version=""1.0"" encoding=""utf-8""?><R>{{Pairs}}<V>%%Pair%%</V>{{/Pairs}}</R>"))
    Dim lRepeater As New RepeaterReportElement With {.Code = "Pairs"}
    For Each lName In {"Letter", "Digit"}
      lRepeater.Levels.Add(New RepeaterReportElementLevel With {.Source = RepeaterReportElementLevel.RepeaterReportElementLevelSource.Expression, .ValueName = lName, .Values = Expression.FromCode(If(lName = "Letter", "{""A"", ""B""}", "{""1"", ""2""}"))})
    Next
    lReport.Elements.Add(lRepeater)
    lReport.Elements.Add(New ExpressionReportElement With {.Code = "Pair", .Content = Expression.FromCode("[RepeatedValue].[Letter] & [RepeatedValue].[Digit]"), .ExclusionSettings = New XmlReportVisualizationReportElementExclusionSettings})
    Dim lDocument = DocumentsFixture.Run(DocumentsFixture.CreateDocument("Document", lReport, FileType.XmlFile)).GetReportDocument("Document")
    Assert.Equal({"A1", "A2", "B1", "B2"}, System.Xml.Linq.XDocument.Parse(System.Text.Encoding.UTF8.GetString(lDocument.Content)).Root.Elements().Select(Function(e) e.Value))
  End Sub

  ''' <summary>A program that writes more than a pipe holds and reads its input to the end finishes, and the task with it.</summary>
  <Fact>
  Public Sub ARunApplicationActionWaitsForAProgramThatWritesMuch()
    Dim lRun = Threading.Tasks.Task.Run(Sub() DocumentsFixture.Run(New RunApplicationAction With {.ApplicationPath = Expression.FromConstant("/bin/sh"), .Arguments = Expression.FromConstant("-c ""head -c 200000 /dev/zero; cat""")}))
    Assert.True(lRun.Wait(60000))
  End Sub

End Class
