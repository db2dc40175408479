' Represents a JSON-RPC reply that carries a result object. FromJsonObject takes the id,
' defaulting to 0, and the "result" object, leaving Result as Nothing when it is absent.
' ToJsonObject writes Result back under "result".
Namespace Json.Rpc
    Friend Class JsonRpcResponse
        Inherits JsonRpcMessage

#Region "Properties"

        Friend ReadOnly Property Result As JsonObject = Nothing

#End Region

#Region "Constructors"

        Private Sub New(pId As Integer, pResult As JsonObject)
            MyBase.New(pId)
            _Result = pResult
        End Sub

#End Region

        Friend Shared Function FromJsonObject(pObject As JsonObject) As JsonRpcResponse
            Return New JsonRpcResponse(pObject.GetInt32("id", 0), pObject.GetObject("result", Nothing))
        End Function

        Protected Overrides Sub ToJsonObject(pObject As JsonObject)
            pObject("result") = Me.Result
        End Sub

    End Class

End Namespace
