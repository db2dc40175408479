' Factory methods that wrap a body as bytes together with its MIME type. The controller later
' copies status, type, body and custom headers into the outgoing message. The string factories
' encode their text as UTF-8. A response starts with status OK, and status and content type can
' still be changed after creation, while the body is fixed by the factory.
Imports QuabeTor.Server.Xml
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Web
Imports QuabeTor.Server.Data
Imports System.Net
Imports System.Text
Imports QuabeTor.Interop

Namespace Http
Friend Class HttpResponse

    Friend Property ContentType As String = String.Empty

    Friend ReadOnly Property Content As Byte() = Nothing

    ''' <summary>
    ''' The controller puts these entries onto the content headers of the message, so they travel
    ''' with the body.
    ''' </summary>
    Friend ReadOnly Property CustomHeaders As Dictionary(Of String, String) = New Dictionary(Of String, String)

    Friend Property HttpStatusCode As HttpStatusCode = HttpStatusCode.OK

    Private Sub New(pContentType As String, pContent As Byte())
        Me.ContentType = pContentType
        Me.Content = pContent
    End Sub

    Friend Shared Function FromHtmlCode(pHtmlCode As String) As HttpResponse

        Return New HttpResponse("text/html", New UTF8Encoding().GetBytes(pHtmlCode))
    End Function

    Friend Shared Function FromXmlCode(pXmlCode As String) As HttpResponse

        Return New HttpResponse("text/xml", New UTF8Encoding().GetBytes(pXmlCode))
    End Function

    Friend Shared Function FromXmlDocument(pXmlDocument As XmlDocument) As HttpResponse

        Return HttpResponse.FromXmlCode(pXmlDocument.GetXmlCode)
    End Function

    ''' <summary>
    ''' PDF, HTML and CSV go out without Content-Disposition, so a browser can show them inline. The
    ''' four other listed types become attachments that carry the file name, and any other type
    ''' throws.
    ''' </summary>
    Friend Shared Function FromFile(pFileType As Io.FileType, pContent As Byte(), pFileName As String) As HttpResponse
        Select Case pFileType
            Case Io.FileType.AdobePdfDocument, Io.FileType.HtmlDocument, Io.FileType.CsvFile
                Return New HttpResponse(WebSupporter.GetMimeType(pFileType), pContent)
            Case Io.FileType.MicrosoftWordDocument, Io.FileType.MicrosoftExcelWorkbook, Io.FileType.MicrosoftPowerPointPresentation, Io.FileType.MicrosoftExcelMacroEnabledWorkbook
                Return HttpResponse.FromFileDownload(HttpFileDownload.CreateFromFile(pFileType, pContent, pFileName))
            Case Else
                Throw New Exception("The file type '" & pFileType.ToString & "' is not supported.")
        End Select
    End Function

    ''' <summary>
    ''' The file name is placed unchanged inside quotes in Content-Disposition and is also sent bare
    ''' in a second custom header. The dictionary belongs to the new response, so neither Add meets
    ''' a duplicate key.
    ''' </summary>
    Friend Shared Function FromFileDownload(pDownload As HttpFileDownload) As HttpResponse
        Dim vHttpResponse As New HttpResponse(pDownload.ContentType, pDownload.Content)

        With vHttpResponse.CustomHeaders
            .Add("Content-Disposition", "attachment; filename=""" & pDownload.FileName & """")

            .Add("mad-download-filename", pDownload.FileName)
        End With

        Return vHttpResponse
    End Function

    Friend Shared Function FromData(pData As Byte()) As HttpResponse
        Return New HttpResponse("application/octet-stream", pData)
    End Function

    Friend Shared Function FromJson(pJson As String) As HttpResponse

        Return New HttpResponse("application/json", New UTF8Encoding().GetBytes(pJson))
    End Function

    Friend Shared Function FromText(pText As String) As HttpResponse

        Return New HttpResponse("text/plain", New UTF8Encoding().GetBytes(pText))
    End Function

    ''' <summary>
    ''' Serializes the object and returns it as a JSON response.
    ''' </summary>
    Friend Shared Function FromInteropObject(pObject As IInteropObject) As Object

        Return HttpResponse.FromJson(pObject.Serialize)
    End Function

End Class
End Namespace
