' Represents the engine's current-selection object, whose layout type is QsCurrentSelectionLayout,
' and supplies the JSON definition used to create one.
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Json.Rpc

Namespace Connectors.QlikSense.Model
  Friend Class QsCurrentSelection
    Inherits QsGenericObject(Of QsCurrentSelectionLayout)

#Region "Constructors"

    Protected Sub New(pApp As QsApp, pHandle As Integer, pInstantiationRequest As JsonRpcRequest, pInstantiationResponse As JsonRpcResponse)
      MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
    End Sub

#End Region

#Region "Class Methods"

    ''' <summary>
    ''' Each call builds a new definition with a fresh GUID as qId, so repeated calls never share an
    ''' id. qSelectionObjectDef is left as an empty object.
    ''' </summary>
    Friend Shared Function BuildDefinition() As JsonObject

      Dim tNewCurrentSelection As New JsonObject
      tNewCurrentSelection.Item("qInfo") = New JsonObject
      tNewCurrentSelection.Item("qInfo").Item("qId") = Guid.NewGuid.ToString
      tNewCurrentSelection.Item("qInfo").Item("qType") = "CurrentSelection"
      tNewCurrentSelection.Item("qSelectionObjectDef") = New JsonObject

      Return tNewCurrentSelection

    End Function

#End Region

  End Class
End Namespace
