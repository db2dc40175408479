' Holds all mutable state for one task run: the task, its log and modules, datasource connectors
' and the identities they use, named runtime values, parameters, generated report documents, file
' collections and spawned process ids. Code reaches the active instance through the shared Current
' property, which maps threads to contexts and also searches parent threads, so helper threads see
' their creator's context. Scoped helpers (impersonation, report creation and object extraction
' contexts) change this state when created and undo it on Dispose, so they must be disposed in
' reverse order of creation. Shutdown ends the run by closing every connector and killing
' registered external processes.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency
Imports System.Globalization
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Compilers
Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Threading
Imports QuabeTor.Server.Licensing
Imports QuabeTor.Server.Runtime

Namespace Execution
''' <summary>
''' Built once per task run, either from an ExecutionDuty or from a task with its evaluated
''' parameters; the constructors do not register the instance as Current.
''' </summary>
Friend Class TaskExecutionContext

  ''' <summary>
  ''' Backing field for ExtractedDatasourceObject; its private setter is only used by
  ''' DatasourceObjectExtractionContext, which sets it on creation and clears it on Dispose.
  ''' </summary>
  Private m_ExtractedDatasourceObject As DatasourceObjectReference = Nothing

  Friend ReadOnly Property Duty As ExecutionDuty
  Friend ReadOnly Property Task As Entities.Task
  Friend ReadOnly Property Log As ExecutionLog
  Friend ReadOnly Property GlobalModules As IEnumerable(Of GlobalModule)
  Friend ReadOnly Property LocalModules As EntityList(Of LocalModule)
  ''' <summary>
  ''' One stack per datasource name, and its top is the connector GetDatasourceConnector returns. A
  ''' new connector is pushed when the top one lacks the effective identity, and
  ''' CloseImpersonationContext pops it again, so the previous connector becomes active once more.
  ''' </summary>
  Private ReadOnly Property DatasourceConnectorsByName As Dictionary(Of String, Stack(Of DatasourceConnector))
  ''' <summary>
  ''' One identity stack per datasource name; the top entry is the effective identity used when
  ''' creating or matching connectors, and an empty or missing stack means Nothing.
  ''' </summary>
  Private ReadOnly Property DatasourceIdentitiesByName As Dictionary(Of String, Stack(Of UserIdentity))
  ''' <summary>
  ''' Time of each connector's last keep-alive; an entry is added on first sight, so the first
  ''' keep-alive happens five minutes after that.
  ''' </summary>
  Private ReadOnly Property LastKeepAliveDateTimeByDatasourceConnector As Dictionary(Of DatasourceConnector, Date)

  Friend Property ExtractedDatasourceObject As DatasourceObjectReference
    Get
      Return m_ExtractedDatasourceObject
    End Get
    Private Set(value As DatasourceObjectReference)
      m_ExtractedDatasourceObject = value
    End Set
  End Property


  ''' <summary>
  ''' Switched off by ReportDocumentCreationContext for CSV and XML reports and set back to True
  ''' when that context is disposed.
  ''' </summary>
  Friend Property ExtractDataTableStyles As Boolean = True

  ''' <summary>
  ''' Stack of ids from SaveDatasourceStates, so nested save and restore pairs match in last-in,
  ''' first-out order.
  ''' </summary>
  Private ReadOnly Property DatasourceStateIds As Stack(Of String)

  Private ReadOnly Property CycleValuesByName As Dictionary(Of String, Object)
  Private ReadOnly Property RepeatedValuesByName As Dictionary(Of String, Object)
  ''' <summary>
  ''' Holds two flags per repeater code, stored under the code with "☼IsFirst" or "☼IsLast"
  ''' appended, so both share one dictionary.
  ''' </summary>
  Private ReadOnly Property RepeatedCrossProductPositionsByName As Dictionary(Of String, Boolean)
  Private ReadOnly Property LocalVariableValuesByName As Dictionary(Of String, ExpressionCompilerTypeProvider.ExpressionValue)
  ''' <summary>
  ''' Not Nothing only while a ReportDocumentCreationContext is active; then it takes precedence
  ''' over LocalVariableValuesByName, so report-level variables do not overwrite task-level ones.
  ''' </summary>
  Private Property ReportLocalVariableValuesByName As Dictionary(Of String, ExpressionCompilerTypeProvider.ExpressionValue)
  Private ReadOnly Property TaskParameterValues As List(Of EvaluatedParameterValue)
  Private ReadOnly Property ReportParameterValues As List(Of EvaluatedParameterValue)
  Private ReadOnly Property ReportDocumentsByName As Dictionary(Of String, ReportDocument)
  ''' <summary>
  ''' Gets every document passed to SetReportDocument, including ones later replaced or removed by
  ''' name, and the same document twice if it is set twice.
  ''' </summary>
  Friend ReadOnly Property CreatedReportDocuments As List(Of ReportDocument)
  ''' <summary>
  ''' Keyed by document instance, not by name, so a password stays with its document even after its
  ''' name is reassigned.
  ''' </summary>
  Friend ReadOnly Property ReportDocumentPasswordsByReportDocument As Dictionary(Of ReportDocument, String)

  Private ReadOnly Property FileCollectionsByName As Dictionary(Of String, FileCollection)

  Private ReadOnly Property ExternalProcessIds As List(Of Integer)

  Private ReadOnly Property ExecutionDataByName As Dictionary(Of String, Object)

  ''' <summary>
  ''' A missing name reads as Nothing instead of throwing, so a stored Nothing cannot be told apart
  ''' from an absent entry; setting adds or overwrites.
  ''' </summary>
  Default Friend Property ExecutionData(pName As String) As Object
    Get
      If Not ExecutionDataByName.ContainsKey(pName) Then
        Return Nothing
      Else
        Return ExecutionDataByName(pName)
      End If
    End Get

    Set
      ExecutionDataByName(pName) = Value
    End Set
  End Property

  Friend Property Culture As CultureInfo

  ''' <summary>
  ''' Falls back to the runtime's current culture when no context can be resolved for this thread or
  ''' any of its parent threads.
  ''' </summary>
  Friend Shared ReadOnly Property ApplicableCulture As CultureInfo
    Get
      If Current Is Nothing Then
        Return RuntimeContext.GetCurrentCulture()
      Else
        Return Current.Culture
      End If
    End Get
  End Property

  Private ReadOnly Property TrackedEMailedReports As List(Of TrackedEMailedReport)

  ''' <summary>
  ''' Shared across all runs; an entry stays until Current is set to Nothing on that same thread.
  ''' </summary>
  Private Shared ReadOnly Property InstancesByThread As ConcurrentDictionary(Of System.Threading.Thread, TaskExecutionContext) = New ConcurrentDictionary(Of System.Threading.Thread, TaskExecutionContext)
  ''' <summary>
  ''' The getter tries the current thread first and then each parent given by
  ''' ThreadSupporter.GetParentThread, returning the first registered context. For example, if only
  ''' thread T is registered and worker W was started from T, W resolves to T's context. The setter
  ''' affects only the calling thread, and Nothing removes its entry.
  ''' </summary>
  Friend Shared Property Current As TaskExecutionContext
    Get
      Dim lCurrentThread = System.Threading.Thread.CurrentThread
      Dim lInstance As TaskExecutionContext = Nothing

      Do
        If InstancesByThread.TryGetValue(lCurrentThread, lInstance) Then
          Return lInstance
        End If

        lCurrentThread = Threading.ThreadSupporter.GetParentThread(lCurrentThread)
      Loop While lCurrentThread IsNot Nothing

      Return Nothing
    End Get

    Set
      If Value Is Nothing Then
        InstancesByThread.Remove(System.Threading.Thread.CurrentThread)
      Else
        InstancesByThread(System.Threading.Thread.CurrentThread) = Value
      End If
    End Set
  End Property

  ''' <summary>
  ''' The chained constructor sets Duty to Nothing, so Duty is assigned afterwards.
  ''' </summary>
  Friend Sub New(pDuty As ExecutionDuty)
    Me.New(pDuty.Task, pDuty.TaskParameterValues)

    _Duty = pDuty
  End Sub

  ''' <summary>
  ''' Every member is initialized explicitly first, then task, parameters and global modules are
  ''' filled in.
  ''' </summary>
  Friend Sub New(pTask As Entities.Task,
                 pParameterValues As IEnumerable(Of EvaluatedParameterValue))
    _Duty = Nothing
    _Task = Nothing
    _Log = New ExecutionLog
    _GlobalModules = Nothing
    _LocalModules = New EntityList(Of LocalModule)
    _DatasourceConnectorsByName = New Dictionary(Of String, Stack(Of DatasourceConnector))
    _DatasourceIdentitiesByName = New Dictionary(Of String, Stack(Of UserIdentity))
    _LastKeepAliveDateTimeByDatasourceConnector = New Dictionary(Of DatasourceConnector, Date)
    _DatasourceStateIds = New Stack(Of String)
    _ExtractDataTableStyles = True
    _CycleValuesByName = New Dictionary(Of String, Object)
    _RepeatedValuesByName = New Dictionary(Of String, Object)
    _RepeatedCrossProductPositionsByName = New Dictionary(Of String, Boolean)
    _LocalVariableValuesByName = New Dictionary(Of String, ExpressionCompilerTypeProvider.ExpressionValue)
    _ReportLocalVariableValuesByName = Nothing
    _TaskParameterValues = New List(Of EvaluatedParameterValue)
    _ReportParameterValues = New List(Of EvaluatedParameterValue)
    _ReportDocumentsByName = New Dictionary(Of String, ReportDocument)
    _CreatedReportDocuments = New List(Of ReportDocument)
    _ReportDocumentPasswordsByReportDocument = New Dictionary(Of ReportDocument, String)
    _FileCollectionsByName = New Dictionary(Of String, FileCollection)
    _ExternalProcessIds = New List(Of Integer)
    _ExecutionDataByName = New Dictionary(Of String, Object)
    _Culture = RuntimeContext.GetCurrentCulture
    _TrackedEMailedReports = New List(Of TrackedEMailedReport)

    _Task = pTask

    ' ToList copies the parameter values into a new list, so SetTaskParameterValue and the remove
    ' methods change only this context's list.
    _TaskParameterValues = pParameterValues.ToList

    ' Global modules are queried once per context and kept for the whole run.
    _GlobalModules = RuntimeContext.Repository.QueryEntities(Of GlobalModule)

    ' As a side effect, constructing a context makes the task's workspace the current workspace.
    Workspace.Current = pTask.Workspace
  End Sub

  ''' <summary>
  ''' Each close is wrapped so one failing connector cannot stop the others from closing. Identity
  ''' stacks and saved state ids are left as they are; only the connector maps are cleared.
  ''' </summary>
  Friend Sub Shutdown()
    For Each lConnectorStack In DatasourceConnectorsByName.Values
      For Each lConnector In lConnectorStack

        Try
          lConnector.CloseConnection()
        Catch e As Exception
        End Try

      Next
    Next

    DatasourceConnectorsByName.Clear()
    LastKeepAliveDateTimeByDatasourceConnector.Clear()

    KillExternalProcesses()
  End Sub

  ''' <summary>
  ''' Errors are ignored per process, for example when the process has already exited and
  ''' GetProcessById throws; the id list is not cleared.
  ''' </summary>
  Friend Sub KillExternalProcesses()
    For Each lId In ExternalProcessIds

      Try
        Using lProcess = Process.GetProcessById(lId)
          lProcess.Kill()
        End Using
      Catch e As Exception
      End Try

    Next
  End Sub

  Friend Function CreateReportDocumentCreationContext(pReport As Persistency.Entities.Report) As TaskExecutionContext.ReportDocumentCreationContext
    Return New ReportDocumentCreationContext(Me, pReport)
  End Function

  Friend Function CreateDatasourceObjectExtractionContext(pDatasourceObject As DatasourceObjectReference) As DatasourceObjectExtractionContext
    Return New DatasourceObjectExtractionContext(Me, pDatasourceObject)
  End Function

  ''' <summary>
  ''' Identities that are not already subject or account identifiers are upgraded by the datasource
  ''' before being pushed. The returned object pops the identity and possibly its connector when
  ''' disposed, so these contexts must be disposed in reverse order.
  ''' </summary>
  Friend Function ActivateImpersonationContext(pDatasource As Datasource, pIdentity As UserIdentity, pIdentityType As DatasourceIdentityType) As DatasourceImpersonationContext
    If pIdentityType <> DatasourceIdentityType.SubjectOrAccountIdentifier Then
      pDatasource.UpgradeToSubjectOrAccountNameIdentity(pIdentity, pIdentityType)
    End If

    If Not DatasourceIdentitiesByName.ContainsKey(pDatasource.Name) Then
      DatasourceIdentitiesByName.Add(pDatasource.Name, New Stack(Of UserIdentity))
    End If

    DatasourceIdentitiesByName(pDatasource.Name).Push(pIdentity)

    Return New DatasourceImpersonationContext(pDatasource, pIdentity)
  End Function

  ''' <summary>
  ''' Requires a matching earlier push, because Pop on an empty stack throws. The top connector is
  ''' closed and removed only if its identity has the same Id as the one being released, so a
  ''' connector opened under another identity stays.
  ''' </summary>
  Private Sub CloseImpersonationContext(pDatasource As Datasource, pIdentity As UserIdentity)
    DatasourceIdentitiesByName(pDatasource.Name).Pop()

    If DatasourceConnectorsByName.ContainsKey(pDatasource.Name) AndAlso
       DatasourceConnectorsByName(pDatasource.Name).Count <> 0 AndAlso
       DatasourceConnectorsByName(pDatasource.Name).Peek IsNot Nothing AndAlso
       DatasourceConnectorsByName(pDatasource.Name).Peek.Identity IsNot Nothing AndAlso
       DatasourceConnectorsByName(pDatasource.Name).Peek.Identity.Id = pIdentity.Id Then
      DatasourceConnectorsByName(pDatasource.Name).Pop.CloseConnection()
    End If
  End Sub

  ''' <summary>
  ''' A connector is reused when the top of the stack already has the effective identity; otherwise
  ''' a license check runs and a new connector is pushed. For example, with a connector for identity
  ''' A on top, impersonating B makes the next call push a connector for B, and disposing B's
  ''' impersonation pops it so A's connector is returned again.
  ''' </summary>
  Friend Function GetDatasourceConnector(pDatasource As Datasource) As DatasourceConnector
    If Not DatasourceConnectorsByName.ContainsKey(pDatasource.Name) OrElse
       Not DatasourceConnectorsByName(pDatasource.Name).Count <> 0 OrElse
       Not DatasourceConnectorsByName(pDatasource.Name).Peek.HasIdentity(GetEffectiveDatasourceIdentity(pDatasource)) Then

      ' The license check runs only when a new connector must be created, not when a cached one is
      ' reused.
      If LicensePackage.GetLicenseStatusForType(RuntimeContext.GetLicense(), pDatasource.GetType) <> LicensePackageStatus.Licensed Then
        Throw New Exception($"License does not contain a package which allows the use of the '{pDatasource.GetType}' datasource.")
      End If

      If Not DatasourceConnectorsByName.ContainsKey(pDatasource.Name) Then
        DatasourceConnectorsByName.Add(pDatasource.Name, New Stack(Of DatasourceConnector))
      End If

      DatasourceConnectorsByName(pDatasource.Name).Push(pDatasource.CreateConnector(GetEffectiveDatasourceIdentity(pDatasource)))
    End If

    ' Every call gives every cached connector, not just the requested one, a chance to reconnect
    ' and to send a keep-alive.
    For Each lConnectorStack In DatasourceConnectorsByName.Values
      For Each lConnector In lConnectorStack
        lConnector.ConsiderReconnect()
      Next
    Next

    KeepDatasourceConnectorsAlive()

    Return DatasourceConnectorsByName(pDatasource.Name).Peek()
  End Function

  ''' <summary>
  ''' Keep-alives only happen as a side effect of GetDatasourceConnector calls. For example, a
  ''' connector first seen at 10:00 is skipped at 10:04, gets KeepAlive at 10:06, and its timestamp
  ''' becomes 10:06.
  ''' </summary>
  Private Sub KeepDatasourceConnectorsAlive()
    For Each lConnectorStack In DatasourceConnectorsByName.Values
      For Each lConnector In lConnectorStack

        If lConnector.RequiresKeepAlive() Then
          If Not LastKeepAliveDateTimeByDatasourceConnector.ContainsKey(lConnector) Then
            LastKeepAliveDateTimeByDatasourceConnector(lConnector) = Date.Now
          End If

          If Date.Now.Subtract(LastKeepAliveDateTimeByDatasourceConnector(lConnector)).TotalMinutes >= 5 Then
            lConnector.KeepAlive()

            LastKeepAliveDateTimeByDatasourceConnector(lConnector) = Date.Now
          End If
        End If

      Next
    Next

  End Sub

  ''' <summary>
  ''' Returns the top of the identity stack, or Nothing when no identity was ever pushed for this
  ''' datasource name.
  ''' </summary>
  Private Function GetEffectiveDatasourceIdentity(pDatasource As Datasource) As UserIdentity
    If Not DatasourceIdentitiesByName.ContainsKey(pDatasource.Name) Then
      Return Nothing
    ElseIf DatasourceIdentitiesByName(pDatasource.Name).Count = 0 Then
      Return Nothing
    Else
      Return DatasourceIdentitiesByName(pDatasource.Name).Peek
    End If
  End Function

  ''' <summary>
  ''' Unlike ActivateImpersonationContext, this pushes without upgrading the identity and returns
  ''' nothing that would pop it again.
  ''' </summary>
  Friend Sub SetDatasourceIdentity(pDatasource As Datasource, pIdentity As UserIdentity)
    If Not DatasourceIdentitiesByName.ContainsKey(pDatasource.Name) Then
      DatasourceIdentitiesByName.Add(pDatasource.Name, New Stack(Of UserIdentity))
    End If

    DatasourceIdentitiesByName(pDatasource.Name).Push(pIdentity)
  End Sub

  Friend Function CreateDatasourceStateContext() As DatasourceStateContext
    Return New DatasourceStateContext(Me)
  End Function

  ''' <summary>
  ''' Forwards the flag to DatasourceStateContext.
  ''' </summary>
  Friend Function CreateDatasourceStateContext(pRequiresNoAction As Boolean)
    Return New DatasourceStateContext(Me, pRequiresNoAction)
  End Function

  ''' <summary>
  ''' Each call uses a new GUID and pushes it, and only the top connector of each datasource saves
  ''' its state under that id.
  ''' </summary>
  Friend Sub SaveDatasourceStates()
    Dim lDatasourceStateId = Guid.NewGuid.ToString

    DatasourceStateIds.Push(lDatasourceStateId)

    For Each lConnectorStack In DatasourceConnectorsByName.Values
      If lConnectorStack.Count <> 0 Then
        lConnectorStack.Peek().SaveDatasourceState(lDatasourceStateId)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Pops the id pushed by the matching SaveDatasourceStates, so calls must pair up; Pop throws on
  ''' an empty stack.
  ''' </summary>
  Friend Sub RestoreDatasourceStates()
    Dim lDatasourceStateId = DatasourceStateIds.Pop

    For Each lConnectorStack In DatasourceConnectorsByName.Values
      If lConnectorStack.Count <> 0 Then
        lConnectorStack.Peek().RestoreDatasourceState(lDatasourceStateId)
      End If
    Next
  End Sub

  ''' <summary>
  ''' The cycle value context is built from name and value only; this instance is not passed to it.
  ''' </summary>
  Friend Function CreateCycleValueContext(pName As String, pValue As Object) As CycleValueContext
    Return New CycleValueContext(pName, pValue)
  End Function

  ''' <summary>
  ''' Unlike ExecutionData, a missing name throws here instead of returning Nothing.
  ''' </summary>
  Friend Function GetCycleValue(pName As String) As Object
    If Not CycleValuesByName.ContainsKey(pName) Then
      Throw New Exception($"A cycle value with the name '{pName}' does not exist.")
    End If

    Return CycleValuesByName(pName)
  End Function

  ''' <summary>
  ''' Adds a new entry or overwrites an existing one with the same name.
  ''' </summary>
  Friend Sub SetCycleValue(pName As String, pValue As Object)
    CycleValuesByName(pName) = pValue
  End Sub

  Friend Sub RemoveCycleValue(pName As String)
    CycleValuesByName.Remove(pName)
  End Sub

  Friend Function GetRepeatedValue(pName As String) As Object
    If Not RepeatedValuesByName.ContainsKey(pName) Then
      Throw New Exception($"A repeated value with the name '{pName}' does not exist.")
    End If

    Return RepeatedValuesByName(pName)
  End Function

  Friend Sub SetRepeatedValue(pName As String, pValue As Object)
    RepeatedValuesByName(pName) = pValue
  End Sub

  Friend Sub RemoveRepeatedValue(pName As String)
    RepeatedValuesByName.Remove(pName)
  End Sub

  ''' <summary>
  ''' The first and last flags of one repeater are separate keys, so the getters throw only when
  ''' that particular flag was never set.
  ''' </summary>
  Friend Function GetRepeatedCrossProductPositionIsFirst(pCode As String) As Boolean
    If Not RepeatedCrossProductPositionsByName.ContainsKey($"{pCode}☼IsFirst") Then
      Throw New Exception($"A repeated cross product for repeater with code '{pCode}' does not exist.")
    End If

    Return RepeatedCrossProductPositionsByName($"{pCode}☼IsFirst")
  End Function

  Friend Function GetRepeatedCrossProductPositionIsLast(pCode As String) As Boolean
    If Not RepeatedCrossProductPositionsByName.ContainsKey($"{pCode}☼IsLast") Then
      Throw New Exception($"A repeated cross product for repeater with code '{pCode}' does not exist.")
    End If

    Return RepeatedCrossProductPositionsByName($"{pCode}☼IsLast")
  End Function

  Friend Sub SetRepeatedCrossProductPositionIsFirst(pCode As String, pValue As Boolean)
    RepeatedCrossProductPositionsByName($"{pCode}☼IsFirst") = pValue
  End Sub

  Friend Sub SetRepeatedCrossProductPositionIsLast(pCode As String, pValue As Boolean)
    RepeatedCrossProductPositionsByName($"{pCode}☼IsLast") = pValue
  End Sub

  ''' <summary>
  ''' Clears both flags for the code; missing keys are ignored by Remove.
  ''' </summary>
  Friend Sub RemoveRepeatedCrossProductPosition(pCode As String)
    RepeatedCrossProductPositionsByName.Remove($"{pCode}☼IsFirst")
    RepeatedCrossProductPositionsByName.Remove($"{pCode}☼IsLast")
  End Sub

  ''' <summary>
  ''' Selects the report-scoped dictionary while a report document is being created, otherwise the
  ''' task-scoped one.
  ''' </summary>
  Private Function GetLocalVariableDictionary() As Dictionary(Of String, ExpressionCompilerTypeProvider.ExpressionValue)
    If ReportLocalVariableValuesByName IsNot Nothing Then
      Return ReportLocalVariableValuesByName
    Else
      Return LocalVariableValuesByName
    End If
  End Function

  ''' <summary>
  ''' Looks only in the currently active dictionary, so task-level variables are not visible while a
  ''' report creation context is active.
  ''' </summary>
  Friend Function GetLocalVariable(pName As String) As ExpressionCompilerTypeProvider.ExpressionValue
    Dim lDictionary = GetLocalVariableDictionary()

    If Not lDictionary.ContainsKey(pName) Then
      Throw New Exception($"The local variable '{pName}' is not defined.")
    End If

    Return lDictionary(pName)
  End Function

  ''' <summary>
  ''' Writes go to the active dictionary and are dropped with it when the report creation context is
  ''' disposed.
  ''' </summary>
  Friend Sub SetLocalVariable(pName As String, pValue As ExpressionCompilerTypeProvider.ExpressionValue)
    GetLocalVariableDictionary()(pName) = pValue
  End Sub

  ''' <summary>
  ''' Linear search that returns the first match; SetTaskParameterValue keeps names unique.
  ''' </summary>
  Friend Function GetTaskParameterValue(pName As String) As ObjectList
    For Each lTaskParameterValue In TaskParameterValues
      If lTaskParameterValue.ParameterName = pName Then
        Return lTaskParameterValue.Value
      End If
    Next

    Throw New Exception($"A task parameter with the name '{pName}' does not exist.")
  End Function

  Friend Sub RemoveTaskParameterValues()
    TaskParameterValues.Clear()
  End Sub

  ''' <summary>
  ''' Iterates over a copy, because removing from a List inside For Each over that same list would
  ''' throw.
  ''' </summary>
  Private Sub RemoveTaskParameterValue(pName As String)
    For Each lTaskParameterValue In TaskParameterValues.ToList
      If lTaskParameterValue.ParameterName = pName Then
        TaskParameterValues.Remove(lTaskParameterValue)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Any value with the same name is removed first, so this works as add-or-replace.
  ''' </summary>
  Friend Sub SetTaskParameterValue(pValue As EvaluatedParameterValue)
    RemoveTaskParameterValue(pValue.ParameterName)

    TaskParameterValues.Add(pValue)
  End Sub

  ''' <summary>
  ''' Also called by ReportDocumentCreationContext.Dispose, so report parameters last only for one
  ''' report.
  ''' </summary>
  Friend Sub RemoveReportParameterValues()
    ReportParameterValues.Clear()
  End Sub

  Private Sub RemoveReportParameterValue(pName As String)
    For Each lReportParameterValue In ReportParameterValues.ToList

      If lReportParameterValue.ParameterName = pName Then
        ReportParameterValues.Remove(lReportParameterValue)
      End If

    Next
  End Sub

  Friend Sub SetReportParameterValue(pValue As EvaluatedParameterValue)
    RemoveReportParameterValue(pValue.ParameterName)

    ReportParameterValues.Add(pValue)
  End Sub

  ''' <summary>
  ''' Returns a copy, so callers cannot change the stored list.
  ''' </summary>
  Friend Function GetReportParameterValues() As IEnumerable(Of EvaluatedParameterValue)
    Return ReportParameterValues.ToList
  End Function

  Friend Function GetReportParameterValue(pName As String) As ObjectList
    For Each lReportParameterValue In ReportParameterValues
      If lReportParameterValue.ParameterName = pName Then
        Return lReportParameterValue.Value
      End If
    Next

    Throw New Exception($"A report parameter with the name '{pName}' does not exist.")
  End Function

  ''' <summary>
  ''' A missing name is ignored.
  ''' </summary>
  Friend Sub RemoveReportDocument(pName As String)
    If ReportDocumentsByName.ContainsKey(pName) Then
      ReportDocumentsByName.Remove(pName)
    End If
  End Sub

  Friend Function HasReportDocument(pName As String) As Boolean
    Return ReportDocumentsByName.ContainsKey(pName)
  End Function

  Friend Function GetReportDocument(pName As String) As ReportDocument
    If Not ReportDocumentsByName.ContainsKey(pName) Then
      Throw New Exception($"A report document with the name '{pName}' does not exist.")
    End If

    Return ReportDocumentsByName(pName)
  End Function

  ''' <summary>
  ''' Replaces any document under the same name; the old document remains in CreatedReportDocuments.
  ''' </summary>
  Friend Sub SetReportDocument(pName As String, pDocument As ReportDocument)
    RemoveReportDocument(pName)

    ReportDocumentsByName.Add(pName, pDocument)

    CreatedReportDocuments.Add(pDocument)
  End Sub

  Friend Function GetReportDocumentPassword(pName As String) As String
    Return GetReportDocumentPassword(GetReportDocument(pName))
  End Function

  ''' <summary>
  ''' A document without a stored password yields an empty string, which is passed on to the PDF
  ''' reader as the password.
  ''' </summary>
  Friend Function GetReportDocumentPassword(pReportDocument As ReportDocument) As String

    If Not ReportDocumentPasswordsByReportDocument.ContainsKey(pReportDocument) Then
      Return String.Empty
    Else
      Return ReportDocumentPasswordsByReportDocument(pReportDocument)
    End If

  End Function

  Friend Sub StoreReportDocumentPassword(pReportDocument As ReportDocument, pPassword As String)
    ReportDocumentPasswordsByReportDocument(pReportDocument) = pPassword
  End Sub

  ''' <summary>
  ''' Splits a named report document into one entry per page, worksheet or slide, depending on
  ''' source and target type. For each part the naming expression is evaluated with PageNumber
  ''' (1-based) and PageTitle, and the target extension is appended. For example, a three-page PDF
  ''' split to PNG gives three images named from PageNumber 1 to 3 with titles "Page 1" to "Page 3".
  ''' Only PDF sources are opened with the stored password; any unsupported pairing throws.
  ''' </summary>
  Friend Function SplitReportDocument(pReportDocumentName As String, pFileType As FileType, pDpi As Short, pPathOrNameExpression As Entities.Expression) As SplittedReportDocument()
    Dim lPathOrName = String.Empty

    Dim lSplittedReportDocuments = New List(Of SplittedReportDocument)

    Dim lIterator As String = String.Empty

    Dim lReportDocument = GetReportDocument(pReportDocumentName)

    Select Case lReportDocument.FileType
      Case FileType.AdobePdfDocument
        Using lPdfDocument As New AdobePdfDocument(lReportDocument.Content, GetReportDocumentPassword(lReportDocument))

          Select Case pFileType

            Case FileType.AdobePdfDocument

              ' The loop counter is zero-based, while page extraction and numbering use i + 1.
              For i = 0 To lPdfDocument.GetPageCount - 1
                lPathOrName = pPathOrNameExpression.EvaluateScalar(Of String)(New Expression.ExpressionParameterValue("PageNumber", New ExpressionCompilerTypeProvider.ExpressionValue(i + 1)),
                                                                              New Expression.ExpressionParameterValue("PageTitle", New ExpressionCompilerTypeProvider.ExpressionValue($"Page {(i + 1).ToString(CultureInfo.InvariantCulture)}")))

                Using lSingleSplittet = lPdfDocument.ExtractPage(i + 1)
                  lSplittedReportDocuments.Add(New SplittedReportDocument($"{lPathOrName}{IoSupporter.GetExtension(FileType.AdobePdfDocument)}", lSingleSplittet.GetContent()))
                End Using
              Next

            ' Image targets render each page at the given DPI and encode it in the format for the
            ' requested file type.
            Case FileType.PngImage,
                 FileType.JpegImage,
                 FileType.BmpImage

              For i = 0 To lPdfDocument.GetPageCount - 1
                lPathOrName = pPathOrNameExpression.EvaluateScalar(Of String)(New Expression.ExpressionParameterValue("PageNumber", New ExpressionCompilerTypeProvider.ExpressionValue(i + 1)),
                                                                              New Expression.ExpressionParameterValue("PageTitle", New ExpressionCompilerTypeProvider.ExpressionValue($"Page {(i + 1).ToString(CultureInfo.InvariantCulture)}")))

                Using lPageRender As System.Drawing.Image = lPdfDocument.RenderPage(i + 1, pFileType, pDpi)
                  lSplittedReportDocuments.Add(New SplittedReportDocument($"{lPathOrName}{IoSupporter.GetExtension(pFileType)}", ImageSupporter.ConvertToBytes(lPageRender, ImageSupporter.GetImageFormat(pFileType))))
                End Using
              Next

            Case Else
              Throw New Exception($"The report document '{pReportDocumentName}' has a file type of '{lReportDocument.FileType.ToString}' and cannot be splitted to a target file type of '{pFileType.ToString}'.")

          End Select
        End Using

      ' Both Excel source types can be split into workbooks of either Excel type or into images.
      Case FileType.MicrosoftExcelWorkbook,
           FileType.MicrosoftExcelMacroEnabledWorkbook

        Using lWorkbook As New MicrosoftExcelWorkbook(lReportDocument.Content)

          Select Case pFileType

            Case FileType.MicrosoftExcelWorkbook,
                 FileType.MicrosoftExcelMacroEnabledWorkbook
              For i = 0 To lWorkbook.GetWorksheetCount - 1
                ' The worksheet id at zero-based index i is only used to look up the sheet name
                ' for PageTitle; extraction and rendering use the 1-based position i + 1.
                lIterator = lWorkbook.GetWorksheetId(i)

                lPathOrName = pPathOrNameExpression.EvaluateScalar(Of String)(New Expression.ExpressionParameterValue("PageNumber", New ExpressionCompilerTypeProvider.ExpressionValue(i + 1)),
                                                                              New Expression.ExpressionParameterValue("PageTitle", New ExpressionCompilerTypeProvider.ExpressionValue(lWorkbook.GetWorksheetName(lIterator))))

                Using lSingleSplittet = lWorkbook.ExtractWorksheet(i + 1)
                  lSplittedReportDocuments.Add(New SplittedReportDocument($"{lPathOrName}{IoSupporter.GetExtension(pFileType)}", lSingleSplittet.GetContent(pFileType)))
                End Using
              Next

            Case FileType.PngImage,
                 FileType.JpegImage,
                 FileType.BmpImage

              For i = 0 To lWorkbook.GetWorksheetCount - 1
                lIterator = lWorkbook.GetWorksheetId(i)

                lPathOrName = pPathOrNameExpression.EvaluateScalar(Of String)(New Expression.ExpressionParameterValue("PageNumber", New ExpressionCompilerTypeProvider.ExpressionValue(i + 1)),
                                                                              New Expression.ExpressionParameterValue("PageTitle", New ExpressionCompilerTypeProvider.ExpressionValue(lWorkbook.GetWorksheetName(lIterator))))

                Using lPageRender As System.Drawing.Image = lWorkbook.RenderWorksheet(i + 1, pFileType, pDpi)
                  lSplittedReportDocuments.Add(New SplittedReportDocument($"{lPathOrName}{IoSupporter.GetExtension(pFileType)}", ImageSupporter.ConvertToBytes(lPageRender, ImageSupporter.GetImageFormat(pFileType))))
                End Using
              Next

            Case Else
              Throw New Exception($"The report document '{pReportDocumentName}' has a file type of '{lReportDocument.FileType.ToString}' and cannot be splitted to a target file type of '{pFileType.ToString}'.")

          End Select

        End Using

      ' PowerPoint sources can only be split into images; the title is the generic "Page n", not a
      ' slide name.
      Case FileType.MicrosoftPowerPointPresentation
        Using lPresentation As New MicrosoftPowerPointPresentation(lReportDocument.Content)

          Select Case pFileType

            Case FileType.PngImage,
                 FileType.JpegImage,
                 FileType.BmpImage

              For i = 0 To lPresentation.GetSlideCount - 1
                lPathOrName = pPathOrNameExpression.EvaluateScalar(Of String)(New Expression.ExpressionParameterValue("PageNumber", New ExpressionCompilerTypeProvider.ExpressionValue(i + 1)),
                                                                              New Expression.ExpressionParameterValue("PageTitle", New ExpressionCompilerTypeProvider.ExpressionValue($"Page {(i + 1).ToString(CultureInfo.InvariantCulture)}")))

                Using lSlideRender As System.Drawing.Image = lPresentation.RenderSlide(i + 1, pFileType, pDpi)
                  lSplittedReportDocuments.Add(New SplittedReportDocument($"{lPathOrName}{IoSupporter.GetExtension(pFileType)}", ImageSupporter.ConvertToBytes(lSlideRender, ImageSupporter.GetImageFormat(pFileType))))
                End Using
              Next

            Case Else
              Throw New Exception($"The report document '{pReportDocumentName}' has a file type of '{lReportDocument.FileType.ToString}' and cannot be splitted to a target file type of '{pFileType.ToString}'.")
          End Select

        End Using

      ' Word sources can only be split into page images.
      Case FileType.MicrosoftWordDocument
        Using lDocument As New MicrosoftWordDocument(lReportDocument.Content)

          Select Case pFileType
            Case FileType.PngImage,
                 FileType.JpegImage,
                 FileType.BmpImage

              For i = 0 To lDocument.GetPageCount - 1
                lPathOrName = pPathOrNameExpression.EvaluateScalar(Of String)(New Expression.ExpressionParameterValue("PageNumber", New ExpressionCompilerTypeProvider.ExpressionValue(i + 1)),
                                                                              New Expression.ExpressionParameterValue("PageTitle", New ExpressionCompilerTypeProvider.ExpressionValue($"Page {(i + 1).ToString(CultureInfo.InvariantCulture)}")))

                Using lSlideRender As System.Drawing.Image = lDocument.RenderPage(i + 1, pFileType, pDpi)
                  lSplittedReportDocuments.Add(New SplittedReportDocument($"{lPathOrName}{IoSupporter.GetExtension(pFileType)}", ImageSupporter.ConvertToBytes(lSlideRender, ImageSupporter.GetImageFormat(pFileType))))
                End Using
              Next

            Case Else
              Throw New Exception($"The report document '{pReportDocumentName}' has a file type of '{lReportDocument.FileType.ToString}' and cannot be splitted to a target file type of '{pFileType.ToString}'.")
          End Select

        End Using

      Case Else
        Throw New Exception($"The report document '{pReportDocumentName}' has a file type of '{lReportDocument.FileType.ToString}' which cannot be splitted.")
    End Select

    ' Entries come out in page, worksheet or slide order.
    Return lSplittedReportDocuments.ToArray
  End Function

  Friend Function GetFileCollection(pName As String) As FileCollection
    If Not FileCollectionsByName.ContainsKey(pName) Then
      Throw New Exception($"A file collection with the name '{pName}' does not exist.")
    End If

    Return FileCollectionsByName(pName)
  End Function

  ''' <summary>
  ''' Unlike SetReportDocument, an existing name throws instead of being replaced.
  ''' </summary>
  Friend Sub AddFileCollection(pName As String)
    If FileCollectionsByName.ContainsKey(pName) Then
      Throw New Exception($"A file collection with the name '{pName}' already exists.")
    End If

    FileCollectionsByName.Add(pName, New FileCollection)
  End Sub

  Friend Sub RegisterExternalProcessId(pProcessId As Integer)
    ExternalProcessIds.Add(pProcessId)
  End Sub

  ''' <summary>
  ''' A missing condition counts as true, so unconditioned steps always run.
  ''' </summary>
  Friend Function EvaluateCondition(pCondition As Expression) As Boolean
    If pCondition Is Nothing Then Return True

    Dim lConditionValue As Object = pCondition.EvaluateScalar()

    Return EvaluateConditionValue(lConditionValue)
  End Function

  ''' <summary>
  ''' Booleans are returned as they are; anything else is converted to Short, and only 1 or -1 (the
  ''' VB integer value of True) counts as true. For example, "1" gives True, 2 gives False, 1.4
  ''' rounds to 1 and gives True, and "abc" fails conversion and gives False.
  ''' </summary>
  Friend Shared Function EvaluateConditionValue(pValue As Object) As Boolean
    If pValue Is Nothing Then Return False

    Try
      If TypeOf pValue Is Boolean Then
        Return CBool(pValue)
      End If

      Return CShort(Convert.ChangeType(pValue, GetType(Short))) = 1 OrElse
             CShort(Convert.ChangeType(pValue, GetType(Short))) = -1

    Catch lException As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Only documents whose origin is a report are tracked, with the report's OriginId and a UTC
  ''' timestamp.
  ''' </summary>
  Friend Sub TrackEMail(pRecipient As String, pReportDocument As ReportDocument, pTaskId As Guid, pWorkspaceId As Guid, pSubject As String)
    If pReportDocument.Origin <> ReportDocument.ReportDocumentOrigin.Report Then Return

    TrackedEMailedReports.Add(New TrackedEMailedReport(Date.UtcNow, pRecipient, pReportDocument.OriginId, pTaskId, pWorkspaceId, pSubject))
  End Sub

  ''' <summary>
  ''' Returns a snapshot array of the tracked entries.
  ''' </summary>
  Friend Function GetTrackedEMailReports() As TrackedEMailedReport()
    Return TrackedEMailedReports.ToArray
  End Function


  ''' <summary>
  ''' Returned by ActivateImpersonationContext; disposing it undoes that push.
  ''' </summary>
  Friend NotInheritable Class DatasourceImpersonationContext
    Inherits Disposable

    Private ReadOnly Property Datasource As Datasource
    Private ReadOnly Property Identity As UserIdentity

    Friend Sub New(pDatasource As Datasource, pIdentity As UserIdentity)
      _Datasource = pDatasource
      _Identity = pIdentity
    End Sub

    ''' <summary>
    ''' The undo goes through the context resolved by Current, not through the context that created
    ''' this object, so it must be disposed on a thread that resolves to that same context.
    ''' </summary>
    Friend Overrides Sub OnDispose()
      MyBase.OnDispose()

      Current.CloseImpersonationContext(Datasource, Identity)
    End Sub

  End Class


  ''' <summary>
  ''' While alive, report local variables go to a fresh dictionary, and table styles are not
  ''' extracted for CSV or XML reports.
  ''' </summary>
  Friend Class ReportDocumentCreationContext
    Implements IDisposable

    Private ReadOnly Property Context As TaskExecutionContext

    Public Sub New(pContext As TaskExecutionContext, pReport As Report)
      _Context = pContext

      ' A new dictionary each time means report locals never carry over between reports.
      pContext.ReportLocalVariableValuesByName = New Dictionary(Of String, ExpressionCompilerTypeProvider.ExpressionValue)

      If TypeOf pReport Is CsvReport OrElse
         TypeOf pReport Is XmlReport Then
        Context.ExtractDataTableStyles = False
      Else
        Context.ExtractDataTableStyles = True
      End If

    End Sub

    ''' <summary>
    ''' Resets to fixed defaults rather than to prior values: report parameters are cleared, report
    ''' locals dropped and style extraction set to True, even if an outer report creation context is
    ''' still active.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
      Context.RemoveReportParameterValues()

      Context.ReportLocalVariableValuesByName = Nothing

      Context.ExtractDataTableStyles = True
    End Sub

  End Class

  ''' <summary>
  ''' Makes the datasource object available through ExtractedDatasourceObject while the context is
  ''' alive.
  ''' </summary>
  Friend Class DatasourceObjectExtractionContext
    Implements IDisposable

    Private ReadOnly Property Context As TaskExecutionContext

    Public Sub New(pContext As TaskExecutionContext, pDatasourceObject As DatasourceObjectReference)
      _Context = pContext
      Context.ExtractedDatasourceObject = pDatasourceObject
    End Sub

    ''' <summary>
    ''' Clears to Nothing, not to any value set before, so nesting these contexts loses the outer
    ''' object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
      Context.ExtractedDatasourceObject = Nothing
    End Sub

  End Class

  ''' <summary>
  ''' One part produced by SplitReportDocument: its file name with the extension already appended,
  ''' and its encoded bytes.
  ''' </summary>
  Friend Class SplittedReportDocument
    Friend ReadOnly Property PathOrName As String = String.Empty
    Friend ReadOnly Property Content As Byte() = Nothing

    Friend Sub New(pPathOrName As String, pContent As Byte())
      _PathOrName = pPathOrName
      _Content = pContent
    End Sub

  End Class

End Class

End Namespace
