Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Deployment
Imports QuabeTor.Server.Web
Imports QuabeTor.Server.Interop

Namespace Services.Api.Methods

    ''' <summary>
    ''' Deploys selected entities to a server given by host, port, access key and protocol. The
    ''' deployment name and description are both fixed to "Silent".
    ''' </summary>
    Friend Class DeploySelectedWorkspaceContent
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
            Dim lWorkspaceId As Guid = Guid.Empty
            Dim lEntityIds As New List(Of Guid)
            Dim lEntities As New List(Of WorkspaceEntity)
            Dim lResult As New QuabeTor.Interop.LocalizedDeploymentResultStructure
            Dim lBmServerHost As String = String.Empty
            Dim lBmServerAccessKey As String = String.Empty
            Dim lBmServerPort As Short = Int16.MinValue
            Dim lBmServerProtocol As WebProtocol = WebProtocol.Https

            '**************
            'Validate parameters
            '**************
            ValidateParameters(ApiMethod.ParameterValidationType.All, {"WorkspaceId", "Host", "AccessKey", "Port", "Protocol", "EntityIds"})

            '**************
            'Get the workspace
            '**************
            lWorkspaceId = New Guid(Request.Parameters("WorkspaceId"))

            '**************
            'Get the entity IDs
            '**************
            For Each lEntityId In Request.Parameters("EntityIds").Split(","c)
                ' Every entry in EntityIds must parse as a GUID. One bad entry fails the whole
                ' request before anything is deployed.
                lEntityIds.Add(New Guid(lEntityId))
            Next

            '**************
            'Get the server parameters
            '**************
            lBmServerHost = Request.Parameters("Host")
            lBmServerAccessKey = Request.Parameters("AccessKey")
            ' Convert.ToInt16 throws for non-numeric input and for values above 32767, so the port
            ' must fit that range.
            lBmServerPort = Convert.ToInt16(Request.Parameters("Port"))

            'Get the protocol
            Select Case Request.Parameters("Protocol").ToLower
                ' The comparison is case-insensitive because of ToLower. Any value other than http
                ' or https is rejected.
                Case "http"
                    lBmServerProtocol = WebProtocol.Http
                Case "https"
                    lBmServerProtocol = WebProtocol.Https
                Case Else
                    Throw New Exception($"The protocol '{Request.Parameters("Protocol")}' is not supported.")
            End Select

            'Check if the workspace exists
            If Runtime.RuntimeContext.Repository.QueryEntity(Of Workspace)(lWorkspaceId) Is Nothing Then
                ' The workspace is only checked for existence. The entity lookups below use the
                ' entity IDs alone.
                Throw New Exception("A workspace with the given ID does not exist.")
            End If

            '**************
            'Get the entities
            '**************
            For Each lEntityId In lEntityIds
                ' Entities are queried as RootEntity, and the list keeps the order given in
                ' EntityIds.
                lEntities.Add(Runtime.RuntimeContext.Repository.QueryEntity(Of RootEntity)(lEntityId))
            Next

            '**************
            'Deploy entities
            '**************
            Dim lDeploymentResult As DeploymentResult = DeploymentManager.DeployEntities("Silent", "Silent", lBmServerHost, lBmServerPort, lBmServerAccessKey, lBmServerProtocol, lEntities, True)

            lResult.Type = lDeploymentResult.Type

            For Each lNotification In lDeploymentResult.Notifications
                lResult.Notifications.Add(Interop.InteropConverter.ConvertToInteropStructure(lNotification.GetLocalizedNotification))
            Next

            ' Notifications are converted to localized structures before Dispose, because the
            ' deployment result is not used afterwards.
            lDeploymentResult.Dispose()
            lDeploymentResult = Nothing

            Return lResult
        End Function

    End Class

End Namespace
