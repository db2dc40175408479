Imports System.IO
Imports QuabeTor.Designer.Interop.MsExcel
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

End Class
