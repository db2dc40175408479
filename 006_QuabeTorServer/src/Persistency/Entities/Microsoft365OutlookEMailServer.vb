' Sends outgoing mail through Microsoft Graph, signing in as an app registration with a tenant id,
' client id and client secret. CollectValidationMessages requires all three settings. Send maps
' the framework's EMailMessage onto a Graph Message: body and body type, custom headers (two of
' which become receipt flags), trimmed To, Cc, Bcc and Reply-To recipients, and file and inline
' attachments. It then posts the message as the sender's mailbox and blocks until the request
' finishes. The entity reports that it supports separate sender and reply-to addresses.
Imports Azure.Identity
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports Microsoft.Graph

Namespace Persistency.Entities
  Friend Class Microsoft365OutlookEMailServer : Inherits EMailServer
    'constructor
    Public Sub New()
      MyBase.new()
      Me.TenantId = String.Empty
      Me.ClientId = String.Empty
      ' The secret starts as an encrypted empty string rather than Nothing, so the validation
      ' check on ClientSecret.PlainText has an object to read on a new entity.
      Me.ClientSecret = EncryptedString.FromPlainText(String.Empty)
    End Sub
    '$ClientId
    <EntityProperty()>
    Friend Property ClientId As String
    '$ClientSecret
    <EntityProperty(EntityPropertyFeature.InternalSecret)>
    Friend Property ClientSecret As EncryptedString
    '$TenantId
    <EntityProperty()>
    Friend Property TenantId As String
    'methods
    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)
      ' Each empty setting adds its own message after the base checks, so a fresh entity reports
      ' all three missing values together.
      If Me.TenantId = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(TenantId)))
      If Me.ClientId = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(ClientId)))
      If Me.ClientSecret.PlainText = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(ClientSecret)))
    End Sub
    Private Shared Function TrimEmail(ByVal pEmailAddress As String)
      Return pEmailAddress?.Trim()
    End Function
    Friend Overrides Function GetCaption() As Localization.LocalizableString
      ' Fills the localized caption phrase for this entity type with the entity's Name as its only
      ' argument.
      Return New Localization.LocalizableString(Localization.LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType()), {Me.Name})
    End Function
    Protected Overrides Sub Send(ByVal pMessage As Communication.EMailMessage)
      Dim lClient As GraphServiceClient = Nothing
      Dim lClientSecretCredential As ClientSecretCredential = Nothing
      Dim lMessage As Message = Nothing
      Dim lEmailAddress As Recipient = Nothing
      Dim lEmailAddresses As List(Of Recipient) = Nothing
      Dim lAttachment As FileAttachment = Nothing
      Dim lHeaders As New List(Of InternetMessageHeader)
      'create the ClientSecretCredential using the tenant Id (directory Id), client Id and client secret. 
      lClientSecretCredential = New Azure.Identity.ClientSecretCredential(Me.TenantId, Me.ClientId, Me.ClientSecret.PlainText)
      'create the GraphServiceClient using the credential. 
      lClient = New GraphServiceClient(lClientSecretCredential, Nothing)
      ' A new credential and client are built on every call, so changed settings apply to the next
      ' send.
      lMessage = New Message
      lMessage.Subject = pMessage.Subject
      lMessage.Body = New ItemBody
      lMessage.Body.Content = pMessage.Body
      If pMessage.BodyIsHtml Then
        lMessage.Body.ContentType = BodyType.Html
      Else
        lMessage.Body.ContentType = BodyType.Text
      End If
      ' Keys are compared case-insensitively through ToLower. "Return-Receipt-To" and
      ' "Disposition-Notification-To" only switch on the delivery and read receipt flags, and
      ' their values are dropped. Every other header is copied over as a name and value pair.
      For Each ltHeader In pMessage.CustomHeaders
        If ltHeader.Key.ToLower() = "return-receipt-to" Then
          lMessage.IsDeliveryReceiptRequested = True
        ElseIf ltHeader.Key.ToLower() = "disposition-notification-to" Then
          lMessage.IsReadReceiptRequested = True
        Else
          lHeaders.Add(New InternetMessageHeader)
          lHeaders.Last.Name = ltHeader.Key
          lHeaders.Last.Value = ltHeader.Value
        End If
      Next
      ' InternetMessageHeaders is set only when at least one header is left, so a message whose
      ' only headers are receipt headers carries no custom headers.
      If lHeaders.Count > 0 Then lMessage.InternetMessageHeaders = lHeaders
      ' Each recipient list is a new List assigned even when empty; the To, Cc and Bcc blocks
      ' differ only in their source and target.
      lEmailAddresses = New List(Of Recipient)
      For Each lEmailAddressString In pMessage.ToEMailAddresses
        lEmailAddress = New Recipient
        lEmailAddress.EmailAddress = New EmailAddress
        lEmailAddress.EmailAddress.Address = TrimEmail(lEmailAddressString)
        lEmailAddresses.Add(lEmailAddress)
      Next
      lMessage.ToRecipients = lEmailAddresses
      lEmailAddresses = New List(Of Recipient)
      For Each lEmailAddressString In pMessage.CcEmailAddresses
        lEmailAddress = New Recipient
        lEmailAddress.EmailAddress = New EmailAddress
        lEmailAddress.EmailAddress.Address = TrimEmail(lEmailAddressString)
        lEmailAddresses.Add(lEmailAddress)
      Next
      lMessage.CcRecipients = lEmailAddresses
      lEmailAddresses = New List(Of Recipient)
      For Each lEmailAddressString In pMessage.BccEMailAddresses
        lEmailAddress = New Recipient
        lEmailAddress.EmailAddress = New EmailAddress
        lEmailAddress.EmailAddress.Address = TrimEmail(lEmailAddressString)
        lEmailAddresses.Add(lEmailAddress)
      Next
      lMessage.BccRecipients = lEmailAddresses
      ' Reply-To always gets exactly one entry, built from ReplyToEMailAddress.
      lEmailAddresses = New List(Of Recipient)
      lEmailAddress = New Recipient
      lEmailAddress.EmailAddress = New EmailAddress
      lEmailAddress.EmailAddress.Address = TrimEmail(pMessage.ReplyToEMailAddress)
      lEmailAddresses.Add(lEmailAddress)
      lMessage.ReplyTo = lEmailAddresses
      ' The collection is created only when there is something to add. The two loops below rely on
      ' it, and they only run when their counts are non-zero.
      If pMessage.Attachments.Count > 0 OrElse pMessage.LinkedResources.Count > 0 Then lMessage.Attachments = New MessageAttachmentsCollectionPage
      For Each lAttachmentEntry In pMessage.Attachments
        lAttachment = New FileAttachment
        lAttachment.Name = lAttachmentEntry.Name
        lAttachment.ContentBytes = lAttachmentEntry.Content
        lMessage.Attachments.Add(lAttachment)
      Next
      ' Linked resources become inline attachments. ContentId doubles as the file name, so the
      ' HTML body can refer to them by content id, and their media type is carried over. Regular
      ' attachments get no content type.
      For Each lResource In pMessage.LinkedResources
        lAttachment = New FileAttachment
        lAttachment.Name = lResource.ContentId
        lAttachment.ContentId = lResource.ContentId
        lAttachment.ContentBytes = lResource.Content
        lAttachment.ContentType = lResource.ContentMediaType
        lMessage.Attachments.Add(lAttachment)
      Next
      ' The message is sent from the trimmed sender's mailbox. Passing Nothing for saveToSentItems
      ' leaves the service default. Wait blocks the caller, and a failure surfaces as an
      ' AggregateException.
      lClient.Users(TrimEmail(pMessage.SenderEMailAddress)).SendMail(lMessage, Nothing).Request().PostAsync().Wait()
    End Sub
    ''' <summary>
    ''' Send honours both the sender and the reply-to address, so this returns True.
    ''' </summary>
    Friend Overrides Function SupportsSenderAndReplyToEMailAddresses() As Boolean
      Return True
    End Function
  End Class
End Namespace
