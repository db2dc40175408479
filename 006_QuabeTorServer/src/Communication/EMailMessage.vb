' Holds the data for one outgoing e-mail: subject, body and HTML flag, sender and reply-to
' addresses, recipient lists, attachments, linked resources and custom headers. The collections
' are created once and exposed as read-only references, so callers fill them in place. The shared
' conversion method rewrites an HTML body so that each image with supported embedded data becomes
' a PNG linked resource, referenced from its img tag by a cid: URI.
Imports System.Drawing.Imaging
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Web

Namespace Communication
    ''' <summary>
    ''' Determines an e-mail message.
    ''' Attachments work with both plain-text and HTML bodies. However, linked resources, which must be referenced from within the body, only work with HTML-formatted bodies.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class EMailMessage

#Region "Properties"

        ''' <summary>
        ''' String properties default to empty strings rather than Nothing, so comparisons with
        ''' String.Empty work without null checks.
        ''' </summary>
        Friend Property Subject As String = String.Empty
        Friend Property Body As String = String.Empty
        Friend Property BodyIsHtml As Boolean = False
        Friend Property SenderEMailAddress As String = String.Empty
        Friend Property ReplyToEMailAddress As String = String.Empty
        Private _ToEMailAddresses As New List(Of String)
        Private _CcEmailAddresses As New List(Of String)
        Private _BccEMailAddresses As New List(Of String)
        Private _Attachments As New List(Of EMailMessageAttachment)
        Private _LinkedResources As New List(Of EMailMessageLinkedResource)
        Private _CustomHeaders As New Dictionary(Of String, String)

        ''' <summary>
        ''' The list reference cannot be replaced; recipients are added to the returned list
        ''' directly.
        ''' </summary>
        Friend ReadOnly Property ToEMailAddresses As List(Of String)
            Get
                Return _ToEMailAddresses
            End Get
        End Property

        Friend ReadOnly Property CcEmailAddresses As List(Of String)
            Get
                Return _CcEmailAddresses
            End Get
        End Property

        Friend ReadOnly Property BccEMailAddresses As List(Of String)
            Get
                Return _BccEMailAddresses
            End Get
        End Property

        Friend ReadOnly Property Attachments As List(Of EMailMessageAttachment)
            Get
                Return _Attachments
            End Get
        End Property

        Friend ReadOnly Property LinkedResources As List(Of EMailMessageLinkedResource)
            Get
                Return _LinkedResources
            End Get
        End Property

        Friend ReadOnly Property CustomHeaders As Dictionary(Of String, String)
            Get
                Return _CustomHeaders
            End Get
        End Property


#End Region

#Region "Methods"

        ''' <summary>
        ''' Does nothing unless BodyIsHtml is True and Body is non-empty; otherwise it converts
        ''' images one at a time and writes the rewritten HTML back into pMessage.Body.
        ''' </summary>
        Friend Shared Sub ConvertHtmlBodyEmbeddedContentToLinkedResources(ByVal pMessage As EMailMessage)
            Dim mHtmlDocument As HtmlDocument = Nothing
            Dim mImage As HtmlDocument.DocumentImgElement = Nothing

            If pMessage.BodyIsHtml AndAlso pMessage.Body <> String.Empty Then
                mHtmlDocument = New HtmlDocument
                mHtmlDocument.SetHtmlCode(pMessage.Body)

                ' Each pass searches the whole document again, because the re-parse at the end of
                ' a pass produces fresh elements; the loop ends when a pass finds no img with a
                ' supported embedded image.
                Do
                    mImage = Nothing

                    For Each img As HtmlDocument.DocumentImgElement In mHtmlDocument.RootElement.GetAllChildren(Of HtmlDocument.DocumentImgElement)()
                        If img.HasSupportedEmbeddedImage Then
                            mImage = img
                            Exit For
                        End If
                    Next

                    If mImage IsNot Nothing Then
                        Dim mStyle As CssStyle = mImage.GetInlineStyle()

                        ' Only pixel lengths are copied into width and height attributes,
                        ' formatted with the invariant culture so the digits carry no
                        ' culture-specific separators.
                        If mStyle.WidthProperty IsNot Nothing AndAlso mStyle.WidthProperty.Type = CssStyleLengthValueProperty.LengthType.Pixels Then
                            mImage.SetAttribute("width", Convert.ToInt32(mStyle.WidthProperty.Value).ToString(Globalization.CultureInfo.InvariantCulture))
                        End If

                        If mStyle.HeightProperty IsNot Nothing AndAlso mStyle.HeightProperty.Type = CssStyleLengthValueProperty.LengthType.Pixels Then
                            mImage.SetAttribute("height", Convert.ToInt32(mStyle.HeightProperty.Value).ToString(Globalization.CultureInfo.InvariantCulture))
                        End If

                        mStyle = Nothing

                        ' The image is re-encoded as PNG whatever its source format; Last is this
                        ' resource because it was added just before.
                        pMessage.LinkedResources.Add(New EMailMessageLinkedResource(ImageSupporter.ConvertToBytes(mImage.GetEmbeddedImage, ImageFormat.Png), "image/png"))
                        ' The src becomes "cid:" followed by the resource's GUID, matching the
                        ' Content-ID of the resource just added.
                        mImage.SetAttribute("src", pMessage.LinkedResources.Last.ContentUri.ToString)
                        ' Re-parses the edited HTML so the next pass searches the updated markup.
                        mHtmlDocument.SetHtmlCode(mHtmlDocument.GetHtmlCode)
                    Else
                        Exit Do
                    End If
                Loop

                'update message body
                pMessage.Body = mHtmlDocument.GetHtmlCode
            End If
        End Sub

#End Region

    End Class
End Namespace
