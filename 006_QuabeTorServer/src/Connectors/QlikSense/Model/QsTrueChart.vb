' A visualization type with no behavior of its own; it only passes its construction arguments to
' QsVisualization.
Namespace Connectors.QlikSense.Model

  Friend Class QsTrueChart

    Inherits QsVisualization

#Region "Constructors"

    Friend Sub New(pApp As QsApp, pHandle As Integer, pInstantiationRequest As Json.Rpc.JsonRpcRequest, pInstantiationResponse As Json.Rpc.JsonRpcResponse)
      MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
    End Sub

#End Region

  End Class

End Namespace
