' Pushes workspace entities to another server over HTTP. It first asks the target for its runtime
' id and version, and refuses to deploy to this same instance or to a different version. It then
' packs the entities through the repository, posts them as a deployment package and converts the
' reply into a DeploymentResult. If the deployment did not fail and silent mode is off, it records
' the deployment as an outgoing past deployment. The profile overload only resolves host, port,
' key and protocol before delegating. Every call goes through SendDeploymentRequest, which blocks
' on the HTTP call, deserializes the interop reply and rethrows remote errors as
' DeploymentException.
Imports System.Net.Http
Imports QuabeTor.Interop
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Interop
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Web

Namespace Deployment
  Friend Class DeploymentManager

#Region "Methods"

#Region "Deployment"

    ''' <summary>
    ''' The order matters: both identity checks run before any packing, so a rejected target never
    ''' causes a package to be built or sent.
    ''' </summary>
    Friend Shared Function DeployEntities(pName As String, pDescription As String, pHost As String, pPort As Short, pAccessKey As String, pProtocol As Web.WebProtocol, pEntities As IEnumerable(Of Persistency.Entities.WorkspaceEntity), pSilentMode As Boolean) As DeploymentResult
      Dim lServer As String = String.Empty
      Dim lUri As String = String.Empty
      Dim lRootEntities As New Persistency.EntityList(Of Persistency.RootEntity)
      Dim lPackage As Byte() = Nothing
      Dim lDeploymentResult As DeploymentResult = Nothing

      ' Set the server
      lServer = pHost

      ' Request the runtime id of the destination
      lUri = WebSupporter.GetUriScheme(pProtocol) & "://" & pHost & ":" & pPort.ToString & "/Deployment"
      If CType(SendDeploymentRequest(HttpMethod.Get.ToString, lUri & "?Method=GetRuntimeId", pAccessKey, Nothing), GuidStructure).Value = Runtime.RuntimeContext.Id Then Throw New CannotDeployToSameInstanceException

      ' Request the version of the destination
      If CType(SendDeploymentRequest(HttpMethod.Get.ToString, lUri & "?Method=GetVersion", pAccessKey, Nothing), Int64Structure).Value <> Runtime.RuntimeContext.VersionNumber Then Throw New CannotDeployToDifferentVersionException

      ' Get the deployable root entities
      For Each lEntity As Persistency.Entities.WorkspaceEntity In pEntities
        ' Every given entity is copied into a root entity list, because PackEntities takes that
        ' list type.
        lRootEntities.Add(lEntity)
      Next

      ' Pack the transfer sets
      lPackage = Runtime.RuntimeContext.Repository.PackEntities(lRootEntities)

      ' Deploy the package
      lDeploymentResult = CType(InteropConverter.ConvertFromInteropStructure(CType(SendDeploymentRequest(HttpMethod.Post.ToString, lUri & "?Method=Deploy", pAccessKey, New DeploymentPackageStructure(pName, pDescription, ServerConfiguration.Read.FullyQualifiedDomainName, lPackage, pSilentMode)), DeploymentResultStructure)), DeploymentResult)

      ' Add past deployment
      If lDeploymentResult.Type <> DeploymentResultType.Failed AndAlso Not pSilentMode Then
        ' Only deployments that did not fail and were not run in silent mode are recorded; the
        ' workspace comes from the first entity, so at least one entity is needed here.
        Call New PastDeployment With {.Type = PastDeployment.PastDeploymentType.Outgoing, .Name = pName, .Description = pDescription, .Target = lServer, .DeploymentDateTimeUtc = Date.UtcNow, .Workspace = pEntities.First.Workspace, .Notifications = lDeploymentResult.Notifications}.Persist()
      End If

      ' Return result
      Return lDeploymentResult

    End Function
    Friend Shared Function DeployEntities(pName As String, pDescription As String, pProfileName As String, pEntities As IEnumerable(Of Persistency.Entities.WorkspaceEntity), pSilentMode As Boolean) As DeploymentResult
      Dim lDeploymentProfile As Persistency.Entities.DeploymentProfile = Nothing

      ' Get the deployment profile
      lDeploymentProfile = Persistency.Entities.DeploymentConfiguration.ReadProfile(pProfileName)
      ' A profile name that cannot be resolved stops the deployment before any network traffic.
      If lDeploymentProfile Is Nothing Then Throw New CannotFindDeploymentProfileException(pProfileName)

      ' Persist the transfer sets
      Return DeploymentManager.DeployEntities(pName, pDescription, lDeploymentProfile.Host, lDeploymentProfile.Port, lDeploymentProfile.AccessKey.PlainText, lDeploymentProfile.Protocol, pEntities, pSilentMode)

    End Function

#End Region

#Region "Communication"

    ''' <summary>
    ''' A new HttpClient is created and disposed for each request; the method name is matched
    ''' against the text form of HttpMethod.Get or HttpMethod.Post.
    ''' </summary>
    Private Shared Function SendDeploymentRequest(pRequestMethod As String, pRequestUrl As String, pAccessKey As String, pRequestContent As IInteropObject) As InteropStructure
      Dim lInteropObject As IInteropObject = Nothing
      Dim lResponse As String = String.Empty

      ' Create http client
      Using lClient As New HttpClient

        ' Set default headers
        lClient.DefaultRequestHeaders.Add("AccessKey", pAccessKey)

        ' Send request
        Select Case pRequestMethod

          Case HttpMethod.Get.ToString

            ' Send request
            With lClient.GetAsync(pRequestUrl)
              ' Wait blocks the calling thread until the reply arrives; a non-success status
              ' becomes an exception that names the status code.
              .Wait()
              If Not .Result.IsSuccessStatusCode Then Throw New Exception(String.Format("{0} was returned.", .Result.StatusCode))
              lResponse = .Result.Content.ReadAsStringAsync.Result
            End With

          Case HttpMethod.Post.ToString

            ' Send request
            With lClient.PostAsync(pRequestUrl, New StringContent(If(pRequestContent Is Nothing, String.Empty, pRequestContent.Serialize)))
              .Wait()
              If Not .Result.IsSuccessStatusCode Then Throw New Exception(String.Format("{0} was returned.", .Result.StatusCode))
              With .Result.Content.ReadAsStringAsync
                .Wait()
                lResponse = .Result
              End With
            End With

          ' Any method other than GET or POST is rejected before a request is sent.
          Case Else

            ' Unsupported
            Throw New Exception("The request method '" & pRequestMethod & "' is not supported.")

        End Select

      End Using

      ' Check response
      If String.IsNullOrEmpty(lResponse) Then Throw New Exception("Empty response received")

      ' Get the interop structure from response
      lInteropObject = InteropContext.Deserialize(lResponse)
      ' A remote error arrives as an ExceptionStructure and is rethrown as a DeploymentException
      ' that carries the remote notification, so callers never receive it as a normal result.
      If TypeOf (lInteropObject) Is ExceptionStructure Then
        With CType(lInteropObject, ExceptionStructure)
          Throw New DeploymentException(.Message, Nothing, CType(InteropConverter.ConvertFromInteropStructure(.Notification), Notification))
        End With
      End If
      ' The caller casts this result to the structure type it expects for the requested method.
      Return lInteropObject

    End Function

#End Region

#End Region

  End Class
End Namespace
