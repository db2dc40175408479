' A generic object that lists the app's variables. Its layout is a QsVariableListLayout, and
' BuildDefinition produces the JSON definition used to create the list.
Namespace Connectors.QlikSense.Model

  Friend Class QsVariableList

    Inherits QsGenericObject(Of QsVariableListLayout)

#Region "Constructors"

    Protected Sub New(pApp As QsApp, pHandle As Integer, pInstantiationRequest As Json.Rpc.JsonRpcRequest, pInstantiationResponse As Json.Rpc.JsonRpcResponse)
      MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
    End Sub

#End Region

#Region "Methods"

    Friend Shared Function BuildDefinition() As Json.JsonObject
      Dim sDefinition As New Json.JsonObject
      sDefinition("qInfo") = New Json.JsonObject
      ' A new GUID is generated on each call, so every definition built here has a distinct object
      ' id.
      sDefinition("qInfo")("qId") = Guid.NewGuid.ToString
      sDefinition("qInfo")("qType") = "VariableList"
      sDefinition("qVariableListDef") = New Json.JsonObject
      sDefinition("qVariableListDef")("qType") = "variable"
      ' Reserved and configuration variables are included; session variables are excluded.
      sDefinition("qVariableListDef")("qShowReserved") = True
      sDefinition("qVariableListDef")("qShowConfig") = True
      sDefinition("qVariableListDef")("qShowSession") = False
      Return sDefinition
    End Function

#End Region

  End Class

End Namespace
