' Holds a header name and value that JsonRpcConnection sets on the WebSocket handshake request.
' The connection also keeps the value of one session header for error messages. Both values are
' fixed at construction.
Namespace Json.Rpc
    Friend Class JsonRpcHeader

#Region "Properties"

        Private _Name As String = String.Empty
        Friend ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Private _Value As String = String.Empty
        Friend ReadOnly Property Value As String
            Get
                Return _Value
            End Get
        End Property

#End Region

#Region "Constructors"

        Friend Sub New(pName As String, pValue As String)
            _Name = pName
            _Value = pValue
        End Sub

#End Region

    End Class

End Namespace
