' Reports a WebSocket send or receive failure on a JSON-RPC connection. It keeps the original
' exception as the inner exception, how long the connection had been open, and which socket
' operation was running, for example "SendAsync".
Namespace Json.Rpc
    Friend Class JsonConnectionRpcException
        Inherits Exception

#Region "Properties"

        Friend ReadOnly Property ConnectionAge As TimeSpan
        Friend ReadOnly Property Operation As String

#End Region

#Region "Constructors"

        Friend Sub New(pInnerException As Exception, pConnectionAge As TimeSpan, pOperation As String)
            MyBase.New("A JSON RPC connection error has occurred.", pInnerException)
            _ConnectionAge = pConnectionAge
            _Operation = pOperation
        End Sub

#End Region

    End Class

End Namespace
