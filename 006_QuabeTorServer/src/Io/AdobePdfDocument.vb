' Wraps one Aspose.Pdf Document, held for the object's lifetime, and saves, appends, extracts,
' renders, prints and encrypts it. Each constructor creates or loads that Document, and every
' other method reads or changes the same instance, so all calls must come before Close or Dispose.
' Rendering writes a temporary image file, reads it back and deletes it.
Imports System.IO
Imports QuabeTor.Server.Printing
Imports QuabeTor.Server.Runtime
Imports Aspose.Pdf.Facades
Imports Aspose.Pdf
Imports Aspose.Pdf.Printing
Imports Aspose.Pdf.Devices
Imports System.Drawing.Printing

Namespace Io

  ''' <summary>
  ''' Represents an Adobe PDF document. Allows to manipulates the document.
  ''' </summary>
  Friend Class AdobePdfDocument
    Implements IDisposable

#Region " Instance "

#Region " Declarations "

    ''' <summary>
    ''' The single Aspose document every method works on. As a ReadOnly property it can only be set
    ''' in the constructors.
    ''' </summary>
    Private ReadOnly Property Document As Document = Nothing

#End Region

#Region " Constructors "

    Friend Sub New()
      MyBase.New
      Me.Document = New Document()
    End Sub

    Friend Sub New(pFilePath As String)
      MyBase.New
      Me.Document = New Document(pFilePath)
    End Sub

    Friend Sub New(pContent As Byte())
      MyBase.New
      Me.Document = New Document(New System.IO.MemoryStream(pContent))
    End Sub

    Friend Sub New(pContent As Byte(), pPassword As String)
      MyBase.New
      Me.Document = New Document(New System.IO.MemoryStream(pContent), pPassword, False)
    End Sub

#End Region

#Region " Methods "

    Friend Sub Close()
      Me.Document.Dispose()
    End Sub

    ''' <summary>
    ''' Saves the current in-memory state, so pages appended and encryption applied earlier are part
    ''' of the returned bytes.
    ''' </summary>
    Friend Function GetContent() As Byte()
      Using stream As New System.IO.MemoryStream()
        Me.Document.Save(stream)
        Return stream.ToArray()
      End Using
    End Function

    Friend Function GetThumbnail() As System.Drawing.Image
      ' Page 1 is the first page, since Aspose page collections start at 1. At 15 dpi an A4 page
      ' of 8.27 by 11.69 inches comes out about 124 by 175 pixels.
      Return RenderPage(1, FileType.PngImage, 15)
    End Function

    Friend Sub Append(pDocument As AdobePdfDocument)
      ' All pages of pDocument are added after the existing pages. pDocument stays owned by the
      ' caller, who disposes it.
      Me.Document.Pages.Add(pDocument.Document.Pages)
    End Sub

    Friend Sub Print(pSettings As PrintSettings)
      Dim asposePrinterSettings As Aspose.Pdf.Printing.PrinterSettings = Nothing
      Dim asposePageSettings As Aspose.Pdf.Printing.PageSettings = Nothing
      Using viewer As New PdfViewer()
        viewer.BindPdf(Me.Document)

        viewer.AutoResize = True
        viewer.AutoRotate = True
        viewer.PrintPageDialog = False

        asposePrinterSettings = pSettings.ToAsposePdfPrinterSettings()

        ' With a page range, ToPage is clamped to the page count before the order check. For a
        ' 5-page document, 3 to 10 prints pages 3 to 5, while 6 to 10 becomes 6 to 5 and throws.
        If asposePrinterSettings.PrintRange = Aspose.Pdf.Printing.PrintRange.SomePages Then
          If asposePrinterSettings.FromPage < 1 Then
            Throw New Exception("The from page number must be 1 or greater than 1.")
          End If
          If asposePrinterSettings.ToPage > viewer.PageCount Then
            asposePrinterSettings.ToPage = viewer.PageCount
          End If
          If asposePrinterSettings.FromPage > asposePrinterSettings.ToPage Then
            Throw New Exception("The from page number must be less than or equal to the to page number.")
          End If
        End If

        If pSettings.UseCustomPaperSource = True Then
          asposePageSettings = New Aspose.Pdf.Printing.PageSettings()
          asposePageSettings.PaperSource = New Aspose.Pdf.Printing.PaperSource()
          asposePageSettings.PaperSource = New Aspose.Pdf.Printing.PaperSource()
          ' Only the source name is copied from the paper source found by printer name and paper
          ' source name.
          asposePageSettings.PaperSource.SourceName = Printing.Printer.GetPaperSource(pSettings.PrinterName, pSettings.PaperSourceName).SourceName
          viewer.PrintDocumentWithSettings(asposePageSettings, asposePrinterSettings)
        Else
          viewer.PrintDocumentWithSettings(asposePrinterSettings)
        End If
      End Using
    End Sub

    Friend Function GetPageCount() As Integer
      Return Me.Document.Pages.Count
    End Function

    ''' <summary>
    ''' Extract the page requested and create a new AdobePdfDocument
    ''' object to return the page extraction.
    ''' </summary>
    ''' <param name="pPageNumber">The page number to extract.</param>
    ''' <returns>A new document representing the page extract requested.</returns>
    Friend Function ExtractPage(pPageNumber As Integer) As AdobePdfDocument
      Dim retValue As New AdobePdfDocument()
      ' The page number is 1-based, as in RenderPage, and the returned document holds only that
      ' page.
      retValue.Document.Pages.Add(Me.Document.Pages.Item(pPageNumber))
      Return retValue
    End Function

    Friend Function RenderPage(pPageNumber As Integer, pFileType As FileType, pDpi As Int16) As System.Drawing.Image
      Dim device As ImageDevice = Nothing
      Dim tempFilePath As String = String.Empty
      Select Case pFileType
        Case FileType.BmpImage
          device = New BmpDevice(New Devices.Resolution(pDpi))
        Case FileType.PngImage
          device = New PngDevice(New Devices.Resolution(pDpi))
        Case FileType.JpegImage
          device = New JpegDevice(New Devices.Resolution(pDpi))
        Case Else
          ' Only BMP, PNG and JPEG have an image device here; any other type throws before
          ' anything is rendered.
          Throw New Exception("The file type " & pFileType.ToString() & " not supported when rendering an Adobe PDF Document page to an image!")
      End Select
      device.RenderingOptions.InterpolationHighQuality = True
      ' A new GUID on each call keeps renders that run at the same time from writing to the same
      ' temporary file.
      tempFilePath = RuntimeContext.TemporaryDataDirectoryPath & "\" & Guid.NewGuid().ToString() & IoSupporter.GetExtension(pFileType)
      device.Process(Me.Document.Pages(pPageNumber), tempFilePath)
      ' The image is built from the file's bytes before the file is deleted, so the returned image
      ' does not depend on that file.
      Dim renderedImage As System.Drawing.Image = Data.ImageSupporter.ConvertToImage(System.IO.File.ReadAllBytes(tempFilePath))
      System.IO.File.Delete(tempFilePath)
      Return renderedImage
    End Function

    Friend Sub SetPasswords(pUserPassword As String, pOwnerPassword As String)
      ' The first argument is the user password and the second the owner password. The listed
      ' permissions are granted, and the content is encrypted with 256-bit AES.
      Me.Document.Encrypt(pUserPassword, pOwnerPassword, Permissions.PrintDocument Or Permissions.ModifyContent Or Permissions.ExtractContent Or Permissions.ModifyTextAnnotations Or Permissions.FillForm Or Permissions.ExtractContentWithDisabilities Or Permissions.AssembleDocument, CryptoAlgorithm.AESx256)
    End Sub

    Friend Sub RemovePasswords()
      ' Removes encryption from the loaded document, so bytes saved afterwards by GetContent carry
      ' no encryption.
      Me.Document.Decrypt()
    End Sub

    Protected Sub Dispose() Implements IDisposable.Dispose
      Me.Close()
    End Sub

#End Region

#End Region

  End Class

End Namespace
