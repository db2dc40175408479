' Stand-in for a Qlik Sense engine: one engine session, i.e. one web socket. It answers the JSON-RPC
' calls on its handles (-1 the engine, 1 the opened app, then generic objects, fields and
' variables) from the app's data, keeps the session's selections, locks, variables, session
' objects, patches and pivot expansion, and after every change lists the open handles in
' "change" so that the client reads the layouts again.
Namespace QlikEngine.StandIn

  Public Class EngineSession

    Private Class HandleEntry
      Public Kind As String
      Public Id As String
      Public Field As Integer = -1
    End Class

    Private ReadOnly Host As EngineHost
    Private ReadOnly OpenHandles As New Dictionary(Of Integer, HandleEntry)
    Private NextHandle As Integer = 2
    Private ReadOnly ObjectProperties As New Dictionary(Of String, JObject)
    Private ReadOnly SessionObjectIds As New HashSet(Of String)
    Private ReadOnly Expansions As New Dictionary(Of String, PivotExpansion)
    Private ReadOnly Selected As New Dictionary(Of Integer, HashSet(Of Integer))
    Private ReadOnly Locked As New HashSet(Of Integer)
    Private ReadOnly OneAndOnlyOne As New HashSet(Of Integer)
    Private ReadOnly VariableDefinitions As New Dictionary(Of String, String)
    Private Changed As Boolean

    Public Property App As EngineApp

    Public Sub New(pHost As EngineHost)
      Host = pHost
    End Sub

