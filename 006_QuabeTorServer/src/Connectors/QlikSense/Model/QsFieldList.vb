' Describes a field-list generic object: its shared BuildDefinition produces the JSON definition
' used to create one, and instances are bound to QsFieldListLayout, so their Layout yields field
' names.
Namespace Connectors.QlikSense.Model
Friend Class QsFieldList
  Inherits QsGenericObject(Of QsFieldListLayout)


#Region "Instantiation"

  Protected Sub New(ByVal pApp As QsApp, ByVal pHandle As Integer,
                    ByVal pInstantiationRequest As Json.Rpc.JsonRpcRequest,
                    ByVal pInstantiationResponse As Json.Rpc.JsonRpcResponse)
    MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
  End Sub

#End Region

#Region "Create"

  ''' <summary>
  ''' Each call draws a new GUID for qInfo/qId, so each definition gets its own id; system, hidden
  ''' and semantic fields are requested, source tables are not.
  ''' </summary>
  Friend Shared Function BuildDefinition() As Json.JsonObject

    Dim lDefinition As New Json.JsonObject
    lDefinition("qInfo") = New Json.JsonObject
    lDefinition("qInfo")("qId") = Guid.NewGuid.ToString
    lDefinition("qInfo")("qType") = "FieldList"

    lDefinition("qFieldListDef") = New Json.JsonObject
    lDefinition("qFieldListDef")("qShowSystem") = True
    lDefinition("qFieldListDef")("qShowHidden") = True
    lDefinition("qFieldListDef")("qShowSemantic") = True
    lDefinition("qFieldListDef")("qShowSrcTables") = False

    Return lDefinition

  End Function

#End Region

End Class
End Namespace
