' Answers deployment HTTP calls that pick an operation through the "Method" request parameter. The
' handler first requires that parameter. It then lets through only Administrator and ApiUser
' accounts and dispatches on the method name. Version and runtime id are returned as interop
' structures. "Deploy" unpacks a serialized package into workspace entities and hands them to the
' repository. Any exception raised along the way is wrapped into an ExceptionStructure response.
Imports System.Net

Namespace Services.Deployment
<Service(
  "Deployment Service",
  True,
  Http.HttpAuthenticationMethod.AccessKey)>
Friend Class DeploymentService
  Inherits Service

  Friend Overrides ReadOnly Property AllowsCors As Boolean
    Get
      Return True
    End Get
  End Property

  ''' <summary>
  ''' Accepts every user at this stage; the role restriction is applied later, inside GetResponse.
  ''' </summary>
  Friend Overrides Function PerformAuthorization(pUser As Persistency.Entities.User) As Boolean
    Return True
  End Function

  Friend Overrides Function GetResponse(pRequest As Http.HttpRequest) As Http.HttpResponse
    Dim lEntities As New List(Of Persistency.Entities.WorkspaceEntity)
    Dim lUser As Persistency.Entities.User = pRequest.User
    Try
      ' This check runs before the role check, so a forbidden user without a "Method" parameter
      ' gets the exception response rather than a 403.
      If Not pRequest.Parameters.ContainsKey("Method") Then
        Throw New Exception("The request needs to have a 'Method' parameter.")
      End If

      Dim lIsAdministrator = (lUser.Type = Security.UserType.Administrator)
      Dim lIsApiUser = (lUser.Type = Security.UserType.ApiUser)

      ' Callers of any other user type get status 403 with an empty JSON object body before any
      ' method is dispatched.
      If Not (lIsAdministrator Or lIsApiUser) Then
        Dim lResponse As Http.HttpResponse = Http.HttpResponse.FromJson("{}")
        lResponse.HttpStatusCode = System.Net.HttpStatusCode.Forbidden
        Return lResponse
      End If

      Select Case pRequest.Parameters("Method")
        Case "GetVersion"
          Return Http.HttpResponse.FromInteropObject(New QuabeTor.Interop.Int64Structure(Runtime.RuntimeContext.VersionNumber))

        Case "GetRuntimeId"
          Return Http.HttpResponse.FromInteropObject(New QuabeTor.Interop.GuidStructure(Runtime.RuntimeContext.Id))

        Case "Deploy"
          Dim lPackage As QuabeTor.Interop.DeploymentPackageStructure
          ' The package arrives serialized in the "RequestData" parameter; if that key is absent,
          ' the lookup throws and the Catch below reports it.
          lPackage = QuabeTor.Interop.InteropContext.DeserializeStructure(Of QuabeTor.Interop.DeploymentPackageStructure)(pRequest.Parameters("RequestData"))


          For Each lRootEntity As Persistency.RootEntity In Runtime.RuntimeContext.Repository.UnpackEntities(lPackage.Content)
            ' The cast requires every unpacked root entity to be a WorkspaceEntity; any other type
            ' throws and aborts the deploy before DeployEntities runs.
            lEntities.Add(DirectCast(lRootEntity, Persistency.Entities.WorkspaceEntity))
          Next

          Return Http.HttpResponse.FromInteropObject(
            Interop.InteropConverter.ConvertToInteropStructure(
              Runtime.RuntimeContext.Repository.DeployEntities(
                lPackage.Name,
                lPackage.Description,
                lPackage.Source,
                lPackage.SilentMode,
                lEntities.ToArray())))

        Case Else
          Throw New Exception("The deployment method '" & pRequest.Parameters("Method") & "' is not supported.")
      End Select

    Catch ex As Exception
      ' Errors from every branch, including unsupported methods, are returned to the caller as a
      ' serialized exception structure.
      Return Http.HttpResponse.FromInteropObject(
        New QuabeTor.Interop.ExceptionStructure(ex))
    End Try

  End Function

End Class
End Namespace
