Imports System.IO
Imports System.IO.Compression
Imports QuabeTor.Designer.Interop.MsExcel
Imports QuabeTor.Designer.Io
Imports QuabeTor.Interop

''' <summary>
''' Opens the designer's own template through its Office classes, which reach Office (here its
''' stand-in) by ProgId and embed its window, as the template editor does.
''' </summary>
Public Class OfficeContentTests

    <Fact>
    Public Sub ExcelContent_OpensTheTemplateInItsWindowGivesItBackAndClosesIt()
        Dim lTemplate As Byte() = QuabeTor.Designer.My.Resources.Resources.File_Template_MicrosoftExcel_xlsx
        Dim lContent As New MsExcelContent(lTemplate, FileType.MicrosoftExcelWorkbook)
        Dim lOpened As String = Path.Combine(Path.GetTempPath(), lContent.Window.Title.Replace(" - Excel", String.Empty))

        Assert.EndsWith(".xlsx", lOpened)
        Assert.True(File.Exists(lOpened))
        Assert.False(lContent.HasUnsavedChanges)
        Assert.Equal(lTemplate, lContent.GetBytes())

        lContent.Close()
        Assert.False(File.Exists(lOpened))
    End Sub

    <Fact>
    Public Sub ExcelTemplate_WithoutWorkbookProperties_GetsThemWithAutoCompressionOff()
        Const lMain As String = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim lPath As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".xlsx")
        Using lStream As New FileStream(lPath, FileMode.CreateNew), lZip As New ZipArchive(lStream, ZipArchiveMode.Create)
            Using lWriter As New StreamWriter(lZip.CreateEntry("xl/workbook.xml").Open())
                lWriter.Write("<workbook xmlns=""" & lMain & """><fileVersion appName=""xl""/><sheets/></workbook>")
            End Using
        End Using

        IoSupporter.DisableMicrosoftExcelWorkbookAutoCompression(lPath)

        Dim lWorkbook As New Xml.XmlDocument
        Using lZip As New ZipArchive(File.OpenRead(lPath))
            lWorkbook.Load(lZip.GetEntry("xl/workbook.xml").Open())
        End Using
        File.Delete(lPath)
        Dim lProperties As Xml.XmlElement = DirectCast(lWorkbook.DocumentElement.ChildNodes(1), Xml.XmlElement)
        Assert.Equal("workbookPr", lProperties.LocalName)
        Assert.Equal(lMain, lProperties.NamespaceURI)
        Assert.Equal("0", lProperties.GetAttribute("autoCompressPictures"))
    End Sub

End Class
