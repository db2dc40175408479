' Holds seven API methods that ApiService finds by class name, so a request's Method value must
' equal the class name, for example GetAlerts. The five query methods all work the same way. They
' turn optional request parameters into a list of query conditions and pass the list as an array
' to QueryEntities. They then convert each entity to an interop structure and return the
' collection. CopyWorkspace and RebuildDatasourceCache first require their parameters, then load
' one entity by GUID, run a single action on it and return a success structure. When no filter
' parameter is given, the condition array is empty and is passed unchanged.
Namespace Services.Api.Methods

    ''' <summary>
    ''' Gets reports.
    ''' </summary>

    Friend Class GetReports
        Inherits ApiMethod

        '' ******************************************************************************************************************************
        '' PROPERTIES
        '' ******************************************************************************************************************************

        Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "GET"


        '' ******************************************************************************************************************************
        '' CONSTRUCTORS
        '' ******************************************************************************************************************************

        Friend Sub New(pRequest As Http.HttpRequest)
            ' ApiService creates this class through Activator with non-public instance binding and
            ' the request as the only argument, so every method class needs exactly this
            ' constructor signature.
            MyBase.New(pRequest)
        End Sub


        '' ******************************************************************************************************************************
        '' METHODS
        '' ******************************************************************************************************************************

        Friend Overrides Function Execute() As QuabeTor.Interop.IInteropObject
            '' ******************************************************************************************************************************
            '' PARAMETERS
            ''   - pNamePattern: Name pattern.
            ''   - pWorkspace: Workspace ID.
            '' ******************************************************************************************************************************

            Dim lQueryConditions As New List(Of Persistency.Querying.EntityQueryCondition)
            ' The element type of the collection fixes the structure each Report converts to; the
            ' returned collection is empty when the query yields nothing.
            Dim lResultStructure As New QuabeTor.Interop.InteropStructureCollection(Of QuabeTor.Interop.ReportStructure)

            ' Create query conditions.
            If (Request.Parameters.ContainsKey("NamePattern")) Then lQueryConditions.Add(New Persistency.Querying.EntityPropertyQueryCondition("Name", Persistency.Querying.EntityPropertyQueryOperator.MatchRegularExpressionPattern, Request.Parameters("NamePattern")))
            ' The inherited helper receives the same list and the name "Workspace"; any condition
            ' it appends is passed to the query together with the name pattern.
            AddWorkspaceFilterCondition(lQueryConditions, "Workspace")

            ' Enumerate entities and collect DTOs.
            For Each lReport As Persistency.Entities.Report In Runtime.RuntimeContext.Repository.QueryEntities(Of Persistency.Entities.Report)(lQueryConditions.ToArray)
                ' Entities are converted one at a time in the order the repository returns them,
                ' with no sorting or paging here.
                lResultStructure.Add(Interop.InteropConverter.ConvertToInteropStructure(lReport))
            Next

            ' Returned as the interop object that ApiService passes to
            ' HttpResponse.FromInteropObject.
            Return lResultStructure
        End Function

    End Class

    ''' <summary>
    ''' Gets datasources.
    ''' </summary>
    Friend Class GetDatasources
        Inherits ApiMethod

        '' ******************************************************************************************************************************
        '' PROPERTIES
        '' ******************************************************************************************************************************

        Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "GET"


        '' ******************************************************************************************************************************
        '' CONSTRUCTORS
        '' ******************************************************************************************************************************

        Friend Sub New(pRequest As Http.HttpRequest)
            ' Required so ApiService can construct the method from the request.
            MyBase.New(pRequest)
        End Sub


        '' ******************************************************************************************************************************
        '' METHODS
        '' ******************************************************************************************************************************

        Friend Overrides Function Execute() As QuabeTor.Interop.IInteropObject
            '' ******************************************************************************************************************************
            '' PARAMETERS
            ''   - pNamePattern: Name pattern.
            ''   - pWorkspace: Workspace ID.
            '' ******************************************************************************************************************************
            Dim lQueryConditions As New List(Of Persistency.Querying.EntityQueryCondition)
            ' Same pattern as GetReports, but the results are DatasourceStructure items.
            Dim lResultStructure As New QuabeTor.Interop.InteropStructureCollection(Of QuabeTor.Interop.DatasourceStructure)

            ' Create query conditions.
            If (Request.Parameters.ContainsKey("NamePattern")) Then lQueryConditions.Add(New Persistency.Querying.EntityPropertyQueryCondition("Name", Persistency.Querying.EntityPropertyQueryOperator.MatchRegularExpressionPattern, Request.Parameters("NamePattern")))
            ' Datasources are filtered by workspace in the same way as reports, with no user or
            ' datasource filter.
            AddWorkspaceFilterCondition(lQueryConditions, "Workspace")

            ' Enumerate entities and collect DTOs.
            For Each lDatasources As Persistency.Entities.Datasource In Runtime.RuntimeContext.Repository.QueryEntities(Of Persistency.Entities.Datasource)(lQueryConditions.ToArray)
                ' Each datasource becomes one structure; no query condition means every datasource
                ' returned by the repository is listed.
                lResultStructure.Add(Interop.InteropConverter.ConvertToInteropStructure(lDatasources))
            Next

            ' An empty collection is a valid result rather than an error.
            Return lResultStructure
        End Function

    End Class

    ''' <summary>
    ''' Gets alerts.
    ''' </summary>

    Friend Class GetAlerts
        Inherits ApiMethod

        '' ******************************************************************************************************************************
        '' PROPERTIES
        '' ******************************************************************************************************************************

        Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "GET"


        '' ******************************************************************************************************************************
        '' CONSTRUCTORS
        '' ******************************************************************************************************************************

        Friend Sub New(pRequest As Http.HttpRequest)
            ' Required so ApiService can construct the method from the request.
            MyBase.New(pRequest)
        End Sub


        '' ******************************************************************************************************************************
        '' METHODS
        '' ******************************************************************************************************************************

        Friend Overrides Function Execute() As QuabeTor.Interop.IInteropObject
            '' ******************************************************************************************************************************
            '' PARAMETERS
            ''   - pNamePattern: Name pattern.
            ''   - pWorkspace: Workspace ID.
            ''   - pUser: User ID.
            '' ******************************************************************************************************************************
            Dim lQueryConditions As New List(Of Persistency.Querying.EntityQueryCondition)
            ' Alerts are the only results here with three helper filters in addition to the name
            ' pattern.
            Dim lResultStructure As New QuabeTor.Interop.InteropStructureCollection(Of QuabeTor.Interop.AlertStructure)

            ' Create query conditions.
            If (Request.Parameters.ContainsKey("NamePattern")) Then lQueryConditions.Add(New Persistency.Querying.EntityPropertyQueryCondition("Name", Persistency.Querying.EntityPropertyQueryOperator.MatchRegularExpressionPattern, Request.Parameters("NamePattern")))
            ' User, workspace and datasource conditions are each delegated to an inherited helper
            ' with the matching name; all of them append to the one list.
            AddUserFilterCondition(lQueryConditions, "User")
            AddWorkspaceFilterCondition(lQueryConditions, "Workspace")
            ' Because every helper writes into the same list, their conditions reach QueryEntities
            ' together in a single array.
            AddDatasourceFilterCondition(lQueryConditions, "Datasource")

            ' Enumerate entities and collect DTOs.
            For Each lAlert As Persistency.Entities.Alert In Runtime.RuntimeContext.Repository.QueryEntities(Of Persistency.Entities.Alert)(lQueryConditions.ToArray)
                ' Each alert is converted to an AlertStructure in the order the query returns it.
                lResultStructure.Add(Interop.InteropConverter.ConvertToInteropStructure(lAlert))
            Next

            ' The collection goes back to ApiService for serialisation.
            Return lResultStructure
        End Function

    End Class

    ''' <summary>
    ''' Gets users.
    ''' </summary>
    Friend Class GetUsers
        Inherits ApiMethod

        '' ******************************************************************************************************************************
        '' PROPERTIES
        '' ******************************************************************************************************************************

        Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "GET"


        '' ******************************************************************************************************************************
        '' CONSTRUCTORS
        '' ******************************************************************************************************************************

        Friend Sub New(pRequest As Http.HttpRequest)
            ' Required so ApiService can construct the method from the request.
            MyBase.New(pRequest)
        End Sub


        '' ******************************************************************************************************************************
        '' METHODS
        '' ******************************************************************************************************************************

        Friend Overrides Function Execute() As QuabeTor.Interop.IInteropObject
            '' ******************************************************************************************************************************
            '' PARAMETERS
            ''   - pNamePattern: Name pattern.
            ''   - pEMailAddressPattern: E-mail address pattern.
            ''   - pCustomUsername: Custom username.
            ''   - pWindowsAccountName: Windows account name.
            '' ******************************************************************************************************************************
            Dim lQueryConditions As New List(Of Persistency.Querying.EntityQueryCondition)
            ' Users have no workspace filter; every condition is built here from the request
            ' parameters.
            Dim lResultStructure As New QuabeTor.Interop.InteropStructureCollection(Of QuabeTor.Interop.UserStructure)

            ' Create query conditions.
            If (Request.Parameters.ContainsKey("NamePattern")) Then lQueryConditions.Add(New Persistency.Querying.EntityPropertyQueryCondition("Name", Persistency.Querying.EntityPropertyQueryOperator.MatchRegularExpressionPattern, Request.Parameters("NamePattern")))
            ' Like NamePattern, the e-mail value is passed unchanged as the pattern for the
            ' MatchRegularExpressionPattern operator, applied to the EMailAddress property.
            If (Request.Parameters.ContainsKey("EMailAddressPattern")) Then lQueryConditions.Add(New Persistency.Querying.EntityPropertyQueryCondition("EMailAddress", Persistency.Querying.EntityPropertyQueryOperator.MatchRegularExpressionPattern, Request.Parameters("EMailAddressPattern")))
            ' A custom username adds two conditions, one on the flag and one on the name, so users
            ' without custom credentials are filtered on the flag as well.
            If (Request.Parameters.ContainsKey("CustomUsername")) Then
                ' The name comparison is EqualsCaseInsensitive: CustomUsername=admin is compared
                ' against a stored "Admin" without regard to case, while HasCustomCredentials must
                ' equal True.
                lQueryConditions.AddRange({New Persistency.Querying.EntityPropertyQueryCondition("HasCustomCredentials", Persistency.Querying.EntityPropertyQueryOperator.Equals, True), New Persistency.Querying.EntityPropertyQueryCondition("CustomUsername", Persistency.Querying.EntityPropertyQueryOperator.EqualsCaseInsensitive, Request.Parameters("CustomUsername"))})
            End If
            ' The Windows account filter follows the same two-condition shape as the custom
            ' username filter.
            If (Request.Parameters.ContainsKey("WindowsAccountName")) Then
                ' Pairs HasWindowsAccount = True with a case-insensitive match on
                ' WindowsAccountName.
                lQueryConditions.AddRange({New Persistency.Querying.EntityPropertyQueryCondition("HasWindowsAccount", Persistency.Querying.EntityPropertyQueryOperator.Equals, True), New Persistency.Querying.EntityPropertyQueryCondition("WindowsAccountName", Persistency.Querying.EntityPropertyQueryOperator.EqualsCaseInsensitive, Request.Parameters("WindowsAccountName"))})
            End If

            ' Enumerate entities and collect DTOs.
            For Each lUser As Persistency.Entities.User In Runtime.RuntimeContext.Repository.QueryEntities(Of Persistency.Entities.User)(lQueryConditions.ToArray)
                ' Each matching user becomes one UserStructure.
                lResultStructure.Add(Interop.InteropConverter.ConvertToInteropStructure(lUser))
            Next

            ' The collection goes back to ApiService for serialisation.
            Return lResultStructure
        End Function

    End Class

    ''' <summary>
    ''' Gets workspaces.
    ''' </summary>
    Friend Class GetWorkspaces
        Inherits ApiMethod

        '' ******************************************************************************************************************************
        '' PROPERTIES
        '' ******************************************************************************************************************************

        Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "GET"


        '' ******************************************************************************************************************************
        '' CONSTRUCTORS
        '' ******************************************************************************************************************************

        Friend Sub New(pRequest As Http.HttpRequest)
            ' Required so ApiService can construct the method from the request.
            MyBase.New(pRequest)
        End Sub


        '' ******************************************************************************************************************************
        '' METHODS
        '' ******************************************************************************************************************************

        Friend Overrides Function Execute() As QuabeTor.Interop.IInteropObject
            '' ******************************************************************************************************************************
            '' PARAMETERS
            ''   - pNamePattern: Name pattern.
            '' ******************************************************************************************************************************
            Dim lQueryConditions As New List(Of Persistency.Querying.EntityQueryCondition)
            ' Workspaces themselves are listed, so the only filter is the optional name pattern.
            Dim lResultStructure As New QuabeTor.Interop.InteropStructureCollection(Of QuabeTor.Interop.WorkspaceStructure)

            ' Create query conditions.
            If (Request.Parameters.ContainsKey("NamePattern")) Then lQueryConditions.Add(New Persistency.Querying.EntityPropertyQueryCondition("Name", Persistency.Querying.EntityPropertyQueryOperator.MatchRegularExpressionPattern, Request.Parameters("NamePattern")))

            ' Enumerate entities and collect DTOs.
            For Each lWorkspace As Persistency.Entities.Workspace In Runtime.RuntimeContext.Repository.QueryEntities(Of Persistency.Entities.Workspace)(lQueryConditions.ToArray)
                ' Each workspace becomes one WorkspaceStructure.
                lResultStructure.Add(Interop.InteropConverter.ConvertToInteropStructure(lWorkspace))
            Next

            ' The collection goes back to ApiService for serialisation.
            Return lResultStructure
        End Function

    End Class

    ''' <summary>
    ''' Copies a workspace.
    ''' </summary>
    Friend Class CopyWorkspace
        Inherits ApiMethod

        '' ******************************************************************************************************************************
        '' PROPERTIES
        '' ******************************************************************************************************************************

        Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "POST"


        '' ******************************************************************************************************************************
        '' CONSTRUCTORS
        '' ******************************************************************************************************************************

        Friend Sub New(pRequest As Http.HttpRequest)
            ' Required so ApiService can construct the method from the request.
            MyBase.New(pRequest)
        End Sub


        '' ******************************************************************************************************************************
        '' METHODS
        '' ******************************************************************************************************************************

        Friend Overrides Function Execute() As QuabeTor.Interop.IInteropObject
            '' ******************************************************************************************************************************
            '' PARAMETERS
            ''   - pId: ID of the resource.
            ''   - pCopiedWorkspaceName: Name of the copied workspace.
            '' ******************************************************************************************************************************
            ValidateParameters(ParameterValidationType.All, "Id", "CopiedWorkspaceName")

            ' Load workspace and copy.
            Using Runtime.RuntimeContext.Repository.CreateExclusiveWriteContext()
                ' Loading and copying happen inside one exclusive write context; an Id that is not
                ' a GUID makes the Guid constructor throw before any query runs.
                Dim lWorkspace As Persistency.Entities.Workspace = Runtime.RuntimeContext.Repository.QueryEntity(Of Persistency.Entities.Workspace)(New Guid(Request.Parameters("Id")))

                ' A well-formed GUID that matches no workspace ends the request with an error and
                ' no copy is made.
                If (lWorkspace Is Nothing) Then
                    Throw New Exception($"A workspace with ID '{Request.Parameters("Id")}' does not exist.")
                Else
                    ' The new name is passed exactly as given, with no checks in this method, and
                    ' the return value of CreateCopy is not used.
                    lWorkspace.CreateCopy(Request.Parameters("CopiedWorkspaceName"))
                End If
            End Using

            ' Reached only after the Using block has disposed the write context, so success is
            ' reported once the copy call has returned.
            Return New QuabeTor.Interop.SuccessStructure
        End Function

    End Class

    ''' <summary>
    ''' Rebuilds the cache of a datasource.
    ''' </summary>
    Friend Class RebuildDatasourceCache
        Inherits ApiMethod

        '' ******************************************************************************************************************************
        '' PROPERTIES
        '' ******************************************************************************************************************************

        Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "POST"


        '' ******************************************************************************************************************************
        '' CONSTRUCTORS
        '' ******************************************************************************************************************************

        Friend Sub New(pRequest As Http.HttpRequest)
            ' Required so ApiService can construct the method from the request.
            MyBase.New(pRequest)
        End Sub


        '' ******************************************************************************************************************************
        '' METHODS
        '' ******************************************************************************************************************************

        Friend Overrides Function Execute() As QuabeTor.Interop.IInteropObject
            ' Stays Nothing until the lookup below assigns it.
            Dim lDatasource As Persistency.Entities.Datasource = Nothing

            '' ******************************************************************************************************************************
            '' PARAMETERS
            ''   - pDatasourceId: ID of the datasource.
            '' ******************************************************************************************************************************
            ValidateParameters(ParameterValidationType.All, "DatasourceId")

            ' Unlike Delete and CopyWorkspace, the lookup and the rebuild are not wrapped in an
            ' exclusive write context.
            lDatasource = Runtime.RuntimeContext.Repository.QueryEntity(Of Persistency.Entities.Datasource)(New Guid(Request.Parameters("DatasourceId")))

            ' Rebuild datasource cache.
            If (lDatasource Is Nothing) Then
                ' A missing datasource is reported as an error instead of being skipped.
                Throw New Exception($"A datasource with ID '{Request.Parameters("DatasourceId")}' does not exist.")
            Else
                ' Runs inside the request, so the success structure below is returned only after
                ' RebuildCache returns; an exception from it reaches ApiService as an error
                ' response.
                lDatasource.RebuildCache()
            End If

            ' Success.
            Return New QuabeTor.Interop.SuccessStructure
        End Function

    End Class
End Namespace
