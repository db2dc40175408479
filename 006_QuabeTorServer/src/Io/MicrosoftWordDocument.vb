' Wraps one Aspose.Words Document so templates can be loaded, searched for placeholder content,
' edited and exported. Loading decodes embedded picture data into each image's alternative text
' and strips "_GoBack" bookmarks, then joins runs so placeholder text sits whole in one run. The
' Find methods match anchored regular expressions against run text, image and chart alternative
' text and hyperlink display text, and return reference objects that re-locate their node by
' CustomNodeId after the tree changes. The Set, Delete, Strip and Repeat methods edit the node
' tree directly, including writing data tables into Word tables or charts. Every structural edit
' must drop the cached node list, and Update must run before output so escaped text is restored.
Imports System.Drawing.Drawing2D
Imports Aspose.Words
Imports Aspose.Words.Drawing
Imports Aspose.Words.Fields
Imports Aspose.Words.Tables

Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Text
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Rendering.GdiPlus


Namespace Io

  ''' <summary>
  ''' Every operation works on the single Document created by a constructor. References handed out
  ''' by the finders keep a pointer back to this instance so they can find their node again through
  ''' FindNodeByCustomNodeId.
  ''' </summary>
  Friend Class MicrosoftWordDocument
    Implements IDisposable

    '
    ' Represents a Microsoft Word document that can be loaded, filled with content, rendered, printed and saved.
    '

#Region "Properties and fields"

    ''' <summary>
    ''' Assigned once in a constructor and never replaced, so references created against this
    ''' instance stay valid for its lifetime.
    ''' </summary>
    Private _Document As Document = Nothing
    Private ReadOnly Property Document As Document
      Get
        Return _Document
      End Get
    End Property


    ''' <summary>
    ''' Shared builder used by SetContainerContentToTable. AppendText, AppendPicture and the
    ''' hyperlink insertion create their own builders, so no method relies on where this builder's
    ''' cursor was left by an earlier call.
    ''' </summary>
    Private _DocumentBuilder As DocumentBuilder = Nothing
    Private ReadOnly Property DocumentBuilder As DocumentBuilder
      Get
        Return _DocumentBuilder
      End Get
    End Property

#End Region


#Region "Constructors and the disposer"

    ''' <summary>
    '''   Initializes a new instance of the Microsoft Word document class
    ''' </summary>
    Friend Sub New()
      MyBase.New()

      '
      ' Create the new document
      '
      _Document = New Document()
      ' A new Aspose Document already holds one section with a body and an empty paragraph, so the
      ' builder has a position to write at.
      _DocumentBuilder = New DocumentBuilder(Document)
    End Sub

    ''' <summary>
    '''   Initializes a new instance of the Microsoft Word document class, with an existing Microsoft Word document
    ''' </summary>
    Friend Sub New(pFilePath As String)
      MyBase.New()

      '
      ' Load existing document
      '
      _Document = New Document(pFilePath)
      _DocumentBuilder = New DocumentBuilder(Document)

      ' InitializePictures runs before Optimize so that image alternative text is in place for
      ' pattern searches. Optimize then removes "_GoBack" bookmarks and merges equally formatted
      ' runs, so placeholder text split only by editing history becomes one run that an anchored
      ' pattern can match as a whole.
      InitializePictures()
      Optimize()
    End Sub

    ''' <summary>
    '''   Initializes a new instance of the Microsoft Word document class, with an existing Microsoft Word document
    ''' </summary>
    Friend Sub New(pContent() As Byte)
      MyBase.New()

      '
      ' Load existing document
      '
      Using Stream As New System.IO.MemoryStream(pContent)
        ' The document is read inside the Using block, so the memory stream is released as soon as
        ' loading finishes.
        _Document = New Document(Stream)
      End Using
      _DocumentBuilder = New DocumentBuilder(Document)

      ' Same post-load steps as the file path constructor, so both loading paths give the finders
      ' the same run and alt-text layout.
      InitializePictures()
      Optimize()
    End Sub

    ''' <summary>
    '''   Initializes a new instance of the Microsoft Word document class, with a specified page width and height, and margins 
    '''   and a page orientation
    ''' </summary>
    Friend Sub New(pWidth As Decimal, pHeight As Decimal, pMarginTop As Decimal, pMarginBottom As Decimal, pMarginLeft As Decimal,
                   pMarginRight As Decimal, pOrientation As QuabeTor.Server.Data.PageOrientation)
      MyBase.New()

      '
      ' Create new document
      '
      _Document = New Document
      _DocumentBuilder = New DocumentBuilder(Document)

      '
      ' Set page setup values
      '
      With Document.FirstSection.PageSetup
        ' Each size is multiplied by 10 before the millimetre-to-point conversion, so the
        ' arguments are read as centimetres: a width of 21 becomes 210 mm, which is about 595
        ' points at 72/25.4 points per millimetre.
        .PageWidth = ConvertUtil.MillimeterToPoint(System.Convert.ToDouble(pWidth * 10))
        .PageHeight = ConvertUtil.MillimeterToPoint(System.Convert.ToDouble(pHeight * 10))
        .TopMargin = ConvertUtil.MillimeterToPoint(System.Convert.ToDouble(pMarginTop * 10))
        .BottomMargin = ConvertUtil.MillimeterToPoint(System.Convert.ToDouble(pMarginBottom * 10))
        .LeftMargin = ConvertUtil.MillimeterToPoint(System.Convert.ToDouble(pMarginLeft * 10))
        .RightMargin = ConvertUtil.MillimeterToPoint(System.Convert.ToDouble(pMarginRight * 10))
        ' Any value other than Landscape, including values added to the enum later, yields
        ' portrait pages.
        .Orientation = If(pOrientation = QuabeTor.Server.Data.PageOrientation.Landscape, Orientation.Landscape, Orientation.Portrait)
      End With
    End Sub

    ''' <summary>
    '''   Closes the Microsoft Word document
    ''' </summary>
    Friend Sub Close()

    End Sub

#End Region


#Region "Saving a document to file and retrieving content"

    ''' <summary>
    '''   Saves the Microsoft Word document in the provided file type
    ''' </summary>
    Friend Sub SaveAs(pFilePath As String, pFileType As FileType)
      ' Goes through GetContent, so the document is updated first and an unsupported file type
      ' throws before WriteAllBytes can create or overwrite the file.
      System.IO.File.WriteAllBytes(pFilePath, GetContent(pFileType))
    End Sub

    ''' <summary>
    '''   Gets the raw content of the Microsoft Word document
    ''' </summary>
    Friend Function GetRawContent() As Byte()
      ' Unlike GetContent this skips Update, so fields are not refreshed and the separator
      ' characters inserted by GetSafeText stay in the saved runs.
      Using Stream As New System.IO.MemoryStream()

        '
        ' Save as a Microsoft Word document
        '
        Document.Save(Stream, SaveFormat.Docx)

        ' ToArray is taken while the stream is still open, inside the Using block.
        Return Stream.ToArray()

      End Using
    End Function

    ''' <summary>
    '''   Gets the content of the Microsoft Word document in the provided file type
    ''' </summary>
    Friend Function GetContent(pFileType As FileType) As Byte()
      Dim PdfSaveOptions As Saving.PdfSaveOptions = Nothing
      Dim HtmlSaveOptions As Saving.HtmlSaveOptions = Nothing

      '
      ' Updates the document
      '
      Update()

      ' Update has already run at this point. It rewrites every run back from its escaped form and
      ' joins runs, so any later search on this same instance sees the restored text and the
      ' merged runs.
      Using Stream As New System.IO.MemoryStream()

        '
        ' Save the document in the specified file format
        '
        Select Case pFileType
          Case FileType.MicrosoftWordDocument
            Document.Save(Stream, SaveFormat.Docx)
            Return Stream.ToArray()
          Case FileType.AdobePdfDocument
            PdfSaveOptions = New Saving.PdfSaveOptions()
            With PdfSaveOptions
              ' Headings down to level 4 become entries in the PDF outline. Fonts are embedded for
              ' every font used, but as subsets, since EmbedFullFonts is False. Form fields stay
              ' interactive.
              .OutlineOptions.HeadingsOutlineLevels = 4
              .TextCompression = Saving.PdfTextCompression.Flate
              .ImageCompression = Saving.PdfImageCompression.Auto
              .JpegQuality = 100
              .Compliance = Saving.PdfCompliance.Pdf17
              .EmbedFullFonts = False
              .FontEmbeddingMode = Saving.PdfFontEmbeddingMode.EmbedAll
              .PreserveFormFields = True
            End With
            Document.Save(Stream, PdfSaveOptions)
            Return Stream.ToArray()
          Case FileType.HtmlDocument
            HtmlSaveOptions = New Saving.HtmlSaveOptions()
            ' Fonts and images are written inline as base64 because only one byte array is
            ' returned and no separate resource files can travel with it.
            With HtmlSaveOptions
              .ExportPageMargins = True
              .ExportFontsAsBase64 = True
              .ExportImagesAsBase64 = True
            End With
            Document.Save(Stream, HtmlSaveOptions)
            Return Stream.ToArray()
          Case Else
            ' Image file types land here. Page images come from RenderPage instead, and
            ' GetSupportedOutputFileTypes lists the three types accepted above.
            Throw New Exception("A Microsoft Word Document cannot be converted to file type '" & pFileType.ToString() & "'.")
        End Select

      End Using

    End Function

#End Region


#Region "Updating and optimizing"

    ''' <summary>
    ''' Fields are updated before the page layout is rebuilt, because field results such as page
    ''' numbers change the text the layout is based on. Then escaped run text is restored and
    ''' Optimize merges the runs again.
    ''' </summary>
    Private Sub Update()
      '
      ' Update document
      '
      Document.UpdateFields()
      Document.UpdatePageLayout()
      ' GetOriginalText reverses GetSafeText for every run in the document, including headers and
      ' footers, because GetChildNodes is called with deep set to True. Doubled brackets written
      ' through SetContainerContent or into table cells therefore reappear only in output.
      For Each Run As Run In Document.GetChildNodes(NodeType.Run, True)
        Run.Text = GetOriginalText(Run.Text)
      Next

      ' Restoring text can leave neighbouring runs with identical formatting, and Optimize merges
      ' them and drops the cached node list.
      Optimize()
    End Sub

    ''' <summary>
    ''' Word stores the last editing position as a hidden "_GoBack" bookmark. Its start and end
    ''' nodes sit between runs and would keep JoinRunsWithSameFormatting from merging them. For
    ''' example, runs "ab" and "cd" with a bookmark node between them stay two runs until the
    ''' bookmark is removed.
    ''' </summary>
    Private Sub Optimize()
      For Each BookmarkStart As BookmarkStart In Document.GetChildNodes(NodeType.BookmarkStart, True)
        If BookmarkStart.Name = "_GoBack" Then
          BookmarkStart.Remove()
        End If
      Next
      ' Bookmark ends are separate nodes from bookmark starts, so they are collected and removed
      ' in a second pass.
      For Each BookmarkEnd As BookmarkEnd In Document.GetChildNodes(NodeType.BookmarkEnd, True)
        If BookmarkEnd.Name = "_GoBack" Then
          BookmarkEnd.Remove()
        End If
      Next

      ' Adjacent runs with identical formatting are merged, so text that was split only by editing
      ' history ends up in one run.
      Document.JoinRunsWithSameFormatting()

      ' Bookmarks were removed and runs merged, so the cached node list no longer matches the tree
      ' and must be rebuilt on next use.
      InvalidateNodeCache()
    End Sub

#End Region


#Region "Rendering"

    ''' <summary>
    ''' Page 1 is rendered as PNG at 15 dpi. An A4 page (8.27 × 11.69 inches) gives roughly 124 ×
    ''' 175 pixels. RenderPage calls Update first.
    ''' </summary>
    Friend Function GetThumbnail() As System.Drawing.Image
      '
      ' Render first page with low dpi setting
      '
      Return RenderPage(1, FileType.PngImage, 15)
    End Function

    ''' <summary>
    ''' Produces one image per page, in page order. Update runs once here to fix the page count, and
    ''' again inside each RenderPage call.
    ''' </summary>
    Friend Function RenderDocument(pFileType As FileType, pDpi As Int16) As IEnumerable(Of System.Drawing.Image)
      Dim Images As New List(Of System.Drawing.Image)()


      Update()

      ' The loop counts pages from 1, and RenderPage converts the number to the zero-based index
      ' the page set expects.
      For PageIndex As Integer = 1 To Document.PageCount
        Images.Add(RenderPage(PageIndex, pFileType, pDpi))
      Next

      Return Images
    End Function


#End Region


#Region "Appending"

    ''' <summary>
    ''' The other document's sections are imported at the end of this one. With
    ''' UseDestinationStyles, a style with the same name takes this document's definition, so
    ''' appended text follows the receiving template's styles.
    ''' </summary>
    Friend Sub Append(pDocument As MicrosoftWordDocument)
      '
      ' Append pages
      '
      Document.AppendDocument(pDocument.Document, ImportFormatMode.UseDestinationStyles)
      ' New nodes were added, so the cached node list must be rebuilt before the next search.
      InvalidateNodeCache()
    End Sub

    ''' <summary>
    ''' The bytes go through the byte-array constructor, so the appended content has its picture alt
    ''' text initialised and its runs optimised before it is imported. The temporary instance is
    ''' disposed once its sections have been appended.
    ''' </summary>
    Friend Sub Append(pContent() As Byte)
      '
      ' Open the document
      '
      Using TemporaryDocument As New MicrosoftWordDocument(pContent)

        '
        ' Append the written document
        '
        Append(TemporaryDocument)

      End Using
    End Sub

    Friend Shared Function GetSupportedOutputFileTypes() As FileType()
      ' Must stay in step with the Select Case in GetContent, which throws for any other type.
      Return {FileType.MicrosoftWordDocument, FileType.AdobePdfDocument, FileType.HtmlDocument}
    End Function

#End Region


#Region "Printing"

    ''' <summary>
    ''' Paper source and page range are applied to the document before printing. Page range rules:
    ''' FromPage must be at least 1, and ToPage beyond the document is clamped. For example, 2–99 on
    ''' a 5-page document prints 2–5, while 7–99 becomes 7–5 and throws.
    ''' </summary>
    Friend Sub Print(pSettings As Printing.PrintSettings)
      Dim PrinterSettings As System.Drawing.Printing.PrinterSettings = Nothing

      '
      ' Set the paper source
      '
      If pSettings.UseCustomPaperSource Then
        For Each Section As Section In Document.Sections
          ' The printer's paper source is looked up by name, and its RawKind becomes the tray for
          ' the first page. The next line copies it to the remaining pages of the same section.
          Section.PageSetup.FirstPageTray = Printing.Printer.GetPaperSource(pSettings.PrinterName, pSettings.PaperSourceName).RawKind
          Section.PageSetup.OtherPagesTray = Section.PageSetup.FirstPageTray
        Next
        ' Tray changes are part of the page setup, so the layout is rebuilt before printing.
        Document.UpdatePageLayout()
      End If

      '
      ' Set print parameters
      '
      PrinterSettings = pSettings.ToPrinterSettings()

      '
      ' Validate print settings
      '
      If PrinterSettings.PrintRange = System.Drawing.Printing.PrintRange.SomePages Then
        If PrinterSettings.FromPage < 1 Then
          Throw New Exception("The from page number must be 1 or greater than 1.")
        End If
        ' Clamping happens before the from/to comparison, so a too-large ToPage alone never causes
        ' an exception.
        If PrinterSettings.ToPage > Document.PageCount Then
          PrinterSettings.ToPage = Document.PageCount
        End If
        If PrinterSettings.FromPage > PrinterSettings.ToPage Then
          Throw New Exception("The from page number must be less than or equal to the to page number.")
        End If
      End If

      '
      ' Print the document
      '
      Document.Print(PrinterSettings)
    End Sub


#End Region


#Region "Page access"

    ''' <summary>
    ''' Update runs first so the count reflects refreshed fields and layout. As a side effect, the
    ''' escaped text in every run is restored, just as in GetContent.
    ''' </summary>
    Friend Function GetPageCount() As Integer
      '
      ' Updates the document
      '
      Update()
      Return Document.PageCount
    End Function

    ''' <summary>
    ''' The page is always rendered as PNG first. pFileType only decides the encoding the image
    ''' passes through before it is returned, so a JPEG request comes back as an image that has been
    ''' through JPEG encoding. pPageNumber is 1-based.
    ''' </summary>
    Friend Function RenderPage(pPageNumber As Integer, pFileType As FileType, pDpi As Int16) As System.Drawing.Image
      Dim ImageSaveOptions As New Saving.ImageSaveOptions(SaveFormat.Png)
      Dim ImageFormat As System.Drawing.Imaging.ImageFormat = Nothing


      '
      ' Updates the document
      '
      Update()

      '
      ' Set image export options and save only the requested page
      '
      ImageSaveOptions.PageSet = New Saving.PageSet(pPageNumber - 1)
      ' The page set is zero-based, so page 1 is index 0. High-quality GDI+ compositing, bicubic
      ' interpolation and grid-fitted anti-aliased text are requested for the rendering.
      ImageSaveOptions.ColorMode = Saving.ColorMode.Normal
      ImageSaveOptions.DmlEffectsRenderingMode = Saving.DmlEffectsRenderingMode.Fine
      ImageSaveOptions.GraphicsQualityOptions = New Saving.GraphicsQualityOptions()
      With ImageSaveOptions
        With .GraphicsQualityOptions
          .CompositingMode = CompositingMode.SourceOver
          .CompositingQuality = CompositingQuality.HighQuality
          .InterpolationMode = InterpolationMode.HighQualityBicubic
          .SmoothingMode = SmoothingMode.HighQuality
          .TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit
        End With
        .JpegQuality = 100
        ' The resolution applies in both directions. For example, a 210 mm wide page at 96 dpi is
        ' about 794 pixels wide.
        .Resolution = pDpi
        .UseAntiAliasing = True
      End With

      '
      ' Use the proper image file type
      '
      Select Case pFileType
        Case FileType.BmpImage
          ImageFormat = System.Drawing.Imaging.ImageFormat.Bmp
        Case FileType.PngImage
          ImageFormat = System.Drawing.Imaging.ImageFormat.Png
        Case FileType.JpegImage
          ImageFormat = System.Drawing.Imaging.ImageFormat.Jpeg
        Case Else
          ' Non-image file types throw here, after Update has already changed the document.
          Throw New Exception("The file type " & pFileType.ToString() & " not supported when rendering a Microsoft Word Document page to an image!")
      End Select


      '
      ' Save document page
      '
      Using MemoryStream As New System.IO.MemoryStream

        '
        ' Save page into memory stream from Microsoft Word document
        '
        Document.Save(MemoryStream, ImageSaveOptions)
        ' The PNG stream becomes an Image, that Image is encoded as bytes in the chosen format,
        ' and those bytes become the Image that is returned. All of this happens while the memory
        ' stream is still open.
        Return ImageSupporter.ConvertToImage(ImageSupporter.ConvertToBytes(ImageSupporter.ConvertToImage(MemoryStream), ImageFormat))

      End Using

    End Function

