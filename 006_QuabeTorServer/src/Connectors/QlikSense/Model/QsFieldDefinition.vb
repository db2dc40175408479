' Wraps a Qlik Sense field definition taken from an RPC response and keeps only its name, which
' FromRpcResponse reads from the "qName" key.
Namespace Connectors.QlikSense.Model
    Friend Class QsFieldDefinition

#Region "Properties"

        Friend ReadOnly Property Name As String = String.Empty

#End Region

#Region "Constructor"

        Private Sub New(ByVal pName As String)
            Me.Name = pName
        End Sub

#End Region

#Region "Methods"

        Friend Shared Function FromRpcResponse(ByVal pResponse As Json.JsonObject) As QsFieldDefinition
            ' A response without "qName" gives an empty name instead of failing, and the private
            ' constructor makes this the only way to create an instance.
            Return New QsFieldDefinition(pResponse.GetString("qName", ""))
        End Function

#End Region

    End Class
End Namespace
