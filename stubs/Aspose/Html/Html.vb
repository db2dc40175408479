' Stand-in for the paid HTML library (namespace Aspose.Html and its IO, Saving, Converters, Drawing and
' Rendering namespaces) that the server calls: only the called members. SVG is drawn with the Svg
' package; HTML pages are drawn by the plain layout in Common/Layout.vb.
Imports System.Drawing
Imports System.IO

Namespace Aspose.Html

  Public Class License
    Public Sub SetLicense(pStream As Stream)
      Aspose.Internal.LicenseCheck.Apply(pStream)
    End Sub
  End Class

  Public Class HTMLDocument
    Implements IDisposable
    Friend ReadOnly Content As String
    Friend ReadOnly BaseUri As String
    Public Sub New(pContent As String, pBaseUri As String)
      Me.Content = If(pContent, String.Empty)
      Me.BaseUri = pBaseUri
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

End Namespace

Namespace Aspose.Html.IO

  Public Interface ICreateStreamProvider
    Function GetStream(pName As String, pExtension As String) As Stream
    Function GetStream(pName As String, pExtension As String, pPage As Integer) As Stream
    Sub ReleaseStream(pStream As Stream)
  End Interface

End Namespace

Namespace Aspose.Html.Saving

  Public Class ImageSaveOptions
    Public Property HorizontalResolution As Double = 96
    Public Property VerticalResolution As Double = 96
  End Class

End Namespace

Namespace Aspose.Html.Converters

  Public Class Converter

    ''' <summary>Draws an SVG file as a PNG image into a stream of the provider.</summary>
    Public Shared Sub ConvertSVG(pFilePath As String, pOptions As Aspose.Html.Saving.ImageSaveOptions, pProvider As Aspose.Html.IO.ICreateStreamProvider)
      Dim lDocument As Svg.SvgDocument = Svg.SvgDocument.Open(pFilePath)
      Dim lScale As Double = pOptions.HorizontalResolution / 96.0
      Dim lSize As SizeF = lDocument.GetDimensions
      Using lBitmap As Bitmap = lDocument.Draw(Math.Max(1, CInt(lSize.Width * lScale)), Math.Max(1, CInt(lSize.Height * lScale)))
        Dim lStream As Stream = pProvider.GetStream(Path.GetFileNameWithoutExtension(pFilePath), ".png", 1)
        lBitmap.Save(lStream, Imaging.ImageFormat.Png)
        lStream.Flush()
        pProvider.ReleaseStream(lStream)
      End Using
    End Sub

  End Class

End Namespace

Namespace Aspose.Html.Drawing

  ''' <summary>A length; resolutions are held as dots per inch, lengths as points.</summary>
  Public Class Unit
    Friend ReadOnly Value As Double
    Private Sub New(pValue As Double)
      Me.Value = pValue
    End Sub
    Public Shared Function FromDotsPerInch(pValue As Double) As Unit
      Return New Unit(pValue)
    End Function
    Public Shared Function FromCentimeters(pValue As Double) As Unit
      Return New Unit(pValue * 28.3465)
    End Function
    Public Shared Function FromPoints(pValue As Double) As Unit
      Return New Unit(pValue)
    End Function
  End Class

  Public Class Margin
    Friend ReadOnly Points As Double
    Public Sub New(pAll As Integer)
      Me.Points = pAll
    End Sub
  End Class

  Public Class Size
    Public Property Width As Unit = Unit.FromCentimeters(21)
    Public Property Height As Unit = Unit.FromCentimeters(29.7)
  End Class

  Public Class Page
    Public Property Margin As New Margin(0)
    Public Property Size As New Size
  End Class

End Namespace

Namespace Aspose.Html.Rendering

  Public Class PageSetup
    Public Property AnyPage As New Aspose.Html.Drawing.Page
  End Class

  ''' <summary>Renders an HTML document's first page onto a device.</summary>
  Public Class HtmlRenderer
    Implements IDisposable
    Public Sub Render(pDevice As Aspose.Html.Rendering.Image.ImageDevice, pDocument As Aspose.Html.HTMLDocument)
      pDevice.Render(pDocument)
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

End Namespace

Namespace Aspose.Html.Rendering.Image

  Public Class ImageRenderingOptions
    Public Property BackgroundColor As Color = Color.White
    Public Property HorizontalResolution As Aspose.Html.Drawing.Unit = Aspose.Html.Drawing.Unit.FromDotsPerInch(96)
    Public Property VerticalResolution As Aspose.Html.Drawing.Unit = Aspose.Html.Drawing.Unit.FromDotsPerInch(96)
    Public ReadOnly Property PageSetup As New Aspose.Html.Rendering.PageSetup
  End Class

  ''' <summary>Writes the first page of the rendered document as a PNG image into its stream; the stream
  ''' is rewound so the caller can read the image.</summary>
  Public Class ImageDevice
    Implements IDisposable
    Private ReadOnly Options As ImageRenderingOptions
    Private ReadOnly Stream As Stream

    Public Sub New(pOptions As ImageRenderingOptions, pStream As Stream)
      Me.Options = pOptions
      Me.Stream = pStream
    End Sub

    Friend Sub Render(pDocument As Aspose.Html.HTMLDocument)
      Dim lLayout As Aspose.Internal.LayoutDocument = Aspose.Internal.HtmlLayout.FromHtml(pDocument.Content)
      With Me.Options.PageSetup.AnyPage
        lLayout.PageWidth = .Size.Width.Value
        lLayout.PageHeight = .Size.Height.Value
        lLayout.MarginLeft = .Margin.Points : lLayout.MarginRight = .Margin.Points
        lLayout.MarginTop = .Margin.Points : lLayout.MarginBottom = .Margin.Points
      End With
      Using lImage As Bitmap = lLayout.ToImage(0, Me.Options.HorizontalResolution.Value)
        lImage.Save(Me.Stream, Imaging.ImageFormat.Png)
      End Using
      Me.Stream.Position = 0
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

End Namespace
