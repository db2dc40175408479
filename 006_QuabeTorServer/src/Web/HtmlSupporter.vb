' Static helpers convert between plain text, HTML fragments, base64 PNG data URIs and minified
' HTML, with no shared state, so each call stands alone. Text goes to HTML by encoding entities,
' line breaks and characters above 255, and comes back by decoding entities and line breaks. Tag
' stripping works by a raw character scan, and the list builder joins items with plain string
' appends. Image conversions hand the byte work to ImageSupporter.
Imports System.Text
Imports System.Net
Imports HtmlAgilityPack
Imports System.Collections.Immutable
Imports System.Net.Mime.MediaTypeNames
Imports QuabeTor.Server.Extensions
Imports QuabeTor.Server.Data
Imports System.Runtime.CompilerServices
Imports DotNetBrowser
Imports DotNetBrowser.Configuration
Imports System.Drawing
Imports DotNetBrowser.Ui
Imports NUglify

Namespace Web
  Friend Class HtmlSupporter

#Region "Convert.."

    Friend Shared Function ConvertTextToHtml(ByVal pText As String) As String
      Dim result As String = pText

      result = WebUtility.HtmlEncode(result)

      result = result.Replace(Environment.NewLine, "<br/>")

      ' For Each walks the string as it was at loop start, so replacing inside the loop does not
      ' disturb it. Characters above 255 become hex references, e.g. '€' (8364) becomes &#x20AC;.
      For Each c As Char In result
        If AscW(c) > 255 Then
          result = result.Replace(c.ToString, "&#x" & AscW(c).ToString("X") & ";")
        End If
      Next

      result = result.Replace("""", "\""")

      Return result
    End Function

    ''' <summary>
    ''' Only the exact "&lt;br/&gt;" form becomes a line break again, and decoding runs first, so an
    ''' encoded "&amp;lt;br/&amp;gt;" also ends up as a newline.
    ''' </summary>
    Friend Shared Function ConvertHtmlToText(ByVal pHtml As String) As String
      Dim html As String = String.Empty

      html = WebUtility.HtmlDecode(pHtml)

      Return html.Replace("<br/>", Environment.NewLine)
    End Function

    ''' <summary>
    ''' Everything from '&lt;' to '&gt;' is dropped, and the brackets themselves are never kept,
    ''' e.g. "&lt;b&gt;Hi&lt;/b&gt; there" gives "Hi there". Entities stay encoded.
    ''' </summary>
    Friend Shared Function ConvertHtmlToPlainText(ByVal pHtml As String) As String
      Dim html = True
      Dim result As New StringBuilder
      For Each c As Char In pHtml
        If c = "<"c Then
          html = False
        ElseIf c = ">"c Then
          html = True
        ElseIf html Then
          result.Append(c)
        End If
      Next

      Return result.ToString
    End Function

    Friend Shared Function ConvertToEnumerationHtmlCode(ByVal pStrings As IEnumerable(Of String), ByVal pUlCssClassName As String) As String
      ' An empty sequence yields an empty string, not an empty list.
      If pStrings.Count = 0 Then
        Return String.Empty
      Else
        Dim result As String = String.Empty

        Dim seperator As String = String.Empty

        'use "<ul class='...'>"
        result &= "<ul" & If(pUlCssClassName = String.Empty, String.Empty, " class='" & pUlCssClassName & "'") & ">"

        'add strings with ="<li>" + string
        For Each itString In pStrings
          ' Items are neither encoded nor closed, so {"a","b"} with class "x" gives "<ul
          ' class='x'><li>a<br/><li>b</ul>".
          result &= seperator & "<li>" & itString
          seperator = "<br/>"
        Next

        'add last "</ul> "
        result &= "</ul>"

        Return result
      End If
    End Function

    Friend Shared Function ConvertFromBase64ImageSource(ByVal pSource As String) As System.Drawing.Image
      ' Takes the text after the first comma, so a bare base64 string also works: IndexOf returns
      ' -1, and -1 + 1 starts at 0.
      Return ImageSupporter.ConvertToImage(Convert.FromBase64String(pSource.Substring(pSource.IndexOf(",") + 1)))
    End Function

    Friend Shared Function ConvertToBase64ImageSource(ByVal pImage As System.Drawing.Image) As String
      ' Always encodes as PNG, whatever the source image's format was.
      Return "data:image/png;base64," & Convert.ToBase64String(ImageSupporter.ConvertToBytes(pImage, System.Drawing.Imaging.ImageFormat.Png))
    End Function

    Friend Shared Function Minify(ByVal pCode As String) As String

      'minify html
      Dim HtmlResultCode As NUglify.UglifyResult = NUglify.Uglify.Html(pCode)

      ' Only the first error is reported in the exception; the remaining errors are dropped.
      If HtmlResultCode.HasErrors = True Then
        Throw New Exception("HTML minify failed due to error '" & HtmlResultCode.Errors.First.ErrorCode & ": " &
                            HtmlResultCode.Errors.First.Message &
                            "'.")
      End If

      Return HtmlResultCode.Code
    End Function

#End Region

  End Class
End Namespace
