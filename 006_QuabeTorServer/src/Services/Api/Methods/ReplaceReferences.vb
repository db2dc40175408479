' Handles a POST API call that takes three entity ids: Id, CurrentId and NewId. It loads each id
' as a root entity and tells the first entity to replace its references to the current entity with
' the new one. It then persists that entity and returns the persistence result converted to an
' interop structure.
Namespace Services.Api.Methods
    Friend Class ReplaceReferences
        Inherits ApiMethod

#Region "Properties"
        Private _RequiredHttpRequestMethod As String = "POST"

        Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String
            Get
                Return _RequiredHttpRequestMethod
            End Get
        End Property
#End Region

#Region "Constructors"
        Friend Sub New(ByVal pRequest As Http.HttpRequest)
            MyBase.New(pRequest)
        End Sub
#End Region

#Region "Methods"
        Friend Overrides Function Execute() As Global.QuabeTor.Interop.IInteropObject
            Dim entity As Persistency.RootEntity = Nothing
            Dim currentReference As Persistency.RootEntity = Nothing
            Dim newReference As Persistency.RootEntity = Nothing

            ' Parameters are validated before the Guid constructor parses them; a malformed id
            ' string makes New Guid throw.
            ValidateParameters(ParameterValidationType.All, "Id", "CurrentId", "NewId")

            entity = Runtime.RuntimeContext.Repository.QueryEntity(Of Persistency.RootEntity)(New Guid(Request.Parameters("Id")))
            currentReference = Runtime.RuntimeContext.Repository.QueryEntity(Of Persistency.RootEntity)(New Guid(Request.Parameters("CurrentId")))
            newReference = Runtime.RuntimeContext.Repository.QueryEntity(Of Persistency.RootEntity)(New Guid(Request.Parameters("NewId")))

            ' All three lookups run before any null check, so the error reports the first missing
            ' entity in the order Id, CurrentId, NewId.
            If entity Is Nothing Then Throw New Exception("The given entity does not exist.")
            If currentReference Is Nothing Then Throw New Exception("The given currently referenced entity does not exist.")
            If newReference Is Nothing Then Throw New Exception("The given newly referenced entity does not exist.")

            entity.ReplaceReferences(currentReference, newReference)
            Return Global.QuabeTor.Server.Interop.InteropConverter.ConvertRepositoryOperationResultToInteropStructure(entity.Persist())
        End Function
#End Region
    End Class
End Namespace
