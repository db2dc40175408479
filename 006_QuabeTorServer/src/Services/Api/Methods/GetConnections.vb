Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Querying

Namespace Services.Api.Methods

    ''' <summary>
    ''' Lists connections as interop structures. The workspace filter is always applied, and an
    ''' optional regular expression can filter on the connection name.
    ''' </summary>
    Friend Class GetConnections
        Inherits ApiMethod

        ''' <summary>
        ''' Represents the required HTTP request method.
        ''' </summary>
        Friend Overrides ReadOnly Property RequiredHttpRequestMethod() As String

        ''' <summary>
        ''' Creates a new API method instance.
        ''' </summary>
        ''' <param name="pRequest">The HTTP request.</param>
        Friend Sub New(pRequest As Http.HttpRequest)
            MyBase.New(pRequest)

            RequiredHttpRequestMethod = "GET"
        End Sub

        ''' <summary>
        ''' Executes the API method.
        ''' </summary>
        ''' <returns>Returns the execution result.</returns>
        Friend Overrides Function Execute() As QuabeTor.Interop.IInteropObject
            ' All conditions go into one query. The workspace filter and the optional name pattern
            ' must both match.
            Dim lQueryConditions As New List(Of EntityQueryCondition)
            Dim lConnections As QuabeTor.Interop.InteropStructureCollection(Of QuabeTor.Interop.ConnectionStructure) = New QuabeTor.Interop.InteropStructureCollection(Of QuabeTor.Interop.ConnectionStructure)

            '**************
            'Add general connections query conditions
            '**************
            If Request.Parameters.ContainsKey("NamePattern") Then lQueryConditions.Add(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.MatchRegularExpressionPattern, Request.Parameters("NamePattern")))

            '**************
            'Add workspace filter condition
            '**************
            AddWorkspaceFilterCondition(lQueryConditions, "Workspace")

            '**************
            'Query the connections
            '**************
            For Each lConnection In Runtime.RuntimeContext.Repository.QueryEntities(Of Persistency.Entities.Connection)(lQueryConditions.ToArray()) 'repository
                ' If nothing matches, an empty collection is returned rather than an error.
                lConnections.Add(Interop.InteropConverter.ConvertToInteropStructure(lConnection))
            Next

            Return lConnections
        End Function

    End Class

End Namespace
