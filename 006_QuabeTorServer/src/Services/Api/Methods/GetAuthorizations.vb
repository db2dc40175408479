' Lists authorizations as interop structures, restricted by a workspace filter. Execute has the
' base class add a condition on the Workspace property, queries the matching Authorization
' entities and converts each one in order.
Imports QuabeTor.Interop
Imports QuabeTor.Server.Interop
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime

Namespace Services.Api.Methods

  Friend Class GetAuthorizations
    Inherits ApiMethod

    Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "GET"

    Friend Sub New(pRequest As Http.HttpRequest)
      MyBase.New(pRequest)
    End Sub

    Friend Overrides Function Execute() As IInteropObject
      Dim vQueryConditions As New List(Of EntityQueryCondition)
      Dim vAuthorizations As New InteropStructureCollection(Of AuthorizationStructure)

      ' NameOf keeps the condition in step with the Authorization.Workspace property if that
      ' property is renamed.
      AddWorkspaceFilterCondition(vQueryConditions, NameOf(Persistency.Entities.Authorization.Workspace))

      For Each vAuthorization As Persistency.Entities.Authorization In RuntimeContext.Repository.QueryEntities(Of Persistency.Entities.Authorization)(vQueryConditions.ToArray)
        vAuthorizations.Add(InteropConverter.ConvertToInteropStructure(vAuthorization))
      Next

      Return vAuthorizations
    End Function

  End Class

End Namespace
