Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying

Namespace Services.Api.Methods

    ''' <summary>
    ''' Copies a report into a target workspace under a target name. A report with that name already
    ''' in the workspace is overwritten. Datasource references are swapped pairwise.
    ''' </summary>
    Friend Class CopyReport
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

            RequiredHttpRequestMethod = "POST"
        End Sub

        ''' <summary>
        ''' Executes the API method.
        ''' </summary>
        ''' <returns>Returns the execution result.</returns>
        Friend Overrides Function Execute() As QuabeTor.Interop.IInteropObject
            Dim lSourceReport As Report = Nothing
            Dim lTargetReport As Report = Nothing
            Dim lTargetWorkspace As Workspace = Nothing

            Dim lOldDatasources As New List(Of Datasource)
            Dim lNewDatasources As New List(Of Datasource)

            Dim lTargetReportVersion As Guid = Guid.Empty

            '**************
            'Validate parameters
            '**************
            ValidateParameters(ApiMethod.ParameterValidationType.All, {"Id", "TargetWorkspaceId", "TargetReportName", "OldDatasourceIds", "NewDatasourceIds"})

            '**************
            'Get the source report
            '**************
            lSourceReport = (From Report In Runtime.RuntimeContext.Repository.QueryEntities(Of Report)(New EntityPropertyQueryCondition("Id", EntityPropertyQueryOperator.Equals, New Guid(Request.Parameters("Id")))) 'repository
                             Select Report).FirstOrDefault

            '**************
            'Get the target workspace
            '**************
            lTargetWorkspace = (From Workspace In Runtime.RuntimeContext.Repository.QueryEntities(Of Workspace)(New EntityPropertyQueryCondition("Id", EntityPropertyQueryOperator.Equals, New Guid(Request.Parameters("TargetWorkspaceId")))) 'repository
                                Select Workspace).FirstOrDefault

            '**************
            'Get the target report
            '**************
            lTargetReport = (From Report In Runtime.RuntimeContext.Repository.QueryEntities(Of Report)(New EntityPropertyQueryCondition("Workspace", EntityPropertyQueryOperator.Equals, lTargetWorkspace),
                                                                                                       New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, Request.Parameters("TargetReportName"))) 'repository
                             Select Report).FirstOrDefault

            '**************
            'Get the old datasources
            '**************
            For Each lId In Request.Parameters("OldDatasourceIds").Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                ' Every ID must parse as a GUID. A malformed one fails the request before any
                ' report is changed; an empty list maps nothing.
                lOldDatasources.Add(Runtime.RuntimeContext.Repository.QueryEntity(Of Datasource)(New Guid(lId))) 'repository
            Next

            '**************
            'Get the new datasources
            '**************
            For Each lId In Request.Parameters("NewDatasourceIds").Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                lNewDatasources.Add(Runtime.RuntimeContext.Repository.QueryEntity(Of Datasource)(New Guid(lId))) 'repository
            Next

            ' Nothing is persisted before the final line, so any earlier failure leaves stored
            ' reports unchanged. On overwrite, the target's version is saved and restored around
            ' CopyFrom, so it keeps its own version rather than the source's.
            If lTargetReport Is Nothing Then
                'Create a new target report
                lTargetReport = lSourceReport.GetCopy()
            Else
                'Store version
                lTargetReportVersion = lTargetReport.Version

                'Overwrite target report with values of source report
                lTargetReport.CopyFrom(lSourceReport)

                'Restore the version
                lTargetReport.Version = lTargetReportVersion
            End If

            'Set new workspace and name
            lTargetReport.Workspace = lTargetWorkspace
            ' Workspace and name are set after copying, so they take precedence over values taken
            ' from the source in both branches.
            lTargetReport.Name = Request.Parameters("TargetReportName")

            '**************
            'Replace the old datasources with new ones
            '**************
            For lIndex As Integer = 0 To lOldDatasources.Count - 1
                ' Old and new datasources are paired by position. For example, OldDatasourceIds
                ' "a,b" with NewDatasourceIds "c,d" replaces a with c and b with d. The loop runs
                ' over the old list, so the new list needs at least as many entries.
                lTargetReport.ReplaceReferences(lOldDatasources(lIndex), lNewDatasources(lIndex))
            Next

            ' The report is saved once, with all replacements applied, and the repository
            ' operation result is returned.
            Return Interop.InteropConverter.ConvertRepositoryOperationResultToInteropStructure(Runtime.RuntimeContext.Repository.PersistEntity(lTargetReport))
        End Function

    End Class

End Namespace
