Imports QuabeTor.Server.Persistency.Entities
Imports Xunit

''' <summary>The designer service's requests on a workspace, as its endpoint hands them on with the caller found.</summary>
<Collection("Server")>
Public Class DesignerServiceTests
  Implements IClassFixture(Of RuntimeFixture)

  Public Sub New(pFixture As RuntimeFixture)
  End Sub

  <Fact>
  Public Sub OnlyAUserWhoMayManageTheWorkspacesContentDeletesThroughTheDesignerService()
    Dim lRepository = QuabeTor.Server.Runtime.RuntimeContext.Repository
    Dim lModule As New GlobalModule With {.Name = "Module " & Guid.NewGuid().ToString("N")}
    Assert.True(lRepository.PersistEntity(lModule).Success)
    Dim lUser As New User With {.Name = "User " & Guid.NewGuid().ToString("N"), .Type = QuabeTor.Server.Security.UserType.StandardUser, .Language = lRepository.QueryEntities(Of Language)().First()}
    Assert.True(lRepository.PersistEntity(lUser).Success)
    Dim lService As New QuabeTor.Server.Services.Designer.DesignerService
    Dim lDelete = Function(pUser As User) QuabeTor.Interop.InteropContext.Deserialize(System.Text.Encoding.UTF8.GetString(lService.ProcessRequest(New QuabeTor.Server.Http.HttpRequest(New QuabeTor.Server.Data.Url("http", "localhost", 14999, "Designer"), "POST", New Dictionary(Of String, String) From {
      {"RequestType", "Delete"}, {"WorkspaceId", lRepository.QueryEntities(Of Workspace)().First().Id.ToString()}, {"RequestData", QuabeTor.Server.Interop.InteropConverter.ConvertToInteropStructure(lModule).Serialize()}}, {}, pUser)).Content))

    ' The anonymous method finds no user; a token may be a user's without rights in the workspace.
    For Each lCaller In {Nothing, lUser}
      Assert.IsType(Of QuabeTor.Interop.ExceptionStructure)(lDelete(lCaller))
      Assert.NotNull(lRepository.QueryEntity(Of GlobalModule)(lModule.Id))
    Next
    Assert.IsType(Of QuabeTor.Interop.SuccessStructure)(lDelete(lRepository.QueryEntities(Of User)().First(Function(q) q.Type = QuabeTor.Server.Security.UserType.Administrator)))
    Assert.Null(lRepository.QueryEntity(Of GlobalModule)(lModule.Id))
  End Sub

End Class
