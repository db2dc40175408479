' Stand-in for the paid spreadsheet library (namespace Aspose.Cells) that the server calls.
' Only the members the server calls; workbooks are read and written with ClosedXML (.xlsx/.xlsm),
' PDF, PNG and HTML output are drawn by the plain layout in Common/Layout.vb.
Imports System.Drawing
Imports System.IO
Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml.Packaging

Namespace Aspose.Cells

  ''' <summary>Licence of the library. No licence file is shipped: an empty stream leaves the library
  ''' unlicensed, any other content cannot be verified here and is refused.</summary>
  Public Class License
    Public Sub SetLicense(pStream As Stream)
      Aspose.Internal.LicenseCheck.Apply(pStream)
    End Sub
  End Class

  Public Enum SaveFormat
    Xlsx
    Xlsm
    Pdf
    Html
  End Enum

  Public Enum FileFormatType
    Unknown
    Xlsx
    Xlsm
  End Enum

  Public Enum EncryptionType
    [XOR]
    Compatible
    EnhancedCryptographicProviderV1
    StrongCryptographicProvider
  End Enum

  Public Enum CellValueType
    IsBool
    IsDateTime
    IsError
    IsNull
    IsNumeric
    IsString
    IsUnknown
  End Enum

  Public Enum TextAlignmentType
    General
    Bottom
    Center
    CenterAcross
    Distributed
    Fill
    Justify
    Left
    Right
    Top
  End Enum

  Public Enum BackgroundType
    None
    Solid
    Gray50
    Gray75
    Gray25
    HorizontalStripe
    VerticalStripe
    ReverseDiagonalStripe
    DiagonalStripe
    DiagonalCrosshatch
    ThickDiagonalCrosshatch
    ThinHorizontalStripe
    ThinVerticalStripe
    ThinReverseDiagonalStripe
    ThinDiagonalStripe
    ThinHorizontalCrosshatch
    ThinDiagonalCrosshatch
    Gray12
    Gray6
  End Enum

  Public Enum CellBorderType
    None
    Thin
    Medium
    Dashed
    Dotted
    Thick
    [Double]
    Hair
    MediumDashed
    DashDot
    MediumDashDot
    DashDotDot
    MediumDashDotDot
    SlantedDashDot
  End Enum

  Public Enum BorderType
    TopBorder
    BottomBorder
    LeftBorder
    RightBorder
  End Enum

  Public Enum FontUnderlineType
    None
    [Single]
    [Double]
  End Enum

  Public Enum ShiftType
    None
    Down
    Left
    Right
    Up
  End Enum

  Public Enum VisibilityType
    Visible
    Hidden
    VeryHidden
  End Enum

  Public Enum LookAtType
    Contains
    EntireContent
    StartWith
    EndWith
  End Enum

  Public Enum LookInType
    Formulas
    Values
  End Enum

  Public Enum AutoFitMergedCellsType
    None
    FirstLine
    LastLine
    EachLine
  End Enum

  Public Enum AutoFitWrappedTextType
    [Default]
    Paragraph
  End Enum

  Public Class CellsHelper

    ''' <summary>Turns a zero-based row and column into an A1 name.</summary>
    Public Shared Function CellIndexToName(pRow As Integer, pColumn As Integer) As String
      Return ColumnIndexToName(pColumn) & (pRow + 1).ToString
    End Function

    Public Shared Function ColumnIndexToName(pColumn As Integer) As String
      Dim lName As String = String.Empty
      Dim lValue As Integer = pColumn + 1
      Do While lValue > 0
        Dim lRemainder As Integer = (lValue - 1) Mod 26
        lName = ChrW(65 + lRemainder) & lName
        lValue = (lValue - 1) \ 26
      Loop
      Return lName
    End Function

    ''' <summary>Turns an A1 name into a zero-based row and column.</summary>
    Public Shared Sub CellNameToIndex(pName As String, ByRef pRow As Integer, ByRef pColumn As Integer)
      Dim lName As String = pName.Replace("$", String.Empty).ToUpperInvariant
      Dim lIndex As Integer = 0
      Dim lColumn As Integer = 0
      Do While lIndex < lName.Length AndAlso Char.IsLetter(lName(lIndex))
        lColumn = lColumn * 26 + (AscW(lName(lIndex)) - 64)
        lIndex += 1
      Loop
      pColumn = lColumn - 1
      pRow = Integer.Parse(lName.Substring(lIndex)) - 1
    End Sub

    ''' <summary>Cuts a name to the 31 characters a sheet name may hold, without the characters it may not.</summary>
    Public Shared Function CreateSafeSheetName(pName As String) As String
      Dim lName As String = pName
      For Each lChar As Char In "[]:*?/\"
        lName = lName.Replace(lChar, "_"c)
      Next
      If lName.Length > 31 Then lName = lName.Substring(0, 31)
      Return lName
    End Function

  End Class

  Public Structure CellArea
    Public StartRow As Integer
    Public EndRow As Integer
    Public StartColumn As Integer
    Public EndColumn As Integer

    Public Shared Function CreateCellArea(pStartRow As Integer, pStartColumn As Integer, pEndRow As Integer, pEndColumn As Integer) As CellArea
      Return New CellArea With {.StartRow = pStartRow, .StartColumn = pStartColumn, .EndRow = pEndRow, .EndColumn = pEndColumn}
    End Function
  End Structure

  Public Class BuiltInDocumentProperties
    Private ReadOnly Workbook As Workbook
    Friend Sub New(pWorkbook As Workbook)
      Me.Workbook = pWorkbook
    End Sub
    Public Property Author As String
      Get
        Return If(Me.Workbook.Xl.Properties.Author, String.Empty)
      End Get
      Set(value As String)
        Me.Workbook.Xl.Properties.Author = value
      End Set
    End Property
  End Class

  Public Class WorkbookSettings
    Public Property CultureInfo As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
    ''' <summary>Password to open the file. Writing an encrypted workbook is not served here; saving refuses it.</summary>
    Public Property Password As String
  End Class

  Public Class Workbook
    Implements IDisposable

    Friend Xl As XLWorkbook
    Friend VbaProject As Byte()
    Private Source As MemoryStream
    Private ReadOnly _Worksheets As WorksheetCollection
    Public ReadOnly Property Settings As New WorkbookSettings
    Public ReadOnly Property BuiltInDocumentProperties As BuiltInDocumentProperties
    Public ReadOnly Property FileFormat As FileFormatType = FileFormatType.Xlsx

    Public Sub New()
      Me.Xl = New XLWorkbook
      Me.Xl.Worksheets.Add("Sheet1")
      Me._Worksheets = New WorksheetCollection(Me)
      Me.BuiltInDocumentProperties = New BuiltInDocumentProperties(Me)
    End Sub

    Public Sub New(pFilePath As String)
      Me.New(File.ReadAllBytes(pFilePath), True)
    End Sub

    Public Sub New(pStream As Stream)
      Me.New(ReadAll(pStream), True)
    End Sub

    Private Sub New(pContent As Byte(), pLoad As Boolean)
      ' ClosedXML reads from its source stream again when saving, so the stream stays open.
      Me.Source = New MemoryStream(pContent)
      Me.Xl = New XLWorkbook(Me.Source)
      ' ClosedXML keeps no macros: the VBA project is held here and put back when saved as .xlsm.
      Using lStream As New MemoryStream(pContent), lPackage As SpreadsheetDocument = SpreadsheetDocument.Open(lStream, False)
        If lPackage.DocumentType = DocumentFormat.OpenXml.SpreadsheetDocumentType.MacroEnabledWorkbook OrElse lPackage.DocumentType = DocumentFormat.OpenXml.SpreadsheetDocumentType.MacroEnabledTemplate Then
          Me._FileFormat = FileFormatType.Xlsm
        End If
        If lPackage.WorkbookPart.VbaProjectPart IsNot Nothing Then
          Using lVba As Stream = lPackage.WorkbookPart.VbaProjectPart.GetStream, lBuffer As New MemoryStream
            lVba.CopyTo(lBuffer)
            Me.VbaProject = lBuffer.ToArray
          End Using
        End If
      End Using
      Me._Worksheets = New WorksheetCollection(Me)
      Me.BuiltInDocumentProperties = New BuiltInDocumentProperties(Me)
    End Sub

    Private Shared Function ReadAll(pStream As Stream) As Byte()
      ' A workbook is read from the start of a seekable stream, also one just written and left at its end.
      If pStream.CanSeek Then pStream.Position = 0
      Using lBuffer As New MemoryStream
        pStream.CopyTo(lBuffer)
        Return lBuffer.ToArray
      End Using
    End Function

    Public ReadOnly Property Worksheets As WorksheetCollection
      Get
        Return Me._Worksheets
      End Get
    End Property

    Public Sub SetEncryptionOptions(pType As EncryptionType, pKeyLength As Integer)
    End Sub

    ''' <summary>Recalculates every formula.</summary>
    Public Sub CalculateFormula()
      Me.Xl.RecalculateAllFormulas()
    End Sub

    ''' <summary>Appends copies of the other workbook's sheets.</summary>
    Public Sub Combine(pWorkbook As Workbook)
      For Each lSheet As IXLWorksheet In pWorkbook.Xl.Worksheets.ToList
        Dim lName As String = lSheet.Name
        Dim lCount As Integer = 1
        Do While Me.Xl.Worksheets.Contains(lName)
          lCount += 1
          lName = CellsHelper.CreateSafeSheetName(lSheet.Name & " (" & lCount & ")")
        Loop
        lSheet.CopyTo(Me.Xl, lName)
      Next
      Me._Worksheets.Reload()
    End Sub

    Public Sub Save(pStream As Stream, pFormat As SaveFormat)
      If Not String.IsNullOrEmpty(Me.Settings.Password) Then Throw New NotSupportedException("Writing a password-encrypted workbook is not supported by this replacement of the document library.")
      Select Case pFormat
        Case SaveFormat.Xlsx, SaveFormat.Xlsm
          ' Not disposed: ClosedXML keeps the stream it last saved to as its source.
          Dim lBuffer As New MemoryStream
          Me.Xl.SaveAs(lBuffer)
          Using lCopy As New MemoryStream
            lCopy.Write(lBuffer.ToArray, 0, CInt(lBuffer.Length))
            lCopy.Position = 0
            If pFormat = SaveFormat.Xlsm Then
              Using lPackage As SpreadsheetDocument = SpreadsheetDocument.Open(lCopy, True)
                lPackage.ChangeDocumentType(DocumentFormat.OpenXml.SpreadsheetDocumentType.MacroEnabledWorkbook)
                If Me.VbaProject IsNot Nothing AndAlso lPackage.WorkbookPart.VbaProjectPart Is Nothing Then
                  Using lVba As New MemoryStream(Me.VbaProject)
                    lPackage.WorkbookPart.AddNewPart(Of VbaProjectPart)().FeedData(lVba)
                  End Using
                End If
              End Using
            End If
            lCopy.Position = 0
            lCopy.CopyTo(pStream)
          End Using
        Case SaveFormat.Pdf
          Me.Save(pStream, New PdfSaveOptions)
        Case SaveFormat.Html
          Me.Save(pStream, New HtmlSaveOptions)
      End Select
    End Sub

    Public Sub Save(pStream As Stream, pOptions As PdfSaveOptions)
      Dim lDocument As New Aspose.Internal.LayoutDocument
      For Each lSheet As Worksheet In Me.Worksheets
        If lSheet.VisibilityType <> VisibilityType.Visible Then Continue For
        Dim lPages As List(Of Aspose.Internal.LayoutPage) = lSheet.Layout(pOptions.OnePagePerSheet)
        For Each lPage In lPages
          mPdfPages.Add(lPage)
        Next
      Next
      Dim lBytes As Byte() = Aspose.Internal.LayoutWriter.ToPdf(mPdfPages, String.Empty)
      mPdfPages.Clear()
      pStream.Write(lBytes, 0, lBytes.Length)
    End Sub
    Private ReadOnly mPdfPages As New List(Of Aspose.Internal.LayoutPage)

    ''' <summary>Writes the visible sheets as HTML tables, pictures inline as base64.</summary>
    Public Sub Save(pStream As Stream, pOptions As HtmlSaveOptions)
      Dim lHtml As New System.Text.StringBuilder
      lHtml.Append("<!DOCTYPE html><html><head><meta charset=""utf-8""><title></title></head><body>")
      For Each lSheet As Worksheet In Me.Worksheets
        If lSheet.VisibilityType <> VisibilityType.Visible AndAlso Not pOptions.ExportHiddenWorksheet Then Continue For
        lHtml.Append("<h2>").Append(Net.WebUtility.HtmlEncode(lSheet.Name)).Append("</h2>")
        If pOptions.ExportPageHeaders Then lHtml.Append("<div>").Append(Net.WebUtility.HtmlEncode(String.Join(" ", {lSheet.PageSetup.GetHeader(0), lSheet.PageSetup.GetHeader(1), lSheet.PageSetup.GetHeader(2)}).Trim)).Append("</div>")
        lHtml.Append(lSheet.ToHtmlTable)
        For Each lPicture As Aspose.Cells.Drawing.Picture In lSheet.Pictures
          lHtml.Append("<img src=""data:image/png;base64,").Append(Convert.ToBase64String(lPicture.Data)).Append(""">")
        Next
        If pOptions.ExportPageFooters Then lHtml.Append("<div>").Append(Net.WebUtility.HtmlEncode(String.Join(" ", {lSheet.PageSetup.GetFooter(0), lSheet.PageSetup.GetFooter(1), lSheet.PageSetup.GetFooter(2)}).Trim)).Append("</div>")
      Next
      lHtml.Append("</body></html>")
      Dim lBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(lHtml.ToString)
      pStream.Write(lBytes, 0, lBytes.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Me.Xl?.Dispose()
    End Sub

  End Class

  Public Class PdfSaveOptions
    Public Property OnePagePerSheet As Boolean
    Public Property PdfCompression As Aspose.Cells.Rendering.PdfCompressionCore = Aspose.Cells.Rendering.PdfCompressionCore.Flate
    Public Property Compliance As Aspose.Cells.Rendering.PdfCompliance = Aspose.Cells.Rendering.PdfCompliance.None
    Public Property OptimizationType As Aspose.Cells.Rendering.PdfOptimizationType = Aspose.Cells.Rendering.PdfOptimizationType.Standard
  End Class

  Public Class HtmlSaveOptions
    Public Property ExportHiddenWorksheet As Boolean
    Public Property ExportImagesAsBase64 As Boolean = True
    Public Property ExportPageFooters As Boolean
    Public Property ExportPageHeaders As Boolean
    Public Property SaveAsSingleFile As Boolean = True
  End Class

  Public Class WorksheetCollection
    Implements IEnumerable(Of Worksheet)

    Private ReadOnly Workbook As Workbook
    Private ReadOnly Sheets As New List(Of Worksheet)

    Friend Sub New(pWorkbook As Workbook)
      Me.Workbook = pWorkbook
      Me.Reload()
    End Sub

    ''' <summary>Matches the wrappers to ClosedXML's sheets, keeping the wrappers (and their ids) that still stand.</summary>
    Friend Sub Reload()
      Dim lOld As New List(Of Worksheet)(Me.Sheets)
      Me.Sheets.Clear()
      For Each lSheet As IXLWorksheet In Me.Workbook.Xl.Worksheets.OrderBy(Function(s) s.Position)
        Dim lExisting As Worksheet = lOld.FirstOrDefault(Function(w) w.Xl Is lSheet)
        Me.Sheets.Add(If(lExisting, New Worksheet(Me.Workbook, lSheet)))
      Next
    End Sub

    Public ReadOnly Property Count As Integer
      Get
        Return Me.Sheets.Count
      End Get
    End Property

    Default Public ReadOnly Property Item(pIndex As Integer) As Worksheet
      Get
        Return Me.Sheets(pIndex)
      End Get
    End Property

    Default Public ReadOnly Property Item(pName As String) As Worksheet
      Get
        Return Me.Sheets.FirstOrDefault(Function(s) String.Equals(s.Name, pName, StringComparison.OrdinalIgnoreCase))
      End Get
    End Property

    Public Property ActiveSheetIndex As Integer
      Get
        For lIndex As Integer = 0 To Me.Sheets.Count - 1
          If Me.Sheets(lIndex).Xl.TabActive Then Return lIndex
        Next
        Return 0
      End Get
      Set(value As Integer)
        For lIndex As Integer = 0 To Me.Sheets.Count - 1
          Me.Sheets(lIndex).Xl.TabActive = (lIndex = value)
          Me.Sheets(lIndex).Xl.TabSelected = (lIndex = value)
        Next
      End Set
    End Property

    Public Sub RemoveAt(pIndex As Integer)
      Me.Sheets(pIndex).Xl.Delete()
      Me.Reload()
    End Sub

    Public Function Add(pName As String) As Worksheet
      Me.Workbook.Xl.Worksheets.Add(pName)
      Me.Reload()
      Return Me.Sheets.Last
    End Function

    ''' <summary>Adds a copy of the sheet at the end and returns its index.</summary>
    Public Function AddCopy(pIndex As Integer) As Integer
      Dim lSource As Worksheet = Me.Sheets(pIndex)
      Dim lName As String = CellsHelper.CreateSafeSheetName(lSource.Name & " (2)")
      Dim lCount As Integer = 2
      Do While Me.Workbook.Xl.Worksheets.Contains(lName)
        lCount += 1
        lName = CellsHelper.CreateSafeSheetName(lSource.Name & " (" & lCount & ")")
      Loop
      lSource.Xl.CopyTo(lName)
      Me.Reload()
      Dim lCopy As Worksheet = Me.Sheets.Last
      lCopy.CopyShapeStateFrom(lSource)
      Return Me.Sheets.Count - 1
    End Function

    Friend Function IndexOf(pSheet As Worksheet) As Integer
      Return Me.Sheets.IndexOf(pSheet)
    End Function

    Public Function GetEnumerator() As IEnumerator(Of Worksheet) Implements IEnumerable(Of Worksheet).GetEnumerator
      Return Me.Sheets.ToList.GetEnumerator
    End Function

    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function

  End Class

  Public Class Worksheet
    Friend ReadOnly Workbook As Workbook
    Friend Xl As IXLWorksheet
    Public ReadOnly Property UniqueId As String = Guid.NewGuid.ToString
    Public ReadOnly Property Cells As Cells
    Public ReadOnly Property Pictures As Aspose.Cells.Drawing.PictureCollection
    Public ReadOnly Property Shapes As Aspose.Cells.Drawing.ShapeCollection
    Public ReadOnly Property Charts As New Aspose.Cells.Charts.ChartCollection
    Public ReadOnly Property PivotTables As New Aspose.Cells.Pivot.PivotTableCollection
    Public ReadOnly Property Hyperlinks As HyperlinkCollection
    Public ReadOnly Property HorizontalPageBreaks As HorizontalPageBreakCollection
    Public ReadOnly Property PageSetup As PageSetup
    Public ReadOnly Property AutoFilter As AutoFilter

    Friend Sub New(pWorkbook As Workbook, pSheet As IXLWorksheet)
      Me.Workbook = pWorkbook
      Me.Xl = pSheet
      Me.Cells = New Cells(Me)
      Me.Pictures = New Aspose.Cells.Drawing.PictureCollection(Me)
      Me.Shapes = New Aspose.Cells.Drawing.ShapeCollection(Me)
      Me.Hyperlinks = New HyperlinkCollection(Me)
      Me.HorizontalPageBreaks = New HorizontalPageBreakCollection(Me)
      Me.PageSetup = New PageSetup(Me)
      Me.AutoFilter = New AutoFilter(Me)
    End Sub

    Friend Sub CopyShapeStateFrom(pSource As Worksheet)
      Me.Pictures.CopyTagsFrom(pSource.Pictures)
    End Sub

    Public Property Name As String
      Get
        Return Me.Xl.Name
      End Get
      Set(value As String)
        Me.Xl.Name = value
      End Set
    End Property

    Public Property VisibilityType As VisibilityType
      Get
        Select Case Me.Xl.Visibility
          Case XLWorksheetVisibility.Hidden : Return VisibilityType.Hidden
          Case XLWorksheetVisibility.VeryHidden : Return VisibilityType.VeryHidden
          Case Else : Return VisibilityType.Visible
        End Select
      End Get
      Set(value As VisibilityType)
        Select Case value
          Case VisibilityType.Hidden : Me.Xl.Visibility = XLWorksheetVisibility.Hidden
          Case VisibilityType.VeryHidden : Me.Xl.Visibility = XLWorksheetVisibility.VeryHidden
          Case Else : Me.Xl.Visibility = XLWorksheetVisibility.Visible
        End Select
      End Set
    End Property

    Public Property IsVisible As Boolean
      Get
        Return Me.VisibilityType = VisibilityType.Visible
      End Get
      Set(value As Boolean)
        Me.VisibilityType = If(value, VisibilityType.Visible, VisibilityType.Hidden)
      End Set
    End Property

    ''' <summary>Moves this sheet to the given zero-based position.</summary>
    Public Sub MoveTo(pIndex As Integer)
      Me.Xl.Position = pIndex + 1
      Me.Workbook.Worksheets.Reload()
    End Sub

    ''' <summary>Replaces this sheet's content with a copy of another sheet's (of any workbook).</summary>
    Public Sub Copy(pSource As Worksheet)
      Dim lName As String = Me.Xl.Name
      Dim lPosition As Integer = Me.Xl.Position
      Dim lTemporaryName As String = CellsHelper.CreateSafeSheetName(Guid.NewGuid.ToString("N"))
      Dim lCopy As IXLWorksheet = pSource.Xl.CopyTo(Me.Workbook.Xl, lTemporaryName, lPosition)
      Me.Xl.Delete()
      lCopy.Name = lName
      Me.Xl = lCopy
      Me.Pictures.CopyTagsFrom(pSource.Pictures)
      Me.Workbook.Worksheets.Reload()
    End Sub

    ''' <summary>Fits the rows to their fonts; a row with a custom height (other than the sheet's default) keeps it when pOnlyAuto.</summary>
    Public Sub AutoFitRows(pOnlyAuto As Boolean)
      For Each lRow As IXLRow In Me.Xl.Rows()
        If pOnlyAuto AndAlso lRow.Height <> Me.Xl.RowHeight Then Continue For
        Me.Fitted(lRow.AdjustToContents())
      Next
    End Sub

    Public Sub AutoFitRow(pRow As Integer)
      Me.Fitted(Me.Xl.Row(pRow + 1).AdjustToContents())
    End Sub

    Public Sub AutoFitRow(pRow As Integer, pFirstColumn As Integer, pLastColumn As Integer)
      Me.Fitted(Me.Xl.Row(pRow + 1).AdjustToContents(pFirstColumn + 1, pLastColumn + 1))
    End Sub

    ''' <summary>A fitted row that needs no more than the default, or holds wrapped text, stays without a set height, so the
    ''' rendering gives it the height of its wrapped lines (the fitting counts only line breaks).</summary>
    Private Sub Fitted(pRow As IXLRow)
      If pRow.Height <= Me.Xl.RowHeight OrElse pRow.CellsUsed(Function(c) c.Style.Alignment.WrapText).Any Then pRow.ClearHeight()
    End Sub

    Public Sub AutoFitColumn(pColumn As Integer)
      Me.Xl.Column(pColumn + 1).AdjustToContents()
    End Sub

    Public Sub AutoFitColumns(pFirstColumn As Integer, pLastColumn As Integer, pOptions As AutoFitterOptions)
      Me.Xl.Columns(pFirstColumn + 1, pLastColumn + 1).AdjustToContents()
    End Sub

    ''' <summary>Lays the used range out as table rows over pages (PDF) or one page (image).</summary>
    Friend Function Layout(pOnePage As Boolean) As List(Of Aspose.Internal.LayoutPage)
      Dim lDocument As New Aspose.Internal.LayoutDocument With {.MarginLeft = 36, .MarginRight = 36, .MarginTop = 36, .MarginBottom = 36}
      If Me.Xl.PageSetup.PageOrientation = XLPageOrientation.Landscape Then lDocument.PageWidth = 841.9 : lDocument.PageHeight = 595.3
      Dim lTable As Aspose.Internal.LayoutTable = Me.ToLayoutTable(If(pOnePage, Double.MaxValue, lDocument.PageWidth - lDocument.MarginLeft - lDocument.MarginRight))
      If pOnePage Then
        Dim lWidths As List(Of Double) = lTable.ColumnWidths
        ' The text of a cell without wrap text runs on to the right, past the last column too, as the workbook shows it.
        Dim lWidth As Double = lTable.Rows.SelectMany(Function(r) r.Select(Function(c, i) If(c.Wrap, 0, lWidths.Take(i).Sum + Aspose.Internal.TextMeasure.Width(c.Text, c.FontSize, c.Bold) + 4))).Concat({lWidths.Sum}).Max
        Dim lPage As New Aspose.Internal.LayoutPage With {.Width = Math.Max(50, lWidth + 20), .Height = 20}
        Dim lY As Double = 10
        For lRowIndex As Integer = 0 To lTable.Rows.Count - 1
          Dim lRowTable As New Aspose.Internal.LayoutTable
          lRowTable.Rows.Add(lTable.Rows(lRowIndex))
          lRowTable.ColumnWidths.AddRange(lWidths)
          lRowTable.RowHeights.Add(lTable.RowHeights(lRowIndex))
          lPage.Items.Add(New Aspose.Internal.LayoutPlaced With {.X = 10, .Y = lY, .Width = lWidth, .Height = lTable.RowHeights(lRowIndex), .Table = lRowTable})
          lY += lTable.RowHeights(lRowIndex)
        Next
        lPage.Height = Math.Max(20, lY + 10)
        Return New List(Of Aspose.Internal.LayoutPage) From {lPage}
      End If
      lDocument.Blocks.Add(lTable)
      Return lDocument.Paginate()
    End Function

    ''' <summary>The used range as a table; a row without a set height gets the height of its wrapped cells' lines,
    ''' measured at the column widths the rendering uses (scaled down to pAvailableWidth, as the pages do).</summary>
    Friend Function ToLayoutTable(pAvailableWidth As Double) As Aspose.Internal.LayoutTable
      Dim lTable As New Aspose.Internal.LayoutTable
      Dim lLastRow As Integer = Me.Cells.MaxRow
      Dim lLastColumn As Integer = Me.Cells.MaxColumn
      For lColumn As Integer = 0 To lLastColumn
        lTable.ColumnWidths.Add(If(Me.Xl.Column(lColumn + 1).IsHidden, 0, Me.Cells.GetColumnWidthPixel(lColumn) * 0.75))
      Next
      Dim lScale As Double = Math.Min(1, pAvailableWidth / Math.Max(1, lTable.ColumnWidths.Sum))
      For lRow As Integer = 0 To lLastRow
        Dim lCells As New List(Of Aspose.Internal.LayoutTableCell)
        Dim lLinesHeight As Double = 0
        For lColumn As Integer = 0 To lLastColumn
          Dim lXlCell As IXLCell = Me.Xl.Cell(lRow + 1, lColumn + 1)
          Dim lStyle As IXLStyle = lXlCell.Style
          Dim lFill As Color = Color.Empty
          If lStyle.Fill.PatternType <> XLFillPatternValues.None Then lFill = ColorOf(lStyle.Fill.BackgroundColor, Color.Empty)
          lCells.Add(New Aspose.Internal.LayoutTableCell With {.Text = lXlCell.GetFormattedString, .Bold = lStyle.Font.Bold, .FontSize = Math.Max(6, lStyle.Font.FontSize * 0.9), .Fill = lFill, .Border = lStyle.Border.TopBorder <> XLBorderStyleValues.None OrElse lStyle.Border.BottomBorder <> XLBorderStyleValues.None OrElse lStyle.Border.LeftBorder <> XLBorderStyleValues.None OrElse lStyle.Border.RightBorder <> XLBorderStyleValues.None,
                    .Wrap = lStyle.Alignment.WrapText, .Alignment = If(lStyle.Alignment.Horizontal = XLAlignmentHorizontalValues.Right OrElse (lStyle.Alignment.Horizontal = XLAlignmentHorizontalValues.General AndAlso lXlCell.DataType = XLDataType.Number), StringAlignment.Far, If(lStyle.Alignment.Horizontal = XLAlignmentHorizontalValues.Center, StringAlignment.Center, StringAlignment.Near))})
          If lStyle.Alignment.WrapText AndAlso lTable.ColumnWidths(lColumn) > 0 Then lLinesHeight = Math.Max(lLinesHeight, Aspose.Internal.LayoutDocument.CellHeight(lCells(lColumn), lTable.ColumnWidths(lColumn) * lScale))
        Next
        For Each lPicture As Aspose.Cells.Drawing.Picture In Me.Pictures
          If lPicture.UpperLeftRow = lRow AndAlso lPicture.UpperLeftColumn <= lLastColumn Then lCells(lPicture.UpperLeftColumn).Image = lPicture.Data
        Next
        lTable.Rows.Add(lCells)
        Dim lXlRow As IXLRow = Me.Xl.Row(lRow + 1)
        Dim lHeight As Double = If(lXlRow.Height = Me.Xl.RowHeight, Math.Max(lXlRow.Height, lLinesHeight), lXlRow.Height)
        lTable.RowHeights.Add(If(lXlRow.IsHidden, 0.01, Math.Max(lHeight, Me.Pictures.Where(Function(p) p.UpperLeftRow = lRow).Select(Function(p) p.Height * 0.75).DefaultIfEmpty(0).Max)))
      Next
      Return lTable
    End Function

    Friend Function ToHtmlTable() As String
      Dim lHtml As New System.Text.StringBuilder("<table border=""1"" style=""border-collapse:collapse"">")
      For lRow As Integer = 0 To Me.Cells.MaxRow
        lHtml.Append("<tr>")
        For lColumn As Integer = 0 To Me.Cells.MaxColumn
          Dim lCell As IXLCell = Me.Xl.Cell(lRow + 1, lColumn + 1)
          Dim lStyle As String = If(lCell.Style.Font.Bold, "font-weight:bold;", String.Empty)
          If lCell.Style.Fill.PatternType <> XLFillPatternValues.None Then
            Dim lColor As Color = ColorOf(lCell.Style.Fill.BackgroundColor, Color.Empty)
            If Not lColor.IsEmpty Then lStyle &= "background-color:" & ColorTranslator.ToHtml(Color.FromArgb(lColor.R, lColor.G, lColor.B)) & ";"
          End If
          lHtml.Append("<td style=""").Append(lStyle).Append(""">").Append(Net.WebUtility.HtmlEncode(lCell.GetFormattedString)).Append("</td>")
        Next
        lHtml.Append("</tr>")
      Next
      lHtml.Append("</table>")
      Return lHtml.ToString
    End Function

    Friend Shared Function ColorOf(pColor As XLColor, pDefault As Color) As Color
      Try
        If pColor Is Nothing OrElse Not pColor.HasValue Then Return pDefault
        If pColor.ColorType = XLColorType.Color Then Return pColor.Color
        If pColor.ColorType = XLColorType.Indexed Then Return pColor.Color
      Catch ex As Exception
      End Try
      Return pDefault
    End Function

  End Class

  Public Class AutoFilter
    Private ReadOnly Sheet As Worksheet
    Friend Sub New(pSheet As Worksheet)
      Me.Sheet = pSheet
    End Sub
    ''' <summary>Sets the filter over the header row's columns, down to the last used row.</summary>
    Public Sub SetRange(pRow As Integer, pStartColumn As Integer, pEndColumn As Integer)
      Dim lLastRow As Integer = Math.Max(pRow, Me.Sheet.Cells.MaxRow)
      Me.Sheet.Xl.Range(pRow + 1, pStartColumn + 1, lLastRow + 1, pEndColumn + 1).SetAutoFilter()
    End Sub
  End Class

  Public Class AutoFitterOptions
    Public Property AutoFitMergedCellsType As AutoFitMergedCellsType
    Public Property AutoFitWrappedTextType As AutoFitWrappedTextType
  End Class

  Public Class FindOptions
    Public Property CaseSensitive As Boolean
    Public Property ConvertNumericData As Boolean
    Public Property LookAtType As LookAtType = LookAtType.Contains
    Public Property LookInType As LookInType = LookInType.Values
    Public Property RegexKey As Boolean
  End Class

  Public Class Range
    Public ReadOnly Property FirstRow As Integer
    Public ReadOnly Property FirstColumn As Integer
    Public ReadOnly Property RowCount As Integer
    Public ReadOnly Property ColumnCount As Integer
    Friend Sub New(pFirstRow As Integer, pFirstColumn As Integer, pRowCount As Integer, pColumnCount As Integer)
      Me.FirstRow = pFirstRow
      Me.FirstColumn = pFirstColumn
      Me.RowCount = pRowCount
      Me.ColumnCount = pColumnCount
    End Sub
  End Class

  Public Class Cells
    Implements IEnumerable(Of Cell)

    Private ReadOnly Sheet As Worksheet
    Public ReadOnly Property Rows As RowCollection

    Friend Sub New(pSheet As Worksheet)
      Me.Sheet = pSheet
      Me.Rows = New RowCollection(pSheet)
    End Sub

    Default Public ReadOnly Property Item(pName As String) As Cell
      Get
        Dim lRow, lColumn As Integer
        CellsHelper.CellNameToIndex(pName, lRow, lColumn)
        Return New Cell(Me.Sheet, lRow, lColumn)
      End Get
    End Property

    Default Public ReadOnly Property Item(pRow As Integer, pColumn As Integer) As Cell
      Get
        Return New Cell(Me.Sheet, pRow, pColumn)
      End Get
    End Property

    ''' <summary>The cell if it holds content or a style, else Nothing.</summary>
    Public Function CheckCell(pRow As Integer, pColumn As Integer) As Cell
      Dim lCell As IXLCell = Me.Sheet.Xl.Cell(pRow + 1, pColumn + 1)
      If lCell.IsEmpty(XLCellsUsedOptions.All) AndAlso Not lCell.IsMerged Then Return Nothing
      Return New Cell(Me.Sheet, pRow, pColumn)
    End Function

    Public ReadOnly Property MaxRow As Integer
      Get
        Dim lRow As IXLRow = Me.Sheet.Xl.LastRowUsed(XLCellsUsedOptions.All)
        Return If(lRow Is Nothing, -1, lRow.RowNumber - 1)
      End Get
    End Property

    Public ReadOnly Property MaxColumn As Integer
      Get
        Dim lColumn As IXLColumn = Me.Sheet.Xl.LastColumnUsed(XLCellsUsedOptions.All)
        Return If(lColumn Is Nothing, -1, lColumn.ColumnNumber - 1)
      End Get
    End Property

    Public Sub Merge(pRow As Integer, pColumn As Integer, pRowCount As Integer, pColumnCount As Integer)
      If pRowCount <= 1 AndAlso pColumnCount <= 1 Then Return
      Me.Sheet.Xl.Range(pRow + 1, pColumn + 1, pRow + pRowCount, pColumn + pColumnCount).Merge(False)
    End Sub

    Public Function GetMergedAreas() As List(Of CellArea)
      Return Me.Sheet.Xl.MergedRanges.Select(Function(r) CellArea.CreateCellArea(r.FirstRow.RowNumber - 1, r.FirstColumn.ColumnNumber - 1, r.LastRow.RowNumber - 1, r.LastColumn.ColumnNumber - 1)).ToList
    End Function

    ''' <summary>Inserts cells in the area's columns and shifts the cells below down.</summary>
    Public Sub InsertRange(pArea As CellArea, pCount As Integer, pShiftType As ShiftType, pUpdateReferences As Boolean)
      Dim lRange As IXLRange = Me.Sheet.Xl.Range(pArea.StartRow + 1, pArea.StartColumn + 1, pArea.EndRow + 1, pArea.EndColumn + 1)
      If pShiftType = ShiftType.Down Then
        lRange.InsertRowsAbove(pCount * (pArea.EndRow - pArea.StartRow + 1))
      Else
        lRange.InsertColumnsBefore(pCount * (pArea.EndColumn - pArea.StartColumn + 1))
      End If
    End Sub

    Public Sub InsertRows(pRow As Integer, pCount As Integer, pUpdateReferences As Boolean)
      Me.Sheet.Xl.Row(pRow + 1).InsertRowsAbove(pCount)
    End Sub

    Public Sub DeleteRows(pRow As Integer, pCount As Integer, pUpdateReferences As Boolean)
      Me.Sheet.Xl.Rows(pRow + 1, pRow + pCount).Delete()
    End Sub

    ''' <summary>Copies rows (values, formulas, styles, merges) from the source cells.</summary>
    Public Sub CopyRows(pSource As Cells, pFromRow As Integer, pToRow As Integer, pCount As Integer)
      Dim lLastColumn As Integer = Math.Max(pSource.MaxColumn, 0) + 1
      pSource.Sheet.Xl.Range(pFromRow + 1, 1, pFromRow + pCount, lLastColumn).CopyTo(Me.Sheet.Xl.Cell(pToRow + 1, 1))
      For lIndex As Integer = 0 To pCount - 1
        Me.Sheet.Xl.Row(pToRow + 1 + lIndex).Height = pSource.Sheet.Xl.Row(pFromRow + 1 + lIndex).Height
      Next
    End Sub

    Public Sub CopyRow(pSource As Cells, pFromRow As Integer, pToRow As Integer)
      Me.CopyRows(pSource, pFromRow, pToRow, 1)
    End Sub

    Public Function CreateRange(pAddress As String) As Range
      Dim lAddress As String = pAddress.TrimStart("="c)
      Dim lRange As IXLRange
      If lAddress.Contains("!") Then
        lRange = Me.Sheet.Workbook.Xl.Range(lAddress)
      Else
        lRange = Me.Sheet.Xl.Range(lAddress)
      End If
      Return New Range(lRange.FirstRow.RowNumber - 1, lRange.FirstColumn.ColumnNumber - 1, lRange.RowCount, lRange.ColumnCount)
    End Function

    Public Sub DeleteRange(pStartRow As Integer, pStartColumn As Integer, pEndRow As Integer, pEndColumn As Integer, pShiftType As ShiftType)
      Dim lRange As IXLRange = Me.Sheet.Xl.Range(pStartRow + 1, pStartColumn + 1, pEndRow + 1, pEndColumn + 1)
      Select Case pShiftType
        Case ShiftType.Up : lRange.Delete(XLShiftDeletedCells.ShiftCellsUp)
        Case ShiftType.Left : lRange.Delete(XLShiftDeletedCells.ShiftCellsLeft)
        Case Else : lRange.Clear(XLClearOptions.All)
      End Select
    End Sub

    Public Sub SetRowHeightPixel(pRow As Integer, pPixels As Integer)
      Me.Sheet.Xl.Row(pRow + 1).Height = pPixels * 0.75
    End Sub

    ''' <summary>Column width in pixels at 96 dpi (a character of the default font is 7 pixels wide plus 5 of padding).</summary>
    Public Function GetColumnWidthPixel(pColumn As Integer) As Integer
      Dim lWidth As Double = Me.Sheet.Xl.Column(pColumn + 1).Width
      Return CInt(Math.Truncate(lWidth * 7 + 5))
    End Function

    Public Sub SetColumnWidth(pColumn As Integer, pWidth As Double)
      Me.Sheet.Xl.Column(pColumn + 1).Width = pWidth
    End Sub

    Public Sub SetColumnWidthPixel(pColumn As Integer, pPixels As Integer)
      Me.Sheet.Xl.Column(pColumn + 1).Width = Math.Max(0, (pPixels - 5) / 7.0)
    End Sub

    ''' <summary>Finds the next cell after pAfter (row by row) whose value fits the options.</summary>
    Public Function Find(pWhat As Object, pAfter As Cell, pOptions As FindOptions) As Cell
      Dim lWhat As String = If(pWhat, String.Empty).ToString
      Dim lComparison As StringComparison = If(pOptions.CaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
      For Each lCell As Cell In Me
        If pAfter IsNot Nothing AndAlso (lCell.Row < pAfter.Row OrElse (lCell.Row = pAfter.Row AndAlso lCell.Column <= pAfter.Column)) Then Continue For
        Dim lText As String = If(pOptions.LookInType = LookInType.Formulas AndAlso lCell.IsFormula, lCell.Formula, lCell.StringValue)
        Dim lHit As Boolean
        Select Case pOptions.LookAtType
          Case LookAtType.EntireContent : lHit = String.Equals(lText, lWhat, lComparison)
          Case LookAtType.StartWith : lHit = lText.StartsWith(lWhat, lComparison)
          Case LookAtType.EndWith : lHit = lText.EndsWith(lWhat, lComparison)
          Case Else : lHit = lText.IndexOf(lWhat, lComparison) >= 0
        End Select
        If lHit Then Return lCell
      Next
      Return Nothing
    End Function

    ''' <summary>The cells that hold a value or formula, row by row.</summary>
    Public Function GetEnumerator() As IEnumerator(Of Cell) Implements IEnumerable(Of Cell).GetEnumerator
      Dim lCells As New List(Of Cell)
      For Each lCell As IXLCell In Me.Sheet.Xl.CellsUsed(XLCellsUsedOptions.Contents).OrderBy(Function(c) c.Address.RowNumber).ThenBy(Function(c) c.Address.ColumnNumber)
        lCells.Add(New Cell(Me.Sheet, lCell.Address.RowNumber - 1, lCell.Address.ColumnNumber - 1))
      Next
      Return lCells.GetEnumerator
    End Function

    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function

  End Class

  Public Class RowCollection
    Private ReadOnly Sheet As Worksheet
    Friend Sub New(pSheet As Worksheet)
      Me.Sheet = pSheet
    End Sub
    Default Public ReadOnly Property Item(pIndex As Integer) As Row
      Get
        Return New Row(Me.Sheet, pIndex)
      End Get
    End Property
    ''' <summary>The number of rows up to the last used one.</summary>
    Public ReadOnly Property Count As Integer
      Get
        Return Me.Sheet.Cells.MaxRow + 1
      End Get
    End Property
  End Class

  Public Class Row
    Private ReadOnly Sheet As Worksheet
    Private ReadOnly Index As Integer
    Friend Sub New(pSheet As Worksheet, pIndex As Integer)
      Me.Sheet = pSheet
      Me.Index = pIndex
    End Sub
    Public Function GetCellOrNull(pColumn As Integer) As Cell
      Return Me.Sheet.Cells.CheckCell(Me.Index, pColumn)
    End Function
    Public ReadOnly Property LastCell As Cell
      Get
        Dim lCell As IXLCell = Me.Sheet.Xl.Row(Me.Index + 1).LastCellUsed(XLCellsUsedOptions.All)
        Return If(lCell Is Nothing, New Cell(Me.Sheet, Me.Index, 0), New Cell(Me.Sheet, Me.Index, lCell.Address.ColumnNumber - 1))
      End Get
    End Property
  End Class

  Public Class Cell
    Public ReadOnly Property Worksheet As Worksheet
    Public ReadOnly Property Row As Integer
    Public ReadOnly Property Column As Integer

    Friend Sub New(pSheet As Worksheet, pRow As Integer, pColumn As Integer)
      Me.Worksheet = pSheet
      Me.Row = pRow
      Me.Column = pColumn
    End Sub

    Friend ReadOnly Property Xl As IXLCell
      Get
        Return Me.Worksheet.Xl.Cell(Me.Row + 1, Me.Column + 1)
      End Get
    End Property

    Public ReadOnly Property IsMerged As Boolean
      Get
        Return Me.Xl.IsMerged
      End Get
    End Property

    Public Function GetMergedRange() As Range
      Dim lRange As IXLRange = Me.Xl.MergedRange
      If lRange Is Nothing Then Return New Range(Me.Row, Me.Column, 1, 1)
      Return New Range(lRange.FirstRow.RowNumber - 1, lRange.FirstColumn.ColumnNumber - 1, lRange.RowCount, lRange.ColumnCount)
    End Function

    Public ReadOnly Property IsFormula As Boolean
      Get
        Return Me.Xl.HasFormula
      End Get
    End Property

    Public ReadOnly Property IsArrayFormula As Boolean
      Get
        Return Me.Xl.HasArrayFormula
      End Get
    End Property

    ''' <summary>The formula with a leading '=', or an empty string where the cell holds none.</summary>
    Public Property Formula As String
      Get
        If Not Me.Xl.HasFormula Then Return String.Empty
        Return "=" & Me.Xl.FormulaA1
      End Get
      Set(value As String)
        If String.IsNullOrEmpty(value) Then
          Me.Xl.FormulaA1 = Nothing
        Else
          Me.Xl.FormulaA1 = value.TrimStart("="c)
        End If
      End Set
    End Property

    Public ReadOnly Property Type As CellValueType
      Get
        Select Case Me.Xl.DataType
          Case XLDataType.Blank : Return CellValueType.IsNull
          Case XLDataType.Boolean : Return CellValueType.IsBool
          Case XLDataType.DateTime : Return CellValueType.IsDateTime
          Case XLDataType.Error : Return CellValueType.IsError
          Case XLDataType.Number, XLDataType.TimeSpan : Return CellValueType.IsNumeric
          Case XLDataType.Text : Return CellValueType.IsString
          Case Else : Return CellValueType.IsUnknown
        End Select
      End Get
    End Property

    Public Property Value As Object
      Get
        Dim lValue As XLCellValue = Me.Xl.Value
        Select Case lValue.Type
          Case XLDataType.Blank : Return Nothing
          Case XLDataType.Boolean : Return lValue.GetBoolean
          Case XLDataType.DateTime : Return lValue.GetDateTime
          Case XLDataType.Number : Return lValue.GetNumber
          Case XLDataType.TimeSpan : Return lValue.GetTimeSpan.TotalDays
          Case XLDataType.Text : Return lValue.GetText
          Case Else : Return lValue.ToString
        End Select
      End Get
      Set(value As Object)
        Me.PutValue(value)
      End Set
    End Property

    Public ReadOnly Property BoolValue As Boolean
      Get
        Return Me.Xl.Value.GetBoolean
      End Get
    End Property

    Public ReadOnly Property DateTimeValue As Date
      Get
        Return Me.Xl.Value.GetDateTime
      End Get
    End Property

    Public ReadOnly Property DoubleValue As Double
      Get
        Return Me.Xl.Value.GetNumber
      End Get
    End Property

    Public ReadOnly Property StringValue As String
      Get
        Return Me.Xl.GetFormattedString
      End Get
    End Property

    ''' <summary>Puts a value as it is: text stays text, numbers, dates and booleans keep their type.</summary>
    Public Sub PutValue(pValue As Object)
      Dim lCell As IXLCell = Me.Xl
      If pValue Is Nothing OrElse TypeOf pValue Is DBNull Then
        lCell.Clear(XLClearOptions.Contents)
      ElseIf TypeOf pValue Is String Then
        lCell.SetValue(CStr(pValue))
      ElseIf TypeOf pValue Is Boolean Then
        lCell.SetValue(CBool(pValue))
      ElseIf TypeOf pValue Is Date Then
        lCell.SetValue(CDate(pValue))
      ElseIf TypeOf pValue Is TimeSpan Then
        lCell.SetValue(CType(pValue, TimeSpan))
      ElseIf TypeOf pValue Is Byte OrElse TypeOf pValue Is SByte OrElse TypeOf pValue Is Short OrElse TypeOf pValue Is UShort OrElse TypeOf pValue Is Integer OrElse TypeOf pValue Is UInteger OrElse TypeOf pValue Is Long OrElse TypeOf pValue Is ULong OrElse TypeOf pValue Is Single OrElse TypeOf pValue Is Double OrElse TypeOf pValue Is Decimal Then
        lCell.SetValue(Convert.ToDouble(pValue))
      Else
        lCell.SetValue(pValue.ToString)
      End If
    End Sub

    ''' <summary>Puts a text, turned into a number, date or boolean where it reads as one and pConvert is set.</summary>
    Public Sub PutValue(pValue As String, pConvert As Boolean, pSetStyle As Boolean)
      If pConvert AndAlso pValue IsNot Nothing Then
        Dim lNumber As Double
        Dim lDate As Date
        Dim lBoolean As Boolean
        If Double.TryParse(pValue, Globalization.NumberStyles.Any, Me.Worksheet.Workbook.Settings.CultureInfo, lNumber) Then
          Me.PutValue(lNumber)
          Return
        ElseIf Date.TryParse(pValue, Me.Worksheet.Workbook.Settings.CultureInfo, Globalization.DateTimeStyles.None, lDate) Then
          Me.PutValue(lDate)
          If pSetStyle AndAlso Not Me.Xl.Style.NumberFormat.Format.Contains("y") Then Me.Xl.Style.DateFormat.Format = If(lDate.TimeOfDay = TimeSpan.Zero, "yyyy-mm-dd", "yyyy-mm-dd hh:mm:ss")
          Return
        ElseIf Boolean.TryParse(pValue, lBoolean) Then
          Me.PutValue(lBoolean)
          Return
        End If
      End If
      Me.PutValue(pValue)
    End Sub

    ''' <summary>Puts HTML as rich text: bold, italic and underline tags are kept, other tags are dropped.</summary>
    Public WriteOnly Property HtmlString As String
      Set(value As String)
        Dim lCell As IXLCell = Me.Xl
        lCell.Clear(XLClearOptions.Contents)
        Dim lText As String = System.Text.RegularExpressions.Regex.Replace(If(value, String.Empty), "<br\s*/?>", vbLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Dim lBold, lItalic, lUnderline As Integer
        Dim lAny As Boolean = False
        For Each lPart As String In System.Text.RegularExpressions.Regex.Split(lText, "(<[^>]+>)")
          If lPart.StartsWith("<") Then
            Dim lTag As String = lPart.Trim("<"c, ">"c, " "c).ToLowerInvariant
            Select Case lTag.Split(" "c)(0)
              Case "b", "strong" : lBold += 1
              Case "/b", "/strong" : lBold -= 1
              Case "i", "em" : lItalic += 1
              Case "/i", "/em" : lItalic -= 1
              Case "u" : lUnderline += 1
              Case "/u" : lUnderline -= 1
            End Select
          ElseIf lPart.Length > 0 Then
            Dim lDecoded As String = Net.WebUtility.HtmlDecode(lPart)
            Dim lRich As IXLRichString = lCell.GetRichText.AddText(lDecoded)
            lRich.Bold = lBold > 0
            lRich.Italic = lItalic > 0
            lRich.Underline = If(lUnderline > 0, XLFontUnderlineValues.Single, XLFontUnderlineValues.None)
            lAny = True
          End If
        Next
        If Not lAny Then lCell.SetValue(String.Empty)
      End Set
    End Property

    Public Function GetStyle() As Style
      Return Style.FromXl(Me.Xl.Style, Me.Xl.DataType)
    End Function

    Public Sub SetStyle(pStyle As Style)
      pStyle.ApplyTo(Me.Xl.Style)
    End Sub

  End Class

  Public Class Font
    Public Property Name As String = "Calibri"
    Public Property Size As Double = 11
    Public Property IsBold As Boolean
    Public Property IsItalic As Boolean
    Public Property Underline As FontUnderlineType
    Public Property Color As Color = Color.Black
  End Class

  Public Class ThemeColor
  End Class

  Public Class Border
    Public Property LineStyle As CellBorderType
    Public Property Color As Color = Color.Black
    Public Property ThemeColor As ThemeColor
    Public Property ArgbColor As Integer
      Get
        Return Me.Color.ToArgb
      End Get
      Set(value As Integer)
        Me.Color = Color.FromArgb(value)
      End Set
    End Property
  End Class

  Public Class BorderCollection
    Private ReadOnly Items As New Dictionary(Of BorderType, Border)
    Default Public ReadOnly Property Item(pType As BorderType) As Border
      Get
        If Not Me.Items.ContainsKey(pType) Then Me.Items(pType) = New Border
        Return Me.Items(pType)
      End Get
    End Property
  End Class

  ''' <summary>A detached copy of a cell's format; SetStyle writes it back.</summary>
  Public Class Style
    Public Property Font As New Font
    Public Property HorizontalAlignment As TextAlignmentType = TextAlignmentType.General
    Public Property VerticalAlignment As TextAlignmentType = TextAlignmentType.Bottom
    Public Property Custom As String = String.Empty
    Public Property IndentLevel As Integer
    Public Property Pattern As BackgroundType = BackgroundType.None
    Public Property ForegroundColor As Color = Color.Empty
    Public Property IsTextWrapped As Boolean
    Public ReadOnly Property Borders As New BorderCollection
    Private IsDateTimeFormat As Boolean

    ''' <summary>True where the number format shows dates or times.</summary>
    Public ReadOnly Property IsDateTime As Boolean
      Get
        If Me.IsDateTimeFormat Then Return True
        Dim lFormat As String = System.Text.RegularExpressions.Regex.Replace(If(Me.Custom, String.Empty), """[^""]*""|\[[^\]]*\]", String.Empty).ToLowerInvariant
        Return lFormat.IndexOfAny({"y"c, "d"c, "h"c, "s"c}) >= 0 OrElse (lFormat.Contains("m") AndAlso Not lFormat.Contains("0"))
      End Get
    End Property

    Public Sub Copy(pStyle As Style)
      Me.Font = New Font With {.Name = pStyle.Font.Name, .Size = pStyle.Font.Size, .IsBold = pStyle.Font.IsBold, .IsItalic = pStyle.Font.IsItalic, .Underline = pStyle.Font.Underline, .Color = pStyle.Font.Color}
      Me.HorizontalAlignment = pStyle.HorizontalAlignment
      Me.VerticalAlignment = pStyle.VerticalAlignment
      Me.Custom = pStyle.Custom
      Me.IndentLevel = pStyle.IndentLevel
      Me.Pattern = pStyle.Pattern
      Me.ForegroundColor = pStyle.ForegroundColor
      Me.IsTextWrapped = pStyle.IsTextWrapped
      Me.IsDateTimeFormat = pStyle.IsDateTimeFormat
    End Sub

    Friend Shared Function FromXl(pStyle As IXLStyle, pType As XLDataType) As Style
      Dim lStyle As New Style
      With lStyle
        .Font.Name = pStyle.Font.FontName
        .Font.Size = pStyle.Font.FontSize
        .Font.IsBold = pStyle.Font.Bold
        .Font.IsItalic = pStyle.Font.Italic
        .Font.Underline = If(pStyle.Font.Underline = XLFontUnderlineValues.None, FontUnderlineType.None, If(pStyle.Font.Underline = XLFontUnderlineValues.Double, FontUnderlineType.Double, FontUnderlineType.Single))
        .Font.Color = Worksheet.ColorOf(pStyle.Font.FontColor, Color.Black)
        .Custom = If(pStyle.NumberFormat.Format, String.Empty)
        If .Custom = String.Empty AndAlso pStyle.NumberFormat.NumberFormatId >= 14 AndAlso pStyle.NumberFormat.NumberFormatId <= 22 Then .IsDateTimeFormat = True
        .HorizontalAlignment = FromXl(pStyle.Alignment.Horizontal)
        .VerticalAlignment = FromXl(pStyle.Alignment.Vertical)
        .IndentLevel = pStyle.Alignment.Indent
        .IsTextWrapped = pStyle.Alignment.WrapText
        .Pattern = FromXl(pStyle.Fill.PatternType)
        .ForegroundColor = Worksheet.ColorOf(pStyle.Fill.BackgroundColor, Color.Empty)
        SetBorder(.Borders(BorderType.TopBorder), pStyle.Border.TopBorder, pStyle.Border.TopBorderColor)
        SetBorder(.Borders(BorderType.BottomBorder), pStyle.Border.BottomBorder, pStyle.Border.BottomBorderColor)
        SetBorder(.Borders(BorderType.LeftBorder), pStyle.Border.LeftBorder, pStyle.Border.LeftBorderColor)
        SetBorder(.Borders(BorderType.RightBorder), pStyle.Border.RightBorder, pStyle.Border.RightBorderColor)
      End With
      Return lStyle
    End Function

    Private Shared Sub SetBorder(pBorder As Border, pStyle As XLBorderStyleValues, pColor As XLColor)
      pBorder.LineStyle = CType([Enum].Parse(GetType(CellBorderType), pStyle.ToString), CellBorderType)
      pBorder.Color = Worksheet.ColorOf(pColor, Color.Black)
    End Sub

    Friend Sub ApplyTo(pStyle As IXLStyle)
      pStyle.Font.FontName = Me.Font.Name
      pStyle.Font.FontSize = Me.Font.Size
      pStyle.Font.Bold = Me.Font.IsBold
      pStyle.Font.Italic = Me.Font.IsItalic
      pStyle.Font.Underline = If(Me.Font.Underline = FontUnderlineType.None, XLFontUnderlineValues.None, If(Me.Font.Underline = FontUnderlineType.Double, XLFontUnderlineValues.Double, XLFontUnderlineValues.Single))
      If Not Me.Font.Color.IsEmpty Then pStyle.Font.FontColor = XLColor.FromColor(Me.Font.Color)
      If Not String.IsNullOrEmpty(Me.Custom) AndAlso Me.Custom <> pStyle.NumberFormat.Format Then pStyle.NumberFormat.Format = Me.Custom
      pStyle.Alignment.Horizontal = ToXlHorizontal(Me.HorizontalAlignment)
      pStyle.Alignment.Vertical = ToXlVertical(Me.VerticalAlignment)
      pStyle.Alignment.Indent = Me.IndentLevel
      pStyle.Alignment.WrapText = Me.IsTextWrapped
      pStyle.Fill.PatternType = CType([Enum].Parse(GetType(XLFillPatternValues), ToXlPattern(Me.Pattern)), XLFillPatternValues)
      If Me.Pattern <> BackgroundType.None AndAlso Not Me.ForegroundColor.IsEmpty Then pStyle.Fill.BackgroundColor = XLColor.FromColor(Me.ForegroundColor)
      With Me.Borders(BorderType.TopBorder) : pStyle.Border.TopBorder = ToXl(.LineStyle) : pStyle.Border.TopBorderColor = XLColor.FromColor(.Color) : End With
      With Me.Borders(BorderType.BottomBorder) : pStyle.Border.BottomBorder = ToXl(.LineStyle) : pStyle.Border.BottomBorderColor = XLColor.FromColor(.Color) : End With
      With Me.Borders(BorderType.LeftBorder) : pStyle.Border.LeftBorder = ToXl(.LineStyle) : pStyle.Border.LeftBorderColor = XLColor.FromColor(.Color) : End With
      With Me.Borders(BorderType.RightBorder) : pStyle.Border.RightBorder = ToXl(.LineStyle) : pStyle.Border.RightBorderColor = XLColor.FromColor(.Color) : End With
    End Sub

    Private Shared Function ToXl(pType As CellBorderType) As XLBorderStyleValues
      Return CType([Enum].Parse(GetType(XLBorderStyleValues), pType.ToString), XLBorderStyleValues)
    End Function

    Private Shared Function FromXl(pValue As XLAlignmentHorizontalValues) As TextAlignmentType
      Select Case pValue
        Case XLAlignmentHorizontalValues.Center : Return TextAlignmentType.Center
        Case XLAlignmentHorizontalValues.CenterContinuous : Return TextAlignmentType.CenterAcross
        Case XLAlignmentHorizontalValues.Distributed : Return TextAlignmentType.Distributed
        Case XLAlignmentHorizontalValues.Fill : Return TextAlignmentType.Fill
        Case XLAlignmentHorizontalValues.Justify : Return TextAlignmentType.Justify
        Case XLAlignmentHorizontalValues.Left : Return TextAlignmentType.Left
        Case XLAlignmentHorizontalValues.Right : Return TextAlignmentType.Right
        Case Else : Return TextAlignmentType.General
      End Select
    End Function

    Private Shared Function FromXl(pValue As XLAlignmentVerticalValues) As TextAlignmentType
      Select Case pValue
        Case XLAlignmentVerticalValues.Center : Return TextAlignmentType.Center
        Case XLAlignmentVerticalValues.Distributed : Return TextAlignmentType.Distributed
        Case XLAlignmentVerticalValues.Justify : Return TextAlignmentType.Justify
        Case XLAlignmentVerticalValues.Top : Return TextAlignmentType.Top
        Case Else : Return TextAlignmentType.Bottom
      End Select
    End Function

    Private Shared Function ToXlHorizontal(pValue As TextAlignmentType) As XLAlignmentHorizontalValues
      Select Case pValue
        Case TextAlignmentType.Center : Return XLAlignmentHorizontalValues.Center
        Case TextAlignmentType.CenterAcross : Return XLAlignmentHorizontalValues.CenterContinuous
        Case TextAlignmentType.Distributed : Return XLAlignmentHorizontalValues.Distributed
        Case TextAlignmentType.Fill : Return XLAlignmentHorizontalValues.Fill
        Case TextAlignmentType.Justify : Return XLAlignmentHorizontalValues.Justify
        Case TextAlignmentType.Left : Return XLAlignmentHorizontalValues.Left
        Case TextAlignmentType.Right : Return XLAlignmentHorizontalValues.Right
        Case Else : Return XLAlignmentHorizontalValues.General
      End Select
    End Function

    Private Shared Function ToXlVertical(pValue As TextAlignmentType) As XLAlignmentVerticalValues
      Select Case pValue
        Case TextAlignmentType.Center : Return XLAlignmentVerticalValues.Center
        Case TextAlignmentType.Distributed : Return XLAlignmentVerticalValues.Distributed
        Case TextAlignmentType.Justify : Return XLAlignmentVerticalValues.Justify
        Case TextAlignmentType.Top : Return XLAlignmentVerticalValues.Top
        Case Else : Return XLAlignmentVerticalValues.Bottom
      End Select
    End Function

    Private Shared ReadOnly PatternNames As String(,) = {
      {"None", "None"}, {"Solid", "Solid"}, {"Gray50", "MediumGray"}, {"Gray75", "DarkGray"}, {"Gray25", "LightGray"},
      {"HorizontalStripe", "DarkHorizontal"}, {"VerticalStripe", "DarkVertical"}, {"ReverseDiagonalStripe", "DarkDown"}, {"DiagonalStripe", "DarkUp"},
      {"DiagonalCrosshatch", "DarkGrid"}, {"ThickDiagonalCrosshatch", "DarkTrellis"}, {"ThinHorizontalStripe", "LightHorizontal"}, {"ThinVerticalStripe", "LightVertical"},
      {"ThinReverseDiagonalStripe", "LightDown"}, {"ThinDiagonalStripe", "LightUp"}, {"ThinHorizontalCrosshatch", "LightGrid"}, {"ThinDiagonalCrosshatch", "LightTrellis"},
      {"Gray12", "Gray125"}, {"Gray6", "Gray0625"}}

    Private Shared Function ToXlPattern(pValue As BackgroundType) As String
      For lIndex As Integer = 0 To PatternNames.GetLength(0) - 1
        If PatternNames(lIndex, 0) = pValue.ToString Then Return PatternNames(lIndex, 1)
      Next
      Return "None"
    End Function

    Private Shared Function FromXl(pValue As XLFillPatternValues) As BackgroundType
      For lIndex As Integer = 0 To PatternNames.GetLength(0) - 1
        If PatternNames(lIndex, 1) = pValue.ToString Then Return CType([Enum].Parse(GetType(BackgroundType), PatternNames(lIndex, 0)), BackgroundType)
      Next
      Return BackgroundType.None
    End Function

  End Class

  Public Class Hyperlink
    Private ReadOnly Sheet As Worksheet
    Friend ReadOnly Xl As XLHyperlink
    Friend Sub New(pSheet As Worksheet, pHyperlink As XLHyperlink)
      Me.Sheet = pSheet
      Me.Xl = pHyperlink
    End Sub
    Public ReadOnly Property Area As CellArea
      Get
        Dim lCell As IXLCell = Me.Xl.Cell
        Dim lRange As IXLRange = lCell.MergedRange
        If lRange Is Nothing Then Return CellArea.CreateCellArea(lCell.Address.RowNumber - 1, lCell.Address.ColumnNumber - 1, lCell.Address.RowNumber - 1, lCell.Address.ColumnNumber - 1)
        Return CellArea.CreateCellArea(lRange.FirstRow.RowNumber - 1, lRange.FirstColumn.ColumnNumber - 1, lRange.LastRow.RowNumber - 1, lRange.LastColumn.ColumnNumber - 1)
      End Get
    End Property
    Public Property Address As String
      Get
        Return If(Me.Xl.IsExternal, Me.Xl.ExternalAddress?.OriginalString, Me.Xl.InternalAddress)
      End Get
      Set(value As String)
        Dim lCell As IXLCell = Me.Xl.Cell
        lCell.SetHyperlink(New XLHyperlink(value))
      End Set
    End Property
    ''' <summary>The text the link's cell shows.</summary>
    Public Property TextToDisplay As String
      Get
        Return Me.Xl.Cell.GetFormattedString
      End Get
      Set(value As String)
        Me.Xl.Cell.SetValue(value)
      End Set
    End Property
    Public Sub Delete()
      Me.Xl.Delete()
    End Sub
  End Class

  Public Class HyperlinkCollection
    Implements IEnumerable(Of Hyperlink)
    Private ReadOnly Sheet As Worksheet
    Friend Sub New(pSheet As Worksheet)
      Me.Sheet = pSheet
    End Sub
    Public Function Add(pRow As Integer, pColumn As Integer, pRowCount As Integer, pColumnCount As Integer, pAddress As String) As Integer
      Me.Sheet.Xl.Cell(pRow + 1, pColumn + 1).SetHyperlink(New XLHyperlink(pAddress))
      Return Me.Sheet.Xl.Hyperlinks.Count - 1
    End Function
    Public ReadOnly Property Count As Integer
      Get
        Return Me.Sheet.Xl.Hyperlinks.Count
      End Get
    End Property
    Public Function GetEnumerator() As IEnumerator(Of Hyperlink) Implements IEnumerable(Of Hyperlink).GetEnumerator
      Return Me.Sheet.Xl.Hyperlinks.Select(Function(h) New Hyperlink(Me.Sheet, h)).ToList.GetEnumerator
    End Function
    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

  Public Class HorizontalPageBreak
    Public ReadOnly Property Row As Integer
    Friend Sub New(pRow As Integer)
      Me.Row = pRow
    End Sub
  End Class

  Public Class HorizontalPageBreakCollection
    Implements IEnumerable(Of HorizontalPageBreak)
    Private ReadOnly Sheet As Worksheet
    Friend Sub New(pSheet As Worksheet)
      Me.Sheet = pSheet
    End Sub
    ''' <summary>Adds a break above the given zero-based row.</summary>
    Public Function Add(pRow As Integer) As Integer
      Me.Sheet.Xl.PageSetup.AddHorizontalPageBreak(pRow)
      Return Me.Sheet.Xl.PageSetup.RowBreaks.Count - 1
    End Function
    Public Function GetEnumerator() As IEnumerator(Of HorizontalPageBreak) Implements IEnumerable(Of HorizontalPageBreak).GetEnumerator
      Return Me.Sheet.Xl.PageSetup.RowBreaks.Select(Function(r) New HorizontalPageBreak(r)).ToList.GetEnumerator
    End Function
    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

  ''' <summary>Headers and footers; sections 0, 1, 2 are left, center and right.</summary>
  Public Class PageSetup
    Private ReadOnly Sheet As Worksheet
    Friend Sub New(pSheet As Worksheet)
      Me.Sheet = pSheet
    End Sub

    Private Function Item(pHeader As Boolean, pSection As Integer) As IXLHFItem
      Dim lHeaderFooter As IXLHeaderFooter = If(pHeader, Me.Sheet.Xl.PageSetup.Header, Me.Sheet.Xl.PageSetup.Footer)
      Select Case pSection
        Case 0 : Return lHeaderFooter.Left
        Case 1 : Return lHeaderFooter.Center
        Case Else : Return lHeaderFooter.Right
      End Select
    End Function

    Private Function GetText(pHeader As Boolean, pSection As Integer, pOccurrence As XLHFOccurrence) As String
      Return If(Me.Item(pHeader, pSection).GetText(pOccurrence), String.Empty)
    End Function

    Private Sub SetText(pHeader As Boolean, pSection As Integer, pOccurrence As XLHFOccurrence, pText As String)
      Dim lItem As IXLHFItem = Me.Item(pHeader, pSection)
      lItem.Clear(pOccurrence)
      If Not String.IsNullOrEmpty(pText) Then lItem.AddText(pText, pOccurrence)
      If pOccurrence <> XLHFOccurrence.AllPages Then
        Dim lHeaderFooter As IXLHeaderFooter = If(pHeader, Me.Sheet.Xl.PageSetup.Header, Me.Sheet.Xl.PageSetup.Footer)
        If pOccurrence = XLHFOccurrence.FirstPage Then Me.Sheet.Xl.PageSetup.DifferentFirstPageOnHF = True
        If pOccurrence = XLHFOccurrence.EvenPages Then Me.Sheet.Xl.PageSetup.DifferentOddEvenPagesOnHF = True
      End If
    End Sub

    Public Function GetHeader(pSection As Integer) As String
      Return Me.GetText(True, pSection, XLHFOccurrence.OddPages)
    End Function
    Public Sub SetHeader(pSection As Integer, pText As String)
      Me.SetText(True, pSection, XLHFOccurrence.OddPages, pText)
    End Sub
    Public Function GetFooter(pSection As Integer) As String
      Return Me.GetText(False, pSection, XLHFOccurrence.OddPages)
    End Function
    Public Sub SetFooter(pSection As Integer, pText As String)
      Me.SetText(False, pSection, XLHFOccurrence.OddPages, pText)
    End Sub
    Public Function GetFirstPageHeader(pSection As Integer) As String
      Return Me.GetText(True, pSection, XLHFOccurrence.FirstPage)
    End Function
    Public Sub SetFirstPageHeader(pSection As Integer, pText As String)
      Me.SetText(True, pSection, XLHFOccurrence.FirstPage, pText)
    End Sub
    Public Function GetFirstPageFooter(pSection As Integer) As String
      Return Me.GetText(False, pSection, XLHFOccurrence.FirstPage)
    End Function
    Public Sub SetFirstPageFooter(pSection As Integer, pText As String)
      Me.SetText(False, pSection, XLHFOccurrence.FirstPage, pText)
    End Sub
    Public Function GetEvenHeader(pSection As Integer) As String
      Return Me.GetText(True, pSection, XLHFOccurrence.EvenPages)
    End Function
    Public Sub SetEvenHeader(pSection As Integer, pText As String)
      Me.SetText(True, pSection, XLHFOccurrence.EvenPages, pText)
    End Sub
    Public Function GetEvenFooter(pSection As Integer) As String
      Return Me.GetText(False, pSection, XLHFOccurrence.EvenPages)
    End Function
    Public Sub SetEvenFooter(pSection As Integer, pText As String)
      Me.SetText(False, pSection, XLHFOccurrence.EvenPages, pText)
    End Sub

    ''' <summary>Header and footer pictures (the &amp;G code) are not written by ClosedXML: the picture is kept
    ''' with the sheet's pictures at its top left so it is not lost, and returned for its size to be set.</summary>
    Public Function SetPicture(pIsFirst As Boolean, pIsEven As Boolean, pIsHeader As Boolean, pSection As Integer, pData As Byte()) As Aspose.Cells.Drawing.Picture
      Using lStream As New MemoryStream(pData)
        Return Me.Sheet.Pictures(Me.Sheet.Pictures.Add(If(pIsHeader, 0, Math.Max(0, Me.Sheet.Cells.MaxRow + 1)), 0, lStream))
      End Using
    End Function
  End Class

End Namespace

Namespace Aspose.Internal
  ''' <summary>The library's licence stays absent: an empty licence leaves it unlicensed, any other licence
  ''' content cannot be checked by this replacement and is refused.</summary>
  Friend Class LicenseCheck
    Friend Shared Sub Apply(pStream As Stream)
      If pStream Is Nothing Then Throw New ArgumentNullException("stream")
      If pStream.CanSeek AndAlso pStream.Length - pStream.Position = 0 Then Return
      Throw New InvalidOperationException("The licence cannot be verified by this replacement of the document library; no licence is applied.")
    End Sub
  End Class
End Namespace
