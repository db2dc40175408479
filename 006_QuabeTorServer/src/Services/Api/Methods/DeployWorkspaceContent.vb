Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Deployment
Imports QuabeTor.Server.Web
Imports QuabeTor.Server.Interop

Namespace Services.Api.Methods

    ''' <summary>
    ''' Deploys all reports and tasks of a workspace through a deployment profile. If no ProfileName
    ''' is given, the first configured profile is used.
    ''' </summary>
    Friend Class DeployWorkspaceContent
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
            Dim lName As String = String.Empty
            Dim lDeploymentProfile As DeploymentProfile = Nothing
            Dim lDeploymentConfiguration As DeploymentConfiguration = Nothing
            Dim lDeploymentMode As String = String.Empty
            Dim lDescription As String = String.Empty
            Dim lWorkspace As Workspace = Nothing
            Dim lWorkspaceId As Guid = Guid.Empty
            Dim lEntities As New List(Of WorkspaceEntity)
            Dim lResult As New QuabeTor.Interop.LocalizedDeploymentResultStructure

            '**************
            'Validate parameters
            '**************
            ValidateParameters(ApiMethod.ParameterValidationType.All, {"WorkspaceId", "Name", "Description"})

            'Get the deployment configuration
            lDeploymentConfiguration = DeploymentConfiguration.Read()

            ' At least one profile must exist. This also guarantees that Profiles.First below has
            ' an element.
            If Not lDeploymentConfiguration.HasProfiles Then Throw New Exception("Deployment is currently disabled, because no deployment profiles exist.")

            If Not Request.Parameters.ContainsKey("ProfileName") Then
                'No profile name given, use the first one
                lDeploymentProfile = lDeploymentConfiguration.Profiles.First
            Else
                'Use the profile with the given name
                lDeploymentProfile = DeploymentConfiguration.ReadProfile(Request.Parameters("ProfileName"))
                ' The named profile is read through ReadProfile, not taken from the configuration
                ' read above. An unknown name fails the request.
                If lDeploymentProfile Is Nothing Then Throw New Exception($"A deployment profile named '{Request.Parameters("ProfileName")}' does not exist.")
            End If

            lDeploymentConfiguration = Nothing

            '**************
            'Get parameters
            '**************
            lName = Request.Parameters("Name")
            lDescription = Request.Parameters("Description")
            lWorkspaceId = New Guid(Request.Parameters("WorkspaceId"))

            '**************
            'Get the workspace
            '**************
            lWorkspace = Runtime.RuntimeContext.Repository.QueryEntity(Of Workspace)(lWorkspaceId)

            ' This check comes after profile resolution, so a missing profile fails before a
            ' missing workspace.
            If lWorkspace Is Nothing Then Throw New Exception("A workspace with the given ID does not exist.")

            '**************
            'Get the reports/tasks
            '**************
            lEntities.AddRange(lWorkspace.GetReports())
            ' Reports are added before tasks, so entities are passed to the deployment in that
            ' order.
            lEntities.AddRange(lWorkspace.GetTasks())

            '**************
            'Deploy workspace
            '**************
            Dim lDeploymentResult As DeploymentResult = DeploymentManager.DeployEntities(lName, lDescription, lDeploymentProfile.Name, lEntities, False)

            lResult.Type = lDeploymentResult.Type

            For Each lNotification In lDeploymentResult.Notifications
                lResult.Notifications.Add(Interop.InteropConverter.ConvertToInteropStructure(lNotification.GetLocalizedNotification))
            Next

            ' Notifications are converted before Dispose, because the deployment result is not
            ' used afterwards.
            lDeploymentResult.Dispose()
            lDeploymentResult = Nothing

            Return lResult
        End Function

    End Class

End Namespace
