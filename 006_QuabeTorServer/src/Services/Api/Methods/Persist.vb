' Saves one root entity that the client sends as a serialized interop structure in the RequestData
' parameter. The structure's runtime type is mapped to an internal entity type. That type must be
' a root entity and must not be one of the blocked configuration types, and the Saas edition
' blocks more types. Singleton types, users and all other types then follow separate paths, each
' of which creates a new entity from the structure or patches the stored one. Each path returns
' the repository's persist result converted to an interop structure.
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Interop
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Interop

Namespace Services.Api.Methods
	''' <summary>
	''' Persists an object.
	''' </summary>
	Friend Class Persist
		Inherits ApiMethod

#Region "Properties"
        '''<summary>Indicates the HTTP method to be used for a request to execute this API method, e.g. "GET" or "POST".</summary>
        Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "POST"
#End Region

#Region "Creation"
        Friend Sub New(ByVal pRequest As HttpRequest)
            MyBase.New(pRequest)
        End Sub
#End Region

#Region "Execution"
        Friend Overrides Function Execute() As IInteropObject
            Dim result As IInteropObject
            Dim entity As RootEntity = Nothing
            Dim entityType As Type = Nothing
            Dim requestData As RootEntityStructure = Nothing
            Dim entityId As Guid = Guid.Empty
            Dim userPassword As String = String.Empty
            Me.ValidateParameters(ParameterValidationType.All, "RequestData")
            requestData = InteropContext.DeserializeStructure(Of RootEntityStructure)(Me.Request.Parameters("RequestData"))
            ' The client decides what gets persisted through the type of the structure it sends.
            entityType = InteropConverter.GetMatchingInternalType(requestData.GetType)
            If EntityModel.IsRootEntityType(entityType) = False Then Throw New Exception(String.Format("The entity type '{0}' cannot be persisted.", entityType.Name))
            If entityType Is GetType(Language) OrElse entityType Is GetType(LicenseConfiguration) OrElse entityType Is GetType(InstanceConfiguration) OrElse entityType Is GetType(ServerConfiguration) Then Throw New Exception(String.Format("Entity type '{0}' cannot be persisted.", entityType.Name))
            ' In the Saas edition, backup, data exchange and deployment configurations are refused
            ' as well as the types rejected on every edition.
            If RuntimeContext.InstanceConfiguration.Edition = Server.Data.Edition.Saas Then
                If entityType Is GetType(BackupConfiguration) OrElse entityType Is GetType(DataExchangeConfiguration) OrElse entityType Is GetType(DeploymentConfiguration) Then Throw New Exception(String.Format("Entity type '{0}' cannot be persisted.", entityType.Name))
            End If
            If EntityModel.IsSingletonEntityType(entityType) Then
                ' The exclusive write context is held across the lookup and the persist, so the
                ' check for an existing instance and the save both run inside it.
                Using RuntimeContext.Repository.CreateExclusiveWriteContext()
                    ' A singleton is found by its type alone; the Id in the request is not used
                    ' for the lookup.
                    entity = RuntimeContext.Repository.QueryEntities(entityType).FirstOrDefault()
                    If entity Is Nothing Then
                        entity = CType(InteropConverter.ConvertFromInteropStructure(requestData), RootEntity)
                    Else
                        ' The stored Id is saved before patching and written back afterwards, so
                        ' the existing instance keeps its identity even if the patch copied the
                        ' request's Id onto it.
                        entityId = entity.Id
                        InteropConverter.PatchEntityFromInteropStructure(requestData, entity)
                        entity.Id = entityId
                    End If
                    result = InteropConverter.ConvertRepositoryOperationResultToInteropStructure(entity.Persist)
                End Using
            ElseIf entityType Is GetType(User) Then
                entity = RuntimeContext.Repository.QueryEntity(entityType, requestData.Id)
                If entity Is Nothing Then
                    entity = CType(InteropConverter.ConvertFromInteropStructure(requestData), RootEntity)
                Else
                    ' The current plain-text password is captured before patching because the
                    ' patch may leave the password empty.
                    userPassword = entity.CastAs(Of User).CustomPassword.PlainText
                    InteropConverter.PatchEntityFromInteropStructure(requestData, entity)
                    If entity.CastAs(Of User).HasCustomCredentials Then
                        ' If a patched user has custom credentials but an empty password, the
                        ' previous password is restored, so a client can update a user without
                        ' resending the password.
                        If entity.CastAs(Of User).CustomPassword.PlainText = String.Empty Then entity.CastAs(Of User).CustomPassword = EncryptedString.FromPlainText(userPassword)
                    End If
                End If
                result = InteropConverter.ConvertRepositoryOperationResultToInteropStructure(entity.Persist)
            Else
                ' Other types are matched by the request's Id: an unknown Id creates a new entity,
                ' and a known Id patches the stored one in place.
                entity = RuntimeContext.Repository.QueryEntity(entityType, requestData.Id)
                If entity Is Nothing Then
                    entity = CType(InteropConverter.ConvertFromInteropStructure(requestData), RootEntity)
                Else
                    InteropConverter.PatchEntityFromInteropStructure(requestData, entity)
                End If
                result = InteropConverter.ConvertRepositoryOperationResultToInteropStructure(entity.Persist)
            End If
            Return result
        End Function
#End Region
    End Class
End Namespace
