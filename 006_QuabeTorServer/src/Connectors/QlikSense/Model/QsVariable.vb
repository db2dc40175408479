' Wraps an engine variable object. GetValue reads the dual value captured in the current layout.
' SetValue sends SetDualValue to this object's handle and then registers the same request,
' together with the variable name, with the app's reconnect action manager. SetDefinition replaces
' /qDefinition through a patch.
Namespace Connectors.QlikSense.Model

  Friend Class QsVariable

    Inherits QsGenericObject(Of QsVariableLayout)

#Region "Properties"

    Friend ReadOnly Property Name As String
      Get
        Return m_Name
      End Get
    End Property
    Private m_Name As String = String.Empty

#End Region

#Region "Constructors"

    Protected Sub New(pApp As QsApp, pHandle As Integer, pInstantiationRequest As Json.Rpc.JsonRpcRequest, pInstantiationResponse As Json.Rpc.JsonRpcResponse, pName As String)
      MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
      m_Name = pName
    End Sub

#End Region

#Region "Methods"

    Friend Function GetValue() As QsDual
      Return Layout.Value
    End Function

    Friend Sub SetValue(pValue As QsDual)
      Dim sRequest As Json.Rpc.JsonRpcRequest = Nothing
      ' The text and the number are sent together as one dual value.
      sRequest = New Json.Rpc.JsonRpcRequest(Handle, "SetDualValue", New Json.Rpc.JsonRpcParameter("qText", pValue.Text), New Json.Rpc.JsonRpcParameter("qNum", pValue.Number))
      SendRpcRequest(sRequest)
      ' Registration happens after the send and reuses the exact request that was sent.
      App.RpcReconnectActionManager.RegisterAction(New Rpc.SetVariableValueRpcReconnectAction(sRequest, Name))
    End Sub

    Friend Sub SetDefinition(pDefinition As String)
      ' The definition is encoded as JSON text, because a replace patch carries its value as a
      ' JSON string.
      ApplyPatches({QsNxPatch.FromReplace("/qDefinition", Json.JsonValue.FromValue(pDefinition).ToJsonString)})
    End Sub

#End Region

  End Class

End Namespace
