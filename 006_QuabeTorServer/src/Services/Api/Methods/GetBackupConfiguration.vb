' Answers a GET with the stored backup configuration, read through BackupConfiguration.Read and
' converted to its interop structure; no request parameters are used.
Imports QuabeTor.Interop
Imports QuabeTor.Server.Interop
Imports QuabeTor.Server.Persistency

Namespace Services.Api.Methods
  Friend Class GetBackupConfiguration
    Inherits ApiMethod

    Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "GET"

    Friend Sub New(pRequest As Http.HttpRequest)
      MyBase.New(pRequest)
    End Sub

    Friend Overrides Function Execute() As IInteropObject
      Return InteropConverter.ConvertToInteropStructure(Persistency.Entities.BackupConfiguration.Read)
    End Function

  End Class

End Namespace