#End Region


#Region "Chart setting"

    ''' <summary>
    ''' FindContentInNode matches patterns against a shape's AlternativeText, so setting a tag lets
    ''' the chart be found again by a later search.
    ''' </summary>
    Friend Sub SetChartTag(pReference As DocumentChartReference, pTag As String)
      pReference.Shape.AlternativeText = pTag
    End Sub

    ''' <summary>
    ''' Applies optional template settings after the chart has been filled. A Nothing settings
    ''' object leaves the chart untouched. A title expression replaces the title text. Minimum and
    ''' maximum bounds, when present, are applied in the same way to both the X and Y axes.
    ''' </summary>
    Private Sub ApplyChartSettings(pChart As Aspose.Words.Drawing.Charts.Chart, pSettings As Persistency.Entities.MsoChartSettings)
      Dim Value As Object = Nothing
      Dim Axes As New List(Of Aspose.Words.Drawing.Charts.ChartAxis)


      '
      ' Leave if no settings are present
      '
      If pSettings Is Nothing Then
        Exit Sub
      End If


      '
      ' Set chart title
      '
      If pSettings.Title IsNot Nothing Then
        pChart.Title.Text = pSettings.Title.EvaluateScalar(Of String)()
      End If


      '
      ' Get axes
      '
      Axes.Add(pChart.AxisX)
      Axes.Add(pChart.AxisY)


      '
      ' Set axes settings
      '
      For Each Axis As Aspose.Words.Drawing.Charts.ChartAxis In Axes
        If Axis IsNot Nothing Then

          '
          ' Set primary axis settings
          '
          If pSettings.PrimaryAxisMinValue IsNot Nothing Then
            ' The string argument is the error text used when the expression does not evaluate to
            ' a number.
            Value = pSettings.PrimaryAxisMinValue.EvaluateScalar(Of Double)("The primary axis minimum value expression does not produce a numeric value.")
            If Value IsNot Nothing Then
              Axis.Scaling.Minimum = New Aspose.Words.Drawing.Charts.AxisBound(DirectCast(Value, Double))
            End If
          End If
          If pSettings.PrimaryAxisMaxValue IsNot Nothing Then
            Value = pSettings.PrimaryAxisMaxValue.EvaluateScalar(Of Double)("The primary axis maximum value expression does not produce a numeric value.")
            If Value IsNot Nothing Then
              Axis.Scaling.Maximum = New Aspose.Words.Drawing.Charts.AxisBound(DirectCast(Value, Double))
            End If
          End If

        End If
      Next

    End Sub

#End Region


#Region "Picture settings"

    ''' <summary>
    ''' For every shape that carries an image, the image bytes are decoded with GDI+. The string
    ''' GdiPlusRenderer.DecodeImageData returns for that image replaces the shape's alternative
    ''' text. Any alt text the template author set on an image is therefore overwritten, and
    ''' searches for pictures match against this decoded value.
    ''' </summary>
    Private Sub InitializePictures()
      For Each Shape As Aspose.Words.Drawing.Shape In Document.GetChildNodes(NodeType.Shape, True)
        If Shape.HasImage Then
          ' GDI+ needs the source stream to stay open as long as an Image built from it is in use.
          ' The nested Using blocks dispose the image before its stream.
          Using MemoryStream As New System.IO.MemoryStream(Shape.ImageData.ImageBytes)
            Using DecodedImage As System.Drawing.Image = System.Drawing.Image.FromStream(MemoryStream)
              Shape.AlternativeText = GdiPlusRenderer.DecodeImageData(DecodedImage)
            End Using
          End Using
          Shape = Nothing
        End If
      Next
    End Sub


    ''' <summary>
    ''' Works like SetChartTag: the tag becomes the alt text that picture searches match against.
    ''' </summary>
    Friend Sub SetPictureTag(pReference As DocumentPictureReference, pTag As String)
      pReference.Shape.AlternativeText = pTag
    End Sub

    ''' <summary>
    ''' A fresh builder is used, so the shared builder's cursor is not moved. The image floats at
    ''' the top-left of the margin area with WrapType.None, so it does not push text aside. For
    ''' example, 50 mm becomes about 141.7 points.
    ''' </summary>
    Friend Sub AppendPicture(pImage As System.Drawing.Image, pWidthMm As Integer, pHeightMm As Integer)
      Dim DocumentBuilder As New DocumentBuilder(Document)

      DocumentBuilder.MoveToDocumentEnd()
      DocumentBuilder.InsertImage(pImage, RelativeHorizontalPosition.LeftMargin, 0, RelativeVerticalPosition.TopMargin, 0,
                                  ConvertUtil.MillimeterToPoint(pWidthMm), ConvertUtil.MillimeterToPoint(pHeightMm), WrapType.None)
      InvalidateNodeCache()
    End Sub

#End Region


#Region "Setting content"

    '
    ' Work directly with the Aspose node model to set content rather than using the document builder. 
    ' The document builder appears too prone to errors when inserting content between sections or 
    ' other types of composite nodes.
    '

#Region "Utils"

    ''' <summary>
    ''' Starts at 0, and AllocateCustomNodeId increments before returning, so the first id handed
    ''' out is 1. Zero therefore means "no id" in EnsureCustomNodeId, FindNodeByCustomNodeId and the
    ''' clearing methods. Ids are unique only within this instance.
    ''' </summary>
    Private _CustomNodeIdCounter As Integer = 0
    Private Property CustomNodeIdCounter As Integer
      Get
        Return _CustomNodeIdCounter
      End Get
      Set(value As Integer)
        _CustomNodeIdCounter = value
      End Set
    End Property

    Friend Function AllocateCustomNodeId() As Integer
      CustomNodeIdCounter += 1
      Return CustomNodeIdCounter
    End Function

    ''' <summary>
    ''' Idempotent: a node that already carries a non-zero id keeps it, so several references to one
    ''' node share the same id. A Nothing node yields 0, which FindNodeByCustomNodeId treats as not
    ''' found.
    ''' </summary>
    Friend Function EnsureCustomNodeId(pNode As Node) As Integer
      If pNode Is Nothing Then
        Return 0
      End If

      If pNode.CustomNodeId = 0 Then
        pNode.CustomNodeId = AllocateCustomNodeId()
      End If
      Return pNode.CustomNodeId
    End Function

    ''' <summary>
    ''' Walks up the parents to the root. The result is True only when that root is this Document,
    ''' so a removed node, or a node under a removed ancestor, reports False.
    ''' </summary>
    Friend Function IsNodeInTree(pNode As Node) As Boolean
      Dim Current As Node = pNode

      If Current Is Nothing Then
        Return False
      End If

      Do While Current.ParentNode IsNot Nothing
        Current = Current.ParentNode
      Loop

      Return Current Is Document
    End Function


    ''' <summary>
    ''' A linear scan over the cached document-order list; the first node carrying the id wins.
    ''' Cloned nodes copy their original's id, which is why the cloning code clears ids on the
    ''' copies so that lookups keep returning the intended node.
    ''' </summary>
    Friend Function FindNodeByCustomNodeId(pCustomNodeId As Integer) As Node
      If pCustomNodeId = 0 Then
        Return Nothing
      End If

      For Each Current As Node In GetCachedAllNodes()
        If Current.CustomNodeId = pCustomNodeId Then
          Return Current
        End If
      Next

      Return Nothing
    End Function

    ''' <summary>
    ''' Resets the root and all of its descendants. Used on cloned table rows so that the copies do
    ''' not share the template row's ids.
    ''' </summary>
    Friend Sub ClearCustomNodeIds(pRoot As Node)
      If pRoot Is Nothing Then
        Exit Sub
      End If

      '
      ' Clear the root node
      '
      pRoot.CustomNodeId = 0

      '
      ' Clear all descendants if the root is a composite node
      '
      If TypeOf pRoot Is CompositeNode Then
        For Each Current As Node In CType(pRoot, CompositeNode).GetChildNodes(NodeType.Any, True)
          Current.CustomNodeId = 0
        Next
      End If
    End Sub

    ''' <summary>
    ''' Resets ids in pre-order from pStartNode through pEndNode inclusive, and this includes the
    ''' descendants of composite nodes in between. If pEndNode is never reached, the walk keeps
    ''' clearing until NextPreOrder returns Nothing at the end of the document.
    ''' </summary>
    Friend Sub ClearCustomNodeIdsInRange(pStartNode As Node, pEndNode As Node)
      Dim Current As Node = pStartNode

      Do While Current IsNot Nothing
        Current.CustomNodeId = 0

        If Current Is pEndNode Then
          Exit Do
        End If

        Current = Current.NextPreOrder(Document)
      Loop
    End Sub

    ''' <summary>
    ''' Builds its list from a fresh, uncached traversal, so FindNonIsolatedRun sees runs created by
    ''' earlier splits even though the cache is invalidated only after IsolateRuns finishes.
    ''' </summary>
    Private Function GetAllNodesAs(Of T As Node)() As IEnumerable(Of T)
      Dim FilteredNodes As New List(Of T)

      For Each Node As Node In GetAllNodes()
        If TypeOf Node Is T Then
          FilteredNodes.Add(CType(Node, T))
        End If
      Next

      Return FilteredNodes
    End Function

    ''' <summary>
    ''' Document-order list of every node, built on demand. Nothing means stale. Every method that
    ''' adds, removes or moves nodes sets it to Nothing. An enumeration already in progress keeps
    ''' the old list object, because invalidation replaces the field and does not clear the list.
    ''' </summary>
    Private _AllNodesCache As List(Of Node) = Nothing
    Private Property AllNodesCache As List(Of Node)
      Get
        Return _AllNodesCache
      End Get
      Set(value As List(Of Node))
        _AllNodesCache = value
      End Set
    End Property

    ''' <summary>
    ''' The list is built lazily on the first search after an invalidation, so several searches in a
    ''' row share one traversal.
    ''' </summary>
    Private Function GetCachedAllNodes() As IEnumerable(Of Node)
      If AllNodesCache Is Nothing Then
        AllNodesCache = New List(Of Node)
        CollectAllNodes(Document, AllNodesCache)
      End If

      Return AllNodesCache
    End Function

    Private Sub InvalidateNodeCache()
      AllNodesCache = Nothing
    End Sub

    ''' <summary>
    ''' Uncached variant for callers that change the tree and need the current node order, such as
    ''' DeleteRange and DeleteNodes.
    ''' </summary>
    Private Function GetAllNodes() As IEnumerable(Of Node)
      Dim Nodes As New List(Of Node)

      CollectAllNodes(Document, Nodes)
      Return Nodes
    End Function


    ''' <summary>
    ''' Pre-order recursion: a node is added before its children, so the list order equals document
    ''' order with every ancestor ahead of its descendants. For example: Document, Section, Body,
    ''' Paragraph, Run, Run.
    ''' </summary>
    Private Sub CollectAllNodes(pNode As Node, pNodes As List(Of Node))
      pNodes.Add(pNode)

      If TypeOf pNode Is CompositeNode Then
        For Each Node As Node In CType(pNode, CompositeNode).GetChildNodes(NodeType.Any, False)
          CollectAllNodes(Node, pNodes)
        Next
      End If
    End Sub

    ''' <summary>
    ''' Nearest parent first, up to the root. A node with no parent yields an empty list. Parents in
    ''' Aspose are always composite nodes, so the cast holds.
    ''' </summary>
    Private Function GetAncestors(pNode As Node) As IEnumerable(Of CompositeNode)
      Dim Nodes As New List(Of CompositeNode)
      Dim Current As Node = pNode

      Do
        Current = Current.ParentNode
        If Current Is Nothing Then
          Exit Do
        End If

        Nodes.Add(CType(Current, CompositeNode))
      Loop

      Return Nodes
    End Function


    ''' <summary>
    ''' Walks the first node's ancestors from the nearest outward and returns the first one that
    ''' appears in every other node's list, which is the lowest common ancestor. Two runs in one
    ''' paragraph give that paragraph; runs in different paragraphs of one body give the Body. Nodes
    ''' in separate trees give Nothing.
    ''' </summary>
    Private Function GetSharedAncestor(ParamArray pNodes As Node()) As CompositeNode
      Dim Success As Boolean = False
      Dim Ancestors As New List(Of IEnumerable(Of CompositeNode))

      For Each Node As Node In pNodes
        Ancestors.Add(GetAncestors(Node))
      Next

      For Each Ancestor As CompositeNode In Ancestors.First()
        Success = True

        For Index As Integer = 1 To Ancestors.Count - 1
          If Not Ancestors(Index).Contains(Ancestor) Then
            Success = False
            Exit For
          End If
        Next

        If Success Then
          Return Ancestor
        End If
      Next

      Return Nothing
    End Function

    ''' <summary>
    ''' Scans preceding siblings within the same parent only. Meeting a FieldEnd means any field
    ''' before the node is already closed, so the result is False. A FieldStart of field type T
    ''' gives True. For example, a hyperlink's display run preceded by FieldStart, code run and
    ''' FieldSeparator returns True.
    ''' </summary>
    Private Function IsNodePartOfField(Of T As Field)(pNode As Node) As Boolean
      Dim Current As Node = pNode.PreviousSibling

      Do
        If Current Is Nothing Then
          Return False
        End If

        If Current.NodeType = NodeType.FieldEnd Then
          Return False
        End If

        If Current.NodeType = NodeType.FieldStart AndAlso TypeOf CType(Current, FieldStart).GetField() Is T Then
          Return True
        End If

        Current = Current.PreviousSibling
      Loop
    End Function

    ''' <summary>
    ''' A node counts as empty when it has no children, or exactly one child that is itself empty or
    ''' is a Run with empty text. A paragraph holding one "" run is empty; a paragraph holding two
    ''' "" runs is not, because only single-child chains are followed.
    ''' </summary>
    Private Function IsNodeEmpty(pNode As CompositeNode) As Boolean
      If pNode.Count = 0 Then
        Return True
      ElseIf pNode.Count > 1 Then
        Return False
      Else
        If TypeOf pNode.FirstChild Is CompositeNode Then
          Return IsNodeEmpty(CType(pNode.FirstChild, CompositeNode))
        Else
          If TypeOf pNode.FirstChild Is Run AndAlso CType(pNode.FirstChild, Run).Text = String.Empty Then
            Return True
          Else
            Return False
          End If
        End If
      End If
    End Function

    Private Sub DeleteNodes(pStartPortion As DocumentRun, pEndPortion As DocumentRun)
      ' Resolves both boundary runs through their references' stored ids, then applies the
      ' node-based overload.
      DeleteNodes(CType(pStartPortion.ContainerReference, DocumentRunReference).Run, CType(pEndPortion.ContainerReference, DocumentRunReference).Run)
    End Sub

    ''' <summary>
    ''' Deletes from pStartNode through pEndNode, inclusive of both. The recursive helper only
    ''' collects nodes, and removal happens afterwards, so walking the shared ancestor's children is
    ''' never disturbed by nodes disappearing mid-walk.
    ''' </summary>
    Private Sub DeleteNodes(pStartNode As Node, pEndNode As Node)
      Dim RemoveNodes As New List(Of Node)
      Dim IsAfterStartNode As Boolean = False
      Dim HasPassedEndNode As Boolean = False
      Dim SharedAncestor As CompositeNode = Nothing


      '
      ' Delete all the nodes from pStartNode to pEndNode; remove any section that becomes empty
      '
      '
      ' Obtain the common ancestor to start deletion from.
      '
      SharedAncestor = GetSharedAncestor(pStartNode, pEndNode)
      IsAfterStartNode = False
      HasPassedEndNode = False

      ' Traversal starts at the common ancestor's direct children, so only nodes inside that
      ' subtree can be collected.
      For Each Child As Node In SharedAncestor.GetChildNodes(NodeType.Any, False)
        DeleteNodes(Child, pStartNode, pEndNode, IsAfterStartNode, HasPassedEndNode, RemoveNodes)
      Next
      '
      ' Remove the collected nodes
      '
      For Each Node As Node In RemoveNodes
        Node.Remove()
      Next
      '
      ' Remove empty sections
      '
      IsAfterStartNode = False
      HasPassedEndNode = False
      For Each Node As Node In GetAllNodes()
        If Node Is pStartNode Then
          IsAfterStartNode = True
        ElseIf Node Is pEndNode Then
          Exit For
        Else
          If IsAfterStartNode Then
            If Node.NodeType = NodeType.Section AndAlso IsSectionEmpty(CType(Node, Section)) Then
              Node.Remove()
            End If
          End If
        End If
      Next
      '
      ' Remove the common ancestor if it has no children left
      '
      If Not SharedAncestor.HasChildNodes Then
        SharedAncestor.Remove()
      End If
    End Sub


    ''' <summary>
    ''' The two ByRef flags are shared across the whole recursion and track whether the start node
    ''' has been passed and the end node reached. Once the end is reached, every remaining call
    ''' returns at once. A composite after the start that holds neither boundary is taken whole, so
    ''' its children are never visited one by one.
    ''' </summary>
    Private Sub DeleteNodes(pNode As Node, pStartNode As Node, pEndNode As Node, ByRef pIsAfterStartNode As Boolean,
                             ByRef pHasSurpassedEndNode As Boolean, pNodes As List(Of Node))
      If pHasSurpassedEndNode Then
        Exit Sub
      End If

      If pNode Is pStartNode Then
        pNodes.Add(pNode)
        pIsAfterStartNode = True
        Exit Sub

      ElseIf pNode Is pEndNode Then
        pNodes.Add(pNode)
        pHasSurpassedEndNode = True
        Exit Sub

      Else

        ' The deep GetChildNodes searches decide whether a boundary lies inside this composite. If
        ' one does, the composite must be kept and its children handled individually.
        If pIsAfterStartNode AndAlso TypeOf pNode Is CompositeNode AndAlso
                 (Not CType(pNode, CompositeNode).GetChildNodes(pStartNode.NodeType, True).Contains(pStartNode)) AndAlso
                 (Not CType(pNode, CompositeNode).GetChildNodes(pEndNode.NodeType, True).Contains(pEndNode)) Then
          ' The current node comes after the start node and contains neither the start nor the end node,
          ' so it can be deleted as a whole.
          pNodes.Add(pNode)

        ElseIf TypeOf pNode Is CompositeNode Then
          ' The start or end node may be a descendant of the current node, 
          ' so descend into its children to avoid deleting any needed descendants.
          For Each ChildNode As Node In CType(pNode, CompositeNode).GetChildNodes(NodeType.Any, False)
            DeleteNodes(ChildNode, pStartNode, pEndNode, pIsAfterStartNode, pHasSurpassedEndNode, pNodes)
          Next

        Else
          ' The current node is something like a Run, FieldStart, etc. 
          ' and comes after the start node in the document's order; delete it
          If pIsAfterStartNode AndAlso Not TypeOf pNode Is CompositeNode Then
            pNodes.Add(pNode)
          End If

        End If
      End If
    End Sub

    ''' <summary>
    ''' Removes the reference node's previous siblings, then climbs to its parent and removes the
    ''' parent's previous siblings, and so on. It stops after finishing inside pParent, or when the
    ''' current container is a Section. pParent, the reference and the reference's ancestors are
    ''' kept. RepeatRange uses it to cut leading content from a copied span.
    ''' </summary>
    Private Sub DeleteNodesBefore(pParent As CompositeNode, pReferenceNode As Node)
      Dim Current As Node = Nothing
      Dim Ancestor As CompositeNode = Nothing

      Current = pReferenceNode.PreviousSibling
      Ancestor = pReferenceNode.ParentNode
      '
      ' Loop back through previous siblings until a section or the parent has been reached.
      ' Remove everything on the way.
      '
      Do
        ' A Section container ends the walk, so the loop never removes siblings directly under a
        ' Section.
        If Ancestor.NodeType = NodeType.Section Then
          Exit Do
        ElseIf Current Is Nothing Then
          Current = Ancestor.PreviousSibling
          If Ancestor Is pParent Then
            Exit Do
          Else
            Ancestor = Ancestor.ParentNode
          End If
        Else
          Dim PreviousNode As Node = Current.PreviousSibling
          Current.Remove()
          Current = PreviousNode
        End If
      Loop
    End Sub

    ''' <summary>
    ''' Mirror of DeleteNodesBefore that removes the following siblings, climbing outward until
    ''' pParent or a Section container is reached.
    ''' </summary>
    Private Sub DeleteNodesAfter(pParent As CompositeNode, pReferenceNode As Node)
      Dim Current As Node = Nothing
      Dim Ancestor As CompositeNode = Nothing

      Current = pReferenceNode.NextSibling
      Ancestor = pReferenceNode.ParentNode
      Do
        If Ancestor.NodeType = NodeType.Section Then
          Exit Do
        ElseIf Current Is Nothing Then
          Current = Ancestor.NextSibling
          If Ancestor Is pParent Then
            Exit Do
          Else
            Ancestor = Ancestor.ParentNode
          End If
        Else
          Dim NextNode As Node = Current.NextSibling
          Current.Remove()
          Current = NextNode
        End If
      Loop
    End Sub

    ''' <summary>
    ''' Repeatedly splits the first run whose text contains a match that is not the whole text,
    ''' until every matching run holds exactly one match. For example, with pattern \d+, run "1a2"
    ''' first becomes "1" and "a2", then "a2" becomes "a" and "2".
    ''' </summary>
    Friend Sub IsolateRuns(pPattern As String)
      Dim NonIsolatedRun As Run = Nothing

      Do
        NonIsolatedRun = FindNonIsolatedRun(pPattern)

        If NonIsolatedRun Is Nothing Then
          Exit Do
        End If

        ' Only the first match in the run is isolated per pass. Remaining matches are left in the
        ' trailing run and found on a later pass.
        Dim Match As System.Text.RegularExpressions.Match = RegularExpressionSupporter.GetAllMatches(pPattern, NonIsolatedRun.Text).First()

        ' The end index is inclusive. A match "12" at index 2 with length 2 gives 2..3.
        IsolateRun(NonIsolatedRun, Match.Index, Match.Index + Match.Length - 1)
        Match = Nothing
      Loop

      ' Invalidated once at the end. Inside the loop, FindNonIsolatedRun reads the tree through an
      ' uncached traversal, so it still sees the new runs.
      InvalidateNodeCache()
    End Sub

    ''' <summary>
    '''   This function isolates the text in a Run so that the text to be replaced is the only text in that Run.
    ''' </summary>
    ''' <param name="pRun">The Run to split.</param>
    ''' <param name="pStartIndex">
    '''   The start index of the text that is to be replaced.
    ''' </param>
    ''' <param name="pEndIndex">
    '''   The end index of the text that is to be replaced.
    ''' </param>
    ''' <remarks>
    '''   The Run node is split at S and E.  
    '''   Run (s) = Run (original) from character 0 to S.
    '''   Run (m) = Run (original) from character (s + 1) to E.
    '''   Run (e) = Run (original) from character (e + 1) to end of original Run text.
    '''
    ''' </remarks>
    Private Sub IsolateRun(pRun As Run, pStartIndex As Integer, pEndIndex As Integer)
      Dim TempRun As Run = Nothing
      Dim MiddleRun As String = String.Empty
      Dim ParentNode As CompositeNode = Nothing


      ParentNode = pRun.ParentNode
      ' The middle text is captured before any change, because pRun.Text is overwritten at the end
      ' and both sides are cut from the original text.
      MiddleRun = pRun.Text.Substring(pStartIndex, pEndIndex - pStartIndex + 1)
      '
      ' Insert a new run before the original run for the first part
      '
      If pStartIndex <> 0 Then
        ' The clone keeps the run's formatting. Its id is reset so that only the original run,
        ' which ends up holding the match, keeps its id, and existing references to the run then
        ' point at the isolated text.
        TempRun = CType(pRun.Clone(True), Run)
        TempRun.CustomNodeId = 0
        TempRun.Text = TempRun.Text.Substring(0, pStartIndex)
        ParentNode.InsertBefore(TempRun, pRun)
      End If
      '
      ' Insert a new run after the original run for the last part
      '
      If pEndIndex <> pRun.Text.Length - 1 Then
        ' The check uses the original length because pRun.Text is not shortened until the last
        ' step. For "ab12cd" with 2..3, "ab" goes before, "cd" goes after, and the original keeps
        ' "12".
        TempRun = CType(pRun.Clone(True), Run)
        TempRun.CustomNodeId = 0
        TempRun.Text = TempRun.Text.Substring(pEndIndex + 1)
        ParentNode.InsertAfter(TempRun, pRun)
      End If
      '
      ' Truncate the original run to only contain the text to replace
      '
      pRun.Text = MiddleRun
    End Sub

    ''' <summary>
    ''' Uses the uncached run list so it works on the current tree while runs are being split. A run
    ''' whose entire text equals a match is skipped, which is how IsolateRuns terminates.
    ''' </summary>
    Private Function FindNonIsolatedRun(pPattern As String) As Run
      For Each Run As Run In GetAllNodesAs(Of Run)()
        For Each Match As System.Text.RegularExpressions.Match In RegularExpressionSupporter.GetAllMatches(pPattern, Run.Text)
          If Run.Text <> Match.Value Then
            Return Run
          End If
        Next
      Next

      Return Nothing
    End Function


#End Region


#Region "Adding and converting content that forms the foundation of the table export functionality"

    ''' <summary>
    ''' Write adds to the last paragraph rather than starting a new one. The alignment set on the
    ''' builder changes that whole paragraph. The text is written as given, without GetSafeText
    ''' escaping.
    ''' </summary>
    Friend Sub AppendText(pText As String, pHorizontalContentAlignment As HorizontalContentAlignment)
      Dim DocumentBuilder As New DocumentBuilder(Document)

      DocumentBuilder.MoveToDocumentEnd()
      DocumentBuilder.ParagraphFormat.Alignment = ConvertToParagraphAlignment(pHorizontalContentAlignment)
      DocumentBuilder.Write(pText)
      InvalidateNodeCache()
    End Sub

    ''' <summary>
    ''' Removes the content from the start run through the end run, like deleting a selection in an
    ''' editor. Rows of one table are removed whole. Afterwards, containers left empty are dropped,
    ''' and the remainder of the end container is joined to the start container. Both runs must be
    ''' in the same kind of story, for example both in the main text.
    ''' </summary>
    Friend Sub DeleteRange(pRange As DocumentRunRange)
      Dim Current As Node = Nothing
      Dim Success As Boolean = False
      Dim StartNode As Node = Nothing
      Dim EndNode As Node = Nothing
      Dim RemoveNodes As New List(Of Node)()
      Dim List As New List(Of Node)
      Dim AllChildNodes As New List(Of Node)()
      Dim LastSectionDeleted As Section = Nothing
      Dim StartAncestor As CompositeNode = Nothing
      Dim StartContainer As CompositeNode = Nothing
      Dim EndAncestor As CompositeNode = Nothing
      Dim SharedAncestor As CompositeNode = Nothing
      Dim Ancestors As New List(Of CompositeNode)()
      Dim Subtrees As New List(Of CompositeNode)()
      Dim SourceSectionNodes As New Dictionary(Of NodeType, CompositeNode)()
      Dim StartType As StoryType = StoryType.Comments
      Dim EndType As StoryType = StoryType.Comments
      Dim DeleteTable As Boolean = False

      ' Both boundaries are resolved through their references' ids, so the range survives edits
      ' that happened after it was found.
      StartNode = pRange.StartRun.ContainerReference.Node
      EndNode = pRange.EndRun.ContainerReference.Node
      StartAncestor = StartNode.ParentNode
      EndAncestor = EndNode.ParentNode
      ' The start paragraph's container, usually a Body or Cell, is used at the end to check that
      ' the start paragraph is still attached before anything is joined into it.
      StartContainer = StartAncestor.ParentNode
      SharedAncestor = GetSharedAncestor(StartNode, EndNode)

      '
      ' Collect the child nodes of the section of the start node by node type
      '
      LastSectionDeleted = CType(StartNode.GetAncestor(NodeType.Section), Section)

      ' The dictionary maps node types in the start section to the nodes that content from a later
      ' section is merged into in the section-merge step.
      If LastSectionDeleted IsNot Nothing Then
        For Each Child As Node In LastSectionDeleted.GetChildNodes(NodeType.Any, False)
          SourceSectionNodes(Child.NodeType) = CType(Child, CompositeNode)
        Next
      End If

      ' Climbs to the nearest Story, such as a Body or a HeaderFooter, so that ranges spanning
      ' main text and a header can be rejected.
      Current = StartNode
      Do
        If TypeOf Current Is Story Then
          StartType = CType(Current, Story).StoryType
          Exit Do
        End If
        Current = Current.ParentNode
      Loop While Current IsNot Nothing
      Current = EndNode
      Do
        If TypeOf Current Is Story Then
          EndType = CType(Current, Story).StoryType
          Exit Do
        End If
        Current = Current.ParentNode
      Loop While Current IsNot Nothing
      ' Both story types start as the same value, so the check compares only what the two climbs
      ' found.
      If StartType <> EndType Then
        Throw New Exception("A range cannot cross story types.")
      End If
      '
      ' Collect the nodes to remove in document order.
      '
      For Each Node As Node In GetAllNodes()
        If Node Is StartNode Then
          Success = True
        End If

        If Not AllChildNodes.Contains(Node) Then
          If TypeOf Node Is CompositeNode Then
            ' List is refreshed only for composite nodes. The leaf branch below never reads it, so
            ' the stale content left after a leaf does no harm.
            List.Clear()
            List.AddRange(CType(Node, CompositeNode).GetChildNodes(NodeType.Any, True))
          End If

          If Not Success AndAlso TypeOf Node Is CompositeNode AndAlso List.Contains(StartNode) AndAlso Not List.Contains(EndNode) Then
            ' The current node is an ancestor of the start node but not of the end node.
            RemoveNodes.Add(Node)
            AllChildNodes.Add(Node)
          ElseIf TypeOf Node Is CompositeNode AndAlso Not List.Contains(StartNode) AndAlso List.Contains(EndNode) Then
            ' The current node is an ancestor of the end node but not of the start node.
            RemoveNodes.Add(Node)
            AllChildNodes.Add(Node)
          ElseIf Success AndAlso TypeOf Node Is CompositeNode AndAlso Not List.Contains(EndNode) Then
            ' The current node comes after the start node in the document order and does not contain the end node.
            RemoveNodes.Add(Node)
            AllChildNodes.Add(Node)
            AllChildNodes.AddRange(List)
          ElseIf Success AndAlso Not TypeOf Node Is CompositeNode Then
            ' The current node is something like a Run, FieldStart, etc.
            ' and comes after the start node in the document order.
            RemoveNodes.Add(Node)
            AllChildNodes.Add(Node)
          ElseIf Node Is EndNode Then
            Exit For
          End If
        End If
      Next
      '
      ' If the range starts and ends in different rows of the same table, 
      ' delete the rows from the start row to the end row.
      '
      If TypeOf StartAncestor.ParentNode Is Cell AndAlso TypeOf EndAncestor.ParentNode Is Cell AndAlso StartAncestor.ParentNode.ParentNode IsNot EndAncestor.ParentNode.ParentNode AndAlso
       TypeOf StartAncestor.ParentNode.ParentNode.ParentNode Is Table AndAlso TypeOf EndAncestor.ParentNode.ParentNode.ParentNode Is Table AndAlso
       StartAncestor.ParentNode.ParentNode.ParentNode Is EndAncestor.ParentNode.ParentNode.ParentNode Then

        ' Reached only when each boundary run's paragraph sits directly in a Cell, the two cells
        ' are in different rows, and both rows belong to one Table. Rows.ToArray is a snapshot, so
        ' rows can be removed during the loop. For example, start in row 2 and end in row 4 of 5
        ' rows removes rows 2–4.
        DeleteTable = False
        For Each Row As Row In CType(StartAncestor.ParentNode.ParentNode.ParentNode, Table).Rows.ToArray()
          If Row Is StartAncestor.ParentNode.ParentNode Then
            DeleteTable = True
          End If

          If DeleteTable Then
            Row.Remove()
          End If

          If Row Is EndAncestor.ParentNode.ParentNode Then
            InvalidateNodeCache()
            ' The row removal replaces the node-by-node pass entirely, so the method returns here
            ' after invalidating the cache.
            Exit Sub
          End If
        Next
      End If

      ' Actually remove the nodes.
      Success = False
      ' Works over a snapshot, and nothing is removed until the start node is reached. Ancestors
      ' of the start collected earlier therefore stay for the emptiness cleanup below. The pass
      ' stops after the end node is removed, so nodes collected beyond it remain in place.
      For Each Node As Node In RemoveNodes.ToArray()
        If Node Is StartNode Then
          Success = True
        End If

        If TypeOf Node Is CompositeNode Then
          List.Clear()
          List.AddRange(CType(Node, CompositeNode).GetChildNodes(NodeType.Any, True))
        End If

        If Success AndAlso Not TypeOf Node Is CompositeNode Then
          Node.Remove()
          RemoveNodes.Remove(Node)
          If Node Is EndNode Then
            Exit For
          End If
        ElseIf Success AndAlso TypeOf Node Is CompositeNode AndAlso Not List.Contains(EndNode) Then
          Node.Remove()
          RemoveNodes.Remove(Node)
        End If
      Next
      '
      ' Gather the ancestors of the start node up to the shared ancestor.
      '
      Current = StartAncestor
      ' Start-side containers up to the shared ancestor, nearest first. The Contains check stops
      ' the climb where the start and end paths join.
      Do While Current IsNot Nothing AndAlso Current IsNot SharedAncestor AndAlso Not Ancestors.Contains(CType(Current, CompositeNode))
        Ancestors.Add(CType(Current, CompositeNode))
        Current = Current.ParentNode
      Loop
      '
      ' Gather the ancestors of the end node up to the shared ancestor.
      '
      Current = EndAncestor
      ' End-side containers are also recorded in Subtrees. Their remaining content may have to be
      ' moved into the start side.
      Do While Current IsNot Nothing AndAlso Current IsNot SharedAncestor AndAlso Not Ancestors.Contains(CType(Current, CompositeNode))
        Ancestors.Add(CType(Current, CompositeNode))
        Subtrees.Add(CType(Current, CompositeNode))
        Current = Current.ParentNode
      Loop
      ' After reversing, the lists run outermost first. When an outer container is removed as
      ' empty, its inner containers are caught by the AllChildNodes check and skipped.
      Ancestors.Reverse()
      Subtrees.Reverse()

      '
      ' Remove the ancestors that have become empty.
      '
      AllChildNodes.Clear()
      ' Iterates over a snapshot because the lists are changed inside the loop. The removed
      ' subtree's descendants are purged from every list so later steps never touch detached
      ' nodes.
      For Each Subtree As CompositeNode In Ancestors.ToArray()
        ' A previous ancestor may have already removed this subtree, so there's no need to process it.
        If Not AllChildNodes.Contains(Subtree) AndAlso IsNodeEmpty(Subtree) Then
          For Each Child As Node In Subtree.GetChildNodes(NodeType.Any, True)
            RemoveNodes.Remove(Child)
            Ancestors.Remove(TryCast(Child, CompositeNode))
            Subtrees.Remove(TryCast(Child, CompositeNode))
          Next
          Subtree.Remove()
          Ancestors.Remove(Subtree)
          RemoveNodes.Remove(Subtree)
          Subtrees.Remove(Subtree)
          ' A detached subtree still reports its descendants, which are recorded so the loop skips
          ' any of them later.
          AllChildNodes.AddRange(Subtree.GetChildNodes(NodeType.Any, True))
        End If
      Next
      '
      ' If the range ends in a later section, move the remaining content of that section
      ' into the matching parts of the first section.
      '
      If TypeOf SharedAncestor Is Document AndAlso TypeOf SharedAncestor.FirstChild Is Section AndAlso Subtrees.Count > 0 AndAlso TypeOf Subtrees.First() Is Section Then
        ' Applies when the range ran across sections, for example from section 1 into section 2.
        ' The rest of the end section's body is appended to the start section's body, and
        ' HeaderFooter content goes into the single HeaderFooter the dictionary kept. Types the
        ' start section lacks are moved over whole.
        For Each Child As Node In Subtrees.First().GetChildNodes(NodeType.Any, False).ToArray()
          ' If the same node type exists in the start section, move the content into it.
          If SourceSectionNodes.ContainsKey(Child.NodeType) Then
            For Each ChildNode As Node In CType(Child, CompositeNode).GetChildNodes(NodeType.Any, False).ToArray()
              ChildNode.Remove()
              SourceSectionNodes(Child.NodeType).AppendChild(ChildNode)
            Next
          Else
            ' Otherwise move the whole node, this also moves headers and footers.
            Child.Remove()
            CType(SharedAncestor.FirstChild, CompositeNode).AppendChild(Child)
          End If
        Next
        ' Delete the section that has been emptied
        If IsSectionEmpty(CType(Subtrees.First(), Section)) Then
          ' The end section is dropped only if its body is left with no children, or with a single
          ' paragraph that has no children.
          Subtrees.First().Remove()
        End If
      End If

      ' Move the remaining content of the end ancestor into the start ancestor and remove the end ancestor.
      If Not TypeOf SharedAncestor Is Document AndAlso Subtrees.FirstOrDefault() Is EndAncestor AndAlso StartContainer.Contains(StartAncestor) Then
        ' Joins the end paragraph onto the start paragraph. For example, P1 = R0 R1 R2 and P2 = R3
        ' R4 with range R1..R3: R1, R2 and R3 are removed, R4 is moved into P1, and P2 is removed,
        ' leaving P1 = R0 R4.
        For Each Node As Node In Subtrees.FirstOrDefault().ToArray()
          Node.Remove()
          StartAncestor.AppendChild(Node)
        Next
        Subtrees.FirstOrDefault().Remove()
      End If

      ' The tree changed in several places, so the cached node list is dropped in one step.
      InvalidateNodeCache()
    End Sub

    ''' <summary>
    ''' Removes only the two boundary runs and keeps everything between them. A paragraph or section
    ''' left empty by the removal goes with it. For example, marker runs standing alone in their own
    ''' paragraphs around a block leave just the block.
    ''' </summary>
    Friend Sub StripRange(pRange As DocumentRunRange)
      Dim BodyOfStartNode As Section = Nothing
      Dim StartParagraph As Paragraph = Nothing
      Dim BodyOfEndNode As Section = Nothing
      Dim EndParagraph As Paragraph = Nothing


      ' Paragraphs and sections are captured before the runs are removed, because a detached run
      ' no longer has a parent to navigate from.
      StartParagraph = CType(pRange.StartRun.ContainerReference, DocumentRunReference).Run.ParentParagraph
      EndParagraph = CType(pRange.EndRun.ContainerReference, DocumentRunReference).Run.ParentParagraph
      '
      ' Obtain the section of the start and end node
      '
      BodyOfStartNode = StartParagraph.ParentSection
      BodyOfEndNode = EndParagraph.ParentSection
      '
      ' Remove the start and end node
      '
      CType(pRange.StartRun.ContainerReference, DocumentRunReference).Run.Remove()
      CType(pRange.EndRun.ContainerReference, DocumentRunReference).Run.Remove()
      '
      ' Remove the start paragraph or section if it is empty
      '
      If BodyOfStartNode IsNot Nothing AndAlso IsSectionEmpty(BodyOfStartNode) Then
        BodyOfStartNode.Remove()
      Else
        If IsParagraphEmpty(StartParagraph) Then
          StartParagraph.Remove()
        End If
      End If

      '
      ' Remove the end paragraph or section if it is empty
      '
      If BodyOfEndNode IsNot Nothing AndAlso BodyOfEndNode IsNot BodyOfStartNode AndAlso IsSectionEmpty(BodyOfEndNode) Then
        BodyOfEndNode.Remove()
      ElseIf EndParagraph IsNot StartParagraph AndAlso IsParagraphEmpty(EndParagraph) Then
        EndParagraph.Remove()
      End If

      InvalidateNodeCache()
    End Sub

    ''' <summary>
    '''   Repeats the range the specified number of times and returns the ranges of all repetitions, 
    '''   the original range included. Repeating zero times deletes the range.
    ''' </summary>
    Friend Function RepeatRange(pRange As DocumentRunRange, pNumberOfRepetitons As Integer) As IEnumerable(Of DocumentRunRange)
      Dim Repetitions As New List(Of DocumentRunRange)
      Dim StartRun As Run = Nothing
      Dim EndRun As Run = Nothing
      Dim StartIndex As Integer = Integer.MinValue
      Dim EndIndex As Integer = Integer.MinValue
      Dim LastSharedAncestor As CompositeNode = Nothing
      Dim StartRunBoundary As Run = Nothing
      Dim EndRunBoundary As Run = Nothing
      Dim StartBoundaryAncestor As CompositeNode = Nothing
      Dim EndBoundaryAncestor As CompositeNode = Nothing
      Dim Siblings As List(Of CompositeNode) = Nothing
      Dim Sibling As CompositeNode = Nothing
      Dim PivotAncestor As CompositeNode = Nothing
      Dim ObjectMap As New List(Of List(Of CompositeNode))
      Dim CurrentNode As Node = Nothing
      Dim ClonedNodes As New List(Of Node)
      Dim Pivot As Node = Nothing

      '
      ' Handle repeat zero times
      '
      If pNumberOfRepetitons = 0 Then

        '
        ' Only delete the occurrence of the range
        '
        DeleteRange(pRange)

        ' Zero repetitions returns an empty list after the deletion. A negative count skips the
        ' cloning loops below, so only the original range is returned.
        Return Repetitions
      End If


      '
      ' Get the start and end run that contain the start and end of the range
      '
      StartRun = CType(pRange.StartRun.ContainerReference.Node, Run)
      EndRun = CType(pRange.EndRun.ContainerReference.Node, Run)

      '
      ' Handle repeating a range that starts and ends within the same parent
      '
      If StartRun.ParentNode Is EndRun.ParentNode Then

        '
        ' Add the original one
        '
        Repetitions.Add(pRange)

        '
        ' Create the further repetitions - the original range counts as the first one
        '
        Pivot = EndRun 'Sibling we want to insert the repetition after
        ' Each copy clones the siblings from StartRun to EndRun and inserts them after the pivot,
        ' which then moves to the last clone, so copies follow in order. For example, runs A B C
        ' repeated 3 times give A B C A' B' C' A'' B'' C''.
        For Index As Integer = 1 To pNumberOfRepetitons - 1

          '
          ' Copy the nodes between the start and end run
          '
          ClonedNodes.Clear()
          CurrentNode = StartRun
          Do
            ' The deep clone copies formatting and also the CustomNodeId of every cloned node,
            ' which is why the ids are reset once the copy is inserted.
            ClonedNodes.Add(CurrentNode.Clone(True))
            If CurrentNode Is EndRun Then
              Exit Do
            Else
              CurrentNode = CurrentNode.NextSibling
            End If
          Loop

          '
          ' Insert the repetition
          '
          For Each ClonedNode As Node In ClonedNodes
            ' InsertAfter needs the pivot to still be in its parent, and it always is here because
            ' the pivot is either EndRun or a clone just inserted.
            Pivot.ParentNode.InsertAfter(ClonedNode, Pivot)
            Pivot = ClonedNode
          Next

          '
          ' Remove the custom node ids of the cloned nodes - they need to be unique
          '
          ClearCustomNodeIdsInRange(ClonedNodes.First(), ClonedNodes.Last())

          ' Ids are reset from the first to the last clone in pre-order. The new
          ' DocumentRunReference objects then assign fresh ids through EnsureCustomNodeId. The
          ' first and last clones are Runs because they are copies of StartRun and EndRun.
          Repetitions.Add(New DocumentRunRange(New DocumentRun(New DocumentRunReference(Me, CType(ClonedNodes.First(), Run)), CType(ClonedNodes.First(), Run).Text),
                                               New DocumentRun(New DocumentRunReference(Me, CType(ClonedNodes.Last(), Run)), CType(ClonedNodes.Last(), Run).Text)))

        Next


        '
        ' Invalidate the node cache after the repetitions have been inserted
        '
        InvalidateNodeCache()


        '
        ' Now return all repetitions
        '
        Return Repetitions

      End If


      '
      ' Handle repeating a range that starts and ends in different document parts
      '
      ' Obtain the greatest common ancestor.
      '
      LastSharedAncestor = GetSharedAncestor(StartRun, EndRun)

      '
      ' Find the children of the shared ancestor that contain the start and the end run
      '
      ' This is the top boundary one
      '
      For Each Node As Node In LastSharedAncestor.GetChildNodes(NodeType.Any, False)
        ' Finds the child of the shared ancestor that contains StartRun. Everything from this
        ' child to the end boundary child is the span that gets copied. GetAncestors is computed
        ' again for each child tested.
        If TypeOf Node Is CompositeNode AndAlso GetAncestors(StartRun).Contains(CType(Node, CompositeNode)) Then
          StartBoundaryAncestor = CType(Node, CompositeNode)
          Exit For
        End If
      Next

      '
      ' This is the bottom boundary one
      '
      For Each Node As Node In LastSharedAncestor.GetChildNodes(NodeType.Any, False)
        If TypeOf Node Is CompositeNode AndAlso GetAncestors(EndRun).Contains(CType(Node, CompositeNode)) Then
          EndBoundaryAncestor = CType(Node, CompositeNode)
          Exit For
        End If
      Next

      '
      ' Mark the start index
      '
      StartIndex = StartBoundaryAncestor.GetChildNodes(NodeType.Any, True).IndexOf(StartRun)
      '
      ' Mark the end index
      '
      EndIndex = EndBoundaryAncestor.GetChildNodes(NodeType.Any, True).IndexOf(EndRun)


      '
      ' Get all siblings between the boundary ancestors
      '
      Sibling = StartBoundaryAncestor
      ' Walks NextSibling from the start boundary child to the end boundary child, inclusive. Each
      ' sibling is expected to be a composite node, such as a paragraph or table.
      Siblings = New List(Of CompositeNode)
      Do
        Siblings.Add(Sibling)
        If Sibling Is EndBoundaryAncestor Then
          Exit Do
        Else
          Sibling = CType(Sibling.NextSibling, CompositeNode)
        End If
      Loop

      ' Entry 0 of ObjectMap is the original span. Each copy adds one more entry, in document
      ' order.
      ObjectMap.Add(Siblings)

      '
      ' Create the further repetitions after the end boundary ancestor
      '
      StartRunBoundary = StartRun
      EndRunBoundary = EndRun
      PivotAncestor = EndBoundaryAncestor

      ' Each copy is a deep clone of the original span taken before any trimming, inserted after
      ' the previous copy. Trimming is done afterwards, per entry, in the loop below.
      For Index As Integer = 1 To pNumberOfRepetitons - 1

        '
        ' Create the new siblings
        '
        Siblings = New List(Of CompositeNode)()
        Sibling = StartBoundaryAncestor
        Do
          Siblings.Add(CType(Sibling.Clone(True), CompositeNode))
          If Sibling Is EndBoundaryAncestor Then
            Exit Do
          Else
            Sibling = CType(Sibling.NextSibling, CompositeNode)
          End If
        Loop

        '
        ' Insert them after the previous repetition
        '
        For Each ClonedSibling As CompositeNode In Siblings
          PivotAncestor.ParentNode.InsertAfter(ClonedSibling, PivotAncestor)
          PivotAncestor = ClonedSibling
        Next

        ObjectMap.Add(Siblings)

      Next

      '
      ' Now work on the inner boundaries
      '
      For MapIndex As Integer = 0 To ObjectMap.Count - 1
        ' The original paragraphs keep their leading text, and the last copy keeps the trailing
        ' text. For example, P1(x S y) P2 P3(z E w) repeated twice gives P1(x S y) P2 P3(z E)
        ' P1'(S y) P2' P3'(z E w).
        Siblings = ObjectMap(MapIndex)

        ' StartIndex and EndIndex are the positions of the boundary runs among all descendants of
        ' their boundary children, in document order. Copies have the same structure, so the same
        ' index finds the matching run in every copy.
        StartRunBoundary = CType(Siblings.First().GetChildNodes(NodeType.Any, True)(StartIndex), Run)
        EndRunBoundary = CType(Siblings.Last().GetChildNodes(NodeType.Any, True)(EndIndex), Run)

        '
        ' Clear the content before the start run of all but the first repetition
        '
        If MapIndex > 0 Then
          DeleteNodesBefore(Siblings.First(), StartRunBoundary)
        End If

        '
        ' Clear the content after the end run of all but the last repetition
        '
        If MapIndex < ObjectMap.Count - 1 Then
          DeleteNodesAfter(Siblings.Last(), EndRunBoundary)
        End If

        ' Remove the custom node ids of the cloned nodes - they need to be unique
        If MapIndex > 0 Then
          ' Only the nodes from the start run to the end run in pre-order get fresh ids. The
          ' original entry at index 0 keeps its ids, so the caller's existing references stay
          ' valid.
          ClearCustomNodeIdsInRange(StartRunBoundary, EndRunBoundary)
        End If

        Repetitions.Add(New DocumentRunRange(New DocumentRun(New DocumentRunReference(Me, StartRunBoundary), StartRunBoundary.Text),
                                             New DocumentRun(New DocumentRunReference(Me, EndRunBoundary), EndRunBoundary.Text)))
      Next

      '
      ' Invalidate the node cache now that the repetitions have been inserted
      '
      InvalidateNodeCache()

      Return Repetitions
    End Function

    ''' <summary>
    ''' Only the body is inspected; headers and footers are ignored. A body whose single paragraph
    ''' holds one empty run does not count as empty, because IsParagraphEmpty checks for children,
    ''' not text.
    ''' </summary>
    Private Function IsSectionEmpty(pSection As Section) As Boolean
      If pSection.Body.GetChildNodes(NodeType.Any, False).Count = 0 Then
        Return True
      ElseIf pSection.Body.GetChildNodes(NodeType.Any, False).Count = 1 Then
        If pSection.Body.FirstChild.NodeType = NodeType.Paragraph Then
          If IsParagraphEmpty(CType(pSection.Body.FirstChild, Paragraph)) Then
            Return True
          Else
            Return False
          End If
        Else
          Return False
        End If
      Else
        Return False
      End If
    End Function

    Private Function IsParagraphEmpty(pParagraph As Paragraph) As Boolean
      Return Not pParagraph.HasChildNodes
    End Function

    ''' <summary>
    ''' pSectionIndex is zero-based. Sizes here are millimetres, unlike the size constructor, which
    ''' multiplies its arguments by 10 first. For example, 297 mm becomes about 841.9 points.
    ''' </summary>
    Friend Sub SetPageSize(pSectionIndex As Integer, pWidthInMm As Integer, pHeightInMm As Integer)
      With Document.Sections(pSectionIndex).PageSetup
        .PageWidth = ConvertUtil.MillimeterToPoint(pWidthInMm)
        .PageHeight = ConvertUtil.MillimeterToPoint(pHeightInMm)
      End With
    End Sub

    ''' <summary>
    ''' Any orientation value other than the two handled leaves the section unchanged.
    ''' </summary>
    Friend Sub SetPageOrientation(pSectionIndex As Integer, pPageOrientation As QuabeTor.Server.Data.PageOrientation)
      With Document.Sections(pSectionIndex).PageSetup
        Select Case pPageOrientation
          Case QuabeTor.Server.Data.PageOrientation.Portrait
            .Orientation = Orientation.Portrait
          Case QuabeTor.Server.Data.PageOrientation.Landscape
            .Orientation = Orientation.Landscape
        End Select
      End With
    End Sub

    ''' <summary>
    ''' Margins are in millimetres, converted to points in the same way as in SetPageSize.
    ''' </summary>
    Friend Sub SetPageMargins(pSectionIndex As Integer, pTopMm As Integer, pBottomMm As Integer, pLeftMm As Integer, pRightMm As Integer)
      With Document.Sections(pSectionIndex).PageSetup
        .TopMargin = ConvertUtil.MillimeterToPoint(pTopMm)
        .BottomMargin = ConvertUtil.MillimeterToPoint(pBottomMm)
        .LeftMargin = ConvertUtil.MillimeterToPoint(pLeftMm)
        .RightMargin = ConvertUtil.MillimeterToPoint(pRightMm)
      End With
    End Sub


