' Abstract persisted e-mail server whose subclasses supply the actual delivery and say whether
' sender and reply-to addresses apply. SendMessage fills in missing addresses from the server,
' converts embedded HTML content, records metrics and retries Send with a pause until it succeeds
' or the retry limit is passed. GetDefault picks a server in this order: the only stored one, then
' the workspace default, then the server configuration default. SendTestEMail wraps SendMessage
' and reports failure through a ByRef exception instead of throwing.
Imports QuabeTor.Server.Communication
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Services

Namespace Persistency.Entities

  Friend MustInherit Class EMailServer
    Inherits RootEntity

    ''' <summary>
    ''' Any exception thrown here is caught by SendMessage and counts as one failed attempt.
    ''' </summary>
    Protected MustOverride Sub Send(pMessage As EMailMessage)

    <EntityProperty(EntityPropertyFeature.Indexed)>
    Friend Property Name As String = String.Empty
    <EntityProperty()>
    Friend Property SenderEMailAddress As String = String.Empty
    <EntityProperty()>
    Friend Property ReplyToEMailAddress As String = String.Empty
    <EntityProperty()>
    Friend Property MaximumNumberOfRetries As Int16 = 0
    <EntityProperty()>
    Friend Property DelayBetweenRetries As TimeSpan = TimeSpan.FromMinutes(1)

    Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)
      If (Name = String.Empty) Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Name"))
      ' Address format is checked only for servers that report support for these addresses.
      If (SupportsSenderAndReplyToEMailAddresses()) Then
        If Not (EMailSupporter.IsValidEMailAddress(SenderEMailAddress)) Then pResult.AddValidationMessage(CreatePropertyMustHaveCorrectFormatValidationMessage("SenderEMailAddress"))
        If Not (EMailSupporter.IsValidEMailAddress(ReplyToEMailAddress)) Then pResult.AddValidationMessage(CreatePropertyMustHaveCorrectFormatValidationMessage("ReplyToEMailAddress"))
      End If
    End Sub

    ''' <summary>
    ''' If exactly one server is stored, it is returned even when the workspace names a different
    ''' default.
    ''' </summary>
    Friend Shared Function GetDefault(Optional pWorkspace As Workspace = Nothing) As EMailServer
      Dim lEMailServers As IEnumerable(Of EMailServer) = Nothing
      lEMailServers = Runtime.RuntimeContext.Repository.QueryEntities(Of EMailServer)()
      If (lEMailServers.Count = 1) Then
        Return lEMailServers.First()
      ElseIf (pWorkspace IsNot Nothing) AndAlso (pWorkspace.DefaultEMailServer IsNot Nothing) Then
        Return pWorkspace.DefaultEMailServer
      Else
        Dim lServerConfiguration As ServerConfiguration = ServerConfiguration.Read
        If (lServerConfiguration.DefaultEMailServer Is Nothing) Then
          Throw New Exception("There is no e-mail server configured or more than one e-mail server is configured " &
                              "and no default e-mail server is set in the server configuration.")
        Else
          Return lServerConfiguration.DefaultEMailServer
        End If
      End If
    End Function

    Friend Sub SendMessage(pMessage As EMailMessage)
      Dim lNumberOfRetries As Int16 = 0
      Dim lAttachmentsSizeInBytes As Long = 0
      Dim lRecipientsCount As Integer = 0
      ' Addresses already set on the message are kept, and only empty ones take the server's
      ' values.
      If (pMessage.SenderEMailAddress = String.Empty) Then pMessage.SenderEMailAddress = SenderEMailAddress
      If (pMessage.ReplyToEMailAddress = String.Empty) Then pMessage.ReplyToEMailAddress = ReplyToEMailAddress
      EMailMessage.ConvertHtmlBodyEmbeddedContentToLinkedResources(pMessage)
      ' Size and recipient count are computed once, so every attempt reports the same figures.
      lAttachmentsSizeInBytes = pMessage.Attachments.Sum(Function(pAttachment) pAttachment.Content.Length)
      lRecipientsCount = pMessage.ToEMailAddresses.Count + pMessage.CcEmailAddresses.Count + pMessage.BccEMailAddresses.Count
      Do
        Try
          ' Metrics are recorded before each attempt with its retry number, so failed attempts are
          ' counted too.
          Services.Metrics.Monitoring.Instance.IncrementEmailSentMetrics(lNumberOfRetries, Me.GetType().Name, lRecipientsCount, pMessage.Attachments.Count, lAttachmentsSizeInBytes)
          Send(pMessage)
          Exit Do
        Catch lEx As Exception
          lNumberOfRetries += 1S
          ' With MaximumNumberOfRetries = 2, the third failure gives lNumberOfRetries = 3 > 2 and
          ' rethrows, after three Send calls and two pauses.
          If (lNumberOfRetries > MaximumNumberOfRetries) Then Throw
          ' The calling thread is blocked for the whole delay.
          System.Threading.Thread.Sleep(DelayBetweenRetries)
        End Try
      Loop
    End Sub

    ''' <summary>
    ''' Returns True on success without touching pException, and on failure returns False with the
    ''' caught exception.
    ''' </summary>
    Friend Function SendTestEMail(pToEMailAddress As String, ByRef pException As Exception) As Boolean
      Dim lTestEMail As EMailMessage = Nothing
      Try
        lTestEMail = New EMailMessage()
        lTestEMail.Subject = "Mail & Deploy Test E-Mail"
        lTestEMail.Body = "This is a Mail & Deploy test e-mail."
        lTestEMail.BodyIsHtml = False
        lTestEMail.ToEMailAddresses.Add(pToEMailAddress)
        SendMessage(lTestEMail)
        Return True
      Catch lEx As Exception
        pException = lEx
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Controls whether CollectValidationMessages checks the sender and reply-to formats.
    ''' </summary>
    Friend MustOverride Function SupportsSenderAndReplyToEMailAddresses() As Boolean

  End Class

End Namespace
