' Removes one root entity identified by the GUID in the "Id" parameter. Inside an exclusive write
' context it loads the entity, rejects a missing entity, a type the model does not count as a root
' entity and the Language type. It then returns the converted result of the entity's own Delete
' call. A value that is not a valid GUID makes the Guid constructor throw before any lookup.
Namespace Services.Api.Methods

    ''' <summary>
    ''' Deletes a resource.
    ''' </summary>
    Friend Class Delete
        Inherits ApiMethod

        '' ******************************************************************************************************************************
        '' PROPERTIES
        '' ******************************************************************************************************************************

        Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "DELETE"


        '' ******************************************************************************************************************************
        '' CONSTRUCTORS
        '' ******************************************************************************************************************************

        Friend Sub New(pRequest As Http.HttpRequest)
            MyBase.New(pRequest)
        End Sub


        '' ******************************************************************************************************************************
        '' METHODS
        '' ******************************************************************************************************************************

        Friend Overrides Function Execute() As QuabeTor.Interop.IInteropObject
            Dim lTarget As Persistency.RootEntity = Nothing

            '' ******************************************************************************************************************************
            '' PARAMETERS
            ''   - pId: ID of the resource.
            '' ******************************************************************************************************************************
            ValidateParameters(ParameterValidationType.All, "Id")

            '' ******************************************************************************************************************************
            '' GET ENTITY AND DELETE
            '' ******************************************************************************************************************************
            Using Runtime.RuntimeContext.Repository.CreateExclusiveWriteContext()
                ' Loading and deleting both happen inside the same write context opened by the
                ' Using block.
                lTarget = Runtime.RuntimeContext.Repository.QueryEntity(Of Persistency.RootEntity)(New Guid(Request.Parameters("Id")))

                If (lTarget Is Nothing) Then
                    ' A well-formed GUID that matches nothing ends here; the caller turns the
                    ' exception into an error response.
                    Throw New Exception($"A root entity with ID '{Request.Parameters("Id")}' does not exist.")
                ElseIf (Not Persistency.Model.EntityModel.IsRootEntityType(lTarget.GetType)) Then
                    ' Typing the query as RootEntity is not enough on its own: the entity model
                    ' must also list the concrete runtime type as a root entity type.
                    Throw New Exception($"The entity type '{lTarget.GetType.Name}' cannot be deleted.")
                ElseIf (lTarget.GetType Is GetType(Persistency.Entities.Language)) Then
                    ' Language entities are refused even when the model lists Language as a root
                    ' entity type.
                    Throw New Exception($"Entity type '{lTarget.GetType.Name}' cannot be deleted.")
                Else
                    ' Returning from inside Using still disposes the write context, but only after
                    ' Delete has finished and its result has been converted.
                    Return Interop.InteropConverter.ConvertRepositoryOperationResultToInteropStructure(lTarget.Delete)
                End If
            End Using
        End Function

    End Class

End Namespace
