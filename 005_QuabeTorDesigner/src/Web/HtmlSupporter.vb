' Converts plain text to and from HTML-escaped text, converts images to and from PNG data URIs,
' and reads or replaces the body of an HTML document through HtmlAgilityPack.
' ConvertImageSourcesToBase64ImageSources rewrites img tags with ConvertFromBase64ImageSource and
' ConvertToBase64ImageSource. GetBody builds on GetBodyNode, and PatchBody writes a body back into
' a full document. All methods are shared and keep no state between calls.
Imports System.Drawing
Imports System.IO
Imports System.Net

Namespace Web
Friend Class HtmlSupporter

#Region "Methods"

    Friend Shared Function ConvertTextToHtml(ByVal pText As String) As String
        Dim pResult As String = pText

        pResult = WebUtility.HtmlEncode(pResult)
        ' Newlines are swapped after encoding, so the inserted <br/> tags are not escaped
        ' themselves.
        pResult = pResult.Replace(Environment.NewLine, "<br/>")

        ' For Each walks the string as it was when the loop began, so reassigning pResult inside
        ' does not disturb the loop; Replace changes every occurrence at once, e.g. U+20AC becomes
        ' "&#x20AC;".
        For Each pChar In pResult
            If AscW(pChar) <= Byte.MaxValue Then Continue For
            pResult = pResult.Replace(pChar.ToString(), "&#x" & AscW(pChar).ToString("X") & ";")
        Next

        Return pResult
    End Function

    Friend Shared Function ConvertHtmlToText(ByVal pHtml As String) As String
        Dim pResult As String = String.Empty

        ' Only the exact "<br/>" form is turned back into a newline, and this happens before
        ' decoding, so escaped text such as "&lt;br/&gt;" stays literal text.
        pResult = pHtml.Replace("<br/>", Environment.NewLine)
        pResult = WebUtility.HtmlDecode(pResult)

        Return pResult
    End Function

    Friend Shared Function ConvertFromBase64ImageSource(ByVal pSource As String) As Image
        Dim pBuffer As Byte()
        Dim pResult As Image = Nothing

        ' Everything up to the first comma (the data URI header) is dropped; with no comma,
        ' IndexOf gives -1, so the whole string is decoded.
        pBuffer = Convert.FromBase64String(pSource.Substring(pSource.IndexOf(",") + 1))

        Using pMemoryStream As New MemoryStream()
            pMemoryStream.Write(pBuffer, 0, pBuffer.Length)
            pMemoryStream.Position = 0
            ' The image is copied into a new Bitmap because an image loaded from a stream needs
            ' that stream to stay open, and this stream is disposed on return.
            Using pImage As Image = Image.FromStream(pMemoryStream)
                pResult = New Bitmap(pImage)
            End Using
        End Using

        Return pResult
    End Function

    Friend Shared Function ConvertToBase64ImageSource(ByVal pImage As Image) As String
        Dim pBuffer As Byte() = Nothing

        Using pMemoryStream As New MemoryStream()
            pImage.Save(pMemoryStream, Imaging.ImageFormat.Png)
            pBuffer = pMemoryStream.ToArray()
        End Using

        Return "data:image/png;base64," & Convert.ToBase64String(pBuffer)
    End Function

    Friend Shared Function ConvertImageSourcesToBase64ImageSources(ByVal pHtmlCode As String, ByRef pChanges As Boolean) As String
        Dim pHtmlDocument As HtmlAgilityPack.HtmlDocument = Nothing
        Dim pSource As String = String.Empty
        Dim pUri As Uri = Nothing
        Dim pImage As Image = Nothing
        Dim pFile As String = String.Empty

        pHtmlDocument = New HtmlAgilityPack.HtmlDocument()
        pHtmlDocument.LoadHtml(pHtmlCode)
        ' One temporary path is shared by every download in the loop and is deleted after each
        ' image.
        pFile = Path.GetTempPath & "\" & Guid.NewGuid.ToString & ".dat"
        pChanges = False

        For Each pHtmlNode In pHtmlDocument.DocumentNode.Descendants

            If pHtmlNode.Name <> "img" Then Continue For

            ' The src value is unescaped before the prefix checks and before it is parsed as a
            ' Uri.
            pSource = Uri.UnescapeDataString(pHtmlNode.GetAttributeValue(Of String)("src", String.Empty))

            If pSource.ToLower.StartsWith("data:image/png;base64,") Then
                ' The image is already a PNG image
            Else
                Try

                    ' Data URIs in other image formats are decoded here and then re-encoded as PNG
                    ' below.
                    If pSource.ToLower().StartsWith("data:image/") Then
                        pImage = ConvertFromBase64ImageSource(pSource)
                    Else

                        ' A relative or malformed source throws here and is handled by the Catch
                        ' below.
                        pUri = New Uri(pSource)

                        If pUri.IsFile Then
                            pImage = Image.FromFile(pUri.LocalPath)
                        Else
                            My.Computer.Network.DownloadFile(pUri, pFile)
                            pImage = Image.FromFile(pFile)
                        End If

                    End If

                Catch pException As Exception
                    ' On any failure the node is skipped and keeps its original src.
                    If File.Exists(pFile) Then File.Delete(pFile)
                    Continue For
                End Try

                pHtmlNode.SetAttributeValue("src", ConvertToBase64ImageSource(pImage))
                pImage.Dispose()
                ' pChanges ends up True when at least one img tag was rewritten.
                pChanges = True

                If File.Exists(pFile) Then File.Delete(pFile)
            End If
        Next

        Return pHtmlDocument.DocumentNode.OuterHtml
    End Function

    ''' <summary>Returns the body block of the specified HTML code.</summary>
    ''' <param name="pHtmlCode">The HTML code to process.</param>
    ''' <returns>The body of the HTML code or the full code if no body block was declared.</returns>
    Friend Shared Function GetBody(ByVal pHtmlCode As String) As String
        Dim pResult As String
        Dim pHtmlNode As HtmlAgilityPack.HtmlNode = Nothing

        pHtmlNode = GetBodyNode(pHtmlCode)

        If pHtmlNode Is Nothing Then
            pResult = pHtmlCode
        Else
            pResult = pHtmlNode.InnerHtml
        End If

        Return pResult
    End Function

    Friend Shared Function GetBodyNode(ByVal pHtmlCode As String) As HtmlAgilityPack.HtmlNode
        Dim pHtmlDocument As New HtmlAgilityPack.HtmlDocument()

        pHtmlDocument.LoadHtml(pHtmlCode)

        ' Returns Nothing when the document has no body element, which GetBody treats as "use the
        ' whole code".
        Return pHtmlDocument.DocumentNode.SelectSingleNode("//body")
    End Function

    Friend Shared Function PatchBody(ByVal pDocumentHtmlCode As String, ByVal pBodyHtmlCode As String) As String
        Dim pHtmlDocument As New HtmlAgilityPack.HtmlDocument()
        Dim pHtmlBodyNode As HtmlAgilityPack.HtmlNode = Nothing

        pHtmlDocument.LoadHtml(pDocumentHtmlCode)
        pHtmlBodyNode = pHtmlDocument.DocumentNode.SelectSingleNode("//body")

        If pHtmlBodyNode Is Nothing Then
            ' A missing body is created and appended at the document root, so the result always
            ' contains one.
            pHtmlBodyNode = pHtmlDocument.CreateElement("body")
            pHtmlDocument.DocumentNode.AppendChild(pHtmlBodyNode)
        End If

        ' A Nothing body is written as an empty body.
        pHtmlBodyNode.InnerHtml = If(pBodyHtmlCode Is Nothing, String.Empty, pBodyHtmlCode)

        Return pHtmlDocument.DocumentNode.OuterHtml
    End Function

#End Region

End Class
End Namespace
