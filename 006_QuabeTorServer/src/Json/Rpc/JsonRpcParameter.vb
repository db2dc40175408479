' Holds a request parameter name and its raw value. Values built in code are turned into JSON
' nodes by JsonNode.FromValue on serialisation. Values parsed from JSON are either unwrapped
' scalars or nested nodes.
Namespace Json.Rpc
    Friend Class JsonRpcParameter

#Region "Properties"

        Private _Name As String = String.Empty
        Friend ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Private _Value As Object = Nothing
        Friend ReadOnly Property Value As Object
            Get
                Return _Value
            End Get
        End Property

#End Region

#Region "Constructors"

        Friend Sub New(pName As String, pValue As Object)
            _Name = pName
            _Value = pValue
        End Sub

#End Region

    End Class

End Namespace
