Namespace Services.Api.Methods

    ''' <summary>
    ''' Sets the app ID on a Qlik Sense desktop, SaaS or server datasource and persists it. Any
    ''' other datasource type is rejected.
    ''' </summary>
    Friend Class PatchAppId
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

            RequiredHttpRequestMethod = "POST"
        End Sub

        ''' <summary>
        ''' Executes the API method.
        ''' </summary>
        ''' <returns>Returns the execution result.</returns>
        Friend Overrides Function Execute() As QuabeTor.Interop.IInteropObject
            Dim lResult As QuabeTor.Interop.IInteropObject
            Dim lDatasource As Persistency.Entities.Datasource = Nothing

            '**************
            'Validate parameters
            '**************
            ValidateParameters(ApiMethod.ParameterValidationType.All, {"DatasourceId", "AppId"})

            '**************
            'Query datasource and set app ID
            '**************
            lDatasource = Runtime.RuntimeContext.Repository.QueryEntity(Of Persistency.Entities.Datasource)(New Guid(Request.Parameters("DatasourceId")))
            ' The ID was already parsed with New Guid, so a malformed value has thrown before this
            ' check. Reaching here means a well-formed ID with no stored datasource.
            If lDatasource Is Nothing Then Throw New Exception("A datasource with ID '" & Request.Parameters("DatasourceId") & "' does not exist.")

            ' Each type is tested separately because AppId is set through the concrete type. The
            ' entity is persisted only inside a matching branch, and AppId is stored exactly as
            ' received.
            If TypeOf lDatasource Is Persistency.Entities.QlikSenseDesktopAppDatasource Then
                DirectCast(lDatasource, Persistency.Entities.QlikSenseDesktopAppDatasource).AppId = Request.Parameters("AppId")
                Runtime.RuntimeContext.Repository.PersistEntity(lDatasource)
                lResult = New QuabeTor.Interop.SuccessStructure
            ElseIf TypeOf lDatasource Is Persistency.Entities.QlikSenseSaasAppDatasource Then
                DirectCast(lDatasource, Persistency.Entities.QlikSenseSaasAppDatasource).AppId = Request.Parameters("AppId")
                Runtime.RuntimeContext.Repository.PersistEntity(lDatasource)
                lResult = New QuabeTor.Interop.SuccessStructure
            ElseIf TypeOf lDatasource Is Persistency.Entities.QlikSenseServerAppDatasource Then
                DirectCast(lDatasource, Persistency.Entities.QlikSenseServerAppDatasource).AppId = Request.Parameters("AppId")
                Runtime.RuntimeContext.Repository.PersistEntity(lDatasource)
                lResult = New QuabeTor.Interop.SuccessStructure
            Else
                ' No change is persisted for other datasource types.
                Throw New Exception("An app ID can only be patched for Qlik Sense datasources.")
            End If

            Return lResult
        End Function

    End Class

End Namespace
