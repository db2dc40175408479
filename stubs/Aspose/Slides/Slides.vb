' Stand-in for the paid presentation library (namespaces Aspose.Slides, .Export, .Charts, .SmartArt)
' that the server calls: only the called members. The .pptx is held and edited with
' DocumentFormat.OpenXml (slides, shapes, text, tables, pictures, SmartArt text); PDF and slide
' images are drawn by the plain layout in Common/Layout.vb.
' Charts: the series and axis settings the server writes are held on the chart object only; the
' chart part of the file is not rewritten by this replacement.
Imports System.Drawing
Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports A = DocumentFormat.OpenXml.Drawing
Imports P = DocumentFormat.OpenXml.Presentation
Imports P14 = DocumentFormat.OpenXml.Office2010.PowerPoint

Namespace Aspose.Slides

  Public Class License
    Public Sub SetLicense(pStream As Stream)
      Aspose.Internal.LicenseCheck.Apply(pStream)
    End Sub
  End Class

  Public Enum NullableBool
    NotDefined = -1
    [False] = 0
    [True] = 1
  End Enum

  Public Enum TextAnchorType
    Top
    Center
    Bottom
    Justified
    Distributed
    NotDefined
  End Enum

  Public Enum TextAlignment
    Left
    Center
    Right
    Justify
    JustifyLow
    Distributed
    NotDefined
  End Enum

  Public Enum FillType
    NotDefined
    NoFill
    Solid
    Gradient
    Pattern
    Picture
    Group
  End Enum

  Public Enum PatternStyle
    NotDefined
    Horizontal
    Vertical
    WideUpwardDiagonal
    WideDownwardDiagonal
  End Enum

  Public Enum LineStyle
    NotDefined
    [Single]
    ThinThin
    ThickThin
    ThinThick
    ThickBetweenThin
  End Enum

  Public Enum LineDashStyle
    NotDefined
    Solid
    Dot
    Dash
    LargeDash
  End Enum

  Public Enum ShapeType
    Rectangle
  End Enum

  Public Enum TextAutofitType
    NotDefined
    None
    Normal
    Shape
  End Enum

  Public Enum TextUnderlineType
    NotDefined
    None
    Words
    [Single]
    [Double]
  End Enum

  Public Enum TextCapType
    NotDefined
    None
    Small
    All
  End Enum

  Public Enum TextStrikethroughType
    NotDefined
    None
    [Single]
    [Double]
  End Enum

  Public Enum HyperlinkColorSource
    Styles
    PortionFormat
  End Enum

  Public Enum TableStylePreset
    None
    MediumStyle2
  End Enum

  Public Enum ImageFormat
    Png
    Jpeg
    Bmp
  End Enum

  Public Interface IImage
    Inherits IDisposable
    Sub Save(pStream As Stream, pFormat As ImageFormat)
  End Interface

  ''' <summary>A rendered slide.</summary>
  Friend Class SlideImage
    Implements IImage
    Private ReadOnly Bitmap As Bitmap
    Friend Sub New(pBitmap As Bitmap)
      Me.Bitmap = pBitmap
    End Sub
    Public Sub Save(pStream As Stream, pFormat As ImageFormat) Implements IImage.Save
      Me.Bitmap.Save(pStream, If(pFormat = ImageFormat.Jpeg, Imaging.ImageFormat.Jpeg, If(pFormat = ImageFormat.Bmp, Imaging.ImageFormat.Bmp, Imaging.ImageFormat.Png)))
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
      Me.Bitmap.Dispose()
    End Sub
  End Class

  ''' <summary>An image of the presentation: the bytes of an image part, or of an image not yet placed.</summary>
  Public Interface IPPImage
    ReadOnly Property Image As IImage
  End Interface

  Friend Class PPImage
    Implements IPPImage, IImage
    Friend ReadOnly Data As Byte()
    Friend Sub New(pData As Byte())
      Me.Data = pData
    End Sub
    Public ReadOnly Property Image As IImage Implements IPPImage.Image
      Get
        Return Me
      End Get
    End Property
    Public Sub Save(pStream As Stream, pFormat As ImageFormat) Implements IImage.Save
      Using lIn As New MemoryStream(Me.Data), lImage As System.Drawing.Image = System.Drawing.Image.FromStream(lIn)
        lImage.Save(pStream, If(pFormat = ImageFormat.Jpeg, Imaging.ImageFormat.Jpeg, If(pFormat = ImageFormat.Bmp, Imaging.ImageFormat.Bmp, Imaging.ImageFormat.Png)))
      End Using
    End Sub
    ''' <summary>Holds only bytes: nothing to release.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

  Public Class ImageCollection
    Public Function AddImage(pData As Byte()) As IPPImage
      Return New PPImage(pData)
    End Function
  End Class

  Public Class DocumentProperties
    Private ReadOnly Presentation As Presentation
    Friend Sub New(pPresentation As Presentation)
      Me.Presentation = pPresentation
    End Sub
    Public Property Title As String
      Get
        Return If(Me.Presentation.Package.PackageProperties.Title, String.Empty)
      End Get
      Set(value As String)
        Me.Presentation.Package.PackageProperties.Title = value
      End Set
    End Property
  End Class

  Public Class SlideSize
    Private ReadOnly Presentation As Presentation
    Friend Sub New(pPresentation As Presentation)
      Me.Presentation = pPresentation
    End Sub
    ''' <summary>The slide size in points.</summary>
    Public ReadOnly Property Size As SizeF
      Get
        Dim lSize As P.SlideSize = Me.Presentation.Part.Presentation.SlideSize
        If lSize Is Nothing Then Return New SizeF(720, 540)
        Return New SizeF(CSng(lSize.Cx.Value / 12700.0), CSng(lSize.Cy.Value / 12700.0))
      End Get
    End Property
  End Class

  Public Class Presentation
    Implements IDisposable

    Private ReadOnly Stream As MemoryStream
    Friend ReadOnly Package As PresentationDocument
    Friend ReadOnly SlideObjects As New Dictionary(Of OpenXmlPart, BaseSlide)
    Public ReadOnly Property Slides As SlideCollection
    Public ReadOnly Property Images As New ImageCollection
    Public ReadOnly Property DocumentProperties As DocumentProperties
    Public ReadOnly Property SlideSize As SlideSize
    Public ReadOnly Property Sections As SectionCollection

    ''' <summary>A new presentation: one master, one blank layout and one empty 4:3 slide.</summary>
    Public Sub New()
      Me.Stream = New MemoryStream
      Me.Package = PresentationDocument.Create(Me.Stream, PresentationDocumentType.Presentation)
      Aspose.Internal.PresentationFactory.Build(Me.Package)
      Me.Slides = New SlideCollection(Me)
      Me.DocumentProperties = New DocumentProperties(Me)
      Me.SlideSize = New SlideSize(Me)
      Me.Sections = New SectionCollection(Me)
    End Sub

    Public Sub New(pFilePath As String)
      Me.New(New MemoryStream(File.ReadAllBytes(pFilePath)))
    End Sub

    Public Sub New(pStream As Stream)
      Me.Stream = New MemoryStream
      pStream.CopyTo(Me.Stream)
      Me.Stream.Position = 0
      Me.Package = PresentationDocument.Open(Me.Stream, True)
      If Me.Package.DocumentType <> PresentationDocumentType.Presentation Then Me.Package.ChangeDocumentType(PresentationDocumentType.Presentation)
      Me.Slides = New SlideCollection(Me)
      Me.DocumentProperties = New DocumentProperties(Me)
      Me.SlideSize = New SlideSize(Me)
      Me.Sections = New SectionCollection(Me)
    End Sub

    Friend ReadOnly Property Part As PresentationPart
      Get
        Return Me.Package.PresentationPart
      End Get
    End Property

    Friend Function SlideOf(pPart As OpenXmlPart) As BaseSlide
      Dim lSlide As BaseSlide = Nothing
      If Not Me.SlideObjects.TryGetValue(pPart, lSlide) Then
        If TypeOf pPart Is SlidePart Then
          lSlide = New Slide(Me, CType(pPart, SlidePart))
        ElseIf TypeOf pPart Is SlideLayoutPart Then
          lSlide = New LayoutSlide(Me, CType(pPart, SlideLayoutPart))
        Else
          lSlide = New MasterSlide(Me, CType(pPart, SlideMasterPart))
        End If
        Me.SlideObjects(pPart) = lSlide
      End If
      Return lSlide
    End Function

    Public ReadOnly Property Masters As List(Of IMasterSlide)
      Get
        Dim lList As New List(Of IMasterSlide)
        For Each lId As P.SlideMasterId In Me.Part.Presentation.SlideMasterIdList.Elements(Of P.SlideMasterId)
          lList.Add(CType(Me.SlideOf(Me.Part.GetPartById(lId.RelationshipId.Value)), IMasterSlide))
        Next
        Return lList
      End Get
    End Property

    Public Function GetSlideById(pId As UInteger) As IBaseSlide
      For Each lSlide As ISlide In Me.Slides
        If lSlide.SlideId = pId Then Return lSlide
      Next
      For Each lMaster As IMasterSlide In Me.Masters
        If lMaster.SlideId = pId Then Return lMaster
        For Each lLayout As ILayoutSlide In lMaster.LayoutSlides
          If lLayout.SlideId = pId Then Return lLayout
        Next
      Next
      Return Nothing
    End Function

    Public Sub Save(pStream As Stream, pFormat As Aspose.Slides.Export.SaveFormat)
      If pFormat = Aspose.Slides.Export.SaveFormat.Pdf Then
        Me.Save(pStream, pFormat, New Aspose.Slides.Export.PdfOptions)
        Return
      End If
      For Each lSlide As BaseSlide In Me.SlideObjects.Values
        lSlide.SaveXml()
      Next
      Me.Part.Presentation.Save()
      Using lClone As OpenXmlPackage = Me.Package.Clone(pStream)
      End Using
    End Sub

    Public Sub Save(pStream As Stream, pFormat As Aspose.Slides.Export.SaveFormat, pOptions As Aspose.Slides.Export.PdfOptions)
      If pFormat <> Aspose.Slides.Export.SaveFormat.Pdf Then
        Me.Save(pStream, pFormat)
        Return
      End If
      Dim lPages As New List(Of Aspose.Internal.LayoutPage)
      For Each lSlide As Slide In Me.Slides.OfType(Of Slide)
        lPages.Add(lSlide.ToLayout)
      Next
      Dim lBytes As Byte() = Aspose.Internal.LayoutWriter.ToPdf(lPages, Me.DocumentProperties.Title)
      pStream.Write(lBytes, 0, lBytes.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Me.Package.Dispose()
      Me.Stream.Dispose()
    End Sub

  End Class

  Public Interface IBaseSlide
    ReadOnly Property SlideId As UInteger
    ReadOnly Property Shapes As IShapeCollection
    ReadOnly Property Presentation As Presentation
  End Interface

  Public Interface ISlide
    Inherits IBaseSlide
    Function GetImage(pScaleX As Single, pScaleY As Single) As IImage
  End Interface

  Public Interface ILayoutSlide
    Inherits IBaseSlide
    ReadOnly Property Slide As IBaseSlide
  End Interface

  Public Interface IMasterSlide
    Inherits IBaseSlide
    ReadOnly Property Slide As IBaseSlide
    ReadOnly Property LayoutSlides As List(Of ILayoutSlide)
  End Interface

  Public MustInherit Class BaseSlide
    Implements IBaseSlide

    Friend ReadOnly Owner As Presentation
    Friend ReadOnly Part As OpenXmlPart
    Private ReadOnly _Shapes As ShapeCollection

    Friend Sub New(pOwner As Presentation, pPart As OpenXmlPart)
      Me.Owner = pOwner
      Me.Part = pPart
      Me._Shapes = New ShapeCollection(Me)
    End Sub

    Friend MustOverride ReadOnly Property Root As OpenXmlPartRootElement
    Public MustOverride ReadOnly Property SlideId As UInteger Implements IBaseSlide.SlideId

    Friend ReadOnly Property Tree As P.ShapeTree
      Get
        Return Me.Root.Descendants(Of P.ShapeTree).First
      End Get
    End Property

    Public ReadOnly Property Shapes As IShapeCollection Implements IBaseSlide.Shapes
      Get
        Return Me._Shapes
      End Get
    End Property

    Public ReadOnly Property Presentation As Presentation Implements IBaseSlide.Presentation
      Get
        Return Me.Owner
      End Get
    End Property

    Friend Sub SaveXml()
      Me.Root.Save()
    End Sub

    ''' <summary>The slide's shapes placed on a page of the slide's size.</summary>
    Friend Function ToLayout() As Aspose.Internal.LayoutPage
      Dim lSize As SizeF = Me.Owner.SlideSize.Size
      Dim lPage As New Aspose.Internal.LayoutPage With {.Width = lSize.Width, .Height = lSize.Height}
      For Each lShape As Shape In Me._Shapes.All
        Dim lPlaced As New Aspose.Internal.LayoutPlaced With {.X = lShape.X, .Y = lShape.Y, .Width = lShape.Width, .Height = lShape.Height}
        If TypeOf lShape Is PictureFrame Then
          lPlaced.Image = CType(lShape, PictureFrame).ImageBytes
        ElseIf TypeOf lShape Is Table Then
          lPlaced.Table = CType(lShape, Table).ToLayoutTable
          If lPlaced.Table.Rows.Count = 0 Then Continue For
          Dim lY As Double = lShape.Y
          For lRowIndex As Integer = 0 To lPlaced.Table.Rows.Count - 1
            Dim lRowTable As New Aspose.Internal.LayoutTable
            lRowTable.Rows.Add(lPlaced.Table.Rows(lRowIndex))
            lRowTable.ColumnWidths.AddRange(lPlaced.Table.ColumnWidths)
            lRowTable.RowHeights.Add(lPlaced.Table.RowHeights(lRowIndex))
            lPage.Items.Add(New Aspose.Internal.LayoutPlaced With {.X = lShape.X, .Y = lY, .Width = lShape.Width, .Height = lPlaced.Table.RowHeights(lRowIndex), .Table = lRowTable})
            lY += lPlaced.Table.RowHeights(lRowIndex)
          Next
          Continue For
        ElseIf TypeOf lShape Is AutoShape AndAlso CType(lShape, AutoShape).TextFrame IsNot Nothing Then
          Dim lFrame As ITextFrame = CType(lShape, AutoShape).TextFrame
          lPlaced.Text = lFrame.Text
          Dim lFirst As IPortion = lFrame.Paragraphs.SelectMany(Function(p) p.Portions).FirstOrDefault
          lPlaced.FontSize = If(lFirst Is Nothing, 18, lFirst.PortionFormat.GetEffective.FontHeight)
          lPlaced.Bold = lFirst IsNot Nothing AndAlso lFirst.PortionFormat.GetEffective.FontBold
        Else
          Continue For
        End If
        lPage.Items.Add(lPlaced)
      Next
      Return lPage
    End Function
  End Class

  Public Class Slide
    Inherits BaseSlide
    Implements ISlide

    Friend Sub New(pOwner As Presentation, pPart As SlidePart)
      MyBase.New(pOwner, pPart)
    End Sub

    Friend Overrides ReadOnly Property Root As OpenXmlPartRootElement
      Get
        Return CType(Me.Part, SlidePart).Slide
      End Get
    End Property

    Public Overrides ReadOnly Property SlideId As UInteger
      Get
        Dim lRelationId As String = Me.Owner.Part.GetIdOfPart(Me.Part)
        Return Me.Owner.Part.Presentation.SlideIdList.Elements(Of P.SlideId).First(Function(s) s.RelationshipId.Value = lRelationId).Id.Value
      End Get
    End Property

    ''' <summary>Draws the slide; scales are pixels per point.</summary>
    Public Function GetImage(pScaleX As Single, pScaleY As Single) As IImage Implements ISlide.GetImage
      Return New SlideImage(Aspose.Internal.LayoutWriter.ToImage(Me.ToLayout, pScaleX * 72.0))
    End Function
  End Class

  Public Class LayoutSlide
    Inherits BaseSlide
    Implements ILayoutSlide

    Friend Sub New(pOwner As Presentation, pPart As SlideLayoutPart)
      MyBase.New(pOwner, pPart)
    End Sub

    Friend Overrides ReadOnly Property Root As OpenXmlPartRootElement
      Get
        Return CType(Me.Part, SlideLayoutPart).SlideLayout
      End Get
    End Property

    Public Overrides ReadOnly Property SlideId As UInteger
      Get
        Dim lMaster As SlideMasterPart = CType(Me.Part, SlideLayoutPart).SlideMasterPart
        Dim lRelationId As String = lMaster.GetIdOfPart(Me.Part)
        Return lMaster.SlideMaster.SlideLayoutIdList.Elements(Of P.SlideLayoutId).First(Function(s) s.RelationshipId.Value = lRelationId).Id.Value
      End Get
    End Property

    Public ReadOnly Property Slide As IBaseSlide Implements ILayoutSlide.Slide
      Get
        Return Me
      End Get
    End Property
  End Class

  Public Class MasterSlide
    Inherits BaseSlide
    Implements IMasterSlide

    Friend Sub New(pOwner As Presentation, pPart As SlideMasterPart)
      MyBase.New(pOwner, pPart)
    End Sub

    Friend Overrides ReadOnly Property Root As OpenXmlPartRootElement
      Get
        Return CType(Me.Part, SlideMasterPart).SlideMaster
      End Get
    End Property

    Public Overrides ReadOnly Property SlideId As UInteger
      Get
        Dim lRelationId As String = Me.Owner.Part.GetIdOfPart(Me.Part)
        Return Me.Owner.Part.Presentation.SlideMasterIdList.Elements(Of P.SlideMasterId).First(Function(s) s.RelationshipId.Value = lRelationId).Id.Value
      End Get
    End Property

    Public ReadOnly Property Slide As IBaseSlide Implements IMasterSlide.Slide
      Get
        Return Me
      End Get
    End Property

    Public ReadOnly Property LayoutSlides As List(Of ILayoutSlide) Implements IMasterSlide.LayoutSlides
      Get
        Dim lMaster As SlideMasterPart = CType(Me.Part, SlideMasterPart)
        Dim lList As New List(Of ILayoutSlide)
        If lMaster.SlideMaster.SlideLayoutIdList IsNot Nothing Then
          For Each lId As P.SlideLayoutId In lMaster.SlideMaster.SlideLayoutIdList.Elements(Of P.SlideLayoutId)
            lList.Add(CType(Me.Owner.SlideOf(lMaster.GetPartById(lId.RelationshipId.Value)), ILayoutSlide))
          Next
        End If
        Return lList
      End Get
    End Property
  End Class

  Public Class SlideCollection
    Implements IEnumerable(Of ISlide)

    Private ReadOnly Owner As Presentation

    Friend Sub New(pOwner As Presentation)
      Me.Owner = pOwner
    End Sub

    Private Function IdList() As P.SlideIdList
      Dim lPresentation As P.Presentation = Me.Owner.Part.Presentation
      If lPresentation.SlideIdList Is Nothing Then lPresentation.SlideIdList = New P.SlideIdList
      Return lPresentation.SlideIdList
    End Function

    Private Function Items() As List(Of ISlide)
      Return Me.IdList.Elements(Of P.SlideId).Select(Function(s) CType(Me.Owner.SlideOf(Me.Owner.Part.GetPartById(s.RelationshipId.Value)), ISlide)).ToList
    End Function

    Public ReadOnly Property Count As Integer
      Get
        Return Me.IdList.Elements(Of P.SlideId).Count
      End Get
    End Property

    Default Public ReadOnly Property Item(pIndex As Integer) As ISlide
      Get
        Return Me.Items(pIndex)
      End Get
    End Property

    Public Sub RemoveAt(pIndex As Integer)
      Dim lId As P.SlideId = Me.IdList.Elements(Of P.SlideId).ElementAt(pIndex)
      Dim lPart As OpenXmlPart = Me.Owner.Part.GetPartById(lId.RelationshipId.Value)
      For Each lSection As ISection In Me.Owner.Sections
        CType(lSection, Section).RemoveSlideId(lId.Id.Value)
      Next
      lId.Remove()
      Me.Owner.SlideObjects.Remove(lPart)
      Me.Owner.Part.DeletePart(lPart)
    End Sub

    Public Function AddClone(pSlide As ISlide) As ISlide
      Return Me.InsertClone(Me.Count, pSlide)
    End Function

    Public Function AddClone(pSlide As ISlide, pSection As ISection) As ISlide
      Dim lSlide As ISlide = Me.InsertClone(Me.Count, pSlide)
      For Each lSection As ISection In Me.Owner.Sections
        CType(lSection, Section).RemoveSlideId(lSlide.SlideId)
      Next
      CType(pSection, Section).AddSlideId(lSlide.SlideId)
      Return lSlide
    End Function

    ''' <summary>Inserts a copy of a slide (of this or another presentation) at the index.</summary>
    Public Function InsertClone(pIndex As Integer, pSlide As IBaseSlide) As ISlide
      Dim lSource As BaseSlide = CType(pSlide, BaseSlide)
      Dim lSourcePart As SlidePart = TryCast(lSource.Part, SlidePart)
      If lSourcePart Is Nothing Then Throw New NotSupportedException("Only normal slides can be cloned by this replacement.")
      Dim lPart As SlidePart = Me.Owner.Part.AddNewPart(Of SlidePart)()
      lPart.Slide = CType(lSourcePart.Slide.CloneNode(True), P.Slide)
      ' Relationships: the layout of the same name (or the first), other parts copied or shared by their old id.
      For Each lRelation As IdPartPair In lSourcePart.Parts
        If TypeOf lRelation.OpenXmlPart Is SlideLayoutPart Then
          Dim lLayout As SlideLayoutPart = Aspose.Internal.PresentationFactory.MatchLayout(Me.Owner.Part, CType(lRelation.OpenXmlPart, SlideLayoutPart))
          lPart.AddPart(lLayout, lRelation.RelationshipId)
        ElseIf TypeOf lRelation.OpenXmlPart Is NotesSlidePart Then
          Continue For
        Else
          lPart.AddPart(lRelation.OpenXmlPart, lRelation.RelationshipId)
        End If
      Next
      For Each lLink As HyperlinkRelationship In lSourcePart.HyperlinkRelationships
        lPart.AddHyperlinkRelationship(lLink.Uri, lLink.IsExternal, lLink.Id)
      Next
      Dim lList As P.SlideIdList = Me.IdList
      Dim lNewId As UInteger = System.Math.Max(256UI, lList.Elements(Of P.SlideId).Select(Function(s) s.Id.Value).DefaultIfEmpty(255UI).Max + 1UI)
      Dim lIdElement As New P.SlideId With {.Id = lNewId, .RelationshipId = Me.Owner.Part.GetIdOfPart(lPart)}
      Dim lExisting As List(Of P.SlideId) = lList.Elements(Of P.SlideId).ToList
      If pIndex >= lExisting.Count Then lList.AppendChild(lIdElement) Else lExisting(pIndex).InsertBeforeSelf(lIdElement)
      ' A slide cloned inside a section joins the section of the slide before it.
      Dim lBefore As P.SlideId = TryCast(lIdElement.PreviousSibling, P.SlideId)
      If lBefore IsNot Nothing Then
        For Each lSection As ISection In Me.Owner.Sections
          If CType(lSection, Section).HasSlideId(lBefore.Id.Value) Then CType(lSection, Section).AddSlideIdAfter(lNewId, lBefore.Id.Value)
        Next
      End If
      Return CType(Me.Owner.SlideOf(lPart), ISlide)
    End Function

    Public Function GetEnumerator() As IEnumerator(Of ISlide) Implements IEnumerable(Of ISlide).GetEnumerator
      Return Me.Items.GetEnumerator
    End Function

    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

  Public Interface ISection
    ReadOnly Property Name As String
    Function GetSlidesListOfSection() As List(Of ISlide)
  End Interface

  ''' <summary>A section of the presentation's section list (PowerPoint 2010 extension).</summary>
  Public Class Section
    Implements ISection
    Private ReadOnly Owner As Presentation
    Friend ReadOnly Element As P14.Section
    Friend Sub New(pOwner As Presentation, pElement As P14.Section)
      Me.Owner = pOwner
      Me.Element = pElement
    End Sub
    Public ReadOnly Property Name As String Implements ISection.Name
      Get
        Return If(Me.Element.Name?.Value, String.Empty)
      End Get
    End Property
    Private Function IdList() As P14.SectionSlideIdList
      If Me.Element.SectionSlideIdList Is Nothing Then Me.Element.SectionSlideIdList = New P14.SectionSlideIdList
      Return Me.Element.SectionSlideIdList
    End Function
    Friend Function HasSlideId(pId As UInteger) As Boolean
      Return Me.IdList.Elements(Of P14.SectionSlideIdListEntry).Any(Function(e) e.Id.Value = pId)
    End Function
    Friend Sub AddSlideId(pId As UInteger)
      Me.IdList.AppendChild(New P14.SectionSlideIdListEntry With {.Id = pId})
    End Sub
    Friend Sub AddSlideIdAfter(pId As UInteger, pAfter As UInteger)
      Dim lAfter As P14.SectionSlideIdListEntry = Me.IdList.Elements(Of P14.SectionSlideIdListEntry).First(Function(e) e.Id.Value = pAfter)
      lAfter.InsertAfterSelf(New P14.SectionSlideIdListEntry With {.Id = pId})
    End Sub
    Friend Sub RemoveSlideId(pId As UInteger)
      For Each lEntry As P14.SectionSlideIdListEntry In Me.IdList.Elements(Of P14.SectionSlideIdListEntry).Where(Function(e) e.Id.Value = pId).ToList
        lEntry.Remove()
      Next
    End Sub
    Public Function GetSlidesListOfSection() As List(Of ISlide) Implements ISection.GetSlidesListOfSection
      Dim lIds As List(Of UInteger) = Me.IdList.Elements(Of P14.SectionSlideIdListEntry).Select(Function(e) e.Id.Value).ToList
      Return Me.Owner.Slides.Where(Function(s) lIds.Contains(s.SlideId)).ToList
    End Function
  End Class

  Public Class SectionCollection
    Implements IEnumerable(Of ISection)
    Private ReadOnly Owner As Presentation
    Private ReadOnly Wrappers As New Dictionary(Of P14.Section, Section)
    Friend Sub New(pOwner As Presentation)
      Me.Owner = pOwner
    End Sub
    Private Function List(pCreate As Boolean) As P14.SectionList
      Dim lPresentation As P.Presentation = Me.Owner.Part.Presentation
      Dim lList As P14.SectionList = lPresentation.Descendants(Of P14.SectionList).FirstOrDefault
      If lList Is Nothing AndAlso pCreate Then
        If lPresentation.PresentationExtensionList Is Nothing Then lPresentation.PresentationExtensionList = New P.PresentationExtensionList
        Dim lExtension As New P.PresentationExtension With {.Uri = "{521415D9-36F7-43E2-AB2F-B90AF26B5E84}"}
        lList = New P14.SectionList
        lExtension.AppendChild(lList)
        lPresentation.PresentationExtensionList.AppendChild(lExtension)
      End If
      Return lList
    End Function
    Public Function AppendEmptySection(pName As String) As ISection
      Dim lElement As New P14.Section With {.Name = pName, .Id = "{" & Guid.NewGuid.ToString.ToUpperInvariant & "}", .SectionSlideIdList = New P14.SectionSlideIdList}
      Me.List(True).AppendChild(lElement)
      Return Me.Wrap(lElement)
    End Function
    Private Function Wrap(pElement As P14.Section) As Section
      Dim lSection As Section = Nothing
      If Not Me.Wrappers.TryGetValue(pElement, lSection) Then
        lSection = New Section(Me.Owner, pElement)
        Me.Wrappers(pElement) = lSection
      End If
      Return lSection
    End Function
    Public Function GetEnumerator() As IEnumerator(Of ISection) Implements IEnumerable(Of ISection).GetEnumerator
      Dim lList As P14.SectionList = Me.List(False)
      If lList Is Nothing Then Return New List(Of ISection)().GetEnumerator
      Return lList.Elements(Of P14.Section).Select(Function(s) CType(Me.Wrap(s), ISection)).ToList.GetEnumerator
    End Function
    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

End Namespace

Namespace Aspose.Slides.Export

  Public Enum SaveFormat
    Pptx
    Pdf
  End Enum

  Public Enum PdfTextCompression
    None
    Flate
  End Enum

  Public Enum PdfCompliance
    Pdf15
    Pdf16
    Pdf17
  End Enum

  Public Class PdfOptions
    Public Property TextCompression As PdfTextCompression = PdfTextCompression.Flate
    Public Property Compliance As PdfCompliance
    Public Property EmbedFullFonts As Boolean
    Public Property EmbedTrueTypeFontsForASCII As Boolean
    Public Property JpegQuality As Integer = 100
    Public Property SufficientResolution As Single = 96
    Public Property BestImagesCompressionRatio As Boolean
    Public Property SaveMetafilesAsPng As Boolean
  End Class

End Namespace

Namespace Aspose.Internal

  ''' <summary>Builds the parts of an empty presentation and matches slide layouts between presentations.</summary>
  Friend Class PresentationFactory

    Friend Shared Sub Build(pPackage As PresentationDocument)
      Dim lPresentationPart As PresentationPart = pPackage.AddPresentationPart()
      lPresentationPart.Presentation = New P.Presentation(New P.SlideMasterIdList, New P.SlideIdList, New P.SlideSize With {.Cx = 9144000, .Cy = 6858000, .Type = P.SlideSizeValues.Screen4x3}, New P.NotesSize With {.Cx = 6858000L, .Cy = 9144000L})
      Dim lMaster As SlideMasterPart = lPresentationPart.AddNewPart(Of SlideMasterPart)("rId1")
      lMaster.SlideMaster = New P.SlideMaster(New P.CommonSlideData(EmptyTree()), New P.ColorMap With {.Background1 = A.ColorSchemeIndexValues.Light1, .Text1 = A.ColorSchemeIndexValues.Dark1, .Background2 = A.ColorSchemeIndexValues.Light2, .Text2 = A.ColorSchemeIndexValues.Dark2, .Accent1 = A.ColorSchemeIndexValues.Accent1, .Accent2 = A.ColorSchemeIndexValues.Accent2, .Accent3 = A.ColorSchemeIndexValues.Accent3, .Accent4 = A.ColorSchemeIndexValues.Accent4, .Accent5 = A.ColorSchemeIndexValues.Accent5, .Accent6 = A.ColorSchemeIndexValues.Accent6, .Hyperlink = A.ColorSchemeIndexValues.Hyperlink, .FollowedHyperlink = A.ColorSchemeIndexValues.FollowedHyperlink}, New P.SlideLayoutIdList)
      Dim lLayout As SlideLayoutPart = lMaster.AddNewPart(Of SlideLayoutPart)("rId1")
      lLayout.SlideLayout = New P.SlideLayout(New P.CommonSlideData(EmptyTree()) With {.Name = "Blank"}, New P.ColorMapOverride(New A.MasterColorMapping)) With {.Type = P.SlideLayoutValues.Blank}
      lLayout.AddPart(lMaster, "rId1")
      lMaster.SlideMaster.SlideLayoutIdList.AppendChild(New P.SlideLayoutId With {.Id = 2147483649UI, .RelationshipId = "rId1"})
      Dim lTheme As ThemePart = lMaster.AddNewPart(Of ThemePart)("rId2")
      lTheme.Theme = DefaultTheme()
      lPresentationPart.AddPart(lTheme, "rId3")
      lPresentationPart.Presentation.SlideMasterIdList.AppendChild(New P.SlideMasterId With {.Id = 2147483648UI, .RelationshipId = "rId1"})
      Dim lSlide As SlidePart = lPresentationPart.AddNewPart(Of SlidePart)("rId2")
      lSlide.Slide = New P.Slide(New P.CommonSlideData(EmptyTree()), New P.ColorMapOverride(New A.MasterColorMapping))
      lSlide.AddPart(lLayout, "rId1")
      lPresentationPart.Presentation.SlideIdList.AppendChild(New P.SlideId With {.Id = 256UI, .RelationshipId = "rId2"})
    End Sub

    Private Shared Function EmptyTree() As P.ShapeTree
      Return New P.ShapeTree(New P.NonVisualGroupShapeProperties(New P.NonVisualDrawingProperties With {.Id = 1UI, .Name = ""}, New P.NonVisualGroupShapeDrawingProperties, New P.ApplicationNonVisualDrawingProperties), New P.GroupShapeProperties(New A.TransformGroup))
    End Function

    Private Shared Function DefaultTheme() As A.Theme
      Dim lColor As Func(Of String, String, OpenXmlElement) = Function(pName, pHex) Nothing
      Dim lScheme As New A.ColorScheme(
        New A.Dark1Color(New A.SystemColor With {.Val = A.SystemColorValues.WindowText, .LastColor = "000000"}),
        New A.Light1Color(New A.SystemColor With {.Val = A.SystemColorValues.Window, .LastColor = "FFFFFF"}),
        New A.Dark2Color(New A.RgbColorModelHex With {.Val = "1F497D"}), New A.Light2Color(New A.RgbColorModelHex With {.Val = "EEECE1"}),
        New A.Accent1Color(New A.RgbColorModelHex With {.Val = "4F81BD"}), New A.Accent2Color(New A.RgbColorModelHex With {.Val = "C0504D"}),
        New A.Accent3Color(New A.RgbColorModelHex With {.Val = "9BBB59"}), New A.Accent4Color(New A.RgbColorModelHex With {.Val = "8064A2"}),
        New A.Accent5Color(New A.RgbColorModelHex With {.Val = "4BACC6"}), New A.Accent6Color(New A.RgbColorModelHex With {.Val = "F79646"}),
        New A.Hyperlink(New A.RgbColorModelHex With {.Val = "0000FF"}), New A.FollowedHyperlinkColor(New A.RgbColorModelHex With {.Val = "800080"})) With {.Name = "Office"}
      Dim lFonts As New A.FontScheme(New A.MajorFont(New A.LatinFont With {.Typeface = "Calibri"}, New A.EastAsianFont With {.Typeface = ""}, New A.ComplexScriptFont With {.Typeface = ""}), New A.MinorFont(New A.LatinFont With {.Typeface = "Calibri"}, New A.EastAsianFont With {.Typeface = ""}, New A.ComplexScriptFont With {.Typeface = ""})) With {.Name = "Office"}
      Dim lFill As Func(Of A.SolidFill) = Function() New A.SolidFill(New A.SchemeColor With {.Val = A.SchemeColorValues.PhColor})
      Dim lFormats As New A.FormatScheme(
        New A.FillStyleList(lFill(), lFill(), lFill()),
        New A.LineStyleList(New A.Outline(lFill()) With {.Width = 9525}, New A.Outline(lFill()) With {.Width = 25400}, New A.Outline(lFill()) With {.Width = 38100}),
        New A.EffectStyleList(New A.EffectStyle(New A.EffectList), New A.EffectStyle(New A.EffectList), New A.EffectStyle(New A.EffectList)),
        New A.BackgroundFillStyleList(lFill(), lFill(), lFill())) With {.Name = "Office"}
      Return New A.Theme(New A.ThemeElements(lScheme, lFonts, lFormats)) With {.Name = "Office Theme"}
    End Function

    ''' <summary>The layout of this presentation with the same name as the source's, else its first layout.</summary>
    Friend Shared Function MatchLayout(pPresentation As PresentationPart, pSource As SlideLayoutPart) As SlideLayoutPart
      If pSource.OpenXmlPackage Is pPresentation.OpenXmlPackage Then Return pSource
      Dim lName As String = pSource.SlideLayout.CommonSlideData?.Name?.Value
      Dim lLayouts As List(Of SlideLayoutPart) = pPresentation.SlideMasterParts.SelectMany(Function(m) m.SlideLayoutParts).ToList
      Return If(lLayouts.FirstOrDefault(Function(l) l.SlideLayout.CommonSlideData?.Name?.Value = lName), lLayouts.First)
    End Function

  End Class

End Namespace
