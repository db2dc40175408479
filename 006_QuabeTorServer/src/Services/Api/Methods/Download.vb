Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Api.Methods

    ''' <summary>
    ''' Returns a cached generated document by the ID in the "Id" parameter. Only GET requests are
    ''' accepted.
    ''' </summary>
    Friend Class Download
        Inherits ApiMethod

        ''' <summary>
        ''' Represents the required HTTP request method.
        ''' </summary>
        Friend Overrides ReadOnly Property RequiredHttpRequestMethod() As String

        ''' <summary>
        ''' Creates a new API method instance.
        ''' </summary>
        ''' <param name="pRequest">The HTTP request.</param>
        Friend Sub New(pRequest As Http.HttpRequest)
            MyBase.New(pRequest)

            RequiredHttpRequestMethod = "GET"
        End Sub

        ''' <summary>
        ''' Executes the API method.
        ''' </summary>
        ''' <returns>Returns the execution result.</returns>
        Friend Overrides Function Execute() As QuabeTor.Interop.IInteropObject
            'Validate parameters
            ValidateParameters(Api.ApiMethod.ParameterValidationType.All, {"Id"})

            'Get the download
            Dim lReport As ReportDocument = HttpDownloadCache.GetAndRemoveContent(Request.Parameters("Id"))

            ' Nothing means there is no cached download under this ID. The request fails instead
            ' of returning an empty structure.
            If lReport Is Nothing Then
                'Throw exception
                Throw New Exception("A download with the given ID does not exist.")
            End If

            'Return report
            Return Interop.InteropConverter.ConvertToInteropStructure(lReport)
        End Function

    End Class

End Namespace