#End Region

#End Region


#Region "Document content namers"

    ''' <summary>
    ''' Base class for handles to a node. The node's CustomNodeId is fixed at construction, and the
    ''' node itself is cached. Reading Node revalidates the cache, so a handle still finds its node
    ''' after runs were split, rows cloned or the cache rebuilt, and yields Nothing once no node
    ''' carries the id.
    ''' </summary>
    Friend MustInherit Class DocumentContentContainerReference
      Inherits QuabeTor.Server.Data.BaseObject

      Private _Document As MicrosoftWordDocument = Nothing
      Friend ReadOnly Property Document As MicrosoftWordDocument
        Get
          Return _Document
        End Get
      End Property


      Private _CustomNodeId As Integer = 0
      Friend ReadOnly Property CustomNodeId As Integer
        Get
          Return _CustomNodeId
        End Get
      End Property


      ''' <summary>
      ''' The cached node is reused only if it still carries the stored id and is still attached to
      ''' this document. Otherwise the id is looked up again in document order.
      ''' </summary>
      Friend ReadOnly Property Node As Node
        Get
          ' Refresh the cache if stale
          If CachedNode Is Nothing OrElse CachedNode.CustomNodeId <> CustomNodeId OrElse Not Document.IsNodeInTree(CachedNode) Then
            CachedNode = Document.FindNodeByCustomNodeId(CustomNodeId)
          End If
          Return CachedNode

        End Get
      End Property


      Private _CachedNode As Node = Nothing
      Private Property CachedNode As Node
        Get
          Return _CachedNode
        End Get
        Set(value As Node)
          _CachedNode = value
        End Set
      End Property


      Friend Sub New(pDocument As MicrosoftWordDocument, pNode As Node)
        MyBase.New()
        _Document = pDocument
        ' Gives the node an id if it has none. A node that already has one keeps it, so all
        ' handles to one node share the same id.
        _CustomNodeId = pDocument.EnsureCustomNodeId(pNode)
        CachedNode = pNode
      End Sub
    End Class

    ''' <summary>
    ''' Handle to an image shape. Width and Height are the pixel size found at search time, using 96
    ''' dpi, and are not updated if the shape is resized later.
    ''' </summary>
    Friend Class DocumentPictureReference
      Inherits DocumentContentContainerReference

      Friend ReadOnly Property Shape As Aspose.Words.Drawing.Shape
        Get
          Return CType(Node, Aspose.Words.Drawing.Shape)
        End Get
      End Property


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


      Friend Sub New(pDocument As MicrosoftWordDocument, pShape As Aspose.Words.Drawing.Shape, pWidth As Integer, pHeight As Integer)
        MyBase.New(pDocument, pShape)
        _Width = pWidth
        _Height = pHeight
      End Sub
    End Class


    ''' <summary>
    ''' Handle to a run; the Run property casts the resolved node, so an id that ends up on a
    ''' non-run node fails at this cast.
    ''' </summary>
    Friend Class DocumentRunReference
      Inherits DocumentContentContainerReference

      Friend ReadOnly Property Run As Run
        Get
          Return CType(Node, Run)
        End Get
      End Property

      Friend Sub New(pDocument As MicrosoftWordDocument, pRun As Run)
        MyBase.New(pDocument, pRun)
      End Sub
    End Class

    ''' <summary>
    ''' The handle is anchored on the field's FieldStart node, and the FieldHyperlink is rebuilt
    ''' from it on each read.
    ''' </summary>
    Friend Class DocumentHyperlinkFieldReference
      Inherits DocumentContentContainerReference

      Friend ReadOnly Property Field As FieldHyperlink
        Get
          Return CType(CType(Node, FieldStart).GetField(), FieldHyperlink)
        End Get
      End Property


      Friend Sub New(pDocument As MicrosoftWordDocument, pField As FieldHyperlink)
        MyBase.New(pDocument, pField.Start)
      End Sub
    End Class

    ''' <summary>
    ''' Handle to a chart shape. Chart returns the resolved shape's chart.
    ''' </summary>
    Friend Class DocumentChartReference
      Inherits DocumentContentContainerReference

      Friend ReadOnly Property Shape As Aspose.Words.Drawing.Shape
        Get
          Return CType(Node, Aspose.Words.Drawing.Shape)
        End Get
      End Property

      Friend ReadOnly Property Chart As Aspose.Words.Drawing.Charts.Chart
        Get
          Return Shape.Chart
        End Get
      End Property


      Friend Sub New(pDocument As MicrosoftWordDocument, pShape As Aspose.Words.Drawing.Shape)
        MyBase.New(pDocument, pShape)
      End Sub
    End Class

#End Region


#Region "Styling"

    ''' <summary>
    ''' Maps the project's line types to Aspose border styles. Unknown values map to no line.
    ''' </summary>
    Public Shared Function ConvertToLineStyle(pType As QuabeTor.Server.Data.LineType) As LineStyle
      Select Case pType
        Case QuabeTor.Server.Data.LineType.None
          Return LineStyle.None
        Case QuabeTor.Server.Data.LineType.SingleSolid
          Return LineStyle.Single
        Case QuabeTor.Server.Data.LineType.SingleDashed
          Return LineStyle.DashSmallGap
        Case QuabeTor.Server.Data.LineType.SingleDotted
          Return LineStyle.Dot
        Case QuabeTor.Server.Data.LineType.DoubleSolid
          Return LineStyle.Double
        Case Else
          Return LineStyle.None
      End Select
    End Function


    ''' <summary>
    ''' Maps content alignment to paragraph alignment. Unknown values fall back to left.
    ''' </summary>
    Private Shared Function ConvertToParagraphAlignment(pAlignment As HorizontalContentAlignment) As ParagraphAlignment
      Select Case pAlignment
        Case HorizontalContentAlignment.Left
          Return ParagraphAlignment.Left
        Case HorizontalContentAlignment.Centered
          Return ParagraphAlignment.Center
        Case HorizontalContentAlignment.Right
          Return ParagraphAlignment.Right
        Case HorizontalContentAlignment.Justified
          Return ParagraphAlignment.Justify
        Case Else
          Return ParagraphAlignment.Left
      End Select
    End Function

    ''' <summary>
    ''' Maps vertical alignment to cell alignment. Unknown values fall back to top.
    ''' </summary>
    Public Shared Function ConvertToCellVerticalAlignment(pAlignment As VerticalContentAlignment) As CellVerticalAlignment
      Select Case pAlignment
        Case VerticalContentAlignment.Top
          Return CellVerticalAlignment.Top
        Case VerticalContentAlignment.Middle
          Return CellVerticalAlignment.Center
        Case VerticalContentAlignment.Bottom
          Return CellVerticalAlignment.Bottom
        Case Else
          Return CellVerticalAlignment.Top
      End Select
    End Function

