' Wraps one document opened on an analytics engine over a JSON-RPC connection and exposes its
' fields, variables, bookmarks, sheets and other generic objects to the rest of the server. The
' constructor reads the app settings, opens the connection and the document (which sets Handle),
' creates the companion web browser for the same engine session and then creates the
' current-selections session object. Every engine call goes through SendRpcRequest, which on a
' connection error rebuilds the connection through ReEstablishRpcConnection and resends the
' request. Engine objects are built by reflection in CreateEngineObject and kept in EngineObjects,
' so engine change notifications can invalidate them. They are also registered with the reconnect
' action manager, together with ClearAll and ApplyBookmark calls, and ReEstablishRpcConnection
' runs that manager once a new connection is up.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Json.Rpc
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Web

Namespace Connectors.QlikSense.Model
''' <summary>
''' Disposing an instance releases the reconnect actions, the RPC connection and the browser; see
''' OnDispose.
''' </summary>
Friend Class QsApp
  Inherits Disposable

  ''' <summary>
  ''' One writer is shared by every instance, so all log lines from this class go out under the same
  ''' name.
  ''' </summary>
  Private Shared _LogWriter As New RawLogWriter("QsApp")
  Private Shared ReadOnly Property LogWriter() As RawLogWriter
    Get
      Return _LogWriter
    End Get
  End Property

#Region "Handle"
  ''' <summary>
  ''' Stays at Integer.MinValue until OpenDoc returns. EstablishRpcConnection replaces it on every
  ''' connect and reconnect, so requests built afterwards target the newly opened document.
  ''' </summary>
  Private m_Handle As Integer = Integer.MinValue
  Friend Property Handle() As Integer
    Get
      Return m_Handle
    End Get
    Private Set(ByVal value As Integer)
      m_Handle = value
    End Set
  End Property
