Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Entities
Imports Xunit

''' <summary>
''' Delivery of a report document: each delivery action runs in a task after the action that
''' creates the document, as the engine runs a task once the licence check lets it through.
''' </summary>
<Collection("Server")>
Public Class DeliveryTests
  Implements IClassFixture(Of DocumentsFixture)
  Implements IDisposable

  Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "quabetor-delivery-" & Guid.NewGuid().ToString("N"))

  Public Sub New()
    Directory.CreateDirectory(_Folder)
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Directory.Delete(_Folder, True)
  End Sub

  Private Const CsvText As String = "Region;Sales" & vbLf & "North;42"

  ''' <summary>Creates the CSV document "Report".</summary>
  Private Shared Function CreateReport() As CreateReportDocumentAction
    Dim lReport As New CsvReport With {.Name = "Sales"}
    lReport.Templates.Add(DocumentsFixture.Template(CsvText))
    Return DocumentsFixture.CreateDocument("Report", lReport, FileType.CsvFile)
  End Function

  Private Shared Function TheReport() As ContentReference
    Return New ContentReference With {.ContentType = ContentReference.ContentReferenceContentType.ReportDocument, .ContentName = "Report"}
  End Function

  Private Shared ReadOnly Property Expected As String
    Get
      Return "Region;Sales" & Environment.NewLine & "North;42" & Environment.NewLine
    End Get
  End Property

  <Fact>
  Public Sub SavesToTheFileSystem()
    Dim lPath = Path.Combine(_Folder, "Out", "Sales")
    DocumentsFixture.Run(CreateReport(), New SaveContentToFileSystemAction With {.ContentReference = TheReport(), .OutputPath = Expression.FromConstant(lPath)})
    Assert.Equal(Expected, File.ReadAllText(lPath & ".csv"))
  End Sub

  <Fact>
  Public Sub SavesToTheDownloadCache()
    Dim lId = Guid.NewGuid().ToString("N")
    DocumentsFixture.Run(CreateReport(), New SaveContentToDownloadCacheAction With {.ContentReference = TheReport(), .FileName = Expression.FromConstant("Sales.csv"), .DownloadId = Expression.FromConstant(lId)})
    Dim lDownload = QuabeTor.Server.HttpDownloadCache.GetAndRemoveContent(lId)
    Assert.Equal("Sales.csv", lDownload.Title)
    Assert.Equal(Expected, Encoding.UTF8.GetString(lDownload.Content))
  End Sub

  <Fact>
  Public Sub DistributesToTheLibraryOfAUser()
    Dim lRepository = QuabeTor.Server.Runtime.RuntimeContext.Repository
    Dim lName = "reader-" & Guid.NewGuid().ToString("N")
    Dim lUser As New User With {.Name = lName, .MatchCode = lName, .EMailAddress = lName & "@example.org", .Language = lRepository.QueryEntities(Of Language)().First()}
    Dim lResult = lRepository.PersistEntity(lUser)
    Assert.True(lResult.Success)
    Dim lDistribute As New DistributeReportDocumentToLibraryAction With {.ReportDocumentName = "Report"}
    lDistribute.RecipientsReferences.Add(New LibraryReportDocumentRecipientsReference With {.Expression = Expression.FromConstant(lName)})
    DocumentsFixture.Run(CreateReport(), lDistribute)
    Dim lDocument = lRepository.QueryEntities(Of LibraryReportDocument)().Single(Function(d) d.Users.Any(Function(u) u.Id = lUser.Id))
    Assert.Equal(Expected, Encoding.UTF8.GetString(lDocument.Content))
  End Sub

  <Fact>
  Public Sub ThisEditionDoesNotPrint()
    Dim lException = Assert.ThrowsAny(Of Exception)(Sub() DocumentsFixture.Run(CreateReport(), New PrintContentAction With {.ContentReference = TheReport(), .PrinterName = Expression.FromConstant("Office")}))
    Assert.Contains("The current edition does not support actions of type 'PrintContentAction'.", lException.ToString())
  End Sub

  <Fact>
  Public Sub SendsAnEMailOverSmtp()
    Using lSink As New SmtpSink
      Dim lServer As New SmtpEMailServer With {.Name = "Local", .Host = "127.0.0.1", .Port = CShort(lSink.Port), .SenderEMailAddress = "reports@example.org", .ReplyToEMailAddress = "reports@example.org"}
      Dim lSend As New SendEMailAction With {.EMailServer = lServer, .Subject = Expression.FromConstant("Sales"), .BodyType = SendEMailAction.SendEMailActionBodyType.Expression, .BodyExpression = Expression.FromConstant("<p>The sales</p>")}
      lSend.RecipientsReferences.Add(New EMailMessageRecipientsReference With {.Expression = Expression.FromConstant("boss@example.org")})
      lSend.AttachmentSpecifications.Add(New EMailMessageAttachmentSpecification With {.ContentReference = TheReport(), .Name = Expression.FromConstant("Sales")})
      DocumentsFixture.Run(CreateReport(), lSend)
      Dim lMessage = lSink.Messages.Single()
      Assert.Contains("RCPT TO:<boss@example.org>", lMessage)
      Assert.Contains("Subject: Sales", lMessage)
      Assert.Contains("Sales.csv", lMessage)
      Assert.Contains(Convert.ToBase64String(Encoding.UTF8.GetBytes(Expected)).Substring(0, 20), lMessage.Replace(vbCrLf, ""))
    End Using
  End Sub

  <Fact>
  Public Sub UploadsToDropbox()
    Environment.SetEnvironmentVariable("DROPBOX_LOCAL_ROOT", _Folder)
    DocumentsFixture.Run(CreateReport(), New UploadContentToDropboxAction With {.ContentReference = TheReport(), .AccountId = "account", .RefreshToken = EncryptedString.FromPlainText("token"), .RemotePath = Expression.FromConstant("/Reports/Sales")})
    Assert.Equal(Expected, File.ReadAllText(Directory.GetFiles(_Folder, "Sales.csv", SearchOption.AllDirectories).Single()))
  End Sub

  <Fact>
  Public Sub UploadsToBox()
    Environment.SetEnvironmentVariable("BOX_LOCAL_ROOT", _Folder)
    DocumentsFixture.Run(CreateReport(), New UploadContentToBoxAction With {.ContentReference = TheReport(), .ClientId = "client", .ClientSecret = EncryptedString.FromPlainText("secret"), .PublicKeyId = "key", .PrivateKey = EncryptedString.FromPlainText("private"), .Passphrase = EncryptedString.FromPlainText("pass"), .EnterpriseId = "enterprise", .RemotePath = Expression.FromConstant("Reports/Sales")})
    Assert.Equal(Expected, File.ReadAllText(Directory.GetFiles(_Folder, "Sales.csv", SearchOption.AllDirectories).Single()))
  End Sub

  <Fact>
  Public Sub UploadsToFilesCom()
    Environment.SetEnvironmentVariable("FILESCOM_LOCAL_ROOT", _Folder)
    DocumentsFixture.Run(CreateReport(), New UploadContentToFilesComAction With {.ContentReference = TheReport(), .ApiKey = EncryptedString.FromPlainText("key"), .RemotePath = Expression.FromConstant("Reports/Sales")})
    Assert.Equal(Expected, File.ReadAllText(Directory.GetFiles(_Folder, "Sales.csv", SearchOption.AllDirectories).Single()))
  End Sub

  <Fact>
  Public Sub UploadsToSharePointOnPremise()
    Environment.SetEnvironmentVariable("SHAREPOINT_LOCAL_ROOT", _Folder)
    DocumentsFixture.Run(CreateReport(), New UploadContentToSharePointAction With {.ContentReference = TheReport(), .InstanceType = UploadContentToSharePointAction.SharePointInstanceType.OnPremise, .Url = "http://sharepoint.example.org/sites/sales", .Username = "reports", .Password = EncryptedString.FromPlainText("secret"), .RemotePath = Expression.FromConstant("Shared Documents/Monthly/Sales")})
    Assert.Equal(Expected, File.ReadAllText(Directory.GetFiles(_Folder, "Sales.csv", SearchOption.AllDirectories).Single()))
  End Sub

  <Fact>
  Public Sub UploadsToS3()
    Using lServer = LocalServer.StartS3()
      Environment.SetEnvironmentVariable("AWS_ENDPOINT_URL_S3", "http://127.0.0.1:" & lServer.Port)
      Using lClient As New Amazon.S3.AmazonS3Client("testing", "testing", New Amazon.S3.AmazonS3Config With {.ServiceURL = "http://127.0.0.1:" & lServer.Port, .ForcePathStyle = True})
        lClient.PutBucketAsync("reports").Wait()
        DocumentsFixture.Run(CreateReport(), New UploadContentToAmazonAwsS3Action With {.ContentReference = TheReport(), .RegionEndpoint = "us-east-1", .AccessKeyId = "testing", .SecretAccessKey = EncryptedString.FromPlainText("testing"), .BucketName = Expression.FromConstant("reports"), .RemotePath = Expression.FromConstant("Monthly/Sales")})
        Using lObject = lClient.GetObjectAsync("reports", "Monthly/Sales.csv").Result, lReader As New StreamReader(lObject.ResponseStream)
          Assert.Equal(Expected, lReader.ReadToEnd())
        End Using
      End Using
    End Using
  End Sub

  <Fact>
  Public Sub UploadsToFtp()
    Using lServer = LocalServer.StartFtp()
      DocumentsFixture.Run(CreateReport(), New UploadContentToFtpAction With {.ContentReference = TheReport(), .Host = "127.0.0.1", .Port = CShort(lServer.Port), .Protocol = QuabeTor.Server.Web.WebProtocol.Ftp, .AuthenticationType = UploadContentToFtpAction.UploadContentToFtpActionAuthenticationType.Anonymous, .CodePage = 65001, .RemotePath = Expression.FromConstant("pub/Monthly/Sales")})
      Assert.Equal(Expected, File.ReadAllText(Path.Combine(lServer.Folder, "ftp", "pub", "Monthly", "Sales.csv")))
    End Using
  End Sub

  <Fact>
  Public Sub UploadsToSftpWithAPrivateKey()
    Using lServer = LocalServer.StartSsh()
      Dim lTarget = Path.Combine(lServer.Folder, "upload")
      DocumentsFixture.Run(CreateReport(), New UploadContentToFtpAction With {.ContentReference = TheReport(), .Host = "127.0.0.1", .Port = CShort(lServer.Port), .Protocol = QuabeTor.Server.Web.WebProtocol.SFtp, .AuthenticationType = UploadContentToFtpAction.UploadContentToFtpActionAuthenticationType.UsernamePassword, .Username = Environment.UserName, .Password = EncryptedString.FromPlainText(String.Empty), .UsePrivateKey = True, .PrivateKey = lServer.ClientKey, .PrivateKeyPassword = EncryptedString.FromPlainText(String.Empty), .CodePage = 65001, .RemotePath = Expression.FromConstant(lTarget.Replace("\"c, "/"c) & "/Sales")})
      Assert.Equal(Expected, File.ReadAllText(Path.Combine(lTarget, "Sales.csv")))
    End Using
  End Sub

  ''' <summary>A relative path lies below the folder the login starts in (the server's folder here).</summary>
  <Fact>
  Public Sub UploadsToSftpBelowTheLoginFolder()
    Using lServer = LocalServer.StartSsh()
      DocumentsFixture.Run(CreateReport(), New UploadContentToFtpAction With {.ContentReference = TheReport(), .Host = "127.0.0.1", .Port = CShort(lServer.Port), .Protocol = QuabeTor.Server.Web.WebProtocol.SFtp, .AuthenticationType = UploadContentToFtpAction.UploadContentToFtpActionAuthenticationType.UsernamePassword, .Username = Environment.UserName, .Password = EncryptedString.FromPlainText(String.Empty), .UsePrivateKey = True, .PrivateKey = lServer.ClientKey, .PrivateKeyPassword = EncryptedString.FromPlainText(String.Empty), .CodePage = 65001, .RemotePath = Expression.FromConstant("Monthly/Sales")})
      Assert.Equal(Expected, File.ReadAllText(Path.Combine(lServer.Folder, "Monthly", "Sales.csv")))
    End Using
  End Sub

End Class

''' <summary>A minimal SMTP server on 127.0.0.1 that keeps each message's dialogue and data.</summary>
Friend NotInheritable Class SmtpSink
  Implements IDisposable

  Private ReadOnly _Listener As TcpListener
  Friend ReadOnly Property Messages As New Concurrent.ConcurrentQueue(Of String)

  ''' <summary>Listens on a free port below 32768 (the e-mail server entity keeps its port in 16 bits).</summary>
  Friend Sub New()
    Dim lRandom As New Random
    Do
      _Listener = New TcpListener(IPAddress.Loopback, lRandom.Next(20000, 32000))
      Try
        _Listener.Start()
        Exit Do
      Catch lException As SocketException
      End Try
    Loop
    Threading.Tasks.Task.Run(AddressOf Serve)
  End Sub

  Friend ReadOnly Property Port As Integer
    Get
      Return DirectCast(_Listener.LocalEndpoint, IPEndPoint).Port
    End Get
  End Property

  Private Sub Serve()
    Try
      Do
        Using lClient = _Listener.AcceptTcpClient(), lStream = lClient.GetStream(), lReader As New StreamReader(lStream, Encoding.ASCII), lWriter As New StreamWriter(lStream, Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
          Dim lMessage As New StringBuilder
          lWriter.WriteLine("220 localhost")
          Do
            Dim lLine = lReader.ReadLine()
            If lLine Is Nothing Then Exit Do
            lMessage.AppendLine(lLine)
            Dim lCommand = lLine.ToUpperInvariant()
            If lCommand.StartsWith("EHLO") OrElse lCommand.StartsWith("HELO") Then
              lWriter.WriteLine("250 localhost")
            ElseIf lCommand = "DATA" Then
              lWriter.WriteLine("354 go on")
              Do
                lLine = lReader.ReadLine()
                If lLine Is Nothing OrElse lLine = "." Then Exit Do
                lMessage.AppendLine(lLine)
              Loop
              ' The message is kept before it is acknowledged, so the sender cannot finish first.
              Messages.Enqueue(lMessage.ToString())
              lWriter.WriteLine("250 queued")
            ElseIf lCommand = "QUIT" Then
              lWriter.WriteLine("221 bye")
              Exit Do
            Else
              lWriter.WriteLine("250 ok")
            End If
          Loop
        End Using
      Loop
    Catch
      ' The listener was stopped.
    End Try
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    _Listener.Stop()
  End Sub
End Class

''' <summary>Merge, split, convert and file collections, on documents made by a Word report.</summary>
<Collection("Server")>
Public Class FileCollectionTests
  Implements IClassFixture(Of DocumentsFixture)
  Implements IDisposable

  Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "quabetor-collections-" & Guid.NewGuid().ToString("N"))

  Public Sub Dispose() Implements IDisposable.Dispose
    If Directory.Exists(_Folder) Then Directory.Delete(_Folder, True)
  End Sub

  Private Shared Function WordDocument(pName As String, pText As String, pFileType As FileType) As CreateReportDocumentAction
    Dim lReport As New MicrosoftWordReport With {.Name = pName}
    lReport.Templates.Add(New ReportTemplate With {.Name = "Template", .Content = DocumentLooks.WordTemplate(pText)})
    Return DocumentsFixture.CreateDocument(pName, lReport, pFileType)
  End Function

  Private Shared Function Document(pName As String) As ContentReference
    Return New ContentReference With {.ContentType = ContentReference.ContentReferenceContentType.ReportDocument, .ContentName = pName}
  End Function

  Private Shared Function AddTo(pCollection As String, pDocument As String) As AddContentToFileCollectionAction
    Return New AddContentToFileCollectionAction With {.FileCollectionName = pCollection, .ContentReference = Document(pDocument), .FileName = Expression.FromConstant(pDocument)}
  End Function

  <Fact>
  Public Sub MergesAFileCollectionIntoOnePdf()
    Dim lContext = DocumentsFixture.Run(WordDocument("First", "First part", FileType.AdobePdfDocument), WordDocument("Second", "Second part", FileType.AdobePdfDocument),
                                        New CreateFileCollectionAction With {.Name = "Parts"}, AddTo("Parts", "First"), AddTo("Parts", "Second"),
                                        New MergeFileCollectionContentAction With {.FileCollectionName = "Parts", .FileType = FileType.AdobePdfDocument, .NewReportDocumentName = "Merged", .NewReportDocumentTitle = Expression.FromConstant("Merged")})
    Dim lMerged = lContext.GetReportDocument("Merged")
    Assert.Matches("Pages:\s+2\n", DocumentLooks.PdfInfo(lMerged.Content))
    Assert.Matches("(?s)First part.*Second part", DocumentLooks.PdfText(lMerged.Content))
  End Sub

  <Fact>
  Public Sub AddingAFileOfTheSameNameTwiceFails()
    Dim lException = Assert.ThrowsAny(Of Exception)(Sub() DocumentsFixture.Run(WordDocument("First", "First part", FileType.MicrosoftWordDocument), New CreateFileCollectionAction With {.Name = "Parts"}, AddTo("Parts", "First"), AddTo("Parts", "First")))
    Assert.Contains("A file name 'First.docx' already exists in file collection 'Parts'.", lException.ToString())
  End Sub

  <Fact>
  Public Sub SavesAZippedFileCollection()
    Dim lPath = Path.Combine(_Folder, "Parts")
    DocumentsFixture.Run(WordDocument("First", "First part", FileType.MicrosoftWordDocument), WordDocument("Second", "Second part", FileType.AdobePdfDocument),
                         New CreateFileCollectionAction With {.Name = "Parts"}, AddTo("Parts", "First"), AddTo("Parts", "Second"),
                         New SaveContentToFileSystemAction With {.ContentReference = New ContentReference With {.ContentType = ContentReference.ContentReferenceContentType.ZippedFileCollection, .ContentName = "Parts"}, .OutputPath = Expression.FromConstant(lPath)})
    Using lZip = Compression.ZipFile.OpenRead(lPath & ".zip")
      Assert.Equal({"First.docx", "Second.pdf"}, lZip.Entries.Select(Function(e) e.FullName).OrderBy(Function(n) n).ToArray())
    End Using
  End Sub

  <Fact>
  Public Sub ConvertsAWordDocumentToPdf()
    Dim lContext = DocumentsFixture.Run(WordDocument("Letter", "Dear reader", FileType.MicrosoftWordDocument),
                                        New ConvertContentAction With {.ContentReference = Document("Letter"), .NewReportDocumentName = "Pdf", .TargetFileType = FileType.AdobePdfDocument})
    Dim lPdf = lContext.GetReportDocument("Pdf")
    Assert.Equal(FileType.AdobePdfDocument, lPdf.FileType)
    Assert.Contains("Dear reader", DocumentLooks.PdfText(lPdf.Content))
  End Sub

  <Fact>
  Public Sub SplitsAPdfIntoOneImagePerPage()
    DocumentsFixture.Run(WordDocument("First", "First part", FileType.AdobePdfDocument), WordDocument("Second", "Second part", FileType.AdobePdfDocument),
                         New CreateFileCollectionAction With {.Name = "Parts"}, AddTo("Parts", "First"), AddTo("Parts", "Second"),
                         New MergeFileCollectionContentAction With {.FileCollectionName = "Parts", .FileType = FileType.AdobePdfDocument, .NewReportDocumentName = "Merged", .NewReportDocumentTitle = Expression.FromConstant("Merged")},
                         New SaveSplittedReportDocumentToFileSystemAction With {.ReportDocumentName = "Merged", .TargetFileType = FileType.PngImage, .Dpi = 50, .OutputPath = Expression.FromCode("""" & _Folder & "/Page"" & [PageNumber].ToString()")})
    Assert.Equal({"Page1.png", "Page2.png"}, Directory.GetFiles(_Folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n).ToArray())
    DocumentLooks.AssertImage(File.ReadAllBytes(Path.Combine(_Folder, "Page2.png")))
  End Sub

End Class
