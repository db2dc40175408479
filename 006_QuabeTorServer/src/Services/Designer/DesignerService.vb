' Answers the designer client's HTTP requests by dispatching on the RequestType parameter.
' IsAlive, HasValidLicense and DownloadDesignerPackage need no workspace. Every other type needs a
' WorkspaceId and a user with ManageContent permission on it, and runs with Workspace.Current set
' to that workspace until a Finally clears it. Entities arrive as interop structures deserialized
' from RequestData, are converted or patched into internal entities through InteropConverter, and
' go back as serialized structures through the CreateResponse overloads. Preview creation queues
' an engine duty whose id the client later uses to poll or abort, and exceptions reaching
' GetResponse are logged and answered as an ExceptionStructure.
Imports System.Globalization
Imports System.IO
Imports QuabeTor.Interop
Imports QuabeTor.Server.Compilers
Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Documents
Imports QuabeTor.Server.Documents.Pdf
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Extensions
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Interop
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Parsing
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Ui

Namespace Services.Designer
  ''' <summary>
  ''' Represents the context for handling designer-related operations.
  ''' </summary>
  <Service("Designer Service", True, HttpAuthenticationMethod.None, HttpAuthenticationMethod.ServiceToken)>
  Partial Friend Class DesignerService
    Inherits Service

#Region "Private fields"

    ''' <summary>
    ''' Backing value for AllowsCors; nothing in this class changes it, so the service reports
    ''' false.
    ''' </summary>
    Private _AllowsCors As Boolean = False
    ''' <summary>
    ''' Receives the exceptions caught in GetResponse, filed under the "DesignerService" name.
    ''' </summary>
    Private _LogWriter As New RawLogWriter("DesignerService")

#End Region

#Region "Internal properties"

    Friend Overrides ReadOnly Property AllowsCors As Boolean
      Get
        Return Me._AllowsCors
      End Get
    End Property

#End Region

#Region "Private properties"

    Private ReadOnly Property LogWriter As RawLogWriter
      Get
        Return Me._LogWriter
      End Get
    End Property

#End Region

