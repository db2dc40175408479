' Stand-in for the paid word-processing library (namespace Aspose.Words): the document, its builder,
' formats and enums the server calls. The .docx is held and edited with DocumentFormat.OpenXml;
' PDF, HTML and image output are drawn by the plain layout in Common/Layout.vb.
Imports System.Drawing
Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

Namespace Aspose.Words

  Public Class License
    Public Sub SetLicense(pStream As Stream)
      Aspose.Internal.LicenseCheck.Apply(pStream)
    End Sub
  End Class

  Public Enum SaveFormat
    Docx
    Pdf
    Html
    Png
    Bmp
    Jpeg
  End Enum

  Public Enum Orientation
    Portrait
    Landscape
  End Enum

  Public Enum ParagraphAlignment
    Left
    Center
    Right
    Justify
  End Enum

  Public Enum LineStyle
    None
    [Single]
    Thick
    [Double]
    Hairline
    Dot
    DashLargeGap
    DotDash
    DotDotDash
    Triple
    DashSmallGap
  End Enum

  Public Enum TextureIndex
    TextureNone
    TextureSolid
    TextureHorizontal
    TextureVertical
    TextureDiagonalUp
    TextureDiagonalDown
  End Enum

  Public Enum Underline
    None
    [Single]
    [Double]
  End Enum

  Public Enum StyleIdentifier
    Normal
    Hyperlink
  End Enum

  Public Enum LineSpacingRule
    AtLeast
    Exactly
    Multiple
  End Enum

  Public Enum ImportFormatMode
    UseDestinationStyles
    KeepSourceFormatting
  End Enum

  Public Enum HeightRule
    AtLeast
    Exactly
    Auto
  End Enum

  Public Enum BorderType
    Bottom
    Left
    Right
    Top
  End Enum

  Public Enum SectionStart
    Continuous
    NewColumn
    NewPage
    EvenPage
    OddPage
  End Enum

  Public Class ConvertUtil
    Public Shared Function MillimeterToPoint(pMillimeters As Double) As Double
      Return pMillimeters * 72.0 / 25.4
    End Function
    Public Shared Function PixelToPoint(pPixels As Double) As Double
      Return pPixels * 72.0 / 96.0
    End Function
    Public Shared Function PointToPixel(pPoints As Double) As Double
      Return pPoints * 96.0 / 72.0
    End Function
  End Class

  Public Class BuiltInDocumentProperties
    Private ReadOnly Doc As Document
    Friend Sub New(pDocument As Document)
      Me.Doc = pDocument
    End Sub
    Public Property Author As String
      Get
        Return If(Me.Doc.Package.PackageProperties.Creator, String.Empty)
      End Get
      Set(value As String)
        Me.Doc.Package.PackageProperties.Creator = value
      End Set
    End Property
  End Class

  ''' <summary>Page size, margins and orientation of the body's section properties, in points.</summary>
  Public Class PageSetup
    Private ReadOnly Doc As Document
    Friend Sub New(pDocument As Document)
      Me.Doc = pDocument
    End Sub
    Private Function SectionProperties() As W.SectionProperties
      Dim lBody As W.Body = Me.Doc.MainDocument.Body
      Dim lProperties As W.SectionProperties = lBody.Elements(Of W.SectionProperties).LastOrDefault
      If lProperties Is Nothing Then lProperties = lBody.AppendChild(New W.SectionProperties)
      Return lProperties
    End Function
    Private Function Size() As W.PageSize
      Dim lProperties As W.SectionProperties = Me.SectionProperties
      Dim lSize As W.PageSize = lProperties.GetFirstChild(Of W.PageSize)
      If lSize Is Nothing Then lSize = lProperties.AppendChild(New W.PageSize With {.Width = 11906UI, .Height = 16838UI})
      Return lSize
    End Function
    Private Function Margins() As W.PageMargin
      Dim lProperties As W.SectionProperties = Me.SectionProperties
      Dim lMargin As W.PageMargin = lProperties.GetFirstChild(Of W.PageMargin)
      If lMargin Is Nothing Then lMargin = lProperties.AppendChild(New W.PageMargin With {.Top = 1417, .Bottom = 1134, .Left = 1134UI, .Right = 1134UI, .Header = 708UI, .Footer = 708UI, .Gutter = 0UI})
      Return lMargin
    End Function
    Public Property PageWidth As Double
      Get
        Return If(Me.Size.Width?.Value, 11906UI) / 20.0
      End Get
      Set(value As Double)
        Me.Size.Width = CUInt(System.Math.Round(value * 20))
      End Set
    End Property
    Public Property PageHeight As Double
      Get
        Return If(Me.Size.Height?.Value, 16838UI) / 20.0
      End Get
      Set(value As Double)
        Me.Size.Height = CUInt(System.Math.Round(value * 20))
      End Set
    End Property
    ''' <summary>Setting the orientation swaps width and height where they do not fit it.</summary>
    Public Property Orientation As Orientation
      Get
        Return If(Me.Size.Orient IsNot Nothing AndAlso Me.Size.Orient.Value = W.PageOrientationValues.Landscape, Orientation.Landscape, Orientation.Portrait)
      End Get
      Set(value As Orientation)
        Dim lWidth As Double = Me.PageWidth
        Dim lHeight As Double = Me.PageHeight
        If (value = Orientation.Landscape AndAlso lWidth < lHeight) OrElse (value = Orientation.Portrait AndAlso lWidth > lHeight) Then
          Me.PageWidth = lHeight
          Me.PageHeight = lWidth
        End If
        Me.Size.Orient = If(value = Orientation.Landscape, W.PageOrientationValues.Landscape, W.PageOrientationValues.Portrait)
      End Set
    End Property
    Public Property TopMargin As Double
      Get
        Return If(Me.Margins.Top?.Value, 1417) / 20.0
      End Get
      Set(value As Double)
        Me.Margins.Top = CInt(System.Math.Round(value * 20))
      End Set
    End Property
    Public Property BottomMargin As Double
      Get
        Return If(Me.Margins.Bottom?.Value, 1134) / 20.0
      End Get
      Set(value As Double)
        Me.Margins.Bottom = CInt(System.Math.Round(value * 20))
      End Set
    End Property
    Public Property LeftMargin As Double
      Get
        Return If(Me.Margins.Left?.Value, 1134UI) / 20.0
      End Get
      Set(value As Double)
        Me.Margins.Left = CUInt(System.Math.Round(value * 20))
      End Set
    End Property
    Public Property RightMargin As Double
      Get
        Return If(Me.Margins.Right?.Value, 1134UI) / 20.0
      End Get
      Set(value As Double)
        Me.Margins.Right = CUInt(System.Math.Round(value * 20))
      End Set
    End Property
    ''' <summary>The printer tray of the first page (a paper source's raw kind).</summary>
    Public Property FirstPageTray As Integer
      Get
        Dim lSource As W.PaperSource = Me.SectionProperties.GetFirstChild(Of W.PaperSource)
        Return If(lSource?.First?.Value, 0)
      End Get
      Set(value As Integer)
        Dim lSource As W.PaperSource = Me.SectionProperties.GetFirstChild(Of W.PaperSource)
        If lSource Is Nothing Then lSource = Me.SectionProperties.AppendChild(New W.PaperSource)
        lSource.First = CUShort(System.Math.Max(0, System.Math.Min(65535, value)))
      End Set
    End Property
    Public Property OtherPagesTray As Integer
      Get
        Dim lSource As W.PaperSource = Me.SectionProperties.GetFirstChild(Of W.PaperSource)
        Return If(lSource?.Other?.Value, 0)
      End Get
      Set(value As Integer)
        Dim lSource As W.PaperSource = Me.SectionProperties.GetFirstChild(Of W.PaperSource)
        If lSource Is Nothing Then lSource = Me.SectionProperties.AppendChild(New W.PaperSource)
        lSource.Other = CUShort(System.Math.Max(0, System.Math.Min(65535, value)))
      End Set
    End Property
    Public ReadOnly Property SectionStart As SectionStart
      Get
        Return SectionStart.NewPage
      End Get
    End Property
  End Class

  Public Class Document
    Inherits CompositeNode
    Implements IDisposable

    Private ReadOnly Stream As MemoryStream
    Friend ReadOnly Package As WordprocessingDocument
    Private ReadOnly Wrappers As New Dictionary(Of OpenXmlElement, Node)(New ReferenceComparer)
    Private _FirstSection As Section
    Private _BuiltInDocumentProperties As BuiltInDocumentProperties
    Public ReadOnly Property BuiltInDocumentProperties As BuiltInDocumentProperties
      Get
        Return Me._BuiltInDocumentProperties
      End Get
    End Property

    Private Class ReferenceComparer
      Implements IEqualityComparer(Of OpenXmlElement)
      Public Overloads Function Equals(x As OpenXmlElement, y As OpenXmlElement) As Boolean Implements IEqualityComparer(Of OpenXmlElement).Equals
        Return x Is y
      End Function
      Public Overloads Function GetHashCode(obj As OpenXmlElement) As Integer Implements IEqualityComparer(Of OpenXmlElement).GetHashCode
        Return Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj)
      End Function
    End Class

    ''' <summary>A new document with one empty paragraph on an A4 page.</summary>
    Public Sub New()
      Me.Stream = New MemoryStream
      Me.Package = WordprocessingDocument.Create(Me.Stream, WordprocessingDocumentType.Document)
      Dim lMain As MainDocumentPart = Me.Package.AddMainDocumentPart()
      lMain.Document = New W.Document(New W.Body(New W.Paragraph, New W.SectionProperties(New W.PageSize With {.Width = 11906UI, .Height = 16838UI}, New W.PageMargin With {.Top = 1417, .Bottom = 1134, .Left = 1134UI, .Right = 1134UI, .Header = 708UI, .Footer = 708UI, .Gutter = 0UI})))
      Me.Initialize()
    End Sub

    Public Sub New(pFilePath As String)
      Me.New(New MemoryStream(File.ReadAllBytes(pFilePath)), True)
    End Sub

    Public Sub New(pStream As Stream)
      Me.New(CopyOf(pStream), True)
    End Sub

    Private Sub New(pStream As MemoryStream, pLoad As Boolean)
      Me.Stream = pStream
      Me.Package = WordprocessingDocument.Open(Me.Stream, True)
      If Me.Package.DocumentType <> WordprocessingDocumentType.Document Then Me.Package.ChangeDocumentType(WordprocessingDocumentType.Document)
      Me.Initialize()
      Aspose.Words.Fields.FieldBuilder.NormalizeHyperlinks(Me)
    End Sub

    Private Shared Function CopyOf(pStream As Stream) As MemoryStream
      Dim lCopy As New MemoryStream
      pStream.CopyTo(lCopy)
      lCopy.Position = 0
      Return lCopy
    End Function

    Private Sub Initialize()
      Me.Doc = Me
      Me.El = Me.MainDocument
      If Me.MainDocument.Body Is Nothing Then Me.MainDocument.AppendChild(New W.Body)
      Me._FirstSection = New Section(Me, Me.MainDocument.Body)
      Me._BuiltInDocumentProperties = New BuiltInDocumentProperties(Me)
    End Sub

    Friend ReadOnly Property MainDocument As W.Document
      Get
        Return Me.Package.MainDocumentPart.Document
      End Get
    End Property

    Friend Function Wrap(pElement As OpenXmlElement) As Node
      If TypeOf pElement Is W.Body Then Return Me.FirstSection.Body
      Dim lNode As Node = Nothing
      If Not Me.Wrappers.TryGetValue(pElement, lNode) Then
        lNode = Tree.MakeNode(Me, pElement)
        Me.Wrappers(pElement) = lNode
      End If
      Return lNode
    End Function

    Friend Sub Register(pNode As Node)
      Me.Wrappers(pNode.El) = pNode
    End Sub

    Public Overrides ReadOnly Property NodeType As NodeType
      Get
        Return NodeType.Document
      End Get
    End Property

    Public Overrides ReadOnly Property ParentNode As CompositeNode
      Get
        Return Nothing
      End Get
    End Property

    Friend Overrides Function ChildList() As List(Of Node)
      Return New List(Of Node) From {Me._FirstSection}
    End Function

    Public ReadOnly Property FirstSection As Section
      Get
        Return Me._FirstSection
      End Get
    End Property

    Public ReadOnly Property Sections As SectionCollection
      Get
        Return New SectionCollection(Me)
      End Get
    End Property

    ''' <summary>Field results are kept as they are: this replacement computes no fields.</summary>
    Public Sub UpdateFields()
    End Sub

    Public Sub UpdatePageLayout()
    End Sub

    Public ReadOnly Property PageCount As Integer
      Get
        Return Me.ToLayout().PageCount
      End Get
    End Property

    ''' <summary>Merges neighbouring text runs with the same format, so text split by editing is whole again.</summary>
    Public Sub JoinRunsWithSameFormatting()
      For Each lProof As OpenXmlElement In Me.MainDocument.Descendants(Of W.ProofError).ToList
        lProof.Remove()
      Next
      For Each lParagraph As W.Paragraph In Me.MainDocument.Descendants(Of W.Paragraph).ToList
        For Each lParent As OpenXmlElement In New OpenXmlElement() {lParagraph}.Concat(lParagraph.Descendants.Where(Function(e) TypeOf e Is W.Hyperlink OrElse TypeOf e Is W.SdtContentRun)).ToList
          Dim lPrevious As W.Run = Nothing
          For Each lChild As OpenXmlElement In lParent.ChildElements.ToList
            Dim lRun As W.Run = TryCast(lChild, W.Run)
            If lRun IsNot Nothing AndAlso IsPlainTextRun(lRun) Then
              If lPrevious IsNot Nothing AndAlso If(lPrevious.RunProperties?.OuterXml, String.Empty) = If(lRun.RunProperties?.OuterXml, String.Empty) Then
                Tree.SetRunText(lPrevious, Tree.RunText(lPrevious) & Tree.RunText(lRun))
                Me.Wrappers.Remove(lRun)
                lRun.Remove()
              Else
                lPrevious = lRun
              End If
            Else
              lPrevious = Nothing
            End If
          Next
        Next
      Next
    End Sub

    Private Shared Function IsPlainTextRun(pRun As W.Run) As Boolean
      Return pRun.ChildElements.All(Function(e) TypeOf e Is W.RunProperties OrElse TypeOf e Is W.Text OrElse TypeOf e Is W.TabChar OrElse TypeOf e Is W.Break) AndAlso pRun.Elements(Of W.Text).Any
    End Function

    ''' <summary>Appends the other document's body, taking over the pictures, charts and links it refers to.</summary>
    Public Sub AppendDocument(pSource As Document, pMode As ImportFormatMode)
      Dim lBody As W.Body = Me.MainDocument.Body
      Dim lAnchor As OpenXmlElement = Tree.AppendAnchor(lBody)
      For Each lElement As OpenXmlElement In pSource.MainDocument.Body.ChildElements
        If TypeOf lElement Is W.SectionProperties Then Continue For
        Dim lCopy As OpenXmlElement = lElement.CloneNode(True)
        Me.ImportRelationships(pSource, lCopy)
        If lAnchor Is Nothing Then lBody.AppendChild(lCopy) Else lAnchor.InsertBeforeSelf(lCopy)
        ' Drawing ids must stay unique in the document.
        For Each lProperties As DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties In lCopy.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties).ToList
          lProperties.Id = CUInt(Me.MainDocument.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties).Max(Function(d) CLng(If(d.Id?.Value, 0UI))) + 1)
        Next
      Next
    End Sub

    Friend Sub ImportRelationships(pSource As Document, pElement As OpenXmlElement)
      If pSource Is Me Then Return
      Dim lSourceMain As MainDocumentPart = pSource.Package.MainDocumentPart
      Dim lMain As MainDocumentPart = Me.Package.MainDocumentPart
      Dim lMap As New Dictionary(Of String, String)
      For Each lElement As OpenXmlElement In New OpenXmlElement() {pElement}.Concat(pElement.Descendants)
        For Each lAttribute As OpenXmlAttribute In lElement.GetAttributes.ToList
          If lAttribute.NamespaceUri <> "http://schemas.openxmlformats.org/officeDocument/2006/relationships" Then Continue For
          Dim lOldId As String = lAttribute.Value
          Dim lNewId As String = Nothing
          If Not lMap.TryGetValue(lOldId, lNewId) Then
            Dim lPart As OpenXmlPart = Nothing
            Try
              lPart = lSourceMain.GetPartById(lOldId)
            Catch ex As Exception
            End Try
            If lPart IsNot Nothing Then
              Dim lNewPart As OpenXmlPart = lMain.AddPart(lPart)
              lNewId = lMain.GetIdOfPart(lNewPart)
            Else
              Dim lLink As HyperlinkRelationship = lSourceMain.HyperlinkRelationships.FirstOrDefault(Function(h) h.Id = lOldId)
              If lLink IsNot Nothing Then lNewId = lMain.AddHyperlinkRelationship(lLink.Uri, lLink.IsExternal).Id
            End If
            lMap(lOldId) = lNewId
          End If
          If lNewId IsNot Nothing Then lElement.SetAttribute(New OpenXmlAttribute(lAttribute.Prefix, lAttribute.LocalName, lAttribute.NamespaceUri, lNewId))
        Next
      Next
    End Sub

    Public Sub Save(pStream As Stream, pFormat As SaveFormat)
      Select Case pFormat
        Case SaveFormat.Docx
          Me.Package.MainDocumentPart.Document.Save()
          Using lClone As OpenXmlPackage = Me.Package.Clone(pStream)
          End Using
        Case SaveFormat.Pdf
          Me.Save(pStream, New Aspose.Words.Saving.PdfSaveOptions)
        Case SaveFormat.Html
          Me.Save(pStream, New Aspose.Words.Saving.HtmlSaveOptions)
        Case Else
          Me.Save(pStream, New Aspose.Words.Saving.ImageSaveOptions(pFormat))
      End Select
    End Sub

    Public Sub Save(pStream As Stream, pOptions As Aspose.Words.Saving.PdfSaveOptions)
      Dim lBytes As Byte() = Me.ToLayout().ToPdf
      pStream.Write(lBytes, 0, lBytes.Length)
    End Sub

    Public Sub Save(pStream As Stream, pOptions As Aspose.Words.Saving.HtmlSaveOptions)
      Dim lHtml As New System.Text.StringBuilder("<!DOCTYPE html><html><head><meta charset=""utf-8""><title></title></head><body>")
      For Each lBlock As Aspose.Internal.LayoutBlock In Me.ToLayout().Blocks
        If TypeOf lBlock Is Aspose.Internal.LayoutParagraph Then
          With CType(lBlock, Aspose.Internal.LayoutParagraph)
            lHtml.Append("<p style=""font-size:").Append(.FontSize.ToString(Globalization.CultureInfo.InvariantCulture)).Append("pt;").Append(If(.Bold, "font-weight:bold;", "")).Append(""">").Append(Net.WebUtility.HtmlEncode(.Text).Replace(vbLf, "<br>")).Append("</p>")
          End With
        ElseIf TypeOf lBlock Is Aspose.Internal.LayoutTable Then
          lHtml.Append("<table border=""1"" style=""border-collapse:collapse"">")
          For Each lRow In CType(lBlock, Aspose.Internal.LayoutTable).Rows
            lHtml.Append("<tr>")
            For Each lCell In lRow
              lHtml.Append("<td>").Append(Net.WebUtility.HtmlEncode(lCell.Text))
              If lCell.Image IsNot Nothing Then lHtml.Append("<img src=""data:image/png;base64,").Append(Convert.ToBase64String(Aspose.Internal.LayoutWriter.PngOf(lCell.Image))).Append(""">")
              lHtml.Append("</td>")
            Next
            lHtml.Append("</tr>")
          Next
          lHtml.Append("</table>")
        ElseIf TypeOf lBlock Is Aspose.Internal.LayoutPicture Then
          lHtml.Append("<p><img src=""data:image/png;base64,").Append(Convert.ToBase64String(Aspose.Internal.LayoutWriter.PngOf(CType(lBlock, Aspose.Internal.LayoutPicture).Data))).Append("""></p>")
        End If
      Next
      lHtml.Append("</body></html>")
      Dim lBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(lHtml.ToString)
      pStream.Write(lBytes, 0, lBytes.Length)
    End Sub

    Public Sub Save(pStream As Stream, pOptions As Aspose.Words.Saving.ImageSaveOptions)
      Using lImage As Bitmap = Me.ToLayout().ToImage(If(pOptions.PageSet Is Nothing, 0, pOptions.PageSet.PageIndex), pOptions.Resolution)
        Dim lFormat As Imaging.ImageFormat = Imaging.ImageFormat.Png
        If pOptions.SaveFormat = SaveFormat.Bmp Then lFormat = Imaging.ImageFormat.Bmp
        If pOptions.SaveFormat = SaveFormat.Jpeg Then lFormat = Imaging.ImageFormat.Jpeg
        lImage.Save(pStream, lFormat)
      End Using
    End Sub

    Public Sub Print(pSettings As System.Drawing.Printing.PrinterSettings)
      Dim lLayout As Aspose.Internal.LayoutDocument = Me.ToLayout()
      Dim lPages As List(Of Aspose.Internal.LayoutPage) = lLayout.Paginate
      Dim lFirst As Integer = 1
      Dim lLast As Integer = lPages.Count
      If pSettings.PrintRange = System.Drawing.Printing.PrintRange.SomePages Then lFirst = pSettings.FromPage : lLast = pSettings.ToPage
      Dim lImages As List(Of Image) = lPages.Skip(lFirst - 1).Take(System.Math.Max(0, lLast - lFirst + 1)).Select(Function(p) CType(Aspose.Internal.LayoutWriter.ToImage(p, 150), Image)).ToList
      Aspose.Internal.PagePrinter.Print(pSettings.PrinterName, lImages, Nothing, Nothing)
    End Sub

    ''' <summary>Lays the body out as paragraphs, tables and pictures on the section's page size.</summary>
    Friend Function ToLayout() As Aspose.Internal.LayoutDocument
      Dim lSetup As PageSetup = Me.FirstSection.PageSetup
      Dim lLayout As New Aspose.Internal.LayoutDocument With {.PageWidth = lSetup.PageWidth, .PageHeight = lSetup.PageHeight, .MarginTop = lSetup.TopMargin, .MarginBottom = lSetup.BottomMargin, .MarginLeft = lSetup.LeftMargin, .MarginRight = lSetup.RightMargin}
      For Each lElement As OpenXmlElement In Me.MainDocument.Body.ChildElements
        Me.AddLayout(lLayout, lElement)
      Next
      Return lLayout
    End Function

    Private Sub AddLayout(pLayout As Aspose.Internal.LayoutDocument, pElement As OpenXmlElement)
      If TypeOf pElement Is W.Paragraph Then
        Dim lParagraph As W.Paragraph = CType(pElement, W.Paragraph)
        For Each lBlip As DocumentFormat.OpenXml.Drawing.Blip In lParagraph.Descendants(Of DocumentFormat.OpenXml.Drawing.Blip)
          Dim lData As Byte() = Me.ImageBytes(lBlip.Embed?.Value)
          Dim lExtent As DocumentFormat.OpenXml.Drawing.Wordprocessing.Extent = lBlip.Ancestors(Of W.Drawing).FirstOrDefault?.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Extent).FirstOrDefault
          If lData IsNot Nothing Then pLayout.Blocks.Add(New Aspose.Internal.LayoutPicture With {.Data = lData, .Width = If(lExtent?.Cx?.Value, 914400L) / 12700.0, .Height = If(lExtent?.Cy?.Value, 914400L) / 12700.0})
        Next
        Dim lFirstRun As W.Run = lParagraph.Descendants(Of W.Run).FirstOrDefault
        Dim lSize As Double = 11
        If lFirstRun?.RunProperties?.FontSize?.Val IsNot Nothing Then lSize = Double.Parse(lFirstRun.RunProperties.FontSize.Val.Value, Globalization.CultureInfo.InvariantCulture) / 2
        Dim lStyle As String = If(lParagraph.ParagraphProperties?.ParagraphStyleId?.Val?.Value, String.Empty)
        If lStyle.StartsWith("Heading", StringComparison.OrdinalIgnoreCase) OrElse lStyle.StartsWith("berschrift", StringComparison.OrdinalIgnoreCase) Then lSize = System.Math.Max(lSize, 14)
        Dim lAlignment As StringAlignment = StringAlignment.Near
        Dim lJc As W.Justification = lParagraph.ParagraphProperties?.Justification
        If lJc IsNot Nothing AndAlso lJc.Val.Value = W.JustificationValues.Center Then lAlignment = StringAlignment.Center
        If lJc IsNot Nothing AndAlso lJc.Val.Value = W.JustificationValues.Right Then lAlignment = StringAlignment.Far
        pLayout.Blocks.Add(New Aspose.Internal.LayoutParagraph With {.Text = Me.VisibleText(lParagraph), .FontSize = lSize, .Bold = lFirstRun?.RunProperties?.Bold IsNot Nothing OrElse lStyle.StartsWith("Heading", StringComparison.OrdinalIgnoreCase), .Alignment = lAlignment,
                           .PageBreakBefore = lParagraph.Descendants(Of W.Break).Any(Function(b) b.Type IsNot Nothing AndAlso b.Type.Value = W.BreakValues.Page)})
      ElseIf TypeOf pElement Is W.Table Then
        Dim lTable As New Aspose.Internal.LayoutTable
        For Each lRow As W.TableRow In pElement.Elements(Of W.TableRow)
          Dim lCells As New List(Of Aspose.Internal.LayoutTableCell)
          For Each lCell As W.TableCell In lRow.Elements(Of W.TableCell)
            Dim lFill As Color = Color.Empty
            Dim lShading As W.Shading = lCell.TableCellProperties?.Shading
            If lShading?.Fill?.Value IsNot Nothing AndAlso lShading.Fill.Value <> "auto" Then
              Try
                lFill = ColorTranslator.FromHtml("#" & lShading.Fill.Value)
              Catch ex As Exception
              End Try
            End If
            Dim lBlip As DocumentFormat.OpenXml.Drawing.Blip = lCell.Descendants(Of DocumentFormat.OpenXml.Drawing.Blip).FirstOrDefault
            lCells.Add(New Aspose.Internal.LayoutTableCell With {.Text = String.Join(vbLf, lCell.Elements(Of W.Paragraph).Select(Function(p) Me.VisibleText(p))), .Bold = lCell.Descendants(Of W.Bold).Any, .Fill = lFill, .Image = If(lBlip Is Nothing, Nothing, Me.ImageBytes(lBlip.Embed?.Value))})
          Next
          lTable.Rows.Add(lCells)
        Next
        If lTable.Rows.Count > 0 Then pLayout.Blocks.Add(lTable)
      ElseIf TypeOf pElement Is W.SdtBlock OrElse TypeOf pElement Is W.SdtContentBlock Then
        For Each lChild As OpenXmlElement In pElement.ChildElements
          Me.AddLayout(pLayout, lChild)
        Next
      End If
    End Sub

    ''' <summary>The text a reader sees: field results without field codes.</summary>
    Private Function VisibleText(pParagraph As W.Paragraph) As String
      Dim lText As New System.Text.StringBuilder
      Dim lDepth As Integer = 0
      Dim lInCode As New Stack(Of Boolean)
      For Each lRun As W.Run In pParagraph.Descendants(Of W.Run)
        Dim lChar As W.FieldChar = lRun.GetFirstChild(Of W.FieldChar)
        If lChar IsNot Nothing Then
          If lChar.FieldCharType.Value = W.FieldCharValues.Begin Then lInCode.Push(True)
          If lChar.FieldCharType.Value = W.FieldCharValues.Separate AndAlso lInCode.Count > 0 Then lInCode.Pop() : lInCode.Push(False)
          If lChar.FieldCharType.Value = W.FieldCharValues.End AndAlso lInCode.Count > 0 Then lInCode.Pop()
          Continue For
        End If
        If lInCode.Count > 0 AndAlso lInCode.Peek Then Continue For
        lText.Append(Tree.RunText(lRun).Replace(ChrW(11), vbLf))
      Next
      Return lText.ToString
    End Function

    Friend Function ImageBytes(pId As String) As Byte()
      If String.IsNullOrEmpty(pId) Then Return Nothing
      Try
        Dim lPart As OpenXmlPart = Me.Package.MainDocumentPart.GetPartById(pId)
        Using lStream As Stream = lPart.GetStream, lBuffer As New MemoryStream
          lStream.CopyTo(lBuffer)
          Return lBuffer.ToArray
        End Using
      Catch ex As Exception
        Return Nothing
      End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
      Me.Package.Dispose()
      Me.Stream.Dispose()
    End Sub

  End Class

  ''' <summary>Run format over a run properties element (a run's, a paragraph mark's or the builder's).</summary>
  Public Class Font
    Private ReadOnly Properties As Func(Of OpenXmlCompositeElement)

    Friend Sub New(pProperties As Func(Of OpenXmlCompositeElement))
      Me.Properties = pProperties
    End Sub

    Private Function [Get](Of T As OpenXmlElement)() As T
      Return Me.Properties().GetFirstChild(Of T)
    End Function

    Private Sub [Set](Of T As OpenXmlElement)(pValue As T)
      Dim lProperties As OpenXmlCompositeElement = Me.Properties()
      For Each lOld As T In lProperties.Elements(Of T).ToList
        lOld.Remove()
      Next
      If pValue IsNot Nothing Then lProperties.AppendChild(pValue)
    End Sub

    Public Property Name As String
      Get
        Return If(Me.Get(Of W.RunFonts)()?.Ascii?.Value, String.Empty)
      End Get
      Set(value As String)
        Me.Set(Of W.RunFonts)(New W.RunFonts With {.Ascii = value, .HighAnsi = value, .ComplexScript = value})
      End Set
    End Property

    Public Property Size As Double
      Get
        Dim lSize As W.FontSize = Me.Get(Of W.FontSize)()
        Return If(lSize Is Nothing, 11, Double.Parse(lSize.Val.Value, Globalization.CultureInfo.InvariantCulture) / 2)
      End Get
      Set(value As Double)
        Me.Set(Of W.FontSize)(New W.FontSize With {.Val = CInt(System.Math.Round(value * 2)).ToString(Globalization.CultureInfo.InvariantCulture)})
      End Set
    End Property

    Public Property Bold As Boolean
      Get
        Dim lBold As W.Bold = Me.Get(Of W.Bold)()
        Return lBold IsNot Nothing AndAlso (lBold.Val Is Nothing OrElse lBold.Val.Value)
      End Get
      Set(value As Boolean)
        Me.Set(Of W.Bold)(If(value, New W.Bold, Nothing))
      End Set
    End Property

    Public Property Italic As Boolean
      Get
        Dim lItalic As W.Italic = Me.Get(Of W.Italic)()
        Return lItalic IsNot Nothing AndAlso (lItalic.Val Is Nothing OrElse lItalic.Val.Value)
      End Get
      Set(value As Boolean)
        Me.Set(Of W.Italic)(If(value, New W.Italic, Nothing))
      End Set
    End Property

    Public Property Underline As Underline
      Get
        Dim lUnderline As W.Underline = Me.Get(Of W.Underline)()
        If lUnderline Is Nothing OrElse lUnderline.Val Is Nothing OrElse lUnderline.Val.Value = W.UnderlineValues.None Then Return Underline.None
        Return If(lUnderline.Val.Value = W.UnderlineValues.Double, Underline.Double, Underline.Single)
      End Get
      Set(value As Underline)
        Me.Set(Of W.Underline)(If(value = Underline.None, Nothing, New W.Underline With {.Val = If(value = Underline.Double, W.UnderlineValues.Double, W.UnderlineValues.Single)}))
      End Set
    End Property

    Public Property Color As Color
      Get
        Dim lColor As W.Color = Me.Get(Of W.Color)()
        If lColor?.Val?.Value Is Nothing OrElse lColor.Val.Value = "auto" Then Return Color.Empty
        Return ColorTranslator.FromHtml("#" & lColor.Val.Value)
      End Get
      Set(value As Color)
        Me.Set(Of W.Color)(If(value.IsEmpty, Nothing, New W.Color With {.Val = String.Format("{0:X2}{1:X2}{2:X2}", value.R, value.G, value.B)}))
      End Set
    End Property

    ''' <summary>Hyperlink style: the document's Hyperlink character style where it has one, else blue and underlined.</summary>
    Public Property StyleIdentifier As StyleIdentifier
      Get
        Return If(Me.Get(Of W.RunStyle)()?.Val?.Value = "Hyperlink", StyleIdentifier.Hyperlink, StyleIdentifier.Normal)
      End Get
      Set(value As StyleIdentifier)
        If value = StyleIdentifier.Hyperlink Then
          Me.Set(Of W.RunStyle)(New W.RunStyle With {.Val = "Hyperlink"})
          Me.Color = Color.FromArgb(5, 99, 193)
          Me.Underline = Underline.Single
        Else
          Me.Set(Of W.RunStyle)(Nothing)
        End If
      End Set
    End Property
  End Class

  ''' <summary>Paragraph format over a paragraph properties element; sizes in points.</summary>
  Public Class ParagraphFormat
    Private ReadOnly Properties As Func(Of W.ParagraphProperties)

    Friend Sub New(pProperties As Func(Of W.ParagraphProperties))
      Me.Properties = pProperties
    End Sub

    Public Property Alignment As ParagraphAlignment
      Get
        Dim lJc As W.Justification = Me.Properties().Justification
        If lJc Is Nothing Then Return ParagraphAlignment.Left
        If lJc.Val.Value = W.JustificationValues.Center Then Return ParagraphAlignment.Center
        If lJc.Val.Value = W.JustificationValues.Right Then Return ParagraphAlignment.Right
        If lJc.Val.Value = W.JustificationValues.Both Then Return ParagraphAlignment.Justify
        Return ParagraphAlignment.Left
      End Get
      Set(value As ParagraphAlignment)
        Dim lValue As W.JustificationValues = W.JustificationValues.Left
        If value = ParagraphAlignment.Center Then lValue = W.JustificationValues.Center
        If value = ParagraphAlignment.Right Then lValue = W.JustificationValues.Right
        If value = ParagraphAlignment.Justify Then lValue = W.JustificationValues.Both
        Me.Properties().Justification = New W.Justification With {.Val = lValue}
      End Set
    End Property

    Private Function Indentation() As W.Indentation
      If Me.Properties().Indentation Is Nothing Then Me.Properties().Indentation = New W.Indentation
      Return Me.Properties().Indentation
    End Function

    Private Function Spacing() As W.SpacingBetweenLines
      If Me.Properties().SpacingBetweenLines Is Nothing Then Me.Properties().SpacingBetweenLines = New W.SpacingBetweenLines
      Return Me.Properties().SpacingBetweenLines
    End Function

    Public Property LeftIndent As Double
      Get
        Return Twips(Me.Indentation.Left?.Value) / 20.0
      End Get
      Set(value As Double)
        Me.Indentation.Left = CInt(value * 20).ToString
      End Set
    End Property

    Public Property RightIndent As Double
      Get
        Return Twips(Me.Indentation.Right?.Value) / 20.0
      End Get
      Set(value As Double)
        Me.Indentation.Right = CInt(value * 20).ToString
      End Set
    End Property

    Public Property SpaceBefore As Double
      Get
        Return Twips(Me.Spacing.Before?.Value) / 20.0
      End Get
      Set(value As Double)
        Me.Spacing.Before = CInt(value * 20).ToString
      End Set
    End Property

    Public Property SpaceAfter As Double
      Get
        Return Twips(Me.Spacing.After?.Value) / 20.0
      End Get
      Set(value As Double)
        Me.Spacing.After = CInt(value * 20).ToString
      End Set
    End Property

    ''' <summary>Line spacing in points (for Multiple, 12 points are one line).</summary>
    Public Property LineSpacing As Double
      Get
        Return If(Me.Spacing.Line?.Value Is Nothing, 12, Twips(Me.Spacing.Line.Value) / 20.0)
      End Get
      Set(value As Double)
        Me.Spacing.Line = CInt(value * 20).ToString
      End Set
    End Property

    Public Property LineSpacingRule As LineSpacingRule
      Get
        Dim lRule As W.LineSpacingRuleValues? = Me.Spacing.LineRule?.Value
        If lRule.HasValue AndAlso lRule.Value = W.LineSpacingRuleValues.Exact Then Return LineSpacingRule.Exactly
        If lRule.HasValue AndAlso lRule.Value = W.LineSpacingRuleValues.AtLeast Then Return LineSpacingRule.AtLeast
        Return LineSpacingRule.Multiple
      End Get
      Set(value As LineSpacingRule)
        Me.Spacing.LineRule = If(value = LineSpacingRule.Exactly, W.LineSpacingRuleValues.Exact, If(value = LineSpacingRule.AtLeast, W.LineSpacingRuleValues.AtLeast, W.LineSpacingRuleValues.Auto))
      End Set
    End Property

    Private Shared Function Twips(pValue As String) As Double
      Dim lValue As Double
      Return If(Double.TryParse(pValue, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, lValue), lValue, 0)
    End Function
  End Class

  ''' <summary>Writes at a place in the document: text, tables, pictures, links and simple HTML.</summary>
  Public Class DocumentBuilder
    Private ReadOnly Doc As Document
    Private CurrentParagraph As W.Paragraph
    Private Before As OpenXmlElement
    Private CurrentTable As W.Table
    Private CurrentRow As W.TableRow
    Private ReadOnly FontProperties As New W.RunProperties
    Private ReadOnly ParagraphProperties As New W.ParagraphProperties
    Private ReadOnly CellProperties As New W.TableCellProperties
    Private ReadOnly RowProperties As New W.TableRowProperties
    Private ReadOnly TableStack As New Stack(Of Tuple(Of W.Table, W.TableRow, W.Paragraph))

    Public Sub New(pDocument As Document)
      Me.Doc = pDocument
      Me.MoveToDocumentEnd()
    End Sub

    Public ReadOnly Property Document As Document
      Get
        Return Me.Doc
      End Get
    End Property

    Public ReadOnly Property Font As Font
      Get
        Return New Font(Function() Me.FontProperties)
      End Get
    End Property

    ''' <summary>The format of the paragraph at the cursor.</summary>
    Public ReadOnly Property ParagraphFormat As ParagraphFormat
      Get
        Return New ParagraphFormat(Function() Tree.EnsurePPr(Me.CurrentParagraph))
      End Get
    End Property

    Public ReadOnly Property CellFormat As Aspose.Words.Tables.CellFormat
      Get
        Return New Aspose.Words.Tables.CellFormat(Function() Me.CellProperties)
      End Get
    End Property

    Public ReadOnly Property RowFormat As Aspose.Words.Tables.RowFormat
      Get
        Return New Aspose.Words.Tables.RowFormat(Function() Me.RowProperties)
      End Get
    End Property

    Public Sub MoveToDocumentEnd()
      Dim lBody As W.Body = Me.Doc.MainDocument.Body
      Dim lLast As W.Paragraph = TryCast(lBody.ChildElements.LastOrDefault(Function(e) Not TypeOf e Is W.SectionProperties), W.Paragraph)
      If lLast Is Nothing Then
        lLast = New W.Paragraph
        Dim lAnchor As OpenXmlElement = Tree.AppendAnchor(lBody)
        If lAnchor Is Nothing Then lBody.AppendChild(lLast) Else lAnchor.InsertBeforeSelf(lLast)
      End If
      Me.CurrentParagraph = lLast
      Me.Before = Nothing
    End Sub

    ''' <summary>Moves to a paragraph's end, or just before an inline node.</summary>
    Public Sub MoveTo(pNode As Node)
      If TypeOf pNode Is Paragraph Then
        Me.CurrentParagraph = CType(pNode.El, W.Paragraph)
        Me.Before = Nothing
      Else
        Me.CurrentParagraph = pNode.El.Ancestors(Of W.Paragraph).First
        Me.Before = pNode.El
      End If
    End Sub

    Private Sub Insert(pElement As OpenXmlElement)
      If Me.Before IsNot Nothing AndAlso Me.Before.Parent IsNot Nothing Then
        Me.Before.InsertBeforeSelf(pElement)
      Else
        Me.CurrentParagraph.AppendChild(pElement)
      End If
    End Sub

    Private Function NewRun(pText As String) As W.Run
      Dim lRun As New W.Run
      If Me.FontProperties.HasChildren Then lRun.RunProperties = CType(Me.FontProperties.CloneNode(True), W.RunProperties)
      Tree.SetRunText(lRun, pText)
      Return lRun
    End Function

    Public Sub Write(pText As String)
      Me.Insert(Me.NewRun(pText))
    End Sub

    Public Sub Writeln(pText As String)
      Me.Write(pText)
      Me.InsertParagraph()
    End Sub

    ''' <summary>Ends the paragraph at the cursor; what stood after the cursor moves to the new paragraph.</summary>
    Public Function InsertParagraph() As Paragraph
      Dim lNew As New W.Paragraph
      If Me.CurrentParagraph.ParagraphProperties IsNot Nothing Then lNew.ParagraphProperties = CType(Me.CurrentParagraph.ParagraphProperties.CloneNode(True), W.ParagraphProperties)
      If Me.Before IsNot Nothing AndAlso Me.Before.Parent IsNot Nothing Then
        Dim lTop As OpenXmlElement = Me.Before
        Do While lTop.Parent IsNot Me.CurrentParagraph
          lTop = lTop.Parent
        Loop
        Dim lMove As New List(Of OpenXmlElement)
        Dim lCurrent As OpenXmlElement = lTop
        Do While lCurrent IsNot Nothing
          lMove.Add(lCurrent)
          lCurrent = lCurrent.NextSibling
        Loop
        For Each lElement As OpenXmlElement In lMove
          lElement.Remove()
          lNew.AppendChild(lElement)
        Next
      End If
      Me.CurrentParagraph.InsertAfterSelf(lNew)
      Me.CurrentParagraph = lNew
      Return CType(Me.Doc.Wrap(lNew), Paragraph)
    End Function

    Public Function StartTable() As Table
      Me.TableStack.Push(Tuple.Create(Me.CurrentTable, Me.CurrentRow, Me.CurrentParagraph))
      Dim lTable As New W.Table(New W.TableProperties(New W.TableWidth With {.Type = W.TableWidthUnitValues.Auto, .Width = "0"}, New W.TableBorders(
        New W.TopBorder With {.Val = W.BorderValues.Single, .Size = 4UI}, New W.LeftBorder With {.Val = W.BorderValues.Single, .Size = 4UI}, New W.BottomBorder With {.Val = W.BorderValues.Single, .Size = 4UI},
        New W.RightBorder With {.Val = W.BorderValues.Single, .Size = 4UI}, New W.InsideHorizontalBorder With {.Val = W.BorderValues.Single, .Size = 4UI}, New W.InsideVerticalBorder With {.Val = W.BorderValues.Single, .Size = 4UI})))
      ' A table stands between paragraphs: the paragraph at the cursor is split there.
      If Me.Before IsNot Nothing Then
        Dim lFirstPart As W.Paragraph = Me.CurrentParagraph
        Me.InsertParagraph()
        lFirstPart.InsertAfterSelf(lTable)
        If Not lFirstPart.Elements(Of W.Run).Any AndAlso Not lFirstPart.Descendants(Of W.Run).Any Then lFirstPart.Remove()
      Else
        Me.CurrentParagraph.InsertAfterSelf(lTable)
        Dim lAfter As New W.Paragraph
        lTable.InsertAfterSelf(lAfter)
        If Not Me.CurrentParagraph.Descendants(Of W.Run).Any AndAlso Not TypeOf Me.CurrentParagraph.Parent Is W.TableCell Then Me.CurrentParagraph.Remove()
        Me.CurrentParagraph = lAfter
      End If
      Me.CurrentTable = lTable
      Me.CurrentRow = Nothing
      Return CType(Me.Doc.Wrap(lTable), Table)
    End Function

    Public Function InsertCell() As Aspose.Words.Tables.Cell
      If Me.CurrentTable Is Nothing Then Me.StartTable()
      If Me.CurrentRow Is Nothing Then
        Me.CurrentRow = Me.CurrentTable.AppendChild(New W.TableRow)
      End If
      Dim lCell As New W.TableCell
      If Me.CellProperties.HasChildren Then lCell.TableCellProperties = CType(Me.CellProperties.CloneNode(True), W.TableCellProperties)
      Dim lParagraph As New W.Paragraph
      If Me.ParagraphProperties.HasChildren Then lParagraph.ParagraphProperties = CType(Me.ParagraphProperties.CloneNode(True), W.ParagraphProperties)
      lCell.AppendChild(lParagraph)
      Me.CurrentRow.AppendChild(lCell)
      Me.CurrentParagraph = lParagraph
      Me.Before = Nothing
      Return CType(Me.Doc.Wrap(lCell), Aspose.Words.Tables.Cell)
    End Function

    Public Function EndRow() As Aspose.Words.Tables.Row
      Dim lRow As W.TableRow = Me.CurrentRow
      If lRow Is Nothing Then Return Nothing
      If Me.RowProperties.HasChildren Then lRow.PrependChild(CType(Me.RowProperties.CloneNode(True), W.TableRowProperties))
      Me.CurrentRow = Nothing
      Return CType(Me.Doc.Wrap(lRow), Aspose.Words.Tables.Row)
    End Function

    Public Function EndTable() As Table
      Dim lTable As W.Table = Me.CurrentTable
      If Me.CurrentRow IsNot Nothing Then Me.EndRow()
      ' Column widths for the grid, from the first row's cells.
      Dim lGrid As New W.TableGrid
      Dim lFirstRow As W.TableRow = lTable.Elements(Of W.TableRow).FirstOrDefault
      If lFirstRow IsNot Nothing Then
        For Each lCell As W.TableCell In lFirstRow.Elements(Of W.TableCell)
          Dim lWidth As W.TableCellWidth = lCell.TableCellProperties?.TableCellWidth
          lGrid.AppendChild(New W.GridColumn With {.Width = If(lWidth IsNot Nothing AndAlso lWidth.Type IsNot Nothing AndAlso lWidth.Type.Value = W.TableWidthUnitValues.Dxa, lWidth.Width.Value, "2000")})
        Next
      End If
      lTable.GetFirstChild(Of W.TableProperties).InsertAfterSelf(lGrid)
      Dim lAfter As W.Paragraph = TryCast(lTable.NextSibling, W.Paragraph)
      If lAfter Is Nothing Then
        lAfter = New W.Paragraph
        lTable.InsertAfterSelf(lAfter)
      End If
      Dim lOuter As Tuple(Of W.Table, W.TableRow, W.Paragraph) = Me.TableStack.Pop
      Me.CurrentTable = lOuter.Item1
      Me.CurrentRow = lOuter.Item2
      Me.CurrentParagraph = lAfter
      Me.Before = Nothing
      Return CType(Me.Doc.Wrap(lTable), Table)
    End Function

    ''' <summary>Inserts a HYPERLINK field showing the text in the builder's font.</summary>
    Public Function InsertHyperlink(pText As String, pUrlOrBookmark As String, pIsBookmark As Boolean) As Aspose.Words.Fields.Field
      Dim lRuns As List(Of W.Run) = Aspose.Words.Fields.FieldBuilder.HyperlinkRuns(pText, pUrlOrBookmark, pIsBookmark, Me.FontProperties)
      For Each lRun As W.Run In lRuns
        Me.Insert(lRun)
      Next
      Return CType(Me.Doc.Wrap(lRuns(0)), Aspose.Words.Fields.FieldStart).GetField
    End Function

    Public Function InsertImage(pImage As Image) As Aspose.Words.Drawing.Shape
      Dim lDpiX As Double = If(pImage.HorizontalResolution > 1, pImage.HorizontalResolution, 96)
      Dim lDpiY As Double = If(pImage.VerticalResolution > 1, pImage.VerticalResolution, 96)
      Return Me.InsertImage(pImage, Aspose.Words.Drawing.RelativeHorizontalPosition.Column, 0, Aspose.Words.Drawing.RelativeVerticalPosition.Paragraph, 0, pImage.Width * 72.0 / lDpiX, pImage.Height * 72.0 / lDpiY, Aspose.Words.Drawing.WrapType.Inline)
    End Function

    ''' <summary>Inserts a picture of the given size in points (placed in the text).</summary>
    Public Function InsertImage(pImage As Image, pHorizontal As Aspose.Words.Drawing.RelativeHorizontalPosition, pLeft As Double, pVertical As Aspose.Words.Drawing.RelativeVerticalPosition, pTop As Double, pWidth As Double, pHeight As Double, pWrap As Aspose.Words.Drawing.WrapType) As Aspose.Words.Drawing.Shape
      Dim lRun As W.Run = Aspose.Words.Drawing.Shape.NewPictureRun(Me.Doc, pImage, pWidth, pHeight)
      Me.Insert(lRun)
      Return CType(Me.Doc.Wrap(lRun), Aspose.Words.Drawing.Shape)
    End Function

    ''' <summary>Writes HTML as runs: bold, italic and underline kept, line breaks and paragraphs as line breaks, other tags dropped.</summary>
    Public Sub InsertHtml(pHtml As String, pUseBuilderFormatting As Boolean)
      Dim lBold, lItalic, lUnderline As Integer
      Dim lHtml As String = System.Text.RegularExpressions.Regex.Replace(If(pHtml, String.Empty), "<(script|style)[^>]*>.*?</\1\s*>", String.Empty, System.Text.RegularExpressions.RegexOptions.Singleline Or System.Text.RegularExpressions.RegexOptions.IgnoreCase)
      Dim lFirstBlock As Boolean = True
      For Each lPart As String In System.Text.RegularExpressions.Regex.Split(lHtml, "(<[^>]+>)")
        If lPart.StartsWith("<") Then
          Dim lTag As String = System.Text.RegularExpressions.Regex.Match(lPart, "^</?\s*([a-zA-Z0-9]+)").Groups(1).Value.ToLowerInvariant
          Dim lClosing As Boolean = lPart.StartsWith("</")
          Select Case lTag
            Case "b", "strong" : lBold += If(lClosing, -1, 1)
            Case "i", "em" : lItalic += If(lClosing, -1, 1)
            Case "u" : lUnderline += If(lClosing, -1, 1)
            Case "br" : Me.Insert(New W.Run(New W.Break))
            Case "p", "div", "li", "h1", "h2", "h3", "h4", "h5", "h6", "tr"
              If Not lClosing AndAlso Not lFirstBlock Then Me.Insert(New W.Run(New W.Break))
              lFirstBlock = False
          End Select
        ElseIf lPart.Length > 0 Then
          Dim lText As String = Net.WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(lPart, "[\r\n\t ]+", " "))
          If lText.Trim.Length = 0 AndAlso lText.Length > 0 AndAlso lText <> " " Then Continue For
          Dim lRun As W.Run = If(pUseBuilderFormatting, Me.NewRun(lText), New W.Run)
          If Not pUseBuilderFormatting Then Tree.SetRunText(lRun, lText)
          Dim lProperties As W.RunProperties = Tree.EnsureRPr(lRun)
          If lBold > 0 AndAlso lProperties.Bold Is Nothing Then lProperties.Bold = New W.Bold
          If lItalic > 0 AndAlso lProperties.Italic Is Nothing Then lProperties.Italic = New W.Italic
          If lUnderline > 0 Then lProperties.Underline = New W.Underline With {.Val = W.UnderlineValues.Single}
          If Not lProperties.HasChildren Then lRun.RunProperties = Nothing
          Me.Insert(lRun)
        End If
      Next
    End Sub

  End Class

