' Replays the stored RPC request unchanged on the given app during reconnect, returning Nothing
' because no handle change results.
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Json.Rpc

Namespace Connectors.QlikSense.Rpc

	Friend Class ClearAllRpcReconnectAction
		Inherits RpcReconnectAction

		Friend Sub New(pRpcRequest As JsonRpcRequest)
			MyBase.New(pRpcRequest)
		End Sub

		Friend Overrides Function Execute(pApp As QsApp) As RpcHandleChange
			pApp.SendRpcRequest(RpcRequest)
			Return Nothing
		End Function

	End Class

End Namespace
