' Stand-in for the paid presentation library: shapes, text, tables, charts and SmartArt
' (namespaces Aspose.Slides, .Charts, .SmartArt), as views on the slide's Open XML elements.
Imports System.Drawing
Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports A = DocumentFormat.OpenXml.Drawing
Imports P = DocumentFormat.OpenXml.Presentation
Imports DGM = DocumentFormat.OpenXml.Drawing.Diagrams

Namespace Aspose.Slides

  Public Interface IShape
    ReadOnly Property OfficeInteropShapeId As Long
    Property AlternativeText As String
    ReadOnly Property X As Single
    ReadOnly Property Y As Single
    ReadOnly Property Width As Single
    ReadOnly Property Height As Single
  End Interface

  Public Interface IAutoShape
    Inherits IShape
    ReadOnly Property TextFrame As ITextFrame
    Function AddTextFrame(pText As String) As ITextFrame
  End Interface

  Public Interface IPictureFrame
    Inherits IShape
  End Interface

  Public Interface ITable
    Inherits IShape
  End Interface

  Public Interface IShapeCollection
    Inherits IEnumerable(Of IShape)
    Sub Remove(pShape As IShape)
    Function AddAutoShape(pType As ShapeType, pX As Single, pY As Single, pWidth As Single, pHeight As Single) As IAutoShape
    Function AddPictureFrame(pType As ShapeType, pX As Single, pY As Single, pWidth As Single, pHeight As Single, pImage As IPPImage) As IPictureFrame
    Function AddTable(pX As Single, pY As Single, pColumnWidths As Double(), pRowHeights As Double()) As ITable
  End Interface

  ''' <summary>The shapes of a slide's shape tree (or of a group).</summary>
  Public Class ShapeCollection
    Implements IShapeCollection

    Private ReadOnly Slide As BaseSlide
    Private ReadOnly Host As Func(Of OpenXmlElement)
    Private Shared ReadOnly Wrappers As New Runtime.CompilerServices.ConditionalWeakTable(Of OpenXmlElement, Shape)

    Friend Sub New(pSlide As BaseSlide, Optional pHost As Func(Of OpenXmlElement) = Nothing)
      Me.Slide = pSlide
      Me.Host = If(pHost, Function() pSlide.Tree)
    End Sub

    Friend Function Wrap(pElement As OpenXmlElement) As Shape
      Return Wrappers.GetValue(pElement, Function(e) Shape.Create(Me.Slide, e))
    End Function

    Private Function Items() As List(Of Shape)
      Dim lList As New List(Of Shape)
      For Each lChild As OpenXmlElement In Me.Host().ChildElements
        If TypeOf lChild Is P.Shape OrElse TypeOf lChild Is P.Picture OrElse TypeOf lChild Is P.GraphicFrame OrElse TypeOf lChild Is P.GroupShape OrElse TypeOf lChild Is P.ConnectionShape Then lList.Add(Me.Wrap(lChild))
      Next
      Return lList
    End Function

    ''' <summary>All shapes, those inside groups included.</summary>
    Friend Function All() As List(Of Shape)
      Dim lList As New List(Of Shape)
      For Each lShape As Shape In Me.Items
        lList.Add(lShape)
        If TypeOf lShape Is GroupShape Then lList.AddRange(CType(CType(lShape, GroupShape).Shapes, ShapeCollection).All)
      Next
      Return lList
    End Function

    Public ReadOnly Property Count As Integer
      Get
        Return Me.Items.Count
      End Get
    End Property

    Default Public ReadOnly Property Item(pIndex As Integer) As IShape
      Get
        Return Me.Items(pIndex)
      End Get
    End Property

    Public Sub Remove(pShape As IShape) Implements IShapeCollection.Remove
      CType(pShape, Shape).El.Remove()
    End Sub

    Private Function NextId() As UInteger
      Return CUInt(Me.Slide.Root.Descendants(Of P.NonVisualDrawingProperties).Select(Function(p) CLng(If(p.Id?.Value, 0UI))).DefaultIfEmpty(1).Max + 1)
    End Function

    Private Shared Function Transform(pX As Single, pY As Single, pWidth As Single, pHeight As Single) As A.Transform2D
      Return New A.Transform2D(New A.Offset With {.X = CLng(pX * 12700), .Y = CLng(pY * 12700)}, New A.Extents With {.Cx = CLng(pWidth * 12700), .Cy = CLng(pHeight * 12700)})
    End Function

    Public Function AddAutoShape(pType As ShapeType, pX As Single, pY As Single, pWidth As Single, pHeight As Single) As IAutoShape Implements IShapeCollection.AddAutoShape
      Dim lId As UInteger = Me.NextId
      Dim lShape As New P.Shape(
        New P.NonVisualShapeProperties(New P.NonVisualDrawingProperties With {.Id = lId, .Name = "Rectangle " & lId}, New P.NonVisualShapeDrawingProperties, New P.ApplicationNonVisualDrawingProperties),
        New P.ShapeProperties(Transform(pX, pY, pWidth, pHeight), New A.PresetGeometry(New A.AdjustValueList) With {.Preset = A.ShapeTypeValues.Rectangle}),
        New P.TextBody(New A.BodyProperties With {.Anchor = A.TextAnchoringTypeValues.Center}, New A.ListStyle, New A.Paragraph(New A.EndParagraphRunProperties With {.Language = "en-US"})))
      Me.Host().AppendChild(lShape)
      Return CType(Me.Wrap(lShape), IAutoShape)
    End Function

    Public Function AddPictureFrame(pType As ShapeType, pX As Single, pY As Single, pWidth As Single, pHeight As Single, pImage As IPPImage) As IPictureFrame Implements IShapeCollection.AddPictureFrame
      Dim lId As UInteger = Me.NextId
      Dim lRelation As String = PictureFrame.AddImagePart(Me.Slide, CType(pImage, PPImage).Data)
      Dim lPicture As New P.Picture(
        New P.NonVisualPictureProperties(New P.NonVisualDrawingProperties With {.Id = lId, .Name = "Picture " & lId}, New P.NonVisualPictureDrawingProperties(New A.PictureLocks With {.NoChangeAspect = True}), New P.ApplicationNonVisualDrawingProperties),
        New P.BlipFill(New A.Blip With {.Embed = lRelation}, New A.Stretch(New A.FillRectangle)),
        New P.ShapeProperties(Transform(pX, pY, pWidth, pHeight), New A.PresetGeometry(New A.AdjustValueList) With {.Preset = A.ShapeTypeValues.Rectangle}))
      Me.Host().AppendChild(lPicture)
      Return CType(Me.Wrap(lPicture), IPictureFrame)
    End Function

    Public Function AddTable(pX As Single, pY As Single, pColumnWidths As Double(), pRowHeights As Double()) As ITable Implements IShapeCollection.AddTable
      Dim lId As UInteger = Me.NextId
      Dim lGrid As New A.TableGrid(pColumnWidths.Select(Function(w) New A.GridColumn With {.Width = CLng(w * 12700)}))
      Dim lTable As New A.Table(New A.TableProperties With {.FirstRow = True, .BandRow = True}, lGrid)
      For Each lHeight As Double In pRowHeights
        Dim lRow As New A.TableRow With {.Height = CLng(lHeight * 12700)}
        For lIndex As Integer = 0 To pColumnWidths.Length - 1
          lRow.AppendChild(Cell.NewCellElement())
        Next
        lTable.AppendChild(lRow)
      Next
      Dim lFrame As New P.GraphicFrame(
        New P.NonVisualGraphicFrameProperties(New P.NonVisualDrawingProperties With {.Id = lId, .Name = "Table " & lId}, New P.NonVisualGraphicFrameDrawingProperties(New A.GraphicFrameLocks With {.NoGrouping = True}), New P.ApplicationNonVisualDrawingProperties),
        New P.Transform(New A.Offset With {.X = CLng(pX * 12700), .Y = CLng(pY * 12700)}, New A.Extents With {.Cx = CLng(pColumnWidths.Sum * 12700), .Cy = CLng(pRowHeights.Sum * 12700)}),
        New A.Graphic(New A.GraphicData(lTable) With {.Uri = "http://schemas.openxmlformats.org/drawingml/2006/table"}))
      Me.Host().AppendChild(lFrame)
      Return CType(Me.Wrap(lFrame), ITable)
    End Function

    Public Function GetEnumerator() As IEnumerator(Of IShape) Implements IEnumerable(Of IShape).GetEnumerator
      Return Me.Items.Cast(Of IShape).GetEnumerator
    End Function

    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

  Public Class Shape
    Implements IShape

    Friend ReadOnly Slide As BaseSlide
    Friend ReadOnly El As OpenXmlElement

    Friend Sub New(pSlide As BaseSlide, pElement As OpenXmlElement)
      Me.Slide = pSlide
      Me.El = pElement
    End Sub

    Friend Shared Function Create(pSlide As BaseSlide, pElement As OpenXmlElement) As Shape
      If TypeOf pElement Is P.Shape Then Return New AutoShape(pSlide, pElement)
      If TypeOf pElement Is P.Picture Then Return New PictureFrame(pSlide, pElement)
      If TypeOf pElement Is P.GroupShape Then Return New GroupShape(pSlide, pElement)
      If TypeOf pElement Is P.GraphicFrame Then
        Dim lData As A.GraphicData = pElement.Descendants(Of A.GraphicData).FirstOrDefault
        Select Case lData?.Uri?.Value
          Case "http://schemas.openxmlformats.org/drawingml/2006/table" : Return New Table(pSlide, pElement)
          Case "http://schemas.openxmlformats.org/drawingml/2006/chart" : Return New Aspose.Slides.Charts.Chart(pSlide, pElement)
          Case "http://schemas.openxmlformats.org/drawingml/2006/diagram" : Return New Aspose.Slides.SmartArt.SmartArt(pSlide, pElement)
        End Select
      End If
      Return New Shape(pSlide, pElement)
    End Function

    Private Function DrawingProperties() As OpenXmlElement
      Return Me.El.Descendants.FirstOrDefault(Function(e) e.LocalName = "cNvPr")
    End Function

    Public ReadOnly Property OfficeInteropShapeId As Long Implements IShape.OfficeInteropShapeId
      Get
        Dim lValue As String = Me.DrawingProperties()?.GetAttribute("id", String.Empty).Value
        Dim lId As Long
        Return If(Long.TryParse(lValue, lId), lId, 0)
      End Get
    End Property

    Public Property AlternativeText As String Implements IShape.AlternativeText
      Get
        Dim lProperties As OpenXmlElement = Me.DrawingProperties()
        If lProperties Is Nothing Then Return String.Empty
        Return If(lProperties.GetAttributes.FirstOrDefault(Function(a) a.LocalName = "descr").Value, String.Empty)
      End Get
      Set(value As String)
        Dim lProperties As OpenXmlElement = Me.DrawingProperties()
        If lProperties IsNot Nothing Then lProperties.SetAttribute(New OpenXmlAttribute("descr", String.Empty, If(value, String.Empty)))
      End Set
    End Property

    Private Function Offset() As OpenXmlElement
      Return Me.El.Descendants.FirstOrDefault(Function(e) e.LocalName = "off")
    End Function

    Private Function Extents() As OpenXmlElement
      Return Me.El.Descendants.FirstOrDefault(Function(e) e.LocalName = "ext" AndAlso e.GetAttributes.Any(Function(a) a.LocalName = "cx"))
    End Function

    Private Shared Function Points(pElement As OpenXmlElement, pName As String) As Single
      If pElement Is Nothing Then Return 0
      Dim lValue As Long
      Return If(Long.TryParse(pElement.GetAttributes.FirstOrDefault(Function(a) a.LocalName = pName).Value, lValue), CSng(lValue / 12700.0), 0)
    End Function

    Public ReadOnly Property X As Single Implements IShape.X
      Get
        Return Points(Me.Offset, "x")
      End Get
    End Property

    Public ReadOnly Property Y As Single Implements IShape.Y
      Get
        Return Points(Me.Offset, "y")
      End Get
    End Property

    Public Overridable ReadOnly Property Width As Single Implements IShape.Width
      Get
        Return Points(Me.Extents, "cx")
      End Get
    End Property

    Public ReadOnly Property Height As Single Implements IShape.Height
      Get
        Return Points(Me.Extents, "cy")
      End Get
    End Property

    Friend Sub SetWidth(pWidth As Single)
      Dim lExtents As OpenXmlElement = Me.Extents
      If lExtents IsNot Nothing Then lExtents.SetAttribute(New OpenXmlAttribute("cx", String.Empty, CLng(pWidth * 12700).ToString))
    End Sub

    Friend Sub SetHeight(pHeight As Single)
      Dim lExtents As OpenXmlElement = Me.Extents
      If lExtents IsNot Nothing Then lExtents.SetAttribute(New OpenXmlAttribute("cy", String.Empty, CLng(pHeight * 12700).ToString))
    End Sub
  End Class

  Public Class GroupShape
    Inherits Shape
    Friend Sub New(pSlide As BaseSlide, pElement As OpenXmlElement)
      MyBase.New(pSlide, pElement)
      Me.Shapes = New ShapeCollection(pSlide, Function() pElement)
    End Sub
    Public ReadOnly Property Shapes As IShapeCollection
  End Class

  Public Class AutoShape
    Inherits Shape
    Implements IAutoShape

    Friend Sub New(pSlide As BaseSlide, pElement As OpenXmlElement)
      MyBase.New(pSlide, pElement)
    End Sub

    Public ReadOnly Property TextFrame As ITextFrame Implements IAutoShape.TextFrame
      Get
        Dim lBody As P.TextBody = CType(Me.El, P.Shape).TextBody
        If lBody Is Nothing Then Return Nothing
        Return New TextFrame(lBody, Me)
      End Get
    End Property

    Public Function AddTextFrame(pText As String) As ITextFrame Implements IAutoShape.AddTextFrame
      Dim lShape As P.Shape = CType(Me.El, P.Shape)
      If lShape.TextBody Is Nothing Then lShape.TextBody = New P.TextBody(New A.BodyProperties With {.Wrap = A.TextWrappingValues.Square, .Anchor = A.TextAnchoringTypeValues.Center}, New A.ListStyle, New A.Paragraph)
      Dim lFrame As ITextFrame = Me.TextFrame
      lFrame.Text = pText
      Return lFrame
    End Function

    ''' <summary>Width: a shape used to measure text grows to its text's width.</summary>
    Public Overrides ReadOnly Property Width As Single
      Get
        Dim lFrame As ITextFrame = Me.TextFrame
        If lFrame Is Nothing OrElse CType(lFrame, TextFrame).BodyProperties.GetFirstChild(Of A.ShapeAutoFit) Is Nothing Then Return MyBase.Width
        Dim lWidest As Double = 0
        For Each lParagraph As IParagraph In lFrame.Paragraphs
          Dim lSize As Single = If(lParagraph.Portions.FirstOrDefault?.PortionFormat.GetEffective.FontHeight, 18)
          lWidest = System.Math.Max(lWidest, Aspose.Internal.TextMeasure.Width(String.Concat(lParagraph.Portions.Select(Function(p) p.Text)), lSize, False))
        Next
        Return CSng(lWidest + lFrame.TextFrameFormat.MarginLeft + lFrame.TextFrameFormat.MarginRight)
      End Get
    End Property
  End Class

  Public Class PictureFrameLock
    Private ReadOnly Frame As PictureFrame
    Friend Sub New(pFrame As PictureFrame)
      Me.Frame = pFrame
    End Sub
    Public Property AspectRatioLocked As Boolean
      Get
        Dim lLocks As A.PictureLocks = Me.Frame.El.Descendants(Of A.PictureLocks).FirstOrDefault
        Return lLocks IsNot Nothing AndAlso lLocks.NoChangeAspect IsNot Nothing AndAlso lLocks.NoChangeAspect.Value
      End Get
      Set(value As Boolean)
        Dim lLocks As A.PictureLocks = Me.Frame.El.Descendants(Of A.PictureLocks).FirstOrDefault
        If lLocks IsNot Nothing Then lLocks.NoChangeAspect = value
      End Set
    End Property
  End Class

  Public Class SlidePicture
    Private ReadOnly Frame As PictureFrame
    Friend Sub New(pFrame As PictureFrame)
      Me.Frame = pFrame
    End Sub
    ''' <summary>The picture's image; setting it points the picture at a new image part.</summary>
    Public Property Image As IPPImage
      Get
        Return New PPImage(Me.Frame.ImageBytes)
      End Get
      Set(value As IPPImage)
        Dim lBlip As A.Blip = Me.Frame.El.Descendants(Of A.Blip).FirstOrDefault
        If lBlip IsNot Nothing Then lBlip.Embed = PictureFrame.AddImagePart(Me.Frame.Slide, CType(value, PPImage).Data)
      End Set
    End Property
  End Class

  Public Class PictureFillFormat
    Private ReadOnly Frame As PictureFrame
    Friend Sub New(pFrame As PictureFrame)
      Me.Frame = pFrame
    End Sub
    Public ReadOnly Property Picture As SlidePicture
      Get
        Return New SlidePicture(Me.Frame)
      End Get
    End Property
  End Class

  Public Class PictureFrame
    Inherits Shape
    Implements IPictureFrame

    Friend Sub New(pSlide As BaseSlide, pElement As OpenXmlElement)
      MyBase.New(pSlide, pElement)
    End Sub

    ''' <summary>Size in points; a picture frame is resized by its caller.</summary>
    Public Shadows Property Width As Single
      Get
        Return MyBase.Width
      End Get
      Set(value As Single)
        Me.SetWidth(value)
      End Set
    End Property

    Public Shadows Property Height As Single
      Get
        Return MyBase.Height
      End Get
      Set(value As Single)
        Me.SetHeight(value)
      End Set
    End Property

    Public ReadOnly Property PictureFrameLock As PictureFrameLock
      Get
        Return New PictureFrameLock(Me)
      End Get
    End Property

    Public ReadOnly Property PictureFormat As PictureFillFormat
      Get
        Return New PictureFillFormat(Me)
      End Get
    End Property

    Friend ReadOnly Property ImageBytes As Byte()
      Get
        Dim lBlip As A.Blip = Me.El.Descendants(Of A.Blip).FirstOrDefault
        If lBlip?.Embed?.Value Is Nothing Then Return Nothing
        Using lStream As Stream = Me.Slide.Part.GetPartById(lBlip.Embed.Value).GetStream, lBuffer As New MemoryStream
          lStream.CopyTo(lBuffer)
          Return lBuffer.ToArray
        End Using
      End Get
    End Property

    Friend Shared Function AddImagePart(pSlide As BaseSlide, pData As Byte()) As String
      Dim lPart As ImagePart
      If TypeOf pSlide.Part Is SlidePart Then
        lPart = CType(pSlide.Part, SlidePart).AddImagePart(ImagePartType.Png)
      ElseIf TypeOf pSlide.Part Is SlideLayoutPart Then
        lPart = CType(pSlide.Part, SlideLayoutPart).AddImagePart(ImagePartType.Png)
      Else
        lPart = CType(pSlide.Part, SlideMasterPart).AddImagePart(ImagePartType.Png)
      End If
      Using lIn As New MemoryStream(pData), lImage As System.Drawing.Image = System.Drawing.Image.FromStream(lIn), lPng As New MemoryStream
        lImage.Save(lPng, Imaging.ImageFormat.Png)
        lPng.Position = 0
        lPart.FeedData(lPng)
      End Using
      Return pSlide.Part.GetIdOfPart(lPart)
    End Function
  End Class

  ' ---- Text ----

  Public Interface ITextFrame
    ReadOnly Property Paragraphs As IParagraphCollection
    Property Text As String
    ReadOnly Property TextFrameFormat As TextFrameFormat
  End Interface

  Public Class TextFrameFormat
    Private ReadOnly Frame As TextFrame
    Friend Sub New(pFrame As TextFrame)
      Me.Frame = pFrame
    End Sub
    Public Property AnchoringType As TextAnchorType
      Get
        Dim lAnchor As A.TextAnchoringTypeValues? = Me.Frame.BodyProperties.Anchor?.Value
        If Not lAnchor.HasValue Then Return TextAnchorType.NotDefined
        If lAnchor.Value = A.TextAnchoringTypeValues.Center Then Return TextAnchorType.Center
        If lAnchor.Value = A.TextAnchoringTypeValues.Bottom Then Return TextAnchorType.Bottom
        Return TextAnchorType.Top
      End Get
      Set(value As TextAnchorType)
        Me.Frame.SetAnchor(value)
      End Set
    End Property
    Public Property WrapText As NullableBool
      Get
        Dim lWrap As A.TextWrappingValues? = Me.Frame.BodyProperties.Wrap?.Value
        If Not lWrap.HasValue Then Return NullableBool.NotDefined
        Return If(lWrap.Value = A.TextWrappingValues.None, NullableBool.False, NullableBool.True)
      End Get
      Set(value As NullableBool)
        If value <> NullableBool.NotDefined Then Me.Frame.BodyProperties.Wrap = If(value = NullableBool.True, A.TextWrappingValues.Square, A.TextWrappingValues.None)
      End Set
    End Property
    Public Property AutofitType As TextAutofitType
      Get
        If Me.Frame.BodyProperties.GetFirstChild(Of A.ShapeAutoFit) IsNot Nothing Then Return TextAutofitType.Shape
        If Me.Frame.BodyProperties.GetFirstChild(Of A.NormalAutoFit) IsNot Nothing Then Return TextAutofitType.Normal
        If Me.Frame.BodyProperties.GetFirstChild(Of A.NoAutoFit) IsNot Nothing Then Return TextAutofitType.None
        Return TextAutofitType.NotDefined
      End Get
      Set(value As TextAutofitType)
        For Each lFit As OpenXmlElement In Me.Frame.BodyProperties.ChildElements.Where(Function(e) TypeOf e Is A.ShapeAutoFit OrElse TypeOf e Is A.NoAutoFit OrElse TypeOf e Is A.NormalAutoFit).ToList
          lFit.Remove()
        Next
        Select Case value
          Case TextAutofitType.Shape : Me.Frame.BodyProperties.AppendChild(New A.ShapeAutoFit)
          Case TextAutofitType.Normal : Me.Frame.BodyProperties.AppendChild(New A.NormalAutoFit)
          Case TextAutofitType.None : Me.Frame.BodyProperties.AppendChild(New A.NoAutoFit)
        End Select
      End Set
    End Property
    Public Property MarginLeft As Double
      Get
        Return If(Me.Frame.BodyProperties.LeftInset?.Value, 91440) / 12700.0
      End Get
      Set(value As Double)
        Me.Frame.BodyProperties.LeftInset = CInt(value * 12700)
      End Set
    End Property
    Public Property MarginRight As Double
      Get
        Return If(Me.Frame.BodyProperties.RightInset?.Value, 91440) / 12700.0
      End Get
      Set(value As Double)
        Me.Frame.BodyProperties.RightInset = CInt(value * 12700)
      End Set
    End Property
  End Class

  ''' <summary>Text over an element holding a:p paragraphs (a shape's text body, a table cell's, a SmartArt node's).</summary>
  Public Class TextFrame
    Implements ITextFrame

    Friend ReadOnly Body As OpenXmlCompositeElement
    Friend ReadOnly Owner As Object

    Friend Sub New(pBody As OpenXmlCompositeElement, pOwner As Object)
      Me.Body = pBody
      Me.Owner = pOwner
    End Sub

    Friend ReadOnly Property BodyProperties As A.BodyProperties
      Get
        Dim lProperties As A.BodyProperties = Me.Body.GetFirstChild(Of A.BodyProperties)
        If lProperties Is Nothing Then lProperties = Me.Body.PrependChild(New A.BodyProperties)
        Return lProperties
      End Get
    End Property

    Friend Sub SetAnchor(pValue As TextAnchorType)
      Dim lValue As A.TextAnchoringTypeValues = A.TextAnchoringTypeValues.Top
      If pValue = TextAnchorType.Center Then lValue = A.TextAnchoringTypeValues.Center
      If pValue = TextAnchorType.Bottom Then lValue = A.TextAnchoringTypeValues.Bottom
      Me.BodyProperties.Anchor = lValue
    End Sub

    Public ReadOnly Property Paragraphs As IParagraphCollection Implements ITextFrame.Paragraphs
      Get
        Return New ParagraphCollection(Me)
      End Get
    End Property

    ''' <summary>All text, paragraphs joined by carriage returns; setting it leaves one portion per paragraph.</summary>
    Public Property Text As String Implements ITextFrame.Text
      Get
        Return String.Join(vbCr, Me.Body.Elements(Of A.Paragraph).Select(Function(p) String.Concat(p.Elements(Of A.Run).Select(Function(r) r.Text?.Text))))
      End Get
      Set(value As String)
        Dim lFirst As A.Paragraph = Me.Body.Elements(Of A.Paragraph).FirstOrDefault
        Dim lTemplate As A.RunProperties = lFirst?.Elements(Of A.Run).FirstOrDefault?.RunProperties
        Dim lParagraphProperties As A.ParagraphProperties = lFirst?.ParagraphProperties
        For Each lParagraph As A.Paragraph In Me.Body.Elements(Of A.Paragraph).ToList
          lParagraph.Remove()
        Next
        For Each lLine As String In If(value, String.Empty).Replace(vbCrLf, vbCr).Replace(vbLf, vbCr).Split(ChrW(13))
          Dim lParagraph As New A.Paragraph
          If lParagraphProperties IsNot Nothing Then lParagraph.AppendChild(lParagraphProperties.CloneNode(True))
          Dim lRun As New A.Run(If(lTemplate Is Nothing, New A.RunProperties With {.Language = "en-US"}, CType(lTemplate.CloneNode(True), A.RunProperties)), New A.Text(lLine))
          lParagraph.AppendChild(lRun)
          Me.Body.AppendChild(lParagraph)
        Next
      End Set
    End Property

    Public ReadOnly Property TextFrameFormat As TextFrameFormat Implements ITextFrame.TextFrameFormat
      Get
        Return New TextFrameFormat(Me)
      End Get
    End Property
  End Class

  Public Interface IParagraphCollection
    Inherits IEnumerable(Of IParagraph)
    ReadOnly Property Count As Integer
    Default ReadOnly Property Item(pIndex As Integer) As IParagraph
    Sub Insert(pIndex As Integer, pParagraph As IParagraph)
    Sub Add(pParagraph As IParagraph)
    Sub Clear()
    Sub AddFromHtml(pHtml As String)
  End Interface

  Public Class ParagraphCollection
    Implements IParagraphCollection

    Private ReadOnly Frame As TextFrame

    Friend Sub New(pFrame As TextFrame)
      Me.Frame = pFrame
    End Sub

    Private Function Items() As List(Of IParagraph)
      Return Me.Frame.Body.Elements(Of A.Paragraph).Select(Function(p) CType(New Paragraph(p), IParagraph)).ToList
    End Function

    Public ReadOnly Property Count As Integer Implements IParagraphCollection.Count
      Get
        Return Me.Frame.Body.Elements(Of A.Paragraph).Count
      End Get
    End Property

    Default Public ReadOnly Property Item(pIndex As Integer) As IParagraph Implements IParagraphCollection.Item
      Get
        Return Me.Items(pIndex)
      End Get
    End Property

    Public Sub Insert(pIndex As Integer, pParagraph As IParagraph) Implements IParagraphCollection.Insert
      Dim lElement As A.Paragraph = CType(pParagraph, Paragraph).Take()
      Dim lExisting As List(Of A.Paragraph) = Me.Frame.Body.Elements(Of A.Paragraph).ToList
      If pIndex >= lExisting.Count Then Me.Frame.Body.AppendChild(lElement) Else lExisting(pIndex).InsertBeforeSelf(lElement)
    End Sub

    Public Sub Add(pParagraph As IParagraph) Implements IParagraphCollection.Add
      Me.Frame.Body.AppendChild(CType(pParagraph, Paragraph).Take())
    End Sub

    Public Sub Clear() Implements IParagraphCollection.Clear
      For Each lParagraph As A.Paragraph In Me.Frame.Body.Elements(Of A.Paragraph).ToList
        lParagraph.Remove()
      Next
    End Sub

    ''' <summary>Adds HTML as paragraphs: block tags and line breaks split paragraphs, b/i/u kept, other tags dropped.</summary>
    Public Sub AddFromHtml(pHtml As String) Implements IParagraphCollection.AddFromHtml
      Dim lBold, lItalic, lUnderline As Integer
      Dim lParagraph As New A.Paragraph
      Dim lSize As Integer = 0
      For Each lPart As String In System.Text.RegularExpressions.Regex.Split(If(pHtml, String.Empty), "(<[^>]+>)")
        If lPart.StartsWith("<") Then
          Dim lTag As String = System.Text.RegularExpressions.Regex.Match(lPart, "^</?\s*([a-zA-Z0-9]+)").Groups(1).Value.ToLowerInvariant
          Dim lClosing As Boolean = lPart.StartsWith("</")
          Dim lFontSize As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(lPart, "font-size\s*:\s*([0-9.]+)pt", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
          If lFontSize.Success Then lSize = CInt(Double.Parse(lFontSize.Groups(1).Value, Globalization.CultureInfo.InvariantCulture) * 100)
          Select Case lTag
            Case "b", "strong" : lBold += If(lClosing, -1, 1)
            Case "i", "em" : lItalic += If(lClosing, -1, 1)
            Case "u" : lUnderline += If(lClosing, -1, 1)
            Case "br", "p", "div", "li", "tr", "h1", "h2", "h3", "h4", "h5", "h6"
              If lParagraph.HasChildren AndAlso (lTag = "br" OrElse lClosing) Then
                Me.Frame.Body.AppendChild(lParagraph)
                lParagraph = New A.Paragraph
              End If
          End Select
        ElseIf lPart.Length > 0 Then
          Dim lText As String = Net.WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(lPart, "[\r\n\t ]+", " "))
          Dim lProperties As New A.RunProperties With {.Language = "en-US"}
          If lBold > 0 Then lProperties.Bold = True
          If lItalic > 0 Then lProperties.Italic = True
          If lUnderline > 0 Then lProperties.Underline = A.TextUnderlineValues.Single
          If lSize > 0 Then lProperties.FontSize = lSize
          lParagraph.AppendChild(New A.Run(lProperties, New A.Text(lText)))
        End If
      Next
      If lParagraph.HasChildren OrElse Me.Count = 0 Then Me.Frame.Body.AppendChild(lParagraph)
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of IParagraph) Implements IEnumerable(Of IParagraph).GetEnumerator
      Return Me.Items.GetEnumerator
    End Function

    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

  Public Interface IParagraph
    ReadOnly Property Portions As IPortionCollection
    ReadOnly Property ParagraphFormat As ParagraphFormat
  End Interface

  Public Class ParagraphFormat
    Private ReadOnly Paragraph As A.Paragraph
    Friend Sub New(pParagraph As A.Paragraph)
      Me.Paragraph = pParagraph
    End Sub
    Private Function Properties() As A.ParagraphProperties
      If Me.Paragraph.ParagraphProperties Is Nothing Then Me.Paragraph.PrependChild(New A.ParagraphProperties)
      Return Me.Paragraph.ParagraphProperties
    End Function
    Public Property Alignment As TextAlignment
      Get
        Dim lValue As A.TextAlignmentTypeValues? = Me.Paragraph.ParagraphProperties?.Alignment?.Value
        If Not lValue.HasValue Then Return TextAlignment.NotDefined
        If lValue.Value = A.TextAlignmentTypeValues.Center Then Return TextAlignment.Center
        If lValue.Value = A.TextAlignmentTypeValues.Right Then Return TextAlignment.Right
        If lValue.Value = A.TextAlignmentTypeValues.Justified Then Return TextAlignment.Justify
        Return TextAlignment.Left
      End Get
      Set(value As TextAlignment)
        Select Case value
          Case TextAlignment.Center : Me.Properties.Alignment = A.TextAlignmentTypeValues.Center
          Case TextAlignment.Right : Me.Properties.Alignment = A.TextAlignmentTypeValues.Right
          Case TextAlignment.Justify : Me.Properties.Alignment = A.TextAlignmentTypeValues.Justified
          Case TextAlignment.Left : Me.Properties.Alignment = A.TextAlignmentTypeValues.Left
        End Select
      End Set
    End Property
    ''' <summary>First line indent in points.</summary>
    Public Property Indent As Single
      Get
        Return CSng(If(Me.Paragraph.ParagraphProperties?.Indent?.Value, 0) / 12700.0)
      End Get
      Set(value As Single)
        Me.Properties.Indent = CInt(value * 12700)
      End Set
    End Property
  End Class

  Public Class Paragraph
    Implements IParagraph

    Friend El As A.Paragraph

    Friend Sub New(pElement As A.Paragraph)
      Me.El = pElement
    End Sub

    Public Sub New()
      Me.El = New A.Paragraph
    End Sub

    ''' <summary>A copy of another paragraph, not yet placed.</summary>
    Public Sub New(pParagraph As Paragraph)
      Me.El = CType(pParagraph.El.CloneNode(True), A.Paragraph)
    End Sub

    ''' <summary>The element, detached from where it stood, ready to be placed.</summary>
    Friend Function Take() As A.Paragraph
      If Me.El.Parent IsNot Nothing Then Me.El.Remove()
      Return Me.El
    End Function

    Public ReadOnly Property Portions As IPortionCollection Implements IParagraph.Portions
      Get
        Return New PortionCollection(Me.El)
      End Get
    End Property

    Public ReadOnly Property ParagraphFormat As ParagraphFormat Implements IParagraph.ParagraphFormat
      Get
        Return New ParagraphFormat(Me.El)
      End Get
    End Property
  End Class

  Public Interface IPortionCollection
    Inherits IEnumerable(Of IPortion)
    ReadOnly Property Count As Integer
    Default ReadOnly Property Item(pIndex As Integer) As IPortion
    Sub Insert(pIndex As Integer, pPortion As IPortion)
    Sub Add(pPortion As IPortion)
    Sub Clear()
  End Interface

  Public Class PortionCollection
    Implements IPortionCollection

    Private ReadOnly Paragraph As A.Paragraph

    Friend Sub New(pParagraph As A.Paragraph)
      Me.Paragraph = pParagraph
    End Sub

    Private Function Items() As List(Of IPortion)
      Return Me.Paragraph.Elements(Of A.Run).Select(Function(r) CType(New Portion(r), IPortion)).ToList
    End Function

    Public ReadOnly Property Count As Integer Implements IPortionCollection.Count
      Get
        Return Me.Paragraph.Elements(Of A.Run).Count
      End Get
    End Property

    Default Public ReadOnly Property Item(pIndex As Integer) As IPortion Implements IPortionCollection.Item
      Get
        Return Me.Items(pIndex)
      End Get
    End Property

    Public Sub Insert(pIndex As Integer, pPortion As IPortion) Implements IPortionCollection.Insert
      Dim lElement As A.Run = CType(pPortion, Portion).Take
      Dim lExisting As List(Of A.Run) = Me.Paragraph.Elements(Of A.Run).ToList
      If pIndex < lExisting.Count Then
        lExisting(pIndex).InsertBeforeSelf(lElement)
      Else
        Me.Add(pPortion)
      End If
    End Sub

    Public Sub Add(pPortion As IPortion) Implements IPortionCollection.Add
      Dim lElement As A.Run = CType(pPortion, Portion).Take
      Dim lEnd As A.EndParagraphRunProperties = Me.Paragraph.GetFirstChild(Of A.EndParagraphRunProperties)
      If lEnd Is Nothing Then Me.Paragraph.AppendChild(lElement) Else lEnd.InsertBeforeSelf(lElement)
    End Sub

    Public Sub Clear() Implements IPortionCollection.Clear
      For Each lRun As OpenXmlElement In Me.Paragraph.ChildElements.Where(Function(e) TypeOf e Is A.Run OrElse TypeOf e Is A.Break OrElse TypeOf e Is A.Field).ToList
        lRun.Remove()
      Next
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of IPortion) Implements IEnumerable(Of IPortion).GetEnumerator
      Return Me.Items.GetEnumerator
    End Function

    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

  Public Interface IPortion
    Property Text As String
    ReadOnly Property PortionFormat As PortionFormat
  End Interface

  Public Class Portion
    Implements IPortion

    Friend El As A.Run

    Friend Sub New(pElement As A.Run)
      Me.El = pElement
    End Sub

    Public Sub New()
      Me.El = New A.Run(New A.RunProperties With {.Language = "en-US"}, New A.Text(String.Empty))
    End Sub

    Friend Function Take() As A.Run
      If Me.El.Parent IsNot Nothing Then Me.El.Remove()
      Return Me.El
    End Function

    Public Property Text As String Implements IPortion.Text
      Get
        Return If(Me.El.Text?.Text, String.Empty)
      End Get
      Set(value As String)
        If Me.El.Text Is Nothing Then Me.El.AppendChild(New A.Text)
        Me.El.Text.Text = If(value, String.Empty)
      End Set
    End Property

    Public ReadOnly Property PortionFormat As PortionFormat Implements IPortion.PortionFormat
      Get
        Return New PortionFormat(Me)
      End Get
    End Property
  End Class

  Public Interface IFontData
    ReadOnly Property FontName As String
  End Interface

  Public Class FontData
    Implements IFontData
    Public ReadOnly Property FontName As String Implements IFontData.FontName
    Public Sub New(pName As String)
      Me.FontName = pName
    End Sub
  End Class

  Public Interface IHyperlink
    Property ColorSource As HyperlinkColorSource
    ReadOnly Property ExternalUrl As String
  End Interface

  Friend Class PortionHyperlink
    Implements IHyperlink
    Public Property ColorSource As HyperlinkColorSource Implements IHyperlink.ColorSource
    Public ReadOnly Property ExternalUrl As String Implements IHyperlink.ExternalUrl
    Friend Sub New(pUrl As String)
      Me.ExternalUrl = pUrl
    End Sub
  End Class

  Public Class ColorFormat
    Private ReadOnly Getter As Func(Of Color)
    Private ReadOnly Setter As Action(Of Color)
    Friend Sub New(pGetter As Func(Of Color), pSetter As Action(Of Color))
      Me.Getter = pGetter
      Me.Setter = pSetter
    End Sub
    Public Property Color As Color
      Get
        Return Me.Getter()
      End Get
      Set(value As Color)
        Me.Setter(value)
      End Set
    End Property
  End Class

  Public Class PatternFormat
    Private ReadOnly Fill As FillFormat
    Friend Sub New(pFill As FillFormat)
      Me.Fill = pFill
    End Sub
    Public Property PatternStyle As PatternStyle
      Get
        Return Me.Fill.PatternStyleValue
      End Get
      Set(value As PatternStyle)
        Me.Fill.PatternStyleValue = value
      End Set
    End Property
    Public ReadOnly Property ForeColor As ColorFormat
      Get
        Return New ColorFormat(Function() Me.Fill.PatternColor(True), Sub(c) Me.Fill.SetPatternColor(True, c))
      End Get
    End Property
    Public ReadOnly Property BackColor As ColorFormat
      Get
        Return New ColorFormat(Function() Me.Fill.PatternColor(False), Sub(c) Me.Fill.SetPatternColor(False, c))
      End Get
    End Property
  End Class

  ''' <summary>A fill over a properties element that takes a:noFill / a:solidFill / a:pattFill children.</summary>
  Public Class FillFormat
    Private ReadOnly Host As Func(Of OpenXmlCompositeElement)
    Friend Sub New(pHost As Func(Of OpenXmlCompositeElement))
      Me.Host = pHost
    End Sub

    Private Function Current() As OpenXmlElement
      Return Me.Host().ChildElements.FirstOrDefault(Function(e) TypeOf e Is A.NoFill OrElse TypeOf e Is A.SolidFill OrElse TypeOf e Is A.PatternFill OrElse TypeOf e Is A.GradientFill OrElse TypeOf e Is A.BlipFill)
    End Function

    Private Sub Replace(pFill As OpenXmlElement)
      Dim lHost As OpenXmlCompositeElement = Me.Host()
      Dim lOld As OpenXmlElement = Me.Current
      If lOld IsNot Nothing Then
        lOld.InsertBeforeSelf(pFill)
        lOld.Remove()
      Else
        ' Fills go before the line and effects in shape, run and cell properties.
        Dim lBefore As OpenXmlElement = lHost.ChildElements.FirstOrDefault(Function(e) TypeOf e Is A.Outline OrElse TypeOf e Is A.EffectList OrElse TypeOf e Is A.Highlight OrElse TypeOf e Is A.LatinFont OrElse TypeOf e Is A.EastAsianFont OrElse TypeOf e Is A.ComplexScriptFont OrElse TypeOf e Is A.HyperlinkOnClick OrElse TypeOf e Is A.UnderlineFillText OrElse TypeOf e Is A.UnderlineFill OrElse TypeOf e Is A.Cell3DProperties)
        If lBefore IsNot Nothing Then lBefore.InsertBeforeSelf(pFill) Else lHost.AppendChild(pFill)
      End If
    End Sub

    Public Property FillType As FillType
      Get
        Dim lFill As OpenXmlElement = Me.Current
        If lFill Is Nothing Then Return FillType.NotDefined
        If TypeOf lFill Is A.NoFill Then Return FillType.NoFill
        If TypeOf lFill Is A.SolidFill Then Return FillType.Solid
        If TypeOf lFill Is A.PatternFill Then Return FillType.Pattern
        If TypeOf lFill Is A.GradientFill Then Return FillType.Gradient
        Return FillType.Picture
      End Get
      Set(value As FillType)
        If value = Me.FillType Then Return
        Select Case value
          Case FillType.NoFill : Me.Replace(New A.NoFill)
          Case FillType.Solid : Me.Replace(New A.SolidFill(New A.RgbColorModelHex With {.Val = "000000"}))
          Case FillType.Pattern : Me.Replace(New A.PatternFill(New A.ForegroundColor(New A.RgbColorModelHex With {.Val = "000000"}), New A.BackgroundColor(New A.RgbColorModelHex With {.Val = "FFFFFF"})) With {.Preset = A.PresetPatternValues.Horizontal})
          Case FillType.NotDefined
            Dim lOld As OpenXmlElement = Me.Current
            If lOld IsNot Nothing Then lOld.Remove()
        End Select
      End Set
    End Property

    Friend Shared Function ColorOf(pHolder As OpenXmlElement) As Color
      Dim lHex As A.RgbColorModelHex = pHolder?.GetFirstChild(Of A.RgbColorModelHex)
      If lHex?.Val?.Value Is Nothing Then Return Color.Empty
      Return ColorTranslator.FromHtml("#" & lHex.Val.Value)
    End Function

    Friend Shared Sub SetColor(pHolder As OpenXmlCompositeElement, pColor As Color)
      pHolder.RemoveAllChildren()
      If Not pColor.IsEmpty Then pHolder.AppendChild(New A.RgbColorModelHex With {.Val = String.Format("{0:X2}{1:X2}{2:X2}", pColor.R, pColor.G, pColor.B)})
    End Sub

    Public ReadOnly Property SolidFillColor As ColorFormat
      Get
        Return New ColorFormat(Function() ColorOf(TryCast(Me.Current, A.SolidFill)),
                               Sub(c)
                                 If Not TypeOf Me.Current Is A.SolidFill Then Me.FillType = FillType.Solid
                                 SetColor(CType(Me.Current, A.SolidFill), c)
                               End Sub)
      End Get
    End Property

    Public ReadOnly Property PatternFormat As PatternFormat
      Get
        Return New PatternFormat(Me)
      End Get
    End Property

    Friend Property PatternStyleValue As PatternStyle
      Get
        Dim lFill As A.PatternFill = TryCast(Me.Current, A.PatternFill)
        If lFill?.Preset Is Nothing Then Return PatternStyle.NotDefined
        If lFill.Preset.Value = A.PresetPatternValues.Horizontal Then Return PatternStyle.Horizontal
        If lFill.Preset.Value = A.PresetPatternValues.Vertical Then Return PatternStyle.Vertical
        If lFill.Preset.Value = A.PresetPatternValues.WideUpwardDiagonal Then Return PatternStyle.WideUpwardDiagonal
        If lFill.Preset.Value = A.PresetPatternValues.WideDownwardDiagonal Then Return PatternStyle.WideDownwardDiagonal
        Return PatternStyle.NotDefined
      End Get
      Set(value As PatternStyle)
        If value = PatternStyle.NotDefined Then Return
        If Not TypeOf Me.Current Is A.PatternFill Then Me.FillType = FillType.Pattern
        Dim lFill As A.PatternFill = CType(Me.Current, A.PatternFill)
        Select Case value
          Case PatternStyle.Horizontal : lFill.Preset = A.PresetPatternValues.Horizontal
          Case PatternStyle.Vertical : lFill.Preset = A.PresetPatternValues.Vertical
          Case PatternStyle.WideUpwardDiagonal : lFill.Preset = A.PresetPatternValues.WideUpwardDiagonal
          Case PatternStyle.WideDownwardDiagonal : lFill.Preset = A.PresetPatternValues.WideDownwardDiagonal
        End Select
      End Set
    End Property

    Friend Function PatternColor(pFore As Boolean) As Color
      Dim lFill As A.PatternFill = TryCast(Me.Current, A.PatternFill)
      If lFill Is Nothing Then Return Color.Empty
      Return ColorOf(If(pFore, CType(lFill.ForegroundColor, OpenXmlElement), lFill.BackgroundColor))
    End Function

    Friend Sub SetPatternColor(pFore As Boolean, pColor As Color)
      If Not TypeOf Me.Current Is A.PatternFill Then Me.FillType = FillType.Pattern
      Dim lFill As A.PatternFill = CType(Me.Current, A.PatternFill)
      If pFore Then
        If lFill.ForegroundColor Is Nothing Then lFill.ForegroundColor = New A.ForegroundColor
        SetColor(lFill.ForegroundColor, pColor)
      Else
        If lFill.BackgroundColor Is Nothing Then lFill.BackgroundColor = New A.BackgroundColor
        SetColor(lFill.BackgroundColor, pColor)
      End If
    End Sub
  End Class

  Public Class HyperlinkManager
    Private ReadOnly Format As PortionFormat
    Friend Sub New(pFormat As PortionFormat)
      Me.Format = pFormat
    End Sub
    Public Sub SetExternalHyperlinkClick(pUrl As String)
      Me.Format.SetHyperlink(pUrl)
    End Sub
    Public Sub RemoveHyperlinkClick()
      Me.Format.SetHyperlink(Nothing)
    End Sub
    Public Sub RemoveHyperlinkMouseOver()
      Dim lOver As A.HyperlinkOnMouseOver = Me.Format.Properties.GetFirstChild(Of A.HyperlinkOnMouseOver)
      If lOver IsNot Nothing Then lOver.Remove()
    End Sub
  End Class

  ''' <summary>The format of a portion as stated in its run properties, defaults filled in.</summary>
  Public Interface IPortionFormatEffectiveData
    ReadOnly Property AlternativeLanguageId As String
    ReadOnly Property BookmarkId As String
    ReadOnly Property Escapement As Single
    ReadOnly Property FillFormat As IFillFormatEffectiveData
    ReadOnly Property FontBold As Boolean
    ReadOnly Property FontHeight As Single
    ReadOnly Property FontItalic As Boolean
    ReadOnly Property FontUnderline As TextUnderlineType
    ReadOnly Property UnderlineFillFormat As IFillFormatEffectiveData
    ReadOnly Property IsHardUnderlineFill As Boolean
    ReadOnly Property IsHardUnderlineLine As Boolean
    ReadOnly Property KerningMinimalSize As Single
    ReadOnly Property Kumimoji As Boolean
    ReadOnly Property LanguageId As String
    ReadOnly Property LatinFont As IFontData
    ReadOnly Property EastAsianFont As IFontData
    ReadOnly Property ComplexScriptFont As IFontData
    ReadOnly Property SymbolFont As IFontData
    ReadOnly Property TextCapType As TextCapType
    ReadOnly Property Spacing As Single
    ReadOnly Property StrikethroughType As TextStrikethroughType
    ReadOnly Property ProofDisabled As Boolean
    ReadOnly Property NormaliseHeight As Boolean
    ReadOnly Property HyperlinkMouseOver As IHyperlink
    ReadOnly Property HyperlinkClick As IHyperlink
    ReadOnly Property HighlightColor As Color
  End Interface

  Public Interface IFillFormatEffectiveData
    ReadOnly Property FillType As FillType
    ReadOnly Property SolidFillColor As Color
  End Interface

  Friend Class FillEffective
    Implements IFillFormatEffectiveData
    Public Property FillType As FillType Implements IFillFormatEffectiveData.FillType
    Public Property SolidFillColor As Color Implements IFillFormatEffectiveData.SolidFillColor
  End Class

  Friend Class PortionEffective
    Implements IPortionFormatEffectiveData
    Public Property AlternativeLanguageId As String Implements IPortionFormatEffectiveData.AlternativeLanguageId
    Public Property BookmarkId As String Implements IPortionFormatEffectiveData.BookmarkId
    Public Property Escapement As Single Implements IPortionFormatEffectiveData.Escapement
    Public Property FillFormat As IFillFormatEffectiveData Implements IPortionFormatEffectiveData.FillFormat
    Public Property FontBold As Boolean Implements IPortionFormatEffectiveData.FontBold
    Public Property FontHeight As Single Implements IPortionFormatEffectiveData.FontHeight
    Public Property FontItalic As Boolean Implements IPortionFormatEffectiveData.FontItalic
    Public Property FontUnderline As TextUnderlineType Implements IPortionFormatEffectiveData.FontUnderline
    Public Property UnderlineFillFormat As IFillFormatEffectiveData Implements IPortionFormatEffectiveData.UnderlineFillFormat
    Public Property IsHardUnderlineFill As Boolean Implements IPortionFormatEffectiveData.IsHardUnderlineFill
    Public Property IsHardUnderlineLine As Boolean Implements IPortionFormatEffectiveData.IsHardUnderlineLine
    Public Property KerningMinimalSize As Single Implements IPortionFormatEffectiveData.KerningMinimalSize
    Public Property Kumimoji As Boolean Implements IPortionFormatEffectiveData.Kumimoji
    Public Property LanguageId As String Implements IPortionFormatEffectiveData.LanguageId
    Public Property LatinFont As IFontData Implements IPortionFormatEffectiveData.LatinFont
    Public Property EastAsianFont As IFontData Implements IPortionFormatEffectiveData.EastAsianFont
    Public Property ComplexScriptFont As IFontData Implements IPortionFormatEffectiveData.ComplexScriptFont
    Public Property SymbolFont As IFontData Implements IPortionFormatEffectiveData.SymbolFont
    Public Property TextCapType As TextCapType Implements IPortionFormatEffectiveData.TextCapType
    Public Property Spacing As Single Implements IPortionFormatEffectiveData.Spacing
    Public Property StrikethroughType As TextStrikethroughType Implements IPortionFormatEffectiveData.StrikethroughType
    Public Property ProofDisabled As Boolean Implements IPortionFormatEffectiveData.ProofDisabled
    Public Property NormaliseHeight As Boolean Implements IPortionFormatEffectiveData.NormaliseHeight
    Public Property HyperlinkMouseOver As IHyperlink Implements IPortionFormatEffectiveData.HyperlinkMouseOver
    Public Property HyperlinkClick As IHyperlink Implements IPortionFormatEffectiveData.HyperlinkClick
    Public Property HighlightColor As Color Implements IPortionFormatEffectiveData.HighlightColor
  End Class

  ''' <summary>A portion's run properties: size in points, fonts, emphasis, colour and click link.</summary>
  Public Class PortionFormat
    Private ReadOnly Portion As Portion

    Friend Sub New(pPortion As Portion)
      Me.Portion = pPortion
    End Sub

    Friend ReadOnly Property Properties As A.RunProperties
      Get
        If Me.Portion.El.RunProperties Is Nothing Then Me.Portion.El.PrependChild(New A.RunProperties With {.Language = "en-US"})
        Return Me.Portion.El.RunProperties
      End Get
    End Property

    Public Property FontHeight As Single
      Get
        Return If(Me.Properties.FontSize Is Nothing, Single.NaN, CSng(Me.Properties.FontSize.Value / 100.0))
      End Get
      Set(value As Single)
        If Single.IsNaN(value) Then Me.Properties.FontSize = Nothing Else Me.Properties.FontSize = CInt(System.Math.Round(value * 100))
      End Set
    End Property

    Public Property FontBold As NullableBool
      Get
        Return If(Me.Properties.Bold Is Nothing, NullableBool.NotDefined, If(Me.Properties.Bold.Value, NullableBool.True, NullableBool.False))
      End Get
      Set(value As NullableBool)
        If value = NullableBool.NotDefined Then Me.Properties.Bold = Nothing Else Me.Properties.Bold = (value = NullableBool.True)
      End Set
    End Property

    Public Property FontItalic As NullableBool
      Get
        Return If(Me.Properties.Italic Is Nothing, NullableBool.NotDefined, If(Me.Properties.Italic.Value, NullableBool.True, NullableBool.False))
      End Get
      Set(value As NullableBool)
        If value = NullableBool.NotDefined Then Me.Properties.Italic = Nothing Else Me.Properties.Italic = (value = NullableBool.True)
      End Set
    End Property

    Public Property FontUnderline As TextUnderlineType
      Get
        Dim lValue As A.TextUnderlineValues? = Me.Properties.Underline?.Value
        If Not lValue.HasValue Then Return TextUnderlineType.NotDefined
        If lValue.Value = A.TextUnderlineValues.None Then Return TextUnderlineType.None
        If lValue.Value = A.TextUnderlineValues.Double Then Return TextUnderlineType.Double
        If lValue.Value = A.TextUnderlineValues.Words Then Return TextUnderlineType.Words
        Return TextUnderlineType.Single
      End Get
      Set(value As TextUnderlineType)
        Select Case value
          Case TextUnderlineType.NotDefined : Me.Properties.Underline = Nothing
          Case TextUnderlineType.None : Me.Properties.Underline = A.TextUnderlineValues.None
          Case TextUnderlineType.Double : Me.Properties.Underline = A.TextUnderlineValues.Double
          Case TextUnderlineType.Words : Me.Properties.Underline = A.TextUnderlineValues.Words
          Case Else : Me.Properties.Underline = A.TextUnderlineValues.Single
        End Select
      End Set
    End Property

    Public Property LatinFont As IFontData
      Get
        Dim lFont As A.LatinFont = Me.Properties.GetFirstChild(Of A.LatinFont)
        Return If(lFont?.Typeface?.Value Is Nothing, Nothing, New FontData(lFont.Typeface.Value))
      End Get
      Set(value As IFontData)
        Dim lOld As A.LatinFont = Me.Properties.GetFirstChild(Of A.LatinFont)
        If lOld IsNot Nothing Then lOld.Remove()
        If value Is Nothing Then Return
        Dim lFont As New A.LatinFont With {.Typeface = value.FontName}
        Dim lBefore As OpenXmlElement = Me.Properties.ChildElements.FirstOrDefault(Function(e) TypeOf e Is A.EastAsianFont OrElse TypeOf e Is A.ComplexScriptFont OrElse TypeOf e Is A.SymbolFont OrElse TypeOf e Is A.HyperlinkOnClick OrElse TypeOf e Is A.HyperlinkOnMouseOver OrElse TypeOf e Is A.RightToLeft OrElse TypeOf e Is A.ExtensionList)
        If lBefore IsNot Nothing Then lBefore.InsertBeforeSelf(lFont) Else Me.Properties.AppendChild(lFont)
      End Set
    End Property

    ' Properties the server copies from one portion to another but that change no output here.
    Public Property AlternativeLanguageId As String
    Public Property BookmarkId As String
    Public Property Escapement As Single
    Public Property IsHardUnderlineFill As NullableBool
    Public Property IsHardUnderlineLine As NullableBool
    Public Property KerningMinimalSize As Single
    Public Property Kumimoji As NullableBool
    Public Property EastAsianFont As IFontData
    Public Property ComplexScriptFont As IFontData
    Public Property SymbolFont As IFontData
    Public Property TextCapType As TextCapType
    Public Property Spacing As Single
    Public Property StrikethroughType As TextStrikethroughType
    Public Property ProofDisabled As NullableBool
    Public Property NormaliseHeight As NullableBool
    Public Property HyperlinkMouseOver As IHyperlink

    Public Property LanguageId As String
      Get
        Return If(Me.Properties.Language?.Value, String.Empty)
      End Get
      Set(value As String)
        If Not String.IsNullOrEmpty(value) Then Me.Properties.Language = value
      End Set
    End Property

    Public ReadOnly Property FillFormat As FillFormat
      Get
        Return New FillFormat(Function() Me.Properties)
      End Get
    End Property

    Public ReadOnly Property UnderlineFillFormat As FillFormat
      Get
        Return New FillFormat(Function()
                                Dim lFill As A.UnderlineFill = Me.Properties.GetFirstChild(Of A.UnderlineFill)
                                If lFill Is Nothing Then lFill = Me.Properties.AppendChild(New A.UnderlineFill)
                                Return lFill
                              End Function)
      End Get
    End Property

    Public ReadOnly Property HighlightColor As ColorFormat
      Get
        Return New ColorFormat(Function() FillFormat.ColorOf(Me.Properties.GetFirstChild(Of A.Highlight)),
                               Sub(c)
                                 Dim lOld As A.Highlight = Me.Properties.GetFirstChild(Of A.Highlight)
                                 If lOld IsNot Nothing Then lOld.Remove()
                                 If c.IsEmpty Then Return
                                 Dim lHighlight As New A.Highlight
                                 FillFormat.SetColor(lHighlight, c)
                                 Me.Properties.AppendChild(lHighlight)
                               End Sub)
      End Get
    End Property

    Public ReadOnly Property HyperlinkManager As HyperlinkManager
      Get
        Return New HyperlinkManager(Me)
      End Get
    End Property

    Public Property HyperlinkClick As IHyperlink
      Get
        Dim lClick As A.HyperlinkOnClick = Me.Properties.GetFirstChild(Of A.HyperlinkOnClick)
        If lClick?.Id?.Value Is Nothing Then Return Nothing
        Dim lUrl As String = Me.Container?.HyperlinkRelationships.FirstOrDefault(Function(h) h.Id = lClick.Id.Value)?.Uri.OriginalString
        Return New PortionHyperlink(lUrl)
      End Get
      Set(value As IHyperlink)
        Me.SetHyperlink(value?.ExternalUrl)
      End Set
    End Property

    ''' <summary>The part whose relationships hold the link targets (the slide the run stands on).</summary>
    Private Function Container() As OpenXmlPart
      Dim lRoot As OpenXmlElement = Me.Portion.El
      Do While lRoot.Parent IsNot Nothing
        lRoot = lRoot.Parent
      Loop
      Return TryCast(lRoot, OpenXmlPartRootElement)?.OpenXmlPart
    End Function

    Friend Sub SetHyperlink(pUrl As String)
      Dim lOld As A.HyperlinkOnClick = Me.Properties.GetFirstChild(Of A.HyperlinkOnClick)
      If lOld IsNot Nothing Then lOld.Remove()
      If String.IsNullOrEmpty(pUrl) Then Return
      Dim lPart As OpenXmlPart = Me.Container
      If lPart Is Nothing Then Return
      Dim lId As String = lPart.AddHyperlinkRelationship(New Uri(pUrl, UriKind.RelativeOrAbsolute), True).Id
      Dim lClick As New A.HyperlinkOnClick With {.Id = lId}
      Dim lBefore As OpenXmlElement = Me.Properties.ChildElements.FirstOrDefault(Function(e) TypeOf e Is A.HyperlinkOnMouseOver OrElse TypeOf e Is A.RightToLeft OrElse TypeOf e Is A.ExtensionList)
      If lBefore IsNot Nothing Then lBefore.InsertBeforeSelf(lClick) Else Me.Properties.AppendChild(lClick)
    End Sub

    Public Function GetEffective() As IPortionFormatEffectiveData
      Dim lFill As New FillEffective With {.FillType = Me.FillFormat.FillType, .SolidFillColor = Me.FillFormat.SolidFillColor.Color}
      Dim lUnderlineFill As New FillEffective With {.FillType = FillType.NotDefined, .SolidFillColor = Color.Empty}
      Return New PortionEffective With {
        .AlternativeLanguageId = Me.AlternativeLanguageId, .BookmarkId = Me.BookmarkId, .Escapement = Me.Escapement, .FillFormat = lFill,
        .FontBold = Me.FontBold = NullableBool.True, .FontHeight = If(Single.IsNaN(Me.FontHeight), 18.0F, Me.FontHeight), .FontItalic = Me.FontItalic = NullableBool.True,
        .FontUnderline = If(Me.FontUnderline = TextUnderlineType.NotDefined, TextUnderlineType.None, Me.FontUnderline), .UnderlineFillFormat = lUnderlineFill,
        .LanguageId = Me.LanguageId, .LatinFont = Me.LatinFont, .HyperlinkClick = Me.HyperlinkClick, .HighlightColor = Me.HighlightColor.Color, .TextCapType = TextCapType.None, .StrikethroughType = TextStrikethroughType.None}
    End Function
  End Class

  ' ---- Tables ----

  Public Interface ICell
    ReadOnly Property TextFrame As ITextFrame
    ReadOnly Property IsMergedCell As Boolean
    Property MarginLeft As Double
    Property MarginRight As Double
    Property MarginTop As Double
    Property MarginBottom As Double
  End Interface

  Public Interface ICellCollection
    Inherits IEnumerable(Of ICell)
    Default ReadOnly Property Item(pIndex As Integer) As ICell
    ReadOnly Property Count As Integer
  End Interface

  Public Interface IRow
    Inherits IEnumerable(Of ICell)
    ReadOnly Property AsICellCollection As ICellCollection
    ReadOnly Property Count As Integer
    Property MinimalHeight As Double
    ReadOnly Property Height As Double
  End Interface

  Public Class LineFormat
    Private ReadOnly Host As Func(Of A.LinePropertiesType)
    Friend Sub New(pHost As Func(Of A.LinePropertiesType))
      Me.Host = pHost
    End Sub
    Public ReadOnly Property FillFormat As FillFormat
      Get
        Return New FillFormat(Function() Me.Host())
      End Get
    End Property
    ''' <summary>Width in points.</summary>
    Public Property Width As Double
      Get
        Return If(Me.Host().Width?.Value, 12700) / 12700.0
      End Get
      Set(value As Double)
        Me.Host().Width = CInt(value * 12700)
      End Set
    End Property
    Public Property Style As LineStyle
      Get
        Dim lValue As A.CompoundLineValues? = Me.Host().CompoundLineType?.Value
        If Not lValue.HasValue Then Return LineStyle.NotDefined
        Return If(lValue.Value = A.CompoundLineValues.Double, LineStyle.ThinThin, LineStyle.Single)
      End Get
      Set(value As LineStyle)
        If value = LineStyle.NotDefined Then Return
        Me.Host().CompoundLineType = If(value = LineStyle.ThinThin, A.CompoundLineValues.Double, A.CompoundLineValues.Single)
      End Set
    End Property
    Public Property DashStyle As LineDashStyle
      Get
        Dim lDash As A.PresetDash = Me.Host().GetFirstChild(Of A.PresetDash)
        If lDash?.Val Is Nothing Then Return LineDashStyle.NotDefined
        If lDash.Val.Value = A.PresetLineDashValues.Dot OrElse lDash.Val.Value = A.PresetLineDashValues.SystemDot Then Return LineDashStyle.Dot
        If lDash.Val.Value = A.PresetLineDashValues.Dash OrElse lDash.Val.Value = A.PresetLineDashValues.SystemDash Then Return LineDashStyle.Dash
        Return LineDashStyle.Solid
      End Get
      Set(value As LineDashStyle)
        Dim lOld As A.PresetDash = Me.Host().GetFirstChild(Of A.PresetDash)
        If lOld IsNot Nothing Then lOld.Remove()
        If value = LineDashStyle.NotDefined Then Return
        Dim lDash As New A.PresetDash With {.Val = If(value = LineDashStyle.Dot, A.PresetLineDashValues.SystemDot, If(value = LineDashStyle.Dash, A.PresetLineDashValues.Dash, A.PresetLineDashValues.Solid))}
        Dim lAfterFill As OpenXmlElement = Me.Host().ChildElements.FirstOrDefault(Function(e) TypeOf e Is A.NoFill OrElse TypeOf e Is A.SolidFill OrElse TypeOf e Is A.PatternFill OrElse TypeOf e Is A.GradientFill)
        If lAfterFill IsNot Nothing Then lAfterFill.InsertAfterSelf(lDash) Else Me.Host().PrependChild(lDash)
      End Set
    End Property
  End Class

  Public Class CellFormat
    Private ReadOnly Cell As Cell
    Friend Sub New(pCell As Cell)
      Me.Cell = pCell
    End Sub
    Public ReadOnly Property FillFormat As FillFormat
      Get
        Return New FillFormat(Function() Me.Cell.Properties)
      End Get
    End Property
    Private Function Border(Of T As {A.LinePropertiesType, New})() As LineFormat
      Return New LineFormat(Function()
                              Dim lProperties As A.TableCellProperties = Me.Cell.Properties
                              Dim lLine As T = lProperties.GetFirstChild(Of T)
                              If lLine Is Nothing Then
                                lLine = New T
                                ' Borders stand first in the cell properties, in the order left, right, top, bottom.
                                Dim lOrder As Type() = {GetType(A.LeftBorderLineProperties), GetType(A.RightBorderLineProperties), GetType(A.TopBorderLineProperties), GetType(A.BottomBorderLineProperties)}
                                Dim lMyIndex As Integer = Array.IndexOf(lOrder, GetType(T))
                                Dim lBefore As OpenXmlElement = lProperties.ChildElements.FirstOrDefault(Function(e) Array.IndexOf(lOrder, e.GetType) > lMyIndex OrElse Array.IndexOf(lOrder, e.GetType) < 0 AndAlso Not TypeOf e Is A.LeftBorderLineProperties)
                                If lBefore IsNot Nothing Then lBefore.InsertBeforeSelf(lLine) Else lProperties.AppendChild(lLine)
                              End If
                              Return lLine
                            End Function)
    End Function
    Public ReadOnly Property BorderTop As LineFormat
      Get
        Return Me.Border(Of A.TopBorderLineProperties)()
      End Get
    End Property
    Public ReadOnly Property BorderBottom As LineFormat
      Get
        Return Me.Border(Of A.BottomBorderLineProperties)()
      End Get
    End Property
    Public ReadOnly Property BorderLeft As LineFormat
      Get
        Return Me.Border(Of A.LeftBorderLineProperties)()
      End Get
    End Property
    Public ReadOnly Property BorderRight As LineFormat
      Get
        Return Me.Border(Of A.RightBorderLineProperties)()
      End Get
    End Property
  End Class

  Public Class Cell
    Implements ICell

    Friend ReadOnly El As A.TableCell
    Private ReadOnly _Table As Table

    Friend Sub New(pTable As Table, pElement As A.TableCell)
      Me._Table = pTable
      Me.El = pElement
    End Sub

    Friend Shared Function NewCellElement() As A.TableCell
      Return New A.TableCell(New A.TextBody(New A.BodyProperties, New A.ListStyle, New A.Paragraph(New A.EndParagraphRunProperties With {.Language = "en-US"})), New A.TableCellProperties)
    End Function

    Friend ReadOnly Property Properties As A.TableCellProperties
      Get
        If Me.El.TableCellProperties Is Nothing Then Me.El.AppendChild(New A.TableCellProperties)
        Return Me.El.TableCellProperties
      End Get
    End Property

    Public ReadOnly Property Table As ITable
      Get
        Return Me._Table
      End Get
    End Property

    ''' <summary>The index of the cell's row in its table and of the cell in its row.</summary>
    Public ReadOnly Property FirstRowIndex As Integer
      Get
        Return Me.El.Parent.Parent.Elements(Of A.TableRow).ToList.IndexOf(CType(Me.El.Parent, A.TableRow))
      End Get
    End Property

    Public ReadOnly Property FirstColumnIndex As Integer
      Get
        Return Me.El.Parent.Elements(Of A.TableCell).ToList.IndexOf(Me.El)
      End Get
    End Property

    Public ReadOnly Property TextFrame As ITextFrame Implements ICell.TextFrame
      Get
        If Me.El.TextBody Is Nothing Then Me.El.PrependChild(New A.TextBody(New A.BodyProperties, New A.ListStyle, New A.Paragraph))
        Return New TextFrame(Me.El.TextBody, Me)
      End Get
    End Property

    Public ReadOnly Property IsMergedCell As Boolean Implements ICell.IsMergedCell
      Get
        Return Me.El.GridSpan IsNot Nothing OrElse Me.El.RowSpan IsNot Nothing OrElse Me.El.HorizontalMerge IsNot Nothing OrElse Me.El.VerticalMerge IsNot Nothing
      End Get
    End Property

    Public ReadOnly Property CellFormat As CellFormat
      Get
        Return New CellFormat(Me)
      End Get
    End Property

    Public Property TextAnchorType As TextAnchorType
      Get
        Dim lValue As A.TextAnchoringTypeValues? = Me.El.TableCellProperties?.Anchor?.Value
        If Not lValue.HasValue Then Return TextAnchorType.NotDefined
        If lValue.Value = A.TextAnchoringTypeValues.Center Then Return TextAnchorType.Center
        If lValue.Value = A.TextAnchoringTypeValues.Bottom Then Return TextAnchorType.Bottom
        Return TextAnchorType.Top
      End Get
      Set(value As TextAnchorType)
        Me.Properties.Anchor = If(value = TextAnchorType.Center, A.TextAnchoringTypeValues.Center, If(value = TextAnchorType.Bottom, A.TextAnchoringTypeValues.Bottom, A.TextAnchoringTypeValues.Top))
      End Set
    End Property

    Public Property MarginLeft As Double Implements ICell.MarginLeft
      Get
        Return If(Me.El.TableCellProperties?.LeftMargin?.Value, 91440) / 12700.0
      End Get
      Set(value As Double)
        Me.Properties.LeftMargin = CInt(value * 12700)
      End Set
    End Property

    Public Property MarginRight As Double Implements ICell.MarginRight
      Get
        Return If(Me.El.TableCellProperties?.RightMargin?.Value, 91440) / 12700.0
      End Get
      Set(value As Double)
        Me.Properties.RightMargin = CInt(value * 12700)
      End Set
    End Property

    Public Property MarginTop As Double Implements ICell.MarginTop
      Get
        Return If(Me.El.TableCellProperties?.TopMargin?.Value, 45720) / 12700.0
      End Get
      Set(value As Double)
        Me.Properties.TopMargin = CInt(value * 12700)
      End Set
    End Property

    Public Property MarginBottom As Double Implements ICell.MarginBottom
      Get
        Return If(Me.El.TableCellProperties?.BottomMargin?.Value, 45720) / 12700.0
      End Get
      Set(value As Double)
        Me.Properties.BottomMargin = CInt(value * 12700)
      End Set
    End Property
  End Class

  Public Class Row
    Implements IRow, ICellCollection

    Private ReadOnly Table As Table
    Friend ReadOnly El As A.TableRow

    Friend Sub New(pTable As Table, pElement As A.TableRow)
      Me.Table = pTable
      Me.El = pElement
    End Sub

    Private Function Items() As List(Of ICell)
      Return Me.El.Elements(Of A.TableCell).Select(Function(c) CType(Me.Table.WrapCell(c), ICell)).ToList
    End Function

    Public ReadOnly Property AsICellCollection As ICellCollection Implements IRow.AsICellCollection
      Get
        Return Me
      End Get
    End Property

    Public ReadOnly Property Count As Integer Implements IRow.Count, ICellCollection.Count
      Get
        Return Me.El.Elements(Of A.TableCell).Count
      End Get
    End Property

    Default Public ReadOnly Property Item(pIndex As Integer) As ICell Implements ICellCollection.Item
      Get
        Return Me.Items(pIndex)
      End Get
    End Property

    ''' <summary>Row height in points.</summary>
    Public Property MinimalHeight As Double Implements IRow.MinimalHeight
      Get
        Return If(Me.El.Height?.Value, 0L) / 12700.0
      End Get
      Set(value As Double)
        Me.El.Height = CLng(value * 12700)
      End Set
    End Property

    ''' <summary>Row height in points: the height stored in the file, as nothing lays the table out here.</summary>
    Public ReadOnly Property Height As Double Implements IRow.Height
      Get
        Return Me.MinimalHeight
      End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of ICell) Implements IEnumerable(Of ICell).GetEnumerator
      Return Me.Items.GetEnumerator
    End Function

    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

  Public Class RowCollection
    Implements IEnumerable(Of IRow)
    Private ReadOnly Table As Table
    Friend Sub New(pTable As Table)
      Me.Table = pTable
    End Sub
    Private Function Items() As List(Of IRow)
      Return Me.Table.Grid.Elements(Of A.TableRow).Select(Function(r) CType(New Row(Me.Table, r), IRow)).ToList
    End Function
    Public ReadOnly Property Count As Integer
      Get
        Return Me.Table.Grid.Elements(Of A.TableRow).Count
      End Get
    End Property
    Default Public ReadOnly Property Item(pIndex As Integer) As IRow
      Get
        Return Me.Items(pIndex)
      End Get
    End Property
    Public Sub RemoveAt(pIndex As Integer, pWithAttachedRows As Boolean)
      Me.Table.Grid.Elements(Of A.TableRow).ElementAt(pIndex).Remove()
      Me.Table.UpdateHeight()
    End Sub
    ''' <summary>Inserts a copy of a row at the index.</summary>
    Public Function InsertClone(pIndex As Integer, pRow As IRow, pWithAttachedRows As Boolean) As IRow
      Dim lCopy As A.TableRow = CType(CType(pRow, Row).El.CloneNode(True), A.TableRow)
      Dim lRows As List(Of A.TableRow) = Me.Table.Grid.Elements(Of A.TableRow).ToList
      If pIndex >= lRows.Count Then lRows.Last.InsertAfterSelf(lCopy) Else lRows(pIndex).InsertBeforeSelf(lCopy)
      Me.Table.UpdateHeight()
      Return New Row(Me.Table, lCopy)
    End Function
    Public Function GetEnumerator() As IEnumerator(Of IRow) Implements IEnumerable(Of IRow).GetEnumerator
      Return Me.Items.GetEnumerator
    End Function
    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

  Public Class Column
    Private ReadOnly Table As Table
    Private ReadOnly Index As Integer
    Friend Sub New(pTable As Table, pIndex As Integer)
      Me.Table = pTable
      Me.Index = pIndex
    End Sub
    ''' <summary>Width in points.</summary>
    Public Property Width As Double
      Get
        Return Me.Table.Grid.TableGrid.Elements(Of A.GridColumn).ElementAt(Me.Index).Width.Value / 12700.0
      End Get
      Set(value As Double)
        Me.Table.Grid.TableGrid.Elements(Of A.GridColumn).ElementAt(Me.Index).Width = CLng(value * 12700)
        Me.Table.SetWidth(CSng(Me.Table.Grid.TableGrid.Elements(Of A.GridColumn).Sum(Function(c) c.Width.Value) / 12700.0))
      End Set
    End Property
  End Class

  Public Class ColumnCollection
    Private ReadOnly Table As Table
    Friend Sub New(pTable As Table)
      Me.Table = pTable
    End Sub
    Default Public ReadOnly Property Item(pIndex As Integer) As Column
      Get
        Return New Column(Me.Table, pIndex)
      End Get
    End Property
    Public ReadOnly Property Count As Integer
      Get
        Return Me.Table.Grid.TableGrid.Elements(Of A.GridColumn).Count
      End Get
    End Property
  End Class

  Public Class Table
    Inherits Shape
    Implements ITable

    Private ReadOnly Cells As New Runtime.CompilerServices.ConditionalWeakTable(Of A.TableCell, Cell)

    Friend Sub New(pSlide As BaseSlide, pElement As OpenXmlElement)
      MyBase.New(pSlide, pElement)
    End Sub

    Friend ReadOnly Property Grid As A.Table
      Get
        Return Me.El.Descendants(Of A.Table).First
      End Get
    End Property

    Friend Function WrapCell(pCell As A.TableCell) As Cell
      Return Me.Cells.GetValue(pCell, Function(c) New Cell(Me, c))
    End Function

    Friend Sub UpdateHeight()
      Dim lExtents As A.Extents = CType(Me.El, P.GraphicFrame).Transform?.Extents
      If lExtents IsNot Nothing Then lExtents.Cy = Me.Grid.Elements(Of A.TableRow).Sum(Function(r) If(r.Height?.Value, 0L))
    End Sub

    Public ReadOnly Property Rows As RowCollection
      Get
        Return New RowCollection(Me)
      End Get
    End Property

    Public ReadOnly Property Columns As ColumnCollection
      Get
        Return New ColumnCollection(Me)
      End Get
    End Property

    Public Property StylePreset As TableStylePreset
      Get
        Return If(Me.Grid.TableProperties?.GetFirstChild(Of A.TableStyleId) Is Nothing, TableStylePreset.None, TableStylePreset.MediumStyle2)
      End Get
      Set(value As TableStylePreset)
        Dim lProperties As A.TableProperties = Me.Grid.TableProperties
        If lProperties Is Nothing Then lProperties = Me.Grid.PrependChild(New A.TableProperties)
        Dim lOld As A.TableStyleId = lProperties.GetFirstChild(Of A.TableStyleId)
        If lOld IsNot Nothing Then lOld.Remove()
        ' {073A0DAA-...} is the id of the built-in "Medium Style 2 - Accent 1" table style.
        If value = TableStylePreset.MediumStyle2 Then lProperties.AppendChild(New A.TableStyleId("{073A0DAA-6AF3-43AB-8588-CEC1D06C72B9}"))
      End Set
    End Property

    ''' <summary>Merges the rectangle of cells between two cells; the first keeps its content.</summary>
    Public Function MergeCells(pCell1 As ICell, pCell2 As ICell, pAllowSplitting As Boolean) As ICell
      Dim lRows As List(Of A.TableRow) = Me.Grid.Elements(Of A.TableRow).ToList
      Dim lPosition As Func(Of A.TableCell, Point) = Function(c)
                                                        Dim lRow As A.TableRow = CType(c.Parent, A.TableRow)
                                                        Return New Point(lRow.Elements(Of A.TableCell).ToList.IndexOf(c), lRows.IndexOf(lRow))
                                                      End Function
      Dim lFirst As Point = lPosition(CType(pCell1, Cell).El)
      Dim lSecond As Point = lPosition(CType(pCell2, Cell).El)
      Dim lLeft As Integer = System.Math.Min(lFirst.X, lSecond.X), lRight As Integer = System.Math.Max(lFirst.X, lSecond.X)
      Dim lTop As Integer = System.Math.Min(lFirst.Y, lSecond.Y), lBottom As Integer = System.Math.Max(lFirst.Y, lSecond.Y)
      Dim lTopLeft As A.TableCell = lRows(lTop).Elements(Of A.TableCell).ElementAt(lLeft)
      If lRight > lLeft Then lTopLeft.GridSpan = lRight - lLeft + 1
      If lBottom > lTop Then lTopLeft.RowSpan = lBottom - lTop + 1
      For lRowIndex As Integer = lTop To lBottom
        For lColumnIndex As Integer = lLeft To lRight
          If lRowIndex = lTop AndAlso lColumnIndex = lLeft Then Continue For
          Dim lCell As A.TableCell = lRows(lRowIndex).Elements(Of A.TableCell).ElementAt(lColumnIndex)
          If lColumnIndex > lLeft Then lCell.HorizontalMerge = True
          If lRowIndex > lTop Then lCell.VerticalMerge = True
        Next
      Next
      Return Me.WrapCell(lTopLeft)
    End Function

    Friend Function ToLayoutTable() As Aspose.Internal.LayoutTable
      Dim lTable As New Aspose.Internal.LayoutTable
      lTable.ColumnWidths.AddRange(Me.Grid.TableGrid.Elements(Of A.GridColumn).Select(Function(c) c.Width.Value / 12700.0))
      For Each lRow As A.TableRow In Me.Grid.Elements(Of A.TableRow)
        Dim lCells As New List(Of Aspose.Internal.LayoutTableCell)
        For Each lCell As A.TableCell In lRow.Elements(Of A.TableCell)
          Dim lText As String = String.Join(vbLf, lCell.Descendants(Of A.Paragraph).Select(Function(p) String.Concat(p.Elements(Of A.Run).Select(Function(r) r.Text?.Text))))
          Dim lFill As Color = FillFormat.ColorOf(lCell.TableCellProperties?.GetFirstChild(Of A.SolidFill))
          Dim lSize As Integer? = lCell.Descendants(Of A.RunProperties).FirstOrDefault?.FontSize?.Value
          lCells.Add(New Aspose.Internal.LayoutTableCell With {.Text = If(lCell.HorizontalMerge IsNot Nothing OrElse lCell.VerticalMerge IsNot Nothing, String.Empty, lText), .Fill = lFill, .FontSize = If(lSize.HasValue, lSize.Value / 100.0, 12)})
        Next
        lTable.Rows.Add(lCells)
        lTable.RowHeights.Add(System.Math.Max(If(lRow.Height?.Value, 0L) / 12700.0, Aspose.Internal.LayoutDocument.TableRowHeight(lTable, lTable.Rows.Count - 1, lTable.ColumnWidths.Select(Function(w) System.Math.Max(w, 10)).ToList)))
      Next
      Return lTable
    End Function
  End Class