End Namespace

Namespace Aspose.Words.Saving

  Public Enum PdfTextCompression
    None
    Flate
  End Enum

  Public Enum PdfImageCompression
    Auto
    Jpeg
  End Enum

  Public Enum PdfCompliance
    Pdf17
    Pdf20
    PdfA1a
    PdfA1b
  End Enum

  Public Enum PdfFontEmbeddingMode
    EmbedAll
    EmbedNonstandard
    EmbedNone
  End Enum

  Public Enum ColorMode
    Normal
    Grayscale
  End Enum

  Public Enum DmlEffectsRenderingMode
    Simplified
    None
    Fine
  End Enum

  Public Class OutlineOptions
    Public Property HeadingsOutlineLevels As Integer
  End Class

  Public Class PdfSaveOptions
    Public ReadOnly Property OutlineOptions As New OutlineOptions
    Public Property TextCompression As PdfTextCompression = PdfTextCompression.Flate
    Public Property ImageCompression As PdfImageCompression
    Public Property JpegQuality As Integer = 95
    Public Property Compliance As PdfCompliance
    Public Property EmbedFullFonts As Boolean
    Public Property FontEmbeddingMode As PdfFontEmbeddingMode
    Public Property PreserveFormFields As Boolean
  End Class

  Public Class HtmlSaveOptions
    Public Property ExportPageMargins As Boolean
    Public Property ExportFontsAsBase64 As Boolean
    Public Property ExportImagesAsBase64 As Boolean = True
  End Class

  Public Class PageSet
    Friend ReadOnly PageIndex As Integer
    Public Sub New(pPageIndex As Integer)
      Me.PageIndex = pPageIndex
    End Sub
  End Class

  Public Class GraphicsQualityOptions
    Public Property CompositingMode As System.Drawing.Drawing2D.CompositingMode
    Public Property CompositingQuality As System.Drawing.Drawing2D.CompositingQuality
    Public Property InterpolationMode As System.Drawing.Drawing2D.InterpolationMode
    Public Property SmoothingMode As System.Drawing.Drawing2D.SmoothingMode
    Public Property TextRenderingHint As System.Drawing.Text.TextRenderingHint
  End Class

  Public Class ImageSaveOptions
    Public ReadOnly Property SaveFormat As Aspose.Words.SaveFormat
    Public Property PageSet As PageSet
    Public Property ColorMode As ColorMode
    Public Property DmlEffectsRenderingMode As DmlEffectsRenderingMode
    Public Property GraphicsQualityOptions As GraphicsQualityOptions
    Public Property JpegQuality As Integer = 95
    Public Property Resolution As Single = 96
    Public Property UseAntiAliasing As Boolean
    Public Sub New(pFormat As Aspose.Words.SaveFormat)
      Me.SaveFormat = pFormat
    End Sub
  End Class

End Namespace
