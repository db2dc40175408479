' Base for engine generic objects whose layout type is given as TLayout. The generic id is read
' from the instantiation response; the layout is fetched lazily with GetLayout and cached until
' Invalidate clears it. ApplyPatches and ApplySoftPatches send patch requests, register them with
' the app's reconnect action manager and then invalidate, so the next Layout read reflects the
' change. The private _Connector members expose these through IQsGenericObject.
Imports QuabeTor.Server.Connectors.QlikSense
Imports QuabeTor.Server.Connectors.QlikSense.Rpc
Imports QuabeTor.Server.Data

Namespace Connectors.QlikSense.Model
Friend MustInherit Class QsGenericObject(Of TLayout As IQsGenericObjectLayout)
  Inherits QsEngineObject
  Implements IQsGenericObject


#Region "Instantiation"

  Protected Sub New(ByVal pApp As QsApp, ByVal pHandle As Integer,
                    ByVal pInstantiationRequest As Json.Rpc.JsonRpcRequest,
                    ByVal pInstantiationResponse As Json.Rpc.JsonRpcResponse)
    MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
    _Id = pInstantiationResponse.Result.GetString("qReturn/qGenericId")
  End Sub

#End Region

#Region "Invalidate"

  Friend Overrides Sub Invalidate()
    MyBase.Invalidate()
    ' Dropping the cached layout makes the next Layout access request a fresh one from the engine.
    Me.m_Layout = Nothing
  End Sub

#End Region

#Region "Id"

  Private _Id As String = String.Empty
  Friend ReadOnly Property Id As String
    Get
      Return _Id
    End Get
  End Property

#End Region

#Region "Layout"

  Private m_Layout As TLayout = Nothing
  Friend ReadOnly Property Layout As TLayout
    Get
      If Me.m_Layout Is Nothing Then
        Dim lLayoutType As Type = GetType(TLayout)
        Dim lJsonObject = Me.App.SendRpcRequest(New Json.Rpc.JsonRpcRequest(Me.Handle, "GetLayout")).Result.GetObject("qLayout")
        ' The layout is built by reflection over the non-public instance constructors of TLayout,
        ' since a generic constraint cannot demand a constructor with arguments.
        Dim lConstructors = lLayoutType.GetConstructors(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
        For Each lConstructor In lConstructors
          Dim lParameters = lConstructor.GetParameters()
          ' A candidate takes exactly two parameters: a first one compatible with IQsGenericObject
          ' as judged by TypeSupporter.IsCompatible, and a JsonObject second; the loop does not
          ' stop at a match, so with several candidates the last one is kept.
          If lParameters.Length = 2 AndAlso
             TypeSupporter.IsCompatible(lParameters.First.ParameterType, GetType(IQsGenericObject)) AndAlso
             lParameters.Last.ParameterType Is GetType(Json.JsonObject) Then
            Me.m_Layout = lConstructor.Invoke({Me, lJsonObject})
          End If
        Next
        ' With no match the cache stays empty, so each later access repeats GetLayout and throws
        ' again.
        If Me.m_Layout Is Nothing Then
          Throw New Exception("The generic object layout type '" & lLayoutType.Name & "' does not have a suitable constructor.")
        End If
      End If
      Return Me.m_Layout
    End Get
  End Property

  Private ReadOnly Property IQsGenericObject_Layout As IQsGenericObjectLayout Implements IQsGenericObject.Layout
    Get
      Return Me.Layout
    End Get
  End Property

#End Region

#Region "ApplyPatches"

  Friend Sub ApplyPatches(ParamArray pPatches As QsNxPatch())
    Dim lPatchesJsonArray As New Json.JsonArray
    For Each lPatch In pPatches
      lPatchesJsonArray.Add(lPatch.ToJsonObject())
    Next
    Dim lRequest = New Json.Rpc.JsonRpcRequest(Me.Handle, "ApplyPatches",
                                               New Json.Rpc.JsonRpcParameter("qPatches", lPatchesJsonArray))
    SendRpcRequest(lRequest)
    Me.App.RpcReconnectActionManager.RegisterAction(New ApplyPatchesRpcReconnectAction(lRequest))
    Me.Invalidate()
  End Sub

  Private Sub ApplyPatches_Connector(pPatches As QsNxPatch()) Implements IQsGenericObject.ApplyPatches
    Me.ApplyPatches(pPatches)
  End Sub

  Friend Sub ApplySoftPatches(ParamArray pPatches As QsNxPatch())
    Dim lPatchesJsonArray As New Json.JsonArray
    For Each lPatch In pPatches
      lPatchesJsonArray.Add(lPatch.ToJsonObject())
    Next
    ' Same as ApplyPatches except that qSoftPatch is set to True and a different reconnect action
    ' type is registered.
    Dim lRequest = New Json.Rpc.JsonRpcRequest(Me.Handle, "ApplyPatches",
                                               New Json.Rpc.JsonRpcParameter("qPatches", lPatchesJsonArray),
                                               New Json.Rpc.JsonRpcParameter("qSoftPatch", True))
    SendRpcRequest(lRequest)
    Me.App.RpcReconnectActionManager.RegisterAction(New ApplySoftPatchesRpcReconnectAction(lRequest))
    Me.Invalidate()
  End Sub

  Private Sub ApplySoftPatches_Connector(pPatches As QsNxPatch()) Implements IQsGenericObject.ApplySoftPatches
    Me.ApplySoftPatches(pPatches)
  End Sub

#End Region

End Class
End Namespace
