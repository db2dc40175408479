' Holds a file that is sent as an attachment: its MIME type, its bytes and its name. The
' constructor is private, so CreateFromFile builds each instance and derives the MIME type from
' the file type through WebSupporter. HttpResponse.FromFileDownload turns it into headers.
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Web

Namespace Http
Friend Class HttpFileDownload

    Friend ReadOnly Property ContentType As String = String.Empty

    Friend ReadOnly Property Content As Byte() = Nothing

    Friend ReadOnly Property FileName As String = String.Empty

    Private Sub New(pContentType As String, pContent As Byte(), pFileName As String)
        Me.ContentType = pContentType
        Me.Content = pContent
        Me.FileName = pFileName
    End Sub

    Friend Shared Function CreateFromFile(pFileType As FileType, pContent As Byte(), pFileName As String) As HttpFileDownload

        Return New HttpFileDownload(WebSupporter.GetMimeType(pFileType), pContent, pFileName)
    End Function

End Class
End Namespace
