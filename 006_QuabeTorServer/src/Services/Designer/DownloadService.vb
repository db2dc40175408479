' Hands out file downloads by token without authentication, and authorization always passes. A
' request must carry a "token" parameter. The report document for that token is taken from
' HttpDownloadCache through GetAndRemoveContent. An unknown token gets a short HTML message, and a
' known one is sent back as a file built from the document's type, content and title.
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Designer

    ''' <summary>
    ''' Service providing downloads from the Designer app.
    ''' </summary>
    <Service("Download Service", False, {Http.HttpAuthenticationMethod.None})>
    Friend Class DownloadService
        Inherits Service

        '' ******************************************************************************************************************************
        '' FIELDS
        '' ******************************************************************************************************************************

        Private _AllowsCors As Boolean = True


        '' ******************************************************************************************************************************
        '' PROPERTIES
        '' ******************************************************************************************************************************

        '''<exclude/>
        Friend Overrides ReadOnly Property AllowsCors As Boolean
            Get
                Return _AllowsCors
            End Get
        End Property


        '' ******************************************************************************************************************************
        '' FUNCTIONS
        '' ******************************************************************************************************************************

        ''' <exclude/>
        Friend Overrides Function PerformAuthorization(pUser As Persistency.Entities.User) As Boolean
            ' Returns True for any user, so access to a download depends only on supplying a token
            ' the cache recognises.
            Return True
        End Function

        ''' <exclude/>
        Friend Overrides Function GetResponse(pRequest As Http.HttpRequest) As Http.HttpResponse
            ' Stays Nothing if the cache has no content for the token.
            Dim lContent As ReportDocument = Nothing

            ' Bad request.
            If (Not pRequest.Parameters.ContainsKey("token")) Then Throw New Exception($"Bad Request.")

            ' Get report document.
            lContent = Server.HttpDownloadCache.GetAndRemoveContent(pRequest.Parameters("token"))

            ' A token with no cached content gets a plain HTML message instead of an error status.
            If (lContent Is Nothing) Then
                Return Http.HttpResponse.FromHtmlCode("A download with the specified ID does not exist.")
            Else
                ' The file name is the title followed directly by the extension from IoSupporter,
                ' with no separator added here. If GetExtension returns ".pdf", the title "Sales"
                ' becomes "Sales.pdf".
                Return Http.HttpResponse.FromFileDownload(Http.HttpFileDownload.CreateFromFile(lContent.FileType, lContent.Content, $"{lContent.Title}{IoSupporter.GetExtension(lContent.FileType)}"))
            End If
        End Function

    End Class

End Namespace