End Namespace

Namespace Aspose.Slides.Charts

  Public Enum CategoryAxisType
    Auto
    Text
    [Date]
  End Enum

  Public Class ChartLineFormat
    Public ReadOnly Property FillFormat As New ChartFillFormat
  End Class

  Public Class ChartColorFormat
    Public Property Color As Color
  End Class

  Public Class ChartFillFormat
    Public Property FillType As FillType
    Public ReadOnly Property SolidFillColor As New ChartColorFormat
  End Class

  Public Class ChartFormat
    Public ReadOnly Property Line As New ChartLineFormat
    Public ReadOnly Property Fill As New ChartFillFormat
  End Class

  Public Class Axis
    Public Property IsAutomaticMinValue As Boolean = True
    Public Property MinValue As Double
    Public Property IsAutomaticMaxValue As Boolean = True
    Public Property MaxValue As Double
    Public Property CategoryAxisType As CategoryAxisType = CategoryAxisType.Auto
    Public ReadOnly Property Format As New ChartFormat
  End Class

  Public Interface IAxesManager
    ReadOnly Property VerticalAxis As Axis
    ReadOnly Property HorizontalAxis As Axis
    ReadOnly Property SecondaryVerticalAxis As Axis
    ReadOnly Property SecondaryHorizontalAxis As Axis
  End Interface

  Friend Class AxesManager
    Implements IAxesManager
    Public ReadOnly Property VerticalAxis As New Axis Implements IAxesManager.VerticalAxis
    Public ReadOnly Property HorizontalAxis As New Axis Implements IAxesManager.HorizontalAxis
    Public ReadOnly Property SecondaryVerticalAxis As Axis Implements IAxesManager.SecondaryVerticalAxis
    Public ReadOnly Property SecondaryHorizontalAxis As Axis Implements IAxesManager.SecondaryHorizontalAxis
  End Class

  Public Interface IOverridableText
    Function AddTextFrameForOverriding(pText As String) As ITextFrame
  End Interface

  Public Class ChartTitle
    Implements IOverridableText
    Public Property Text As String = String.Empty
    Public Function AddTextFrameForOverriding(pText As String) As ITextFrame Implements IOverridableText.AddTextFrameForOverriding
      Me.Text = pText
      Return Nothing
    End Function
  End Class

  Public Class ChartSeries
    Public ReadOnly Property Format As New ChartFormat
  End Class

  Public Class ChartSeriesCollection
    Private ReadOnly Items As New List(Of ChartSeries)
    Public ReadOnly Property Count As Integer
      Get
        Return Me.Items.Count
      End Get
    End Property
    Default Public ReadOnly Property Item(pIndex As Integer) As ChartSeries
      Get
        Return Me.Items(pIndex)
      End Get
    End Property
  End Class

  Public Interface IChartDataCell
    Property Value As Object
    Property CustomNumberFormat As String
  End Interface

  Friend Class ChartDataCell
    Implements IChartDataCell
    Public Property Value As Object Implements IChartDataCell.Value
    Public Property CustomNumberFormat As String Implements IChartDataCell.CustomNumberFormat
  End Class

  Public Interface IChartDataWorkbook
  End Interface

  ''' <summary>The chart's data sheet, held in memory.</summary>
  Public Class ChartDataWorkbook
    Implements IChartDataWorkbook
    Private ReadOnly Cells As New Dictionary(Of String, ChartDataCell)
    Public Sub Clear(pWorksheetIndex As Integer)
      Me.Cells.Clear()
    End Sub
    Public Function GetCell(pWorksheetIndex As Integer, pRow As Integer, pColumn As Integer) As IChartDataCell
      Dim lKey As String = pWorksheetIndex & ":" & pRow & ":" & pColumn
      If Not Me.Cells.ContainsKey(lKey) Then Me.Cells(lKey) = New ChartDataCell
      Return Me.Cells(lKey)
    End Function
  End Class

  Public Class ChartData
    Private ReadOnly Chart As Chart
    Friend Sub New(pChart As Chart)
      Me.Chart = pChart
    End Sub
    Public ReadOnly Property Series As New ChartSeriesCollection
    Public ReadOnly Property ChartDataWorkbook As IChartDataWorkbook = New ChartDataWorkbook
    Public Property Range As String = String.Empty
    ''' <summary>The chart's embedded workbook, or an empty workbook where it has none.</summary>
    Public Function ReadWorkbookStream() As MemoryStream
      Dim lChartPart As ChartPart = Me.Chart.ChartPart
      Dim lEmbedded As OpenXmlPart = If(lChartPart Is Nothing, Nothing, CType(lChartPart.EmbeddedPackagePart, OpenXmlPart))
      Dim lBuffer As New MemoryStream
      If lEmbedded IsNot Nothing Then
        Using lStream As Stream = lEmbedded.GetStream
          lStream.CopyTo(lBuffer)
        End Using
      Else
        Using lWorkbook As New Aspose.Cells.Workbook
          lWorkbook.Save(lBuffer, Aspose.Cells.SaveFormat.Xlsx)
        End Using
      End If
      lBuffer.Position = 0
      Return lBuffer
    End Function
    Public Sub SetRange(pRange As String)
      Me.Range = pRange
    End Sub
  End Class

  ''' <summary>A chart frame: its settings are held here and not written back into the chart part.</summary>
  Public Class Chart
    Inherits Shape
    Private ReadOnly _ChartData As ChartData
    Private ReadOnly _Axes As New AxesManager
    Private ReadOnly _Title As New ChartTitle

    Friend Sub New(pSlide As BaseSlide, pElement As OpenXmlElement)
      MyBase.New(pSlide, pElement)
      Me._ChartData = New ChartData(Me)
    End Sub

    Friend ReadOnly Property ChartPart As ChartPart
      Get
        Dim lReference As DocumentFormat.OpenXml.Drawing.Charts.ChartReference = Me.El.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.ChartReference).FirstOrDefault
        If lReference?.Id?.Value Is Nothing Then Return Nothing
        Return TryCast(Me.Slide.Part.GetPartById(lReference.Id.Value), ChartPart)
      End Get
    End Property

    Public ReadOnly Property HasTitle As Boolean
      Get
        Dim lPart As ChartPart = Me.ChartPart
        Return lPart IsNot Nothing AndAlso lPart.ChartSpace.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.Title).Any
      End Get
    End Property

    Public ReadOnly Property ChartTitle As ChartTitle
      Get
        Return Me._Title
      End Get
    End Property

    Public ReadOnly Property Axes As IAxesManager
      Get
        Return Me._Axes
      End Get
    End Property

    Public ReadOnly Property ChartData As ChartData
      Get
        Return Me._ChartData
      End Get
    End Property
  End Class

End Namespace

Namespace Aspose.Slides.SmartArt

  Public Interface ISmartArtNodeCollection
    Inherits IEnumerable(Of SmartArtNode)
    Default ReadOnly Property Item(pIndex As Integer) As SmartArtNode
  End Interface

  ''' <summary>A SmartArt node: its text in the diagram's data part.</summary>
  Public Class SmartArtNode
    Private ReadOnly Point As DGM.Point
    Friend Sub New(pPoint As DGM.Point)
      Me.Point = pPoint
    End Sub
    Public ReadOnly Property TextFrame As ITextFrame
      Get
        Dim lText As DGM.TextBody = Me.Point.TextBody
        If lText Is Nothing Then Return Nothing
        Return New TextFrame(lText, Me)
      End Get
    End Property
  End Class

  Friend Class SmartArtNodeCollection
    Implements ISmartArtNodeCollection
    Private ReadOnly Items As List(Of SmartArtNode)
    Friend Sub New(pItems As List(Of SmartArtNode))
      Me.Items = pItems
    End Sub
    Default Public ReadOnly Property Item(pIndex As Integer) As SmartArtNode Implements ISmartArtNodeCollection.Item
      Get
        Return Me.Items(pIndex)
      End Get
    End Property
    Public Function GetEnumerator() As IEnumerator(Of SmartArtNode) Implements IEnumerable(Of SmartArtNode).GetEnumerator
      Return Me.Items.GetEnumerator
    End Function
    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

  Public Class SmartArt
    Inherits Shape
    Friend Sub New(pSlide As BaseSlide, pElement As OpenXmlElement)
      MyBase.New(pSlide, pElement)
    End Sub
    ''' <summary>The diagram's nodes (its data model points that hold text), in document order.</summary>
    Public ReadOnly Property AllNodes As ISmartArtNodeCollection
      Get
        Dim lIds As DGM.RelationshipIds = Me.El.Descendants(Of DGM.RelationshipIds).FirstOrDefault
        Dim lList As New List(Of SmartArtNode)
        If lIds?.DataPart?.Value IsNot Nothing Then
          Dim lPart As DiagramDataPart = TryCast(Me.Slide.Part.GetPartById(lIds.DataPart.Value), DiagramDataPart)
          If lPart IsNot Nothing Then
            For Each lPoint As DGM.Point In lPart.DataModelRoot.Descendants(Of DGM.Point)
              If lPoint.Type Is Nothing OrElse lPoint.Type.Value = DGM.PointValues.Node Then lList.Add(New SmartArtNode(lPoint))
            Next
          End If
        End If
        Return New SmartArtNodeCollection(lList)
      End Get
    End Property
  End Class

End Namespace
