Namespace Data

    ''' <summary>
    ''' Describes one method of the server's API: the name sent as "Method", the HTTP method it
    ''' requires and the query parameters it reads. POST data is sent apart from the parameters.
    ''' </summary>
    Friend Class ApiMethodInformation

#Region "Properties"

        Friend ReadOnly Property Name As String = String.Empty
        Friend ReadOnly Property Description As String = String.Empty
        Friend ReadOnly Property Parameters As IEnumerable(Of String) = New String() {}
        Friend ReadOnly Property HttpRequestMethod As String = String.Empty

#End Region

#Region "Constructors"

        Private Sub New(pName As String, pHttpRequestMethod As String, pDescription As String, ParamArray pParameters() As String)
            Me.Name = pName
            Me.HttpRequestMethod = pHttpRequestMethod
            Me.Description = pDescription
            Me.Parameters = pParameters
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Gets the API methods the server offers.
        ''' </summary>
        Friend Shared Function GetMethods() As IEnumerable(Of ApiMethodInformation)
            Return {
                New ApiMethodInformation("CopyReport", "POST", "Copies a report into a workspace under a name. Datasource IDs are comma-separated and swapped pairwise.", "Id", "TargetWorkspaceId", "TargetReportName", "OldDatasourceIds", "NewDatasourceIds"),
                New ApiMethodInformation("CopyTask", "POST", "Copies or updates a task in a workspace. Datasource IDs are comma-separated and swapped pairwise.", "Id", "TargetWorkspaceId", "TargetTaskName", "OldDatasourceIds", "NewDatasourceIds", "KeepExecutionPlans"),
                New ApiMethodInformation("CopyWorkspace", "POST", "Copies a workspace.", "Id", "CopiedWorkspaceName"),
                New ApiMethodInformation("Delete", "DELETE", "Deletes a root entity.", "Id"),
                New ApiMethodInformation("DeploySelectedWorkspaceContent", "POST", "Deploys the comma-separated entities of a workspace to another server.", "WorkspaceId", "EntityIds", "Host", "Port", "Protocol", "AccessKey"),
                New ApiMethodInformation("DeployWorkspaceContent", "POST", "Deploys all reports and tasks of a workspace through a deployment profile (default: the first).", "WorkspaceId", "Name", "Description", "ProfileName"),
                New ApiMethodInformation("Download", "GET", "Returns a cached generated document.", "Id"),
                New ApiMethodInformation("EvaluateDatasourceExpression", "GET", "Evaluates code through a connector of a datasource.", "DatasourceId", "Code"),
                New ApiMethodInformation("ExecuteTask", "POST", "Executes a task. Delay is in seconds; Parameters reads name:value;value|name:value.", "TaskId", "Delay", "Parameters"),
                New ApiMethodInformation("ExecuteTaskAsync", "POST", "Requests a task's execution and returns its ID. Delay in seconds; Parameters: name:value;value|name:value.", "TaskId", "Delay", "Parameters"),
                New ApiMethodInformation("GetAlert", "GET", "Gets an alert.", "Id"),
                New ApiMethodInformation("GetAlerts", "GET", "Gets alerts.", "NamePattern", "UserId", "WorkspaceId", "DatasourceId"),
                New ApiMethodInformation("GetAuthenticatedUser", "GET", "Gets the user the request is authenticated as."),
                New ApiMethodInformation("GetAuthorizations", "GET", "Gets the authorizations of a workspace.", "WorkspaceId"),
                New ApiMethodInformation("GetBackupConfiguration", "GET", "Gets the backup configuration."),
                New ApiMethodInformation("GetConnections", "GET", "Gets connections.", "NamePattern", "WorkspaceId"),
                New ApiMethodInformation("GetCreateReportDocumentFromDatasourceObjectSpecificationFileTypeCompatibility", "GET", "Gets the file types a datasource object specification can produce as table, graphic and page layout."),
                New ApiMethodInformation("GetCreateReportDocumentRequestStatus", "GET", "Gets the status of a report document request.", "RequestId"),
                New ApiMethodInformation("GetCreateReportDocumentsRequestStatus", "GET", "Gets the status of a multiple report documents request.", "RequestId"),
                New ApiMethodInformation("GetDataExchangeConfiguration", "GET", "Gets the data exchange configuration."),
                New ApiMethodInformation("GetDatasource", "GET", "Gets a datasource.", "Id"),
                New ApiMethodInformation("GetDatasourceCache", "GET", "Gets the cache of a datasource.", "DatasourceId"),
                New ApiMethodInformation("GetDatasources", "GET", "Gets datasources.", "NamePattern", "WorkspaceId"),
                New ApiMethodInformation("GetDeploymentConfiguration", "GET", "Gets the deployment configuration."),
                New ApiMethodInformation("GetEffectiveDatasourceAuthorizations", "GET", "Gets the effective datasource authorizations of a user in a workspace.", "UserId", "WorkspaceId", "DatasourceId", "Permission"),
                New ApiMethodInformation("GetEffectiveReportAuthorizations", "GET", "Gets the effective report authorizations of a user in a workspace.", "UserId", "WorkspaceId", "ReportId", "Permission"),
                New ApiMethodInformation("GetEMailServers", "GET", "Gets e-mail servers.", "NamePattern"),
                New ApiMethodInformation("GetFileDownload", "GET", "Gets a file, or a ZIP archive of several files. File URIs are separated by semicolons.", "FileUris", "ZipFileName"),
                New ApiMethodInformation("GetGlobalPageSizes", "GET", "Gets all global page sizes."),
                New ApiMethodInformation("GetImpersonationDatasourceIds", "GET", "Gets the IDs of the impersonation datasources of a report or a datasource.", "ReportId", "DatasourceId"),
                New ApiMethodInformation("GetLanguages", "GET", "Gets the languages."),
                New ApiMethodInformation("GetQlikSenseApps", "GET", "Gets the apps of a Qlik Sense datasource.", "DatasourceId"),
                New ApiMethodInformation("GetReport", "GET", "Gets a report.", "Id"),
                New ApiMethodInformation("GetReportIdentifiers", "GET", "Gets the ID, name, type name and workspace ID of reports.", "NamePattern", "WorkspaceId"),
                New ApiMethodInformation("GetReports", "GET", "Gets reports.", "NamePattern", "WorkspaceId"),
                New ApiMethodInformation("GetReportSupportedFileTypes", "GET", "Gets the export file types a report supports.", "ReportId"),
                New ApiMethodInformation("GetRequest", "GET", "Gets a request.", "Id"),
                New ApiMethodInformation("GetRequestExecutionStatus", "GET", "Gets the status of a request execution.", "RequestId"),
                New ApiMethodInformation("GetRequiredDatasources", "GET", "Gets the IDs of the datasources an entity references.", "Id"),
                New ApiMethodInformation("GetSelfServiceReports", "GET", "Gets the reports of a workspace that a user may request.", "UserId", "WorkspaceId"),
                New ApiMethodInformation("GetSubscription", "GET", "Gets a subscription.", "Id"),
                New ApiMethodInformation("GetSubscriptions", "GET", "Gets subscriptions.", "NamePattern", "UserId", "WorkspaceId"),
                New ApiMethodInformation("GetTask", "GET", "Gets a task.", "Id"),
                New ApiMethodInformation("GetTaskIdentifiers", "GET", "Gets task identifiers.", "NamePattern", "WorkspaceId"),
                New ApiMethodInformation("GetTasks", "GET", "Gets tasks.", "NamePattern", "WorkspaceId"),
                New ApiMethodInformation("GetUser", "GET", "Gets a user.", "Id"),
                New ApiMethodInformation("GetUserGroups", "GET", "Gets user groups.", "NamePattern"),
                New ApiMethodInformation("GetUsers", "GET", "Gets users.", "NamePattern", "EMailAddressPattern", "CustomUsername", "WindowsAccountName"),
                New ApiMethodInformation("GetWin32UiContent", "GET", "Gets the native Win32 UI elements of a process.", "ProcessId"),
                New ApiMethodInformation("GetWorkspace", "GET", "Gets a workspace.", "Id"),
                New ApiMethodInformation("GetWorkspaces", "GET", "Gets workspaces.", "NamePattern"),
                New ApiMethodInformation("PatchAppId", "POST", "Sets the app ID of a Qlik Sense datasource.", "DatasourceId", "AppId"),
                New ApiMethodInformation("Persist", "POST", "Persists the root entity given as JSON in the POST data."),
                New ApiMethodInformation("QueryValueTable", "GET", "Gets the expressions of a value table, for a user if one is given.", "ValueTableName", "WorkspaceId", "UserId", "UserMatchCode"),
                New ApiMethodInformation("RebuildDatasourceCache", "POST", "Rebuilds the cache of a datasource.", "DatasourceId"),
                New ApiMethodInformation("ReplaceReferences", "POST", "Replaces an entity's references to one entity with references to another.", "Id", "CurrentId", "NewId"),
                New ApiMethodInformation("RequestReportDocumentAsync", "POST", "Requests the creation of a report document, specified as JSON in the POST data."),
                New ApiMethodInformation("RequestReportDocumentsAsync", "POST", "Requests the creation of one or more report documents, specified as JSON in the POST data.")
            }
        End Function

        ''' <summary>
        ''' The method ComboBox shows this text for each item.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.Name
        End Function

#End Region

    End Class

End Namespace
