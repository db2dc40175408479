' Returns a single workspace by ID over GET. Execute requires the Id parameter, queries workspaces
' whose Id equals the parsed GUID, and converts the first match to an interop structure. An
' unknown ID raises an exception that quotes the ID.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Runtime.RuntimeContext
Imports QuabeTor.Interop
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Interop

Namespace Services.Api.Methods

    ''' <summary>
    ''' Represents the "GetWorkspace" API method. This method is used to query a workspace.
    ''' </summary>
    Friend Class GetWorkspace

        Inherits ApiMethod

        '*************************************************************************************************************************
        '* Main
        '*************************************************************************************************************************

#Region "Main"

        ''' <see cref="ApiMethod.RequiredHttpRequestMethod" />
        Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "GET"

        ''' <summary>
        ''' Creates a new instance.
        ''' </summary>
        ''' <param name="pRequest">HTTP request.</param>
        Friend Sub New(pRequest As HttpRequest)

            ' The base class keeps the request, and Execute takes the Id parameter from it.
            MyBase.New(pRequest)

        End Sub

#End Region

        '*************************************************************************************************************************
        '* API Method members
        '*************************************************************************************************************************

#Region "API Method members"

        ''' <see cref="ApiMethod.Execute" />
        Friend Overrides Function Execute() As IInteropObject

            ' Id is mandatory, and New Guid then throws a FormatException for text that is not a
            ' GUID.
            Me.ValidateParameters(ApiMethod.ParameterValidationType.All, "Id")

            Dim Workspaces As EntityList(Of Workspace) = RuntimeContext.Repository.QueryEntities(Of Workspace) _
                (New EntityPropertyQueryCondition(NameOf(Workspace.Id), EntityPropertyQueryOperator.Equals, New Guid(Request.Parameters("Id"))))

            ' When nothing matches, the call fails with the requested ID in the message instead of
            ' returning an empty result.
            If (Workspaces.Count = 0) Then Throw New Exception($"A workspace with ID '{Request.Parameters("Id")}' does not exist.")

            ' The list is non-empty at this point, so First returns the workspace.
            Return InteropConverter.ConvertToInteropStructure(Workspaces.First)

        End Function

#End Region

    End Class

End Namespace
