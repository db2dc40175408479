Imports Newtonsoft.Json

Namespace Microsoft.Graph

  Public Enum BodyType
    Text = 0
    Html = 1
  End Enum

  Public Class ItemBody
    Public Property Content As String
    Public Property ContentType As BodyType?
  End Class

  Public Class EmailAddress
    Public Property Address As String
    Public Property Name As String
  End Class

  Public Class Recipient
    Public Property EmailAddress As EmailAddress
  End Class

  Public Class InternetMessageHeader
    Public Property Name As String
    Public Property Value As String
  End Class

  Public Class Attachment
    Public Property Name As String
    Public Property ContentType As String
  End Class

  Public Class FileAttachment
    Inherits Attachment
    Public Property ContentBytes As Byte()
    Public Property ContentId As String
  End Class

  Public Interface IMessageAttachmentsCollectionPage
    Inherits IList(Of Attachment)
  End Interface

  Public Class MessageAttachmentsCollectionPage
    Inherits List(Of Attachment)
    Implements IMessageAttachmentsCollectionPage
  End Class

  Public Class Message
    Public Property Subject As String
    Public Property Body As ItemBody
    Public Property IsReadReceiptRequested As Boolean?
    Public Property IsDeliveryReceiptRequested As Boolean?
    Public Property InternetMessageHeaders As IEnumerable(Of InternetMessageHeader)
    Public Property ToRecipients As IEnumerable(Of Recipient)
    Public Property CcRecipients As IEnumerable(Of Recipient)
    Public Property BccRecipients As IEnumerable(Of Recipient)
    Public Property ReplyTo As IEnumerable(Of Recipient)
    Public Property Attachments As IMessageAttachmentsCollectionPage
  End Class

  Public Class GraphServiceUsersCollectionRequestBuilder
    Private ReadOnly _Client As GraphServiceClient
    Friend Sub New(pClient As GraphServiceClient)
      _Client = pClient
    End Sub

    Default Public ReadOnly Property Item(id As String) As IUserRequestBuilder
      Get
        Return New UserRequestBuilder(_Client, id)
      End Get
    End Property
  End Class

  Public Interface IUserRequestBuilder
    Function SendMail(message As Message, saveToSentItems As Boolean?) As IUserSendMailRequestBuilder
  End Interface

  Public Interface IUserSendMailRequestBuilder
    Function Request() As IUserSendMailRequest
  End Interface

  Public Interface IUserSendMailRequest
    Function PostAsync() As Task
  End Interface

  ''' <summary>Sending writes the message as JSON into the sender's mail folder.</summary>
  Friend Class UserRequestBuilder
    Implements IUserRequestBuilder, IUserSendMailRequestBuilder, IUserSendMailRequest

    Private Shared _Counter As Integer = 0
    Private ReadOnly _Client As GraphServiceClient
    Private ReadOnly _UserId As String
    Private _Message As Message

    Friend Sub New(pClient As GraphServiceClient, pUserId As String)
      _Client = pClient
      _UserId = pUserId
    End Sub

    Public Function SendMail(message As Message, saveToSentItems As Boolean?) As IUserSendMailRequestBuilder Implements IUserRequestBuilder.SendMail
      _Message = message
      Return Me
    End Function

    Public Function Request() As IUserSendMailRequest Implements IUserSendMailRequestBuilder.Request
      Return Me
    End Function

    Public Function PostAsync() As Task Implements IUserSendMailRequest.PostAsync
      LocalTenant.Authenticate(_Client)
      If String.IsNullOrWhiteSpace(_UserId) Then Throw New ServiceException("The sender is empty.")
      If _Message Is Nothing Then Throw New ServiceException("There is no message to send.")
      Dim lFolder = Path.Combine(LocalTenant.RootPath, "mail", LocalTenant.SafeName(_UserId))
      Directory.CreateDirectory(lFolder)
      Dim lNumber = Threading.Interlocked.Increment(_Counter)
      Dim lFile = Path.Combine(lFolder, DateTime.UtcNow.ToString("yyyyMMdd'T'HHmmssfff") & "-" & lNumber.ToString() & ".json")
      File.WriteAllText(lFile, JsonConvert.SerializeObject(_Message, Formatting.Indented))
      Return Task.CompletedTask
    End Function
  End Class

End Namespace