#End Region
#Region "Connectors"
  Private m_MasterObjectList As QsMasterObjectList = Nothing
  ''' <summary>
  ''' Created lazily as a session object on first read, which sends an engine request;
  ''' GetAllGenericObjectIdentifiers reads its layout for the master-object identifiers.
  ''' </summary>
  Private ReadOnly Property MasterObjectList() As QsMasterObjectList
    Get
      If m_MasterObjectList Is Nothing Then
        m_MasterObjectList = CreateSessionObject(Of QsMasterObjectList)(QsMasterObjectList.BuildDefinition)
      End If
      Return m_MasterObjectList
    End Get
  End Property
  Private _Connector As QsConnector = Nothing
  Private ReadOnly Property Connector() As QsConnector
    Get
      Return _Connector
    End Get
  End Property
  ''' <summary>
  ''' Replaced each time EstablishRpcConnection runs, with the old connection disposed;
  ''' SendRpcRequest always reads the current value.
  ''' </summary>
  Private Property RpcConnection() As JsonRpcConnection = Nothing
  ''' <summary>
  ''' Collects actions for engine-object creation, ClearAll and ApplyBookmark.
  ''' ReEstablishRpcConnection hands them to the manager, along with the failed request, once a new
  ''' connection is open; OnDispose clears them.
  ''' </summary>
  Private _RpcReconnectActionManager As New Rpc.RpcReconnectActionManager
  Friend ReadOnly Property RpcReconnectActionManager() As Rpc.RpcReconnectActionManager
    Get
      Return _RpcReconnectActionManager
    End Get
  End Property
  ''' <summary>
  ''' True only while ReEstablishRpcConnection runs. During that time SendRpcRequest rethrows
  ''' connection errors, so requests sent by the reconnect manager never start a nested reconnect.
  ''' </summary>
  Private Property IsCurrentlyRpcReconnecting() As Boolean = False
#End Region
#Region "Qs Dtos"
  Private _Settings As QsAppSettings = Nothing
  Friend ReadOnly Property Settings() As QsAppSettings
    Get
      Return _Settings
    End Get
  End Property
  ''' <summary>
  ''' Passed to the connector when connecting and substituted into the browser and URL templates;
  ''' this class only reads it.
  ''' </summary>
  Friend Property EngineSessionId As String = String.Empty
#End Region
#Region "Field Etc"
  Private m_FieldList As QsFieldList = Nothing
  ''' <summary>
  ''' Lazily created session object whose layout supplies the names used by GetFieldNames and by the
  ''' existence checks in GetField.
  ''' </summary>
  Private ReadOnly Property FieldList() AS QsFieldList
    Get
      If m_FieldList Is Nothing Then
        m_FieldList = CreateSessionObject(Of QsFieldList)(QsFieldList.BuildDefinition)
      End If
      Return m_FieldList
    End Get
  End Property
  ''' <summary>
  ''' Cache of default-state fields keyed by exact, case-sensitive name; alternate-state lookups
  ''' bypass it.
  ''' </summary>
  Private _FieldsByName As New Dictionary(Of String, QsField)
  Private ReadOnly Property FieldsByName() AS Dictionary(Of String, QsField)
    Get
      Return _FieldsByName
    End Get
  End Property
#End Region
#Region "CurrentSelections"
  ''' <summary>
  ''' Created eagerly in the constructor rather than lazily; its layout lists the names of fields
  ''' that currently have selections.
  ''' </summary>
  Private _CurrentSelections As QsCurrentSelection = Nothing
  Private ReadOnly Property CurrentSelections() AS QsCurrentSelection
    Get
      Return _CurrentSelections
    End Get
  End Property
#End Region
#Region "Variable Etc"
  Private m_VariableList As QsVariableList = Nothing
  Private ReadOnly Property VariableList() AS QsVariableList
    Get
      If m_VariableList Is Nothing Then
        m_VariableList = CreateSessionObject(Of QsVariableList)(QsVariableList.BuildDefinition)
      End If
      Return m_VariableList
    End Get
  End Property
  ''' <summary>
  ''' Cache of variable objects keyed by exact name; each entry is filled on first access by
  ''' GetVariable.
  ''' </summary>
  Private _VariablesByName As New Dictionary(Of String, QsVariable)
  Private ReadOnly Property VariablesByName() AS Dictionary(Of String, QsVariable)
    Get
      Return _VariablesByName
    End Get
  End Property
#End Region
#Region "Hardcoded Web Browser"
  Private m_WebBrowser As WebBrowser = Nothing
  Friend Property WebBrowser() As WebBrowser
    Get
      Return m_WebBrowser
    End Get
    Private Set(ByVal value As WebBrowser)
      m_WebBrowser = value
    End Set
  End Property
  ''' <summary>
  ''' Factory that takes the engine session id. It is called once in the constructor and again after
  ''' every successful reconnect, so the browser always matches the current session.
  ''' </summary>
  Private _WebBrowserCreator As Func(Of String, WebBrowser) = Nothing
  Private ReadOnly Property WebBrowserCreator() As Func(Of String, WebBrowser)
    Get
      Return _WebBrowserCreator
    End Get
  End Property
#End Region
#Region "Engine Objects (Like Sheets, Visualizations, Etc)"
  ''' <summary>
  ''' This class only adds entries. Each GetSheets or GetGenericObject call adds new objects, and
  ''' HandleRawRpcMessage scans all of them.
  ''' </summary>
  Private _EngineObjects As New List(Of QsEngineObject)
  Private ReadOnly Property EngineObjects() AS List(Of QsEngineObject)
    Get
      Return _EngineObjects
    End Get
  End Property
#End Region
#Region "BookmarkIdentifiers"
  ''' <summary>
  ''' Nothing until GetBookmarkIdentifiers first runs; after that, the fetched array is reused for
  ''' the lifetime of the instance.
  ''' </summary>
  Private Property BookmarkIdentifiers() AS QsBookmarkIdentifier() = Nothing
#End Region

  ''' <summary>
  ''' The steps must run in this order: settings supply the AppId used to connect, the connection
  ''' sets Handle, and only then can CreateSessionObject send requests against the document. If
  ''' OpenDoc fails, the exception propagates and no browser or selection object is created.
  ''' </summary>
  Friend Sub New(ByVal pConnector As QsConnector, ByVal pWebBrowserCreator As Func(Of String, WebBrowser), ByVal pAppId As String)
    MyBase.New
    _Connector = pConnector
    _WebBrowserCreator = pWebBrowserCreator
    _Settings = pConnector.GetAppSettings(pAppId)

    EstablishRpcConnection()
    WebBrowser = WebBrowserCreator.Invoke(EngineSessionId)

    _CurrentSelections = CreateSessionObject(Of QsCurrentSelection)(QsCurrentSelection.BuildDefinition)
  End Sub

  ''' <summary>
  ''' Sends DoSave on the document handle and ignores the response, so a failure surfaces only as an
  ''' exception from SendRpcRequest.
  ''' </summary>
  Friend Sub Save()
    Dim lReq As New JsonRpcRequest(Handle, "DoSave")
    SendRpcRequest(lReq)
  End Sub
  ''' <summary>
  ''' Requests a full reload (qPartial False) with a 5-hour timeout instead of the 30-minute
  ''' default. Returns the engine's qSuccess flag, or False when the result lacks it.
  ''' </summary>
  Friend Function Reload() AS Boolean
    Dim lParams As New JsonObject
    lParams("qMode") = 1
    lParams("qPartial") = False
    lParams("qDebug") = False
    Dim lRes = SendRpcRequest(New JsonRpcRequest(Handle, "DoReloadEx", New JsonRpcParameter("qParams", lParams)), TimeSpan.FromHours(5))
    Return lRes.Result.GetBoolean("qResult/qSuccess", False)
  End Function

