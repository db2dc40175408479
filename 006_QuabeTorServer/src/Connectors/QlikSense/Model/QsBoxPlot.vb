' A box plot visualization that keeps all of the shared QsVisualization behavior and changes only
' where its hypercube is found, in both the layout and the definition.
Namespace Connectors.QlikSense.Model

  Friend Class QsBoxPlot

    Inherits QsVisualization

#Region "Properties"

    ''' <summary>
    ''' Both paths sit under the boxplotDef node rather than at the top level of the object.
    ''' </summary>
    Protected Overrides ReadOnly Property HyperCubeLayoutPath As String
      Get
        Return "boxplotDef/qHyperCube"
      End Get
    End Property

    Protected Overrides ReadOnly Property HyperCubeDefinitionPath As String
      Get
        Return "boxplotDef/qHyperCubeDef"
      End Get
    End Property

#End Region

#Region "Constructors"

    Friend Sub New(pApp As QsApp, pHandle As Integer, pInstantiationRequest As Json.Rpc.JsonRpcRequest, pInstantiationResponse As Json.Rpc.JsonRpcResponse)
      MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
    End Sub

#End Region

  End Class

End Namespace
