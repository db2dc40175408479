' Lists tasks as full interop structures over GET. Execute builds optional conditions, a name
' regular expression from NamePattern plus any workspace condition the base class adds, and runs
' one repository query. Each resulting task is converted through InteropConverter into the
' returned collection.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Runtime.RuntimeContext
Imports QuabeTor.Interop
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Interop

Namespace Services.Api.Methods

    ''' <summary>
    ''' Represents the "GetTasks" API method. This method is used to query tasks.
    ''' </summary>
    Friend Class GetTasks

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

            ' The request is stored by the base class for Execute to read.
            MyBase.New(pRequest)

        End Sub

#End Region

        '*************************************************************************************************************************
        '* API Method members
        '*************************************************************************************************************************

#Region "API Method members"

        ''' <see cref="ApiMethod.Execute" />
        Friend Overrides Function Execute() As IInteropObject

            ' Every condition gathered here is applied together in one query.
            Dim Conditions As New List(Of EntityQueryCondition)
            Dim Tasks As New InteropStructureCollection(Of TaskStructure)

            ' The name filter is applied only when NamePattern is present and is matched as a
            ' regular expression, so "Backup" matches any name containing it.
            If (Request.Parameters.ContainsKey("NamePattern") = True) Then Conditions.Add(New EntityPropertyQueryCondition(NameOf(Task.Name), EntityPropertyQueryOperator.MatchRegularExpressionPattern, Request.Parameters("NamePattern")))

            ' Workspace filtering is left to the base class, with Task.Workspace named as the
            ' property to filter on.
            MyBase.AddWorkspaceFilterCondition(Conditions, NameOf(Task.Workspace))

            For Each Task In RuntimeContext.Repository.QueryEntities(Of Task)(Conditions.ToArray())

                ' Each task goes through the same conversion that GetTask uses for a single task.
                Tasks.Add(InteropConverter.ConvertToInteropStructure(Task))

            Next

            ' No matches give an empty collection, not an exception.
            Return Tasks

        End Function

#End Region

    End Class

End Namespace
