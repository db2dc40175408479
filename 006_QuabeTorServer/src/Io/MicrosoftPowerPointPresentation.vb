' Wraps an Aspose.Slides presentation so the server can load it from a file, from bytes or as a
' blank deck, save it as PPTX or PDF, render slides to images and append other decks with their
' sections. The nested reference types record where content was found: slide id, master flag,
' shape id and, for text, the paragraph, portion and inclusive character range. FindContent builds
' these references by matching a regular expression against picture and chart alternative texts,
' text portions of AutoShapes and SmartArt nodes, and table cells. SetShapeContent later takes the
' references back to write text, hyperlinks, pictures, data tables or chart data into the same
' places. Writes split portions and insert paragraphs, so indices held by other references into
' the same text frame may point elsewhere after a write. The instance owns the presentation until
' Close or Dispose releases it.
Option Explicit On

Imports System.Drawing
Imports System.IO
Imports QuabeTor.Server.Acsps
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Entities.Expression
Imports QuabeTor.Server.Rendering.GdiPlus
Imports QuabeTor.Server.Styling
Imports QuabeTor.Server.Text
Imports Aspose.Slides
Imports Aspose.Slides.Charts
Imports Aspose.Slides.Export
Imports Aspose.Slides.SmartArt

Namespace Io

  ''' <summary>
  ''' Aspose interface.
  ''' </summary>
  Friend Class MicrosoftPowerPointPresentation
    Implements IDisposable

#Region "Nested Classes"

    ''' <summary>
    ''' Base locator for a shape found in the presentation. GetShape finds the shape again through
    ''' SlideId and ShapeId, so both must stay valid while the reference is in use. The fields start
    ''' at MinValue sentinels and keep them only if a subclass passes those values on.
    ''' </summary>
    Friend MustInherit Class PresentationShapeReference
      Inherits BaseObject

      Friend Sub New(ByVal pSlideId As Long, ByVal pIsMasterSlide As Boolean, ByVal pShapeId As Integer)
        MyBase.New()
        _SlideId = pSlideId
        _IsMasterSlide = pIsMasterSlide
        _ShapeId = pShapeId
      End Sub

      Private _SlideId As Long = Long.MinValue
      Friend ReadOnly Property SlideId As Long
        Get
          Return _SlideId
        End Get
      End Property

      Private _IsMasterSlide As Boolean = False
      ''' <summary>
      ''' Specifies whether this reference points to a shape within the master section or not.
      ''' </summary>
      Friend ReadOnly Property IsMasterSlide As Boolean
        Get
          Return _IsMasterSlide
        End Get
      End Property

      ''' <summary>
      ''' Holds the shape's OfficeInteropShapeId, not its position in a collection. GetShape
      ''' compares it against every shape on the slide, including shapes nested inside groups.
      ''' </summary>
      Private _ShapeId As Integer = Integer.MinValue
      Friend ReadOnly Property ShapeId As Integer
        Get
          Return _ShapeId
        End Get
      End Property

    End Class

    ''' <summary>
    ''' Locates a run of characters inside one text portion. ParagraphIndex and PortionIndex select
    ''' the portion in the text frame that GetTextFrame resolves. StartIndex and EndIndex are
    ''' inclusive character positions in that portion's text: a match of length 5 starting at index
    ''' 3 gives StartIndex 3 and EndIndex 7.
    ''' </summary>
    Friend MustInherit Class PresentationShapeTextPortionReference
      Inherits PresentationShapeReference

      Friend Sub New(ByVal pSlideId As Long,
                     ByVal pIsMasterSlide As Boolean,
                     ByVal pShapeId As Integer,
                     ByVal pParagraphIndex As Integer,
                     ByVal pPortionIndex As Integer,
                     ByVal pStartIndex As Integer,
                     ByVal pEndIndex As Integer,
                     ByVal pReferencesFullContent As Boolean)
        MyBase.New(pSlideId, pIsMasterSlide, pShapeId)
        _ParagraphIndex = pParagraphIndex
        _PortionIndex = pPortionIndex
        _StartIndex = pStartIndex
        _EndIndex = pEndIndex
        _ReferencesFullContent = pReferencesFullContent
      End Sub

      Private _ParagraphIndex As Integer = Integer.MinValue
      Friend ReadOnly Property ParagraphIndex As Integer
        Get
          Return _ParagraphIndex
        End Get
      End Property

      Private _PortionIndex As Integer = Integer.MinValue
      Friend ReadOnly Property PortionIndex As Integer
        Get
          Return _PortionIndex
        End Get
      End Property

      Private _StartIndex As Integer = Integer.MinValue
      Friend ReadOnly Property StartIndex As Integer
        Get
          Return _StartIndex
        End Get
      End Property

      Private _EndIndex As Integer = Integer.MinValue
      Friend ReadOnly Property EndIndex As Integer
        Get
          Return _EndIndex
        End Get
      End Property

      ''' <summary>
      ''' FindContent sets this to True only in one case: the text frame has a single paragraph,
      ''' that paragraph has a single portion, and the match covers the portion's whole text.
      ''' </summary>
      Private _ReferencesFullContent As Boolean = False
      Friend ReadOnly Property ReferencesFullContent As Boolean
        Get
          Return _ReferencesFullContent
        End Get
      End Property

    End Class

    ''' <summary>
    ''' Text inside an AutoShape's own text frame. GetTextFrame resolves this exact type to the
    ''' shape's TextFrame. DeletePortion removes the whole shape only for this type.
    ''' </summary>
    Friend Class PresentationAutoShapeTextPortionReference
      Inherits PresentationShapeTextPortionReference

      Friend Sub New(ByVal pSlideId As Long,
                     ByVal pIsMasterSlide As Boolean,
                     ByVal pShapeId As Integer,
                     ByVal pParagraphIndex As Integer,
                     ByVal pPortionIndex As Integer,
                     ByVal pStartIndex As Integer,
                     ByVal pEndIndex As Integer,
                     ByVal pReferencesFullContent As Boolean)
        MyBase.New(pSlideId, pIsMasterSlide, pShapeId, pParagraphIndex, pPortionIndex, pStartIndex, pEndIndex, pReferencesFullContent)
      End Sub

    End Class

    ''' <summary>
    ''' Text inside one SmartArt node. NodeIndex is the node's position in the SmartArt's AllNodes
    ''' collection, which FindContent and GetTextFrame both walk in the same order.
    ''' </summary>
    Friend Class PresentationSmartArtTextPortionReference
      Inherits PresentationShapeTextPortionReference

      ''' <summary>
      ''' The sentinel stays only if a caller passes Integer.MinValue. An index like that would fail
      ''' when GetTextFrame uses it on AllNodes.
      ''' </summary>
      Private _NodeIndex As Integer = Integer.MinValue
      Friend ReadOnly Property NodeIndex As Integer
        Get
          Return _NodeIndex
        End Get
      End Property

      Friend Sub New(ByVal pSlideId As Long,
                     ByVal pIsMasterSlide As Boolean,
                     ByVal pShapeId As Integer,
                     ByVal pNodeIndex As Integer,
                     ByVal pParagraphIndex As Integer,
                     ByVal pPortionIndex As Integer,
                     ByVal pStartIndex As Integer,
                     ByVal pEndIndex As Integer,
                     ByVal pReferencesFullContent As Boolean)
        MyBase.New(pSlideId, pIsMasterSlide, pShapeId, pParagraphIndex, pPortionIndex, pStartIndex, pEndIndex, pReferencesFullContent)
        _NodeIndex = pNodeIndex
      End Sub

    End Class

    ''' <summary>
    ''' Picture frame reference. FindContent stores Width and Height as pixels by dividing the
    ''' frame's point size by 0.75, so a 150 × 90 point frame is recorded as 200 × 120.
    ''' </summary>
    Friend Class PresentationShapePictureReference
      Inherits PresentationShapeReference

      Friend Sub New(ByVal pSlideId As Long,
                     ByVal pIsMasterSlide As Boolean,
                     ByVal pShapeId As Integer,
                     ByVal pWidth As Integer,
                     ByVal pHeight As Integer)
        MyBase.New(pSlideId, pIsMasterSlide, pShapeId)
        _Width = pWidth
        _Height = pHeight
      End Sub

      Private _Width As Integer = Integer.MinValue
      Friend ReadOnly Property Width As Integer
        Get
          Return _Width
        End Get
      End Property

      Private _Height As Integer = Integer.MinValue
      Friend ReadOnly Property Height As Integer
        Get
          Return _Height
        End Get
      End Property

    End Class

    ''' <summary>
    ''' Keeps the chart object itself, so WriteTableToChart and SetShapeContent can reach its data
    ''' and alternative text without another shape lookup.
    ''' </summary>
    Friend Class PresentationShapeChartReference
      Inherits PresentationShapeReference

      Friend Sub New(ByVal pSlideId As Long, ByVal pIsMasterSlide As Boolean, ByVal pShapeId As Integer, ByVal pChart As Chart)
        MyBase.New(pSlideId, pIsMasterSlide, pShapeId)
        _Chart = pChart
      End Sub

      Private _Chart As Chart = Nothing
      Friend ReadOnly Property Chart As Chart
        Get
          Return _Chart
        End Get
      End Property

    End Class

    ''' <summary>
    ''' Points at one cell of a table shape. In WriteIntoExistingTable mode, WriteTableToShape takes
    ''' the table and the row and column offsets from this cell. A plain value replaces only this
    ''' cell's text.
    ''' </summary>
    Friend Class PresentationShapeTableCellReference
      Inherits PresentationShapeReference

      Private _Cell As Cell = Nothing
      Friend ReadOnly Property Cell As Cell
        Get
          Return _Cell
        End Get
      End Property

      Friend Sub New(ByVal pSlideId As Long, ByVal pIsMasterSlide As Boolean, ByVal pShapeId As Integer, ByVal pCell As Cell)
        MyBase.New(pSlideId, pIsMasterSlide, pShapeId)
        _Cell = pCell
      End Sub

    End Class

    ''' <summary>
    ''' Pairs a reference with the text that was found. For pictures and charts this is the whole
    ''' alternative text, for text portions the matched substring, and for table cells the full cell
    ''' text.
    ''' </summary>
    Friend MustInherit Class PresentationShapeContent
      Inherits BaseObject

      Friend Sub New(ByVal pShapeReference As PresentationShapeReference, ByVal pText As String)
        MyBase.New()
        _ShapeReference = pShapeReference
        _Text = pText
      End Sub

      Private _ShapeReference As PresentationShapeReference = Nothing
      Friend ReadOnly Property ShapeReference As PresentationShapeReference
        Get
          Return _ShapeReference
        End Get
      End Property

      Private _Text As String = String.Empty
      Friend ReadOnly Property Text As String
        Get
          Return _Text
        End Get
      End Property

    End Class

    Friend Class PresentationShapeTextPortionContent
      Inherits PresentationShapeContent

      Friend Sub New(ByVal pShapeReference As PresentationShapeReference, ByVal pText As String)
        MyBase.New(pShapeReference, pText)
      End Sub

    End Class

    ''' <summary>
    ''' Also carries a GDI+ copy of the picture, produced by saving the Aspose image as PNG and
    ''' decoding those bytes.
    ''' </summary>
    Friend Class PresentationShapePictureContent
      Inherits PresentationShapeContent

      Friend Sub New(ByVal pShapeReference As PresentationShapeReference, ByVal pImage As Image, ByVal pText As String)
        MyBase.New(pShapeReference, pText)
        _Image = pImage
      End Sub

      Private _Image As Image = Nothing
      Friend ReadOnly Property Image As Image
        Get
          Return _Image
        End Get
      End Property

    End Class

    ''' <summary>
    ''' Chosen through the table's export settings. CreateNewTable replaces the referenced shape
    ''' with a freshly added table. WriteIntoExistingTable writes into the table that contains the
    ''' referenced cell, starting at that cell.
    ''' </summary>
    Friend Enum MicrosoftPowerPointPresentationDataTableInsertionMode As Byte

      CreateNewTable = 0
      WriteIntoExistingTable = 1
      FillMsoChart = 2

    End Enum

    ''' <summary>
    ''' Only read in WriteIntoExistingTable mode. Overwrite reuses rows that are already present.
    ''' InsertRows clones one header template row and one body template row until there are as many
    ''' rows as the data needs.
    ''' </summary>
    Friend Enum MicrosoftPowerPointPresentationDataTableExistingTableInsertionMode As Byte

      Overwrite = 0
      InsertRows = 1

    End Enum

#End Region

    ''' <summary>
    ''' The wrapped presentation, owned by this instance. It is Nothing after Close, and every
    ''' member that reads Presentation depends on it being open.
    ''' </summary>
    Private _Presentation As Presentation = Nothing
    Private ReadOnly Property Presentation As Presentation
      Get
        Return _Presentation
      End Get
    End Property

    ''' <summary>
    ''' Starts an empty presentation. InitializePictures is not run because a new deck has no
    ''' picture frames to tag.
    ''' </summary>
    Friend Sub New()
      MyBase.New()
      _Presentation = New Presentation()
    End Sub

    ''' <summary>
    ''' Loads the file, then runs InitializePictures so tagged pictures can be found by their
    ''' alternative text at once.
    ''' </summary>
    Friend Sub New(ByVal pFilePath As String)
      MyBase.New()
      _Presentation = New Presentation(pFilePath)
      InitializePictures()
    End Sub

    Friend Sub New(ByVal pContent As Byte())
      MyBase.New()
      ' The memory stream is closed as soon as the Presentation constructor returns, so everything
      ' the presentation needs must have been read by then.
      Using _ContentStream As New MemoryStream(pContent)
        _Presentation = New Presentation(_ContentStream)
      End Using
      InitializePictures()
    End Sub

    ''' <summary>
    ''' Safe to call more than once. The Nothing check skips the second disposal, and Dispose relies
    ''' on that.
    ''' </summary>
    Friend Sub Close()
      If _Presentation IsNot Nothing Then
        _Presentation.Dispose()
        _Presentation = Nothing
      End If
    End Sub

    Friend Sub SaveAs(ByVal pFilePath As String, ByVal pFileType As FileType)
      ' GetContent is evaluated before WriteAllBytes, so an unsupported file type throws before
      ' any file is created or overwritten.
      File.WriteAllBytes(pFilePath, GetContent(pFileType))
    End Sub

    ''' <summary>
    ''' Serializes into a memory stream and returns the bytes. PDF and PPTX are the only formats
    ''' accepted, matching GetSupportedOutputFileTypes. Any other type throws inside the Using
    ''' block, so the stream is still disposed.
    ''' </summary>
    Friend Function GetContent(ByVal pFileType As FileType) As Byte()
      Dim _Result As Byte() = Nothing
      Dim _PdfOptions As PdfOptions = Nothing

      Using _ResultStream As New MemoryStream
        Select Case pFileType
          Case FileType.AdobePdfDocument

            ' PDF export settings: Flate text compression, PDF 1.5 compliance, partial font
            ' embedding but TrueType fonts embedded for ASCII text, full JPEG quality at a
            ' sufficient image resolution of 192, and metafiles kept as they are instead of being
            ' turned into PNG.
            _PdfOptions = New PdfOptions
            _PdfOptions.TextCompression = PdfTextCompression.Flate
            _PdfOptions.Compliance = PdfCompliance.Pdf15
            _PdfOptions.EmbedFullFonts = False
            _PdfOptions.EmbedTrueTypeFontsForASCII = True
            _PdfOptions.JpegQuality = 100
            _PdfOptions.SufficientResolution = 192
            _PdfOptions.BestImagesCompressionRatio = True
            _PdfOptions.SaveMetafilesAsPng = False
            Presentation.Save(_ResultStream, SaveFormat.Pdf, _PdfOptions)
            _Result = _ResultStream.ToArray()
          Case FileType.MicrosoftPowerPointPresentation
            Presentation.Save(_ResultStream, SaveFormat.Pptx)
            _Result = _ResultStream.ToArray()
          Case Else
            Throw New Exception("A Microsoft PowerPoint Presentation cannot be converted to file type '" & pFileType.ToString & "'.")
        End Select
      End Using

      Return _Result
    End Function

    Friend Function GetThumbnail() As Image
      ' Slide number 1 is the first slide, because RenderSlide subtracts one. At 15 DPI the scale
      ' is 15 / 72, about 0.21 of the slide's point size.
      Return RenderSlide(1, FileType.PngImage, 15)
    End Function

    ''' <summary>
    ''' Clones every slide of the other deck onto the end of this one, in order. A slide that
    ''' belongs to a named section in the source goes into the section of the same name here, which
    ''' is created if missing, so sections from several appended decks merge by name. Slides outside
    ''' any section are appended without a section.
    ''' </summary>
    Friend Sub Append(ByVal pPresentation As MicrosoftPowerPointPresentation)
      Dim _SectionName As String = String.Empty

      For Each _Slide In pPresentation.Presentation.Slides
        _SectionName = GetSectionName(pPresentation.Presentation, _Slide)
        If _SectionName = String.Empty Then
          Presentation.Slides.AddClone(_Slide)
        Else
          Presentation.Slides.AddClone(_Slide, GetOrCreateSection(_SectionName))
        End If
      Next

    End Sub

    Friend Sub Append(ByVal pContent As Byte())
      ' The temporary wrapper loads the bytes through the constructor, so InitializePictures has
      ' already tagged its pictures before they are cloned. The wrapper is disposed once cloning
      ' is done.
      Using _Presentation As New MicrosoftPowerPointPresentation(pContent)
        Append(_Presentation)
      End Using
    End Sub

    Friend Sub SetTitle(ByVal pTitle As String)
      Presentation.DocumentProperties.Title = pTitle
    End Sub

    ''' <summary>
    ''' Lists the file types GetContent and SaveAs accept. The image types RenderSlide accepts are
    ''' separate.
    ''' </summary>
    Friend Shared Function GetSupportedOutputFileTypes() As FileType()
      Return New FileType() _
        {FileType.MicrosoftPowerPointPresentation,
         FileType.AdobePdfDocument}
    End Function

    Friend Function GetSlide(ByVal pId As Long) As IBaseSlide
      ' The id is narrowed with CUInt, so a negative id or one above the UInteger range throws an
      ' OverflowException before any lookup. The IBaseSlide result lets callers treat master,
      ' layout and normal slide ids alike.
      Return Presentation.GetSlideById(CUInt(pId))
    End Function

    ''' <summary>
    ''' Returns the id of the normal slide at a zero-based index by scanning the collection. An
    ''' index outside 0 to Count - 1 falls through to the exception.
    ''' </summary>
    Friend Function GetSlideId(ByVal pIndex As Integer) As Long
      For _Index As Integer = 0 To Presentation.Slides.Count - 1
        If _Index = pIndex Then
          Return Presentation.Slides(_Index).SlideId
        End If
      Next
      Throw New Exception("A slide with index ' " & pIndex.ToString() & "' does not exist.")
    End Function

    ''' <summary>
    ''' Returns ids in a fixed order: each master, then that master's layout slides, then all normal
    ''' slides. For example, one master with two layouts and three slides yields six ids.
    ''' </summary>
    Friend Function GetSlideIds() As IEnumerable(Of Long)
      Dim _SlideIds As New List(Of Long)
      For Each _Master As IMasterSlide In Presentation.Masters
        _SlideIds.Add(_Master.Slide.SlideId)
        For Each _Layout As ILayoutSlide In _Master.LayoutSlides
          _SlideIds.Add(_Layout.Slide.SlideId)
        Next
      Next
      For Each _Slide As ISlide In Presentation.Slides
        _SlideIds.Add(_Slide.SlideId)
      Next
      Return _SlideIds
    End Function

    ''' <summary>
    ''' Returns the zero-based position among normal slides only. Master and layout ids are never
    ''' found and throw, so DeleteSlide cannot remove them.
    ''' </summary>
    Friend Function GetSlideIndex(ByVal pId As Long) As Long
      For _Index As Integer = 0 To Presentation.Slides.Count - 1
        If CULng(Presentation.Slides.Item(_Index).SlideId) = pId Then
          Return _Index
        End If
      Next
      Throw New Exception("A slide with id'" & pId.ToString() & "' does not exist.")
    End Function

    Friend Function GetSlideCount() As Integer
      Return Presentation.Slides.Count
    End Function

    Friend Sub DeleteSlide(ByVal pSlideId As Long)
      ' Later slides move up one position after the removal, so indices obtained earlier through
      ' GetSlideIndex or GetSlideId may be off by one.
      Presentation.Slides.RemoveAt(CInt(GetSlideIndex(pSlideId)))
    End Sub

    Friend Sub CloneSlide(ByVal pSlideId As Long, ByVal pClonedSlideIndex As Integer)
      ' Inserts the copy at the zero-based position pClonedSlideIndex. Slides from that position
      ' on move down by one.
      Presentation.Slides.InsertClone(pClonedSlideIndex, GetSlide(pSlideId))
    End Sub

    ''' <summary>
    ''' pSlideNumber is one-based. The slide is rendered at pDpi / 72 times its point size: 144 DPI
    ''' gives a scale of 2.0, so a 720 × 540 point slide becomes 1440 × 1080 pixels. The rendering
    ''' is first turned into a GDI+ image through PNG, then re-encoded in the requested format.
    ''' </summary>
    Friend Function RenderSlide(ByVal pSlideNumber As Integer, ByVal pFileType As FileType, ByVal pDpi As Int16) As Image
      Dim _Result As Image = Nothing
      Dim _Bitmap As Image = Nothing
      Dim _ImageFormat As Drawing.Imaging.ImageFormat = Nothing

      Using _SlideImage As Aspose.Slides.IImage = Presentation.Slides(pSlideNumber - 1).GetImage(CSng(pDpi / 72), CSng(pDpi / 72))
        _Bitmap = ConvertToImage(_SlideImage)
      End Using

      ' The Finally block disposes the intermediate bitmap even when the file type is rejected.
      ' The slide has already been rendered by then, so an unsupported type still costs one
      ' rendering.
      Try
        Select Case pFileType
          Case FileType.BmpImage
            _ImageFormat = Drawing.Imaging.ImageFormat.Bmp
          Case FileType.PngImage
            _ImageFormat = Drawing.Imaging.ImageFormat.Png
          Case FileType.JpegImage
            _ImageFormat = Drawing.Imaging.ImageFormat.Jpeg
          Case Else
            Throw New Exception("The file type " & pFileType.ToString() & " not supported when rendering a Microsoft PowerPoint Presentation slide to an image!")
        End Select
        ' The round trip through bytes gives a new image whose raw format is the requested one,
        ' independent of the intermediate bitmap that is disposed right after.
        _Result = ImageSupporter.ConvertToImage(ImageSupporter.ConvertToBytes(_Bitmap, _ImageFormat))
      Finally
        _Bitmap.Dispose()
      End Try

      Return _Result
    End Function

    ''' <summary>
    ''' True for the id of any master slide or of any layout slide under a master. FindContent
    ''' stores the result in each reference's IsMasterSlide flag.
    ''' </summary>
    Private Function IsMasterSlide(ByVal pSlideId As Long) As Boolean
      For Each _Master As IMasterSlide In Presentation.Masters
        If _Master.Slide.SlideId = pSlideId Then
          Return True
        Else
          For Each _Slide As ILayoutSlide In _Master.LayoutSlides
            If _Slide.Slide.SlideId = pSlideId Then
              Return True
            End If
          Next
        End If
      Next
      Return False
    End Function

    Friend Function GetShape(ByVal pReference As PresentationShapeReference) As Shape
      Return GetShape(pReference.SlideId, pReference.ShapeId)
    End Function

    ''' <summary>
    ''' Walks the flattened shape list from GetShapes, so shapes inside groups are found too.
    ''' Returns Nothing when no shape has the id, and callers such as DeleteShape and SetChartTag
    ''' pass that Nothing straight on.
    ''' </summary>
    Friend Function GetShape(ByVal pSlideId As Long, ByVal pShapeId As Integer) As Shape
      For Each _Shape In GetShapes(pSlideId)
        If _Shape.OfficeInteropShapeId = pShapeId Then
          Return _Shape
        End If
      Next

      Return Nothing
    End Function

    ''' <summary>
    ''' When replacement text is requested, a centred-text rectangle with the old shape's position
    ''' and size is added before the shape is removed, so the slide keeps visible content at the
    ''' same spot. The rectangle goes into the slide's top-level shapes.
    ''' </summary>
    Friend Sub DeleteShape(ByVal pSlideId As Long, ByVal pShapeId As Integer,
                           ByVal pHasReplacementText As Boolean, ByVal pReplacementText As String)
      Dim _Shape As Shape = Nothing
      Dim _AutoShape As AutoShape = Nothing

      _Shape = GetShape(pSlideId, pShapeId)
      If pHasReplacementText Then
        _AutoShape = CType(GetSlide(pSlideId).Shapes.AddAutoShape(ShapeType.Rectangle, _Shape.X, _Shape.Y, _Shape.Width, _Shape.Height), AutoShape)
        _AutoShape.AddTextFrame(pReplacementText)
        _AutoShape.TextFrame.TextFrameFormat.AnchoringType = TextAnchorType.Center
      End If
      GetSlide(pSlideId).Shapes.Remove(GetShape(pSlideId, pShapeId))
    End Sub

    Friend Sub DeleteShape(ByVal pReference As PresentationShapeReference, ByVal pHasReplacementText As Boolean, ByVal pReplacementText As String)
      DeleteShape(pReference.SlideId, pReference.ShapeId, pHasReplacementText, pReplacementText)
    End Sub

    ''' <summary>
    ''' Collects all shapes of the slide into one flat list, depth first. A group shape comes before
    ''' its children.
    ''' </summary>
    Private Function GetShapes(ByVal pSlideId As Long)
      Dim _Result As New List(Of Shape)
      CollectShapes(GetSlide(pSlideId).Shapes, _Result)
      Return _Result
    End Function

    Private Shared Sub CollectShapes(ByVal pCollection As IShapeCollection, ByVal pShapes As List(Of Shape))
      For Each _Shape In pCollection
        pShapes.Add(CType(_Shape, Shape))
        ' Recurses into groups so nested pictures, charts and AutoShapes are also reachable by id
        ' and pattern.
        If TypeOf _Shape Is GroupShape Then
          CollectShapes(CType(_Shape, GroupShape).Shapes, pShapes)
        End If
      Next
    End Sub

    ''' <summary>
    ''' Applies optional chart settings whose expressions are evaluated at call time. Nothing for
    ''' the settings changes nothing. An expression that evaluates to Nothing leaves that property
    ''' on its current or automatic value. Any non-numeric or non-color result throws with the
    ''' message passed to the evaluator.
    ''' </summary>
    Private Sub ApplyChartSettings(ByVal pChart As Chart, ByVal pSettings As MsoChartSettings)
      Dim _EvaluatedValue As Object = Nothing
      Dim _EvaluatedCollectionValue As ObjectList = Nothing
      Dim _PrimaryAxes As New List(Of Axis)
      Dim _SecondaryAxes As New List(Of Axis)

      If pSettings IsNot Nothing Then
        ' Iterate over all defined main scalar settings of the chart.
        If pChart.HasTitle AndAlso
           pSettings.Title IsNot Nothing Then

          ' Set the title.
          _EvaluatedValue = pSettings.Title.EvaluateScalar(Of String)()
          CType(pChart.ChartTitle, IOverridableText).AddTextFrameForOverriding(CStr(_EvaluatedValue))
        End If

        ' Both primary axes receive the same minimum, maximum and line color. Missing axes are
        ' skipped by the Nothing check below.
        _PrimaryAxes.Add(pChart.Axes.VerticalAxis)
        _PrimaryAxes.Add(pChart.Axes.HorizontalAxis)
        For Each _Axis In _PrimaryAxes
          If _Axis IsNot Nothing Then
            If pSettings.PrimaryAxisMinValue IsNot Nothing Then
              _EvaluatedValue = pSettings.PrimaryAxisMinValue.EvaluateScalar(Of Double)("The primary axis minimum value expression does not produce a numeric value.")
              If _EvaluatedValue IsNot Nothing Then
                ' Turns automatic scaling off before setting the bound, so the chart keeps the
                ' given value, for example a minimum of 0 instead of a computed one.
                _Axis.IsAutomaticMinValue = False
                _Axis.MinValue = CDbl(_EvaluatedValue)
              End If
            End If

            If pSettings.PrimaryAxisMaxValue IsNot Nothing Then
              _EvaluatedValue = pSettings.PrimaryAxisMaxValue.EvaluateScalar(Of Double)("The primary axis maximum value expression does not produce a numeric value.")
              If _EvaluatedValue IsNot Nothing Then
                _Axis.IsAutomaticMaxValue = False
                _Axis.MaxValue = CDbl(_EvaluatedValue)
              End If
            End If

            If pSettings.PrimaryAxisLineColor IsNot Nothing Then
              _EvaluatedValue = pSettings.PrimaryAxisLineColor.EvaluateScalar()
              If _EvaluatedValue IsNot Nothing Then
                ' ColorSupporter.FromValue converts the evaluated value to a Drawing.Color, or
                ' throws with the message given when it cannot.
                _EvaluatedValue = ColorSupporter.FromValue(_EvaluatedValue, "The primary axis line color expression does not produce a color.")
                _Axis.Format.Line.FillFormat.FillType = FillType.Solid
                _Axis.Format.Line.FillFormat.SolidFillColor.Color = CType(_EvaluatedValue, Drawing.Color)
              End If
            End If
          End If
        Next

        ' The secondary vertical and horizontal axes share the secondary settings in the same way
        ' the primary axes share theirs.
        _SecondaryAxes.Add(pChart.Axes.SecondaryVerticalAxis)
        _SecondaryAxes.Add(pChart.Axes.SecondaryHorizontalAxis)
        For Each _Axis In _SecondaryAxes
          If _Axis IsNot Nothing Then
            If pSettings.SecondaryAxisMinValue IsNot Nothing Then
              _EvaluatedValue = pSettings.SecondaryAxisMinValue.EvaluateScalar(Of Double)("The vertical axis minimum value expression does not produce a numeric value.")
              If _EvaluatedValue IsNot Nothing Then
                _Axis.IsAutomaticMinValue = False
                _Axis.MinValue = CDbl(_EvaluatedValue)
              End If
            End If

            If pSettings.SecondaryAxisMaxValue IsNot Nothing Then
              _EvaluatedValue = pSettings.SecondaryAxisMaxValue.EvaluateScalar(Of Double)("The vertical axis maximum value expression does not produce a numeric value.")
              If _EvaluatedValue IsNot Nothing Then
                _Axis.IsAutomaticMaxValue = False
                _Axis.MaxValue = CDbl(_EvaluatedValue)
              End If
            End If

            If pSettings.SecondaryAxisLineColor IsNot Nothing Then
              _EvaluatedValue = pSettings.SecondaryAxisLineColor.EvaluateScalar()
              If _EvaluatedValue IsNot Nothing Then
                _EvaluatedValue = ColorSupporter.FromValue(_EvaluatedValue, "The vertical axis line color expression does not produce a color.")
                _Axis.Format.Line.FillFormat.FillType = FillType.Solid
                _Axis.Format.Line.FillFormat.SolidFillColor.Color = CType(_EvaluatedValue, Drawing.Color)
              End If
            End If
          End If
        Next

        ' In the following sections, iterate over all defined collection scalar settings
        ' of the chart.
        If pSettings.SeriesLineColors IsNot Nothing Then
          ' The series colour list is evaluated once. ConvertToColors is expected to replace its
          ' items in place, because the loop below casts each item straight to Drawing.Color.
          _EvaluatedCollectionValue = pSettings.SeriesLineColors.Evaluate().ToObjectList
          If _EvaluatedCollectionValue IsNot Nothing Then
            Try
              MsoChartSettings.ConvertToColors(_EvaluatedCollectionValue)
            Catch _Exception As Exception
              Throw New Exception("One value of the series line colors expression does not produce a color.", _Exception)
            End Try
            For _Index As Integer = 0 To _EvaluatedCollectionValue.Count - 1
              _EvaluatedValue = _EvaluatedCollectionValue.Item(_Index)

              ' Extra colours beyond the chart's series count are ignored: five colours for three
              ' series colour only series 0 to 2. Fewer colours leave the remaining series
              ' unchanged.
              If _Index > pChart.ChartData.Series.Count - 1 Then
                Exit For
              End If

              ' A Nothing entry skips that series, so a list like red, Nothing, blue recolours
              ' only the first and third series.
              If _EvaluatedValue IsNot Nothing Then
                pChart.ChartData.Series(_Index).Format.Line.FillFormat.FillType = FillType.Solid
                pChart.ChartData.Series(_Index).Format.Line.FillFormat.SolidFillColor.Color = CType(_EvaluatedValue, Drawing.Color)
              End If
            Next
          End If
        End If

        ' Fill colours follow the same rules as line colours, but set the series fill instead of
        ' the series line.
        If pSettings.SeriesFillColors IsNot Nothing Then
          _EvaluatedCollectionValue = pSettings.SeriesFillColors.Evaluate().ToObjectList
          If _EvaluatedCollectionValue IsNot Nothing Then
            Try
              MsoChartSettings.ConvertToColors(_EvaluatedCollectionValue)
            Catch _Exception As Exception
              Throw New Exception("One value of the series fill colors expression does not produce a color.", _Exception)
            End Try
            For _Index As Integer = 0 To _EvaluatedCollectionValue.Count - 1
              _EvaluatedValue = _EvaluatedCollectionValue.Item(_Index)

              If _Index > pChart.ChartData.Series.Count - 1 Then
                Exit For
              End If

              If _EvaluatedValue IsNot Nothing Then
                pChart.ChartData.Series(_Index).Format.Fill.FillType = FillType.Solid
                pChart.ChartData.Series(_Index).Format.Fill.SolidFillColor.Color = CType(_EvaluatedValue, Drawing.Color)
              End If
            Next
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Writes the tag into the chart's alternative text, which FindContent matches charts against.
    ''' </summary>
    Friend Sub SetChartTag(ByVal pReference As PresentationShapeChartReference, ByVal pTag As String)
      GetShape(pReference.SlideId, pReference.ShapeId).AlternativeText = pTag
    End Sub

    ''' <summary>
    ''' Runs after loading. For each picture frame among the top-level shapes of normal slides, it
    ''' reads the string GdiPlusRenderer.DecodeImageData returns for the picture. It keeps that
    ''' string as alternative text only when it starts and ends with "%%", and otherwise restores
    ''' the original text. Pictures on masters, layouts and inside groups are not visited.
    ''' </summary>
    Private Sub InitializePictures()
      Dim _ModifiedAlternativeText As String = String.Empty

      For Each _Slide In Presentation.Slides
        For Each _Shape In _Slide.Shapes
          If TypeOf _Shape Is PictureFrame Then
            _ModifiedAlternativeText = _Shape.AlternativeText
            Using _Image As Image = ConvertToImage(CType(_Shape, PictureFrame).PictureFormat.Picture.Image.Image)
              ' The temporary GDI+ copy of the picture is disposed right after decoding. Only the
              ' returned string is kept.
              _Shape.AlternativeText = GdiPlusRenderer.DecodeImageData(_Image)
            End Using
            If Not (_Shape.AlternativeText.StartsWith("%%") AndAlso _Shape.AlternativeText.EndsWith("%%")) Then
              _Shape.AlternativeText = _ModifiedAlternativeText
            End If
          End If
        Next
      Next
    End Sub

    ''' <summary>
    ''' Sets the alternative text that FindContent matches picture frames against.
    ''' InitializePictures sets it the same way at load time.
    ''' </summary>
    Friend Sub SetPictureTag(ByVal pReference As PresentationShapePictureReference, ByVal pTag As String)
      GetShape(pReference.SlideId, pReference.ShapeId).AlternativeText = pTag
    End Sub

    ''' <summary>
    ''' Fills the slide with the picture, minus a margin on every side. The margin is given in
    ''' centimetres and rounded to whole points: 2 cm is 56.692 points, which becomes 57, so on a
    ''' 720-point-wide slide the frame is 720 − 114 = 606 points wide. The picture is stored as PNG.
    ''' </summary>
    Friend Sub AddPictureShape(ByVal pImage As Image, ByVal pSlideId As Long, ByVal pMargin As Integer)
      Dim _Margin As Integer = Integer.MinValue
      Dim _Slide As IBaseSlide = Nothing

      _Margin = CInt(ConvertCentimetersToPoints(pMargin))
      _Slide = GetSlide(pSlideId)
      _Slide.Shapes.AddPictureFrame(ShapeType.Rectangle, _Margin, _Margin, CSng(_Slide.Presentation.SlideSize.Size.Width - 2.0 * _Margin), CSng(_Slide.Presentation.SlideSize.Size.Height - 2.0 * _Margin), _Slide.Presentation.Images.AddImage(ConvertToBuffer(pImage)))
      _Slide = Nothing
    End Sub

    ''' <summary>
    ''' Adds a rectangle of fixed size 100 × 100 points at the margin offset, holding the text. Only
    ''' the position depends on the margin.
    ''' </summary>
    Friend Sub AddTextShape(ByVal pText As String, ByVal pSlideId As Long, ByVal pMargin As Integer)
      Dim _Margin As Integer = Integer.MinValue

      _Margin = CInt(ConvertCentimetersToPoints(pMargin))
      GetSlide(pSlideId).Shapes.AddAutoShape(ShapeType.Rectangle, _Margin, _Margin, 100, 100).AddTextFrame(pText)
    End Sub

    ''' <summary>
    ''' Returns the first section whose name equals pName, or appends a new empty section with that
    ''' name at the end. Repeated calls with the same name therefore reuse one section.
    ''' </summary>
    Private Function GetOrCreateSection(ByVal pName As String) As Section
      For Each _Section In Presentation.Sections
        If _Section.Name = pName Then
          Return CType(_Section, Section)
        End If
      Next

      Return CType(Presentation.Sections.AppendEmptySection(pName), Section)
    End Function

    ''' <summary>
    ''' Finds the section of a slide by comparing slide ids inside pPresentation, which must be the
    ''' presentation the slide belongs to. An empty result means the slide is in no section, and
    ''' Append then clones it without a section.
    ''' </summary>
    Private Shared Function GetSectionName(ByVal pPresentation As Presentation, ByVal pSlide As Slide) As String
      For Each _Section In pPresentation.Sections
        For Each _Slide In _Section.GetSlidesListOfSection()
          If _Slide.SlideId = pSlide.SlideId Then
            Return _Section.Name
          End If
        Next
      Next

      Return String.Empty
    End Function

    ''' <summary>
    ''' Creates a detached portion whose formatting copies the source's effective values, that is,
    ''' the formatting after inheritance is resolved. The copy therefore looks the same even when
    ''' the inherited formatting differs where it is inserted. The text is not copied; callers set
    ''' it.
    ''' </summary>
    Private Shared Function CopyPortion(ByVal pPortion As IPortion) As IPortion
      Dim _Portion As Portion = Nothing
      Dim _PortionFormatEffectiveData As IPortionFormatEffectiveData = Nothing

      _Portion = New Portion()
      _PortionFormatEffectiveData = pPortion.PortionFormat.GetEffective()

      With _Portion.PortionFormat
        .AlternativeLanguageId = _PortionFormatEffectiveData.AlternativeLanguageId
        .BookmarkId = _PortionFormatEffectiveData.BookmarkId
        .Escapement = _PortionFormatEffectiveData.Escapement
        .FillFormat.FillType = _PortionFormatEffectiveData.FillFormat.FillType
        .FillFormat.SolidFillColor.Color = _PortionFormatEffectiveData.FillFormat.SolidFillColor
        ' Effective data holds plain Booleans, so the copy always gets an explicit True or False
        ' and never inherits that property.
        .FontBold = If(_PortionFormatEffectiveData.FontBold, NullableBool.True, NullableBool.False)
        .FontHeight = _PortionFormatEffectiveData.FontHeight
        .FontItalic = If(_PortionFormatEffectiveData.FontItalic, NullableBool.True, NullableBool.False)
        .FontUnderline = _PortionFormatEffectiveData.FontUnderline
        .UnderlineFillFormat.FillType = _PortionFormatEffectiveData.UnderlineFillFormat.FillType
        .UnderlineFillFormat.SolidFillColor.Color = _PortionFormatEffectiveData.UnderlineFillFormat.SolidFillColor
        .IsHardUnderlineFill = If(_PortionFormatEffectiveData.IsHardUnderlineFill, NullableBool.True, NullableBool.False)
        .IsHardUnderlineLine = If(_PortionFormatEffectiveData.IsHardUnderlineLine, NullableBool.True, NullableBool.False)
        .KerningMinimalSize = _PortionFormatEffectiveData.KerningMinimalSize
        .Kumimoji = If(_PortionFormatEffectiveData.Kumimoji, NullableBool.True, NullableBool.False)
        .LanguageId = _PortionFormatEffectiveData.LanguageId
        .LatinFont = _PortionFormatEffectiveData.LatinFont
        .EastAsianFont = _PortionFormatEffectiveData.EastAsianFont
        .ComplexScriptFont = _PortionFormatEffectiveData.ComplexScriptFont
        .SymbolFont = _PortionFormatEffectiveData.SymbolFont
        .TextCapType = _PortionFormatEffectiveData.TextCapType
        .Spacing = _PortionFormatEffectiveData.Spacing
        .StrikethroughType = _PortionFormatEffectiveData.StrikethroughType
        .ProofDisabled = If(_PortionFormatEffectiveData.ProofDisabled, NullableBool.True, NullableBool.False)
        .NormaliseHeight = If(_PortionFormatEffectiveData.NormaliseHeight, NullableBool.True, NullableBool.False)
        .HyperlinkMouseOver = _PortionFormatEffectiveData.HyperlinkMouseOver
        .HyperlinkClick = _PortionFormatEffectiveData.HyperlinkClick
        .HighlightColor.Color = _PortionFormatEffectiveData.HighlightColor
      End With

      Return _Portion
    End Function

    ''' <summary>
    ''' Splits the referenced portion so that exactly the range StartIndex to EndIndex becomes one
    ''' portion, and returns it. With text "abcdefgh", StartIndex 2 and EndIndex 4, a copy holding
    ''' "fgh" is inserted after the original, a copy holding "ab" is inserted before it, and the
    ''' original keeps "cde". Surrounding text keeps its effective formatting through CopyPortion.
    ''' </summary>
    Private Function IsolatePortion(ByVal pReference As PresentationShapeTextPortionReference) As Portion
      Dim _Paragraph As Paragraph = Nothing
      Dim _Portion As Portion = Nothing
      Dim _NewPortion As Portion = Nothing

      ' NOTE:    If the referenced portion does not entirely reference it
      '          the portion to those referenced parts that shall be written to.

      _Paragraph = CType(GetTextFrame(pReference).Paragraphs(pReference.ParagraphIndex), Paragraph)
      _Portion = CType(_Paragraph.Portions(pReference.PortionIndex), Portion)
      ' Characters remain after the range only when EndIndex is below the last index. The tail is
      ' inserted first, at PortionIndex + 1, while the original still sits at PortionIndex;
      ' inserting the head first would shift that position.
      If pReference.EndIndex < _Portion.Text.Length - 1 Then
        _NewPortion = CType(CopyPortion(_Portion), Portion)
        _NewPortion.Text = _Portion.Text.Substring(pReference.EndIndex + 1)
        _Paragraph.Portions.Insert(pReference.PortionIndex + 1, _NewPortion)
      End If
      ' After the head is inserted at PortionIndex, the isolated original sits at PortionIndex +
      ' 1, so the reference's PortionIndex no longer points at it.
      If pReference.StartIndex > 0 Then
        _NewPortion = CType(CopyPortion(_Portion), Portion)
        _NewPortion.Text = _Portion.Text.Substring(0, pReference.StartIndex)
        _Paragraph.Portions.Insert(pReference.PortionIndex, _NewPortion)
      End If
      ' The original text is cut last, because both copies above took their substrings from the
      ' untruncated text.
      _Portion.Text = _Portion.Text.Substring(pReference.StartIndex, pReference.EndIndex - pReference.StartIndex + 1)

      Return _Portion
    End Function

    ''' <summary>
    ''' Blanks or replaces the referenced range after isolating it into its own portion. Hyperlinks
    ''' are removed from the replacement so it does not keep the link of the text it replaces.
    ''' </summary>
    Friend Sub DeletePortion(ByVal pReference As PresentationShapeTextPortionReference, ByVal pHasReplacementText As Boolean, ByVal pReplacementText As String)
      Dim _TextFrame As TextFrame = Nothing
      Dim _Paragraph As Paragraph = Nothing
      Dim _Portion As Portion = Nothing

      _TextFrame = GetTextFrame(pReference)
      _Paragraph = CType(_TextFrame.Paragraphs(pReference.ParagraphIndex), Paragraph)
      _Portion = IsolatePortion(pReference)
      If pHasReplacementText Then
        _Portion.Text = pReplacementText
        _Portion.PortionFormat.HyperlinkManager.RemoveHyperlinkClick()
        _Portion.PortionFormat.HyperlinkManager.RemoveHyperlinkMouseOver()
      Else
        _Portion.Text = String.Empty
      End If
      ' For AutoShape text without a replacement, the whole shape is removed when its frame holds
      ' a single paragraph with at most one portion. After isolation this happens only when no
      ' split took place, that is when the range covered the whole single portion. Removing part
      ' of a longer text leaves the shape in place.
      If Not pHasReplacementText AndAlso TypeOf pReference Is PresentationAutoShapeTextPortionReference Then
        With _TextFrame
          If .Paragraphs.Count = 1 AndAlso
             .Paragraphs.First.Portions.Count <= 1 Then

            GetSlide(pReference.SlideId).Shapes.Remove(GetShape(pReference))
          End If
        End With
      End If
    End Sub

    ''' <summary>
    ''' Picks the text frame by exact runtime type, not by TypeOf. A type other than the AutoShape
    ''' or SmartArt reference, including any further subclass, throws. For SmartArt the frame
    ''' belongs to the node at NodeIndex in AllNodes.
    ''' </summary>
    Private Function GetTextFrame(ByVal pReference As PresentationShapeTextPortionReference) As TextFrame
      Dim _AutoShape As Aspose.Slides.AutoShape = Nothing
      Dim _SmartArt As Aspose.Slides.SmartArt.SmartArt = Nothing
      Dim _AllNodes As ISmartArtNodeCollection = Nothing
      Dim _ReferenceType As Type = pReference.GetType()

      If _ReferenceType = GetType(PresentationAutoShapeTextPortionReference) Then
        _AutoShape = CType(GetShape(pReference.SlideId, pReference.ShapeId), Aspose.Slides.AutoShape)
        Return _AutoShape.TextFrame
      ElseIf _ReferenceType = GetType(PresentationSmartArtTextPortionReference) Then
        _SmartArt = CType(GetShape(pReference.SlideId, pReference.ShapeId), Aspose.Slides.SmartArt.SmartArt)
        _AllNodes = _SmartArt.AllNodes
        Return CType(_AllNodes(CType(pReference, PresentationSmartArtTextPortionReference).NodeIndex).TextFrame, TextFrame)
      Else
        Throw New Exception("A text frame cannot be queried for reference type '" & pReference.GetType().Name & "'.")
      End If
    End Function

    ''' <summary>
    ''' To set the shape content.
    ''' </summary>
    ''' <param name="pReference">The reference to set the content to</param>
    ''' <param name="pValue">The content to be applied to the shape</param>
    Friend Sub SetShapeContent(ByVal pReference As PresentationShapeReference, ByVal pValue As Object)
      ' Dispatches on the exact runtime type of the reference. Text references take a DataTable, a
      ' Hyperlink or any other value, which is written as its ToString. Nothing is written as an
      ' empty string. Picture references need a Graphic, and chart references need a DataTable.
      Dim _Value As Object = Nothing
      Dim _AspectRatioLocked As Boolean = False
      Dim _PictureFrame As PictureFrame = Nothing
      Dim _PresentationShapePictureReference As PresentationShapePictureReference = Nothing

      Select Case pReference.GetType()
        Case GetType(PresentationShapePictureReference)

          _PresentationShapePictureReference = pReference.CastAs(Of PresentationShapePictureReference)()
          _PictureFrame = CType(GetShape(_PresentationShapePictureReference.SlideId,
                                         _PresentationShapePictureReference.ShapeId), PictureFrame)
          ' Replaces the picture with the Graphic's PNG bytes, clears the alternative text so the
          ' frame no longer matches its tag, and sizes it from the intended pixel size: 400 × 300
          ' pixels become 300 × 225 points.
          With _PictureFrame
            _AspectRatioLocked = .PictureFrameLock.AspectRatioLocked
            ' The aspect-ratio lock is released so width and height can be set on their own, then
            ' restored to its earlier state.
            .PictureFrameLock.AspectRatioLocked = False
            .PictureFormat.Picture.Image = Presentation.Images.AddImage(CType(pValue, Graphic).GetArray(Drawing.Imaging.ImageFormat.Png))
            .AlternativeText = String.Empty
            .Width = Convert.ToSingle(CType(pValue, Graphic).IntendedWidth * 0.75D)
            .Height = Convert.ToSingle(CType(pValue, Graphic).IntendedHeight * 0.75D)
            .PictureFrameLock.AspectRatioLocked = _AspectRatioLocked
          End With
          _PresentationShapePictureReference = Nothing
        Case GetType(PresentationAutoShapeTextPortionReference)

          pReference.CastAs(Of PresentationShapeTextPortionReference)()
          _Value = pValue
          ' A Nothing value is turned into an empty string, so the matched text is removed rather
          ' than the call failing on GetType.
          If _Value Is Nothing Then _Value = String.Empty
          Select Case _Value.GetType()
            Case GetType(DataTable)
              WriteTableToShape(pReference, CType(_Value, DataTable))

            Case GetType(Data.Hyperlink)

              WriteHyperlinkToShape(pReference.CastAs(Of PresentationShapeTextPortionReference), CType(_Value, Data.Hyperlink))
            Case Else

              WriteTextToShape(pReference.CastAs(Of PresentationShapeTextPortionReference), _Value.ToString())
          End Select
        Case GetType(PresentationSmartArtTextPortionReference)

          pReference.CastAs(Of PresentationSmartArtTextPortionReference)()
          _Value = pValue
          If _Value Is Nothing Then _Value = String.Empty
          Select Case _Value.GetType()
            Case GetType(DataTable)

              WriteTableToShape(pReference, CType(_Value, DataTable))
            Case GetType(Data.Hyperlink)

              WriteHyperlinkToShape(pReference.CastAs(Of PresentationSmartArtTextPortionReference), CType(_Value, Data.Hyperlink))
            Case Else

              WriteTextToShape(pReference.CastAs(Of PresentationSmartArtTextPortionReference), _Value.ToString())
          End Select
        Case GetType(PresentationShapeChartReference)

          With pReference.CastAs(Of PresentationShapeChartReference)()
            WriteTableToChart(CType(pReference, PresentationShapeChartReference), CType(pValue, DataTable))
            ' Clearing the alternative text stops a later FindContent call with the same pattern
            ' from matching this chart again.
            .Chart.AlternativeText = String.Empty
          End With
        Case GetType(PresentationShapeTableCellReference)
          ' A DataTable is written as a table starting at this cell. Any other value replaces the
          ' whole cell text, not only the matched part, because table cells are matched as a
          ' whole.
          If pValue IsNot Nothing AndAlso pValue.GetType() = GetType(DataTable) Then
            pReference.CastAs(Of PresentationShapeTableCellReference)()
            WriteTableToShape(pReference, CType(pValue, DataTable))
          Else
            With pReference.CastAs(Of PresentationShapeTableCellReference).Cell
              .TextFrame.Text = If(pValue Is Nothing, String.Empty, pValue.ToString())
            End With
          End If
      End Select
    End Sub

    ''' <summary>
    ''' Replaces the inclusive range StartIndex to EndIndex of the referenced portion with pText and
    ''' keeps the rest of the portion. For example, "Total: X items" with the range on "X" and text
    ''' "42" becomes "Total: 42 items". Multi-line text adds one paragraph per extra line.
    ''' </summary>
    Private Sub WriteTextToShape(ByVal pReference As PresentationShapeTextPortionReference, ByVal pText As String)
      Dim _Portion As Portion = Nothing
      Dim _TextFrame As TextFrame = Nothing
      Dim _Slides As String() = Nothing
      Dim _CumulatedText As String = String.Empty

      _TextFrame = GetTextFrame(pReference)

      ' Equalize all incoming line breaks into line feeds.
      _CumulatedText = pText.Replace(vbCrLf, vbLf).Replace(Chr(13), Chr(10))

      ' Check if the text contains no line breaks.
      If Not _CumulatedText.Contains(vbLf) Then
        _Portion = CType(_TextFrame.Paragraphs(pReference.ParagraphIndex).Portions(pReference.PortionIndex), Portion)
        _Portion.Text = _Portion.Text.Substring(0, pReference.StartIndex) _
                        & _CumulatedText _
                        & If(pReference.EndIndex = _Portion.Text.Length - 1, String.Empty, _Portion.Text.Substring(pReference.EndIndex + 1))
      Else
        ' Splits the text into lines with "◙" as a temporary separator. A "◙" already present in
        ' the text also splits it. _Slides holds one entry per line.
        _Slides = _CumulatedText.Replace(vbLf, "◙").Split("◙"c)

        ' Insert a pargaraph with default content respectively per linebreak.
        For _Index As Integer = 1 To _Slides.Length - 1
          _TextFrame.Paragraphs.Insert(pReference.ParagraphIndex + 1, New Paragraph(CType(_TextFrame.Paragraphs(pReference.ParagraphIndex), Paragraph)))
        Next

        ' Add the default portion to every paragraph that was inserted before.
        For _Index As Integer = 1 To _Slides.Length - 1
          With _TextFrame.Paragraphs(pReference.ParagraphIndex + _Index)
            _Portion = CType(.Portions(pReference.PortionIndex), Portion)
            .Portions.Clear()
            .Portions.Add(_Portion)
            _Portion.Text = _Slides(_Index)
          End With
        Next

        ' The original paragraph receives only the first line in place of the range. Text after
        ' the range stays on this first line: "Total: X items" with "1" and "2" on two lines
        ' becomes "Total: 1 items", followed by a paragraph "2".
        _Portion = CType(_TextFrame.Paragraphs(pReference.ParagraphIndex).Portions(pReference.PortionIndex), Portion)
        _Portion.Text = _Portion.Text.Substring(0, pReference.StartIndex) _
                        & _Slides.First _
                        & If(pReference.EndIndex = _Portion.Text.Length - 1, String.Empty, _Portion.Text.Substring(pReference.EndIndex + 1))
      End If
    End Sub

    ''' <summary>
    ''' Isolates the range so that only the matched characters are replaced by the link's display
    ''' text and become clickable. The neighbouring text keeps no link.
    ''' </summary>
    Private Sub WriteHyperlinkToShape(ByVal pReference As PresentationShapeTextPortionReference, ByVal pHyperlink As Data.Hyperlink)
      Dim _Portion As Portion = Nothing

      _Portion = IsolatePortion(pReference)
      _Portion.Text = pHyperlink.EffectiveText
      _Portion.PortionFormat.HyperlinkManager.SetExternalHyperlinkClick(pHyperlink.Url)
    End Sub

    ''' <summary>
    ''' Collects every place on one slide that matches pPattern, in this order: pictures, charts,
    ''' SmartArt text, AutoShape text, table cells. Pictures and charts must match with their whole
    ''' alternative text, because the pattern is anchored with ^ and $. Text portions produce one
    ''' result per match inside a single portion, so text spread over two portions is not matched.
    ''' Pictures, charts and AutoShapes include shapes inside groups; SmartArt and tables are
    ''' searched among top-level shapes only.
    ''' </summary>
    Friend Function FindContent(ByVal pSlideId As Long, ByVal pPattern As String) As IEnumerable(Of PresentationShapeContent)
      Dim _Slide As IBaseSlide = Nothing
      Dim _Result As New List(Of PresentationShapeContent)
      Dim _SmartArtNodes As New List(Of SmartArtNode)
      Dim _IsMasterSlide As Boolean = False

      _Slide = GetSlide(pSlideId)
      _IsMasterSlide = Me.IsMasterSlide(pSlideId)

      For Each _Shape In GetShapes(_Slide.SlideId)
        If TypeOf _Shape Is PictureFrame AndAlso
           RegularExpressionSupporter.Matches("^" & pPattern & "$", _Shape.AlternativeText) Then

          ' Width and height are divided by 0.75 to turn points back into pixels. A 150-point-wide
          ' frame is recorded as 200.
          _Result.Add(New PresentationShapePictureContent(New PresentationShapePictureReference(pSlideId, _IsMasterSlide, _Shape.OfficeInteropShapeId, _Shape.Width / CSng(75 / 100), _Shape.Height / CSng(75 / 100)),
                                                          ConvertToImage(CType(_Shape, PictureFrame).PictureFormat.Picture.Image.Image),
                                                          _Shape.AlternativeText))
        End If
      Next

      For Each _Shape In GetShapes(_Slide.SlideId)
        If TypeOf _Shape Is Aspose.Slides.Charts.Chart AndAlso
           RegularExpressionSupporter.Matches("^" & pPattern & "$", _Shape.AlternativeText) Then

          _Result.Add(New PresentationShapeTextPortionContent(New PresentationShapeChartReference(pSlideId, _IsMasterSlide, _Shape.OfficeInteropShapeId, CType(_Shape, Chart)), _Shape.AlternativeText))
        End If
      Next

      For Each _Shape As IShape In _Slide.Shapes
        If TypeOf _Shape Is Aspose.Slides.SmartArt.SmartArt Then
          With CType(_Shape, Aspose.Slides.SmartArt.SmartArt)

            ' The node list is rebuilt for every SmartArt shape, so each _NodeIndex is a position
            ' in that shape's AllNodes. GetTextFrame looks nodes up by the same position.
            _SmartArtNodes.Clear()
            For Each _Node In .AllNodes
              _SmartArtNodes.Add(CType(_Node, SmartArtNode))
            Next

            For _NodeIndex As Integer = 0 To _SmartArtNodes.Count - 1
              With _SmartArtNodes.Item(_NodeIndex)
                If .TextFrame IsNot Nothing Then

                  ' One SmartArt result is produced per match per portion. Two matches in one
                  ' portion give two references that share the paragraph and portion indices but
                  ' have different character ranges.
                  For _ParagraphIndex As Integer = 0 To .TextFrame.Paragraphs.Count - 1
                    For _PortionIndex As Integer = 0 To .TextFrame.Paragraphs.Item(_ParagraphIndex).Portions.Count - 1

                      ' Loop all the matches to the patterns.
                      For Each _Match In RegularExpressionSupporter.GetAllMatches(pPattern, .TextFrame.Paragraphs.Item(_ParagraphIndex).Portions.Item(_PortionIndex).Text)

                        ' Add the reference to the result list.
                        _Result.Add(
                          New PresentationShapeTextPortionContent(
                            New PresentationSmartArtTextPortionReference(pSlideId,
                                                                         _IsMasterSlide,
                                                                         CInt(_Shape.OfficeInteropShapeId),
                                                                         _NodeIndex,
                                                                         _ParagraphIndex,
                                                                         _PortionIndex,
                                                                         _Match.Index, _Match.Index + _Match.Length - 1,
                                                                         If(.TextFrame.Paragraphs.Count = 1 AndAlso
                                                                            .TextFrame.Paragraphs.Item(_ParagraphIndex).Portions.Count = 1 AndAlso
                                                                            _Match.Length = .TextFrame.Paragraphs.Item(_ParagraphIndex).Portions.Item(_PortionIndex).Text.Length,
                                                                            True,
                                                                            False)
                                                        ),
                            _Match.Value)
                        )
                      Next

                    Next
                  Next
                End If
              End With
            Next

          End With
        End If
      Next

      ' The same scan for AutoShapes. Because GetShapes flattens groups, AutoShapes inside groups
      ' are matched too, and GetShape can still find them by id.
      For Each _Shape In GetShapes(_Slide.SlideId)
        If TypeOf _Shape Is IAutoShape Then
          With CType(_Shape, IAutoShape)
            If .TextFrame IsNot Nothing Then

              ' Loop all the paragraphs in this shapes text frame.
              For _ParagraphIndex As Integer = 0 To .TextFrame.Paragraphs.Count - 1
                ' Each match is recorded with StartIndex at its index and EndIndex at index +
                ' length − 1. ReferencesFullContent is True only when the match fills the sole
                ' portion of a single-paragraph frame.
                For _PortionIndex As Integer = 0 To .TextFrame.Paragraphs.Item(_ParagraphIndex).Portions.Count - 1

                  ' Loop all the matches to the patterns.
                  For Each _Match In RegularExpressionSupporter.GetAllMatches(pPattern, .TextFrame.Paragraphs.Item(_ParagraphIndex).Portions.Item(_PortionIndex).Text)

                    ' Add the reference to the result list.
                    _Result.Add(
                      New PresentationShapeTextPortionContent(
                        New PresentationAutoShapeTextPortionReference(pSlideId,
                                                                      _IsMasterSlide,
                                                                      CInt(_Shape.OfficeInteropShapeId),
                                                                      _ParagraphIndex,
                                                                      _PortionIndex,
                                                                      _Match.Index, _Match.Index + _Match.Length - 1,
                                                                      If(.TextFrame.Paragraphs.Count = 1 AndAlso
                                                                         .TextFrame.Paragraphs.Item(_ParagraphIndex).Portions.Count = 1 AndAlso
                                                                         _Match.Length = .TextFrame.Paragraphs.Item(_ParagraphIndex).Portions.Item(_PortionIndex).Text.Length,
                                                                         True,
                                                                         False)
                                                    ),
                        _Match.Value)
                    )
                  Next

                Next
              Next
            End If
          End With
        End If
      Next

      ' Table cells are matched on their whole text without anchoring, so any occurrence inside a
      ' cell counts. Each cell gives at most one result, carrying the full cell text.
      For Each _Shape In _Slide.Shapes
        If TypeOf _Shape Is Table Then
          With CType(_Shape, Table)
            For Each _Row In .Rows
              For Each _Cell As ICell In _Row
                If _Cell.TextFrame IsNot Nothing AndAlso
                   _Cell.TextFrame.Text IsNot Nothing AndAlso
                   RegularExpressionSupporter.Matches(pPattern, _Cell.TextFrame.Text) Then

                  _Result.Add(New PresentationShapeTextPortionContent(New PresentationShapeTableCellReference(pSlideId, _IsMasterSlide, CInt(_Shape.OfficeInteropShapeId), CType(_Cell, Cell)), _Cell.TextFrame.Text))
                End If
              Next
            Next
          End With
        End If
      Next

      Return _Result
    End Function

    ''' <summary>
    ''' Fills the chart's embedded workbook from the table. A table that holds only its header rows
    ''' changes nothing. The category axis is detected as a date axis when either primary axis has
    ''' the Date category type. Data cells must be raw values, and a cell of any other type throws
    ''' after earlier cells have already been written.
    ''' </summary>
    Private Sub WriteTableToChart(ByVal pReference As PresentationShapeChartReference, ByVal pTable As DataTable)
      Dim _ChartDataCell As IChartDataCell = Nothing
      Dim _ChartDataWorkbook As ChartDataWorkbook = Nothing
      Dim _CategoryValues As Object() = Nothing
      Dim _CategoryAxisShowsDates As Boolean = False
      Dim _Axes As IAxesManager = Nothing
      Dim _WorksheetName As String = String.Empty

      If Not pTable.IsTableHeaderOnly() Then

        ' The export settings must be of type MicrosoftPowerPointDataTableExportSettings. Their
        ' chart settings prepare the table before any value is read from it.
        pTable.ExportSettings.CastAs(Of MicrosoftPowerPointDataTableExportSettings)().MsoChartSettings.PrepareTable(pTable)
        _ChartDataWorkbook = CType(pReference.Chart.ChartData.ChartDataWorkbook, ChartDataWorkbook)

        ' Find out whether the category axis should contain date values.
        ' In this case, the date must be set in dayserial values.
        _CategoryAxisShowsDates = False
        _Axes = pReference.Chart.Axes
        If _Axes.HorizontalAxis IsNot Nothing AndAlso
           _Axes.HorizontalAxis.CategoryAxisType = CategoryAxisType.Date Then

          _CategoryAxisShowsDates = True
        End If
        If _Axes.VerticalAxis IsNot Nothing AndAlso
           _Axes.VerticalAxis.CategoryAxisType = CategoryAxisType.Date Then

          _CategoryAxisShowsDates = True
        End If
        _Axes = Nothing

        ' Get the category values (first column).
        If _CategoryAxisShowsDates Then
          ' Category values come from column 0, read as dates for a date axis and as strings
          ' otherwise, using the invariant culture.
          _CategoryValues = pTable.GetColumnValues(GetType(Date), 0, System.Globalization.CultureInfo.InvariantCulture)
        Else
          _CategoryValues = pTable.GetColumnValues(GetType(String), 0, System.Globalization.CultureInfo.InvariantCulture)
        End If

        ' Clear the column 0 and write the new values into there.
        _ChartDataWorkbook.Clear(0)
        For _CategoryValueIndex As Integer = 0 To _CategoryValues.Count - 1
          _ChartDataWorkbook.GetCell(0, 1 + _CategoryValueIndex, 0).Value = If(_CategoryValues(_CategoryValueIndex) Is Nothing, Nothing, _CategoryValues(_CategoryValueIndex).ToString)
        Next

        ' Write the values of each row into the cell values (column >=1).
        For _RowIndex As Integer = 0 To pTable.Rows.Count - 1
          With pTable.Rows(_RowIndex)
            For _ColumnIndex As Integer = 1 To .Cells.Count - 1
              ' Table row r and column c ≥ 1 go to worksheet row r, column c, so row 0 receives
              ' the table's first row. A number format is copied only when the cell style provides
              ' one.
              _ChartDataCell = _ChartDataWorkbook.GetCell(0, _RowIndex, _ColumnIndex)
              Select Case .Cells(_ColumnIndex).ValueType
                Case DataTableCellValueType.Raw

                  If .Cells(_ColumnIndex).Value Is Nothing Then
                    _ChartDataCell.Value = Nothing
                  Else
                    _ChartDataCell.Value = .Cells(_ColumnIndex).Value

                    With .Cells(_ColumnIndex).Style
                      If .Format.IsApplicable Then
                        _ChartDataCell.CustomNumberFormat = .Format.Value
                      End If
                    End With
                  End If
                Case Else

                  Throw New Exception("Only raw values can be written to chart data cells.")
              End Select
            Next
          End With
        Next

        ' NOTE:    Only one worksheet is supported.
        Using _WorkbookStream As MemoryStream = pReference.Chart.ChartData.ReadWorkbookStream
          Using _Workbook As New MicrosoftExcelWorkbook(_WorkbookStream.ToArray())
            _WorksheetName = _Workbook.GetWorksheetName(_Workbook.GetWorksheetId(0))
          End Using
        End Using

        ' CellIndexToName takes zero-based row and column, so a table of 4 rows and 3 columns
        ' gives the range A1:C4 on that worksheet.
        pReference.Chart.ChartData.SetRange("'" & _WorksheetName & "'!A1:" & Aspose.Cells.CellsHelper.CellIndexToName(pTable.Rows.Count - 1, pTable.Columns.Count - 1))

        ' Set the Chart Category values.
        For _CategoryValueIndex As Integer = 0 To _CategoryValues.Count - 1
          If _CategoryAxisShowsDates AndAlso
             _CategoryValues(_CategoryValueIndex) IsNot Nothing Then

            _ChartDataWorkbook.GetCell(0, 1 + _CategoryValueIndex, 0).Value = CDate(_CategoryValues(_CategoryValueIndex)).ToOADate
          Else
            _ChartDataWorkbook.GetCell(0, 1 + _CategoryValueIndex, 0).Value = _CategoryValues(_CategoryValueIndex)
          End If
        Next

        ' Axis bounds, colours and the title are applied last, after the data and the range are in
        ' place.
        ApplyChartSettings(pReference.Chart, pTable.ExportSettings.CastAs(Of MicrosoftPowerPointDataTableExportSettings)().MsoChartSettings)

      End If
    End Sub

    ''' <summary>
    ''' Writes the table into a PowerPoint table, either a new one or an existing one chosen by the
    ''' export settings. The steps run in a fixed order: content, styles, horizontal merges, column
    ''' widths, row heights, vertical merges. Styles go onto the paragraphs the content step
    ''' created. Widths are measured after horizontal merges, so merged cells are left out of the
    ''' measurement.
    ''' </summary>
    Private Sub WriteTableToShape(ByVal pReference As PresentationShapeReference, ByVal pTable As DataTable)

      ' Determine the reference table.
      Dim _Slide As Slide = Nothing
      Dim _Shape As Shape = Nothing
      Dim _Table As Aspose.Slides.Table = Nothing
      Dim _Row As DataTableRow = Nothing
      Dim _Cell As DataTableCell = Nothing
      Dim _MsoSettings As MicrosoftPowerPointDataTableExportSettings = Nothing
      Dim _RowHeights As New List(Of Double)
      Dim _ColumnWidths As New List(Of Double)
      Dim _RowOffset As Integer = Integer.MinValue
      Dim _ColumnOffset As Integer = Integer.MinValue
      Dim _HeaderRowOffset As Integer = Integer.MinValue
      Dim _BodyRowOffset As Integer = Integer.MinValue

      _Slide = CType(GetSlide(pReference.SlideId), Slide)
      _Shape = GetShape(pReference.SlideId, pReference.ShapeId)
      _MsoSettings = pTable.ExportSettings.CastAs(Of MicrosoftPowerPointDataTableExportSettings)()

      If _MsoSettings.InsertionMode = MicrosoftPowerPointPresentationDataTableInsertionMode.WriteIntoExistingTable Then
        ' Existing-table mode needs a table cell reference, because the target table and the row
        ' and column offsets come from the referenced cell.
        With CType(pReference, PresentationShapeTableCellReference).Cell
          _Table = CType(.Table, Aspose.Slides.Table)
          _RowOffset = .FirstRowIndex
          _ColumnOffset = .FirstColumnIndex
          Select Case _MsoSettings.ExistingTableInsertionMode
            Case MicrosoftPowerPointPresentationDataTableExistingTableInsertionMode.Overwrite

              ' The number of available rows of the template must be at least the same
              ' as the number of rows to be written.
              If _RowOffset + pTable.Rows.Count > _Table.Rows.Count Then
                Throw New Exception("When 'Overwrite' is being used to write a table into an existing table, the number of rows must be sufficient to hold the table to be written.")
              End If

              ' Every row in the template must provide enough column cells to hold the table
              ' to be written, otherwise, the merging will fail.
              For _RowIndex As Integer = 0 To pTable.Rows.Count - 1
                ' Each template row must have exactly as many cells as the matching data row, not
                ' just as many or more.
                If _Table.Rows(_RowIndex + _RowOffset).Count <> pTable.Rows(_RowIndex).Cells.Count Then
                  Throw New Exception("The number of columns of the table to write to needs to be exactly the same as the number of columns in the exported table.")
                End If
              Next

            Case MicrosoftPowerPointPresentationDataTableExistingTableInsertionMode.InsertRows

              ' In this mode, the table must contain n rows followed by 1 body row.
              ' This is necessary because, every row contains the reference used in
              ' the original chart.
              If _Table.Rows.Count < _RowOffset + 2 Then
                Throw New Exception("When 'Insert Rows' is used, the table in the template requires two rows; one row that contains the references to the report element and is used as template row for every header row and one row directly below that is used as template row for every body row.")
              End If

              For _TemplateRowIndex As Integer = 0 To 1
                If _Table.Rows(_RowOffset + _TemplateRowIndex).Count <> pTable.Rows.First.Cells.Count Then
                  Throw New Exception("Each row in the template is required to have the exact number of columns of the exported table.")
                End If
              Next

              ' Remove no required header or body row.
              _HeaderRowOffset = _RowOffset
              _BodyRowOffset = _RowOffset + 1
              ' Unused templates are removed first. Without body rows the body template goes.
              ' Without header rows the header template goes, and the body template moves up to
              ' the start row. With neither, both rows are removed.
              If pTable.HasHeaderRows AndAlso Not pTable.HasBodyRows Then
                _Table.Rows.RemoveAt(_BodyRowOffset, True)
                _HeaderRowOffset = _RowOffset
              End If
              If Not pTable.HasHeaderRows AndAlso pTable.HasBodyRows Then
                _Table.Rows.RemoveAt(_HeaderRowOffset, True)
                _BodyRowOffset = _RowOffset
              End If
              If Not pTable.HasHeaderRows AndAlso Not pTable.HasBodyRows Then
                _Table.Rows.RemoveAt(_RowOffset, True)
                _Table.Rows.RemoveAt(_RowOffset, True)
              End If

              ' Insert additional rows to reserve enough space for the table.
              For _RowIndex As Integer = 1 To pTable.GetHeaderRowCount() - 1
                _Table.Rows.InsertClone(_HeaderRowOffset + 1, _Table.Rows.Item(_HeaderRowOffset), True)
                _BodyRowOffset += 1
              Next
              For _RowIndex As Integer = 1 To pTable.GetBodyRowCount() - 1
                _Table.Rows.InsertClone(_BodyRowOffset + 1, _Table.Rows.Item(_BodyRowOffset), True)
              Next
          End Select
        End With
      End If

      ' In case the table shall be inserted in a new table, set the properties of
      ' the new table.
      If _MsoSettings.InsertionMode = MicrosoftPowerPointPresentationDataTableInsertionMode.CreateNewTable Then
        For Each _Ignore In pTable.Rows
          _RowHeights.Add(1)
        Next
        For Each _Ignore In pTable.Columns
          _ColumnWidths.Add(100)
        Next
        _Table = CType(_Slide.Shapes.AddTable(_Shape.X, _Shape.Y, _ColumnWidths.ToArray(), _RowHeights.ToArray()), Aspose.Slides.Table)
        _Table.StylePreset = TableStylePreset.MediumStyle2

        Me.DeleteShape(pReference, False, String.Empty)

        _RowOffset = 0
        _ColumnOffset = 0
      End If

      ' Write the content into the table.
      For _RowIndex As Integer = 0 To pTable.Rows.Count - 1
        With pTable.Rows(_RowIndex)
          For _ColumnIndex As Integer = 0 To .Cells.Count - 1
            _Cell = .Cells(_ColumnIndex)
            With _Cell
              Select Case .ValueType
                Case DataTableCellValueType.Raw

                  ' Raw values are written as their display text. An offset from existing-table
                  ' mode shifts every target row and column.
                  _Table.Rows(_RowOffset + _RowIndex).AsICellCollection(_ColumnOffset + _ColumnIndex).TextFrame.Text = _Cell.GetDisplayValue
                Case DataTableCellValueType.Html

                  ' HTML replaces all paragraphs. A Nothing value becomes a 1-point non-breaking
                  ' space, so the cell still has a paragraph but stays as low as possible.
                  _Table.Rows(_RowOffset + _RowIndex).AsICellCollection(_ColumnOffset + _ColumnIndex).TextFrame.Paragraphs.Clear()
                  _Table.Rows(_RowOffset + _RowIndex).AsICellCollection(_ColumnOffset + _ColumnIndex).TextFrame.Paragraphs.AddFromHtml(If(.Value Is Nothing, "<div style='font-size:1pt;'>&nbsp;</div>", .Value.ToString()))
                Case DataTableCellValueType.Hyperlink
                  With _Table.Rows(_RowOffset + _RowIndex).AsICellCollection(_ColumnOffset + _ColumnIndex).TextFrame
                    .Text = _Cell.GetDisplayValue
                    ' The link goes on the first portion of the first paragraph, which the Text
                    ' assignment just above produced.
                    .Paragraphs.First.Portions.First.PortionFormat.HyperlinkManager.SetExternalHyperlinkClick(_Cell.HyperlinkUrl)
                  End With

                Case DataTableCellValueType.Image

                  Throw New Exception("Images cannot be the content of a table cell in Microsoft PowerPoint.")

                Case DataTableCellValueType.Graphic

                  Throw New Exception("Graphics cannot be the content of a table cell in Microsoft PowerPoint.")
              End Select

              ' Indentation is 20 points per level, so level 2 gives 40 points. It is applied only
              ' when no horizontal alignment is set or when the alignment is left or justified.
              If .IndentLevel > 0 Then
                For Each _Paragraph As Paragraph In _Table.Rows(_RowOffset + _RowIndex).AsICellCollection(_ColumnOffset + _ColumnIndex).TextFrame.Paragraphs

                  If Not _Cell.Style.HorizontalContentAlignment.IsApplicable OrElse
                     _Cell.Style.HorizontalContentAlignment.Value = HorizontalContentAlignment.Left OrElse
                     _Cell.Style.HorizontalContentAlignment.Value = HorizontalContentAlignment.Justified Then

                    _Paragraph.ParagraphFormat.Indent = CSng(20 * .IndentLevel)
                  End If
                Next
              End If

            End With
          Next
        End With
      Next

      ' Apply the styles to the table.
      For _RowIndex As Integer = 0 To pTable.Rows.Count - 1
        ' Styles are applied after all content is written, because SetStyle formats the paragraphs
        ' and portions that already exist in each cell.
        With pTable.Rows(_RowIndex)
          For _ColumnIndex As Integer = 0 To .Cells.Count - 1
            With .Cells(_ColumnIndex)
              SetStyle(CType(_Table.Rows(_RowOffset + _RowIndex).AsICellCollection(_ColumnOffset + _ColumnIndex), Cell), .Style)
            End With
          Next
        End With
      Next

      ' Merge the cells horizontally according to the report element merge status.
      For _RowIndex As Integer = 0 To pTable.Rows.Count - 1
        For _ColumnIndex As Integer = 0 To pTable.Rows(_RowIndex).Cells.Count - 1
          _Cell = pTable.Rows(_RowIndex).Cells(_ColumnIndex)
          If _Cell.MergeHorizontally Then
            MergeCellsHorizontally(_Table, _RowOffset + _RowIndex, _ColumnOffset + _ColumnIndex, _Cell.MergedCellCount)
            With _Table.Rows(_RowOffset + _RowIndex).AsICellCollection(_ColumnOffset + _ColumnIndex)
              For Each _Paragraph As Paragraph In .TextFrame.Paragraphs
                _Paragraph.ParagraphFormat.Alignment = ConvertToTextAlignment(_Cell.HorizontallyMergedCellsContentAlignment)
              Next
            End With
          End If
        Next
      Next

      ' Set the column widths.
      For _ColumnIndex As Integer = 0 To pTable.Columns.Count - 1
        With pTable.Columns(_ColumnIndex)
          Select Case .WidthType
            Case DataTableColumnWidthType.Automatic

              _Table.Columns(_ColumnOffset + _ColumnIndex).Width = CalculateAutomaticColumnWidth(_Table, _ColumnIndex)
            Case DataTableColumnWidthType.PixelsFromExpression

              _Table.Columns(_ColumnOffset + _ColumnIndex).Width = ConvertPixelsToPoints(.EvaluateWidthExpression())
          End Select
        End With
      Next

      ' Set the row heights.
      For _RowIndex As Integer = 0 To pTable.Rows.Count - 1

        _Row = pTable.Rows(_RowIndex)

        Select Case _Row.HeightType
          ' Automatic rows drop their minimum height. Empty cells are shrunk to a 1-point font so
          ' they do not keep the row tall.
          Case DataTableRowHeightType.Automatic
            With _Table.Rows(_RowOffset + _RowIndex)
              .MinimalHeight = 0
              For Each _TableCell As ICell In .AsICellCollection
                If IsEmptyTableCell(_TableCell) Then
                  ClearTableCell(_TableCell)
                End If
              Next
            End With
          Case DataTableRowHeightType.PixelsFromExpression

            ' Fixed rows get their minimum height in points. Empty cells are shrunk only when the
            ' row is taller than that minimum.
            With _Table.Rows(_RowOffset + _RowIndex)
              .MinimalHeight = ConvertPixelsToPoints(_Row.EvaluateHeightExpression)
              If .Height > .MinimalHeight Then
                For Each _TableCell As ICell In .AsICellCollection
                  If IsEmptyTableCell(_TableCell) Then
                    ClearTableCell(_TableCell)
                  End If
                Next
              End If
            End With
        End Select

      Next

      ' Merge the cells vertically according to the report element merge status.
      For _RowIndex As Integer = 0 To pTable.Rows.Count - 1
        For _ColumnIndex As Integer = 0 To pTable.Rows(_RowIndex).Cells.Count - 1
          _Cell = pTable.Rows(_RowIndex).Cells(_ColumnIndex)
          If _Cell.MergeVertically Then
            MergeCellsVertically(_Table, _RowOffset + _RowIndex, _ColumnOffset + _ColumnIndex, _Cell.MergedCellCount)
            _Table.Rows(_RowOffset + _RowIndex).AsICellCollection(_ColumnOffset + _ColumnIndex).TextFrame.TextFrameFormat.AnchoringType = ConvertToTextAnchorType(_Cell.VerticallyMergedCellsContentAlignment)
          End If
        Next
      Next
    End Sub

    ''' <summary>
    ''' Calculates the optimal column width by creating an auto-shape and inserting the column contents into here. The width that the auto-fit set is used for the column width.
    ''' </summary>
    ''' <param name="pTable">The table to get the column width for.</param>
    ''' <param name="pColumnIndex">The column index to get the width for.</param>
    ''' <returns>The column width in points.</returns>
    Private Function CalculateAutomaticColumnWidth(ByVal pTable As Aspose.Slides.Table, ByVal pColumnIndex As Integer) As Double
      ' Measures with a temporary auto-fitting, non-wrapping rectangle on the first slide, so the
      ' presentation needs at least one slide. For each unmerged cell, the cell's margins and
      ' copies of its paragraphs are put into the rectangle and the width it reaches is compared.
      ' The widest wins, plus 3 points. With no unmerged cell, the result stays near
      ' Double.MinValue.
      Dim _AutoShape As IAutoShape = Nothing
      Dim _Cell As ICell = Nothing
      Dim _Result As Double = Double.MinValue

      _AutoShape = Presentation.Slides.First.Shapes.AddAutoShape(ShapeType.Rectangle, 0, 0, 50, 50)
      With _AutoShape.TextFrame.TextFrameFormat
        .AutofitType = TextAutofitType.Shape
        .WrapText = NullableBool.False
      End With
      For Each _Row As IRow In pTable.Rows
        _Cell = _Row.AsICellCollection.Item(pColumnIndex)

        If Not _Cell.IsMergedCell Then
          _AutoShape.TextFrame.Paragraphs.Clear()
          With _AutoShape.TextFrame.TextFrameFormat
            .MarginLeft = _Cell.MarginLeft
            .MarginRight = _Cell.MarginRight
          End With
          For Each _Paragraph As IParagraph In _Cell.TextFrame.Paragraphs
            _AutoShape.TextFrame.Paragraphs.Add(New Paragraph(CType(_Paragraph, Paragraph)))
          Next
          If _AutoShape.Width > _Result Then
            _Result = _AutoShape.Width
          End If
        End If
      Next

      ' The temporary rectangle is removed, so the measurement leaves no shape behind on the first
      ' slide.
      Me.Presentation.Slides.First.Shapes.Remove(_AutoShape)

      Return _Result + 3
    End Function

    ''' <summary>
    ''' Merges the cell with the MergedCellCount − 1 cells below it. Starting at row 2 with a count
    ''' of 3 covers rows 2 to 4. Only the first cell's paragraphs, copied beforehand, are put back,
    ''' so the text of the absorbed cells is dropped. A count of 1 or less merges nothing but still
    ''' rebuilds the paragraphs.
    ''' </summary>
    Private Function MergeCellsVertically(ByVal pTable As Aspose.Slides.Table, ByVal pRowIndex As Integer, ByVal pColumnIndex As Integer, ByVal pMergedCellCount As Integer) As Aspose.Slides.Cell
      Dim _Result As Aspose.Slides.Cell = Nothing
      Dim _MergedParagraphs As New List(Of Aspose.Slides.Paragraph)

      _Result = CType(pTable.Rows.Item(pRowIndex).AsICellCollection.Item(pColumnIndex), Aspose.Slides.Cell)
      For Each _Paragraph As IParagraph In _Result.TextFrame.Paragraphs
        _MergedParagraphs.Add(New Aspose.Slides.Paragraph(CType(_Paragraph, Aspose.Slides.Paragraph)))
      Next
      For _Index As Integer = 1 To pMergedCellCount - 1
        _Result = CType(pTable.MergeCells(_Result, pTable.Rows.Item(pRowIndex + _Index).AsICellCollection.Item(pColumnIndex), True), Aspose.Slides.Cell)
      Next
      _Result.TextFrame.Paragraphs.Clear()
      For Each _Paragraph As Aspose.Slides.Paragraph In _MergedParagraphs
        _Result.TextFrame.Paragraphs.Add(_Paragraph)
      Next

      Return _Result
    End Function

    ''' <summary>
    ''' The horizontal counterpart: merges the cell with the MergedCellCount − 1 cells to its right
    ''' and keeps only the first cell's paragraphs.
    ''' </summary>
    Private Function MergeCellsHorizontally(ByVal pTable As Aspose.Slides.Table, ByVal pRowIndex As Integer, ByVal pColumnIndex As Integer, ByVal pMergedCellCount As Integer) As Aspose.Slides.Cell
      Dim _Result As Aspose.Slides.Cell = Nothing
      Dim _MergedParagraphs As New List(Of Aspose.Slides.Paragraph)

      _Result = CType(pTable.Rows.Item(pRowIndex).AsICellCollection.Item(pColumnIndex), Aspose.Slides.Cell)
      For Each _Paragraph As IParagraph In _Result.TextFrame.Paragraphs
        _MergedParagraphs.Add(New Aspose.Slides.Paragraph(CType(_Paragraph, Aspose.Slides.Paragraph)))
      Next
      For _Index As Integer = 1 To pMergedCellCount - 1
        _Result = CType(pTable.MergeCells(_Result, pTable.Rows.Item(pRowIndex).AsICellCollection.Item(pColumnIndex + _Index), True), Aspose.Slides.Cell)
      Next
      _Result.TextFrame.Paragraphs.Clear()
      For Each _Paragraph As Aspose.Slides.Paragraph In _MergedParagraphs
        _Result.TextFrame.Paragraphs.Add(_Paragraph)
      Next

      Return _Result
    End Function

    ''' <summary>
    ''' A cell without a text frame counts as not empty, so ClearTableCell, which needs a text
    ''' frame, is only called on cells that have one.
    ''' </summary>
    Private Function IsEmptyTableCell(ByVal pCell As ICell) As Boolean
      If pCell.TextFrame Is Nothing Then
        Return False
      ElseIf pCell.TextFrame.Text = String.Empty Then
        Return True
      Else
        Return False
      End If
    End Function

    ''' <summary>
    ''' Setting Text after clearing is relied on to leave one paragraph with one portion, and that
    ''' portion gets a 1-point font so the empty line takes almost no height.
    ''' </summary>
    Private Sub ClearTableCell(ByVal pCell As ICell)
      pCell.TextFrame.Paragraphs.Clear()
      pCell.TextFrame.Text = String.Empty
      pCell.TextFrame.Paragraphs.First.Portions.First.PortionFormat.FontHeight = 1
    End Sub

    ''' <summary>
    ''' Applies each style property only when it is marked applicable and leaves the rest as the
    ''' template or preset set them. A Nothing style changes nothing. Font properties go on every
    ''' portion. Alignment is set inside the portion loop, so a paragraph without portions keeps its
    ''' alignment.
    ''' </summary>
    Private Sub SetStyle(ByVal pCell As Aspose.Slides.Cell, ByVal pStyle As EffectiveDataTableCellStyle)
      If pStyle IsNot Nothing Then
        For Each _Paragraph As IParagraph In pCell.TextFrame.Paragraphs
          For Each _Portion As IPortion In _Paragraph.Portions

            With pStyle
              If .FontName.IsApplicable Then _Portion.PortionFormat.LatinFont = New Aspose.Slides.FontData(.FontName.Value)
              If .FontSize.IsApplicable Then _Portion.PortionFormat.FontHeight = .FontSize.Value
              If .FontBold.IsApplicable Then _Portion.PortionFormat.FontBold = If(.FontBold.Value = True, NullableBool.True, NullableBool.False)
              If .FontItalic.IsApplicable Then _Portion.PortionFormat.FontItalic = If(.FontItalic.Value = True, NullableBool.True, NullableBool.False)
              If .FontUnderlined.IsApplicable Then _Portion.PortionFormat.FontUnderline = If(.FontUnderlined.Value = True, TextUnderlineType.Single, TextUnderlineType.None)
              If .TextColor.IsApplicable Then
                _Portion.PortionFormat.FillFormat.FillType = FillType.Solid
                _Portion.PortionFormat.FillFormat.SolidFillColor.Color = .TextColor.Value
                ' Makes a hyperlink in the portion take the portion's text colour rather than its
                ' own colour source.
                If _Portion.PortionFormat.HyperlinkClick IsNot Nothing Then
                  _Portion.PortionFormat.HyperlinkClick.ColorSource = HyperlinkColorSource.PortionFormat
                End If
              End If
            End With

            If pStyle.HorizontalContentAlignment.IsApplicable Then _Paragraph.ParagraphFormat.Alignment = ConvertToTextAlignment(pStyle.HorizontalContentAlignment.Value)
          Next
        Next

        If pStyle.WrapText.IsApplicable Then pCell.TextFrame.TextFrameFormat.WrapText = If(pStyle.WrapText.Value = True, NullableBool.True, NullableBool.False)
        If pStyle.VerticalContentAlignment.IsApplicable Then pCell.TextAnchorType = ConvertToTextAnchorType(pStyle.VerticalContentAlignment.Value)

        ' A background pattern sets both the fill type and the pattern style. For example,
        ' horizontal stripes give a pattern fill with horizontal lines, while solid gives a solid
        ' fill with no pattern style.
        If pStyle.BackgroundPattern.IsApplicable Then
          pCell.CellFormat.FillFormat.FillType = ConvertToFillType(pStyle.BackgroundPattern.Value)
          pCell.CellFormat.FillFormat.PatternFormat.PatternStyle = ConvertToPatternType(pStyle.BackgroundPattern.Value)
        End If
        If pStyle.BackgroundColor.IsApplicable Then
          ' Without a pattern style the colour becomes the solid fill. With stripes it becomes the
          ' pattern's foreground over an empty background colour.
          Select Case pCell.CellFormat.FillFormat.PatternFormat.PatternStyle
            Case PatternStyle.NotDefined
              pCell.CellFormat.FillFormat.SolidFillColor.Color = pStyle.BackgroundColor.Value
            Case Else
              pCell.CellFormat.FillFormat.PatternFormat.BackColor.Color = Drawing.Color.Empty
              pCell.CellFormat.FillFormat.PatternFormat.ForeColor.Color = pStyle.BackgroundColor.Value
          End Select
        End If

        ' Each border's line type sets a style and a dash together: dashed gives a single line
        ' with dashes, double gives a thin-thin line drawn solid. Width and colour are set
        ' separately.
        If pStyle.TopBorderLineType.IsApplicable Then
          pCell.CellFormat.BorderTop.Style = ConvertToLineStyle(pStyle.TopBorderLineType.Value)
          pCell.CellFormat.BorderTop.DashStyle = ConvertToLineDashStyle(pStyle.TopBorderLineType.Value)
        End If
        If pStyle.TopBorderWidth.IsApplicable Then pCell.CellFormat.BorderTop.Width = pStyle.TopBorderWidth.Value
        If pStyle.TopBorderColor.IsApplicable Then
          pCell.CellFormat.BorderTop.FillFormat.FillType = FillType.Solid
          pCell.CellFormat.BorderTop.FillFormat.SolidFillColor.Color = pStyle.TopBorderColor.Value
        End If

        If pStyle.BottomBorderLineType.IsApplicable Then
          pCell.CellFormat.BorderBottom.Style = ConvertToLineStyle(pStyle.BottomBorderLineType.Value)
          pCell.CellFormat.BorderBottom.DashStyle = ConvertToLineDashStyle(pStyle.BottomBorderLineType.Value)
        End If
        If pStyle.BottomBorderWidth.IsApplicable Then pCell.CellFormat.BorderBottom.Width = pStyle.BottomBorderWidth.Value
        If pStyle.BottomBorderColor.IsApplicable Then
          pCell.CellFormat.BorderBottom.FillFormat.FillType = FillType.Solid
          pCell.CellFormat.BorderBottom.FillFormat.SolidFillColor.Color = pStyle.BottomBorderColor.Value
        End If

        If pStyle.LeftBorderLineType.IsApplicable Then
          pCell.CellFormat.BorderLeft.Style = ConvertToLineStyle(pStyle.LeftBorderLineType.Value)
          pCell.CellFormat.BorderLeft.DashStyle = ConvertToLineDashStyle(pStyle.LeftBorderLineType.Value)
        End If
        If pStyle.LeftBorderWidth.IsApplicable Then pCell.CellFormat.BorderLeft.Width = pStyle.LeftBorderWidth.Value
        If pStyle.LeftBorderColor.IsApplicable Then
          pCell.CellFormat.BorderLeft.FillFormat.FillType = FillType.Solid
          pCell.CellFormat.BorderLeft.FillFormat.SolidFillColor.Color = pStyle.LeftBorderColor.Value
        End If

        If pStyle.RightBorderLineType.IsApplicable Then
          pCell.CellFormat.BorderRight.Style = ConvertToLineStyle(pStyle.RightBorderLineType.Value)
          pCell.CellFormat.BorderRight.DashStyle = ConvertToLineDashStyle(pStyle.RightBorderLineType.Value)
        End If
        If pStyle.RightBorderWidth.IsApplicable Then pCell.CellFormat.BorderRight.Width = pStyle.RightBorderWidth.Value
        If pStyle.RightBorderColor.IsApplicable Then
          pCell.CellFormat.BorderRight.FillFormat.FillType = FillType.Solid
          pCell.CellFormat.BorderRight.FillFormat.SolidFillColor.Color = pStyle.RightBorderColor.Value
        End If

        ' Padding is given in pixels and stored as margins in points: 8 pixels become 6 points.
        If pStyle.TopPadding.IsApplicable Then pCell.MarginTop = ConvertPixelsToPoints(pStyle.TopPadding.Value)
        If pStyle.BottomPadding.IsApplicable Then pCell.MarginBottom = ConvertPixelsToPoints(pStyle.BottomPadding.Value)
        If pStyle.LeftPadding.IsApplicable Then pCell.MarginLeft = ConvertPixelsToPoints(pStyle.LeftPadding.Value)
        If pStyle.RightPadding.IsApplicable Then pCell.MarginRight = ConvertPixelsToPoints(pStyle.RightPadding.Value)
      End If
    End Sub

    ''' <summary>
    ''' Saves the Aspose image as PNG bytes and decodes them into a GDI+ image, so the caller gets
    ''' an image independent of the presentation. The caller must dispose it.
    ''' </summary>
    Private Function ConvertToImage(ByVal pImage As Aspose.Slides.IImage) As Image
      Using _Stream As New MemoryStream()
        pImage.Save(_Stream, Aspose.Slides.ImageFormat.Png)
        Return ImageSupporter.ConvertToImage(_Stream.ToArray())
      End Using
    End Function

    ''' <summary>
    ''' Encodes a GDI+ image as PNG bytes, the form AddImage takes.
    ''' </summary>
    Private Function ConvertToBuffer(ByVal pImage As Drawing.Image) As Byte()
      Using _Stream As New MemoryStream()
        pImage.Save(_Stream, Drawing.Imaging.ImageFormat.Png)
        Return _Stream.ToArray()
      End Using
    End Function

    Private Shared Function ConvertPixelsToPoints(ByVal pPixels As Integer) As Double
      ' 72 points per inch over 96 pixels per inch gives 0.75, so 20 pixels become 15 points.
      Return pPixels * 0.75
    End Function

    Private Shared Function ConvertCentimetersToPoints(ByVal pCentimeters As Decimal) As Double
      ' 72 points per inch over 2.54 cm per inch gives about 28.346 points per centimetre, so 1 cm
      ' is 28.346 points.
      Return CDbl(pCentimeters) * 28.346
    End Function

    ''' <summary>
    ''' Maps top, middle and bottom to Aspose anchoring. Any other value throws.
    ''' </summary>
    Private Shared Function ConvertToTextAnchorType(ByVal pAlignment As VerticalContentAlignment) As TextAnchorType
      Select Case pAlignment
        Case VerticalContentAlignment.Top
          Return TextAnchorType.Top
        Case VerticalContentAlignment.Middle
          Return TextAnchorType.Center
        Case VerticalContentAlignment.Bottom
          Return TextAnchorType.Bottom
        Case Else
          Throw New Exception("The vertical content alignment '" & pAlignment.ToString() & "' is not supported.")
      End Select
    End Function

    ''' <summary>
    ''' Maps the four horizontal alignments to Aspose text alignment. Any other value throws.
    ''' </summary>
    Private Shared Function ConvertToTextAlignment(ByVal pAlignment As HorizontalContentAlignment) As TextAlignment
      Select Case pAlignment
        Case HorizontalContentAlignment.Left
          Return TextAlignment.Left
        Case HorizontalContentAlignment.Centered
          Return TextAlignment.Center
        Case HorizontalContentAlignment.Right
          Return TextAlignment.Right
        Case HorizontalContentAlignment.Justified
          Return TextAlignment.Justify
        Case Else
          Throw New Exception("The horizontal content alignment '" & pAlignment.ToString() & "' is not supported.")
      End Select
    End Function

    ''' <summary>
    ''' Maps patterns to fill types: none gives no fill, solid gives a solid fill, the four stripe
    ''' kinds give a pattern fill, and any other value throws.
    ''' </summary>
    Private Shared Function ConvertToFillType(ByVal pPattern As TexturePattern) As FillType
      Select Case pPattern
        Case TexturePattern.None
          Return FillType.NoFill
        Case TexturePattern.Solid
          Return FillType.Solid
        Case TexturePattern.HorizontalStripes, TexturePattern.VerticalStripes, TexturePattern.DiagonalUpwardStripes, TexturePattern.DiagonalDownwardStripes
          Return FillType.Pattern
        Case Else
          Throw New Exception("The texture pattern '" & pPattern.ToString() & "' is not supported.")
      End Select
    End Function

    ''' <summary>
    ''' Only stripe patterns get a pattern style. None, solid and any other value return NotDefined,
    ''' which makes SetStyle put a background colour into the solid fill.
    ''' </summary>
    Private Shared Function ConvertToPatternType(ByVal pPattern As TexturePattern) As PatternStyle
      Select Case pPattern
        Case TexturePattern.HorizontalStripes
          Return PatternStyle.Horizontal
        Case TexturePattern.VerticalStripes
          Return PatternStyle.Vertical
        Case TexturePattern.DiagonalUpwardStripes
          Return PatternStyle.WideUpwardDiagonal
        Case TexturePattern.DiagonalDownwardStripes
          Return PatternStyle.WideDownwardDiagonal
        Case Else
          Return PatternStyle.NotDefined
      End Select
    End Function

    ''' <summary>
    ''' Solid, dotted and dashed single lines all map to a single line, and the dash is chosen by
    ''' ConvertToLineDashStyle. A double solid line maps to thin-thin. Any other type throws.
    ''' </summary>
    Private Shared Function ConvertToLineStyle(ByVal pBorderLineType As LineType) As LineStyle
      Select Case pBorderLineType
        Case LineType.None
          Return LineStyle.NotDefined
        Case LineType.SingleSolid, LineType.SingleDotted, LineType.SingleDashed
          Return LineStyle.Single
        Case LineType.DoubleSolid
          Return LineStyle.ThinThin
        Case Else
          Throw New Exception("The line type '" & pBorderLineType.ToString() & "' is not supported.")
      End Select

    End Function

    ''' <summary>
    ''' Chooses the dash that goes with ConvertToLineStyle: solid for single and double solid lines,
    ''' dash for dashed, dot for dotted, not defined for none.
    ''' </summary>
    Private Shared Function ConvertToLineDashStyle(ByVal pBorderLineType As LineType) As LineDashStyle
      Select Case pBorderLineType
        Case LineType.None
          Return LineDashStyle.NotDefined
        Case LineType.SingleSolid, LineType.DoubleSolid
          Return LineDashStyle.Solid
        Case LineType.SingleDashed
          Return LineDashStyle.Dash
        Case LineType.SingleDotted
          Return LineDashStyle.Dot
        Case Else
          Throw New Exception("The line type '" & pBorderLineType.ToString() & "' is not supported.")
      End Select
    End Function

    Protected Sub Dispose() Implements IDisposable.Dispose
      ' Disposing only closes the presentation. Because Close checks for Nothing, disposing twice
      ' or after Close does no harm.
      Me.Close()
    End Sub

  End Class

End Namespace