#Region "Field"
  ''' <summary>
  ''' A cached field costs no request. Otherwise the name is checked against the field list, so an
  ''' unknown name throws a readable error before any GetField call; the new field object is then
  ''' created and cached.
  ''' </summary>
  Private Function GetField(ByVal pName As String) As QsField
    'Objects can be modified in 2 states: default state (shared between all users) and alternate states (each user is assigned to a single alternate state).
    'In this function we assume that only one alternate state is used and so we don't need to provide the state to be used. The engine will apply all operations to the default state.
    Dim lFieldFromDict As QsField = Nothing
    If FieldsByName.TryGetValue(pName, lFieldFromDict) Then
      Return lFieldFromDict
    End If
    If Not GetFieldNames().Contains(pName) Then
      Throw New Exception($"The app '{Settings.AppId}' does not contain a field named '{pName}'.")
    End If
    Dim lParams As JsonRpcParameter() = {
      New JsonRpcParameter("qFieldName", pName)
    }
    FieldsByName(pName) = CreateEngineObject(Of QsField)("GetField", lParams, {pName})
    Return FieldsByName(pName)
  End Function
  ''' <summary>
  ''' Performs the same existence check, but builds a new field object on every call and does not
  ''' cache it, because the cache is keyed only by name.
  ''' </summary>
  Private Function GetField(ByVal pName As String, ByVal pAlternateStateName As String) As QsField
    If Not GetFieldNames().Contains(pName) Then
      Throw New Exception($"The app '{Settings.AppId}' does not contain a field named '{pName}'.")
    End If
    Dim lParams As JsonRpcParameter() = {
      New JsonRpcParameter("qFieldName", pName),
      New JsonRpcParameter("qStateName", pAlternateStateName)
    }
    Return CreateEngineObject(Of QsField)("GetField", lParams, {pName})
  End Function
  Friend Function GetFieldNames() AS IEnumerable(Of String)
    ' Wrapped read-only so callers cannot change the list held by the field-list layout.
    Return New ObjectModel.ReadOnlyCollection(Of String)(FieldList.Layout.FieldNames)
  End Function
  Friend Function GetFieldValues(ByVal pName As String, pSelector As DatasourceFieldValueSelector) AS IEnumerable(Of QsFieldValue)
    Return GetField(pName).GetValues(pSelector)
  End Function
  ''' <summary>
  ''' Reads the field's OneAndOnlyOne property, which tells whether exactly one selected value is
  ''' enforced.
  ''' </summary>
  Friend Function GetFieldAlwaysOneSelectedValue(ByVal pName As String) AS Boolean
    Return GetField(pName).Properties.OneAndOnlyOne
  End Function
  Friend Sub SetFieldAlwaysOneSelectedValue(ByVal pName As String, ByVal pValue As Boolean)
    GetField(pName).Properties.OneAndOnlyOne = pValue
  End Sub
  Friend Sub FilterField(ByVal pName As String, ByVal pMatch As String)
    GetField(pName).Filter(pMatch)
  End Sub
  Friend Sub FilterField(ByVal pName As String, ByVal ParamArray pValues As QsDual())
    ' A ParamArray given no arguments arrives as an empty array, so a call with only a name, such
    ' as FilterField("Year"), ends up here.
    If pValues.Count = 0 Then
      Throw New Exception($"At least one value needs to be specified to filter a field. When filtering field '{pName}' no value has been provided.")
    End If
    GetField(pName).Filter(pValues)
  End Sub
  Friend Sub FilterField(ByVal pName As String, pAlternateStateName As String, ByVal ParamArray pValues As QsDual())
    If pValues.Count = 0 Then
      Throw New Exception($"At least one value needs to be specified to filter a field. When filtering field '{pName}' no value has been provided.")
    End If
    ' Passing the state name routes the selection to that alternate state, through the uncached
    ' GetField overload.
    GetField(pName, pAlternateStateName).Filter(pValues)
  End Sub
  Friend Function GetFilteredFieldNames() AS IEnumerable(Of String)
    ' Names of fields that currently carry selections, taken from the current-selections layout.
    Return New ObjectModel.ReadOnlyCollection(Of String)(CurrentSelections.Layout.SelectedFieldNames)
  End Function
  Friend Sub RemoveFieldFilters(ByVal pName As String)
    GetField(pName).Clear()
  End Sub
  Friend Sub RemoveFieldFilters()
    Dim lReq As JsonRpcRequest = Nothing

    ' qLockedAlso True clears locked fields too. The request is registered with the reconnect
    ' manager only after it succeeds.
    lReq = New JsonRpcRequest(Handle, "ClearAll", New JsonRpcParameter("qLockedAlso", True))
    SendRpcRequest(lReq)
    RpcReconnectActionManager.RegisterAction(New Rpc.ClearAllRpcReconnectAction(lReq))
  End Sub
  Friend Sub LockField(ByVal pName As String)
    GetField(pName).Lock()
  End Sub
  Friend Sub UnlockField(ByVal pName As String)
    GetField(pName).Unlock()
  End Sub
#End Region
#Region "Variable"
  ''' <summary>
  ''' Works like GetField: cache first, then an existence check against the variable list, then
  ''' creation through GetVariableByName and caching.
  ''' </summary>
  Private Function GetVariable(ByVal pName As String) AS QsVariable
    Dim lVarFromDict As QsVariable = Nothing
    If VariablesByName.TryGetValue(pName, lVarFromDict) Then
      Return lVarFromDict
    End If
    If Not GetVariableNames.Contains(pName) Then
      Throw New Exception($"The app '{Settings.AppId}' does not contain a variable named '{pName}'.")
    End If
    Dim lParams As JsonRpcParameter() = {
      New JsonRpcParameter("qName", pName)
    }
    VariablesByName(pName) = CreateEngineObject(Of QsVariable)("GetVariableByName", lParams, {pName})
    Return VariablesByName(pName)
  End Function
  Friend Function GetVariableNames() AS IEnumerable(Of String)
    Return New ObjectModel.ReadOnlyCollection(Of String)(VariableList.Layout.VariableNames)
  End Function
  Friend Function GetVariableValue(ByVal pName As String) As QsDual
    Return GetVariable(pName).Layout.Value
  End Function
  Friend Sub SetVariableValue(ByVal pName As String, ByVal pValue As QsDual)
    GetVariable(pName).SetValue(pValue)
  End Sub
  Friend Sub SetVariableDefinition(ByVal pName As String, ByVal pDefinition As String)
    GetVariable(pName).SetDefinition(pDefinition)
  End Sub
#End Region

  ''' <summary>
  ''' Lists ids of type "sheet" and opens each with GetObject. For n sheets this costs 1 + n
  ''' requests, plus any property lookups, and adds n new tracked engine objects.
  ''' </summary>
  Friend Function GetSheets() AS IEnumerable(Of QsSheet)
    Dim lResults As New List(Of QsSheet)
    For Each lId In GetGenericObjectIdentifiers("sheet")
      lResults.Add(GetGenericObject(Of QsSheet)(lId.Id))
    Next
    Return New ObjectModel.ReadOnlyCollection(Of QsSheet)(lResults)
  End Function

  ''' <summary>
  ''' Core factory. It sends pMethod on the document handle, checks the reply, asks pTypeEvaluator
  ''' which QsEngineObject subclass to build, and invokes that subclass's non-public instance
  ''' constructor with the parameters (QsApp, Integer handle, JsonRpcRequest, JsonRpcResponse, then
  ''' the extra arguments). For GetField with {"Sales"}, the constructor looked up is (QsApp,
  ''' Integer, JsonRpcRequest, JsonRpcResponse, String).
  ''' </summary>
  Private Function CreateEngineObject(ByVal pTypeEvaluator As Func(Of JsonRpcResponse, Type), ByVal pMethod As String, ByVal pMethodParameters As JsonRpcParameter(), ByVal pConstructorParameters As Object()) AS QsEngineObject
    Dim lEngineObject As QsEngineObject = Nothing
    Dim lResp As JsonRpcResponse = Nothing
    Dim lEngineObjectType As Type = Nothing
    Dim lConstructorParameterTypes As New List(Of Type)
    Dim lConstructorParameterValues As New List(Of Object)

    'Send rpc
    Dim lGoReq As New JsonRpcRequest(Handle, pMethod, pMethodParameters)
    lResp = SendRpcRequest(lGoReq)

    'Ensure normalized type for visualizations
    If lResp.Result.GetString("qReturn/qGenericType", "") = "masterobject" Then
      ' For a master object, the generic type in the response is overwritten with the
      ' visualization name from its properties, so the type evaluator and the built object see the
      ' underlying chart type. A missing value becomes an empty string.
      Dim lPropReq As New JsonRpcRequest(lResp.Result.GetInt32("qReturn/qHandle", 0), "GetProperties")
      Dim lPropResp As JsonRpcResponse = SendRpcRequest(lPropReq)
      lResp.Result("qReturn/qGenericType") = lPropResp.Result.GetString("qProp/visualization", "")
    End If

    'Determine type
    If lResp.Result.GetString("qReturn/qType", "") = String.Empty AndAlso lResp.Result.GetInt32("qReturn/qHandle", Integer.MinValue) = Integer.MinValue Then
      Throw New CreateEngineObjectException($"The engine object could not be created, because no valid type and handle have been returned.")
    End If
    lEngineObjectType = pTypeEvaluator.Invoke(lResp)

    'Contruct engine object
    lConstructorParameterTypes.Add(GetType(QsApp))
    lConstructorParameterTypes.Add(GetType(Integer))
    lConstructorParameterTypes.Add(GetType(JsonRpcRequest))
    lConstructorParameterTypes.Add(GetType(JsonRpcResponse))
    ' Types are taken from each value's runtime type, so every extra argument must be non-Nothing
    ' and match the constructor's parameter type exactly.
    For Each lParam In pConstructorParameters
      lConstructorParameterTypes.Add(lParam.GetType)
    Next
    lConstructorParameterValues.Add(Me)
    ' A missing handle defaults to 0 here, unlike the Integer.MinValue default used in the
    ' validity check above.
    lConstructorParameterValues.Add(lResp.Result.GetInt32("qReturn/qHandle", 0))
    lConstructorParameterValues.Add(lGoReq)
    lConstructorParameterValues.Add(lResp)
    For Each lParam In pConstructorParameters
      lConstructorParameterValues.Add(lParam)
    Next
    lEngineObject = CType(lEngineObjectType.GetConstructor(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic, Nothing, lConstructorParameterTypes.ToArray, Nothing).Invoke(lConstructorParameterValues.ToArray), QsEngineObject)

    'Register, return
    EngineObjects.Add(lEngineObject)
    ' The action ties the creating request to this instance, so the reconnect manager can act on
    ' the object after a reconnect.
    RpcReconnectActionManager.RegisterAction(New Rpc.CreateEngineObjectRpcReconnectAction(lGoReq, lEngineObject))
    Return lEngineObject
  End Function
  ''' <summary>
  ''' Typed shortcut whose evaluator ignores the response and always returns T.
  ''' </summary>
  Private Function CreateEngineObject(Of T As QsEngineObject)(ByVal pMethod As String, ByVal pMethodParameters As JsonRpcParameter(), ByVal pConstructorParameters As Object()) AS T
    Return CType(CreateEngineObject(Function(pResponse As JsonRpcResponse) As Type
                                      Return GetType(T)
                                    End Function,
                                    pMethod, pMethodParameters, pConstructorParameters), T)
  End Function
  ''' <summary>
  ''' Wraps the definition as qProp for the CreateSessionObject call and passes no extra constructor
  ''' arguments.
  ''' </summary>
  Friend Function CreateSessionObject(Of T As QsEngineObject)(ByVal pDefinition AS JsonObject) AS T
    Dim lParams As JsonRpcParameter() = {
      New JsonRpcParameter("qProp", pDefinition)
    }
    Return CreateEngineObject(Of T)("CreateSessionObject", lParams, {})
  End Function

  ''' <summary>
  ''' Resolves the concrete type from the object's generic type. The first matching configured type
  ''' wins; "QsVisualization" maps directly, other names go through QsModel.TryGetType, and
  ''' unmatched types fall back to QsVisualization. Any failure, including failed engine calls, is
  ''' rewrapped with the object id.
  ''' </summary>
  Friend Function GetGenericObject(ByVal pId As String) AS IQsGenericObject
    Try
      Return CType(CreateEngineObject(Function(pResponse As JsonRpcResponse) As Type
                                        Dim lRes As Type = Nothing
                                        Dim lTypeName As String = String.Empty
                                        'https://help.qlik.com/en-US/sense-developer/August2020-Patches/Subsystems/EngineAPI/Content/Sense_EngineAPI/EngineAPI-EngineData.htm
                                        'effective properties can be used. This will take come with a performance penalty, but it will prevent wrongly discarded visualizations.
                                        lTypeName = pResponse.Result.GetString("qReturn/qGenericType", "")
                                        If lTypeName = "masterobject" Then
                                          'Ensure normalized type for master visualizations
                                          lTypeName = SendRpcRequest(New JsonRpcRequest(pResponse.Result.GetInt32("qReturn/qHandle", 0), "GetEffectiveProperties")).Result.GetString("qProp/visualization", "")
                                        End If
                                        ' The configuration is read on every evaluation, and the
                                        ' order of SupportedObjectTypes decides the result when
                                        ' several entries match.
                                        With QlikSenseConfiguration.Read()
                                          For Each lType In .SupportedObjectTypes
                                            If lType.Matches(lTypeName) Then
                                              If lType.GenericObjectTypeName = "QsVisualization" Then
                                                Return GetType(QsVisualization)
                                              Else
                                                ' A configured name that QsModel cannot resolve
                                                ' aborts creation instead of falling back to
                                                ' QsVisualization.
                                                If Not QsModel.TryGetType(lType.GenericObjectTypeName, lRes) Then
                                                  Throw New Exception($"The QS visualization type '{lType.GenericObjectTypeName}' does not exist.")
                                                End If
                                                Return lRes
                                              End If
                                            End If
                                          Next
                                        End With
                                        'Ignoring unsupported visualizations
                                        Return GetType(QsVisualization)
                                      End Function,
                                    "GetObject",
                                    {New JsonRpcParameter("qId", pId)},
                                    {}), IQsGenericObject)
    Catch lEx As Exception
      Throw New Exception($"An exception occurred when reading object with ID '{pId}'.", lEx)
    End Try
  End Function
  ''' <summary>
  ''' The cast throws InvalidCastException if the resolved object is not a T, for example a chart
  ''' requested as QsContainer.
  ''' </summary>
  Friend Function GetGenericObject(Of T As IQsGenericObject)(ByVal pId As String) AS T
    Return CType(GetGenericObject(pId), T)
  End Function
  ''' <summary>
  ''' Children of each sheet are grouped under their QsSheet; master objects go into the top-level
  ''' list. Every sheet and every container encountered is opened as an engine object, so one call
  ''' can send many requests.
  ''' </summary>
  Friend Function GetAllGenericObjectIdentifiers() AS QsGenericObjectIdentifierCollection
    Dim lTopLvlResults As New List(Of QsGenericObjectIdentifier)
    Dim lSheetResults As New Dictionary(Of QsSheet, List(Of QsGenericObjectIdentifier))
    'Sheet Ids
    For Each lSheet In GetSheets()
      lSheetResults.Add(lSheet, New List(Of QsGenericObjectIdentifier))
      For Each lObjId In lSheet.GetGenericObjectIdentifiers()
        CollectAllGenericObjectIdentifiers(lObjId, lSheetResults(lSheet))
      Next
    Next
    'MasterObject Ids
    For Each lObjId In MasterObjectList.Layout.ObjectIdentifiers
      CollectAllGenericObjectIdentifiers(lObjId, lTopLvlResults)
    Next
    Return New QsGenericObjectIdentifierCollection(New ObjectModel.ReadOnlyCollection(Of QsGenericObjectIdentifier)(lTopLvlResults), lSheetResults)
  End Function
  ''' <summary>
  ''' Walks depth-first with the parent before its children, so a container C holding A and B yields
  ''' C, A, B. The three container type names are checked independently, and nested containers
  ''' recurse.
  ''' </summary>
  Private Sub CollectAllGenericObjectIdentifiers(ByVal pIdentifier As QsGenericObjectIdentifier, ByVal pResults As List(Of QsGenericObjectIdentifier))
    'Collecting normal Ids which are defined in ObjectIdentifier-list
    pResults.Add(pIdentifier)
    'Collecting Ids which are defined within layout container
    If pIdentifier.Type = "container" Then
      Dim lContainer As QsContainer = GetGenericObject(Of QsContainer)(pIdentifier.Id)
      For Each lObjId In lContainer.GetGenericObjectIdentifiers()
        CollectAllGenericObjectIdentifiers(lObjId, pResults)
      Next
    End If
    'Collecting Ids which are defined within Mobile DD layout container
    If pIdentifier.Type = "sn-layout-container" Then
      Dim lLayoutContainer As QsLayoutContainer = GetGenericObject(Of QsLayoutContainer)(pIdentifier.Id)
      For Each lObjId In lLayoutContainer.GetGenericObjectIdentifiers()
        CollectAllGenericObjectIdentifiers(lObjId, pResults)
      Next
    End If

    'Collecting Ids which are defined within tabbed container
    If pIdentifier.Type = "sn-tabbed-container" Then
      Dim lTabContainer As QsTabContainer = GetGenericObject(Of QsTabContainer)(pIdentifier.Id)
      For Each lObjId In lTabContainer.GetGenericObjectIdentifiers()
        CollectAllGenericObjectIdentifiers(lObjId, pResults)
      Next
    End If
  End Sub
  ''' <summary>
  ''' Builds qOptions with a qTypes array of the given names and converts each qList entry.
  ''' GetSheets passes "sheet", giving qTypes ["sheet"].
  ''' </summary>
  Private Function GetGenericObjectIdentifiers(ByVal ParamArray pTypes() As String) AS IEnumerable(Of QsGenericObjectIdentifier)
    Dim lReturn As IEnumerable(Of QsGenericObjectIdentifier)
    Dim lParams As New JsonObject
    Dim lResults As New List(Of QsGenericObjectIdentifier)

    lParams("qTypes") = New JsonArray
    For Each lType In pTypes
      lParams("qTypes").AsArray.Add(lType)
    Next

    For Each lItem As JsonObject In SendRpcRequest(New JsonRpcRequest(Handle, "GetObjects", New JsonRpcParameter("qOptions", lParams))).Result.GetArray("qList")
      lResults.Add(QsGenericObjectIdentifier.FromJsonObject(lItem))
    Next

    lReturn = New ObjectModel.ReadOnlyCollection(Of QsGenericObjectIdentifier)(lResults)
    Return lReturn
  End Function

  ''' <summary>
  ''' Requests only objects of type "bookmark", with empty qData and without patches; each qList
  ''' entry becomes one identifier.
  ''' </summary>
  Friend Function GetBookmarkIdentifiers() As IEnumerable(Of QsBookmarkIdentifier)
    If BookmarkIdentifiers Is Nothing Then
      Dim lParams As JsonObject = Nothing
      Dim lResults As New List(Of QsBookmarkIdentifier)

      lParams = New JsonObject
      lParams("qTypes") = New JsonArray
      lParams("qTypes").AsArray.Add("bookmark")
      lParams("qData") = New JsonObject
      lParams("qIncludePatches") = False

      For Each lItem As JsonObject In SendRpcRequest(New JsonRpcRequest(Handle, "GetBookmarks", New JsonRpcParameter("qOptions", lParams))).Result.GetArray("qList")
        lResults.Add(QsBookmarkIdentifier.FromRpcResponse(lItem))
      Next

      BookmarkIdentifiers = lResults.ToArray
    End If
    Return New ObjectModel.ReadOnlyCollection(Of QsBookmarkIdentifier)(BookmarkIdentifiers)
  End Function

  ''' <summary>
  ''' Compares titles exactly and stops at the first hit, so with duplicate titles the one listed
  ''' earlier by the engine is applied. If no title matches, the id stays unset and the method
  ''' throws.
  ''' </summary>
  Friend Sub ApplyBookmark(ByVal pTitle As String)
    Dim lId As String = String.Empty
    For Each lBookmarkIdentifier In GetBookmarkIdentifiers()
      If lBookmarkIdentifier.Title = pTitle Then
        lId = lBookmarkIdentifier.Id
        Exit For
      End If
    Next
    If lId = String.Empty Then
      Throw New Exception($"A bookmark named '{pTitle}' does not exist in the Qlik Sense app.")
    End If

    Dim lReq As New JsonRpcRequest(Handle, "ApplyBookmark", New JsonRpcParameter("qId", lId))
    SendRpcRequest(lReq)
    ' Registered only after ApplyBookmark succeeds, so the reconnect manager gets the request that
    ' actually took effect.
    RpcReconnectActionManager.RegisterAction(New Rpc.ApplyBookmarkRpcReconnectAction(lReq))
  End Sub

  Friend Function EvaluateExpression(ByVal pCode As String) As QsDual
    Dim lResult As JsonObject = Nothing
    Dim lValue As QsDual

    lResult = SendRpcRequest(
        New JsonRpcRequest(Handle, "EvaluateEx", New JsonRpcParameter("qExpression", pCode))
      ).Result

    ' Non-numeric results get NaN as their number. An expression yielding "abc" gives (NaN,
    ' "abc"), while a numeric 42 with text "42" gives (42, "42").
    If lResult.GetBoolean("qValue/qIsNumeric", False) Then
      lValue = New QsDual(lResult.GetDouble("qValue/qNumber", 0), lResult.GetString("qValue/qText", ""))
    Else
      lValue = New QsDual(Double.NaN, lResult.GetString("qValue/qText", ""))
    End If

    Return lValue
  End Function

  Friend Function GetVisualizationUrl(ByVal pVisualizationId As String) As String
    Dim lIsSheet As Boolean

    ' Opens the object only to learn its runtime type: a QsSheet picks the sheet template, and
    ' anything else picks the visualization template.
    lIsSheet = GetGenericObject(Of QsVisualization)(pVisualizationId).GetType = GetType(QsSheet)

    If lIsSheet Then
      ' Both placeholders are plain string replacements, so id "x1" replaces every
      ' %%VisualizationId%% with x1.
      Return Settings.SheetUrlTemplate.Replace("%%VisualizationId%%", pVisualizationId).Replace("%%EngineSessionId%%", EngineSessionId)
    Else
      Return Settings.VisualizationUrlTemplate.Replace("%%VisualizationId%%", pVisualizationId).Replace("%%EngineSessionId%%", EngineSessionId)
    End If
  End Function

  ''' <summary>
  ''' Opens the new connection before disposing the previous one, logs the timing, attaches the raw
  ''' message handler, then opens the document with request handle -1 and waits up to 60 minutes.
  ''' </summary>
  Private Sub EstablishRpcConnection()
    Dim lStartTimestamp As DateTime

    lStartTimestamp = DateTime.Now
    Dim lPreviousConnection As JsonRpcConnection = RpcConnection
    RpcConnection = Connector.EstablishRpcConnection(Settings.AppId, EngineSessionId)
    If lPreviousConnection IsNot Nothing Then
      lPreviousConnection.Dispose()
    End If
    EnhancedTaskExecutionLogger.Instance.Write("QsApp", lStartTimestamp, Function() New With {.Stage = "EstablishRpcConnection", .AppId = Settings.AppId, .EngineSessionId = EngineSessionId})
    ' The handler has to be attached to each new connection; without it, change pushes would not
    ' invalidate tracked objects.
    RpcConnection.RawMessageHandler = AddressOf HandleRawRpcMessage

    lStartTimestamp = DateTime.Now
    Try
      LogWriter.WriteDebug($"Will wait up to 60 minutes to OpenDoc on AppId '{Settings.AppId}'")
      With RpcConnection.Send(New JsonRpcRequest(-1, "OpenDoc", New JsonRpcParameter("qDocName", Settings.AppId)),
                              TimeSpan.FromMinutes(60))
        ' A missing handle yields 0, and every later request on this instance uses this value.
        Handle = .Result.GetInt32("qReturn/qHandle", 0)
        EnhancedTaskExecutionLogger.Instance.Write("QsApp", lStartTimestamp, Function() New With {.Stage = "OpenDocSucceeded", .AppId = Settings.AppId, .EngineSessionId = EngineSessionId, .Handle = Handle})
        LogWriter.WriteDebug($"OpenDoc on AppId '{Settings.AppId}' returned Handle '{Handle}'")
      End With
    Catch lUnexpectedEx As Exception
      Dim lExMsg As String = $"Error waiting for OpenDoc on AppId '{Settings.AppId}' - {lUnexpectedEx.Message}. Will log more info and rethrow."
      If lUnexpectedEx.InnerException IsNot Nothing Then
        lExMsg = $"{lExMsg} (Inner Exception={lUnexpectedEx.InnerException.Message})"
      End If
      LogWriter.WriteDebug(lExMsg)
      ' The bare Throw keeps the original exception and stack after the extra diagnostics are
      ' logged.
      Throw
    End Try
  End Sub

  ''' <summary>
  ''' Called from SendRpcRequest with the failing request. On the first attempt that connects, the
  ''' browser is recreated for the session, the success is counted, and the reconnect manager runs
  ''' with this instance and the request; its exceptions propagate. A WebSocketException moves on to
  ''' the next delay, while any other exception stops the loop at once.
  ''' </summary>
  Friend Sub ReEstablishRpcConnection(ByVal pRequest As JsonRpcRequest)
    Dim lRpcReconnectAttempt As Integer = 0
    Dim lWebSocketException As Net.WebSockets.WebSocketException = Nothing

    IsCurrentlyRpcReconnecting = True

    Try
      'Exponential back off. Retry up to 4 times over (1+2+4+8) = 15 seconds
      For Each lDelaySeconds In {1, 2, 4, 8}
        lRpcReconnectAttempt += 1
        Try
          LogWriter.WriteWarning($"Starting attempt {lRpcReconnectAttempt} to re-establish connection after {lDelaySeconds}s delay.")
          System.Threading.Thread.Sleep(TimeSpan.FromSeconds(lDelaySeconds))
          EstablishRpcConnection()
          WebBrowser.Dispose()
          WebBrowser = WebBrowserCreator.Invoke(EngineSessionId)
          LogWriter.WriteWarning($"Attempt {lRpcReconnectAttempt} to re-establish connection succeeded.")
          Server.Services.Metrics.Monitoring.Instance.IncrementQsWsConnectionAttempt(lRpcReconnectAttempt, True)
        Catch lWsEx As Net.WebSockets.WebSocketException
          lWebSocketException = lWsEx
          Server.Services.Metrics.Monitoring.Instance.IncrementQsWsConnectionAttempt(lRpcReconnectAttempt, False)
          LogWriter.WriteExceptionAndMessage("WARNING", lWsEx, $"Attempt {lRpcReconnectAttempt} to re-establish connection failed.")
          Continue For
        Catch lEx As Exception
          Server.Services.Metrics.Monitoring.Instance.IncrementQsWsConnectionAttempt(lRpcReconnectAttempt, False)
          LogWriter.WriteException(lEx, $"Unexpected exception on attempt {lRpcReconnectAttempt} to re-establish connection.")
          Throw
        End Try
        RpcReconnectActionManager.Execute(Me, pRequest)
        Exit Sub
      Next

      ' Reached only when all four attempts threw WebSocketException; the last one is rethrown.
      LogWriter.WriteException(lWebSocketException, $"Failed to re-establish connection after {lRpcReconnectAttempt} attempts.")
      Throw lWebSocketException
    Finally
      ' Clears the flag on every exit path, so later SendRpcRequest failures can start a reconnect
      ' again.
      IsCurrentlyRpcReconnecting = False
    End Try
  End Sub

  Friend Function SendRpcRequest(ByVal pRequest As JsonRpcRequest) AS JsonRpcResponse
    ' Default timeout of 30 minutes for ordinary engine calls.
    Return SendRpcRequest(pRequest, TimeSpan.FromMinutes(30))
  End Function

  ''' <summary>
  ''' Each JsonConnectionRpcException triggers a reconnect and a resend of the same request. Other
  ''' exceptions propagate uncaught.
  ''' </summary>
  Friend Function SendRpcRequest(ByVal pRequest As JsonRpcRequest, ByVal pTimeout As TimeSpan) AS JsonRpcResponse
    Dim lResponse As JsonRpcResponse
    Dim lAttempt As Integer = 0
    Do
      Try
        lResponse = RpcConnection.Send(pRequest, pTimeout)
        Exit Do
      Catch ex As System.Threading.ThreadAbortException
        ' Thread aborts pass straight through and are never treated as connection failures.
        Throw
      Catch jex As JsonConnectionRpcException
        If IsCurrentlyRpcReconnecting Then
          Throw
        End If

        ' Failures 1 to 3 each reconnect and loop; the fourth is rethrown, so one call makes at
        ' most three reconnects and four sends.
        lAttempt += 1
        If lAttempt > 3 Then
          Throw jex
        End If

        LogWriter.WriteWarning(jex, $"JsonConnectionRpcException received during '{jex.Operation}' after {jex.ConnectionAge} ({CInt(jex.ConnectionAge.TotalSeconds)}s).Attempting to reconnect.")
        ReEstablishRpcConnection(pRequest)
      End Try
    Loop

    Return lResponse
  End Function

  ''' <summary>
  ''' The engine pushes a "change" array of handles. Each one marks every matching tracked engine
  ''' object as invalid.
  ''' </summary>
  Private Sub HandleRawRpcMessage(ByVal pMessage As JsonObject)
    ' Messages without a "change" property are ignored; each change entry is read as an integer
    ' handle.
    If pMessage.HasProperty("change") Then
      For Each lChange In pMessage.GetArray("change")
        ' Every tracked object is scanned for each changed handle, so the cost grows with the
        ' number of changes times the number of tracked objects.
        For Each lEngineObject In EngineObjects
          If lEngineObject.Handle = lChange.GetInt32 Then
            lEngineObject.Invalidate()
            ' Every object with that handle is invalidated.
          End If
        Next
      Next
    End If
  End Sub

  ''' <summary>
  ''' Clears the registered reconnect actions, then disposes the connection and the browser.
  ''' Exceptions other than thread aborts are caught and end in a debugger break rather than
  ''' propagating.
  ''' </summary>
  Friend Overrides Sub OnDispose()
    MyBase.OnDispose()

    Try
      RpcReconnectActionManager.Clear()
      RpcConnection.Dispose()
      WebBrowser.Dispose()
    Catch ex As System.Threading.ThreadAbortException
      Throw
    Catch lEx As Exception
      Diagnostics.Debugger.Break()
    End Try
  End Sub

  ''' <summary>
  ''' Produces {Filters: [{Name, Values: [{Text, IsNumeric, Number}]}], Variables: [{Name, Text,
  ''' IsNumeric, Number}]}, with both lists sorted by name for a stable order.
  ''' </summary>
  Public Function DumpState() AS JsonObject
    Dim lRes As New JsonObject
    Dim lFieldArr As New JsonArray
    Dim lFieldObj As JsonObject = Nothing
    Dim lValueArr As JsonArray = Nothing
    Dim lValueObj As JsonObject = Nothing
    Dim lVarArr As New JsonArray
    Dim lVarObj As JsonObject = Nothing

    lRes("Filters") = lFieldArr
    lRes("Variables") = lVarArr

    'Filters
    For Each lFieldName In GetFilteredFieldNames().Select(Function(qFieldName) qFieldName).OrderBy(Function(qFieldName) qFieldName)
      lFieldObj = New JsonObject
      lFieldObj("Name") = lFieldName
      lValueArr = New JsonArray
      lFieldObj("Values") = lValueArr
      ' Lists only the filtered values of each selected field; each lookup may create and cache a
      ' field object.
      For Each lValue In GetFieldValues(lFieldName, DatasourceFieldValueSelector.Filtered)
        lValueObj = New JsonObject
        lValueObj("Text") = lValue.Value.Text
        lValueObj("IsNumeric") = lValue.Value.IsNumeric
        lValueObj("Number") = lValue.Value.Number
        lValueArr.Add(lValueObj)
      Next
      lFieldArr.Add(lFieldObj)
    Next

    'Variables
    For Each lVariableName In GetVariableNames.Select(Function(qVariableName) qVariableName).OrderBy(Function(qVariableName) qVariableName)
      lVarObj = New JsonObject
      lVarObj("Name") = lVariableName
      ' Reads each variable's current layout value, creating and caching variable objects as
      ' needed.
      With GetVariableValue(lVariableName)
        lVarObj("Text") = .Text
        lVarObj("IsNumeric") = .IsNumeric
        lVarObj("Number") = .Number
      End With
      lVarArr.Add(lVarObj)
    Next

    Return lRes
  End Function

End Class
End Namespace