#End Region

#Region "Escaping"

    ''' <summary>
    ''' Maps background patterns to shading textures. Unknown values map to no texture.
    ''' </summary>
    Public Shared Function ConvertToTextureIndex(pPattern As QuabeTor.Server.Data.TexturePattern) As TextureIndex
      Select Case pPattern
        Case TexturePattern.None
          Return TextureIndex.TextureNone
        Case TexturePattern.Solid
          Return TextureIndex.TextureSolid
        Case TexturePattern.HorizontalStripes
          Return TextureIndex.TextureHorizontal
        Case TexturePattern.VerticalStripes
          Return TextureIndex.TextureVertical
        Case TexturePattern.DiagonalUpwardStripes
          Return TextureIndex.TextureDiagonalUp
        Case TexturePattern.DiagonalDownwardStripes
          Return TextureIndex.TextureDiagonalDown
        Case Else
          Return TextureIndex.TextureNone
      End Select
    End Function

    ''' <summary>
    ''' Places a separator character between the two brackets of each doubled pair, so values
    ''' written into the document carry no adjacent "[[", "]]", "{{" or "}}" while they sit there.
    ''' Update calls GetOriginalText to remove the separators before any output.
    ''' </summary>
    Private Shared Function GetSafeText(ByVal pText As String) As String
      Return pText _
             .Replace("[[", "[�[") _
             .Replace("]]", "]�]") _
             .Replace("{{", "{�{") _
             .Replace("}}", "}�}")
    End Function

    ''' <summary>
    ''' Exact inverse of GetSafeText for each pair, applied to every run by Update.
    ''' </summary>
    Private Shared Function GetOriginalText(ByVal pSafeText As String) As String
      Return pSafeText _
             .Replace("[�[", "[[") _
             .Replace("]�]", "]]") _
             .Replace("{�{", "{{") _
             .Replace("}�}", "}}")
    End Function

#End Region


#Region "Dump"

    '
    ' Use this helper method to dump your document structure to disk. This can be very useful, 
    ' when troubleshooting the DOM model issues of parsing a Microsoft Word template or 
    ' exporting data into this.
    '
    Friend Sub Dump()
      Dim DumpBuilder As New System.Text.StringBuilder

      ' Indentation is three spaces per tree level. Runs show their text, and sections show their
      ' section start value.
      DumpNodes(0, Document.GetChildNodes(NodeType.Any, False), DumpBuilder)
      System.IO.File.WriteAllText("C:\TEmp\word_dump.txt", DumpBuilder.ToString())
    End Sub

    ''' <summary>
    ''' Skips any node that is a descendant of a node already dumped, so a flat list such as all
    ''' nodes prints each subtree only once. DumpNodesFlat has the same body.
    ''' </summary>
    Private Sub DumpNodes(pNodes As IEnumerable(Of Node))
      Dim DumpWriter As New System.Text.StringBuilder
      Dim AlreadyDumpedNodes As New List(Of Node)
      Dim IsNodeChildInAlreadyDumped As Boolean = False

      For Each Node As Node In pNodes
        IsNodeChildInAlreadyDumped = False

        For Each Child As Node In AlreadyDumpedNodes

          If TypeOf Child Is CompositeNode AndAlso CType(Child, CompositeNode).GetChildNodes(NodeType.Any, True).Contains(Node) Then
            IsNodeChildInAlreadyDumped = True
          End If

          If IsNodeChildInAlreadyDumped Then
            Exit For
          End If
        Next

        If Not IsNodeChildInAlreadyDumped Then
          DumpNodes(0, {Node}, DumpWriter)
          AlreadyDumpedNodes.Add(Node)
        End If
      Next


      System.IO.File.WriteAllText("C:\TEmp\word_dump_nodes.txt", DumpWriter.ToString())
    End Sub

    Private Sub DumpNodesFlat(pNodes As IEnumerable(Of Node))
      Dim DumpWriter As New System.Text.StringBuilder
      Dim AlreadyDumpedNodes As New List(Of Node)
      Dim IsNodeChildInAlreadyDumped As Boolean = False

      For Each Node As Node In pNodes
        IsNodeChildInAlreadyDumped = False

        For Each Child As Node In AlreadyDumpedNodes

          If TypeOf Child Is CompositeNode AndAlso CType(Child, CompositeNode).GetChildNodes(NodeType.Any, True).Contains(Node) Then
            IsNodeChildInAlreadyDumped = True
          End If

          If IsNodeChildInAlreadyDumped Then
            Exit For
          End If
        Next

        If Not IsNodeChildInAlreadyDumped Then
          DumpNodes(0, {Node}, DumpWriter)
          AlreadyDumpedNodes.Add(Node)
        End If
      Next

      System.IO.File.WriteAllText("C:\TEmp\word_dump_nodes.txt", DumpWriter.ToString())
    End Sub

    ''' <summary>
    ''' Recursive printer: each node on one line with its type name, then its direct children one
    ''' level deeper.
    ''' </summary>
    Private Sub DumpNodes(pIndent As Integer, pNodes As IEnumerable(Of Node), pWriter As System.Text.StringBuilder)
      Dim Content As String = String.Empty

      For Each Node As Node In pNodes
        Content = String.Empty

        If Node.NodeType = NodeType.Run Then
          Content = CType(Node, Run).Text
        End If

        If Node.NodeType = NodeType.Section Then
          Content = CType(Node, Section).PageSetup.SectionStart.ToString()
        End If

        pWriter.AppendLine(Space(3 * pIndent) & Node.GetType().Name & ": " & Content)

        If TypeOf Node Is CompositeNode Then
          DumpNodes(pIndent + 1, CType(Node, CompositeNode).GetChildNodes(NodeType.Any, False), pWriter)
        End If
      Next

    End Sub

#End Region


#Region "Document finder objects"

    ''' <summary>
    ''' Pairs a node handle with the text captured when the content was found. Later edits do not
    ''' update this text.
    ''' </summary>
    Friend MustInherit Class DocumentContent
      Private _ContainerReference As MicrosoftWordDocument.DocumentContentContainerReference = Nothing
      Friend ReadOnly Property ContainerReference As DocumentContentContainerReference
        Get
          Return _ContainerReference
        End Get
      End Property


      Private _Text As String = String.Empty
      Friend ReadOnly Property Text As String
        Get
          Return _Text
        End Get
      End Property


      Friend Sub New(pContainerReference As DocumentContentContainerReference, pText As String)
        MyBase.New()
        _ContainerReference = pContainerReference
        _Text = pText
      End Sub
    End Class

    ''' <summary>
    ''' Text holds the image's alternative text, and Image holds the picture as it was when found.
    ''' </summary>
    Friend Class DocumentPicture
      Inherits DocumentContent

      Private _Image As System.Drawing.Image = Nothing
      Friend ReadOnly Property Image As System.Drawing.Image
        Get
          Return _Image
        End Get
      End Property

      Friend Sub New(pContainerReference As DocumentContentContainerReference, pImage As System.Drawing.Image, pImageData As String)
        MyBase.New(pContainerReference, pImageData)
        _Image = pImage
      End Sub
    End Class

    Friend Class DocumentRun
      Inherits DocumentContent

      Friend Sub New(pContainerReference As DocumentContentContainerReference, pText As String)
        MyBase.New(pContainerReference, pText)
      End Sub
    End Class

    Friend Interface ISortableDocumentContentHolder

      ReadOnly Property SortContent As DocumentContent

    End Interface

    ''' <summary>
    ''' The boundary runs of a region. DeleteRange, StripRange and RepeatRange resolve both ends
    ''' through their references when called.
    ''' </summary>
    Friend Class DocumentRunRange
      Private _StartRun As DocumentRun = Nothing
      Friend ReadOnly Property StartRun As DocumentRun
        Get
          Return _StartRun
        End Get
      End Property


      Private _EndRun As DocumentRun = Nothing
      Friend ReadOnly Property EndRun As DocumentRun
        Get
          Return _EndRun
        End Get
      End Property

      Friend Sub New(pStartRun As DocumentRun, pEndRun As DocumentRun)
        MyBase.New()
        _StartRun = pStartRun
        _EndRun = pEndRun
      End Sub
    End Class

    Friend Class DocumentHyperlinkField
      Inherits DocumentContent

      Friend Sub New(pContainerReference As DocumentContentContainerReference, pText As String)
        MyBase.New(pContainerReference, pText)
      End Sub
    End Class

    Friend Class DocumentChart
      Inherits DocumentContent

      Friend Sub New(pContainerReference As DocumentContentContainerReference, pText As String)
        MyBase.New(pContainerReference, pText)
      End Sub
    End Class

    ''' <summary>
    ''' Lazily yields matches that come after the node whose id matches pAfterContent. That node
    ''' itself is not tested. If no node carries the id, nothing is yielded. The enumeration keeps
    ''' the cached list it started with even if an edit invalidates the cache meanwhile.
    ''' </summary>
    Friend Iterator Function FindContentAfter(pPatterns As IEnumerable(Of String), pAfterContent As DocumentContent) As IEnumerable(Of KeyValuePair(Of String, DocumentContent))

#Region "Variable declarations"

      Dim Content As New KeyValuePair(Of String, DocumentContent)


#End Region

      Dim Success As Boolean = False
      Dim Patterns() As String = Nothing
      Dim RegexPatterns() As String = Nothing


      Patterns = pPatterns.ToArray()
      ' The regex forms are anchored with ^ and $, so a pattern must match a node's whole text.
      ' The unanchored originals in Patterns become the keys of the results.
      RegexPatterns = BuildRegexPatterns(pPatterns)
      Success = False
      For Each Node As Node In GetCachedAllNodes()
        If Not Success Then
          If Node.CustomNodeId = pAfterContent.ContainerReference.CustomNodeId Then
            Success = True
          End If
        Else
          If FindContentInNode(Node, Patterns, RegexPatterns, Content) Then
            Yield Content
          End If
        End If
      Next
    End Function

    ''' <summary>
    ''' Returns every matching node in document order. A node that matches several patterns is
    ''' reported once, under the first matching pattern in the list.
    ''' </summary>
    Friend Function FindContent(pPatterns As IEnumerable(Of String)) As IEnumerable(Of KeyValuePair(Of String, MicrosoftWordDocument.DocumentContent))

#Region "Variable declarations"

      Dim Content As New KeyValuePair(Of String, DocumentContent)


#End Region

      Dim Contents As New List(Of KeyValuePair(Of String, DocumentContent))
      Dim Patterns() As String = Nothing
      Dim RegexPatterns() As String = Nothing


      Patterns = pPatterns.ToArray()
      RegexPatterns = BuildRegexPatterns(pPatterns)
      For Each Node As Node In GetCachedAllNodes()
        If FindContentInNode(Node, Patterns, RegexPatterns, Content) Then
          Contents.Add(Content)
        End If
      Next

      Return Contents
    End Function

    ''' <summary>
    ''' Returns the first match from the start of the document. When nothing matches, the result is
    ''' False and pContent is left unchanged.
    ''' </summary>
    Friend Function FindNextContent(pPatterns As IEnumerable(Of String), ByRef pContent As KeyValuePair(Of String, MicrosoftWordDocument.DocumentContent)) As Boolean

#Region "Variable declarations"

      Dim Content As New KeyValuePair(Of String, DocumentContent)


#End Region

      Dim Patterns() As String = Nothing
      Dim RegexPatterns() As String = Nothing


      Patterns = pPatterns.ToArray()
      RegexPatterns = BuildRegexPatterns(pPatterns)
      For Each Node As Node In GetCachedAllNodes()
        If FindContentInNode(Node, Patterns, RegexPatterns, Content) Then
          pContent = Content
          Return True
        End If
      Next

      Return False
    End Function

    ''' <summary>
    ''' Searches strictly between the two nodes, excluding both. If the after node is never found,
    ''' nothing is searched. If the before node is never met, the search runs to the end of the
    ''' document.
    ''' </summary>
    Friend Function FindNextContent(pPatterns As IEnumerable(Of String), pAfterContent As DocumentContent, pBeforeContent As DocumentContent, ByRef pContent As KeyValuePair(Of String, MicrosoftWordDocument.DocumentContent)) As Boolean

