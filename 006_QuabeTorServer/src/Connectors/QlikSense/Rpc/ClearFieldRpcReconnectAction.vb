' Reconnect action that re-sends its stored RPC request unchanged to the given app and returns
' Nothing as the handle change. It also keeps a field name given at construction and exposes it
' through FieldName; Execute sends only the stored request.
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Json.Rpc

Namespace Connectors.QlikSense.Rpc

	Friend Class ClearFieldRpcReconnectAction
		Inherits RpcReconnectAction

		Private _FieldName As String = String.Empty

		Friend ReadOnly Property FieldName As String
			Get
				Return _FieldName
			End Get
		End Property

		Friend Sub New(pRpcRequest As JsonRpcRequest, pFieldName As String)
			MyBase.New(pRpcRequest)
			_FieldName = pFieldName
		End Sub

		Friend Overrides Function Execute(pApp As QsApp) As RpcHandleChange
			pApp.SendRpcRequest(RpcRequest)
			Return Nothing
		End Function

	End Class

End Namespace
