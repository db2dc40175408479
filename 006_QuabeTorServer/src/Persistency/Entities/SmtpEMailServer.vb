' Sends e-mail through an SMTP server whose host, port, TLS choice and optional credentials are
' stored as entity properties. Send maps one EMailMessage onto a MailMessage: UTF-8 subject and
' body, a plain-text view, an extra HTML view with inline linked resources when the body is HTML,
' attachments, sender, reply-to and recipients. It then delivers the message synchronously. Beyond
' the base checks, validation requires only a non-empty host.
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Text
Imports QuabeTor.Server.Communication
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Network
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Web

Namespace Persistency.Entities

  Friend Class SmtpEMailServer : Inherits EMailServer

#Region "Properties"

    <EntityProperty>
    Friend Property Host As String = String.Empty

    ''' <summary>
    ''' Defaults to the standard SMTP port 25; as an Int16 it holds values up to 32767.
    ''' </summary>
    <EntityProperty>
    Friend Property Port As Int16 = 25

    <EntityProperty>
    Friend Property SecurityProtocol As NetworkSecurityProtocol = NetworkSecurityProtocol.None

    <EntityProperty>
    Friend Property UseCredentials As Boolean = False

    <EntityProperty>
    Friend Property Credentials As Credentials = Nothing

#End Region

#Region "Validation"

    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      If Me.Host = String.Empty Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.Host)))
      End If

    End Sub

#End Region

    Friend Overrides Function GetCaption() As LocalizableString
      ' Combines the caption phrase for the runtime entity type with this server's Name.
      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType()), CType(Me.Name, LocalizableString))
    End Function

    Protected Overrides Sub Send(pMessage As EMailMessage)

      Dim lAlternativeBodyView As AlternateView = Nothing
      Dim lBodyAsHtmlView As AlternateView = Nothing

      ' Disposing the message releases the views, attachments and memory streams built below, and
      ' disposing the client ends its connection.
      Using lEngine As SmtpClient = New SmtpClient(Me.Host, Me.Port)

        Using lMessage As MailMessage = New MailMessage()

          With lEngine

            ' None turns SSL off and each TLS option turns it on; any other value leaves the
            ' client's default.
            Select Case Me.SecurityProtocol
                Case NetworkSecurityProtocol.None
                  .EnableSsl = False
                Case NetworkSecurityProtocol.Tls10, NetworkSecurityProtocol.TLS12, NetworkSecurityProtocol.Tls11
                  .EnableSsl = True
            End Select

            ' When enabled, Credentials must be set, because its username and plain-text password
            ' are read directly.
            If Me.UseCredentials = True Then
              .Credentials() = New NetworkCredential(Me.Credentials.Username, Me.Credentials.Password.PlainText)
            End If

          End With

          With lMessage

            .Subject = pMessage.Subject
            .BodyEncoding = Encoding.UTF8
            .SubjectEncoding = Encoding.UTF8

            .IsBodyHtml = pMessage.BodyIsHtml

            For Each lCustomHeader In pMessage.CustomHeaders

              .Headers.Add(lCustomHeader.Key, lCustomHeader.Value)

            Next

            If (pMessage.BodyIsHtml = True) Then
              ' An HTML body gets a plain-text rendering as the fallback view, tagged as UTF-8
              ' text/plain.
              lAlternativeBodyView = AlternateView.CreateAlternateViewFromString(HtmlSupporter.ConvertHtmlToPlainText(pMessage.Body), Encoding.UTF8, MediaTypeNames.Text.Plain)
            Else
              lAlternativeBodyView = AlternateView.CreateAlternateViewFromString(pMessage.Body)
            End If

            ' Quoted-printable keeps mostly-ASCII text readable while carrying UTF-8 characters
            ' safely.
            lAlternativeBodyView.TransferEncoding = TransferEncoding.QuotedPrintable

            ' The plain view is added before the HTML view because under multipart/alternative the
            ' last part is preferred, so capable clients show HTML.
            Call .AlternateViews.Add(lAlternativeBodyView)

            If (pMessage.BodyIsHtml = True) Then

              lBodyAsHtmlView = AlternateView.CreateAlternateViewFromString(pMessage.Body, Encoding.UTF8, MediaTypeNames.Text.Html)
              lBodyAsHtmlView.TransferEncoding = TransferEncoding.QuotedPrintable

              For Each lLinkedResource In pMessage.LinkedResources

                ' Each resource's bytes become an inline part; its Content-ID lets the HTML
                ' reference it by a cid: link.
                lBodyAsHtmlView.LinkedResources.Add(New LinkedResource(New System.IO.MemoryStream(lLinkedResource.Content)))

                ' Last() picks up the resource just added so it can be configured.
                With lBodyAsHtmlView.LinkedResources.Last()

                  .TransferEncoding = TransferEncoding.Base64
                  .ContentId = lLinkedResource.ContentId
                  .ContentLink = lLinkedResource.ContentUri
                  .ContentType = New ContentType(lLinkedResource.ContentMediaType)

                End With

              Next

              Call .AlternateViews.Add(lBodyAsHtmlView)

            End If

            For Each lAttachment In pMessage.Attachments

              ' Attachments are built from in-memory bytes under the message's file name.
              Call .Attachments.Add(New Attachment(New System.IO.MemoryStream(lAttachment.Content), lAttachment.Name))

            Next

            ' Sender and reply-to come straight from the message, which is why this server reports
            ' support for both.
            .From = New MailAddress(pMessage.SenderEMailAddress)

            .ReplyToList.Add(pMessage.ReplyToEMailAddress)

            For Each lToEMailAddress In pMessage.ToEMailAddresses

              .To.Add(lToEMailAddress)

            Next

            For Each lCcEMailAddress In pMessage.CcEmailAddresses

              .CC.Add(lCcEMailAddress)

            Next

            For Each lBccEMailAddress In pMessage.BccEMailAddresses

              .Bcc.Add(lBccEMailAddress)

            Next

          End With

          ' Nothing is caught, so connection, authentication or delivery failures propagate to the
          ' caller.
          Call lEngine.Send(lMessage)

        End Using

      End Using

    End Sub

    Friend Overrides Function SupportsSenderAndReplyToEMailAddresses() As Boolean
      Return True
    End Function

  End Class

End Namespace
