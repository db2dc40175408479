Imports System.Drawing
Imports System.IO
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Entities
Imports Xunit

''' <summary>
''' The rules the documents rest on: a table written into a workbook's placeholder cell as the Excel
''' report writes it (cell styles and number formats), and an element that yields nothing (as an empty table does).
''' </summary>
<Collection("Documents")>
Public Class RulesTests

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

End Class
