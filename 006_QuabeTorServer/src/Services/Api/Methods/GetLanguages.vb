' Returns every stored language as an interop collection. Execute queries the Language entities
' with no conditions and converts each one. No request parameters are used.
Imports QuabeTor.Interop
Imports QuabeTor.Server.Interop
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime

Namespace Services.Api.Methods
  Friend Class GetLanguages
    Inherits ApiMethod

    Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "GET"

    Friend Sub New(pRequest As Http.HttpRequest)
      MyBase.New(pRequest)
    End Sub

    Friend Overrides Function Execute() As IInteropObject
      Dim vLanguages As New InteropStructureCollection(Of LanguageStructure)

      For Each vLanguage As Persistency.Entities.Language In RuntimeContext.Repository.QueryEntities(Of Persistency.Entities.Language)()
        vLanguages.Add(InteropConverter.ConvertToInteropStructure(vLanguage))
      Next

      Return vLanguages
    End Function

  End Class

End Namespace