#Region "Variable declarations"

      Dim Content As New KeyValuePair(Of String, DocumentContent)


#End Region

      Dim Patterns() As String = Nothing
      Dim RegexPatterns() As String = Nothing
      Dim Success As Boolean = False

      Patterns = pPatterns.ToArray()
      RegexPatterns = BuildRegexPatterns(pPatterns)
      For Each Node As Node In GetCachedAllNodes()
        If Not Success Then
          If Node.CustomNodeId = pAfterContent.ContainerReference.CustomNodeId Then
            Success = True
          End If
        Else
          If Node.CustomNodeId = pBeforeContent.ContainerReference.CustomNodeId Then
            Exit For
          Else
            If FindContentInNode(Node, Patterns, RegexPatterns, Content) Then
              pContent = Content
              Return True
            End If
          End If
        End If
      Next

      Return False
    End Function

    ''' <summary>
    ''' Test order is image shapes, then chart shapes (both by alternative text), then runs outside
    ''' hyperlink fields, then hyperlink FieldStarts by display text. The first pattern that matches
    ''' supplies the key.
    ''' </summary>
    Private Function FindContentInNode(pNode As Node, pPatterns() As String, pRegexPatterns() As String, ByRef pContent As KeyValuePair(Of String, MicrosoftWordDocument.DocumentContent)) As Boolean
      Dim Shape As Aspose.Words.Drawing.Shape = Nothing
      Dim Run As Run = Nothing
      Dim FieldStart1 As FieldStart = Nothing
      Dim FieldHyperlink1 As FieldHyperlink = Nothing


      If TypeOf pNode Is Aspose.Words.Drawing.Shape Then
        Shape = CType(pNode, Aspose.Words.Drawing.Shape)

        If Shape.IsImage Then
          For PatternIndex As Integer = 0 To pPatterns.Length - 1
            If RegularExpressionSupporter.Matches(pRegexPatterns(PatternIndex), Shape.AlternativeText) Then
              ' The picture's size is converted from points to pixels at 96 dpi, so 72 points
              ' becomes 96 pixels.
              pContent = New KeyValuePair(Of String, DocumentContent)(pPatterns(PatternIndex),
                                                                      New DocumentPicture(New DocumentPictureReference(Me, Shape,
                                                                                                                       System.Convert.ToInt32(ConvertUtil.PointToPixel(Shape.Width)), System.Convert.ToInt32(ConvertUtil.PointToPixel(Shape.Height))),
                                                                      Shape.ImageData.ToImage(), Shape.AlternativeText))
              Return True
            End If
          Next
        End If

        If Shape.HasChart Then
          For PatternIndex As Integer = 0 To pPatterns.Length - 1
            If RegularExpressionSupporter.Matches(pRegexPatterns(PatternIndex), Shape.AlternativeText) Then
              pContent = New KeyValuePair(Of String, DocumentContent)(pPatterns(PatternIndex), New DocumentChart(New DocumentChartReference(Me, Shape), Shape.AlternativeText))
              Return True
            End If
          Next
        End If

      End If

      '
      ' Now processing other types
      '
      If TypeOf pNode Is Run Then
        Run = CType(pNode, Run)
        ' Runs inside a hyperlink field are skipped here, so the field is reported once, through
        ' its FieldStart, rather than also through its display run.
        If Not IsNodePartOfField(Of FieldHyperlink)(Run) Then
          For PatternIndex As Integer = 0 To pPatterns.Length - 1
            If RegularExpressionSupporter.Matches(pRegexPatterns(PatternIndex), Run.Text) Then
              pContent = New KeyValuePair(Of String, DocumentContent)(pPatterns(PatternIndex), New DocumentRun(New DocumentRunReference(Me, Run), Run.Text))
              Return True
            End If
          Next
        End If
      End If
      '
      ' Processing the case of the hyperlink field
      '
      If TypeOf pNode Is FieldStart Then
        FieldStart1 = CType(pNode, FieldStart)
        If FieldStart1.FieldType = FieldType.FieldHyperlink Then
          FieldHyperlink1 = CType(FieldStart1.GetField(), FieldHyperlink)
          For PatternIndex As Integer = 0 To pPatterns.Length - 1
            If RegularExpressionSupporter.Matches(pRegexPatterns(PatternIndex), FieldHyperlink1.DisplayResult) Then
              pContent = New KeyValuePair(Of String, DocumentContent)(pPatterns(PatternIndex), New DocumentHyperlinkField(New DocumentHyperlinkFieldReference(Me, FieldHyperlink1), FieldHyperlink1.DisplayResult))
              Return True
            End If
          Next
        End If
      End If

      Return False
    End Function

    Private Function BuildRegexPatterns(pPatterns As IEnumerable(Of String)) As String()
      Dim RegexPatterns As New List(Of String)

      For Each Pattern As String In pPatterns
        ' For example, the pattern \d+ becomes ^\d+$.
        RegexPatterns.Add("^" & Pattern & "$")
      Next

      Return RegexPatterns.ToArray()
    End Function

#End Region


#Region "Setting document content content"

    ''' <summary>
    ''' Dispatches on the exact reference type, so subclasses would not match. A run receives a data
    ''' table, a hyperlink or plain text. A hyperlink field gets a new text and address. A chart is
    ''' filled from a table. A picture gets a new image at its intended size.
    ''' </summary>
    Friend Sub SetContainerContent(pReference As DocumentContentContainerReference, pValue As Object)

