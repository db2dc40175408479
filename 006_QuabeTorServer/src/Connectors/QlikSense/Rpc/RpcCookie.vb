' Immutable name and value pair that RpcConnection sets on each socket for the current host with
' path "/", and matches by name when looking for a new authentication cookie.
Namespace Connectors.QlikSense.Rpc

    Friend Class RpcCookie

        Private _Name As String = String.Empty
        Private _Value As String = String.Empty

        Friend ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property

        Friend ReadOnly Property Value As String
            Get
                Return Me._Value
            End Get
        End Property

        Friend Sub New(ByVal pName As String, ByVal pValue As String)

            Me._Name = pName
            Me._Value = pValue
        End Sub

    End Class

End Namespace
