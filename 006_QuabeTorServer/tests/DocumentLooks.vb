Imports System.IO
Imports System.Drawing
Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Entities
Imports Xunit
Imports W = DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' Templates for the document tests and a look at a result: its text, read back with the Open XML
''' packages for Office files and with pdftotext (poppler-utils) for PDF.
''' </summary>
Friend Module DocumentLooks

  Friend Function WordTemplate(pText As String) As Byte()
    Using lStream As New MemoryStream
      Using lDocument = WordprocessingDocument.Create(lStream, WordprocessingDocumentType.Document)
        lDocument.AddMainDocumentPart().Document = New W.Document(New W.Body(New W.Paragraph(New W.Run(New W.Text("Sales report"))), New W.Paragraph(New W.Run(New W.Text(pText)))))
      End Using
      Return lStream.ToArray()
    End Using
  End Function

  Friend Function ExcelTemplate(pText As String) As Byte()
    Using lWorkbook As New ClosedXML.Excel.XLWorkbook, lStream As New MemoryStream
      With lWorkbook.AddWorksheet("Sales")
        .Cell(1, 1).Value = "Sales report"
        .Cell(2, 1).Value = pText
      End With
      lWorkbook.SaveAs(lStream)
      Return lStream.ToArray()
    End Using
  End Function

  Friend Function MacroEnabledExcelTemplate(pText As String, pMacros As Byte()) As Byte()
    Using lStream As New MemoryStream
      Dim lContent = ExcelTemplate(pText)
      lStream.Write(lContent, 0, lContent.Length)
      Using lPackage = SpreadsheetDocument.Open(lStream, True)
        lPackage.ChangeDocumentType(SpreadsheetDocumentType.MacroEnabledWorkbook)
        lPackage.WorkbookPart.AddNewPart(Of VbaProjectPart)().FeedData(New MemoryStream(pMacros))
      End Using
      Return lStream.ToArray()
    End Using
  End Function

  Friend Function PowerPointTemplate(pText As String) As Byte()
    Using lPresentation As New Aspose.Slides.Presentation, lStream As New MemoryStream
      lPresentation.Slides(0).Shapes.AddAutoShape(Aspose.Slides.ShapeType.Rectangle, 50, 50, 400, 100).AddTextFrame(pText)
      lPresentation.Save(lStream, Aspose.Slides.Export.SaveFormat.Pptx)
      Return lStream.ToArray()
    End Using
  End Function

  Friend Function Text(pDocument As ReportDocument) As String
    Return Text(pDocument.FileType, pDocument.Content)
  End Function

  Friend Function Text(pFileType As FileType, pContent As Byte()) As String
    Select Case pFileType
      Case FileType.AdobePdfDocument
        Assert.Equal("%PDF", Encoding.ASCII.GetString(pContent, 0, 4))
        Return PdfText(pContent)
      Case FileType.MicrosoftWordDocument, FileType.MicrosoftExcelWorkbook, FileType.MicrosoftExcelMacroEnabledWorkbook, FileType.MicrosoftPowerPointPresentation
        Using lPackage As New Compression.ZipArchive(New MemoryStream(pContent), Compression.ZipArchiveMode.Read)
          Dim lText As New StringBuilder
          For Each lPart In lPackage.Entries.Where(Function(p) p.FullName.EndsWith(".xml"))
            Using lReader = lPart.Open()
              Dim lXml = XDocument.Load(lReader)
              For Each lElement In lXml.Descendants().Where(Function(e) e.Name.LocalName = "t" AndAlso Not e.HasElements)
                lText.Append(lElement.Value).Append(" "c)
              Next
            End Using
          Next
          Return lText.ToString()
        End Using
      Case Else
        Return Encoding.UTF8.GetString(pContent)
    End Select
  End Function

  ''' <summary>An image is looked at for its size and for more than one colour.</summary>
  Friend Sub AssertImage(pContent As Byte())
    Using lImage = New Bitmap(New MemoryStream(pContent))
      Assert.True(lImage.Width > 10 AndAlso lImage.Height > 10)
      Dim lColors As New HashSet(Of Integer)
      For lX = 0 To lImage.Width - 1 Step 3
        For lY = 0 To lImage.Height - 1 Step 3
          lColors.Add(lImage.GetPixel(lX, lY).ToArgb())
        Next
      Next
      Assert.True(lColors.Count > 1, "The image is blank.")
    End Using
  End Sub

  Friend Function PdfText(pContent As Byte()) As String
    Return Poppler("pdftotext", pContent, " -")
  End Function

  Friend Function PdfInfo(pContent As Byte()) As String
    Return Poppler("pdfinfo", pContent, String.Empty)
  End Function

  Private Function Poppler(pTool As String, pContent As Byte(), pArguments As String) As String
    Dim lPath = Path.GetTempFileName()
    Try
      File.WriteAllBytes(lPath, pContent)
      Dim lInfo As New ProcessStartInfo(pTool, """" & lPath & """" & pArguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
      Using lProcess = Process.Start(lInfo)
        Dim lText = lProcess.StandardOutput.ReadToEnd()
        lProcess.WaitForExit()
        Return lText
      End Using
    Finally
      File.Delete(lPath)
    End Try
  End Function

End Module