#Region "Variable declarations"

      Dim Graphic As QuabeTor.Server.Data.Graphic = Nothing

#End Region

      If pReference.GetType() Is GetType(DocumentRunReference) Then
        If pValue.GetType() Is GetType(QuabeTor.Server.Data.DataTable) Then

          '
          ' Insert the table at the position of the reference
          '
          SetContainerContentToTable(CType(pReference, DocumentRunReference), CType(pValue, QuabeTor.Server.Data.DataTable))

        ElseIf pValue.GetType() Is GetType(QuabeTor.Server.Data.Hyperlink) Then

          '
          ' Insert through a document builder with the hyperlink style, then remove the reference
          '
          Dim DocumentBuilder As New DocumentBuilder(Document)
          ' The builder is placed at the reference run, so the new hyperlink lands where the
          ' placeholder was before that run is removed.
          DocumentBuilder.MoveTo(pReference.CastAs(Of DocumentRunReference)().Run)
          DocumentBuilder.Font.StyleIdentifier = StyleIdentifier.Hyperlink
          DocumentBuilder.InsertHyperlink(CType(pValue, QuabeTor.Server.Data.Hyperlink).EffectiveText, CType(pValue, QuabeTor.Server.Data.Hyperlink).Url, False)
          ' No replacement is passed, so the placeholder run is removed and the node cache
          ' dropped.
          DeleteContainer(pReference, False, String.Empty)

        Else
          ' CR-LF pairs become a single CR, so "a" & vbCrLf & "b" becomes "a" & vbCr & "b".
          ' Doubled brackets are escaped until Update restores them.
          CType(pReference, DocumentRunReference).Run.Text = GetSafeText(pValue.ToString().Replace(vbCrLf, vbCr))
        End If

      ElseIf pReference.GetType() Is GetType(DocumentHyperlinkFieldReference) Then
        With CType(pReference, DocumentHyperlinkFieldReference)
          .Field.Result = CType(pValue, QuabeTor.Server.Data.Hyperlink).EffectiveText
          .Field.Address = CType(pValue, QuabeTor.Server.Data.Hyperlink).Url
        End With

      ElseIf pReference.GetType() Is GetType(DocumentChartReference) Then
        With CType(pReference, DocumentChartReference)
          SetContainerContentToTable(CType(pReference, DocumentChartReference), CType(pValue, QuabeTor.Server.Data.DataTable))
          ' Clearing the alternative text means a later search with the same pattern no longer
          ' finds this chart.
          .Shape.AlternativeText = String.Empty
        End With

      ElseIf pReference.GetType() Is GetType(DocumentPictureReference) Then
        With CType(pReference, DocumentPictureReference)
          Graphic = CType(pValue, QuabeTor.Server.Data.Graphic)
          .Shape.ImageData.SetImage(Graphic.Image)
          .Shape.ImageData.SourceFullName = String.Empty
          .Shape.AlternativeText = String.Empty
          ' With the aspect ratio unlocked, width and height can be set independently from the
          ' graphic's intended pixel size. For example, 96 pixels becomes 72 points.
          .Shape.AspectRatioLocked = False
          .Shape.Width = ConvertUtil.PixelToPoint(Graphic.IntendedWidth)
          .Shape.Height = ConvertUtil.PixelToPoint(Graphic.IntendedHeight)
        End With
      End If

    End Sub

    ''' <summary>
    ''' With a replacement, a run receives escaped text through SetContainerContent, while a
    ''' hyperlink field or picture is replaced by a new unformatted Run inserted before it. Without
    ''' one, the node is removed. A chart reference falls through every branch, and
    ''' DeleteContainerChart handles charts instead.
    ''' </summary>
    Friend Sub DeleteContainer(pReference As DocumentContentContainerReference, pHasReplacement As Boolean, pReplacementText As String)

      If pReference.GetType() Is GetType(DocumentRunReference) Then
        If pHasReplacement Then
          SetContainerContent(pReference, pReplacementText)
        Else
          pReference.CastAs(Of DocumentRunReference)().Run.Remove()
        End If

      ElseIf pReference.GetType() Is GetType(DocumentHyperlinkFieldReference) Then
        With pReference.CastAs(Of DocumentHyperlinkFieldReference)()
          If pHasReplacement Then
            ' The replacement run is inserted before FieldStart, and the whole field, from start
            ' to end, is then removed.
            .Field.Start.ParentNode.InsertBefore(New Run(Document, pReplacementText), .Field.Start)
          End If
          .Field.Remove()
        End With

      ElseIf pReference.GetType() Is GetType(DocumentPictureReference) Then
        With pReference.CastAs(Of DocumentPictureReference)()
          If pHasReplacement Then
            .Shape.ParentNode.InsertBefore(New Run(Document, pReplacementText), .Shape)
          End If
          .Shape.Remove()
        End With
      End If

      InvalidateNodeCache()
    End Sub

    Friend Sub DeleteContainerParentTable(pReference As DocumentRunReference, pHasReplacement As Boolean, pReplacementText As String)
      Dim Table As Table = Nothing


      '
      ' Remove the table that contains the reference
      '
      Table = CType(pReference.Run.GetAncestor(NodeType.Table), Table)
      If Table IsNot Nothing Then

        '
        ' Add replacement if any
        '
        If pHasReplacement Then
          ' The replacement run goes into the table's parent, just before the table.
          Table.ParentNode.InsertBefore(New Run(Document, pReplacementText), Table)
        End If
        '
        ' Remove the reference and the table the reference was placed in
        '
        Table.Remove()

        '
        ' Invalidate the node cache
        '
        InvalidateNodeCache()

      End If

    End Sub

    Friend Sub DeleteContainerChart(pReference As DocumentChartReference, pHasReplacement As Boolean, pReplacementText As String)
      '
      ' Add replacement if any, then remove the chart
      '
      If pHasReplacement Then
        ' The replacement run is placed just before the chart shape, in the same parent, and the
        ' shape is then removed.
        pReference.Shape.ParentNode.InsertBefore(New Run(Document, pReplacementText), pReference.Shape)
      End If
      pReference.Shape.Remove()

      InvalidateNodeCache()
    End Sub

#End Region


