' Lists the configured e-mail servers, optionally filtered by name. An optional NamePattern
' parameter becomes a regular-expression match on the Name property. Without it the query runs
' with no conditions, and each returned server is converted.
Imports QuabeTor.Interop
Imports QuabeTor.Server.Interop
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime

Namespace Services.Api.Methods

  Friend Class GetEMailServers
    Inherits ApiMethod

    Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "GET"

    Friend Sub New(pRequest As Http.HttpRequest)
      MyBase.New(pRequest)
    End Sub

    Friend Overrides Function Execute() As IInteropObject
      Dim vQueryConditions As New List(Of EntityQueryCondition)
      Dim vEMailServers As New InteropStructureCollection(Of EMailServerStructure)

      If Request.Parameters.ContainsKey("NamePattern") = True Then
        ' The pattern is used as given, e.g. NamePattern=^Main keeps the servers whose name starts
        ' with Main.
        vQueryConditions.Add(New EntityPropertyQueryCondition(NameOf(Persistency.Entities.EMailServer.Name), EntityPropertyQueryOperator.MatchRegularExpressionPattern, Request.Parameters("NamePattern")))
      End If

      For Each vEMailServer As Persistency.Entities.EMailServer In RuntimeContext.Repository.QueryEntities(Of Persistency.Entities.EMailServer)(vQueryConditions.ToArray)
        vEMailServers.Add(InteropConverter.ConvertToInteropStructure(vEMailServer))
      Next

      Return vEMailServers
    End Function

  End Class

End Namespace
