' Stand-in for the paid spreadsheet library's drawing, chart, pivot and rendering namespaces
' (Aspose.Cells.Drawing, .Charts, .Pivot, .Rendering): only the members the server calls.
' Pictures are ClosedXML's; ClosedXML reads no charts, text boxes or pivot tables, so those
' collections stay empty for loaded workbooks. Rendering draws with Common/Layout.vb.
Imports System.Drawing
Imports System.IO
Imports ClosedXML.Excel
Imports ClosedXML.Excel.Drawings

Namespace Aspose.Cells.Drawing

  Public Enum ImageType
    Unknown
    Bmp
    Gif
    Jpeg
    Png
    Tiff
    Emf
    Wmf
    Svg
  End Enum

  Public Enum FillType
    None
    Automatic
    Solid
    Gradient
    Texture
    Pattern
  End Enum

  Public Class SolidFill
    Public Property Color As Color
  End Class

  Public Class FillFormat
    Public Property FillType As FillType
    Public ReadOnly Property SolidFill As New SolidFill
  End Class

  Public Class Shape
    Public Overridable Property Id As Integer
    Private _AlternativeText As String = String.Empty
    Public Overridable Property AlternativeText As String
      Get
        Return Me._AlternativeText
      End Get
      Set(value As String)
        Me._AlternativeText = value
      End Set
    End Property
    Public Overridable ReadOnly Property UpperLeftRow As Integer
    Public Overridable ReadOnly Property UpperLeftColumn As Integer
    Public Overridable ReadOnly Property LowerRightRow As Integer
    Public Overridable ReadOnly Property LowerRightColumn As Integer
    Public Overridable Property HtmlText As String = String.Empty
  End Class

  Public Class TextBox
    Inherits Shape
  End Class

  ''' <summary>A picture of a sheet, over ClosedXML's picture; its alternative text is held here.</summary>
  Public Class Picture
    Inherits Shape

    Friend Xl As IXLPicture
    Private ReadOnly Sheet As Worksheet

    Friend Sub New(pSheet As Worksheet, pPicture As IXLPicture)
      Me.Sheet = pSheet
      Me.Xl = pPicture
    End Sub

    Public Overrides Property Id As Integer
      Get
        Return Me.Xl.Id
      End Get
      Set(value As Integer)
      End Set
    End Property

    Public Overrides ReadOnly Property UpperLeftRow As Integer
      Get
        Return If(Me.Xl.TopLeftCell Is Nothing, 0, Me.Xl.TopLeftCell.Address.RowNumber - 1)
      End Get
    End Property

    Public Overrides ReadOnly Property UpperLeftColumn As Integer
      Get
        Return If(Me.Xl.TopLeftCell Is Nothing, 0, Me.Xl.TopLeftCell.Address.ColumnNumber - 1)
      End Get
    End Property

    Public Overrides ReadOnly Property LowerRightRow As Integer
      Get
        Return If(Me.Xl.BottomRightCell Is Nothing, Me.UpperLeftRow + Math.Max(0, CInt(Me.Height / 20) - 1), Me.Xl.BottomRightCell.Address.RowNumber - 1)
      End Get
    End Property

    Public Overrides ReadOnly Property LowerRightColumn As Integer
      Get
        Return If(Me.Xl.BottomRightCell Is Nothing, Me.UpperLeftColumn + Math.Max(0, CInt(Me.Width / 64) - 1), Me.Xl.BottomRightCell.Address.ColumnNumber - 1)
      End Get
    End Property

    Public Overrides Property AlternativeText As String
      Get
        Return Me.Sheet.Pictures.GetTag(Me.Xl)
      End Get
      Set(value As String)
        Me.Sheet.Pictures.SetTag(Me.Xl, value)
      End Set
    End Property

    Public ReadOnly Property ImageType As ImageType
      Get
        Select Case Me.Xl.Format
          Case XLPictureFormat.Bmp : Return ImageType.Bmp
          Case XLPictureFormat.Gif : Return ImageType.Gif
          Case XLPictureFormat.Jpeg : Return ImageType.Jpeg
          Case XLPictureFormat.Png : Return ImageType.Png
          Case XLPictureFormat.Tiff : Return ImageType.Tiff
          Case XLPictureFormat.Emf : Return ImageType.Emf
          Case XLPictureFormat.Wmf : Return ImageType.Wmf
          Case Else : Return ImageType.Unknown
        End Select
      End Get
    End Property

    ''' <summary>The image bytes; setting them replaces the picture at the same place, keeping its size.</summary>
    Public Property Data As Byte()
      Get
        Return Me.Xl.ImageStream.ToArray
      End Get
      Set(value As Byte())
        Dim lCell As IXLCell = Me.Xl.TopLeftCell
        Dim lWidth As Integer = Me.Xl.Width
        Dim lHeight As Integer = Me.Xl.Height
        Dim lTag As String = Me.AlternativeText
        Me.Sheet.Pictures.Forget(Me.Xl)
        Me.Xl.Delete()
        Using lStream As New MemoryStream(value)
          Me.Xl = Me.Sheet.Xl.AddPicture(lStream).MoveTo(lCell).WithSize(lWidth, lHeight)
        End Using
        Me.AlternativeText = lTag
      End Set
    End Property

    Public Property Width As Integer
      Get
        Return Me.Xl.Width
      End Get
      Set(value As Integer)
        Me.Xl.Width = Math.Max(1, value)
      End Set
    End Property

    Public Property Height As Integer
      Get
        Return Me.Xl.Height
      End Get
      Set(value As Integer)
        Me.Xl.Height = Math.Max(1, value)
      End Set
    End Property

    ''' <summary>Scale in percent of the image's own size.</summary>
    Public Property WidthScale As Integer
      Get
        Return CInt(100.0 * Me.Xl.Width / Math.Max(1, Me.Xl.OriginalWidth))
      End Get
      Set(value As Integer)
        Me.Xl.ScaleWidth(value / 100.0, True)
      End Set
    End Property

    Public Property HeightScale As Integer
      Get
        Return CInt(100.0 * Me.Xl.Height / Math.Max(1, Me.Xl.OriginalHeight))
      End Get
      Set(value As Integer)
        Me.Xl.ScaleHeight(value / 100.0, True)
      End Set
    End Property

    Public Property IsAspectRatioLocked As Boolean
    Public Property SourceFullName As String
  End Class

  Public Class PictureCollection
    Implements IEnumerable(Of Picture)

    Private ReadOnly Sheet As Worksheet
    Private ReadOnly Tags As New Dictionary(Of IXLPicture, String)
    Private ReadOnly Wrappers As New Dictionary(Of IXLPicture, Picture)

    Friend Sub New(pSheet As Worksheet)
      Me.Sheet = pSheet
    End Sub

    Friend Function GetTag(pPicture As IXLPicture) As String
      Dim lTag As String = Nothing
      Return If(Me.Tags.TryGetValue(pPicture, lTag), lTag, String.Empty)
    End Function

    Friend Sub SetTag(pPicture As IXLPicture, pTag As String)
      Me.Tags(pPicture) = If(pTag, String.Empty)
    End Sub

    Friend Sub Forget(pPicture As IXLPicture)
      Me.Tags.Remove(pPicture)
      Me.Wrappers.Remove(pPicture)
    End Sub

    ''' <summary>Takes the tags of a copied sheet's pictures, matched by position in the list.</summary>
    Friend Sub CopyTagsFrom(pSource As PictureCollection)
      Dim lSource As List(Of Picture) = pSource.ToList
      Dim lTarget As List(Of Picture) = Me.ToList
      For lIndex As Integer = 0 To Math.Min(lSource.Count, lTarget.Count) - 1
        lTarget(lIndex).AlternativeText = lSource(lIndex).AlternativeText
      Next
    End Sub

    ''' <summary>Moves pictures at or below a row when rows are inserted (positive) or deleted (negative).</summary>
    Friend Sub ShiftRows(pRow As Integer, pCount As Integer)
      For Each lPicture As Picture In Me.ToList
        If lPicture.UpperLeftRow >= pRow AndAlso lPicture.Xl.Placement <> XLPicturePlacement.FreeFloating Then
          Dim lRow As Integer = Math.Max(0, lPicture.UpperLeftRow + pCount)
          lPicture.Xl.MoveTo(Me.Sheet.Xl.Cell(lRow + 1, lPicture.UpperLeftColumn + 1))
        End If
      Next
    End Sub

    ''' <summary>Adds a picture at a cell and returns its index.</summary>
    Public Function Add(pRow As Integer, pColumn As Integer, pStream As Stream) As Integer
      Me.Sheet.Xl.AddPicture(pStream).MoveTo(Me.Sheet.Xl.Cell(pRow + 1, pColumn + 1))
      Return Me.Sheet.Xl.Pictures.Count - 1
    End Function

    Default Public ReadOnly Property Item(pIndex As Integer) As Picture
      Get
        Return Me.ToList(pIndex)
      End Get
    End Property

    Public ReadOnly Property Count As Integer
      Get
        Return Me.Sheet.Xl.Pictures.Count
      End Get
    End Property

    Friend Sub Remove(pPicture As Picture)
      Me.Forget(pPicture.Xl)
      pPicture.Xl.Delete()
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of Picture) Implements IEnumerable(Of Picture).GetEnumerator
      Dim lList As New List(Of Picture)
      For Each lPicture As IXLPicture In Me.Sheet.Xl.Pictures
        Dim lWrapper As Picture = Nothing
        If Not Me.Wrappers.TryGetValue(lPicture, lWrapper) Then
          lWrapper = New Picture(Me.Sheet, lPicture)
          Me.Wrappers(lPicture) = lWrapper
        End If
        lList.Add(lWrapper)
      Next
      Return lList.GetEnumerator
    End Function

    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

  ''' <summary>The drawing objects of a sheet: its pictures and charts.</summary>
  Public Class ShapeCollection
    Implements IEnumerable(Of Shape)

    Private ReadOnly Sheet As Worksheet

    Friend Sub New(pSheet As Worksheet)
      Me.Sheet = pSheet
    End Sub

    Public Sub DeleteShape(pShape As Shape)
      Me.Remove(pShape)
    End Sub

    Public Sub Remove(pShape As Shape)
      If TypeOf pShape Is Picture Then
        Me.Sheet.Pictures.Remove(DirectCast(pShape, Picture))
      Else
        Me.Sheet.Charts.RemoveByShape(pShape)
      End If
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of Shape) Implements IEnumerable(Of Shape).GetEnumerator
      Dim lShapes As New List(Of Shape)
      lShapes.AddRange(Me.Sheet.Pictures)
      lShapes.AddRange(Me.Sheet.Charts.Select(Function(c) CType(c.ChartObject, Shape)))
      Return lShapes.GetEnumerator
    End Function

    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

End Namespace

Namespace Aspose.Cells.Charts

  Public Enum ChartLineFormattingType
    Automatic
    Solid
    None
  End Enum

  Public Enum CategoryType
    AutomaticScale
    CategoryScale
    TimeScale
  End Enum

  Public Class Line
    Public Property FormattingType As ChartLineFormattingType
    Public Property Color As Color
  End Class

  Public Class Area
    Public ReadOnly Property FillFormat As New Aspose.Cells.Drawing.FillFormat
  End Class

  Public Class Title
    Public Property Text As String = String.Empty
  End Class

  Public Class Axis
    Public Property IsAutomaticMinValue As Boolean = True
    Public Property MinValue As Object
    Public Property IsAutomaticMaxValue As Boolean = True
    Public Property MaxValue As Object
    Public ReadOnly Property AxisLine As New Line
    Public Property CategoryType As CategoryType = CategoryType.AutomaticScale
  End Class

  Public Class Series
    Public Property Name As String = String.Empty
    Public Property Values As String = String.Empty
    Public ReadOnly Property SeriesLines As New Line
    Public ReadOnly Property Area As New Area
  End Class

  Public Class SeriesCollection
    Implements IEnumerable(Of Series)
    Private ReadOnly Items As New List(Of Series)
    Public Property CategoryData As String = String.Empty
    Public Property SecondCategoryData As String = String.Empty
    Public ReadOnly Property Count As Integer
      Get
        Return Me.Items.Count
      End Get
    End Property
    Default Public ReadOnly Property Item(pIndex As Integer) As Series
      Get
        Return Me.Items(pIndex)
      End Get
    End Property
    Public Function Add(pArea As String, pIsVertical As Boolean) As Integer
      Me.Items.Add(New Series With {.Values = pArea})
      Return Me.Items.Count - 1
    End Function
    Public Function GetEnumerator() As IEnumerator(Of Series) Implements IEnumerable(Of Series).GetEnumerator
      Return Me.Items.ToList.GetEnumerator
    End Function
    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

  Public Class ChartShape
    Inherits Aspose.Cells.Drawing.Shape
  End Class

  ''' <summary>A chart of a sheet. ClosedXML reads and writes no charts, so none is ever found in a
  ''' loaded workbook; the type stands so the server's chart code compiles and runs.</summary>
  Public Class Chart
    Public ReadOnly Property ChartObject As New ChartShape
    Public ReadOnly Property NSeries As New SeriesCollection
    Public Property Worksheet As Worksheet
    Public ReadOnly Property Title As New Title
    Public ReadOnly Property ValueAxis As New Axis
    Public ReadOnly Property SecondValueAxis As New Axis
    Public ReadOnly Property CategoryAxis As New Axis
  End Class

  Public Class ChartCollection
    Implements IEnumerable(Of Chart)
    Private ReadOnly Items As New List(Of Chart)
    Friend Sub RemoveByShape(pShape As Aspose.Cells.Drawing.Shape)
      Me.Items.RemoveAll(Function(c) c.ChartObject Is pShape)
    End Sub
    Public ReadOnly Property Count As Integer
      Get
        Return Me.Items.Count
      End Get
    End Property
    Public Function GetEnumerator() As IEnumerator(Of Chart) Implements IEnumerable(Of Chart).GetEnumerator
      Return Me.Items.ToList.GetEnumerator
    End Function
    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

End Namespace

Namespace Aspose.Cells.Pivot

  ''' <summary>A pivot table of a sheet. ClosedXML's pivot support is not wired here: none is found in a
  ''' loaded workbook.</summary>
  Public Class PivotTable
    Public Property DataSource As String() = New String() {}
    Public ReadOnly Property DataBodyRange As CellArea
    Public ReadOnly Property TableRange1 As CellArea
    Public ReadOnly Property TableRange2 As CellArea
    Public Function GetSourceDataConnections() As Object()
      Return Nothing
    End Function
    Public Sub RefreshData()
    End Sub
    Public Sub CalculateData()
    End Sub
  End Class

  Public Class PivotTableCollection
    Implements IEnumerable(Of PivotTable)
    Private ReadOnly Items As New List(Of PivotTable)
    Public Function GetEnumerator() As IEnumerator(Of PivotTable) Implements IEnumerable(Of PivotTable).GetEnumerator
      Return Me.Items.ToList.GetEnumerator
    End Function
    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

End Namespace

Namespace Aspose.Cells.Rendering

  Public Enum PdfCompressionCore
    None
    Rle
    Lzw
    Flate
  End Enum

  Public Enum PdfCompliance
    None
    PdfA1b
  End Enum

  Public Enum PdfOptimizationType
    Standard
    MinimumSize
  End Enum

  Public Class ImageOrPrintOptions
    Public Property VerticalResolution As Integer = 96
    Public Property HorizontalResolution As Integer = 96
    Public Property AllColumnsInOnePagePerSheet As Boolean
    Public Property OnlyArea As Boolean
    Public Property OnePagePerSheet As Boolean
    Public Property PrintWithStatusDialog As Boolean
    Public Property CustomQueryPageSettingsEventHandler As System.Drawing.Printing.QueryPageSettingsEventHandler
    Public Property PageIndex As Integer
    Public Property PageCount As Integer = Integer.MaxValue
    Public Property ImageType As Aspose.Cells.Drawing.ImageType = Aspose.Cells.Drawing.ImageType.Png
  End Class

  ''' <summary>Draws one sheet as images, one per page (one page with OnePagePerSheet).</summary>
  Public Class SheetRender
    Implements IDisposable

    Private ReadOnly Sheet As Worksheet
    Private ReadOnly Options As ImageOrPrintOptions

    Public Sub New(pSheet As Worksheet, pOptions As ImageOrPrintOptions)
      Me.Sheet = pSheet
      Me.Options = pOptions
    End Sub

    Public Function ToImage(pPageIndex As Integer) As Image
      Dim lPages As List(Of Aspose.Internal.LayoutPage) = Me.Sheet.Layout(True)
      Return Aspose.Internal.LayoutWriter.ToImage(lPages(Math.Min(pPageIndex, lPages.Count - 1)), Me.Options.HorizontalResolution)
    End Function

    Public Sub ToImage(pPageIndex As Integer, pStream As Stream)
      Using lImage As Image = Me.ToImage(pPageIndex)
        lImage.Save(pStream, FormatOf(Me.Options.ImageType))
      End Using
    End Sub

    Friend Shared Function FormatOf(pType As Aspose.Cells.Drawing.ImageType) As Imaging.ImageFormat
      Select Case pType
        Case Aspose.Cells.Drawing.ImageType.Bmp : Return Imaging.ImageFormat.Bmp
        Case Aspose.Cells.Drawing.ImageType.Jpeg : Return Imaging.ImageFormat.Jpeg
        Case Aspose.Cells.Drawing.ImageType.Gif : Return Imaging.ImageFormat.Gif
        Case Else : Return Imaging.ImageFormat.Png
      End Select
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

  ''' <summary>Prints a workbook's visible sheets, page by page, through System.Drawing.Printing.</summary>
  Public Class WorkbookRender
    Private ReadOnly Workbook As Workbook
    Private ReadOnly Options As ImageOrPrintOptions
    Private ReadOnly Pages As New List(Of Aspose.Internal.LayoutPage)

    Public Sub New(pWorkbook As Workbook, pOptions As ImageOrPrintOptions)
      Me.Workbook = pWorkbook
      Me.Options = pOptions
      For Each lSheet As Worksheet In pWorkbook.Worksheets
        If lSheet.VisibilityType = VisibilityType.Visible Then Me.Pages.AddRange(lSheet.Layout(False))
      Next
    End Sub

    Public ReadOnly Property PageCount As Integer
      Get
        Return Me.Pages.Count
      End Get
    End Property

    Public Sub ToPrinter(pPrinterName As String)
      Dim lFirst As Integer = Math.Max(0, Me.Options.PageIndex)
      Dim lLast As Integer = Math.Min(Me.Pages.Count - 1, CInt(Math.Min(Integer.MaxValue, CLng(lFirst) + Me.Options.PageCount - 1)))
      Aspose.Internal.PagePrinter.Print(pPrinterName, Me.Pages.Skip(lFirst).Take(lLast - lFirst + 1).Select(Function(p) CType(Aspose.Internal.LayoutWriter.ToImage(p, 150), Image)).ToList, Nothing, Me.Options.CustomQueryPageSettingsEventHandler)
    End Sub
  End Class

End Namespace

Namespace Aspose.Internal
  ''' <summary>Sends page images to a printer with System.Drawing.Printing.</summary>
  Friend Class PagePrinter
    Friend Shared Sub Print(pPrinterName As String, pPages As List(Of Image), pPaperSourceName As String, pQueryHandler As System.Drawing.Printing.QueryPageSettingsEventHandler)
      Dim lIndex As Integer = 0
      Using lDocument As New System.Drawing.Printing.PrintDocument
        lDocument.PrinterSettings.PrinterName = pPrinterName
        lDocument.PrintController = New System.Drawing.Printing.StandardPrintController
        If pQueryHandler IsNot Nothing Then AddHandler lDocument.QueryPageSettings, pQueryHandler
        If Not String.IsNullOrEmpty(pPaperSourceName) Then
          For Each lSource As System.Drawing.Printing.PaperSource In lDocument.PrinterSettings.PaperSources
            If lSource.SourceName = pPaperSourceName Then lDocument.DefaultPageSettings.PaperSource = lSource
          Next
        End If
        AddHandler lDocument.PrintPage, Sub(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)
                                          If pPages.Count > 0 Then e.Graphics.DrawImage(pPages(lIndex), e.MarginBounds)
                                          lIndex += 1
                                          e.HasMorePages = lIndex < pPages.Count
                                        End Sub
        lDocument.Print()
      End Using
    End Sub
  End Class
End Namespace