#Region "Setting content content"

    ''' <summary>
    ''' Column 0 of the table supplies the categories, and each later column becomes one series
    ''' named after its first-row cell. Series formatting is copied from the template's series by
    ''' position. A header-only table leaves the chart alone, and an empty table clears its series.
    ''' </summary>
    Private Sub SetContainerContentToTable(pReference As DocumentChartReference, pTable As QuabeTor.Server.Data.DataTable)

#Region "Variable declarations"

      Dim Series As Aspose.Words.Drawing.Charts.ChartSeries = Nothing
      Dim OriginalSeries As New List(Of Aspose.Words.Drawing.Charts.ChartSeries)()
      Dim OriginalSeriesIndex As Integer = Integer.MinValue
      Dim Values As New List(Of Double)()
      Dim SortAxis As Aspose.Words.Drawing.Charts.ChartAxis = Nothing
      Dim SortAxisType As Aspose.Words.Drawing.Charts.AxisCategoryType = Aspose.Words.Drawing.Charts.AxisCategoryType.Automatic
      Dim Dates As DateTime() = Nothing
      Dim Numbers As Double() = Nothing
      Dim Texts As String() = Nothing
      Dim CategoryDataType As MicrosoftWordDocumentChartCategoryDataType = MicrosoftWordDocumentChartCategoryDataType.DateTime
      Dim HasDate As Boolean = False
      Dim HasText As Boolean = False

#End Region

      If pTable.IsTableHeaderOnly() Then
        Exit Sub

      ElseIf pTable.IsEmpty() Then
        pReference.Chart.Series.Clear()
        Exit Sub
      Else

        '
        ' Check conditions that must be met for charts
        '
        For Each Row As QuabeTor.Server.Data.DataTableRow In pTable.Rows
          For Each Cell As QuabeTor.Server.Data.DataTableCell In Row.Cells
            If Cell.ValueType <> QuabeTor.Server.Data.DataTableCellValueType.Raw Then
              Throw New Exception("Only raw values may be used as chart data.")
            End If
          Next
        Next
        '
        ' Prepare table
        '
        pTable.ExportSettings.CastAs(Of QuabeTor.Server.Persistency.Entities.MicrosoftWordDataTableExportSettings)().MsoChartSettings.PrepareTable(pTable)
        '
        ' Obtain the category axis
        '
        If pReference.Chart.AxisX IsNot Nothing AndAlso pReference.Chart.AxisX.Type = Aspose.Words.Drawing.Charts.ChartAxisType.Category Then
          ' X, Y and Z are tested in that order, so if more than one is a category axis, the last
          ' one found decides the category type.
          SortAxis = pReference.Chart.AxisX
        End If
        If pReference.Chart.AxisY IsNot Nothing AndAlso pReference.Chart.AxisY.Type = Aspose.Words.Drawing.Charts.ChartAxisType.Category Then
          SortAxis = pReference.Chart.AxisY
        End If
        If pReference.Chart.AxisZ IsNot Nothing AndAlso pReference.Chart.AxisZ.Type = Aspose.Words.Drawing.Charts.ChartAxisType.Category Then
          SortAxis = pReference.Chart.AxisZ
        End If
        If SortAxis IsNot Nothing Then
          SortAxisType = SortAxis.CategoryType
        End If

        '
        ' At least one chart series must pre-exist for the series settings to be set
        '
        If pReference.Chart.Series.Count = 0 Then
          ' At least one template series is needed as the source of series formatting.
          Throw New Exception("Data tables can only be written to charts if there is at least one series pre-existing in the chart of the template.")
        End If
        '
        ' Preserve any pre-existing series before they are all deleted from the chart
        '
        For Each ExistingSeries As Aspose.Words.Drawing.Charts.ChartSeries In pReference.Chart.Series
          ' Formatting is read from these series objects after Series.Clear, so they are collected
          ' before the clear.
          OriginalSeries.Add(ExistingSeries)
        Next
        '
        ' Remove all pre-existing series
        '
        pReference.Chart.Series.Clear()

        '
        ' Get category column data type
        '
        For RowIndex As Integer = pTable.GetFirstRowIndex(QuabeTor.Server.Data.DataTableArea.Body) To pTable.Rows.Count - 1
          ' Only the first cell of each body row is inspected, and Nothing values are ignored. For
          ' example, 1, 2 and "x" give Text; 1 and a DateTime give DateTime; only numbers or empty
          ' cells give Number.
          With pTable.Rows(RowIndex).Cells.First()
            If .Value IsNot Nothing AndAlso Not TypeSupporter.IsOfNumericType(.Value) Then
              If TypeOf .Value Is DateTime Then
                HasDate = True
              Else
                HasText = True
              End If
            End If
          End With
        Next

        If HasText Then
          CategoryDataType = MicrosoftWordDocumentChartCategoryDataType.Text
        ElseIf HasDate Then
          CategoryDataType = MicrosoftWordDocumentChartCategoryDataType.DateTime
        Else
          CategoryDataType = MicrosoftWordDocumentChartCategoryDataType.Number
        End If
        ' A time-based category axis forces date categories even when text values were found.
        If SortAxisType = Aspose.Words.Drawing.Charts.AxisCategoryType.Time Then
          CategoryDataType = MicrosoftWordDocumentChartCategoryDataType.DateTime
        End If

        Select Case CategoryDataType
          Case MicrosoftWordDocumentChartCategoryDataType.Text
            Texts = pTable.GetColumnValues(GetType(String), 0, System.Globalization.CultureInfo.InvariantCulture).Select(Function(pValue) pValue.ToString()).ToArray()
          Case MicrosoftWordDocumentChartCategoryDataType.Number
            Numbers = pTable.GetColumnValues(GetType(Double), 0, System.Globalization.CultureInfo.InvariantCulture).Select(Function(pValue) CDbl(DataSupporter.ConvertTo(CDbl(pValue), GetType(Double)))).ToArray()
          Case MicrosoftWordDocumentChartCategoryDataType.DateTime
            Dates = pTable.GetColumnValues(GetType(DateTime), 0, System.Globalization.CultureInfo.InvariantCulture).Select(Function(pValue) CDate(pValue)).ToArray()
        End Select

        '
        ' Insert series data
        '
        For ColumnIndex As Integer = 1 To pTable.Columns.Count - 1
          '
          ' Set the original series index to be used. If there are more columns than there are series, 
          ' then use the last series definition over and over again for the extra series in the table.
          '
          If ColumnIndex > OriginalSeries.Count - 1 Then
            ' Extra columns reuse the last template series. With 2 template series and data
            ' columns 1–3, column 1 uses series 0, and columns 2 and 3 use series 1.
            OriginalSeriesIndex = OriginalSeries.Count - 1
          Else
            OriginalSeriesIndex = ColumnIndex - 1
          End If

          '
          ' Get values for this series (values collected in 'Values'), 
          ' validate collected values, create the series 'Series', set data
          '
          Values.Clear()
          For RowIndex As Integer = pTable.GetFirstRowIndex(QuabeTor.Server.Data.DataTableArea.Body) To pTable.Rows.Count - 1
            With pTable.Rows(RowIndex).Cells(ColumnIndex)
              If .Value Is Nothing Then
                ' A missing value is plotted as 0. A non-numeric value throws, and by then earlier
                ' series have already been added to the cleared chart.
                Values.Add(0)
              Else
                If Not TypeSupporter.IsOfNumericType(.Value) Then
                  Throw New Exception("Only numeric values may be used as series data of a chart.")
                Else
                  Values.Add(System.Convert.ToDouble(.Value))
                End If
              End If
            End With
          Next

          Select Case CategoryDataType
            Case MicrosoftWordDocumentChartCategoryDataType.Text
              ' The series name is the display value of the first table row's cell in this column.
              ' The categories come from whichever array matches the chosen category type.
              Series = pReference.Chart.Series.Add(pTable.Rows.First().Cells(ColumnIndex).GetDisplayValue(), Texts, Values.ToArray())
            Case MicrosoftWordDocumentChartCategoryDataType.Number
              Series = pReference.Chart.Series.Add(pTable.Rows.First().Cells(ColumnIndex).GetDisplayValue(), Numbers, Values.ToArray())
            Case MicrosoftWordDocumentChartCategoryDataType.DateTime
              Series = pReference.Chart.Series.Add(pTable.Rows.First().Cells(ColumnIndex).GetDisplayValue(), Dates, Values.ToArray())
          End Select
          '
          ' Duplicate properties
          '
          With OriginalSeries(OriginalSeriesIndex)
            Series.Bubble3D = .Bubble3D
            Series.Explosion = .Explosion
            Series.InvertIfNegative = .InvertIfNegative
            Series.Marker.Size = .Marker.Size
            Series.Marker.Symbol = .Marker.Symbol
            Series.Smooth = .Smooth
            Series.Format.Stroke.BackColor = .Format.Stroke.BackColor
            Series.Format.Stroke.Color = .Format.Stroke.Color
            Series.Format.Stroke.Color2 = .Format.Stroke.Color2
            Series.Format.Stroke.DashStyle = .Format.Stroke.DashStyle
            Series.Format.Stroke.EndArrowLength = .Format.Stroke.EndArrowLength
            Series.Format.Stroke.EndArrowType = .Format.Stroke.EndArrowType
            Series.Format.Stroke.EndArrowWidth = .Format.Stroke.EndArrowWidth
            Series.Format.Stroke.EndCap = .Format.Stroke.EndCap
            Series.Format.Stroke.ForeColor = .Format.Stroke.ForeColor
            Series.Format.Stroke.JoinStyle = .Format.Stroke.JoinStyle
            Series.Format.Stroke.LineStyle = .Format.Stroke.LineStyle
            Series.Format.Stroke.On = .Format.Stroke.On
            Series.Format.Stroke.Opacity = .Format.Stroke.Opacity
            Series.Format.Stroke.StartArrowLength = .Format.Stroke.StartArrowLength
            Series.Format.Stroke.StartArrowType = .Format.Stroke.StartArrowType
            Series.Format.Stroke.StartArrowWidth = .Format.Stroke.StartArrowWidth
            Series.Format.Stroke.Transparency = .Format.Stroke.Transparency
            Series.Format.Stroke.Visible = .Format.Stroke.Visible
            Series.Format.Stroke.Weight = .Format.Stroke.Weight
            Series.Format.Fill.BackColor = .Format.Fill.BackColor
            Series.Format.Fill.ForeColor = .Format.Fill.ForeColor
            Series.Format.Fill.Opacity = .Format.Fill.Opacity
            If .Format.Fill.Pattern <> -1 Then
              Series.Format.Fill.Patterned(.Format.Fill.Pattern)
            End If
            If .Format.Fill.PresetTexture <> -1 Then
              Series.Format.Fill.PresetTextured(.Format.Fill.PresetTexture)
            End If
            If .Format.Fill.ImageBytes IsNot Nothing Then
              Series.Format.Fill.SetImage(.Format.Fill.ImageBytes)
            End If
            Series.Format.Fill.Visible = .Format.Fill.Visible
            Series.DataLabels.ShowBubbleSize = .DataLabels.ShowBubbleSize
            Series.DataLabels.ShowCategoryName = .DataLabels.ShowCategoryName
            Series.DataLabels.ShowDataLabelsRange = .DataLabels.ShowDataLabelsRange
            Series.DataLabels.ShowLeaderLines = .DataLabels.ShowLeaderLines
            Series.DataLabels.ShowLegendKey = .DataLabels.ShowLegendKey
            Series.DataLabels.ShowPercentage = .DataLabels.ShowPercentage
            Series.DataLabels.ShowSeriesName = .DataLabels.ShowSeriesName
            Series.DataLabels.ShowValue = .DataLabels.ShowValue
            Series.DataLabels.NumberFormat.IsLinkedToSource = .DataLabels.NumberFormat.IsLinkedToSource
            Series.DataLabels.NumberFormat.FormatCode = .DataLabels.NumberFormat.FormatCode
            Series.DataLabels.Format.Fill.BackColor = .DataLabels.Format.Fill.BackColor
            Series.DataLabels.Format.Fill.Color = .DataLabels.Format.Fill.Color
            Series.DataLabels.Format.Fill.ForeColor = .DataLabels.Format.Fill.ForeColor
            Series.DataLabels.Format.Fill.GradientAngle = .DataLabels.Format.Fill.GradientAngle
            Series.DataLabels.Format.Fill.Opacity = .DataLabels.Format.Fill.Opacity
            Series.DataLabels.Format.Fill.Transparency = .DataLabels.Format.Fill.Transparency
            Series.DataLabels.Format.Fill.Visible = .DataLabels.Format.Fill.Visible
            Series.DataLabels.Position = .DataLabels.Position
            Series.DataLabels.Rotation = .DataLabels.Rotation
            Series.DataLabels.Orientation = .DataLabels.Orientation
            Series.HasDataLabels = .HasDataLabels
            ' The template series' individual data labels are appended to the new series.
            For Each DataLabel As Aspose.Words.Drawing.Charts.ChartDataLabel In .DataLabels
              Series.DataLabels.Append(DataLabel)
            Next
          End With
        Next
        '
        ' Set template chart settings
        '
        ApplyChartSettings(pReference.Chart, pTable.ExportSettings.CastAs(Of QuabeTor.Server.Persistency.Entities.MicrosoftWordDataTableExportSettings)().MsoChartSettings)

        '
        ' Invalidate the node cache
        '
        InvalidateNodeCache()

      End If


    End Sub

    ''' <summary>
    ''' Writes a data table at a run reference, either into a new table built there or into the
    ''' existing table around the reference. StartIndex is the row of the Word table that
    ''' corresponds to data row 0 (0 for a new table). Content is written first, then styles, then
    ''' HTML cells, widths, heights and merges.
    ''' </summary>
    Private Sub SetContainerContentToTable(pReference As DocumentRunReference, pTable As QuabeTor.Server.Data.DataTable)

#Region "Variable declarations"

      Dim Table As Table = Nothing
      Dim Cell As QuabeTor.Server.Data.DataTableCell = Nothing
      Dim LastRow As Row = Nothing
      Dim NewRow As Row = Nothing
      Dim PivotCell As Cell = Nothing
      Dim Paragraph As Paragraph = Nothing
      Dim MicrosoftWordExportSettings As QuabeTor.Server.Persistency.Entities.MicrosoftWordDataTableExportSettings = pTable.ExportSettings.CastAs(Of QuabeTor.Server.Persistency.Entities.MicrosoftWordDataTableExportSettings)()
      Dim StartIndex As Integer = Integer.MinValue
      Dim InsertIndex As Integer = Integer.MinValue
      Dim LastIndex As Integer = Integer.MinValue
      Dim TableColumnPtWidth As New Dictionary(Of Integer, Double)

#End Region

      '
      ' Reset content of the reference
      '
      pReference.Run.Text = String.Empty
      '
      ' Interpret cell content as HTML
      '
      If MicrosoftWordExportSettings.InterpretTextAsHtml Then
        ' Raw string cells are switched to Html on the caller's table. They are then skipped by
        ' the plain write pass and filled in the HTML pass instead.
        For Each Row As QuabeTor.Server.Data.DataTableRow In pTable.Rows
          For Each RowCell As QuabeTor.Server.Data.DataTableCell In Row.Cells
            If RowCell.Value IsNot Nothing AndAlso (RowCell.ValueType = QuabeTor.Server.Data.DataTableCellValueType.Raw) AndAlso TypeOf RowCell.Value Is String Then
              RowCell.ValueType = QuabeTor.Server.Data.DataTableCellValueType.Html
            End If
          Next
        Next
      End If
      '
      ' Prepare an existing table in the word document
      '
      If MicrosoftWordExportSettings.InsertionMode = MicrosoftWordDocumentDataTableInsertionMode.WriteIntoExistingTable Then

        '
        ' Find start index of the first row to be replaced
        '
        DocumentBuilder.MoveTo(pReference.Run)
        ' The reference has to sit inside a table cell. Its row becomes the first row written.
        PivotCell = CType(pReference.Run.GetAncestor(NodeType.Cell), Cell)
        If PivotCell Is Nothing Then
          Throw New Exception("When 'Write Into Existing Table' is used, the reference to the report element is required to be in a table cell.")
        End If
        LastRow = CType(PivotCell.GetAncestor(NodeType.Row), Row)
        Table = CType(LastRow.GetAncestor(NodeType.Table), Table)
        ' For example, a reference in the third row of its table gives StartIndex 2.
        StartIndex = Table.Rows.IndexOf(LastRow)

        ' 
        ' Check and prepare the rows according to the insertion mode
        '
        Select Case MicrosoftWordExportSettings.ExistingTableInsertionMode

          Case MicrosoftWordDocumentDataTableExistingTableInsertionMode.Overwrite

            '
            ' When 'Overwrite' is being used the numbers of rows must be checked so there is 
            ' a sufficient number of rows to hold the table to be written.
            '
            If StartIndex + pTable.Rows.Count > Table.Rows.Count Then
              ' For example, StartIndex 2 and 4 data rows need at least 6 rows: a 5-row table
              ' throws and a 6-row table is accepted.
              Throw New Exception("When 'Overwrite' is being used to write a table into an existing table, the number of rows must be sufficient to hold the table to be written.")
            End If

            '
            ' Further check needs to be applied to ensure the number of cells is equal
            '
            For Index As Integer = 0 To pTable.Rows.Count - 1
              ' Every target row must have exactly as many cells as its data row. Merged cells in
              ' the template count as they appear in the Word row.
              If Table.Rows(Index + StartIndex).Cells.Count <> pTable.Rows(Index).Cells.Count Then
                Throw New Exception("The number of columns of the table to write to needs to be exactly the same as the number of columns in the exported table.")
              End If
            Next

          Case MicrosoftWordDocumentDataTableExistingTableInsertionMode.InsertRows

            '
            ' The number of rows must be at least two for this to be performed, the first row is the row 
            ' that contains the reference and is used as template for each header row and the second
            ' row below is the template row used for each body row.
            '
            If Table.Rows.Count < StartIndex + 2 Then
              Throw New Exception("When 'Insert Rows' is used, the table in the template requires two rows; " +
                                  "one row that contains the references to the report element and is used as template row for every header row " +
                                  "and one row directly below that is used as template row for every body row.")
            End If

            '
            ' The number of cells of both template rows must equal the number of cells of the first row to be inserted.
            '
            If Not pTable.IsEmpty() Then
              ' Both template rows are compared with the cell count of the first data row, whether
              ' that row is a header or a body row.
              For CheckIndex As Integer = 0 To 1
                If Table.Rows(StartIndex + CheckIndex).Cells.Count <> pTable.Rows.First().Cells.Count Then
                  Throw New Exception("Each row in the template is required to have the exact number of columns of the exported table.")
                End If
              Next
            End If

            '
            ' Set the indexes of the header and body template rows
            '
            InsertIndex = StartIndex
            ' InsertIndex is the header template row, and LastIndex is the body template row
            ' directly below it.
            LastIndex = StartIndex + 1
            '
            ' Remove the template rows that are not needed
            '
            If pTable.HasHeaderRows() AndAlso Not pTable.HasBodyRows() Then
              ' With headers only, the body template is removed, and the header template stays at
              ' StartIndex.
              Table.Rows(StartIndex + 1).Remove()
              InsertIndex = StartIndex
            End If
            If Not pTable.HasHeaderRows() AndAlso pTable.HasBodyRows() Then
              ' With body rows only, the header template is removed, and the body template moves
              ' up to StartIndex.
              Table.Rows(StartIndex).Remove()
              LastIndex = StartIndex
            End If
            If Not pTable.HasHeaderRows() AndAlso Not pTable.HasBodyRows() Then
              ' With neither headers nor body rows, both templates go. The second Remove hits the
              ' body template, which has moved up into StartIndex.
              Table.Rows(StartIndex).Remove()
              Table.Rows(StartIndex).Remove()
            End If

            '
            ' Clone the header template row as many times as necessary
            '
            For y As Integer = 1 To pTable.GetHeaderRowCount() - 1
              ' Each header clone goes directly after the template, pushing the body template down
              ' one row, hence LastIndex += 1. For example, 3 header and 2 body rows at StartIndex
              ' 1 give header rows 1–3 and body rows 4–5.
              NewRow = CType(Table.Rows(InsertIndex).Clone(True), Row)
              ' Clones carry the template row's node ids, which are cleared so that lookups by id
              ' do not hit the copies.
              ClearCustomNodeIds(NewRow)
              Table.Rows.Insert(InsertIndex + 1, NewRow)
              LastIndex += 1
            Next

            '
            ' Clone the body template row as many times as necessary
            '
            For y As Integer = 1 To pTable.GetBodyRowCount() - 1
              NewRow = CType(Table.Rows(LastIndex).Clone(True), Row)
              ClearCustomNodeIds(NewRow)
              Table.Rows.Insert(LastIndex + 1, NewRow)
            Next

        End Select

      End If

      If MicrosoftWordExportSettings.InsertionMode = MicrosoftWordDocumentDataTableInsertionMode.CreateNewTable Then

        '
        ' Create a new table in the document with the document builder
        '
        With DocumentBuilder
          '
          ' Navigate the document to the reference
          '
          .MoveTo(pReference.Run)
          '
          ' Build the table
          '
          StartIndex = 0
          If Not pTable.IsEmpty() Then
            ' One builder cell is inserted per data cell, and each row is closed with EndRow.
            ' Table.LastRow is then the row just finished, whose page-break setting follows
            ' KeepRowsOnSamePage. An empty data table only removes the reference run.
            Table = .StartTable()
            For Each Row As QuabeTor.Server.Data.DataTableRow In pTable.Rows
              For Each RowCell As QuabeTor.Server.Data.DataTableCell In Row.Cells
                .InsertCell()
              Next
              .EndRow()
              Table.LastRow.RowFormat.AllowBreakAcrossPages = Not MicrosoftWordExportSettings.KeepRowsOnSamePage
            Next
            .EndTable()
          Else
            pReference.Run.Remove()
            Exit Sub
          End If
        End With
      End If

      '
      ' For each cell in the table
      '
      For RowIndex As Integer = 0 To pTable.Rows.Count - 1
        With pTable.Rows(RowIndex)
          For CellIndex As Integer = 0 To .Cells.Count - 1
            Cell = .Cells(CellIndex)
            '
            ' Navigate the document builder to the cell's first paragraph
            '
            PivotCell = Table.Rows(StartIndex + RowIndex).Cells(CellIndex)
            DocumentBuilder.MoveTo(PivotCell.FirstParagraph)
            '
            ' In every cell, set single line spacing and no space before or after the paragraphs.
            '
            For Each ContentParagraph As Paragraph In PivotCell.Paragraphs
              ' Every paragraph already in the cell gets this spacing, including template text in
              ' an existing table.
              ContentParagraph.ParagraphFormat.LineSpacing = 12
              ContentParagraph.ParagraphFormat.LineSpacingRule = Aspose.Words.LineSpacingRule.Multiple
              ContentParagraph.ParagraphFormat.SpaceAfter = 0
              ContentParagraph.ParagraphFormat.SpaceBefore = 0
            Next
            '
            ' Value handling
            '
            If Cell.ValueType = QuabeTor.Server.Data.DataTableCellValueType.Raw Then
              '
              ' Write
              '
              DocumentBuilder.Write(GetSafeText(Cell.GetDisplayValue()))

            ElseIf Cell.ValueType = QuabeTor.Server.Data.DataTableCellValueType.Hyperlink Then
              '
              ' Insert hyperlink
              '
              DocumentBuilder.InsertHyperlink(Cell.Value.ToString(), Cell.HyperlinkUrl, False)

            ElseIf Cell.ValueType = QuabeTor.Server.Data.DataTableCellValueType.Image Then
              '
              ' Insert image
              '
              If Cell.Value IsNot Nothing Then
                ' A cell whose value is Nothing gets no image and stays empty.
                DocumentBuilder.InsertImage(CType(Cell.Value, System.Drawing.Image))
              End If
            End If

            '
            ' Indent the paragraphs of the cell according to the indent level; left indentation for left 
            ' aligned and justified content, right indentation for right aligned content.
            '
            If Cell.IndentLevel > 0 Then
              For Each ContentParagraph As Paragraph In PivotCell.Paragraphs
                If Not Cell.Style.HorizontalContentAlignment.IsApplicable() OrElse
                 Cell.Style.HorizontalContentAlignment.Value = QuabeTor.Server.Data.HorizontalContentAlignment.Left OrElse
                 Cell.Style.HorizontalContentAlignment.Value = QuabeTor.Server.Data.HorizontalContentAlignment.Justified Then
                  ' Each indent level adds 20 points. For example, level 2 gives a 40-point
                  ' indent. Left or justified alignment, or no alignment set, indents from the
                  ' left; right alignment indents from the right; centred content is not indented.
                  ContentParagraph.ParagraphFormat.LeftIndent = 20 * Cell.IndentLevel
                End If
                If Cell.Style.HorizontalContentAlignment.IsApplicable() AndAlso
                 Cell.Style.HorizontalContentAlignment.Value = QuabeTor.Server.Data.HorizontalContentAlignment.Right Then
                  ContentParagraph.ParagraphFormat.RightIndent = 20 * Cell.IndentLevel
                End If
              Next
            End If
          Next
        End With
      Next

      '
      ' Repeat the header rows on each page if indicated
      '
      If MicrosoftWordExportSettings.RepeatHeaderRowsOnPageBreak Then
        ' Rows are marked from the top of the Word table, which includes any rows above StartIndex
        ' in an existing table. For example, StartIndex 2 with one header row marks rows 0–2.
        For Index As Integer = 0 To StartIndex + pTable.GetHeaderRowCount() - 1
          Table.Rows(Index).RowFormat.HeadingFormat = True
        Next
      End If

      '
      ' Set styling for each row and cell
      '
      For RowIndex As Integer = 0 To pTable.Rows.Count - 1
        For CellIndex As Integer = 0 To pTable.Rows(RowIndex).Cells.Count - 1
          ' Styles are applied after the plain and hyperlink content is written, so the run font
          ' settings reach those runs. HTML cells are filled later, so their runs are not touched
          ' by this pass.
          SetStyle(Table.Rows(StartIndex + RowIndex).Cells(CellIndex), pTable.Rows(RowIndex).Cells(CellIndex).Style)
        Next
      Next

      '
      ' Align a new table according to the alignment of the paragraph of the reference
      '
      If Not MicrosoftWordExportSettings.InsertionMode = MicrosoftWordDocumentDataTableInsertionMode.WriteIntoExistingTable Then

        ' New tables take the horizontal alignment of the placeholder's paragraph. Justified
        ' counts as left.
        Select Case pReference.Run.ParentParagraph.ParagraphFormat.Alignment

          Case ParagraphAlignment.Left, ParagraphAlignment.Justify
            Table.Alignment = TableAlignment.Left

          Case ParagraphAlignment.Center
            Table.Alignment = TableAlignment.Center

          Case ParagraphAlignment.Right
            Table.Alignment = TableAlignment.Right

        End Select

      End If

      '
      ' Insert the HTML content of the cells
      '
      For RowIndex As Integer = 0 To pTable.Rows.Count - 1
        With pTable.Rows(RowIndex)
          For CellIndex As Integer = 0 To .Cells.Count - 1
            Cell = .Cells(CellIndex)

            If Cell.ValueType = QuabeTor.Server.Data.DataTableCellValueType.Html Then

              '
              ' Navigate the document builder to the cell's first paragraph.
              '
              PivotCell = Table.Rows(StartIndex + RowIndex).Cells(CellIndex)
              DocumentBuilder.MoveTo(PivotCell.FirstParagraph)
              ' Passing True makes the inserted HTML take the builder's formatting at the cell's
              ' first paragraph.
              DocumentBuilder.InsertHtml(If(Cell.Value Is Nothing, String.Empty, Cell.Value.ToString()), True)

            End If
          Next
        End With
      Next

      '
      ' Set the column widths according to the width type of the columns
      '
      If Not pTable.Columns.First().WidthType = QuabeTor.Server.Data.DataTableColumnWidthType.DoNotSet Then
        ' The first column's width type decides how widths are set for every column.
        Select Case pTable.Columns.First().WidthType

          Case QuabeTor.Server.Data.DataTableColumnWidthType.Automatic
            '
            ' Fit the columns to their contents
            '
            Table.AutoFit(AutoFitBehavior.AutoFitToContents)

            Dim CurrentColumnWidthRow As Row = Table.FirstRow

            '
            ' Store the width of each column
            '
            For ColumnIndex As Integer = 0 To pTable.Columns.Count - 1
              ' After fitting to content, each column's width is read from the first row's cells.
              TableColumnPtWidth.Add(ColumnIndex, CurrentColumnWidthRow.Cells(ColumnIndex).CellFormat.Width)
            Next

            CurrentColumnWidthRow = Nothing


          Case QuabeTor.Server.Data.DataTableColumnWidthType.PixelsFromExpression
            '
            ' Set the cell widths in pixels
            '
            Table.PreferredWidth = PreferredWidth.Auto
            For Each TableRow As Row In Table.Rows
              For ColumnIndex As Integer = 0 To TableRow.Cells.Count - 1
                ' Widths are set on every row's cells, converted from pixels to points: 120 pixels
                ' becomes 90 points.
                TableRow.Cells(ColumnIndex).CellFormat.Width = ConvertUtil.PixelToPoint(pTable.Columns(ColumnIndex).EvaluateWidthExpression())
              Next
            Next

          Case QuabeTor.Server.Data.DataTableColumnWidthType.PercentageFromExpression
            '
            ' Set the cell widths in percent
            '
            For Each TableRow As Row In Table.Rows
              For ColumnIndex As Integer = 0 To TableRow.Cells.Count - 1
                ' Each column's expression gives a percentage of the table width, set as the
                ' preferred width on every row's cells.
                TableRow.Cells(ColumnIndex).CellFormat.PreferredWidth = PreferredWidth.FromPercent(pTable.Columns(ColumnIndex).EvaluateWidthExpression())
              Next
            Next

        End Select

      End If

      '
      ' Set the row heights according to the height type of the rows
      '
      For RowIndex As Integer = 0 To pTable.Rows.Count - 1
        With pTable.Rows(RowIndex)
          Select Case .HeightType

            Case QuabeTor.Server.Data.DataTableRowHeightType.Automatic
              Table.Rows(StartIndex + RowIndex).RowFormat.HeightRule = HeightRule.Auto

            Case QuabeTor.Server.Data.DataTableRowHeightType.PixelsFromExpression
              Table.Rows(StartIndex + RowIndex).RowFormat.HeightRule = HeightRule.Exactly
              ' An exact height fixes the row at the evaluated pixel height converted to points.
              ' Content that does not fit is clipped rather than growing the row.
              Table.Rows(StartIndex + RowIndex).RowFormat.Height = ConvertUtil.PixelToPoint(.EvaluateHeightExpression())

          End Select
        End With
      Next

      '
      ' Fit the table to the available width
      '
      If MicrosoftWordExportSettings.FitToAvailableWidth Then
        ' Runs after the column widths were set, then stretches the table's preferred width to
        ' 100% of the available width.
        Table.AutoFit(AutoFitBehavior.AutoFitToWindow)
        Table.PreferredWidth = PreferredWidth.FromPercent(100)
      End If

      '
      ' Merge cells
      '
      For RowIndex As Integer = 0 To pTable.Rows.Count - 1
        For ColumnIndex As Integer = 0 To pTable.Rows(RowIndex).Cells.Count - 1
          Cell = pTable.Rows(RowIndex).Cells(ColumnIndex)

          If Cell.MergeHorizontally Then
            ' Merging starts at the data cell's position. Only the first cell keeps its content,
            ' and it takes the merged-content alignment.
            MergeCellsHorizontally(Table, StartIndex + RowIndex, ColumnIndex, Cell.MergedCellCount)
            With Table.Rows(StartIndex + RowIndex).Cells(ColumnIndex)
              For Each ContentParagraph As Paragraph In .Paragraphs
                ContentParagraph.ParagraphFormat.Alignment = ConvertToParagraphAlignment(Cell.HorizontallyMergedCellsContentAlignment)
              Next
            End With
          End If

          If Cell.MergeVertically Then
            MergeCellsVertically(Table, StartIndex + RowIndex, ColumnIndex, Cell.MergedCellCount)
            Table.Rows(StartIndex + RowIndex).Cells(ColumnIndex).CellFormat.VerticalAlignment = ConvertToCellVerticalAlignment(Cell.VerticallyMergedCellsContentAlignment)
          End If
        Next
      Next
      '
      ' Remove the reference when a new table has been created
      '
      If Not MicrosoftWordExportSettings.InsertionMode = MicrosoftWordDocumentDataTableInsertionMode.WriteIntoExistingTable Then

        ' 
        ' Remove the reference
        '
        Paragraph = pReference.Run.ParentParagraph
        ' Only a newly built table removes the placeholder run. In an existing table, the emptied
        ' run stays in its cell.
        pReference.Run.Remove()

        '
        ' Minimize the line spacing if an empty paragraph remains after the table has been inserted
        '
        If Paragraph.GetChildNodes(NodeType.Any, False).Count = 0 Then
          ' An empty paragraph left where the placeholder stood is shrunk to an exact 1-point
          ' line, so it adds almost no space under the table.
          With Paragraph.ParagraphFormat
            .LineSpacingRule = LineSpacingRule.Exactly
            .LineSpacing = 1
          End With
        End If

      End If

      '
      ' Invalidate the node cache
      '
      InvalidateNodeCache()

    End Sub

    ''' <summary>
    ''' Marks pMergedCellCount cells downward, starting at pRowIndex: the first gets First and the
    ''' rest get Previous and lose their content. A count of 3 covers rows r, r+1 and r+2. A count
    ''' of 1 sets First only, and 0 changes nothing.
    ''' </summary>
    Private Sub MergeCellsVertically(pTable As Table, pRowIndex As Integer, pColumnIndex As Integer, pMergedCellCount As Integer)
      Dim VerticalMerge As CellMerge = Aspose.Words.Tables.CellMerge.First

      For Count As Integer = 0 To pMergedCellCount - 1
        With pTable.Rows(pRowIndex + Count).Cells(pColumnIndex)
          .CellFormat.VerticalMerge = VerticalMerge
          If VerticalMerge <> Aspose.Words.Tables.CellMerge.First Then
            .RemoveAllChildren()
          End If
        End With
        VerticalMerge = Aspose.Words.Tables.CellMerge.Previous
      Next
    End Sub

    ''' <summary>
    ''' Same as the vertical merge but to the right along one row. For example, a count of 3 covers
    ''' cells c, c+1 and c+2.
    ''' </summary>
    Private Sub MergeCellsHorizontally(pTable As Table, pRowIndex As Integer, pColumnIndex As Integer, pMergedCellCount As Integer)

      Dim HorizontalMerge As CellMerge = Aspose.Words.Tables.CellMerge.First

      For Count As Integer = 0 To pMergedCellCount - 1
        With pTable.Rows.Item(pRowIndex).Cells.Item(pColumnIndex + Count)
          .CellFormat.HorizontalMerge = HorizontalMerge
          If HorizontalMerge <> Aspose.Words.Tables.CellMerge.First Then
            .RemoveAllChildren()
          End If
        End With
        HorizontalMerge = Aspose.Words.Tables.CellMerge.Previous
      Next
    End Sub

    ''' <summary>
    ''' A setting applies only when the style marks it applicable, so a partial style leaves the
    ''' rest of the template formatting alone. A Nothing style changes nothing.
    ''' </summary>
    Private Sub SetStyle(pCell As Cell, pStyle As Styling.EffectiveDataTableCellStyle)

