' Copies a source task into a target workspace under a given name, or overwrites the task already
' there with that name. Execute reads the request parameters, loads the source task, target
' workspace, any existing target task and two datasource lists, then either builds a fresh copy or
' copies the source over the existing task. The moved task gets its workspace, its name and its
' datasource remappings in that order, and the result of persisting it is converted to an interop
' structure for the response.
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
    ''' Represents the "CopyTask" API method. This method is used to copy or update a task.
    ''' </summary>
    Friend Class CopyTask

        Inherits ApiMethod

        '*************************************************************************************************************************
        '* Main
        '*************************************************************************************************************************

#Region "Main"

        ''' <see cref="ApiMethod.RequiredHttpRequestMethod" />
        Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "POST"

        ''' <summary>
        ''' Creates a new instance.
        ''' </summary>
        ''' <param name="pRequest">HTTP request.</param>
        Friend Sub New(pRequest As HttpRequest)

            MyBase.New(pRequest)

        End Sub

#End Region

        '*************************************************************************************************************************
        '* API Method members
        '*************************************************************************************************************************

#Region "API Method members"

        ''' <see cref="ApiMethod.Execute" />
        Friend Overrides Function Execute() As IInteropObject

            Dim SourceTask As Task = Nothing, Task As Task = Nothing
            Dim TargetWorkspace As Workspace = Nothing
            Dim OldDatasources, NewDatasources As List(Of Datasource)
            Dim ObsoleteExecutionPlans As New List(Of ExecutionPlan)
            Dim TaskVersion As Guid = System.Guid.Empty
            Dim KeepExecutionPlans As Boolean = False

            ' All six parameters are validated here because each one is read below without further
            ' checks.
            Me.ValidateParameters(ApiMethod.ParameterValidationType.All, "Id", "TargetWorkspaceId", "TargetTaskName", "OldDatasourceIds", "NewDatasourceIds", "KeepExecutionPlans")

            ' Convert.ToBoolean accepts "True" or "False" in any letter case.
            KeepExecutionPlans = Convert.ToBoolean(Request.Parameters("KeepExecutionPlans"))

            SourceTask = RuntimeContext.Repository.QueryEntities(Of Task) _
                ({New EntityPropertyQueryCondition(NameOf(Task.Id), EntityPropertyQueryOperator.Equals, New Guid(Request.Parameters("Id")))}).FirstOrDefault()
            TargetWorkspace = RuntimeContext.Repository.QueryEntities(Of Workspace) _
                (New EntityPropertyQueryCondition(NameOf(Task.Id), EntityPropertyQueryOperator.Equals, New Guid(Request.Parameters("TargetWorkspaceId")))).FirstOrDefault()
            ' The task is looked up by workspace and name together, so a task with the same name
            ' in another workspace is not matched; finding one switches the method from copying to
            ' updating.
            Task = RuntimeContext.Repository.QueryEntities(Of Task) _
                (New EntityQueryComponent() {New EntityPropertyQueryCondition(NameOf(Task.Workspace), EntityPropertyQueryOperator.Equals, TargetWorkspace),
                                             New EntityPropertyQueryCondition(NameOf(Task.Name), EntityPropertyQueryOperator.Equals, Request.Parameters("TargetTaskName"))}).FirstOrDefault()

            OldDatasources = New List(Of Datasource)
            ' Empty entries are skipped, so an empty list maps nothing.
            For Each OldDatasourceId In Request.Parameters("OldDatasourceIds").Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                OldDatasources.Add(RuntimeContext.Repository.QueryEntity(Of Datasource)(New Guid(OldDatasourceId)))
            Next
            NewDatasources = New List(Of Datasource)
            ' Entries are paired with the old datasource list by position, so both lists are
            ' expected to have the same order and length.
            For Each NewDatasourceId In Request.Parameters("NewDatasourceIds").Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                NewDatasources.Add(RuntimeContext.Repository.QueryEntity(Of Datasource)(New Guid(NewDatasourceId)))
            Next

            If (Task Is Nothing) Then

                ' With no task of that name in the target workspace, a new copy of the source is
                ' created.
                Task = SourceTask.GetCopy

            Else

                ' The existing plans are captured before CopyFrom, which may replace them with the
                ' source's plans.
                ObsoleteExecutionPlans.AddRange(Task.ExecutionPlans)

                ' The existing task's version is kept, so the overwrite does not take on the
                ' source's version.
                TaskVersion = Task.Version
                Task.CopyFrom(SourceTask)
                Task.Version = TaskVersion

                ' When kept, the copied plans are discarded and the target's previous plans
                ' restored; otherwise the plans from CopyFrom stay.
                If (KeepExecutionPlans = True) Then

                    Task.ExecutionPlans.Clear()
                    Task.ExecutionPlans.AddRange(ObsoleteExecutionPlans)

                End If

            End If

            ' This runs after both branches, so a new copy and an overwritten task both end up in
            ' the target workspace under the requested name.
            Task.Workspace = TargetWorkspace
            Task.Name = Request.Parameters("TargetTaskName")

            ' For example, OldDatasourceIds "a,b" with NewDatasourceIds "c,d" replaces references
            ' to a with c and references to b with d.
            For I = 0 To OldDatasources.Count - 1

                Task.ReplaceReferences(OldDatasources(I), NewDatasources(I))

            Next

            ' The task is persisted and the repository's operation result is returned to the
            ' caller in interop form.
            Return InteropConverter.ConvertRepositoryOperationResultToInteropStructure(RuntimeContext.Repository.PersistEntity(Task))

        End Function

#End Region

    End Class

End Namespace