#Region "Messages"

    ''' <summary>Answers one JSON-RPC request; notifications without an id get no answer.</summary>
    Public Function HandleMessage(pText As String) As String
      Dim lRequest As JObject = JObject.Parse(pText)
      Dim lResponse As New JObject From {{"jsonrpc", "2.0"}, {"id", lRequest("id")}}
      Changed = False
      Try
        Dim lParameters As JToken = lRequest("params")
        If TypeOf lParameters Is JArray Then Throw New EngineException(-32602, "Only named parameters are served.")
        lResponse("result") = Dispatch(CInt(If(lRequest("handle"), -1)), If(CStr(lRequest("method")), String.Empty), If(TryCast(lParameters, JObject), New JObject))
        If Changed Then lResponse("change") = New JArray(OpenHandles.Keys.OrderBy(Function(h) h))
      Catch lException As EngineException
        lResponse("error") = New JObject From {{"code", lException.Code}, {"parameter", ""}, {"message", lException.Message}}
      End Try
      If lRequest("id") Is Nothing Then Return Nothing
      Return lResponse.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Function Dispatch(pHandle As Integer, pMethod As String, pParameters As JObject) As JObject
      If pHandle = -1 Then Return DispatchGlobal(pMethod, pParameters)
      Dim lEntry As HandleEntry = Nothing
      If Not OpenHandles.TryGetValue(pHandle, lEntry) Then Throw New EngineException(-32602, "Invalid handle " & pHandle & ".")
      Select Case lEntry.Kind
        Case "Doc" : Return DispatchDoc(pMethod, pParameters)
        Case "Field" : Return DispatchField(lEntry.Field, pMethod, pParameters)
        Case "Variable" : Return DispatchVariable(lEntry.Id, pMethod, pParameters)
        Case Else : Return DispatchObject(lEntry.Id, pMethod, pParameters)
      End Select
    End Function

    Private Shared Function Parameter(pParameters As JObject, pName As String) As JToken
      Return pParameters(pName)
    End Function

    Private Shared Function Result(pName As String, pValue As JToken) As JObject
      Return New JObject From {{pName, pValue}}
    End Function

    Private Function NewHandle(pKind As String, pId As String, Optional pField As Integer = -1) As Integer
      Dim lHandle As Integer = NextHandle
      NextHandle += 1
      OpenHandles.Add(lHandle, New HandleEntry With {.Kind = pKind, .Id = pId, .Field = pField})
      Return lHandle
    End Function

    Private Sub RequireApp()
      If App Is Nothing Then Throw New EngineException(1007, "No app is open in this session.")
    End Sub

#End Region

#Region "Engine (handle -1)"

    Private Function DispatchGlobal(pMethod As String, pParameters As JObject) As JObject
      Select Case pMethod
        Case "GetDocList"
          Dim lList As New JArray
          For Each lApp In Host.Apps
            Dim lEntry As New JObject From {{"qDocName", lApp.Title}, {"qConnectedUsers", 0}, {"qFileTime", 0}, {"qFileSize", 0}, {"qDocId", lApp.Id}, {"qLastReloadTime", ""}, {"qTitle", lApp.Title}, {"qThumbnail", New JObject From {{"qUrl", ""}}}}
            lEntry("qMeta") = If(lApp.Stream = String.Empty, New JObject, New JObject From {{"stream", New JObject From {{"id", lApp.Stream}, {"name", lApp.Stream}}}})
            lList.Add(lEntry)
          Next
          Return Result("qDocList", lList)
        Case "OpenDoc"
          If App IsNot Nothing Then Throw New EngineException(1009, "An app is already open in this session.")
          Dim lName As String = CStr(Parameter(pParameters, "qDocName"))
          App = Host.Apps.FirstOrDefault(Function(a) a.Id = lName OrElse String.Equals(a.Title, lName, StringComparison.OrdinalIgnoreCase))
          If App Is Nothing Then Throw New EngineException(1003, "App not found: '" & lName & "'.")
          OpenHandles(1) = New HandleEntry With {.Kind = "Doc", .Id = App.Id}
          For Each lVariable In App.Variables
            VariableDefinitions(CStr(lVariable("name"))) = If(CStr(lVariable("definition")), String.Empty)
          Next
          For Each lField In App.OneAndOnlyOne
            Dim lIndex As Integer = App.FindField(lField.Key)
            If lIndex < 0 Then Continue For
            Dim lDual As Dual = Dual.FromToken(lField.Value)
            Dim lValues As New HashSet(Of Integer)(App.Fields(lIndex).FindValues(lDual.Text, lDual.Num, lDual.IsNumeric).Take(1))
            If lValues.Count = 1 Then Selected(lIndex) = lValues
            OneAndOnlyOne.Add(lIndex)
          Next
          Return DocReturn()
        Case "GetActiveDoc"
          RequireApp()
          Return DocReturn()
        Case "EngineVersion"
          Return Result("qVersion", New JObject From {{"qComponentVersion", "12.0.0 (stand-in)"}})
        Case "ProductVersion", "QTProduct", "OSName"
          Return Result("qReturn", "stand-in")
        Case "IsDesktopMode"
          Return Result("qReturn", False)
        Case "GetAuthenticatedUser"
          Return Result("qReturn", "UserDirectory=STANDIN; UserId=user")
        Case Else
          Throw New EngineException(-32601, "Method not found: " & pMethod)
      End Select
    End Function

    Private Function DocReturn() As JObject
      Return Result("qReturn", New JObject From {{"qType", "Doc"}, {"qHandle", 1}, {"qGenericId", App.Id}})
    End Function

#End Region

#Region "App (handle 1)"

    Private Function DispatchDoc(pMethod As String, pParameters As JObject) As JObject
      Select Case pMethod
        Case "GetObject"
          Dim lId As String = CStr(Parameter(pParameters, "qId"))
          Dim lProperties As JObject = GetObjectProperties(lId)
          If lProperties Is Nothing Then Throw New EngineException(2, "Object not found: '" & lId & "'.")
          Return ObjectReturn(lId, lProperties)
        Case "GetObjects"
          Dim lTypes As List(Of String) = If(Parameter(pParameters, "qOptions")?("qTypes"), New JArray).Select(Function(t) CStr(t)).ToList
          Dim lList As New JArray
          For Each lId In AllObjectIds(CBool(If(Parameter(pParameters, "qOptions")?("qIncludeSessionObjects"), False)))
            Dim lProperties As JObject = GetObjectProperties(lId)
            If lTypes.Count = 0 OrElse lTypes.Contains(CStr(lProperties.SelectToken("qInfo.qType"))) Then lList.Add(ObjectListItem(lProperties, Nothing))
          Next
          Return Result("qList", lList)
        Case "GetAllInfos"
          Return Result("qInfos", New JArray(AllObjectIds(False).Select(Function(i) GetObjectProperties(i)("qInfo").DeepClone)))
        Case "CreateSessionObject", "CreateObject"
          Dim lProperties As JObject = CType(If(Parameter(pParameters, "qProp"), New JObject).DeepClone, JObject)
          If lProperties("qInfo") Is Nothing Then lProperties("qInfo") = New JObject
          If String.IsNullOrEmpty(CStr(lProperties("qInfo")("qId"))) Then lProperties("qInfo")("qId") = Guid.NewGuid.ToString
          Dim lId As String = CStr(lProperties("qInfo")("qId"))
          ObjectProperties(lId) = lProperties
          SessionObjectIds.Add(lId)
          Return ObjectReturn(lId, lProperties)
        Case "DestroySessionObject", "DestroyObject"
          Dim lId As String = CStr(Parameter(pParameters, "qId"))
          Dim lExisted As Boolean = SessionObjectIds.Remove(lId)
          ObjectProperties.Remove(lId)
          For Each lHandle In OpenHandles.Where(Function(h) h.Value.Kind = "GenericObject" AndAlso h.Value.Id = lId).Select(Function(h) h.Key).ToList
            OpenHandles.Remove(lHandle)
          Next
          Return Result("qSuccess", lExisted)
        Case "GetField"
          Dim lName As String = CStr(Parameter(pParameters, "qFieldName"))
          Dim lField As Integer = App.FindField(lName)
          If lField < 0 Then Throw New EngineException(2, "Field not found: '" & lName & "'.")
          Return Result("qReturn", New JObject From {{"qType", "Field"}, {"qHandle", NewHandle("Field", lName, lField)}})
        Case "GetVariableByName", "GetVariableById", "GetVariable"
          Dim lName As String = CStr(If(Parameter(pParameters, "qName"), If(Parameter(pParameters, "qId"), Parameter(pParameters, "qName"))))
          If lName Is Nothing OrElse Not VariableDefinitions.ContainsKey(lName) Then Throw New EngineException(2, "Variable not found: '" & lName & "'.")
          Return Result("qReturn", New JObject From {{"qType", "GenericVariable"}, {"qHandle", NewHandle("Variable", lName)}, {"qGenericType", "variable"}, {"qGenericId", lName}})
        Case "ClearAll"
          Dim lLockedAlso As Boolean = CBool(If(Parameter(pParameters, "qLockedAlso"), False))
          For Each lField In Selected.Keys.ToList
            If lLockedAlso OrElse Not Locked.Contains(lField) Then Selected.Remove(lField)
          Next
          If lLockedAlso Then Locked.Clear()
          Changed = True
          Return New JObject
        Case "LockAll"
          For Each lField In Selected.Keys
            Locked.Add(lField)
          Next
          Changed = True
          Return New JObject
        Case "UnlockAll"
          Locked.Clear()
          Changed = True
          Return New JObject
        Case "GetBookmarks"
          Return Result("qList", New JArray(App.Bookmarks.Select(Function(b) New JObject From {
            {"qInfo", New JObject From {{"qId", CStr(b("id"))}, {"qType", "bookmark"}}},
            {"qMeta", New JObject From {{"title", CStr(b("title"))}}},
            {"qData", New JObject From {{"title", CStr(b("title"))}}}})))
        Case "ApplyBookmark"
          Dim lId As String = CStr(Parameter(pParameters, "qId"))
          Dim lBookmark As JObject = App.Bookmarks.FirstOrDefault(Function(b) CStr(b("id")) = lId)
          If lBookmark Is Nothing Then Throw New EngineException(2, "Bookmark not found: '" & lId & "'.")
          Selected.Clear()
          Locked.Clear()
          For Each lSelection As JProperty In If(TryCast(lBookmark("selections"), JObject), New JObject).Properties
            Dim lField As Integer = App.FindField(lSelection.Name)
            If lField < 0 Then Continue For
            Dim lValues As New HashSet(Of Integer)
            For Each lValue As JToken In lSelection.Value
              Dim lDual As Dual = Dual.FromToken(lValue)
              lValues.UnionWith(App.Fields(lField).FindValues(lDual.Text, lDual.Num, lDual.IsNumeric))
            Next
            If lValues.Count > 0 Then Selected(lField) = lValues
          Next
          Changed = True
          Return Result("qSuccess", True)
        Case "Evaluate"
          Dim lValue As Dual = Expression.Evaluate(CStr(Parameter(pParameters, "qExpression")), CreateContext(GetPossibleRows()))
          Return Result("qReturn", If(lValue Is Nothing, "-", lValue.Text))
        Case "EvaluateEx"
          Dim lValue As Dual = Expression.Evaluate(CStr(Parameter(pParameters, "qExpression")), CreateContext(GetPossibleRows()))
          Return Result("qValue", New JObject From {{"qText", If(lValue Is Nothing, "-", lValue.Text)}, {"qIsNumeric", lValue IsNot Nothing AndAlso lValue.IsNumeric}, {"qNumber", HyperCube.NumberToken(If(lValue Is Nothing, Double.NaN, lValue.Num))}})
        Case "DoSave"
          Return New JObject
        Case "DoReload"
          Return Result("qReturn", True)
        Case "DoReloadEx"
          Return Result("qResult", New JObject From {{"qSuccess", True}, {"qScriptLogFile", ""}})
        Case "GetAppLayout"
          Return Result("qLayout", New JObject From {{"qTitle", App.Title}, {"qFileName", App.Id}, {"qHasScript", False}, {"qHasData", True}, {"qLocaleInfo", New JObject From {{"qDecimalSep", "."}, {"qThousandSep", ","}}}})
        Case "GetAppProperties"
          Return Result("qProp", New JObject From {{"qTitle", App.Title}})
        Case "GetTablesAndKeys"
          Dim lFields As New JArray(App.Fields.Select(Function(f) New JObject From {{"qName", f.Name}, {"qnTotalDistinctValues", f.Values.Count}, {"qnPresentDistinctValues", f.Values.Count}, {"qnRows", App.RowCount}, {"qKeyType", "NOT_KEY"}, {"qTags", New JArray}}))
          Return New JObject From {{"qtr", New JArray(New JObject From {{"qName", "Data"}, {"qNoOfRows", App.RowCount}, {"qFields", lFields}})}, {"qk", New JArray}}
        Case Else
          Throw New EngineException(-32601, "Method not found: " & pMethod)
      End Select
    End Function

    Private Function ObjectReturn(pId As String, pProperties As JObject) As JObject
      Return Result("qReturn", New JObject From {{"qType", "GenericObject"}, {"qHandle", NewHandle("GenericObject", pId)}, {"qGenericType", CStr(pProperties.SelectToken("qInfo.qType"))}, {"qGenericId", pId}})
    End Function

    Private Function AllObjectIds(pIncludeSessionObjects As Boolean) As List(Of String)
      Dim lIds As List(Of String) = App.Objects.Select(Function(o) CStr(o.SelectToken("qInfo.qId"))).ToList
      If pIncludeSessionObjects Then lIds.AddRange(SessionObjectIds)
      Return lIds
    End Function

    ''' <summary>The session's copy of an object's properties (patches change only that copy).</summary>
    Private Function GetObjectProperties(pId As String) As JObject
      Dim lProperties As JObject = Nothing
      If ObjectProperties.TryGetValue(pId, lProperties) Then Return lProperties
      Dim lStored As JObject = App.FindObject(pId)
      If lStored Is Nothing Then Return Nothing
      lProperties = CType(lStored.DeepClone, JObject)
      ObjectProperties(pId) = lProperties
      Return lProperties
    End Function

    ''' <summary>Properties with the master object's properties beneath, for an object that extends one.</summary>
    Private Function GetEffectiveProperties(pId As String) As JObject
      Dim lProperties As JObject = GetObjectProperties(pId)
      Dim lMasterId As String = CStr(lProperties("qExtendsId"))
      If String.IsNullOrEmpty(lMasterId) Then Return lProperties
      Dim lMaster As JObject = GetObjectProperties(lMasterId)
      If lMaster Is Nothing Then Return lProperties
      Dim lEffective As JObject = CType(lMaster.DeepClone, JObject)
      lEffective.Merge(lProperties.DeepClone, New Newtonsoft.Json.Linq.JsonMergeSettings With {.MergeArrayHandling = MergeArrayHandling.Replace})
      Return lEffective
    End Function

    ''' <summary>The layout of an object for the single-object page: its hypercube, if any, read straight with every row.</summary>
    Friend Function GetPageLayout(pId As String) As JObject
      If GetObjectProperties(pId) Is Nothing Then Return Nothing
      Dim lProperties As JObject = CType(GetEffectiveProperties(pId).DeepClone, JObject)
      Dim lCube As JObject = TryCast(lProperties("qHyperCubeDef"), JObject)
      If lCube IsNot Nothing Then
        lCube("qMode") = "S"
        lCube("qInterColumnSortOrder") = New JArray(If(lCube("qInterColumnSortOrder"), New JArray).Where(Function(c) CInt(c) >= 0))
        lCube("qInitialDataFetch") = New JArray(New JObject From {{"qTop", 0}, {"qLeft", 0}, {"qWidth", 100}, {"qHeight", 10000}})
      End If
      Return CType(ComputeLayout(lProperties, pId, String.Empty), JObject)
    End Function

    Private Function ChildIds(pProperties As JObject) As List(Of String)
      Dim lIds As New List(Of String)
      For Each lCell As JToken In If(TryCast(pProperties("cells"), JArray), New JArray)
        If lCell("name") IsNot Nothing Then lIds.Add(CStr(lCell("name")))
      Next
      For Each lChild As JToken In If(TryCast(pProperties("children"), JArray), New JArray)
        If lChild("refId") IsNot Nothing AndAlso Not lIds.Contains(CStr(lChild("refId"))) Then lIds.Add(CStr(lChild("refId")))
      Next
      Return lIds.Where(Function(i) GetObjectProperties(i) IsNot Nothing).ToList
    End Function

    ''' <summary>An entry of an object list: qInfo, qMeta and the qData paths read from the properties.</summary>
    Private Function ObjectListItem(pProperties As JObject, pData As JObject) As JObject
      Dim lData As New JObject
      If pData IsNot Nothing Then
        For Each lPath In pData.Properties
          Dim lValue As JToken = ResolvePointer(GetEffectiveProperties(CStr(pProperties.SelectToken("qInfo.qId"))), CStr(lPath.Value))
          lData(lPath.Name) = If(lValue Is Nothing, JValue.CreateNull, ComputeLayout(lValue, String.Empty, String.Empty))
        Next
      End If
      Return New JObject From {{"qInfo", pProperties("qInfo").DeepClone}, {"qMeta", If(pProperties("qMetaDef"), New JObject).DeepClone}, {"qData", lData}}
    End Function

#End Region

#Region "Generic objects"

    Private Function DispatchObject(pId As String, pMethod As String, pParameters As JObject) As JObject
      Dim lProperties As JObject = GetObjectProperties(pId)
      If lProperties Is Nothing Then Throw New EngineException(2, "Object not found: '" & pId & "'.")
      Select Case pMethod
        Case "GetLayout"
          Return Result("qLayout", ComputeLayout(GetEffectiveProperties(pId), pId, String.Empty))
        Case "GetProperties"
          Return Result("qProp", lProperties.DeepClone)
        Case "GetEffectiveProperties"
          Return Result("qProp", GetEffectiveProperties(pId).DeepClone)
        Case "GetInfo"
          Return Result("qInfo", lProperties("qInfo").DeepClone)
        Case "SetProperties"
          Dim lNew As JObject = CType(If(Parameter(pParameters, "qProp"), New JObject).DeepClone, JObject)
          lNew("qInfo") = lProperties("qInfo").DeepClone
          ObjectProperties(pId) = lNew
          Changed = True
          Return New JObject
        Case "ApplyPatches"
          For Each lPatch As JObject In If(Parameter(pParameters, "qPatches"), New JArray)
            ApplyPatch(lProperties, lPatch)
          Next
          Changed = True
          Return New JObject
        Case "GetChildInfos"
          Return Result("qInfos", New JArray(ChildIds(lProperties).Select(Function(i) GetObjectProperties(i)("qInfo").DeepClone)))
        Case "GetHyperCubeData", "GetHyperCubePivotData"
          Dim lPath As String = CStr(Parameter(pParameters, "qPath"))
          Dim lCube As New HyperCube(Me, CubeDefinition(pId, lPath), GetExpansion(pId, lPath))
          Dim lPages As JArray = TryCast(Parameter(pParameters, "qPages"), JArray)
          Return Result("qDataPages", If(pMethod = "GetHyperCubeData", lCube.GetData(lPages), lCube.GetPivotData(lPages)))
        Case "ExpandLeft", "CollapseLeft", "ExpandTop", "CollapseTop"
          Dim lPath As String = CStr(Parameter(pParameters, "qPath"))
          Dim lCube As New HyperCube(Me, CubeDefinition(pId, lPath), GetExpansion(pId, lPath))
          lCube.SetExpansion(pMethod.EndsWith("Left"), CInt(If(Parameter(pParameters, "qRow"), 0)), CInt(If(Parameter(pParameters, "qCol"), 0)), CBool(If(Parameter(pParameters, "qAll"), False)), pMethod.StartsWith("Expand"))
          Changed = True
          Return New JObject
        Case "GetListObjectData"
          Dim lDefinition As JObject = TryCast(ResolvePointer(GetEffectiveProperties(pId), CStr(Parameter(pParameters, "qPath"))), JObject)
          If lDefinition Is Nothing Then Throw New EngineException(6003, "No list object at '" & CStr(Parameter(pParameters, "qPath")) & "'.")
          Return Result("qDataPages", ListObjectPages(lDefinition, TryCast(Parameter(pParameters, "qPages"), JArray)))
        Case "SelectListObjectValues"
          Dim lDefinition As JObject = TryCast(ResolvePointer(GetEffectiveProperties(pId), CStr(Parameter(pParameters, "qPath"))), JObject)
          Dim lField As Integer = If(lDefinition Is Nothing, -1, App.FindField(CStr(lDefinition.SelectToken("qDef.qFieldDefs[0]"))))
          If lField < 0 Then Throw New EngineException(6003, "No list object at '" & CStr(Parameter(pParameters, "qPath")) & "'.")
          Dim lValues As New HashSet(Of Integer)(If(Parameter(pParameters, "qValues"), New JArray).Select(Function(v) CInt(v)))
          Return Result("qSuccess", SelectInField(lField, lValues, CBool(If(Parameter(pParameters, "qToggleMode"), False)), CBool(If(Parameter(pParameters, "qSoftLock"), False))))
        Case Else
          Throw New EngineException(-32601, "Method not found: " & pMethod)
      End Select
    End Function

    Private Function CubeDefinition(pId As String, pPath As String) As JObject
      Dim lDefinition As JObject = TryCast(ResolvePointer(GetEffectiveProperties(pId), pPath), JObject)
      If lDefinition Is Nothing Then Throw New EngineException(6003, "No hypercube at '" & pPath & "'.")
      Return lDefinition
    End Function

    Private Function GetExpansion(pId As String, pPath As String) As PivotExpansion
      Dim lKey As String = pId & "|" & "/" & If(pPath, String.Empty).Trim("/"c)
      Dim lExpansion As PivotExpansion = Nothing
      If Not Expansions.TryGetValue(lKey, lExpansion) Then
        lExpansion = New PivotExpansion
        Expansions.Add(lKey, lExpansion)
      End If
      Return lExpansion
    End Function

    ''' <summary>Reads a JSON pointer such as "/qHyperCubeDef" or "/qInfo/qId" (a leading "/" may be missing).</summary>
    Private Shared Function ResolvePointer(pRoot As JToken, pPath As String) As JToken
      Dim lToken As JToken = pRoot
      For Each lPart In If(pPath, String.Empty).Split("/"c).Where(Function(p) p <> String.Empty)
        lPart = lPart.Replace("~1", "/").Replace("~0", "~")
        If TypeOf lToken Is JObject Then
          lToken = lToken(lPart)
        ElseIf TypeOf lToken Is JArray Then
          Dim lIndex As Integer
          If Not Integer.TryParse(lPart, lIndex) OrElse lIndex < 0 OrElse lIndex >= CType(lToken, JArray).Count Then Return Nothing
          lToken = lToken(lIndex)
        Else
          Return Nothing
        End If
        If lToken Is Nothing Then Return Nothing
      Next
      Return lToken
    End Function

    ''' <summary>Applies one NxPatch (qOp add/replace/remove, qPath, qValue as JSON text).</summary>
    Private Shared Sub ApplyPatch(pRoot As JObject, pPatch As JObject)
      Dim lParts As String() = If(CStr(pPatch("qPath")), String.Empty).Split("/"c).Where(Function(p) p <> String.Empty).Select(Function(p) p.Replace("~1", "/").Replace("~0", "~")).ToArray
      If lParts.Length = 0 Then Throw New EngineException(6005, "A patch needs a path.")
      Dim lOperation As String = If(CStr(pPatch("qOp")), "replace").ToLowerInvariant
      Dim lValue As JToken = Nothing
      If lOperation <> "remove" Then
        Dim lText As String = If(CStr(pPatch("qValue")), "null")
        Try
          lValue = JToken.Parse(lText)
        Catch ex As Newtonsoft.Json.JsonReaderException
          lValue = New JValue(lText)
        End Try
      End If
      Dim lParent As JToken = pRoot
      For lIndex As Integer = 0 To lParts.Length - 2
        Dim lNext As JToken = If(TypeOf lParent Is JArray, CType(lParent, JArray)(Integer.Parse(lParts(lIndex))), lParent(lParts(lIndex)))
        If lNext Is Nothing Then
          If lOperation = "remove" Then Return
          lNext = New JObject
          lParent(lParts(lIndex)) = lNext
        End If
        lParent = lNext
      Next
      Dim lLast As String = lParts.Last
      If TypeOf lParent Is JArray Then
        Dim lArray As JArray = CType(lParent, JArray)
        Dim lPosition As Integer = If(lLast = "-", lArray.Count, Integer.Parse(lLast))
        Select Case lOperation
          Case "remove" : If lPosition < lArray.Count Then lArray.RemoveAt(lPosition)
          Case "add" : lArray.Insert(Math.Min(lPosition, lArray.Count), lValue)
          Case Else : If lPosition < lArray.Count Then lArray(lPosition) = lValue Else lArray.Add(lValue)
        End Select
      Else
        Dim lObject As JObject = CType(lParent, JObject)
        If lOperation = "remove" Then lObject.Remove(lLast) Else lObject(lLast) = lValue
      End If
    End Sub

#End Region

#Region "Layouts"

    ''' <summary>Turns properties into a layout: every known definition (hypercube, list object,
    ''' field, variable, object, child and bookmark lists, current selections, string and value
    ''' expressions, qMetaDef) is replaced by what it computes; other properties are kept.</summary>
    Friend Function ComputeLayout(pToken As JToken, pObjectId As String, pPath As String) As JToken
      If TypeOf pToken Is JArray Then
        Dim lArray As New JArray
        Dim lIndex As Integer = 0
        For Each lItem In CType(pToken, JArray)
          lArray.Add(ComputeLayout(lItem, pObjectId, pPath & "/" & lIndex))
          lIndex += 1
        Next
        Return lArray
      End If
      If Not TypeOf pToken Is JObject Then Return pToken.DeepClone
      Dim lSource As JObject = CType(pToken, JObject)
      If lSource("qStringExpression") IsNot Nothing OrElse lSource("qValueExpression") IsNot Nothing Then
        Dim lExpression As JToken = If(lSource("qStringExpression"), lSource("qValueExpression"))
        Dim lText As String = If(TypeOf lExpression Is JObject, CStr(lExpression("qExpr")), CStr(lExpression))
        Dim lValue As Dual = Expression.Evaluate(lText, CreateContext(GetPossibleRows()))
        If lSource("qStringExpression") IsNot Nothing Then Return New JValue(If(lValue Is Nothing, "-", lValue.Text))
        Return HyperCube.NumberToken(If(lValue Is Nothing, Double.NaN, lValue.Num))
      End If
      Dim lLayout As New JObject
      For Each lProperty In lSource.Properties
        Dim lPath As String = pPath & "/" & lProperty.Name
        Select Case lProperty.Name
          Case "qHyperCubeDef"
            lLayout("qHyperCube") = New HyperCube(Me, CType(lProperty.Value, JObject), GetExpansion(pObjectId, lPath)).Layout()
          Case "qListObjectDef"
            lLayout("qListObject") = ListObjectLayout(CType(lProperty.Value, JObject))
          Case "qFieldListDef"
            lLayout("qFieldList") = New JObject From {{"qItems", New JArray(App.Fields.Select(Function(f) New JObject From {{"qName", f.Name}, {"qCardinal", f.Values.Count}, {"qTags", New JArray}, {"qSrcTables", New JArray("Data")}}))}}
          Case "qVariableListDef"
            lLayout("qVariableList") = New JObject From {{"qItems", New JArray(VariableDefinitions.Select(Function(v) New JObject From {{"qName", v.Key}, {"qDefinition", v.Value}, {"qInfo", New JObject From {{"qId", v.Key}, {"qType", "variable"}}}, {"qIsScriptCreated", False}}))}}
          Case "qAppObjectListDef"
            Dim lType As String = CStr(lProperty.Value("qType"))
            Dim lItems As New JArray
            For Each lId In AllObjectIds(False)
              Dim lProperties As JObject = GetObjectProperties(lId)
              If CStr(lProperties.SelectToken("qInfo.qType")) = lType Then lItems.Add(ObjectListItem(lProperties, TryCast(lProperty.Value("qData"), JObject)))
            Next
            lLayout("qAppObjectList") = New JObject From {{"qItems", lItems}}
          Case "qChildListDef"
            Dim lOwner As JObject = If(pObjectId = String.Empty, Nothing, GetObjectProperties(pObjectId))
            Dim lItems As New JArray
            If lOwner IsNot Nothing Then
              For Each lId In ChildIds(lOwner)
                lItems.Add(ObjectListItem(GetObjectProperties(lId), TryCast(lProperty.Value("qData"), JObject)))
              Next
            End If
            lLayout("qChildList") = New JObject From {{"qItems", lItems}}
          Case "qBookmarkListDef"
            lLayout("qBookmarkList") = New JObject From {{"qItems", New JArray(App.Bookmarks.Select(Function(b) New JObject From {{"qInfo", New JObject From {{"qId", CStr(b("id"))}, {"qType", "bookmark"}}}, {"qMeta", New JObject From {{"title", CStr(b("title"))}}}, {"qData", New JObject}}))}}
          Case "qSelectionObjectDef"
            lLayout("qSelectionObject") = SelectionObjectLayout()
          Case "qMetaDef"
            lLayout("qMeta") = ComputeLayout(lProperty.Value, pObjectId, lPath)
          Case Else
            lLayout(lProperty.Name) = ComputeLayout(lProperty.Value, pObjectId, lPath)
        End Select
      Next
      If pPath = String.Empty AndAlso lLayout("qSelectionInfo") Is Nothing Then lLayout("qSelectionInfo") = New JObject
      Return lLayout
    End Function

    ''' <summary>A string property: a qStringExpression or "=..." is evaluated, text is kept.</summary>
    Friend Function EvaluateStringProperty(pToken As JToken, pDefault As String) As String
      If pToken Is Nothing OrElse pToken.Type = JTokenType.Null Then Return pDefault
      Dim lText As String = If(TypeOf pToken Is JObject, CStr(If(pToken("qStringExpression")?("qExpr"), pToken("qExpr"))), CStr(pToken))
      If lText Is Nothing Then Return pDefault
      If Not lText.StartsWith("=") Then Return lText
      Dim lValue As Dual = Expression.Evaluate(lText, CreateContext(GetPossibleRows()))
      Return If(lValue Is Nothing, "-", lValue.Text)
    End Function

    Private Function SelectionObjectLayout() As JObject
      Dim lSelections As New JArray
      For Each lField In Selected.Keys.OrderBy(Function(f) f)
        Dim lValues = Selected(lField).OrderBy(Function(v) v).Select(Function(v) App.Fields(lField).Values(v).Text).ToList
        lSelections.Add(New JObject From {
          {"qField", App.Fields(lField).Name},
          {"qTotal", App.Fields(lField).Values.Count},
          {"qSelectedCount", lValues.Count},
          {"qSelected", If(lValues.Count <= 6, String.Join(", ", lValues), lValues.Count & " of " & App.Fields(lField).Values.Count)},
          {"qLocked", Locked.Contains(lField)},
          {"qIsNum", False},
          {"qStateCounts", GetStateCounts(lField)},
          {"qSelectedFieldSelectionInfo", New JArray(lValues.Select(Function(v) New JObject From {{"qName", v}, {"qFieldSelectionMode", "NORMAL"}}))},
          {"qNotSelectedFieldSelectionInfo", New JArray},
          {"qRangeInfo", New JArray},
          {"qSortIndex", 0},
          {"qSelectionThreshold", 6}})
      Next
      Return New JObject From {{"qBackCount", 0}, {"qForwardCount", 0}, {"qSelections", lSelections}}
    End Function

#End Region

#Region "List objects"

    Private Shared ReadOnly StateOrder As String() = {"L", "S", "O", "A", "X", "XS", "XL"}

    ''' <summary>The values of a list object's field in display order, each with its state.</summary>
    Private Function ListObjectValues(pDefinition As JObject) As List(Of Tuple(Of Integer, String))
      Dim lName As String = CStr(pDefinition.SelectToken("qDef.qFieldDefs[0]"))
      Dim lField As Integer = App.FindField(If(lName, String.Empty))
      If lField < 0 Then Throw New EngineException(2, "Field not found: '" & lName & "'.")
      Dim lStates As String() = GetValueStates(lField)
      Dim lValues = Enumerable.Range(0, lStates.Length).Select(Function(i) Tuple.Create(i, lStates(i))).ToList
      Dim lCriteria As JToken = pDefinition.SelectToken("qDef.qSortCriterias[0]")
      Dim lFieldValues As List(Of Dual) = App.Fields(lField).Values
      lValues.Sort(Function(a, b)
                     Dim lResult As Integer = 0
                     If lCriteria IsNot Nothing Then
                       If CInt(If(lCriteria("qSortByState"), 0)) <> 0 Then lResult = CInt(lCriteria("qSortByState")) * Array.IndexOf(StateOrder, a.Item2).CompareTo(Array.IndexOf(StateOrder, b.Item2))
                       Dim lNumeric As Integer = CInt(If(lCriteria("qSortByNumeric"), 0))
                       If lResult = 0 AndAlso lNumeric <> 0 AndAlso lFieldValues(a.Item1).IsNumeric AndAlso lFieldValues(b.Item1).IsNumeric Then lResult = lNumeric * lFieldValues(a.Item1).Num.CompareTo(lFieldValues(b.Item1).Num)
                       Dim lAscii As Integer = CInt(If(lCriteria("qSortByAscii"), 0))
                       If lResult = 0 AndAlso lAscii <> 0 Then lResult = lAscii * String.Compare(lFieldValues(a.Item1).Text, lFieldValues(b.Item1).Text, StringComparison.OrdinalIgnoreCase)
                       If lResult = 0 AndAlso CInt(If(lCriteria("qSortByLoadOrder"), 0)) <> 0 Then lResult = CInt(lCriteria("qSortByLoadOrder")) * a.Item1.CompareTo(b.Item1)
                     End If
                     Return If(lResult = 0, a.Item1.CompareTo(b.Item1), lResult)
                   End Function)
      Return lValues
    End Function

    Private Function ListObjectPages(pDefinition As JObject, pPages As JArray) As JArray
      Dim lField As Integer = App.FindField(CStr(pDefinition.SelectToken("qDef.qFieldDefs[0]")))
      Dim lValues = ListObjectValues(pDefinition)
      Dim lPages As New JArray
      For Each lPage As JObject In If(pPages, New JArray)
        Dim lTop As Integer = Math.Max(0, CInt(lPage("qTop")))
        Dim lMatrix As New JArray
        If CInt(lPage("qLeft")) = 0 AndAlso CInt(lPage("qWidth")) > 0 Then
          For lIndex As Integer = lTop To Math.Min(lValues.Count, lTop + CInt(lPage("qHeight"))) - 1
            Dim lValue As Dual = App.Fields(lField).Values(lValues(lIndex).Item1)
            lMatrix.Add(New JArray(New JObject From {{"qText", lValue.Text}, {"qNum", HyperCube.NumberToken(lValue.Num)}, {"qElemNo", lValues(lIndex).Item1}, {"qState", lValues(lIndex).Item2}}))
          Next
        End If
        lPages.Add(New JObject From {{"qMatrix", lMatrix}, {"qTails", New JArray}, {"qArea", New JObject From {{"qLeft", 0}, {"qTop", lTop}, {"qWidth", If(lMatrix.Count = 0, 0, 1)}, {"qHeight", lMatrix.Count}}}})
      Next
      Return lPages
    End Function

    Private Function ListObjectLayout(pDefinition As JObject) As JObject
      Dim lName As String = CStr(pDefinition.SelectToken("qDef.qFieldDefs[0]"))
      Dim lField As Integer = App.FindField(If(lName, String.Empty))
      If lField < 0 Then Throw New EngineException(2, "Field not found: '" & lName & "'.")
      Dim lLayout As New JObject
      HyperCube.CopyCustomProperties(pDefinition, lLayout)
      lLayout("qStateName") = If(CStr(pDefinition("qStateName")), "$")
      lLayout("qSize") = New JObject From {{"qcx", 1}, {"qcy", App.Fields(lField).Values.Count}}
      lLayout("qDimensionInfo") = New JObject From {
        {"qFallbackTitle", If(CStr(pDefinition.SelectToken("qDef.qFieldLabels[0]")), lName)},
        {"qApprMaxGlyphCount", 10},
        {"qCardinal", App.Fields(lField).Values.Count},
        {"qLocked", Locked.Contains(lField)},
        {"qSortIndicator", "A"},
        {"qStateCounts", GetStateCounts(lField)},
        {"qTags", New JArray},
        {"qDimensionType", If(App.Fields(lField).Values.All(Function(v) v.IsNumeric), "N", "D")},
        {"qGrouping", "N"},
        {"qNumFormat", New JObject From {{"qType", "U"}, {"qnDec", 0}, {"qUseThou", 0}}},
        {"qIsAutoFormat", True},
        {"qGroupFieldDefs", New JArray(lName)},
        {"qIsOneAndOnlyOne", OneAndOnlyOne.Contains(lField)}}
      lLayout("qExpansionState") = New JArray
      lLayout("qDataPages") = ListObjectPages(pDefinition, TryCast(pDefinition("qInitialDataFetch"), JArray))
      Return lLayout
    End Function