#Region "Variable declarations"

      Dim BackgroundColor As System.Drawing.Color = System.Drawing.Color.Empty
      Dim BackgroundPattern As TexturePattern = TexturePattern.None

#End Region

      '
      ' Avoids empty style set on the cell
      '
      If pStyle Is Nothing Then
        Exit Sub
      End If

      '
      ' Font settings set in the runs
      '
      For Each Run As Run In pCell.GetChildNodes(NodeType.Run, True)
        If pStyle.FontName.IsApplicable() Then
          Run.Font.Name = pStyle.FontName.Value
        End If
        If pStyle.FontSize.IsApplicable() Then
          Run.Font.Size = pStyle.FontSize.Value
        End If
        If pStyle.FontBold.IsApplicable() Then
          Run.Font.Bold = pStyle.FontBold.Value
        End If
        If pStyle.FontItalic.IsApplicable() Then
          Run.Font.Italic = pStyle.FontItalic.Value
        End If
        If pStyle.FontUnderlined.IsApplicable() Then
          If pStyle.FontUnderlined.Value Then
            Run.Font.Underline = Underline.Single
          Else
            Run.Font.Underline = Underline.None
          End If
        End If
        If pStyle.TextColor.IsApplicable() Then
          Run.Font.Color = pStyle.TextColor.Value
        End If
      Next

      '
      ' Font settings set in the cell's paragraph object
      '
      For Each ContainerParagraph As Paragraph In pCell.Paragraphs
        ' The paragraph mark's font is set as well, so an empty cell's line height also follows
        ' the styled font size.
        With ContainerParagraph.ParagraphBreakFont
          If pStyle.FontName.IsApplicable() Then
            .Name = pStyle.FontName.Value
          End If
          If pStyle.FontSize.IsApplicable() Then
            .Size = pStyle.FontSize.Value
          End If
          If pStyle.FontBold.IsApplicable() Then
            .Bold = pStyle.FontBold.Value
          End If
          If pStyle.FontItalic.IsApplicable() Then
            .Italic = pStyle.FontItalic.Value
          End If
          If pStyle.FontUnderlined.IsApplicable() Then
            If pStyle.FontUnderlined.Value Then
              .Underline = Underline.Single
            Else
              .Underline = Underline.None
            End If
          End If
        End With
        With ContainerParagraph.ParagraphFormat
          If pStyle.HorizontalContentAlignment.IsApplicable() Then
            .Alignment = ConvertToParagraphAlignment(pStyle.HorizontalContentAlignment.Value)
          End If
          '
          ' Note! The indentation values are set when the content is written.
          '
        End With
      Next

      '
      ' Cell settings
      '
      With pCell.CellFormat

        If pStyle.WrapText.IsApplicable() Then
          .WrapText = pStyle.WrapText.Value
        End If
        If pStyle.VerticalContentAlignment.IsApplicable() Then
          .VerticalAlignment = ConvertToCellVerticalAlignment(pStyle.VerticalContentAlignment.Value)
        End If

        ' Shading changes only when both colour and pattern are applicable. An empty colour or the
        ' None pattern leaves the shading cleared.
        If pStyle.BackgroundColor.IsApplicable() AndAlso pStyle.BackgroundPattern.IsApplicable() Then
          '
          ' Cell shading settings
          '
          .Shading.ClearFormatting()
          BackgroundPattern = pStyle.BackgroundPattern.Value
          If BackgroundPattern <> TexturePattern.None Then
            If Not pStyle.BackgroundColor.Value.IsEmpty Then
              BackgroundColor = pStyle.BackgroundColor.Value
              .Shading.Texture = ConvertToTextureIndex(BackgroundPattern)
              Select Case .Shading.Texture

                ' A solid texture uses the colour for both pattern colours. Striped textures draw
                ' the colour over an empty background.
                Case TextureIndex.TextureSolid
                  .Shading.BackgroundPatternColor = BackgroundColor
                  .Shading.ForegroundPatternColor = BackgroundColor
                Case Else
                  .Shading.BackgroundPatternColor = System.Drawing.Color.Empty
                  .Shading.ForegroundPatternColor = BackgroundColor

              End Select
            End If
          End If

        End If

        ' The border with an empty colour or zero width is switched off afterwards, even when this
        ' style never set it.
        With .Borders.Item(BorderType.Top)
          If pStyle.TopBorderWidth.IsApplicable() Then
            .LineWidth = pStyle.TopBorderWidth.Value
          End If
          If pStyle.TopBorderColor.IsApplicable() Then
            .Color = pStyle.TopBorderColor.Value
          End If
          If pStyle.TopBorderLineType.IsApplicable() Then
            .LineStyle = ConvertToLineStyle(pStyle.TopBorderLineType.Value)
          End If
          '
          ' Remove the border line style when there is no color or width
          '
          If .Color.IsEmpty OrElse .LineWidth = 0 Then
            .LineStyle = Aspose.Words.LineStyle.None
          End If
        End With
        With .Borders.Item(BorderType.Bottom)
          If (pStyle.BottomBorderWidth.IsApplicable()) Then .LineWidth = pStyle.BottomBorderWidth.Value
          If (pStyle.BottomBorderColor.IsApplicable()) Then .Color = pStyle.BottomBorderColor.Value
          If (pStyle.BottomBorderLineType.IsApplicable()) Then .LineStyle = ConvertToLineStyle(pStyle.BottomBorderLineType.Value)
          '
          ' Remove the border line style when there is no color or width
          '
          If .Color.IsEmpty OrElse .LineWidth = 0 Then
            .LineStyle = Aspose.Words.LineStyle.None
          End If
        End With
        With .Borders.Item(BorderType.Left)
          If (pStyle.LeftBorderWidth.IsApplicable()) Then .LineWidth = pStyle.LeftBorderWidth.Value
          If (pStyle.LeftBorderColor.IsApplicable()) Then .Color = pStyle.LeftBorderColor.Value
          If (pStyle.LeftBorderLineType.IsApplicable()) Then .LineStyle = ConvertToLineStyle(pStyle.LeftBorderLineType.Value)
          '
          ' Remove the border line style when there is no color or width
          '
          If .Color.IsEmpty OrElse .LineWidth = 0 Then
            .LineStyle = Aspose.Words.LineStyle.None
          End If
        End With
        With .Borders.Item(BorderType.Right)
          If (pStyle.RightBorderWidth.IsApplicable()) Then .LineWidth = pStyle.RightBorderWidth.Value
          If (pStyle.RightBorderColor.IsApplicable()) Then .Color = pStyle.RightBorderColor.Value
          If (pStyle.RightBorderLineType.IsApplicable()) Then .LineStyle = ConvertToLineStyle(pStyle.RightBorderLineType.Value)
          '
          ' Remove the border line style when there is no color or width
          '
          If .Color.IsEmpty OrElse .LineWidth = 0 Then
            .LineStyle = Aspose.Words.LineStyle.None
          End If
        End With

        ' Paddings are given in pixels and converted to points, so 8 pixels becomes 6 points.
        If pStyle.TopPadding.IsApplicable() Then
          .TopPadding = ConvertUtil.PixelToPoint(pStyle.TopPadding.Value)
        End If
        If pStyle.BottomPadding.IsApplicable() Then
          .BottomPadding = ConvertUtil.PixelToPoint(pStyle.BottomPadding.Value)
        End If
        If pStyle.LeftPadding.IsApplicable() Then
          .LeftPadding = ConvertUtil.PixelToPoint(pStyle.LeftPadding.Value)
        End If
        If pStyle.RightPadding.IsApplicable() Then
          .RightPadding = ConvertUtil.PixelToPoint(pStyle.RightPadding.Value)
        End If

      End With

    End Sub

#End Region


#Region "Enumerations"

    Private Enum MicrosoftWordDocumentChartCategoryDataType As Byte
      Text = 0
      Number = 1
      DateTime = 2
    End Enum

    Friend Enum MicrosoftWordDocumentDataTableExistingTableInsertionMode As Byte
      Overwrite = 0
      InsertRows = 1
    End Enum

    ''' <summary>
    ''' Only CreateNewTable and WriteIntoExistingTable are tested in SetContainerContentToTable;
    ''' FillMsoChart matches neither branch.
    ''' </summary>
    Friend Enum MicrosoftWordDocumentDataTableInsertionMode As Byte
      CreateNewTable = 0
      WriteIntoExistingTable = 1
      FillMsoChart = 2
    End Enum

#End Region


#Region "Resource management"

    Protected Sub Dispose()
      Close()
    End Sub

    ''' <summary>
    ''' The explicit interface implementation forwards to Dispose, so Using blocks such as the one
    ''' in Append end up calling Close.
    ''' </summary>
    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
      Dispose()
    End Sub

#End Region

  End Class

End Namespace