#Region "Internal methods"

    ''' <summary>
    ''' Accepts every user at this level; the real permission check is the per-workspace
    ''' ManageContent test inside GetResponse.
    ''' </summary>
    Friend Overrides Function PerformAuthorization(pUser As User) As Boolean
      Return True
    End Function

    Friend Overrides Function GetResponse(pRequest As HttpRequest) As HttpResponse
      Try
        ' A missing RequestType throws, and the Catch at the end turns that into a serialized
        ' ExceptionStructure instead of an HTTP failure.
        If Not pRequest.Parameters.ContainsKey("RequestType") Then Throw New Exception("The parameter 'RequestType' needs to be supplied.")
        Dim lRequestType As String = pRequest.Parameters("RequestType")
        Select Case lRequestType
          Case "IsAlive"
            Return Me.CreateSuccessResponse()
          Case "HasValidLicense"
            ' The null-conditional gives Nothing when no license is configured, and If(..., False)
            ' maps that to false. Unlike the other answers, this one is serialized as XML code.
            Return HttpResponse.FromXmlCode(New BooleanStructure(If(LicenseConfiguration.GetLicense?.IsValid, False)).Serialize)
          Case "DownloadDesignerPackage"
            ' Sends the raw bytes of Designer.zip from the data directory; if the file is absent,
            ' ReadAllBytes throws and the client gets an exception response.
            Return HttpResponse.FromData(File.ReadAllBytes($"{RuntimeContext.DataDirectoryPath}\Designer\Designer.zip"))
          Case Else
            If Not pRequest.Parameters.ContainsKey("WorkspaceId") Then Throw New Exception("The parameter 'WorkspaceId' needs to be supplied.")
            ' WorkspaceId must parse as a Guid, otherwise New Guid throws before any workspace
            ' lookup.
            Dim lWorkspace = RuntimeContext.Repository.QueryEntity(Of Workspace)(New Guid(pRequest.Parameters("WorkspaceId")))
            ' A request without a user fails here, so only authenticated callers with
            ' ManageContent on the workspace reach the handlers below.
            If pRequest.User Is Nothing OrElse Not pRequest.User.HasWorkspaceAuthorization(lWorkspace, WorkspaceAuthorization.WorkspacePermission.ManageContent) Then Throw New Exception($"The user may not manage the content of the workspace '{pRequest.Parameters("WorkspaceId")}'.")
            ' Sets the ambient workspace for the repository and entity calls that follow. The
            ' Finally clears it on every return or throw, so it is not left set after the request.
            Workspace.Current = lWorkspace
            Try
              Select Case pRequest.Parameters("RequestType")
                Case "Delete" : Return Me.GetDeleteResponse(InteropContext.DeserializeStructure(Of RootEntityStructure)(pRequest.Parameters("RequestData")))
                Case "Persist" : Return Me.GetPersistResponse(InteropContext.DeserializeStructure(Of RootEntityStructure)(pRequest.Parameters("RequestData")))
                Case "GetReport" : Return Me.CreateResponse(InteropConverter.ConvertToInteropStructure(RuntimeContext.Repository.QueryEntity(Of Report)(New Guid(pRequest.Parameters("Id")))))
                Case "ValidateReport" : Return Me.GetValidateResponse(InteropContext.DeserializeStructure(Of RootEntityStructure)(pRequest.Parameters("RequestData")))
                Case "GetGlobalModules"
                  Dim lCollection As New InteropStructureCollection(Of GlobalModuleStructure)
                  For Each lGlobalModule In RuntimeContext.Repository.QueryEntities(Of GlobalModule)()
                    lCollection.Add(InteropConverter.ConvertToInteropStructure(lGlobalModule))
                  Next
                  Return Me.CreateResponse(lCollection)
                Case "GetGlobalVariables"
                  Dim lCollection As New InteropStructureCollection(Of GlobalVariableStructure)
                  For Each lGlobalVariable In RuntimeContext.Repository.QueryEntities(Of GlobalVariable)()
                    lCollection.Add(InteropConverter.ConvertToInteropStructure(lGlobalVariable))
                  Next
                  Return Me.CreateResponse(lCollection)
                Case "GetGlobalStyles"
                  Dim lCollection As New InteropStructureCollection(Of GlobalStyleStructure)
                  For Each lGlobalStyle In RuntimeContext.Repository.QueryEntities(Of GlobalStyle)()
                    lCollection.Add(InteropConverter.ConvertToInteropStructure(lGlobalStyle))
                  Next
                  Return Me.CreateResponse(lCollection)
                Case "GetValueTables"
                  Dim lCollection As New InteropStructureCollection(Of ValueTableStructure)
                  ' Value tables, connections, datasources and caches come from the workspace
                  ' object, while global modules, variables and styles above are queried from the
                  ' repository directly.
                  For Each lValueTable In lWorkspace.GetValueTables()
                    lCollection.Add(InteropConverter.ConvertToInteropStructure(lValueTable))
                  Next
                  Return Me.CreateResponse(lCollection)
                Case "GetConnections"
                  Dim lCollection As New InteropStructureCollection(Of ConnectionStructure)
                  For Each lConnection In lWorkspace.GetConnections()
                    lCollection.Add(InteropConverter.ConvertToInteropStructure(lConnection))
                  Next
                  Return Me.CreateResponse(lCollection)
                Case "GetDatasources"
                  Dim lCollection As New InteropStructureCollection(Of DatasourceStructure)
                  For Each lDatasource In lWorkspace.GetDatasources()
                    lCollection.Add(InteropConverter.ConvertToInteropStructure(lDatasource))
                  Next
                  Return Me.CreateResponse(lCollection)
                Case "GetDatasourceCaches"
                  Dim lCollection As New InteropStructureCollection(Of DatasourceCacheStructure)
                  For Each lDatasourceCache In lWorkspace.GetDatasourceCaches()
                    lCollection.Add(InteropConverter.ConvertToInteropStructure(lDatasourceCache))
                  Next
                  Return Me.CreateResponse(lCollection)
                Case "GetDatasourceFieldValues" : Return Me.GetGetDatasourceFieldValuesResponse(InteropContext.DeserializeStructure(Of DatasourceFieldReferenceStructure)(pRequest.Parameters("RequestData")))
                ' FileType is parsed as a byte with the invariant culture, e.g. "2" becomes 2, and
                ' is later cast to Io.FileType. Non-numeric text or values above 255 throw.
                Case "CreatePreviewCreationDuty" : Return Me.GetCreatePreviewCreationDutyResponse(InteropContext.DeserializeStructure(Of ReportStructure)(pRequest.Parameters("RequestData")), Convert.ToByte(pRequest.Parameters("FileType"), CultureInfo.InvariantCulture), pRequest.User)
                Case "GetPreviewCreationDutyStatus" : Return Me.GetPreviewCreationDutyStatusResponse(New Guid(pRequest.Parameters("Id")))
                ' Answers success straight after asking the engine to abort, without reporting
                ' whether a duty with that id existed.
                Case "AbortPreviewCreationDuty" : RuntimeContext.ExecutionEngine.AbortDuty(New Guid(pRequest.Parameters("Id"))) : Return Me.CreateSuccessResponse()
                Case "GetUserThemeContent" : Return Me.CreateResponse(New StringStructure(UiSupporter.GetThemeContent(pRequest.User.ThemeName)))
                Case "PerformExpressionSyntaxValidation" : Return Me.CreateExpressionSyntaxValidationResponse(InteropContext.Deserialize(pRequest.Parameters("RequestData")))
                ' The throw happens inside the inner Try, so the Finally still clears
                ' Workspace.Current before the outer Catch logs it.
                Case Else : Throw New Exception($"The request type '{pRequest.Parameters("RequestType")}' is not supported.")
              End Select
            Finally
              Workspace.Current = Nothing
            End Try
        End Select
      Catch ex As Exception
        Me.LogWriter.WriteException(ex, "")
        Return HttpResponse.FromJson(New ExceptionStructure(ex).Serialize)
      End Try
    End Function

    ''' <summary>
    ''' Finds the stored entity by the internal type matching the structure's type and its Id. A new
    ''' entity is converted whole, while an existing one is patched in place. On success the client
    ''' receives the entity's Version as a GuidStructure; otherwise it receives the converted
    ''' RepositoryOperationResult.
    ''' </summary>
    Private Function GetPersistResponse(pEntity As RootEntityStructure) As HttpResponse
      Dim lEntity As RootEntity = Nothing
      Dim lResult As RepositoryOperationResult = Nothing
      lEntity = RuntimeContext.Repository.QueryEntity(InteropConverter.GetMatchingInternalType(pEntity.GetType), pEntity.Id)
      If lEntity Is Nothing Then
        lEntity = DirectCast(InteropConverter.ConvertFromInteropStructure(pEntity), RootEntity)
      Else
        InteropConverter.PatchEntityFromInteropStructure(pEntity, lEntity)
      End If
      lResult = lEntity.Persist()
      If lResult.Success Then
        Return Me.CreateResponse(New GuidStructure(lEntity.Version))
      Else
        Return Me.CreateResponse(lResult)
      End If
    End Function

    ''' <summary>
    ''' An entity that cannot be found counts as deleted, so sending the same delete twice yields
    ''' success both times. Only a failed Delete returns the operation result.
    ''' </summary>
    Private Function GetDeleteResponse(pEntity As RootEntityStructure) As HttpResponse
      Dim lEntity As RootEntity = Nothing
      Dim lType As Type = Nothing
      Dim lResult As RepositoryOperationResult = Nothing
      lType = InteropConverter.GetMatchingInternalType(pEntity.GetType)
      lEntity = RuntimeContext.Repository.QueryEntity(lType, pEntity.Id)
      If lEntity Is Nothing Then
        Return Me.CreateSuccessResponse()
      Else
        lResult = lEntity.Delete
        If lResult.Success Then
          Return Me.CreateSuccessResponse()
        Else
          Return Me.CreateResponse(lResult)
        End If
      End If
    End Function

    ''' <summary>
    ''' Uses the same find-or-convert pattern as GetPersistResponse and then runs Validate. A
    ''' failure is answered with the validation notification converted to its interop structure.
    ''' </summary>
    Private Function GetValidateResponse(pReport As ReportStructure) As HttpResponse
      Dim lReport As Report = Nothing
      Dim lValidationResult As EntityValidationResult = Nothing
      lReport = RuntimeContext.Repository.QueryEntity(Of Report)(pReport.Id)
      If lReport Is Nothing Then
        lReport = DirectCast(InteropConverter.ConvertFromInteropStructure(pReport), Report)
      Else
        InteropConverter.PatchEntityFromInteropStructure(pReport, lReport)
      End If
      lValidationResult = lReport.Validate()
      If lValidationResult.Success Then
        Return Me.CreateResponse(New SuccessStructure)
      Else
        Return Me.CreateResponse(InteropConverter.ConvertToInteropStructure(lValidationResult.GetNotification()))
      End If
    End Function

    ''' <summary>
    ''' Lists every value of one datasource field through a connector, and the Using disposes it.
    ''' Strings become StringStructure; any other value is cast with DirectCast to Double, so a
    ''' boxed value of another type throws and reaches the outer handler.
    ''' </summary>
    Private Function GetGetDatasourceFieldValuesResponse(pDatasourceField As DatasourceFieldReferenceStructure) As HttpResponse
      Dim lResponse As New InteropStructureCollection(Of InteropStructure)
      Using lConnector As DatasourceConnector = RuntimeContext.Repository.QueryEntity(Of Datasource)(pDatasourceField.DatasourceId).CreateConnector(Nothing)
        For Each lValue In lConnector.GetFieldValues(pDatasourceField.FieldName, Connectors.DatasourceFieldValueSelector.All)
          If TypeOf lValue Is String Then
            lResponse.Add(New StringStructure(DirectCast(lValue, String)))
          Else
            lResponse.Add(New DoubleStructure(DirectCast(lValue, Double)))
          End If
        Next
      End Using
      Return Me.CreateResponse(lResponse)
    End Function

    ''' <summary>
    ''' Queues the preview of the sent report as a custom duty of the engine and answers its id,
    ''' which the status and abort requests name.
    ''' </summary>
    Private Function GetCreatePreviewCreationDutyResponse(pReport As ReportStructure, pFileType As Byte, pUser As User) As HttpResponse
      ' The report is built fresh from the sent structure and never looked up, so the preview
      ' reflects the designer's current, possibly unsaved, state.
      Dim lReport As Report = DirectCast(InteropConverter.ConvertFromInteropStructure(pReport), Report)
      Dim lDuty As New ReportPreviewTaskExecutionDuty(lReport.CreatePreviewTask(CType(pFileType, Io.FileType)), pUser)
      ' Wraps the duty in its own group named by the duty's id string, so each preview runs as a
      ' separate custom group.
      RuntimeContext.ExecutionEngine.AddCustomDutyGroup(New ExecutionDutyGroup(lDuty.Id.ToString, lDuty))
      Return Me.CreateResponse(New GuidStructure(lDuty.Id))
    End Function

    ''' <summary>
    ''' First scans the engine's live duty statuses and answers the matching status if one exists.
    ''' Otherwise it asks for a stored execution result. When neither is found, a plain success
    ''' structure is returned.
    ''' </summary>
    Private Function GetPreviewCreationDutyStatusResponse(pId As Guid) As HttpResponse
      Dim lResult As ExecutionResult = Nothing
      For Each lDutyStatus In RuntimeContext.ExecutionEngine.GetStatus.DutyStatuses
        If lDutyStatus.Duty.Id = pId Then Return Me.CreateResponse(InteropConverter.ConvertToInteropStructure(lDutyStatus))
      Next
      lResult = RuntimeContext.ExecutionEngine.RetrieveCustomDutyExecutionResult(pId)
      If lResult IsNot Nothing Then
        Return Me.CreateResponse(InteropConverter.ConvertToInteropStructure(lResult))
      Else
        Return Me.CreateSuccessResponse()
      End If
    End Function

    ''' <summary>
    ''' Rebuilds the expression and the local and global modules from their structures, then checks
    ''' the syntax without running anything.
    ''' </summary>
    Private Function CreateExpressionSyntaxValidationResponse(pRequest As ExpressionSyntaxValidationRequest) As HttpResponse
      Dim lExpression As Expression = Nothing
      Dim lLocalModules As New List(Of LocalModule)
      Dim lGlobalModules As New List(Of GlobalModule)
      Dim lResponse As New ExpressionSyntaxValidationResponse
      lExpression = InteropConverter.ConvertFromInteropStructure(pRequest.Expression)
      For Each lLocalModuleStructure In pRequest.LocalModules
        lLocalModules.Add(InteropConverter.ConvertFromInteropStructure(lLocalModuleStructure))
      Next
      For Each lGlobalModuleStructure In pRequest.GlobalModules
        lGlobalModules.Add(InteropConverter.ConvertFromInteropStructure(lGlobalModuleStructure))
      Next
      Try
        ExpressionCompiler.ValidateSyntax(lExpression, lLocalModules, lGlobalModules)
        lResponse.Success = True
        Return Me.CreateResponse(lResponse)
      Catch lException As ExpressionCompilerException
        lResponse.Success = False
        lResponse.ModulesCode = lException.Code
        lResponse.ErrorMessages = lException.ErrorMessages
        lResponse.ErrorMessageLineNumbers = lException.ErrorMessageLineNumbers
        Return Me.CreateResponse(lResponse)
      Catch ex As Exception
        Return Me.CreateResponse(New ExceptionStructure(ex))
      End Try
    End Function

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Converts the repository result to its interop form before serializing, since the internal
    ''' result type has no Serialize of its own here.
    ''' </summary>
    Private Function CreateResponse(pResult As RepositoryOperationResult) As HttpResponse
      Return HttpResponse.FromJson(InteropConverter.ConvertToInteropStructure(pResult).Serialize)
    End Function

    Private Function CreateResponse(pStructure As InteropStructure) As HttpResponse
      Return HttpResponse.FromJson(pStructure.Serialize)
    End Function

    Private Function CreateResponse(pCollection As IInteropStructureCollection) As HttpResponse
      Return HttpResponse.FromJson(pCollection.Serialize)
    End Function

    ''' <summary>
    ''' Shared plain acknowledgement, a serialized SuccessStructure, used by IsAlive, delete, abort
    ''' and the status lookup when nothing is found.
    ''' </summary>
    Private Function CreateSuccessResponse() As HttpResponse
      Return HttpResponse.FromJson(New SuccessStructure().Serialize)
    End Function

#End Region

  End Class

End Namespace