#End Region

#Region "Fields and selections"

    ''' <summary>The data rows that the selections of every field (but pExceptField) leave possible.</summary>
    Public Function GetPossibleRows(Optional pExceptField As Integer = -1) As List(Of Integer)
      Dim lRows As New List(Of Integer)
      For lRow As Integer = 0 To App.RowCount - 1
        Dim lPossible As Boolean = True
        For Each lSelection In Selected
          If lSelection.Key = pExceptField Then Continue For
          If Not lSelection.Value.Contains(App.Fields(lSelection.Key).RowValueIndexes(lRow)) Then
            lPossible = False
            Exit For
          End If
        Next
        If lPossible Then lRows.Add(lRow)
      Next
      Return lRows
    End Function

    ''' <summary>Per value of a field: S/L selected (locked), O possible, A alternative (possible
    ''' but for the field's own selection), X excluded, XS/XL selected (locked) but excluded.</summary>
    Public Function GetValueStates(pField As Integer) As String()
      Dim lField As EngineField = App.Fields(pField)
      Dim lStates(lField.Values.Count - 1) As String
      Dim lPossibleByOthers As New HashSet(Of Integer)(GetPossibleRows(pField).Select(Function(r) lField.RowValueIndexes(r)))
      Dim lSelection As HashSet(Of Integer) = Nothing
      Dim lHasSelection As Boolean = Selected.TryGetValue(pField, lSelection)
      Dim lLocked As Boolean = Locked.Contains(pField)
      For lIndex As Integer = 0 To lStates.Length - 1
        Dim lPossible As Boolean = lPossibleByOthers.Contains(lIndex)
        If lHasSelection AndAlso lSelection.Contains(lIndex) Then
          lStates(lIndex) = If(lPossible, If(lLocked, "L", "S"), If(lLocked, "XL", "XS"))
        ElseIf lHasSelection Then
          lStates(lIndex) = If(lPossible, "A", "X")
        Else
          lStates(lIndex) = If(lPossible, "O", "X")
        End If
      Next
      Return lStates
    End Function

    Public Function GetValueState(pField As Integer, pValue As Integer) As String
      Dim lSelection As HashSet(Of Integer) = Nothing
      If Selected.TryGetValue(pField, lSelection) AndAlso lSelection.Contains(pValue) Then Return If(Locked.Contains(pField), "L", "S")
      Return "O"
    End Function

    Public Function GetStateCounts(pField As Integer) As JObject
      Dim lStates As String() = GetValueStates(pField)
      Dim lCount = Function(pState As String) lStates.Count(Function(s) s = pState)
      Return New JObject From {{"qLocked", lCount("L")}, {"qSelected", lCount("S")}, {"qOption", lCount("O")}, {"qDeselected", 0}, {"qAlternative", lCount("A")}, {"qExcluded", lCount("X")}, {"qSelectedExcluded", lCount("XS")}, {"qLockedExcluded", lCount("XL")}}
    End Function

    Public Function IsLocked(pField As Integer) As Boolean
      Return Locked.Contains(pField)
    End Function

    Public Function CreateContext(pRows As IList(Of Integer)) As EvalContext
      Return New EvalContext With {.App = App, .Rows = pRows, .VariableDefinition = Function(pName)
                                                                                      Dim lDefinition As String = Nothing
                                                                                      Return If(VariableDefinitions.TryGetValue(pName, lDefinition), lDefinition, Nothing)
                                                                                    End Function}
    End Function

    ''' <summary>Selects values in a field (or toggles them); refused on a locked field unless soft-locked.</summary>
    Private Function SelectInField(pField As Integer, pValues As HashSet(Of Integer), pToggle As Boolean, pSoftLock As Boolean) As Boolean
      If Locked.Contains(pField) AndAlso Not pSoftLock Then Return False
      Dim lCurrent As HashSet(Of Integer) = Nothing
      Dim lNew As New HashSet(Of Integer)
      If Selected.TryGetValue(pField, lCurrent) AndAlso pToggle Then lNew.UnionWith(lCurrent)
      For Each lValue In pValues
        If pToggle AndAlso lNew.Contains(lValue) Then lNew.Remove(lValue) Else lNew.Add(lValue)
      Next
      If OneAndOnlyOne.Contains(pField) AndAlso lNew.Count <> 1 Then Return False
      If lNew.Count = 0 Then Selected.Remove(pField) Else Selected(pField) = lNew
      ' A selection that leaves a locked field of another none of its selected values possible fails and changes nothing.
      If Locked.Any(Function(f) f <> pField AndAlso Not GetValueStates(f).Contains("L")) Then
        If lCurrent Is Nothing Then Selected.Remove(pField) Else Selected(pField) = lCurrent
        Return False
      End If
      Changed = True
      Return True
    End Function

    ''' <summary>The values a search string matches: wildcards * and ?, comparisons such as ">100",
    ''' "quoted" exact text, else values with a word starting with the text.</summary>
    Private Function MatchValues(pField As Integer, pMatch As String) As HashSet(Of Integer)
      Dim lValues As List(Of Dual) = App.Fields(pField).Values
      Dim lResult As New HashSet(Of Integer)
      Dim lMatch As String = If(pMatch, String.Empty).Trim
      For lIndex As Integer = 0 To lValues.Count - 1
        Dim lText As String = lValues(lIndex).Text
        Dim lHit As Boolean
        If lMatch.Contains("*") OrElse lMatch.Contains("?") Then
          lHit = Text.RegularExpressions.Regex.IsMatch(lText, "^" & Text.RegularExpressions.Regex.Escape(lMatch).Replace("\*", ".*").Replace("\?", ".") & "$", Text.RegularExpressions.RegexOptions.IgnoreCase)
        ElseIf lMatch.Length > 1 AndAlso "<>".Contains(lMatch(0)) Then
          Dim lOperator As String = If(lMatch.Length > 2 AndAlso lMatch(1) = "="c, lMatch.Substring(0, 2), lMatch.Substring(0, 1))
          Dim lBound As Double
          lHit = lValues(lIndex).IsNumeric AndAlso Double.TryParse(lMatch.Substring(lOperator.Length), NumberStyles.Float, CultureInfo.InvariantCulture, lBound) AndAlso
                 ((lOperator = ">" AndAlso lValues(lIndex).Num > lBound) OrElse (lOperator = "<" AndAlso lValues(lIndex).Num < lBound) OrElse
                  (lOperator = ">=" AndAlso lValues(lIndex).Num >= lBound) OrElse (lOperator = "<=" AndAlso lValues(lIndex).Num <= lBound))
        ElseIf lMatch.Length > 1 AndAlso lMatch.StartsWith("""") AndAlso lMatch.EndsWith("""") Then
          lHit = String.Equals(lText, lMatch.Trim(""""c), StringComparison.OrdinalIgnoreCase)
        Else
          lHit = lText.Split(" "c).Any(Function(w) w.StartsWith(lMatch, StringComparison.OrdinalIgnoreCase)) OrElse lText.StartsWith(lMatch, StringComparison.OrdinalIgnoreCase)
        End If
        If lHit Then lResult.Add(lIndex)
      Next
      Return lResult
    End Function

    Private Function DispatchField(pField As Integer, pMethod As String, pParameters As JObject) As JObject
      Dim lSoftLock As Boolean = CBool(If(Parameter(pParameters, "qSoftLock"), False))
      Select Case pMethod
        Case "SelectValues"
          Dim lValues As New HashSet(Of Integer)
          For Each lValue As JObject In If(Parameter(pParameters, "qFieldValues"), New JArray)
            Dim lIsNumeric As Boolean = CBool(If(lValue("qIsNumeric"), False))
            Dim lNumber As Double = If(lIsNumeric, HyperCubeNumber(lValue("qNumber")), Double.NaN)
            lValues.UnionWith(App.Fields(pField).FindValues(CStr(lValue("qText")), lNumber, lIsNumeric AndAlso Not Double.IsNaN(lNumber)))
          Next
          Return Result("qReturn", SelectInField(pField, lValues, CBool(If(Parameter(pParameters, "qToggleMode"), False)), lSoftLock))
        Case "Select"
          Return Result("qReturn", SelectInField(pField, MatchValues(pField, CStr(Parameter(pParameters, "qMatch"))), False, lSoftLock))
        Case "ToggleSelect"
          Return Result("qReturn", SelectInField(pField, MatchValues(pField, CStr(Parameter(pParameters, "qMatch"))), True, lSoftLock))
        Case "SelectAll"
          Return Result("qReturn", SelectInField(pField, New HashSet(Of Integer)(Enumerable.Range(0, App.Fields(pField).Values.Count)), False, lSoftLock))
        Case "SelectPossible"
          Dim lStates As String() = GetValueStates(pField)
          Return Result("qReturn", SelectInField(pField, New HashSet(Of Integer)(Enumerable.Range(0, lStates.Length).Where(Function(i) lStates(i) = "O" OrElse lStates(i) = "S" OrElse lStates(i) = "L")), False, lSoftLock))
        Case "Clear"
          If Locked.Contains(pField) OrElse OneAndOnlyOne.Contains(pField) Then Return Result("qReturn", False)
          Selected.Remove(pField)
          Changed = True
          Return Result("qReturn", True)
        Case "Lock"
          If Selected.ContainsKey(pField) Then Locked.Add(pField)
          Changed = True
          Return Result("qReturn", True)
        Case "Unlock"
          Locked.Remove(pField)
          Changed = True
          Return Result("qReturn", True)
        Case "GetCardinal"
          Return Result("qReturn", App.Fields(pField).Values.Count)
        Case "GetNxProperties"
          Return Result("qProperties", New JObject From {{"qOneAndOnlyOne", OneAndOnlyOne.Contains(pField)}})
        Case "SetNxProperties"
          Dim lValue As JToken = Parameter(pParameters, "qProperties")?("qOneAndOnlyOne")
          If lValue IsNot Nothing Then
            If CBool(lValue) Then OneAndOnlyOne.Add(pField) Else OneAndOnlyOne.Remove(pField)
          End If
          Changed = True
          Return New JObject
        Case Else
          Throw New EngineException(-32601, "Method not found: " & pMethod)
      End Select
    End Function

    Private Shared Function HyperCubeNumber(pToken As JToken) As Double
      If pToken Is Nothing OrElse pToken.Type = JTokenType.Null OrElse (pToken.Type = JTokenType.String AndAlso CStr(pToken).ToLowerInvariant = "nan") Then Return Double.NaN
      Return pToken.Value(Of Double)
    End Function

#End Region

#Region "Variables"

    Private Function DispatchVariable(pName As String, pMethod As String, pParameters As JObject) As JObject
      Select Case pMethod
        Case "GetLayout"
          Dim lValue As Dual = Expression.EvaluateVariable(VariableDefinitions(pName), CreateContext(GetPossibleRows()))
          Return Result("qLayout", New JObject From {{"qInfo", New JObject From {{"qId", pName}, {"qType", "variable"}}}, {"qMeta", New JObject}, {"qText", If(lValue Is Nothing, "", lValue.Text)}, {"qNum", HyperCube.NumberToken(If(lValue Is Nothing, Double.NaN, lValue.Num))}, {"qIsScriptCreated", False}})
        Case "GetProperties"
          Return Result("qProp", New JObject From {{"qInfo", New JObject From {{"qId", pName}, {"qType", "variable"}}}, {"qName", pName}, {"qDefinition", VariableDefinitions(pName)}, {"qComment", ""}})
        Case "SetDualValue", "SetStringValue", "SetNumValue"
          Dim lText As String = CStr(If(Parameter(pParameters, "qText"), Parameter(pParameters, "qVal")))
          Dim lNumber As Double = HyperCubeNumber(If(Parameter(pParameters, "qNum"), If(pMethod = "SetNumValue", Parameter(pParameters, "qVal"), Nothing)))
          VariableDefinitions(pName) = If(String.IsNullOrEmpty(lText) AndAlso Not Double.IsNaN(lNumber), lNumber.ToString("R", CultureInfo.InvariantCulture), If(lText, String.Empty))
          Changed = True
          Return New JObject
        Case "ApplyPatches"
          Dim lProperties As New JObject From {{"qDefinition", VariableDefinitions(pName)}}
          For Each lPatch As JObject In If(Parameter(pParameters, "qPatches"), New JArray)
            ApplyPatch(lProperties, lPatch)
          Next
          VariableDefinitions(pName) = If(CStr(lProperties("qDefinition")), String.Empty)
          Changed = True
          Return New JObject
        Case "SetProperties"
          VariableDefinitions(pName) = If(CStr(Parameter(pParameters, "qProp")?("qDefinition")), String.Empty)
          Changed = True
          Return New JObject
        Case Else
          Throw New EngineException(-32601, "Method not found: " & pMethod)
      End Select
    End Function

#End Region

  End Class

End Namespace
