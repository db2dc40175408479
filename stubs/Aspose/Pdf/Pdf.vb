' Stand-in for the paid PDF library (namespace Aspose.Pdf and its Facades, Printing and Devices
' namespaces) that the server calls: only the called members. PDF files are read, merged, split and
' encrypted with PDFsharp; pages are rendered to images by Ghostscript (the gs command); HTML is laid
' out by the plain layout in Common/Layout.vb.
Imports System.IO
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace Aspose.Pdf

  Public Class License
    Public Sub SetLicense(pStream As Stream)
      Aspose.Internal.LicenseCheck.Apply(pStream)
    End Sub
  End Class

  <Flags>
  Public Enum Permissions
    PrintDocument = 4
    ModifyContent = 8
    ExtractContent = 16
    ModifyTextAnnotations = 32
    FillForm = 256
    ExtractContentWithDisabilities = 512
    AssembleDocument = 1024
    PrintingQuality = 2048
  End Enum

  Public Enum CryptoAlgorithm
    RC4x40
    RC4x128
    AESx128
    AESx256
  End Enum

  Public Enum PdfFormat
    v_1_0
    v_1_1
    v_1_2
    v_1_3
    v_1_4
    v_1_5
    v_1_6
    v_1_7
  End Enum

  Public Class MarginInfo
    Public Property Top As Double = 56.7
    Public Property Bottom As Double = 56.7
    Public Property Left As Double = 56.7
    Public Property Right As Double = 56.7
  End Class

  Public Class PageInfo
    Public Property Width As Double = 595.3
    Public Property Height As Double = 841.9
    Public Property IsLandscape As Boolean
    Public ReadOnly Property Margin As New MarginInfo
  End Class

  Public Class HtmlLoadOptions
    Public ReadOnly Property PageInfo As New PageInfo
  End Class

  Public Class PdfFormatConversionOptions
    Public ReadOnly Property Format As PdfFormat
    Public Property OptimizeFileSize As Boolean
    Public Sub New(pFormat As PdfFormat)
      Me.Format = pFormat
    End Sub
  End Class

  Public Class Page
    Friend ReadOnly Owner As Document
    Friend ReadOnly Number As Integer
    Friend Sub New(pOwner As Document, pNumber As Integer)
      Me.Owner = pOwner
      Me.Number = pNumber
    End Sub
  End Class

  ''' <summary>The pages of a document, numbered from 1.</summary>
  Public Class PageCollection
    Implements IEnumerable(Of Page)

    Private ReadOnly Owner As Document

    Friend Sub New(pOwner As Document)
      Me.Owner = pOwner
    End Sub

    Public ReadOnly Property Count As Integer
      Get
        Return Me.Owner.Pdf.PageCount
      End Get
    End Property

    Default Public ReadOnly Property Item(pNumber As Integer) As Page
      Get
        If pNumber < 1 OrElse pNumber > Me.Count Then Throw New IndexOutOfRangeException("The page number " & pNumber & " is not in the document (1 to " & Me.Count & ").")
        Return New Page(Me.Owner, pNumber)
      End Get
    End Property

    ''' <summary>Appends copies of all pages of another document.</summary>
    Public Sub Add(pPages As PageCollection)
      Using lSource As PdfDocument = pPages.Owner.OpenForImport()
        For Each lPage As PdfPage In lSource.Pages
          Me.Owner.Pdf.AddPage(lPage)
        Next
      End Using
    End Sub

    ''' <summary>Appends a copy of one page.</summary>
    Public Sub Add(pPage As Page)
      Using lSource As PdfDocument = pPage.Owner.OpenForImport()
        Me.Owner.Pdf.AddPage(lSource.Pages(pPage.Number - 1))
      End Using
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of Page) Implements IEnumerable(Of Page).GetEnumerator
      Return Enumerable.Range(1, Me.Count).Select(Function(n) New Page(Me.Owner, n)).ToList.GetEnumerator
    End Function

    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

  Public Class Document
    Implements IDisposable

    Friend Pdf As PdfDocument
    Private Password As String
    Public ReadOnly Property Pages As PageCollection

    Public Sub New()
      Me.Pdf = New PdfDocument
      Me.Pages = New PageCollection(Me)
    End Sub

    Public Sub New(pFilePath As String)
      Me.New(File.ReadAllBytes(pFilePath), Nothing)
    End Sub

    Public Sub New(pStream As Stream)
      Me.New(ReadAll(pStream), Nothing)
    End Sub

    Public Sub New(pStream As Stream, pPassword As String, pIsOwner As Boolean)
      Me.New(ReadAll(pStream), pPassword)
    End Sub

    ''' <summary>Lays HTML out on pages of the given size and opens the result.</summary>
    Public Sub New(pStream As Stream, pOptions As HtmlLoadOptions)
      Dim lHtml As String
      Using lReader As New StreamReader(pStream, System.Text.Encoding.UTF8, True, 4096, True)
        lHtml = lReader.ReadToEnd
      End Using
      Dim lLayout As Aspose.Internal.LayoutDocument = Aspose.Internal.HtmlLayout.FromHtml(lHtml)
      With pOptions.PageInfo
        lLayout.PageWidth = .Width : lLayout.PageHeight = .Height
        lLayout.MarginTop = .Margin.Top : lLayout.MarginBottom = .Margin.Bottom
        lLayout.MarginLeft = .Margin.Left : lLayout.MarginRight = .Margin.Right
      End With
      Me.Pdf = PdfReader.Open(New MemoryStream(lLayout.ToPdf), PdfDocumentOpenMode.Modify)
      Me.Pages = New PageCollection(Me)
    End Sub

    Private Sub New(pContent As Byte(), pPassword As String)
      Me.Password = pPassword
      If pPassword Is Nothing Then
        Me.Pdf = PdfReader.Open(New MemoryStream(pContent), PdfDocumentOpenMode.Modify)
      Else
        Me.Pdf = PdfReader.Open(New MemoryStream(pContent), pPassword, PdfDocumentOpenMode.Modify)
      End If
      Me.Pages = New PageCollection(Me)
    End Sub

    Private Shared Function ReadAll(pStream As Stream) As Byte()
      Using lBuffer As New MemoryStream
        pStream.CopyTo(lBuffer)
        Return lBuffer.ToArray
      End Using
    End Function

    ''' <summary>The document as a file. PDFsharp saves a document once only, so it is opened again
    ''' from the bytes it wrote.</summary>
    Friend Function ToBytes() As Byte()
      Dim lBytes As Byte()
      Using lStream As New MemoryStream
        ' PDFsharp's compressed streams carry a wrong zlib checksum under Mono: new streams are left uncompressed.
        Me.Pdf.Options.NoCompression = True
        Me.Pdf.Options.CompressContentStreams = False
        Me.Pdf.Save(lStream, False)
        lBytes = lStream.ToArray
      End Using
      Me.Pdf.Dispose()
      If Me.Password IsNot Nothing Then
        Me.Pdf = PdfReader.Open(New MemoryStream(lBytes), Me.Password, PdfDocumentOpenMode.Modify)
      Else
        Me.Pdf = PdfReader.Open(New MemoryStream(lBytes), PdfDocumentOpenMode.Modify)
      End If
      Return lBytes
    End Function

    ''' <summary>A copy of this document opened for taking its pages into another.</summary>
    Friend Function OpenForImport() As PdfDocument
      Dim lBytes As Byte() = Me.ToBytes
      If Me.Password IsNot Nothing Then Return PdfReader.Open(New MemoryStream(lBytes), Me.Password, PdfDocumentOpenMode.Import)
      Return PdfReader.Open(New MemoryStream(lBytes), PdfDocumentOpenMode.Import)
    End Function

    Public Sub Save(pStream As Stream)
      Dim lBytes As Byte() = Me.ToBytes
      pStream.Write(lBytes, 0, lBytes.Length)
    End Sub

    Public Sub Convert(pOptions As PdfFormatConversionOptions)
      Me.Pdf.Version = 10 + CInt(pOptions.Format)
    End Sub

    Public Sub SetTitle(pTitle As String)
      Me.Pdf.Info.Title = If(pTitle, String.Empty)
    End Sub

    ''' <summary>Encrypts on save; AES-256 for CryptoAlgorithm.AESx256, otherwise 128-bit.</summary>
    Public Sub Encrypt(pUserPassword As String, pOwnerPassword As String, pPermissions As Permissions, pAlgorithm As CryptoAlgorithm)
      With Me.Pdf.SecuritySettings
        .UserPassword = pUserPassword
        .OwnerPassword = pOwnerPassword
        .PermitPrint = pPermissions.HasFlag(Permissions.PrintDocument)
        .PermitFullQualityPrint = pPermissions.HasFlag(Permissions.PrintDocument)
        .PermitModifyDocument = pPermissions.HasFlag(Permissions.ModifyContent)
        .PermitExtractContent = pPermissions.HasFlag(Permissions.ExtractContent) OrElse pPermissions.HasFlag(Permissions.ExtractContentWithDisabilities)
        .PermitAnnotations = pPermissions.HasFlag(Permissions.ModifyTextAnnotations)
        .PermitFormsFill = pPermissions.HasFlag(Permissions.FillForm)
        .PermitAssembleDocument = pPermissions.HasFlag(Permissions.AssembleDocument)
      End With
      Select Case pAlgorithm
        Case CryptoAlgorithm.AESx256 : Me.Pdf.SecurityHandler.SetEncryptionToV5(True)
        Case CryptoAlgorithm.AESx128 : Me.Pdf.SecurityHandler.SetEncryptionToV4UsingAES(True)
        Case Else : Me.Pdf.SecurityHandler.SetEncryptionToV2With128Bits()
      End Select
      Me.Password = pOwnerPassword
    End Sub

    ''' <summary>Removes the encryption of a document opened with its password.</summary>
    Public Sub Decrypt()
      Me.Pdf.SecurityHandler.SetEncryptionToNoneAndResetPasswords()
      Me.Password = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Me.Pdf?.Dispose()
    End Sub

  End Class

End Namespace

Namespace Aspose.Pdf.Devices

  Public Class Resolution
    Public ReadOnly Property X As Integer
    Public ReadOnly Property Y As Integer
    Public Sub New(pValue As Integer)
      Me.X = pValue
      Me.Y = pValue
    End Sub
  End Class

  Public Class RenderingOptions
    Public Property InterpolationHighQuality As Boolean
  End Class

  ''' <summary>Renders a page to an image file with Ghostscript.</summary>
  Public MustInherit Class ImageDevice
    Private ReadOnly Resolution As Resolution
    Private ReadOnly GhostscriptDevice As String
    Public ReadOnly Property RenderingOptions As New RenderingOptions

    Protected Sub New(pResolution As Resolution, pGhostscriptDevice As String)
      Me.Resolution = pResolution
      Me.GhostscriptDevice = pGhostscriptDevice
    End Sub

    Public Sub Process(pPage As Page, pFilePath As String)
      Dim lPdfPath As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString & ".pdf")
      Try
        File.WriteAllBytes(lPdfPath, pPage.Owner.ToBytes)
        Aspose.Internal.Ghostscript.Render(lPdfPath, pPage.Number, Me.GhostscriptDevice, Me.Resolution.X, Me.RenderingOptions.InterpolationHighQuality, pFilePath)
      Finally
        If File.Exists(lPdfPath) Then File.Delete(lPdfPath)
      End Try
    End Sub
  End Class

  Public Class PngDevice
    Inherits ImageDevice
    Public Sub New(pResolution As Resolution)
      MyBase.New(pResolution, "png16m")
    End Sub
  End Class

  Public Class BmpDevice
    Inherits ImageDevice
    Public Sub New(pResolution As Resolution)
      MyBase.New(pResolution, "bmp16m")
    End Sub
  End Class

  Public Class JpegDevice
    Inherits ImageDevice
    Public Sub New(pResolution As Resolution)
      MyBase.New(pResolution, "jpeg")
    End Sub
  End Class

