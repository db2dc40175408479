Imports QuabeTor.Server.Data
Imports Xunit

''' <summary>The CSS that a table cell's style gives the HTML documents.</summary>
<Collection("Server")>
Public Class CellStyleTests
  Implements IClassFixture(Of RuntimeFixture)

  Public Sub New(pFixture As RuntimeFixture)
  End Sub

  <Fact>
  Public Sub AnItalicCellIsWrittenItalic()
    Dim lCell As New DataTableCell
    lCell.Style.FontItalic.SetValue(True)
    Assert.Contains("font-style:italic;", lCell.Style.GetCssStylePropertyCollection().ToCssDeclaration())
    Assert.Contains("font-style:italic;", lCell.Style.GetTextCssStylePropertyCollection().ToCssDeclaration())
  End Sub
End Class
