' Handles a POST API call that turns a JSON payload into a stored request for report documents.
' Execute parses the "RequestData" parameter and logs the impersonated identity. It then resolves
' the workspace, datasource and report by GUID and fills a CreateReportDocumentsRequest with
' filters, custom actions, parameter values, cycling and e-mail settings. Persisting that request
' returns either the new request's Id as a GuidStructure or the failed repository result converted
' to an interop structure.
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Interop
Imports QuabeTor.Interop
Imports System.Text.Json.Nodes
Imports QuabeTor.Server.Logging

Namespace Services.Api.Methods
	''' <summary>
	''' Requests the creation of one or multiple report documents.
	''' </summary>
	Friend Class RequestReportDocumentsAsync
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
            Dim createReportDocumentsRequest As CreateReportDocumentsRequest = Nothing
            Dim persistencyOperationResult As RepositoryOperationResult = Nothing
            Dim datasource As Datasource = Nothing
            Dim report As Report = Nothing
            Dim requestJsonData As JsonObject = Nothing
            Dim rootCustomActionAdded As Boolean = False
            ' JsonNode.Parse throws on malformed JSON, and the CType cast fails if the payload's
            ' root is not a JSON object, so later lookups can assume an object.
            requestJsonData = CType(JsonNode.Parse(Me.Request.Parameters("RequestData")), JsonObject)
            ' The logger gets a function that builds an anonymous object with UserId and
            ' UserDirectory. Each value is read in its own Try, so a failure on one field leaves
            ' that field as "?" without affecting the other.
            EnhancedTaskExecutionLogger.Instance.Write(Me.GetType().Name, Function()
                                                                              Dim userDirectory As String = "?"
                                                                              Dim userId As String = "?"
                                                                              Try
                                                                                  userDirectory = requestJsonData.GetObject("ImpersonationIdentity", Nothing).GetString("UserDirectory", "")
                                                                              Catch ex As Exception
                                                                              End Try
                                                                              Try
                                                                                  userId = requestJsonData.GetObject("ImpersonationIdentity", Nothing).GetString("UserId", "")
                                                                              Catch ex As Exception
                                                                              End Try
                                                                              Return New With {.UserId = userId, .UserDirectory = userDirectory}
                                                                          End Function)
            ' A missing WorkspaceId falls back to an empty string, which the Guid constructor
            ' rejects with a FormatException. A malformed id therefore fails here, before the
            ' Nothing check below; that check only covers well-formed ids that match no workspace.
            ' The same holds for the datasource, report and user ids.
            Dim workspace = RuntimeContext.Repository.QueryEntity(Of Workspace)(New Guid(requestJsonData.GetString("WorkspaceId", "")))
            If workspace Is Nothing Then Throw New Exception(String.Format("A workspace with the given ID does not exist."))
            ' The datasource and report are resolved through the workspace rather than the
            ' repository, so their ids must belong to this workspace.
            datasource = workspace.GetDatasource(New Guid(requestJsonData.GetString("DatasourceId", "")))
            If datasource Is Nothing Then Throw New Exception(String.Format("A datasource with the given ID does not exist."))
            report = workspace.GetReport(New Guid(requestJsonData.GetString("ReportId", "")))
            If report Is Nothing Then Throw New Exception(String.Format("A report with the given ID does not exist."))
            createReportDocumentsRequest = New CreateReportDocumentsRequest
            With createReportDocumentsRequest
                .Specification = New Entities.CreateReportDocumentFromReportSpecification
                ' The filter collection is serialized back to a JSON string so InteropContext can
                ' deserialize it. The CType cast throws if the converted structure is not a
                ' DatasourceFilterCollection.
                If requestJsonData.GetObject("CustomFilterCollection", Nothing) IsNot Nothing Then
                    .CustomFilters = CType(InteropConverter.ConvertFromInteropStructure(InteropContext.DeserializeStructure(requestJsonData.GetObject("CustomFilterCollection", Nothing).ToJsonString)), Entities.DatasourceFilterCollection)
                End If
                If requestJsonData.GetObject("CustomActions", Nothing) IsNot Nothing Then
                    Dim customActions As IEnumerable(Of InteropStructure)
                    Dim customAction As Object
                    Dim customFilterAction As Entities.FilterDatasourceFieldAction
                    Dim resetFilterAction As Entities.RemoveMultipleDatasourceFieldFilterRestrictionsAction
                    customActions = InteropContext.DeserializeCollection(requestJsonData.GetObject("CustomActions", Nothing).ToJsonString)
                    For Each customActionStructure As InteropStructure In customActions
                        customAction = InteropConverter.ConvertFromInteropStructure(customActionStructure)
                        ' A reset action that removes every filter restriction ("*") on a
                        ' datasource is inserted once, just before the first
                        ' FilterDatasourceFieldAction. Example: actions [A, F1, F2], where only F1
                        ' and F2 are filter actions, become [A, Reset(F1's datasource), F1, F2].
                        If Not rootCustomActionAdded Then
                            customFilterAction = TryCast(customAction, Entities.FilterDatasourceFieldAction)
                            If customFilterAction IsNot Nothing Then
                                resetFilterAction = New Entities.RemoveMultipleDatasourceFieldFilterRestrictionsAction
                                resetFilterAction.Datasource = customFilterAction.DatasourceField.Datasource
                                resetFilterAction.FieldSelector = "*"
                                .CustomActions.Add(resetFilterAction)
                                rootCustomActionAdded = True
                            End If
                        End If
                        ' Every converted action is added, whatever its kind; one that is not an
                        ' Action makes the cast throw.
                        .CustomActions.Add(CType(customAction, Server.Persistency.Entities.Action))
                    Next customActionStructure
                End If
                With .Specification
                    .Report = report
                    ' A missing FileType becomes Integer.MinValue cast to the enum, with no check
                    ' here. Only AdobePdfDocument gets a settings object.
                    .FileType = CType(requestJsonData.GetInt32("FileType", Integer.MinValue), Io.FileType)
                    If .FileType = Io.FileType.AdobePdfDocument Then .FileTypeSettings = New Entities.AdobePdfDocumentFileTypeSettings
                    For Each parameterJsonData In requestJsonData.GetArray("ParameterValues/Items", New JsonArray())
                        ' When cycling feeds a parameter, the supplied values for that parameter
                        ' are dropped because it is fed with the cycle value instead. Example:
                        ' PerformCycle and CycleFeedParameter true with CycleParameterName
                        ' "Region" drops the "Region" entry and keeps every other entry.
                        If requestJsonData.GetBoolean("PerformCycle", False) AndAlso requestJsonData.GetBoolean("CycleFeedParameter", False) AndAlso requestJsonData.GetString("CycleParameterName", "") = parameterJsonData.GetString("ParameterName", "") Then Continue For
                        .ParameterValues.Add(New Entities.ParameterValue)
                        ' Last is the ParameterValue added just above. Each item's "Code" is
                        ' parsed with Expression.FromCode, unlike the e-mail texts, which are
                        ' stored as constants.
                        With .ParameterValues.Last
                            .ParameterName = parameterJsonData.GetString("ParameterName", "")
                            For Each valueExpressionAsString In parameterJsonData.GetArray("Values/Items", New JsonArray())
                                .Values.Add(Expression.FromCode(valueExpressionAsString.GetString("Code", "")))
                            Next valueExpressionAsString
                        End With
                    Next parameterJsonData
                End With
                .Language = Language.FromCode(requestJsonData.GetString("LanguageCode", "en"), Nothing)
                .Origin = Entities.Request.RequestOrigin.ApiService
                .PerformCycle = requestJsonData.GetBoolean("PerformCycle", False)
                ' The cycle field, the fed parameter and the zip file name are set only when
                ' PerformCycle is true; otherwise they keep the specification's values.
                If .PerformCycle Then
                    .CycleField = New Entities.DatasourceFieldReference(datasource, requestJsonData.GetString("CycleFieldName", ""))
                    If requestJsonData.GetBoolean("CycleFeedParameter", False) Then
                        .FeedParameterWithCycleValue = True
                        .CycleParameterName = requestJsonData.GetString("CycleParameterName", "")
                    End If
                    .ZipFileName = requestJsonData.GetString("CycleZipFileName", "")
                End If
                If requestJsonData.GetBoolean("DistributeByEMail", False) Then
                    .SendByEMail = True
                    ' Splitting keeps spaces and empty entries, so "a@x; b@y;" yields "a@x", "
                    ' b@y" and "".
                    .EMailAddresses = requestJsonData.GetString("EMailAddresses", "").Split(CChar(";"))
                    .CustomEMailMessageSubject = Expression.FromConstant(requestJsonData.GetString("EMailSubject", ""))
                    .CustomEMailMessageBody = Expression.FromConstant(requestJsonData.GetString("EMailBody", ""))
                End If
                ' This top-level UserId assigns the request's user. The ImpersonationIdentity
                ' UserId above is only logged.
                .User = RuntimeContext.Repository.QueryEntity(Of User)(New Guid(requestJsonData.GetString("UserId", "")))
            End With
            ' The request is saved only here, after it is fully built. Success decides whether the
            ' caller gets the new Id or the repository's failure details.
            persistencyOperationResult = createReportDocumentsRequest.Persist
            If persistencyOperationResult.Success = False Then
                result = InteropConverter.ConvertRepositoryOperationResultToInteropStructure(persistencyOperationResult)
            Else
                result = New GuidStructure(createReportDocumentsRequest.Id)
            End If
            Return result
        End Function
#End Region
    End Class
End Namespace