End Namespace

Namespace Aspose.Pdf.Printing

  Public Enum PrintRange
    AllPages
    Selection
    SomePages
  End Enum

  Public Class PrinterSettings
    Public Property PrinterName As String
    Public Property PrintRange As PrintRange = PrintRange.AllPages
    Public Property FromPage As Integer
    Public Property ToPage As Integer
  End Class

  Public Class PaperSource
    Public Property SourceName As String
  End Class

  Public Class PageSettings
    Public Property PaperSource As PaperSource
  End Class

End Namespace

Namespace Aspose.Pdf.Facades

  ''' <summary>Prints a PDF document: pages rendered by Ghostscript, sent through System.Drawing.Printing.</summary>
  Public Class PdfViewer
    Implements IDisposable

    Private Document As Document
    Public Property AutoResize As Boolean
    Public Property AutoRotate As Boolean
    Public Property PrintPageDialog As Boolean

    Public Sub BindPdf(pDocument As Document)
      Me.Document = pDocument
    End Sub

    Public ReadOnly Property PageCount As Integer
      Get
        Return Me.Document.Pages.Count
      End Get
    End Property

    Public Sub PrintDocumentWithSettings(pPrinterSettings As Aspose.Pdf.Printing.PrinterSettings)
      Me.PrintDocumentWithSettings(Nothing, pPrinterSettings)
    End Sub

    Public Sub PrintDocumentWithSettings(pPageSettings As Aspose.Pdf.Printing.PageSettings, pPrinterSettings As Aspose.Pdf.Printing.PrinterSettings)
      Dim lFirst As Integer = 1
      Dim lLast As Integer = Me.PageCount
      If pPrinterSettings.PrintRange = Aspose.Pdf.Printing.PrintRange.SomePages Then
        lFirst = pPrinterSettings.FromPage
        lLast = pPrinterSettings.ToPage
      End If
      Dim lImages As New List(Of System.Drawing.Image)
      For lNumber As Integer = lFirst To lLast
        Dim lPath As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString & ".png")
        Try
          Call New Aspose.Pdf.Devices.PngDevice(New Aspose.Pdf.Devices.Resolution(150)).Process(Me.Document.Pages(lNumber), lPath)
          lImages.Add(System.Drawing.Image.FromStream(New MemoryStream(File.ReadAllBytes(lPath))))
        Finally
          If File.Exists(lPath) Then File.Delete(lPath)
        End Try
      Next
      Aspose.Internal.PagePrinter.Print(pPrinterSettings.PrinterName, lImages, If(pPageSettings?.PaperSource?.SourceName, Nothing), Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

  End Class

End Namespace

Namespace Aspose.Internal

  ''' <summary>Runs the machine's Ghostscript to turn one PDF page into an image file.</summary>
  Friend Class Ghostscript
    Friend Shared Sub Render(pPdfPath As String, pPageNumber As Integer, pDevice As String, pDpi As Integer, pHighQuality As Boolean, pOutputPath As String)
      ' Ghostscript is a separate program: paths written with backslashes (read by Mono with MONO_IOMAP) are handed on with this system's separator.
      If Path.DirectorySeparatorChar = "/"c Then
        pPdfPath = pPdfPath.Replace("\"c, "/"c)
        pOutputPath = pOutputPath.Replace("\"c, "/"c)
      End If
      Dim lArguments As String = String.Format("-q -dSAFER -dBATCH -dNOPAUSE -sDEVICE={0} -r{1} -dFirstPage={2} -dLastPage={2} {3}-sOutputFile=""{4}"" ""{5}""", pDevice, pDpi, pPageNumber, If(pHighQuality, "-dTextAlphaBits=4 -dGraphicsAlphaBits=4 ", String.Empty), pOutputPath, pPdfPath)
      Dim lInfo As New ProcessStartInfo(If(Environment.OSVersion.Platform = PlatformID.Win32NT, "gswin64c", "gs"), lArguments) With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True, .CreateNoWindow = True}
      Dim lProcess As Process
      Try
        lProcess = Process.Start(lInfo)
      Catch ex As Exception
        Throw New InvalidOperationException("Rendering a PDF page needs Ghostscript (the gs command, Debian package ghostscript).", ex)
      End Try
      Using lProcess
        Dim lError As String = lProcess.StandardError.ReadToEnd
        lProcess.StandardOutput.ReadToEnd()
        lProcess.WaitForExit()
        If lProcess.ExitCode <> 0 OrElse Not File.Exists(pOutputPath) Then Throw New InvalidOperationException("Ghostscript could not render page " & pPageNumber & ": " & lError)
      End Using
    End Sub
  End Class

  ''' <summary>Turns HTML into layout blocks: headings, paragraphs, list items, tables and inline data-URI images.</summary>
  Friend Class HtmlLayout
    Friend Shared Function FromHtml(pHtml As String) As LayoutDocument
      Dim lDocument As New LayoutDocument
      Dim lHtml As String = System.Text.RegularExpressions.Regex.Replace(If(pHtml, String.Empty), "<(script|style|head)[^>]*>.*?</\1\s*>", String.Empty, System.Text.RegularExpressions.RegexOptions.Singleline Or System.Text.RegularExpressions.RegexOptions.IgnoreCase)
      Dim lTitle As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(If(pHtml, String.Empty), "<title[^>]*>(.*?)</title>", System.Text.RegularExpressions.RegexOptions.Singleline Or System.Text.RegularExpressions.RegexOptions.IgnoreCase)
      If lTitle.Success Then lDocument.Title = Net.WebUtility.HtmlDecode(lTitle.Groups(1).Value).Trim
      Dim lText As New System.Text.StringBuilder
      Dim lTable As LayoutTable = Nothing
      Dim lRow As List(Of LayoutTableCell) = Nothing
      Dim lCell As LayoutTableCell = Nothing
      Dim lHeading As Integer = 0
      Dim lBold As Integer = 0
      Dim lFlush As Action = Sub()
                               Dim lValue As String = System.Text.RegularExpressions.Regex.Replace(lText.ToString, "[ \t\r\n]+", " ").Trim
                               lText.Clear()
                               If lCell IsNot Nothing Then
                                 lCell.Text = (lCell.Text & " " & lValue).Trim
                               ElseIf lValue.Length > 0 Then
                                 lDocument.Blocks.Add(New LayoutParagraph With {.Text = Net.WebUtility.HtmlDecode(lValue), .Bold = lHeading > 0 OrElse lBold > 0, .FontSize = If(lHeading > 0, 20 - 2 * Math.Min(lHeading, 4), 11)})
                               End If
                             End Sub
      For Each lPart As String In System.Text.RegularExpressions.Regex.Split(lHtml, "(<[^>]+>)")
        If Not lPart.StartsWith("<") Then
          lText.Append(lPart)
          Continue For
        End If
        Dim lTag As String = System.Text.RegularExpressions.Regex.Match(lPart, "^</?\s*([a-zA-Z0-9]+)").Groups(1).Value.ToLowerInvariant
        Dim lClosing As Boolean = lPart.StartsWith("</")
        Select Case lTag
          Case "p", "div", "br", "li", "ul", "ol", "section", "article", "header", "footer", "hr", "body", "html"
            lFlush()
          Case "h1", "h2", "h3", "h4", "h5", "h6"
            lFlush()
            lHeading = If(lClosing, 0, CInt(lTag.Substring(1)))
          Case "b", "strong", "th"
            If lTag <> "th" Then lBold += If(lClosing, -1, 1)
            If lTag = "th" Then GoTo CellTag
          Case "table"
            lFlush()
            If lClosing Then
              If lTable IsNot Nothing AndAlso lTable.Rows.Count > 0 Then lDocument.Blocks.Add(lTable)
              lTable = Nothing
            Else
              lTable = New LayoutTable
            End If
          Case "tr"
            If lTable IsNot Nothing AndAlso Not lClosing Then
              lRow = New List(Of LayoutTableCell)
              lTable.Rows.Add(lRow)
            End If
          Case "td"
CellTag:
            If lClosing Then
              lFlush()
              If lCell IsNot Nothing Then lCell.Text = Net.WebUtility.HtmlDecode(lCell.Text)
              lCell = Nothing
            ElseIf lRow IsNot Nothing Then
              lFlush()
              lCell = New LayoutTableCell With {.Bold = (lTag = "th")}
              lRow.Add(lCell)
            End If
          Case "img"
            Dim lSource As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(lPart, "src\s*=\s*[""']data:[^;]+;base64,([^""']+)[""']", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If lSource.Success Then
              Try
                Dim lData As Byte() = System.Convert.FromBase64String(lSource.Groups(1).Value)
                Using lStream As New MemoryStream(lData), lImage As System.Drawing.Image = System.Drawing.Image.FromStream(lStream)
                  If lCell IsNot Nothing Then
                    lCell.Image = lData
                  Else
                    lFlush()
                    lDocument.Blocks.Add(New LayoutPicture With {.Data = lData, .Width = lImage.Width * 0.75, .Height = lImage.Height * 0.75})
                  End If
                End Using
              Catch ex As Exception
              End Try
            End If
        End Select
      Next
      lFlush()
      If lTable IsNot Nothing AndAlso lTable.Rows.Count > 0 Then lDocument.Blocks.Add(lTable)
      Return lDocument
    End Function
  End Class

End Namespace
