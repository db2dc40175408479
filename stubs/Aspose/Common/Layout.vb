' Stand-in for the paid document library: shared page layout used by its replacement.
' The library's own renderers (Word, Excel, PowerPoint and HTML to PDF or image) are replaced by a plain
' layout of blocks (text paragraphs, tables, pictures) that is drawn with PDFsharp (PDF) or GDI+ (images).
Imports System.Drawing
Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Namespace Aspose.Internal

  ''' <summary>A block of a laid out document: a paragraph, a table row set or a picture.</summary>
  Friend MustInherit Class LayoutBlock
  End Class

  Friend Class LayoutParagraph
    Inherits LayoutBlock
    Friend Text As String = String.Empty
    Friend FontName As String = "Arial"
    Friend FontSize As Double = 11
    Friend Bold As Boolean
    Friend Italic As Boolean
    Friend Color As Color = Color.Black
    Friend Alignment As StringAlignment = StringAlignment.Near
    Friend PageBreakBefore As Boolean
  End Class

  Friend Class LayoutTableCell
    Friend Text As String = String.Empty
    Friend Bold As Boolean
    Friend FontSize As Double = 10
    Friend Fill As Color = Color.Empty
    Friend Border As Boolean = True
    Friend Alignment As StringAlignment = StringAlignment.Near
    Friend Image As Byte()
    ''' <summary>False: the text stays on one line (a workbook cell without wrap text).</summary>
    Friend Wrap As Boolean = True
  End Class

  Friend Class LayoutTable
    Inherits LayoutBlock
    Friend Rows As New List(Of List(Of LayoutTableCell))
    ''' <summary>Column widths in points; empty means equal widths over the page.</summary>
    Friend ColumnWidths As New List(Of Double)
    ''' <summary>Row heights in points; missing entries are measured from the text.</summary>
    Friend RowHeights As New List(Of Double)
  End Class

  Friend Class LayoutPicture
    Inherits LayoutBlock
    Friend Data As Byte()
    Friend Width As Double
    Friend Height As Double
  End Class

  ''' <summary>A freely positioned item on a fixed page (slides).</summary>
  Friend Class LayoutPlaced
    Friend X, Y, Width, Height As Double
    Friend Text As String
    Friend FontSize As Double = 18
    Friend Bold As Boolean
    Friend Fill As Color = Color.Empty
    Friend Image As Byte()
    Friend Table As LayoutTable
  End Class

  Friend Class LayoutPage
    Friend Width As Double = 595.3
    Friend Height As Double = 841.9
    Friend Items As New List(Of LayoutPlaced)
  End Class

  ''' <summary>Flows blocks over pages of the given size and draws them.</summary>
  Friend Class LayoutDocument
    Friend Blocks As New List(Of LayoutBlock)
    Friend PageWidth As Double = 595.3
    Friend PageHeight As Double = 841.9
    Friend MarginLeft As Double = 56.7
    Friend MarginRight As Double = 56.7
    Friend MarginTop As Double = 56.7
    Friend MarginBottom As Double = 56.7
    Friend Title As String = String.Empty

    ''' <summary>Lays the blocks out into fixed pages.</summary>
    Friend Function Paginate() As List(Of LayoutPage)
      Dim lPages As New List(Of LayoutPage)
      Dim lPage As LayoutPage = Me.NewPage(lPages)
      Dim lY As Double = Me.MarginTop
      Dim lWidth As Double = Me.PageWidth - Me.MarginLeft - Me.MarginRight
      Dim lBottom As Double = Me.PageHeight - Me.MarginBottom
      For Each lBlock As LayoutBlock In Me.Blocks
        If TypeOf lBlock Is LayoutParagraph Then
          Dim lParagraph As LayoutParagraph = DirectCast(lBlock, LayoutParagraph)
          If lParagraph.PageBreakBefore AndAlso lY > Me.MarginTop Then lPage = Me.NewPage(lPages) : lY = Me.MarginTop
          Dim lLineHeight As Double = lParagraph.FontSize * 1.25
          For Each lLine As String In TextMeasure.Wrap(lParagraph.Text, lParagraph.FontName, lParagraph.FontSize, lParagraph.Bold, lWidth)
            If lY + lLineHeight > lBottom Then lPage = Me.NewPage(lPages) : lY = Me.MarginTop
            lPage.Items.Add(New LayoutPlaced With {.X = Me.MarginLeft, .Y = lY, .Width = lWidth, .Height = lLineHeight, .Text = lLine, .FontSize = lParagraph.FontSize, .Bold = lParagraph.Bold})
            lY += lLineHeight
          Next
          lY += lParagraph.FontSize * 0.4
        ElseIf TypeOf lBlock Is LayoutPicture Then
          Dim lPicture As LayoutPicture = DirectCast(lBlock, LayoutPicture)
          Dim lScale As Double = If(lPicture.Width > lWidth, lWidth / lPicture.Width, 1)
          Dim lHeight As Double = Math.Min(lPicture.Height * lScale, lBottom - Me.MarginTop)
          If lY + lHeight > lBottom Then lPage = Me.NewPage(lPages) : lY = Me.MarginTop
          lPage.Items.Add(New LayoutPlaced With {.X = Me.MarginLeft, .Y = lY, .Width = lPicture.Width * lScale, .Height = lHeight, .Image = lPicture.Data})
          lY += lHeight + 4
        ElseIf TypeOf lBlock Is LayoutTable Then
          Dim lTable As LayoutTable = DirectCast(lBlock, LayoutTable)
          Dim lWidths As List(Of Double) = TableColumnWidths(lTable, lWidth)
          For lRowIndex As Integer = 0 To lTable.Rows.Count - 1
            Dim lRowHeight As Double = TableRowHeight(lTable, lRowIndex, lWidths)
            If lY + lRowHeight > lBottom AndAlso lY > Me.MarginTop Then lPage = Me.NewPage(lPages) : lY = Me.MarginTop
            Dim lRowTable As New LayoutTable
            lRowTable.Rows.Add(lTable.Rows(lRowIndex))
            lRowTable.ColumnWidths.AddRange(lWidths)
            lRowTable.RowHeights.Add(lRowHeight)
            lPage.Items.Add(New LayoutPlaced With {.X = Me.MarginLeft, .Y = lY, .Width = lWidths.Sum, .Height = lRowHeight, .Table = lRowTable})
            lY += lRowHeight
          Next
          lY += 6
        End If
      Next
      Return lPages
    End Function

    Private Function NewPage(pPages As List(Of LayoutPage)) As LayoutPage
      Dim lPage As New LayoutPage With {.Width = Me.PageWidth, .Height = Me.PageHeight}
      pPages.Add(lPage)
      Return lPage
    End Function

    Friend Shared Function TableColumnWidths(pTable As LayoutTable, pAvailableWidth As Double) As List(Of Double)
      Dim lColumnCount As Integer = If(pTable.Rows.Count = 0, 0, pTable.Rows.Max(Function(r) r.Count))
      Dim lWidths As New List(Of Double)
      If pTable.ColumnWidths.Count >= lColumnCount AndAlso lColumnCount > 0 Then
        lWidths.AddRange(pTable.ColumnWidths.Take(lColumnCount))
        Dim lTotal As Double = lWidths.Sum
        If lTotal > pAvailableWidth AndAlso lTotal > 0 Then
          For lIndex As Integer = 0 To lWidths.Count - 1 : lWidths(lIndex) = lWidths(lIndex) * pAvailableWidth / lTotal : Next
        End If
      Else
        For lIndex As Integer = 1 To lColumnCount : lWidths.Add(pAvailableWidth / lColumnCount) : Next
      End If
      Return lWidths
    End Function

    Friend Shared Function TableRowHeight(pTable As LayoutTable, pRowIndex As Integer, pWidths As List(Of Double)) As Double
      If pTable.RowHeights.Count > pRowIndex AndAlso pTable.RowHeights(pRowIndex) > 0 Then Return pTable.RowHeights(pRowIndex)
      Dim lHeight As Double = 0
      Dim lRow As List(Of LayoutTableCell) = pTable.Rows(pRowIndex)
      For lIndex As Integer = 0 To lRow.Count - 1
        lHeight = Math.Max(lHeight, CellHeight(lRow(lIndex), pWidths(lIndex)))
      Next
      Return lHeight
    End Function

    ''' <summary>The height a cell's text takes, wrapped to the column width as it is drawn.</summary>
    Friend Shared Function CellHeight(pCell As LayoutTableCell, pWidth As Double) As Double
      Dim lLines As Integer = CellLines(pCell, pWidth, Double.MaxValue).Count
      Return Math.Max(1, lLines) * pCell.FontSize * 1.25 + 4
    End Function

    ''' <summary>The lines of a cell's text as they are drawn: broken at the column width where the cell wraps, else one line;
    ''' of these, the lines that fit into a row of the given height (the first always).</summary>
    Friend Shared Function CellLines(pCell As LayoutTableCell, pWidth As Double, pHeight As Double) As List(Of String)
      Dim lLines As List(Of String) = TextMeasure.Wrap(pCell.Text, "Arial", pCell.FontSize, pCell.Bold, If(pCell.Wrap, Math.Max(10, pWidth - 4), Double.MaxValue))
      If Not pCell.Wrap Then lLines = New List(Of String) From {String.Join(" ", lLines)}
      Return lLines.Where(Function(l, i) i = 0 OrElse (i + 1) * pCell.FontSize * 1.25 + 4 <= pHeight + 0.01).ToList
    End Function

    ''' <summary>The left and right end of where a row's cell may draw its text: the lines of a wrapped cell from its left border on
    ''' to the right; the one line of a cell without wrap text across empty neighbours (to the left where right-aligned, both ways where
    ''' centred), cut at the first filled one or at the row's start, and on past the row's end.</summary>
    Friend Shared Function TextSpan(pRow As List(Of LayoutTableCell), pWidths As List(Of Double), pIndex As Integer, pX As Double) As Double()
      Dim lSpan As Double() = {pX + pWidths.Take(pIndex).Sum, pX + pWidths.Take(pIndex + 1).Sum}
      Dim lFirst As Integer = pIndex, lLast As Integer = pIndex
      Do While Not pRow(pIndex).Wrap AndAlso pRow(pIndex).Alignment <> StringAlignment.Near AndAlso lFirst > 0 AndAlso pRow(lFirst - 1).Text.Length = 0
        lFirst -= 1 : lSpan(0) -= pWidths(lFirst)
      Loop
      Do While Not pRow(pIndex).Wrap AndAlso pRow(pIndex).Alignment <> StringAlignment.Far AndAlso lLast < pRow.Count - 1 AndAlso pRow(lLast + 1).Text.Length = 0
        lLast += 1 : lSpan(1) += pWidths(lLast)
      Loop
      If pRow(pIndex).Wrap OrElse lLast = pRow.Count - 1 Then lSpan(1) = 100000
      Return lSpan
    End Function

    ''' <summary>Writes the laid out pages as a PDF document.</summary>
    Friend Function ToPdf() As Byte()
      Return LayoutWriter.ToPdf(Me.Paginate(), Me.Title)
    End Function

    ''' <summary>Draws one page as a bitmap at the given resolution.</summary>
    Friend Function ToImage(pPageIndex As Integer, pDpi As Double) As Bitmap
      Dim lPages As List(Of LayoutPage) = Me.Paginate()
      If lPages.Count = 0 Then lPages.Add(New LayoutPage With {.Width = Me.PageWidth, .Height = Me.PageHeight})
      Return LayoutWriter.ToImage(lPages(Math.Min(pPageIndex, lPages.Count - 1)), pDpi)
    End Function

    Friend Function PageCount() As Integer
      Return Math.Max(1, Me.Paginate().Count)
    End Function

  End Class

  ''' <summary>Draws fixed pages with PDFsharp or GDI+.</summary>
  Friend Class LayoutWriter

    Friend Shared Function ToPdf(pPages As List(Of LayoutPage), pTitle As String) As Byte()
      FontResolver.Register()
      Using lDocument As New PdfDocument()
        lDocument.Info.Title = If(pTitle, String.Empty)
        ' PDFsharp's compressed streams carry a wrong zlib checksum under Mono: streams are left uncompressed.
        lDocument.Options.NoCompression = True
        lDocument.Options.CompressContentStreams = False
        If pPages.Count = 0 Then pPages.Add(New LayoutPage)
        For Each lLayoutPage As LayoutPage In pPages
          Dim lPage As PdfPage = lDocument.AddPage()
          lPage.Width = XUnit.FromPoint(lLayoutPage.Width)
          lPage.Height = XUnit.FromPoint(lLayoutPage.Height)
          Using lGraphics As XGraphics = XGraphics.FromPdfPage(lPage)
            For Each lItem As LayoutPlaced In lLayoutPage.Items
              DrawPdf(lGraphics, lItem)
            Next
          End Using
        Next
        Using lStream As New MemoryStream
          lDocument.Save(lStream, False)
          Return lStream.ToArray
        End Using
      End Using
    End Function

    Private Shared Function PdfFont(pSize As Double, pBold As Boolean) As XFont
      Return New XFont(FontResolver.FamilyName, Math.Max(1, pSize), If(pBold, XFontStyleEx.Bold, XFontStyleEx.Regular))
    End Function

    Private Shared Sub DrawPdf(pGraphics As XGraphics, pItem As LayoutPlaced)
      If Not pItem.Fill.IsEmpty Then pGraphics.DrawRectangle(New XSolidBrush(XColor.FromArgb(pItem.Fill.ToArgb)), pItem.X, pItem.Y, pItem.Width, pItem.Height)
      If pItem.Image IsNot Nothing Then
        Try
          Using lStream As New MemoryStream(PngOf(pItem.Image))
            Using lImage As XImage = XImage.FromStream(lStream)
              pGraphics.DrawImage(lImage, pItem.X, pItem.Y, Math.Max(1, pItem.Width), Math.Max(1, pItem.Height))
            End Using
          End Using
        Catch ex As Exception
          pGraphics.DrawRectangle(XPens.Gray, pItem.X, pItem.Y, pItem.Width, pItem.Height)
        End Try
      End If
      If pItem.Table IsNot Nothing Then
        Dim lX As Double = pItem.X
        Dim lRow As List(Of LayoutTableCell) = pItem.Table.Rows(0)
        For lIndex As Integer = 0 To lRow.Count - 1
          Dim lCell As LayoutTableCell = lRow(lIndex)
          Dim lWidth As Double = pItem.Table.ColumnWidths(lIndex)
          If Not lCell.Fill.IsEmpty Then pGraphics.DrawRectangle(New XSolidBrush(XColor.FromArgb(lCell.Fill.ToArgb)), lX, pItem.Y, lWidth, pItem.Height)
          If lCell.Border Then pGraphics.DrawRectangle(New XPen(XColors.Black, 0.5), lX, pItem.Y, lWidth, pItem.Height)
          If lCell.Image IsNot Nothing Then DrawPdf(pGraphics, New LayoutPlaced With {.X = lX + 1, .Y = pItem.Y + 1, .Width = lWidth - 2, .Height = pItem.Height - 2, .Image = lCell.Image})
          Dim lY As Double = pItem.Y + 2
          Dim lSpan As Double() = LayoutDocument.TextSpan(lRow, pItem.Table.ColumnWidths, lIndex, pItem.X)
          For Each lLine As String In LayoutDocument.CellLines(lCell, lWidth, pItem.Height)
            DrawPdfLine(pGraphics, lLine, PdfFont(lCell.FontSize, lCell.Bold), lX + 2, lWidth - 4, lY, lCell.Alignment, lSpan)
            lY += lCell.FontSize * 1.25
          Next
          lX += lWidth
        Next
      ElseIf pItem.Text IsNot Nothing Then
        Dim lY As Double = pItem.Y
        For Each lLine As String In TextMeasure.Wrap(pItem.Text, "Arial", pItem.FontSize, pItem.Bold, Math.Max(10, pItem.Width))
          pGraphics.DrawString(lLine, PdfFont(pItem.FontSize, pItem.Bold), XBrushes.Black, New XRect(pItem.X, lY, Math.Max(1, pItem.Width), pItem.FontSize * 1.25), XStringFormats.TopLeft)
          lY += pItem.FontSize * 1.25
        Next
      End If
    End Sub

    ''' <summary>Draws a line aligned in the given width, with only the characters that lie within the span: PDF text is read past a clip.</summary>
    Private Shared Sub DrawPdfLine(pGraphics As XGraphics, pLine As String, pFont As XFont, pX As Double, pWidth As Double, pY As Double, pAlignment As StringAlignment, pSpan As Double())
      Dim lWidthOf As Func(Of Integer, Double) = Function(c) pGraphics.MeasureString(pLine.Substring(0, c), pFont).Width
      Dim lLeft As Double = pX + If(pAlignment = StringAlignment.Near, 0, (pWidth - lWidthOf(pLine.Length)) / If(pAlignment = StringAlignment.Far, 1, 2))
      Dim lFirst As Integer = 0, lEnd As Integer = pLine.Length
      Do While lFirst < lEnd AndAlso lLeft + lWidthOf(lFirst) < pSpan(0) : lFirst += 1 : Loop
      Do While lEnd > lFirst AndAlso lLeft + lWidthOf(lEnd) > pSpan(1) : lEnd -= 1 : Loop
      pGraphics.DrawString(pLine.Substring(lFirst, lEnd - lFirst), pFont, XBrushes.Black, New XRect(lLeft + lWidthOf(lFirst), pY, pWidth, pFont.Size * 1.25), XStringFormats.TopLeft)
    End Sub

    ''' <summary>Turns any image GDI+ can read into PNG bytes.</summary>
    Friend Shared Function PngOf(pData As Byte()) As Byte()
      Using lIn As New MemoryStream(pData), lImage As Image = Image.FromStream(lIn), lOut As New MemoryStream
        lImage.Save(lOut, Imaging.ImageFormat.Png)
        Return lOut.ToArray
      End Using
    End Function

    Friend Shared Function ToImage(pPage As LayoutPage, pDpi As Double) As Bitmap
      Dim lScale As Double = pDpi / 72.0
      Dim lBitmap As New Bitmap(Math.Max(1, CInt(pPage.Width * lScale)), Math.Max(1, CInt(pPage.Height * lScale)))
      lBitmap.SetResolution(CSng(pDpi), CSng(pDpi))
      Using lGraphics As Graphics = Graphics.FromImage(lBitmap)
        lGraphics.Clear(Color.White)
        lGraphics.PageUnit = GraphicsUnit.Pixel
        lGraphics.ScaleTransform(CSng(lScale), CSng(lScale))
        For Each lItem As LayoutPlaced In pPage.Items
          DrawGdi(lGraphics, lItem)
        Next
      End Using
      Return lBitmap
    End Function

    Private Shared Sub DrawGdi(pGraphics As Graphics, pItem As LayoutPlaced)
      If Not pItem.Fill.IsEmpty Then
        Using lBrush As New SolidBrush(pItem.Fill) : pGraphics.FillRectangle(lBrush, CSng(pItem.X), CSng(pItem.Y), CSng(pItem.Width), CSng(pItem.Height)) : End Using
      End If
      If pItem.Image IsNot Nothing Then
        Try
          Using lStream As New MemoryStream(pItem.Image), lImage As Image = Image.FromStream(lStream)
            pGraphics.DrawImage(lImage, CSng(pItem.X), CSng(pItem.Y), CSng(Math.Max(1, pItem.Width)), CSng(Math.Max(1, pItem.Height)))
          End Using
        Catch ex As Exception
          pGraphics.DrawRectangle(Pens.Gray, CSng(pItem.X), CSng(pItem.Y), CSng(pItem.Width), CSng(pItem.Height))
        End Try
      End If
      If pItem.Table IsNot Nothing Then
        Dim lX As Double = pItem.X
        Dim lRow As List(Of LayoutTableCell) = pItem.Table.Rows(0)
        For lIndex As Integer = 0 To lRow.Count - 1
          Dim lCell As LayoutTableCell = lRow(lIndex)
          Dim lWidth As Double = pItem.Table.ColumnWidths(lIndex)
          Dim lRect As New RectangleF(CSng(lX), CSng(pItem.Y), CSng(lWidth), CSng(pItem.Height))
          If Not lCell.Fill.IsEmpty Then
            Using lBrush As New SolidBrush(lCell.Fill) : pGraphics.FillRectangle(lBrush, lRect) : End Using
          End If
          If lCell.Border Then
            Using lPen As New Pen(Color.Black, 0.5F) : pGraphics.DrawRectangle(lPen, lRect.X, lRect.Y, lRect.Width, lRect.Height) : End Using
          End If
          If lCell.Image IsNot Nothing Then DrawGdi(pGraphics, New LayoutPlaced With {.X = lX + 1, .Y = pItem.Y + 1, .Width = lWidth - 2, .Height = pItem.Height - 2, .Image = lCell.Image})
          ' The lines are broken as in the PDF and as the row heights are measured, not by GDI+; they are drawn within the row and the cell's text span.
          Dim lSpan As Double() = LayoutDocument.TextSpan(lRow, pItem.Table.ColumnWidths, lIndex, pItem.X)
          pGraphics.SetClip(New RectangleF(CSng(lSpan(0)), lRect.Y, CSng(lSpan(1) - lSpan(0)), lRect.Height))
          Using lFont As New Font(FontFamily.GenericSansSerif, CSng(Math.Max(1, lCell.FontSize)), If(lCell.Bold, FontStyle.Bold, FontStyle.Regular), GraphicsUnit.Pixel), lFormat As New StringFormat(StringFormatFlags.NoWrap Or StringFormatFlags.NoClip) With {.Alignment = lCell.Alignment}
            Dim lY As Double = pItem.Y + 2
            For Each lLine As String In LayoutDocument.CellLines(lCell, lWidth, pItem.Height)
              pGraphics.DrawString(lLine, lFont, Brushes.Black, New RectangleF(lRect.X + 2, CSng(lY), Math.Max(1, lRect.Width - 4), CSng(lCell.FontSize * 1.25)), lFormat)
              lY += lCell.FontSize * 1.25
            Next
          End Using
          pGraphics.ResetClip()
          lX += lWidth
        Next
      ElseIf pItem.Text IsNot Nothing Then
        Using lFont As New Font(FontFamily.GenericSansSerif, CSng(Math.Max(1, pItem.FontSize)), If(pItem.Bold, FontStyle.Bold, FontStyle.Regular), GraphicsUnit.Pixel)
          pGraphics.DrawString(pItem.Text, lFont, Brushes.Black, New RectangleF(CSng(pItem.X), CSng(pItem.Y), CSng(Math.Max(1, pItem.Width)), CSng(Math.Max(1, pItem.Height + pItem.FontSize))))
        End Using
      End If
    End Sub

  End Class

  ''' <summary>Rough text measuring and line wrapping, by an average glyph width.</summary>
  Friend Class TextMeasure

    Friend Shared Function Width(pText As String, pFontSize As Double, pBold As Boolean) As Double
      Return If(pText, String.Empty).Length * pFontSize * If(pBold, 0.56, 0.52)
    End Function

    Friend Shared Function Wrap(pText As String, pFontName As String, pFontSize As Double, pBold As Boolean, pWidth As Double) As List(Of String)
      Dim lLines As New List(Of String)
      For Each lParagraph As String In If(pText, String.Empty).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(ChrW(11), vbLf).Split(ChrW(10))
        Dim lLine As String = String.Empty
        For Each lWord As String In lParagraph.Split(" "c)
          Dim lCandidate As String = If(lLine.Length = 0, lWord, lLine & " " & lWord)
          If lLine.Length > 0 AndAlso Width(lCandidate, pFontSize, pBold) > pWidth Then
            lLines.Add(lLine)
            lLine = lWord
          Else
            lLine = lCandidate
          End If
        Next
        lLines.Add(lLine)
      Next
      Return lLines
    End Function

  End Class

  ''' <summary>Finds TrueType files on this machine for PDFsharp, which has no font access of its own here.</summary>
  Friend Class FontResolver
    Implements IFontResolver

    Friend Const FamilyName As String = "StandInSans"
    Private Shared ReadOnly Lock As New Object
    Private Shared Registered As Boolean
    Private Shared ReadOnly Files As New Dictionary(Of String, String)

    Friend Shared Sub Register()
      SyncLock Lock
        If Registered Then Return
        Dim lDirectories As New List(Of String) From {"/usr/share/fonts", "/usr/local/share/fonts", Environment.GetFolderPath(Environment.SpecialFolder.Fonts)}
        Dim lCandidates As New List(Of String)
        For Each lDirectory As String In lDirectories
          If Not String.IsNullOrEmpty(lDirectory) AndAlso Directory.Exists(lDirectory) Then lCandidates.AddRange(Directory.GetFiles(lDirectory, "*.ttf", SearchOption.AllDirectories))
        Next
        Files("R") = Pick(lCandidates, {"DejaVuSans.ttf", "LiberationSans-Regular.ttf", "arial.ttf"})
        Files("B") = Pick(lCandidates, {"DejaVuSans-Bold.ttf", "LiberationSans-Bold.ttf", "arialbd.ttf"})
        If Files("R") Is Nothing Then Throw New InvalidOperationException("No TrueType font was found on this machine to write PDF text (install fonts-dejavu-core).")
        If Files("B") Is Nothing Then Files("B") = Files("R")
        If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New FontResolver
        Registered = True
      End SyncLock
    End Sub

    Private Shared Function Pick(pCandidates As List(Of String), pNames As String()) As String
      For Each lName As String In pNames
        Dim lFound As String = pCandidates.FirstOrDefault(Function(f) String.Equals(Path.GetFileName(f), lName, StringComparison.OrdinalIgnoreCase))
        If lFound IsNot Nothing Then Return lFound
      Next
      Return pCandidates.FirstOrDefault()
    End Function

    Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
      Return New FontResolverInfo(If(bold, "B", "R"))
    End Function

    Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
      Return File.ReadAllBytes(Files(faceName))
    End Function

  End Class

End Namespace
